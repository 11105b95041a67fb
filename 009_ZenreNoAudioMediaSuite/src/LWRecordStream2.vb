' Records a studio and a caller multicast RTP audio feed into one joint-stereo file. Each feed
' arrives through its own MulticastRTPIn2 bound to a local address. Each receiver passes packets
' to an LWRTPIn jitter buffer, and a background worker drains these into per-feed
' ByteStreamBuffers, takes 100ms blocks, keeps the left channel of each and writes both together,
' pacing itself on a clock driven by the studio feed. StartStream releases the worker and joins
' both groups, StartRecording opens the file, and StopStream pauses the worker, leaves the groups
' and closes the file. Dispose does all of that, then aborts the worker and disposes the receivers
' and jitter buffers.
Imports System.Threading
Imports VelroTo.Common
Imports StreamCoders.Network
Imports StreamCoders.Network.StreamControl

Friend Class LWRecordStream2
    Implements IDisposable

#Region "Initialiser and fields"
    ''' <summary>
    ''' Manual-reset gate: the worker runs passes while it is set and blocks at WaitOne once
    ''' StopStream resets it.
    ''' </summary>
    Private _RunStream As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Taken by each worker pass, StartRecording and StopStream; StartStream does not take it.
    ''' </summary>
    Private _StreamLock As New Object
    ''' <summary>
    ''' DateTime.MinValue (Nothing) means not started. Otherwise it is the time the next 100ms block
    ''' is due, and the worker sleeps until then.
    ''' </summary>
    Private _WaveInClockTime As DateTime
    Private _Name As String
    Private _RecordFileName As String
    Private _RecordFileStream As IO.FileStream
    Private _Filler As Byte()        ' Same length as a 100ms block of audio data
    Public OutputDebugAudio As Boolean

    Private _StudioIp As System.Net.IPAddress
    Private _CallerIp As System.Net.IPAddress
    ''' <summary>
    ''' Local interface address that both receivers are bound to.
    ''' </summary>
    Private _LocalIp As System.Net.IPAddress

    Private _RtpStudio As LWRTPIn
    Private _RtpCaller As LWRTPIn

    ''' <summary>
    ''' Filled from the jitter buffers and read in 28800-byte blocks. While one reports Prefetching,
    ''' its feed is written as silence.
    ''' </summary>
    Private _StudioBuffer As New ByteStreamBuffer("Studio Buffer", 144000, TimeSpan.FromMilliseconds(500), TimeSpan.FromMilliseconds(10000), TimeSpan.FromMilliseconds(5000))
    Private _CallerBuffer As New ByteStreamBuffer("Caller Buffer", 144000, TimeSpan.FromMilliseconds(500), TimeSpan.FromMilliseconds(10000), TimeSpan.FromMilliseconds(5000))

    ''' <summary>
    ''' Each receiver is built with the RTPReceived handler of the matching jitter buffer, so
    ''' joining and dropping need no arguments.
    ''' </summary>
    Private _MultiCastRtpStudio As MulticastRTPIn2
    Private _MultiCastRtpCaller As MulticastRTPIn2
    ''' <summary>
    ''' Ensures each group is joined or dropped once across repeated StartStream and StopStream
    ''' calls.
    ''' </summary>
    Private _Subscribed As Boolean

    Private _Streaming As Threading.Thread

    Public ReadOnly Property RtpStudio() As LWRTPIn
        Get
            Return _RtpStudio
        End Get
    End Property
    Public ReadOnly Property RtpCaller() As LWRTPIn
        Get
            Return _RtpCaller
        End Get
    End Property
    ''' <summary>
    ''' Resets only the jitter buffers, not the ByteStreamBuffers.
    ''' </summary>
    Public Sub ResetRTP()
        _RtpStudio.Reset()
        _RtpCaller.Reset()
    End Sub
#End Region

#Region "Public interface"
    ''' <summary>
    ''' Each feed gets its own receiver on the local address and its own jitter buffer; the
    ''' worker starts at once and waits for StartStream.
    ''' </summary>
    Public Sub New(ByVal name As String, _
                   ByVal studioIp As System.Net.IPAddress, _
                   ByVal callerIp As System.Net.IPAddress, _
                   ByVal localIp As System.Net.IPAddress, _
                   ByVal recordFile As String)
        ' Receivers are built after the jitter buffers whose handlers they take. The thread starts
        ' last, once every field it uses is set.
        Try
            _Name = name
            _StudioIp = studioIp
            _CallerIp = callerIp
            _LocalIp = localIp
            _RecordFileName = recordFile
            _RtpStudio = New LWRTPIn(studioIp, TimeSpan.FromMilliseconds(120), TimeSpan.FromMilliseconds(500))
            _RtpCaller = New LWRTPIn(callerIp, TimeSpan.FromMilliseconds(120), TimeSpan.FromMilliseconds(500))
            _MultiCastRtpStudio = New MulticastRTPIn2(localIp, studioIp, AddressOf _RtpStudio.RTPReceived)
            _MultiCastRtpCaller = New MulticastRTPIn2(localIp, callerIp, AddressOf _RtpCaller.RTPReceived)

            _Streaming = New System.Threading.Thread(AddressOf RunStream) With {.IsBackground = True}
            _Streaming.Name = Me.ToString & " streaming"
            _Streaming.Priority = Threading.ThreadPriority.Highest
            _Streaming.Start()
        Catch
            ' The null checks in CleanUpRtp let this dispose only the parts built before the
            ' failure.
            Me.CleanUp()
            Throw
        End Try
    End Sub

    Public Sub StartStream()
        Log.General.WriteLine("{0} - Starting stream", Me.ToString)
        ' Forces the worker to restart the clock from Now on the next real studio block.
        _WaveInClockTime = Nothing
        Me.ResetRTP()
        ' The gate opens before the groups are joined, so a pass may run before any packet arrives
        ' and find the jitter buffers empty.
        _RunStream.Set()
        If Not _Subscribed Then
            _MultiCastRtpStudio.JoinMulticastGroup()
            _MultiCastRtpCaller.JoinMulticastGroup()
            _Subscribed = True
        End If
        Log.General.WriteLine("{0} - Started LWRecord stream", Me.ToString)
    End Sub
    Public Sub StartRecording()
        SyncLock _StreamLock
            ' Closes any open file first. FileMode.Create truncates or creates, so every call
            ' restarts the recording empty.
            If _RecordFileStream IsNot Nothing Then _RecordFileStream.Dispose() : _RecordFileStream = Nothing
            Try
                _RecordFileStream = New IO.FileStream(_RecordFileName, IO.FileMode.Create, IO.FileAccess.Write)
            Catch Ex As Exception
                ' Logged, not thrown. The field stays Nothing, so no audio is written until a
                ' later call succeeds.
                Log.General.WriteError("{0} - Creating record file stream - {1}", Me.ToString, Ex.ToString)
            End Try
        End SyncLock
    End Sub
#End Region

#Region "Thread proc"
    Private Sub RunStream()
        Try
            Const audioSampleFrequency As Integer = 48000
            Const waveInPacketSize As Integer = 3
            Dim packetPeriod As TimeSpan = TimeSpan.FromMilliseconds(100)
            ' 100ms of 24-bit stereo at 48kHz is 48000 × 3 × 0.1 × 2 = 28800 bytes.
            ' BufferedStreamHalf, 14400, is one channel, which is the size of the block each feed
            ' gives after the split.
            Dim BufferedStreamLength As Integer = CInt(audioSampleFrequency * waveInPacketSize * packetPeriod.TotalSeconds * 2)
            Dim BufferedStreamHalf As Integer = CInt(audioSampleFrequency * waveInPacketSize * packetPeriod.TotalSeconds)

            Do While True
                ' Waits here whenever the stream is stopped.
                _RunStream.WaitOne()

                Try
                    SyncLock _StreamLock
                        ' Buffer 100ms of RTP data
                        While (_StudioBuffer.BufferCount < BufferedStreamLength)
                            ' Whole frames are moved until at least 28800 bytes are held or no
                            ' frame is ready, so the buffer can overshoot 28800 by up to one
                            ' frame.
                            Dim studioRtpFrame As StreamCoders.Network.RTPFrame = _RtpStudio.GetNextBuffer()
                            If studioRtpFrame Is Nothing Then Exit While

                            Dim studioSampleCount As Integer = 0
                            While (True)
                                Dim studioRtpPacket As IRTPPacket = studioRtpFrame.GetNextPacket
                                If studioRtpPacket Is Nothing Then Exit While

                                _StudioBuffer.Add(studioRtpPacket.DataPointer)
                                ' Holds only the last packet's size, and only for logging.
                                studioSampleCount = CInt(studioRtpPacket.DataSize)
                                AudioControl.LogRtpIn.WriteVerbose("{0} - packet {1} taken from jitter buffer and added {2} samples to internal buffer.", Me.ToString, studioRtpPacket.SequenceNumber, studioSampleCount)
                            End While
                        End While

                        ' Filled independently of the studio feed; either feed may be short on a
                        ' given pass.
                        While (_CallerBuffer.BufferCount < BufferedStreamLength)
                            Dim callerRtpFrame As StreamCoders.Network.RTPFrame = _RtpCaller.GetNextBuffer()
                            If callerRtpFrame Is Nothing Then Exit While

                            Dim callerSampleCount As Integer = 0
                            While (True)
                                Dim callerRtpPacket As IRTPPacket = callerRtpFrame.GetNextPacket
                                If callerRtpPacket Is Nothing Then Exit While

                                _CallerBuffer.Add(callerRtpPacket.DataPointer)
                                callerSampleCount = CInt(callerRtpPacket.DataSize)
                                AudioControl.LogRtpIn.WriteVerbose("{0} - packet {1} taken from jitter buffer and added {2} samples to internal buffer.", Me.ToString, callerRtpPacket.SequenceNumber, callerSampleCount)
                            End While
                        End While

                        ' Get more RTP data
                        Dim studioReadData As Byte() = Nothing
                        ' A prefetching buffer gives 14400 zero bytes and leaves the clock alone.
                        If Not _StudioBuffer.Prefetching Then
                            studioReadData = _StudioBuffer.GetData(BufferedStreamLength)
                            ' Underrun: silence is used and the clock resets to Now. After the
                            ' 100ms add below, the worker sleeps about 100ms rather than spinning.
                            If studioReadData Is Nothing Then
                                AudioControl.LogWaveIn.WriteWarning("{0} - Insufficient studio RTP data buffered (required:{1} bytes, available:{2} bytes) - filling", Me.ToString, 48000 * packetPeriod.TotalSeconds * waveInPacketSize * 2, _StudioBuffer.BufferCount)
                                studioReadData = New Byte(BufferedStreamHalf - 1) {}
                                _WaveInClockTime = Now
                            Else
                                AudioControl.LogWaveIn.WriteVerbose("{0} - got {1} bytes from RTP buffer. {2} more bytes waiting in studio RTP stream buffer", Me.ToString, studioReadData.Length, _StudioBuffer.BufferCount)
                                ' Of each 28800-byte stereo block, only the left 14400 bytes are
                                ' kept, with each 24-bit sample's byte order reversed.
                                studioReadData = Pan.SplitJointStereo(24, studioReadData).Left
                                studioReadData = Endian.Reverse(24, studioReadData)
                                ' The first real block after StartStream starts the clock.
                                If _WaveInClockTime = Nothing Then
                                    _WaveInClockTime = Now
                                    AudioControl.Log.WriteVerbose("{0} - Starting wave in clock at {1:HH:mm:ss.fff}", Me.ToString, _WaveInClockTime)
                                End If
                            End If
                            ' Advances by 100ms per block, whether the block was real or silence.
                            ' For example, five blocks after a start at 10:00:00.000 put the clock
                            ' at 10:00:00.500.
                            _WaveInClockTime = _WaveInClockTime.Add(packetPeriod)
                        Else
                            studioReadData = New Byte(BufferedStreamHalf - 1) {}
                        End If
                        Dim callerReadData As Byte() = Nothing
                        ' The caller feed is handled alike but never moves the clock, so only
                        ' studio data sets the pace.
                        If Not _CallerBuffer.Prefetching Then
                            callerReadData = _CallerBuffer.GetData(BufferedStreamLength)
                            If callerReadData Is Nothing Then
                                AudioControl.LogWaveIn.WriteWarning("{0} - Insufficient caller RTP data buffered (required:{1} bytes, available:{2} bytes) - filling", Me.ToString, 48000 * packetPeriod.TotalSeconds * waveInPacketSize * 2, _CallerBuffer.BufferCount)
                                callerReadData = New Byte(BufferedStreamHalf - 1) {}
                            Else
                                AudioControl.LogWaveIn.WriteVerbose("{0} - got {1} bytes from RTP buffer. {2} more bytes waiting in caller RTP stream buffer", Me.ToString, callerReadData.Length, _CallerBuffer.BufferCount)
                                callerReadData = Pan.SplitJointStereo(24, callerReadData).Left
                                callerReadData = Endian.Reverse(24, callerReadData)
                            End If
                        Else
                            callerReadData = New Byte(BufferedStreamHalf - 1) {}
                        End If

                        ' Nothing is written until the clock has started and a file is open. Each
                        ' write joins one 14400-byte block from each feed.
                        If _WaveInClockTime > Nothing AndAlso _RecordFileStream IsNot Nothing Then
                            Dim stereoAudioData As Byte() = Pan.GetJointStereo(24, studioReadData, callerReadData)
                            _RecordFileStream.Write(stereoAudioData, 0, stereoAudioData.Length)
                        End If
                    End SyncLock

                    ' Pace the thread to ensure that data availability is even
                    Dim TimeToNextRead As TimeSpan = _WaveInClockTime - Now
                    ' Sleeps outside the lock, so StopStream and StartRecording can run meanwhile.
                    ' A clock that is unset or already past gives a negative wait and no sleep.
                    If TimeToNextRead.TotalMilliseconds >= 1 Then
                        Threading.Thread.Sleep(TimeToNextRead)
                    End If
                Catch ex As ThreadAbortException
                Catch ex As Exception
                    ' A ThreadAbortException from CleanUp is swallowed above and raised again by
                    ' the runtime at the end of that handler, so it reaches the outer catch and
                    ' ends the thread. Any other error is logged and the next pass runs.
                    Log.General.WriteError(ex.ToString)
                End Try
            Loop

        Catch ex As ThreadAbortException
        Catch Ex As Exception
            Log.General.WriteError(Ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Used as the thread name prefix and in every log line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("LWRecordStream2 {0}", _Name)
    End Function
#End Region


#Region "Start and Stop Stream"
    Public Sub StopStream()
        SyncLock _StreamLock
            Log.General.WriteLine("{0} - stop stream", Me.ToString)
            ' Because this happens under the lock, a running pass finishes before the worker stops
            ' at WaitOne.
            _RunStream.Reset()
            If _Subscribed Then
                _MultiCastRtpStudio.DropMulticastGroup()
                _MultiCastRtpCaller.DropMulticastGroup()
                _Subscribed = False
            End If

            If _RecordFileStream IsNot Nothing Then
                ' Flushed and disposed under the lock so no pass writes during the close.
                _RecordFileStream.Flush()
                _RecordFileStream.Dispose()
                _RecordFileStream = Nothing
            End If
        End SyncLock
    End Sub
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Receivers are disposed before the jitter buffers they feed. Each field is set to Nothing so
    ''' a second call skips it.
    ''' </summary>
    Private Sub CleanUpRtp()
        If _MultiCastRtpStudio IsNot Nothing Then _MultiCastRtpStudio.Dispose() : _MultiCastRtpStudio = Nothing
        If _MultiCastRtpCaller IsNot Nothing Then _MultiCastRtpCaller.Dispose() : _MultiCastRtpCaller = Nothing
        If _RtpStudio IsNot Nothing Then _RtpStudio.Dispose() : _RtpStudio = Nothing
        If _RtpCaller IsNot Nothing Then _RtpCaller.Dispose() : _RtpCaller = Nothing
    End Sub
    Private Sub CleanUp()
        Me.StopStream()
        ' Runs after StopStream has dropped the groups and closed the file. The receivers and
        ' jitter buffers are released only after the abort.
        If _Streaming IsNot Nothing Then _Streaming.Abort() : _Streaming = Nothing
        CleanUpRtp()
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The cleanup body runs at most once; later calls only set the flag.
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
