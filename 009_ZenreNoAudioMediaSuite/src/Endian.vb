' Reorders the bytes inside each audio sample. Reverse flips every fixed-width sample of any
' width, and ToStandardAudioBytes flips the three bytes of each 24-bit sample in an interleaved
' two-channel stream. Both build a new array and leave the input untouched.
Imports System.IO

Public Class Endian
		Private Sub New()
		End Sub

    Public Shared Function Reverse(ByVal bitsPerSample As Integer, ByVal data As Byte()) As Byte()
        ' Sample width in bytes: 16 bits gives 2 and 24 bits gives 3. A trailing chunk shorter
        ' than this is still read and reversed as it is.
        Dim valueBytes As Byte = CByte(bitsPerSample / 8)

        Using MS As New IO.MemoryStream(data)
            Using writeM As New MemoryStream()
                Using bw As New BinaryWriter(writeM)
                    Using readM As New BinaryReader(MS)
                        While MS.Position < MS.Length
                            Dim tmp() As Byte = readM.ReadBytes(valueBytes)

                            Array.Reverse(tmp)

                            bw.Write(tmp)
                        End While

                        Return writeM.ToArray
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Conversion solely for 24bit stereo chael audio (two channels)
    ''' </summary>
    Public Shared Function ToStandardAudioBytes(ByVal LiveWireStereo24bitAudio() As Byte) As Byte()
        Dim retVal(LiveWireStereo24bitAudio.Length - 1) As Byte

        ' The length must be a multiple of 6, or the last pass indexes past the end of the array.
        For x As Integer = 0 To LiveWireStereo24bitAudio.Length - 1 Step 6
            'Two channels with 3 bytes per sample = 6 bytes per stereo sample

            retVal(x) = LiveWireStereo24bitAudio(x + 2)
            retVal(x + 1) = LiveWireStereo24bitAudio(x + 1)
            retVal(x + 2) = LiveWireStereo24bitAudio(x)
            retVal(x + 3) = LiveWireStereo24bitAudio(x + 5)
            retVal(x + 4) = LiveWireStereo24bitAudio(x + 4)
            retVal(x + 5) = LiveWireStereo24bitAudio(x + 3)
        Next

        Return retVal
    End Function
End Class
