''' <summary>
''' Converts PCM between separate left and right byte arrays and one interleaved stereo array, and
''' splits 16-bit interleaved PCM into Single arrays. Each function walks a MemoryStream with a
''' BinaryReader or BinaryWriter, moving one sample of bitsPerSample/8 bytes per channel on each
''' step.
''' </summary>
Public Class Pan

    Public Structure StereoChannels
        Public Left() As Byte
        Public Right() As Byte
    End Structure

    Public Shared Function GetJointStereo(ByVal bitsPerSample As Integer, ByVal left() As Byte, ByVal right() As Byte) As Byte()
        ' The division gives a Double that is converted to Byte, so 16 bits gives 2 and 24 gives
        ' 3. The loop is driven by the left array's length: with 16 bits, left {L0,L1,L2,L3} and
        ' right {R0,R1,R2,R3} give L0 L1 R0 R1 L2 L3 R2 R3. Extra right bytes are dropped, and a
        ' shorter right array adds fewer or no bytes because ReadBytes returns only what is left.
        Dim byteSize As Byte = bitsPerSample / 8
        Using pcmFrame As New IO.MemoryStream
            Using lft As New IO.MemoryStream(left)
                Using rght As New IO.MemoryStream(right)
                    Using writer As New IO.BinaryWriter(pcmFrame)
                        Using br1 As New IO.BinaryReader(lft)
                            Using br2 As New IO.BinaryReader(rght)
                                Do Until lft.Position >= lft.Length
                                    writer.Write(br1.ReadBytes(byteSize))
                                    writer.Write(br2.ReadBytes(byteSize))
                                Loop
                                Return pcmFrame.ToArray
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    Public Shared Function SplitJointStereo(ByVal bitsPerSample As Integer, ByVal samples() As Byte) As StereoChannels
        Dim byteSize As Byte = bitsPerSample / 8

        Using pcmFrame As New IO.MemoryStream(samples)
            Using lft As New IO.MemoryStream
                Using rght As New IO.MemoryStream
                    Using reader As New IO.BinaryReader(pcmFrame)
                        Using w1 As New IO.BinaryWriter(lft)
                            Using w2 As New IO.BinaryWriter(rght)
                                ' Each step sends one sample to the left writer and the next
                                ' sample to the right writer, so an incomplete last frame leaves
                                ' Right shorter than Left.
                                Do Until pcmFrame.Position >= pcmFrame.Length
                                    w1.Write(reader.ReadBytes(byteSize))
                                    w2.Write(reader.ReadBytes(byteSize))
                                Loop
                                Return New StereoChannels With {.Left = lft.ToArray, .Right = rght.ToArray}
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    Public Structure StereoChannelsF
        Public Left() As Single
        Public Right() As Single
    End Structure

    Public Shared Function SplitJointStereoF(ByVal bitsPerSample As Integer, ByVal samples() As Byte) As StereoChannelsF
        Dim l As New List(Of Single)
        Dim r As New List(Of Single)
        Using pcmFrame As New IO.MemoryStream(samples)
            Using reader As New IO.BinaryReader(pcmFrame)
                ' BinaryReader reads little-endian Int16 values, and CSng keeps their raw range of
                ' -32768 to 32767 without scaling. An empty array returns empty arrays for any
                ' bitsPerSample, because the loop body and its NotImplementedException are never
                ' reached. An odd byte count makes ReadInt16 throw at the end.
                Do Until pcmFrame.Position >= pcmFrame.Length
                    Select Case bitsPerSample
                        Case 16
                            l.Add(CSng(reader.ReadInt16))
                            r.Add(CSng(reader.ReadInt16))
                        Case Else
                            Throw New NotImplementedException
                    End Select
                Loop
                Return New StereoChannelsF With {.Left = l.ToArray, .Right = r.ToArray}
            End Using
        End Using
    End Function
End Class
