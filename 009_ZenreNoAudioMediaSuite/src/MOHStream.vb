' Streams one captured audio source to many RTP destinations at once, as music on hold. Each call
' session added with AddCall gets its own encoder and RTP sender, and the streaming thread started
' by StartStream feeds them all. Each 10 ms tick, RunStream moves new samples from the SoundIn
' into a ByteStreamBuffer. Once prefetching is done, it takes one packet-sized chunk and passes it
' to every sender. The sender dictionary is shared between that thread and AddCall/RemoveCall, so
' every access to it is under a SyncLock on the dictionary.
Imports VelroTo.Common

Friend Class MOHStream
    Implements IDisposable

    Private _WaveIn As SoundIn
    ''' <summary>
    ''' Keyed by phone call session; a session can appear only once, and every read or change
    ''' happens under SyncLock on this dictionary.
    ''' </summary>
    Private _RtpOuts As New Dictionary(Of Guid, RTPOutAndEncoder)
    Private _Streaming As Threading.Thread
    Private _WaveInBuffer As ByteStreamBuffer

    ''' <summary>
    ''' Target time of the next loop tick. StartStream sets it and each pass of RunStream moves it
    ''' on by 10 ms.
    ''' </summary>
    Private _ClockTime As Date


#Region "Contruct and dispose"


    Public Sub New(ByVal samplesIn As SoundIn, ByVal prefetch As TimeSpan) 'Byte streams are 16bit samples, waveformat comes from the inputy stream

        _WaveIn = samplesIn


        ' The second argument is sample rate times bytes per sample. For example, 8000 Hz at 16
        ' bits gives 8000 * 16 / 8 = 16000.
        _WaveInBuffer = New ByteStreamBuffer(ToString(), CInt(samplesIn.SampleRate * samplesIn.BitsPerSample / 8), prefetch, (prefetch.Add(TimeSpan.FromMilliseconds(20))), prefetch)


    End Sub

#End Region

#Region "Add / remove"

    ''' <summary>
    ''' Returns the number of targets after the call. A duplicate session only logs a warning,
    ''' leaving the count unchanged.
    ''' </summary>
    Public Function AddCall(ByVal phonecallSessionGuid As Guid, ByVal localEp As Net.IPEndPoint, ByVal codec As CodecDefinition) As Integer
        SyncLock _RtpOuts
            If Not _RtpOuts.ContainsKey(phonecallSessionGuid) Then

                Dim ro As New RTPOutAndEncoder(codec, Encoder.CreateEncoder(codec), localEp, codec.ConnectionEndpoint)

                _RtpOuts.Add(phonecallSessionGuid, ro)
            Else
                Log.General.WriteWarning("{0} - failed to add moh target - already sending to {1}", Me.ToString(), codec.ConnectionEndpoint)
            End If


            Return _RtpOuts.Count
        End SyncLock
    End Function

    Public Function RemoveCall(ByVal phonecallSessionGuid As Guid) As Integer
        SyncLock _RtpOuts
            Dim rtpOut As RTPOutAndEncoder = Nothing
            If _RtpOuts.TryGetValue(phonecallSessionGuid, rtpOut) Then
                ' The entry is removed under the same lock the streaming thread holds while
                ' sending. So once it is disposed, no send pass can reach it.
                _RtpOuts.Remove(phonecallSessionGuid)
                rtpOut.Dispose()
            Else
                Log.General.WriteWarning("{0} - failed to remove moh target {1} - not found", Me.ToString(), phonecallSessionGuid)
            End If

            Return _RtpOuts.Count
        End SyncLock
    End Function


#End Region

#Region "Streaming"

    ''' <summary>
    ''' Can only be called again after StopStream has cleared _Streaming; otherwise it throws.
    ''' </summary>
    Public Sub StartStream()
        If _Streaming IsNot Nothing Then Throw New ApplicationException("Already streaming")

        ' Empties the buffer so audio left from an earlier run is not sent, and prefetching starts
        ' over.
        _WaveInBuffer.Clear()

        _Streaming = New Threading.Thread(AddressOf RunStream) With {.IsBackground = True}
        _Streaming.Name = (ToString() & " streaming")
        _Streaming.Priority = Threading.ThreadPriority.Highest
        ' Set before the thread starts, so the first wait aims at 10 ms after this moment.
        _ClockTime = Now
        _Streaming.Start()
    End Sub

    ''' <summary>
    ''' The inner Try keeps the loop running after a failed tick. A ThreadAbortException from
    ''' StopStream is rethrown by the runtime at the end of each catch, so it reaches the outer
    ''' handler and the Finally.
    ''' </summary>
    Private Sub RunStream()
        Try
            _WaveIn.Start()

            While True
                Try

                    If _WaveIn.SamplesAvailable Then
                        Dim d As Byte() = _WaveIn.GetData()
                        If d IsNot Nothing Then
                            _WaveInBuffer.Add(d)
                        End If
                    End If


                    ' No chunk is taken while the buffer is still filling its prefetch amount.
                    If Not _WaveInBuffer.Prefetching Then

                        Dim data As Byte() = Nothing
                        Dim firstOut As RTPOutAndEncoder
                        Dim packetSize As TimeSpan

                        'Only hold the lock on the rtp outs dictionary whilst we collect the relevant members
                        SyncLock _RtpOuts
                            ' The first target's encoder packet size is read under the lock, then
                            ' the lock is released before reading from the buffer.
                            firstOut = _RtpOuts.Values.FirstOrDefault()
                            If firstOut IsNot Nothing Then packetSize = firstOut.Encoder.PacketSize
                        End SyncLock

                        ' Chunk size in bytes is rate * packet time * 2 bytes per 16-bit
                        ' sample. For example, 8000 Hz with 20 ms packets gives 8000 * 0.02 *
                        ' 2 = 320. The first call's packet time sets the chunk for every call;
                        ' with none left (the last is removed before the stream stops) none is taken.
                        If firstOut IsNot Nothing Then data = _WaveInBuffer.GetData(CInt(_WaveIn.SampleRate * packetSize.TotalSeconds * 2))

                        If data IsNot Nothing Then
                            ' The lock stays held for the whole send pass, so AddCall and
                            ' RemoveCall wait until every target has had the chunk.
                            SyncLock _RtpOuts
                                For Each ro In _RtpOuts.Values
                                    ro.EncodeAndSend(data)
                                Next ro
                            End SyncLock
                        End If
                    End If

                Catch tx As Threading.ThreadAbortException
                Catch ex As Exception
                    Log.General.WriteError(ex.ToString())
                End Try

                'Clocking adjustments
                _ClockTime = _ClockTime.Add(TimeSpan.FromMilliseconds(10))
                ' If the target is ahead, wait for it, but return early if samples arrive. For
                ' example, after 5 ticks from T the target is T+50 ms; at T+42 ms the wait is up
                ' to 8 ms. When running late, no wait happens and later passes run back to back
                ' until the clock catches up.
                Dim ts As TimeSpan = _ClockTime - Now
                If ts.TotalMilliseconds > 0 Then _WaveIn.WaitSamplesAvailable(ts)
            End While

        Catch tx As Threading.ThreadAbortException
        Catch ex As Exception
            Log.General.WriteError(ex.ToString())
        Finally
            If Log.Instance IsNot Nothing Then
                Log.General.WriteLine("Stream stopped")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Join waits for the aborted thread to end before the field is cleared, so StartStream can run
    ''' again safely.
    ''' </summary>
    Public Sub StopStream()
        If _Streaming IsNot Nothing Then
            _Streaming.Abort()
            _Streaming.Join()
            _Streaming = Nothing
        End If
    End Sub

#End Region

#Region "Dispose pattern"

    ''' <summary>
    ''' The stream is stopped first, so no send pass uses a target while it is disposed.
    ''' </summary>
    Private Sub CleanUp()
        StopStream()

        SyncLock _RtpOuts
            For Each rtpOut In _RtpOuts.Values
                rtpOut.Dispose()
            Next rtpOut

            _RtpOuts.Clear()
        End SyncLock
    End Sub
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Cleanup runs only once; later calls just set the flag again.
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

#Region "RTPOutAndEncoder"

    ''' <summary>
    ''' Holds one call's sending chain: an RTP participant inside a sender inside a session, used by
    ''' an RTPOut. It also holds that call's encoder and resampler.
    ''' </summary>
    Private Class RTPOutAndEncoder
        Implements IDisposable

        Private _Out As RTPOut
        Private _Codec As CodecDefinition
        Private _Encoder As Encoder
        Private _Resampler As libresampleInterface
        Private _Destination As Net.IPEndPoint
        Private _Session As New StreamCoders.Network.RTPSession
        Private _Sender As New StreamCoders.Network.RTPSender
        Private _Participant As StreamCoders.Network.RTPParticipant

#Region "Contruct / dispose"


        ''' <summary>
        ''' The participant is built with codec.ConnectionEndpoint, and RTPOut with the destination
        ''' argument; AddCall passes the same endpoint for both.
        ''' </summary>
        Public Sub New(ByVal codec As CodecDefinition, ByVal encoder As Encoder, ByVal localEp As Net.IPEndPoint, ByVal destination As Net.IPEndPoint)
            _Participant = New StreamCoders.Network.RTPParticipant(localEp, codec.ConnectionEndpoint, Nothing, Nothing)
            _Sender.AddParticipant(_Participant)
            _Session.AddSender(_Sender)
            _Out = New RTPOut(destination, _Session)
            _Codec = codec
            _Encoder = encoder
            _Resampler = New libresampleInterface(0.16666666666666666)
            _Destination = destination
        End Sub

#End Region

        ReadOnly Property Encoder() As Encoder
            Get
                Return _Encoder
            End Get
        End Property

        ''' <summary>
        ''' Expects 16-bit samples. It converts them to floats, resamples, converts back to 16 bits,
        ''' and encodes one frame.
        ''' </summary>
        Public Sub EncodeAndSend(ByVal nativeSamples() As Byte)

            Dim floats() As Single = Helper.Convert16bitToFloatData(nativeSamples)
            Dim resampFloats() As Single = _Resampler.Resample(floats)
            Dim resampled() As Byte = Helper.ConvertFloatTo16bitData(resampFloats)

            ' When the encoder returns Nothing, nothing is sent. The frame is disposed after
            ' sending.
            Using frame As StreamCoders.Network.RTPFrame = _Encoder.EncodeToFrame(resampled)
                If frame IsNot Nothing Then
                    _Out.Send(frame)
                End If
            End Using
        End Sub

        ReadOnly Property Codec() As CodecDefinition
            Get
                Return _Codec
            End Get
        End Property

#Region "Dispose pattern"

        ''' <summary>
        ''' Unhooks the sender from the session before disposing the output, then tears down the
        ''' rest. Each field is set to Nothing so a repeated call skips what is already gone.
        ''' </summary>
        Private Sub CleanUp()
            If _Session IsNot Nothing Then _Session.RemoveSender(_Sender)

            If _Out IsNot Nothing Then
                _Out.Dispose()
                _Out = Nothing
            End If
            If _Participant IsNot Nothing Then _Participant.StopReceive()
            If _Sender IsNot Nothing Then
                ' Errors while writing the log line are swallowed so they cannot stop the
                ' teardown.
                Try
                    If _Participant.LocalRTPEndpoint Is Nothing Then
                        AudioControl.LogRtpOut.WriteLine("{0} - Removing send participant ?", ToString())
                    Else
                        AudioControl.LogRtpOut.WriteLine("{0} - Removing send participant {1}", ToString(), _Participant.LocalRTPEndpoint)
                    End If

                Catch ex As Exception
                End Try

                _Sender.RemoveParticipant(_Participant)
                _Sender.Dispose()
                _Sender = Nothing
            End If


            If _Session IsNot Nothing Then
                _Session.Dispose()
                _Session = Nothing
            End If
            If _Participant IsNot Nothing Then
                _Participant.Dispose()
                _Participant = Nothing
            End If
            If _Encoder IsNot Nothing Then
                _Encoder.Dispose()
                _Encoder = Nothing
            End If
            If _Resampler IsNot Nothing Then
                _Resampler.Dispose()
                _Resampler = Nothing
            End If

        End Sub
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    CleanUp()
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#End Region

    End Class

#End Region

End Class
