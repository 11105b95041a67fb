' Relays a multicast RTP music feed to a changing set of calls, each with its own encoder and RTP
' sender. A background thread, blocked until StartStream, drains the LWRTPIn jitter feed into a
' ByteStreamBuffer. Every 20 ms it takes a fixed block of 48 kHz audio from that buffer and hands
' it to each RTPOutAndEncoder. Each of those keeps one 16-bit sample per 6-byte group, downsamples
' to its encoder's rate, encodes and sends. When data runs short, silence is sent instead, and
' after too many shortages in a row the stream stops itself. StartStream and StopStream join and
' leave the multicast group under _StreamLock, and AddCall and RemoveCall change the targets under
' the _RtpOuts lock.
Imports System.IO
Imports VelroTo.Common

Friend Class LWMOHStream
    Implements IDisposable

    ''' <summary>
    ''' The outbound side of one call. It owns an RTP session, sender and participant, an RTPOut, a
    ''' downsampler from 48 kHz, and the encoder passed in, and all of these are disposed together
    ''' in CleanUp.
    ''' </summary>
    Private Class RTPOutAndEncoder
        Implements IDisposable

        Private _Out As RTPOut
        Private _speechEncoder As Encoder
        Private _downSampler As StreamCoders.Wave.Resampler
        Private _Destination As System.Net.IPEndPoint
        Private _Session As New StreamCoders.Network.RTPSession
        Private _Sender As New StreamCoders.Network.RTPSender
        Private _Participant As StreamCoders.Network.RTPParticipant

        ''' <summary>
        ''' The participant pairs the local endpoint with the codec's remote endpoint. The sender
        ''' and session are wired together before RTPOut is created on that session. AddCall passes
        ''' codec.ConnectionEndpoint as destination, so both endpoints normally match.
        ''' </summary>
        Public Sub New(ByVal codec As CodecDefinition, _
                                                ByVal encoder As Encoder, _
                       ByVal localEp As System.Net.IPEndPoint, _
                       ByVal destination As System.Net.IPEndPoint)

            'create LW's remote rtp participant
            _Participant = New StreamCoders.Network.RTPParticipant(localEp, codec.ConnectionEndpoint, Nothing, Nothing)

            'associate remote and local participants with the sender
            _Sender.AddParticipant(_Participant)

            'add sender into session
            _Session.AddSender(_Sender)


            Log.General.WriteLine("LWHOHStream - creating RTP out object:")
            Log.General.WriteLine("              RTP participant object has local endpoint: {0}:{1}", localEp.Address.ToString, localEp.Port)
            Log.General.WriteLine("              RTP participant object has remote endpoint: {0}:{1}", codec.ConnectionEndpoint.Address.ToString, codec.ConnectionEndpoint.Port)
            Log.General.WriteLine("              RTP Out object has destination endpoint: {0}:{1}", destination.Address.ToString, destination.Port)

            'rtpOut is the class used to send data out through the Session.
            _Out = New RTPOut(destination, _Session)

            'down sampler converts from 48k to the encoder's sample rate
            _downSampler = New StreamCoders.Wave.Resampler
            ' Input is fixed at 48 kHz 16-bit mono, which is what EncodeAndSend produces. Output
            ' takes the encoder's rate, so each call can use a different codec rate.
            _downSampler.Input.SampleRate = 48000
            _downSampler.Input.BitsPerSample = 16
            _downSampler.Input.Channels = 1

            _downSampler.Output.BitsPerSample = 16
            _downSampler.Output.SampleRate = encoder.SampleRate
            _downSampler.Output.Channels = 1
            _downSampler.Init()

            'the speech encoder encodes the down sampled PCM 16bit audio for the call
            _speechEncoder = encoder

            _Destination = destination

        End Sub

        ''' <summary>
        ''' Takes one block of 6-byte groups and keeps only the first two bytes of each. For the
        ''' 5760-byte block from RunStream, newBufferLength is 5760 / 2 / 3 * 2 = 1920 bytes, which
        ''' is 960 samples, or 20 ms at 48 kHz.
        ''' </summary>
        Public Sub EncodeAndSend(ByVal audio24bit48k() As Byte)
            'audio is raw 24bit at 48k
            Dim audio16bit8k() As Byte

            'keep 2 bytes in every 6 to convert to 16bit 48k
            Dim newBufferLength As Integer = CInt((audio24bit48k.Length / 2 / 3) * 2)
            Dim audio16bit48k(newBufferLength - 1) As Byte

            Dim i As Integer = 0
            ' The first two bytes of each group are copied in swapped order: byte x+1 first, then
            ' byte x.
            For x As Integer = 0 To audio24bit48k.Length - 1 Step 6
                audio16bit48k(i) = audio24bit48k(x + 1)
                i += 1
                audio16bit48k(i) = audio24bit48k(x)
                i += 1
            Next

            ' The result is at the encoder's sample rate despite the variable name.
            audio16bit8k = _downSampler.Resample(audio16bit48k)

            ' The encoder may return Nothing, in which case nothing is sent. Otherwise the frame
            ' is disposed once Send returns.
            Using phoneCallEncodedFrame As StreamCoders.Network.RTPFrame = _speechEncoder.EncodeToFrame(audio16bit8k)
                If Not phoneCallEncodedFrame Is Nothing Then
                    _Out.Send(phoneCallEncodedFrame)
                End If
            End Using
        End Sub

        Friend ReadOnly Property Destination() As System.Net.IPEndPoint
            Get
                Return _Destination
            End Get
        End Property

        ''' <summary>
        ''' Tears down in dependency order: the sender is detached from the session, sends are
        ''' closed, receiving stops, and the participant leaves the sender before the sender,
        ''' session and participant are disposed, followed by the owned encoder and the downsampler.
        ''' </summary>
        Private Sub CleanUp()

            If _Session IsNot Nothing Then
                _Session.RemoveSender(_Sender)
            End If

            If _Out IsNot Nothing Then
                'close sends
                _Out.Dispose()
                _Out = Nothing
            End If

            If _Participant IsNot Nothing Then
                _Participant.StopReceive()
            End If

            If _Sender IsNot Nothing Then
                'close sends
                Try
                    ' Failures while logging the endpoint are ignored, so that logging can never
                    ' block the teardown that follows.
                    If _Participant.LocalRTPEndpoint Is Nothing Then
                        AudioControl.LogRtpOut.WriteLine("{0} - Removing send participant ?", Me.ToString)
                    Else
                        AudioControl.LogRtpOut.WriteLine("{0} - Removing send participant {1}", Me.ToString, _Participant.LocalRTPEndpoint)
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

            If _speechEncoder IsNot Nothing Then
                _speechEncoder.Dispose()
                _speechEncoder = Nothing
            End If

            If _downSampler IsNot Nothing Then
                _downSampler.Dispose()
                _downSampler = Nothing
            End If

        End Sub

#Region " IDisposable Support "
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

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    Private _Streaming As System.Threading.Thread
    ''' <summary>
    ''' Gates the streaming loop: StartStream sets it, and StopStream resets it.
    ''' </summary>
    Private _RunStream As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Held for a whole pass of RunStream and by StartStream and StopStream. The _RtpOuts lock is
    ''' always taken inside it, never the other way round.
    ''' </summary>
    Private _StreamLock As New Object
    ''' <summary>
    ''' Nothing, which is DateTime.MinValue, means the clock has not started. It is started by the
    ''' first block of real data, or reset to Now by each shortage.
    ''' </summary>
    Private _WaveInClockTime As DateTime
    Private _Name As String
    Private _SourceIp As System.Net.IPAddress
    Private _RtpMOHFeed As LWRTPIn
    Private _Buffer As ByteStreamBuffer
    ''' <summary>
    ''' Keyed by phone call session Guid, so a call can have only one target.
    ''' </summary>
    Private _RtpOuts As New Dictionary(Of Guid, RTPOutAndEncoder)
    Private _MultiCastRtp As MulticastRTPIn
    ''' <summary>
    ''' Counts consecutive 20 ms passes that found too little buffered data; it is cleared by the
    ''' next successful read.
    ''' </summary>
    Private _InsufficientDataCount As Integer
    ''' <summary>
    ''' Tracks multicast membership, so repeated StartStream or StopStream calls join or leave the
    ''' group only once.
    ''' </summary>
    Private _Subscribed As Boolean

    ''' <summary>
    ''' Creates the receiver, jitter feed and buffer from the MOH parameters, then starts the
    ''' thread, which stays blocked until StartStream.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal sourceIp As System.Net.IPAddress, ByVal parameters As MohParameters, ByVal localIp As System.Net.IPAddress)
        Try
            Log.General.WriteLine("Creating LWMOHStream object with local IP {0}", localIp)
            _MultiCastRtp = New MulticastRTPIn(localIp)
            _RtpMOHFeed = New LWRTPIn(sourceIp, TimeSpan.FromMilliseconds(parameters.JitterPrefetch), TimeSpan.FromMilliseconds(parameters.JitterMax))
            _Buffer = New ByteStreamBuffer("LW MOH", parameters.Buffer, TimeSpan.FromMilliseconds(parameters.BufferPrefetch), TimeSpan.FromMilliseconds(parameters.BufferMax), TimeSpan.FromMilliseconds(parameters.BufferTruncate))


            _Name = name
            _Streaming = New System.Threading.Thread(AddressOf RunStream) With {.IsBackground = True}
            _Streaming.Name = Me.ToString & " streaming"
            _Streaming.Priority = Threading.ThreadPriority.Highest
            _Streaming.Start()

            _SourceIp = sourceIp
        Catch
            ' A partly built object is torn down before the exception is rethrown.
            CleanUp()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new encoder from the codec and sends to codec.ConnectionEndpoint. A Guid that is
    ''' already present is only logged and keeps its existing target. Returns the number of targets
    ''' after the change.
    ''' </summary>
    Public Function AddCall(ByVal phonecallSessionGuid As Guid, ByVal localEp As System.Net.IPEndPoint, ByVal codec As CodecDefinition) As Integer
        SyncLock _RtpOuts
            If Not _RtpOuts.ContainsKey(phonecallSessionGuid) Then
                Dim rtpOutAndEncoder As New RTPOutAndEncoder(codec, Encoder.CreateEncoder(codec), localEp, codec.ConnectionEndpoint)
                _RtpOuts.Add(phonecallSessionGuid, rtpOutAndEncoder)
                Log.General.WriteLine("{0} - Adding moh target is {1}", Me.ToString, rtpOutAndEncoder.Destination)
            Else
                Log.General.WriteWarning("{0} - failed to add moh target - already sending to {1}", Me.ToString, codec.ConnectionEndpoint)
            End If
            Return _RtpOuts.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Disposing the target closes its RTP session and encoder. An unknown Guid is logged. Returns
    ''' the number of targets left.
    ''' </summary>
    Public Function RemoveCall(ByVal phonecallSessionGuid As Guid) As Integer
        SyncLock _RtpOuts
            Dim rtpOutAndEncoder As RTPOutAndEncoder = Nothing
            If _RtpOuts.TryGetValue(phonecallSessionGuid, rtpOutAndEncoder) Then
                Log.General.WriteLine("{0} - Removing moh target was - {1}", Me.ToString, rtpOutAndEncoder.Destination)
                _RtpOuts.Remove(phonecallSessionGuid)
                rtpOutAndEncoder.Dispose()
            Else
                Log.General.WriteWarning("{0} - failed to remove moh target {1} - not found", Me.ToString, phonecallSessionGuid)
            End If
            Return _RtpOuts.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Each pass waits for the gate, moves everything received into the byte buffer, takes one 20
    ''' ms block, sends it to every target, and sleeps until the clock deadline.
    ''' </summary>
    Private Sub RunStream()
        Try
            'RTP->buffer->waveIn
            Dim waveInClockSpan = TimeSpan.FromMilliseconds(20)
            ' 144000 * 0.02 = 2880, times 2 gives 5760 bytes. That is 960 six-byte groups, which
            ' EncodeAndSend turns into 960 samples of 48 kHz audio.
            Dim waveDateBytesPer20msec As Integer = CInt(144000 * waveInClockSpan.TotalSeconds) * 2

            While True
                _RunStream.WaitOne()
                Try

                    SyncLock _StreamLock
                        ' Each jitter frame is drained packet by packet. Continue While goes back
                        ' to this inner loop without fetching a new frame, so the next frame is
                        ' fetched only once GetNextPacket returns Nothing.
                        Dim nextJitterBuffer As StreamCoders.Network.RTPFrame = _RtpMOHFeed.GetNextBuffer
                        While Not nextJitterBuffer Is Nothing
                            Dim rtpPacket As StreamCoders.Network.IRTPPacket = nextJitterBuffer.GetNextPacket
                            If rtpPacket Is Nothing Then
                            Else
                                _Buffer.Add(rtpPacket.DataPointer)
                                AudioControl.LogRtpIn.WriteVerbose("{0} - packet {1} taken from jitter buffer and added {2} samples to internal buffer.", Me.ToString, rtpPacket.SequenceNumber, CInt(rtpPacket.DataSize))
                                Continue While
                            End If
                            nextJitterBuffer = _RtpMOHFeed.GetNextBuffer
                        End While

                        Dim alwaysMusicBackground() As Byte = Nothing

                        'get next 20ms of music 48k 24bit
                        If Not _Buffer.Prefetching Then

                            ' While the buffer is still prefetching, no block is taken, nothing is
                            ' sent and the clock stays put.
                            alwaysMusicBackground = _Buffer.GetData(waveDateBytesPer20msec)
                            If alwaysMusicBackground Is Nothing Then
                                ' The check comes before the increment: shortages 1 to 51 raise
                                ' the count to 51, and the 52nd consecutive shortage stops the
                                ' stream. Continue While then skips the sleep and returns to
                                ' WaitOne, which blocks because StopStream reset the gate.
                                If _InsufficientDataCount > 50 Then
                                    AudioControl.LogRtpIn.WriteWarning("{0} - Insufficient MOH RTP data error received > 50 consecutive times, stopping stream ...", Me.ToString)
                                    StopStream()
                                    Continue While
                                End If
                                _InsufficientDataCount += 1
                                AudioControl.LogWaveIn.WriteWarning("{0} - Insufficient MOH RTP data buffered (required:{1} bytes, available:{2} bytes) - filling", Me.ToString, waveDateBytesPer20msec, _Buffer.BufferCount)
                                'filll with silence
                                ReDim alwaysMusicBackground(waveDateBytesPer20msec - 1)
                                ' ReDim gives an all-zero block, which is sent as silence.
                                ' Resetting the clock to Now drops any backlog, so the pass after
                                ' a shortage waits a full 20 ms.
                                _WaveInClockTime = Now
                            Else
                                _InsufficientDataCount = 0
                                AudioControl.LogWaveIn.WriteVerbose("{0} - got {1} bytes from RTP buffer. {2} more bytes waiting in MOH RTP stream buffer", Me.ToString, alwaysMusicBackground.Length, _Buffer.BufferCount)
                                ' Comparing with Nothing tests for DateTime.MinValue, which
                                ' StartStream sets.
                                If _WaveInClockTime = Nothing Then
                                    _WaveInClockTime = Now
                                    AudioControl.Log.WriteVerbose("{0} - Starting wave in clock at {1:HH:mm:ss.fff}", Me.ToString, _WaveInClockTime)
                                End If
                            End If
                            ' The deadline for this block is 20 ms past the previous one, which
                            ' keeps the output rate steady while data keeps arriving.
                            _WaveInClockTime = _WaveInClockTime.Add(waveInClockSpan)
                        End If


                        'determine Music
                        If Not alwaysMusicBackground Is Nothing AndAlso _WaveInClockTime <> Nothing Then
                            'OK we actually have the music data
                            SyncLock _RtpOuts
                                'encode and send to connected parties
                                For Each rtpOutAndEncoder As RTPOutAndEncoder In _RtpOuts.Values
                                    ' The same block goes to every target, and each target
                                    ' downsamples and encodes it separately.
                                    rtpOutAndEncoder.EncodeAndSend(alwaysMusicBackground)
                                Next
                            End SyncLock
                        End If

                    End SyncLock

                    'wait for the remainder of the 20ms clock
                    Dim waitSpan As TimeSpan = _WaveInClockTime - Now
                    ' Waits below 1 ms are skipped. A negative span, from falling behind or an
                    ' unstarted clock, means no sleep at all.
                    If waitSpan.TotalMilliseconds >= 1 Then System.Threading.Thread.Sleep(waitSpan)
                Catch ex As System.Threading.ThreadAbortException
                Catch ex As Exception
                    Log.General.WriteError(ex.ToString)
                End Try
            End While
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("LWMOHStream {0}", _Name)
    End Function


    ''' <summary>
    ''' Joins the feed's multicast group and sets the loop running, the reverse of StopStream.
    ''' The clock and the jitter buffer start afresh.
    ''' </summary>
    Public Sub StartStream()
        SyncLock _StreamLock
            Log.General.WriteLine("{0} - start stream", Me.ToString)
            _WaveInClockTime = Nothing
            _RtpMOHFeed.Reset()
            ' Received packets go straight to the jitter feed's RTPReceived from the multicast
            ' receiver.
            If Not _Subscribed Then
                Log.General.WriteLine("{0} - Subscribing to LW MOH stream - {1}", Me.ToString, _SourceIp)
                _MultiCastRtp.JoinMulticastGroup(_SourceIp, AddressOf _RtpMOHFeed.RTPReceived)
                _Subscribed = True
            End If
            _RunStream.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Closes the gate and leaves the multicast group, but keeps the targets and the buffered data.
    ''' StartStream can resume later.
    ''' </summary>
    Public Sub StopStream()
        SyncLock _StreamLock
            Log.General.WriteLine("{0} - stop stream", Me.ToString)
            _RunStream.Reset()
            If _Subscribed Then
                Log.General.WriteLine("{0} - Unsubscribing to LW MOH stream - {1}", Me.ToString, _SourceIp)
                _MultiCastRtp.DropMulticastGroup(_SourceIp)
                _Subscribed = False
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Stops streaming and aborts the thread before disposing targets, so no pass is still sending
    ''' while they are torn down. The feed and receiver are disposed last.
    ''' </summary>
    Private Sub CleanUp()
        StopStream()

        If _Streaming IsNot Nothing Then
            _Streaming.Abort()
            _Streaming = Nothing
        End If

        SyncLock _RtpOuts
            For Each rtpOutAndEncoder As RTPOutAndEncoder In _RtpOuts.Values
                rtpOutAndEncoder.Dispose()
            Next
            _RtpOuts.Clear()
        End SyncLock

        If _RtpMOHFeed IsNot Nothing Then _RtpMOHFeed.Dispose()
        If _MultiCastRtp IsNot Nothing Then _MultiCastRtp.Dispose()
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Later calls do nothing, so cleanup runs at most once.
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
