' Records two multicast RTP audio feeds, studio and caller, into one file as joint stereo. A
' single MulticastRTPIn receiver hands each group's packets to its own LWRTPIn jitter buffer. A
' background worker moves those packets into per-feed ByteStreamBuffers, takes 100ms blocks, keeps
' the left channel of each feed and writes the two together. StartStream joins the groups and
' releases the worker, StartRecording opens the output file, and StopStream pauses the worker,
' leaves the groups and closes the file. These three calls and each worker pass share _StreamLock,
' so the file and the subscription change only between passes.
Imports System.Threading
Imports VelroTo.Common
Imports StreamCoders.Network
Imports StreamCoders.Network.StreamControl

Friend Class LWRecordStream
    Implements IDisposable

#Region "Initialiser and fields"
    ''' <summary>
    ''' Manual-reset gate for the worker. While it is set, passes keep running; once StopStream
    ''' resets it, the worker blocks at WaitOne before its next pass.
    ''' </summary>
    Private _RunStream As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Held by the worker for a whole pass and by StartStream, StartRecording and StopStream.
    ''' </summary>
    Private _StreamLock As New Object
    ''' <summary>
    ''' Paces the worker. DateTime.MinValue (Nothing) means not started. Once started, it moves
    ''' 100ms ahead per studio block and the worker sleeps until it.
    ''' </summary>
    Private _WaveInClockTime As DateTime
    Private _Name As String
    Private _RecordFileName As String
    Private _RecordFileStream As IO.FileStream
    Private _Filler As Byte()        ' Same length as a 100ms block of audio data
    Public OutputDebugAudio As Boolean

    Private _StudioIp As System.Net.IPAddress
    Private _CallerIp As System.Net.IPAddress

    Private _RtpStudio As LWRTPIn
    Private _RtpCaller As LWRTPIn

    ''' <summary>
    ''' The worker reads these in 28800-byte blocks. While a buffer reports Prefetching, that feed
    ''' is written as silence.
    ''' </summary>
    Private _StudioBuffer As New ByteStreamBuffer("Studio Buffer", 144000, TimeSpan.FromMilliseconds(500), TimeSpan.FromMilliseconds(10000), TimeSpan.FromMilliseconds(5000))
    Private _CallerBuffer As New ByteStreamBuffer("Caller Buffer", 144000, TimeSpan.FromMilliseconds(500), TimeSpan.FromMilliseconds(10000), TimeSpan.FromMilliseconds(5000))

    ''' <summary>
    ''' One receiver serves both groups. StartStream registers each group with the RTPReceived
    ''' handler of its jitter buffer.
    ''' </summary>
    Private _MultiCastRtp As MulticastRTPIn
    ''' <summary>
    ''' True while both groups are joined, so repeated StartStream or StopStream calls join or drop
    ''' each group only once.
    ''' </summary>
    Private _Subscribed As Boolean

    Private _RecordingControl As Char

    Private _Streaming As Threading.Thread

    Public Sub New(ByVal recordingControl As Char, _
                   ByVal name As String, _
                   ByVal studioIp As System.Net.IPAddress, _
                   ByVal callerIp As System.Net.IPAddress, _
                   ByVal recordFile As String)
        ' The worker starts here but waits on _RunStream. It never reads the addresses; only
        ' StartStream and StopStream use them, and neither can run before the constructor returns.
        Try
            _MultiCastRtp = New MulticastRTPIn(Nothing)
            _RecordingControl = recordingControl

            _RtpStudio = New LWRTPIn(studioIp, TimeSpan.FromMilliseconds(120), TimeSpan.FromMilliseconds(500))
            _RtpCaller = New LWRTPIn(callerIp, TimeSpan.FromMilliseconds(120), TimeSpan.FromMilliseconds(500))

            _Name = name
            _RecordFileName = recordFile
            _Streaming = New System.Threading.Thread(AddressOf RunStream) With {.IsBackground = True}
            _Streaming.Name = Me.ToString & " streaming"
            _Streaming.Priority = Threading.ThreadPriority.Highest
            _Streaming.Start()

            _StudioIp = studioIp
            _CallerIp = callerIp

        Catch
            ' Stops and aborts whatever was built, then rethrows the original exception.
            Me.CleanUp()
            Throw
        End Try
    End Sub
#End Region

#Region "Public interface"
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
    ''' Resets only the two jitter buffers. The ByteStreamBuffers keep whatever they already hold.
    ''' </summary>
    Public Sub ResetRTP()
        _RtpStudio.Reset()
        _RtpCaller.Reset()
    End Sub
    ''' <summary>
    ''' Joins both groups and sets the worker running, the reverse of StopStream. The clock and the
    ''' jitter buffers start afresh, so time spent stopped is not made up.
    ''' </summary>
    Public Sub StartStream()
        SyncLock _StreamLock
            Log.General.WriteLine("{0} - Starting stream", Me.ToString)
            ' MinValue makes the worker restart the clock from Now on the next real studio block.
            _WaveInClockTime = Nothing
            Me.ResetRTP()
            If Not _Subscribed Then
                _MultiCastRtp.JoinMulticastGroup(_StudioIp, AddressOf _RtpStudio.RTPReceived)
                _MultiCastRtp.JoinMulticastGroup(_CallerIp, AddressOf _RtpCaller.RTPReceived)
                _Subscribed = True
            End If
            ' Set last and inside the lock, so the worker's first pass sees the joined groups and
            ' the reset clock.
            _RunStream.Set()
        End SyncLock
    End Sub

    Public Sub StartRecording()
        SyncLock _StreamLock
            ' Any open file is closed first. FileMode.Create then truncates or creates the file,
            ' so each call starts the recording empty.
            If _RecordFileStream IsNot Nothing Then _RecordFileStream.Dispose() : _RecordFileStream = Nothing
            Try
                _RecordFileStream = New IO.FileStream(_RecordFileName, IO.FileMode.Create, IO.FileAccess.Write)
            Catch Ex As Exception
                ' The failure is logged, not thrown. The field stays Nothing, and the worker
                ' writes nothing until a later call succeeds.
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
            ' Bytes in 100ms of 24-bit stereo at 48kHz: 48000 × 3 × 0.1 × 2 = 28800.
            ' BufferedStreamHalf is one channel of that, 14400, which is the size of a
            ' left-channel block and of a silence block.
            Dim BufferedStreamLength As Integer = CInt(audioSampleFrequency * waveInPacketSize * packetPeriod.TotalSeconds * 2)
            Dim BufferedStreamHalf As Integer = CInt(audioSampleFrequency * waveInPacketSize * packetPeriod.TotalSeconds)

            Do While True
                ' Blocks while stopped.
                _RunStream.WaitOne()

                Try
                    SyncLock _StreamLock
                        ' Buffer 100ms of RTP data
                        While (_StudioBuffer.BufferCount < BufferedStreamLength)
                            ' Whole frames are moved until the buffer holds at least 28800 bytes
                            ' or the jitter buffer returns Nothing. The buffer can therefore end
                            ' above 28800 by up to one frame.
                            Dim studioRtpFrame As StreamCoders.Network.RTPFrame = _RtpStudio.GetNextBuffer()
                            If studioRtpFrame Is Nothing Then Exit While

                            Dim studioSampleCount As Integer = 0
                            While (True)
                                Dim studioRtpPacket As IRTPPacket = studioRtpFrame.GetNextPacket
                                If studioRtpPacket Is Nothing Then Exit While

                                _StudioBuffer.Add(studioRtpPacket.DataPointer)
                                ' Only the last packet's size is kept, and only for the log line.
                                studioSampleCount = CInt(studioRtpPacket.DataSize)
                                AudioControl.LogRtpIn.WriteVerbose("{0} - packet {1} taken from jitter buffer and added {2} samples to internal buffer.", Me.ToString, studioRtpPacket.SequenceNumber, studioSampleCount)
                            End While
                        End While

                        ' The caller feed is filled the same way, whether or not the studio feed
                        ' had data.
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
                        ' While the buffer is prefetching, the studio feed becomes 14400 bytes of
                        ' silence and the clock does not move.
                        If Not _StudioBuffer.Prefetching Then
                            studioReadData = _StudioBuffer.GetData(BufferedStreamLength)
                            ' With too little data, silence is used and the clock resets to Now.
                            ' After the add below, the worker waits a full 100ms: Now 10:00:00.000
                            ' gives a clock of 10:00:00.100.
                            If studioReadData Is Nothing Then
                                AudioControl.LogWaveIn.WriteWarning("{0} - Insufficient studio RTP data buffered (required:{1} bytes, available:{2} bytes) - filling", Me.ToString, 48000 * packetPeriod.TotalSeconds * waveInPacketSize * 2, _StudioBuffer.BufferCount)
                                studioReadData = New Byte(BufferedStreamHalf - 1) {}
                                _WaveInClockTime = Now
                            Else
                                AudioControl.LogWaveIn.WriteVerbose("{0} - got {1} bytes from RTP buffer. {2} more bytes waiting in studio RTP stream buffer", Me.ToString, studioReadData.Length, _StudioBuffer.BufferCount)
                                ' Keeps the left half of the 28800-byte stereo block, giving 14400
                                ' bytes, then reverses the byte order of each 24-bit sample.
                                studioReadData = Pan.SplitJointStereo(24, studioReadData).Left
                                studioReadData = Endian.Reverse(24, studioReadData)
                                If _WaveInClockTime = Nothing Then
                                    _WaveInClockTime = Now
                                    AudioControl.Log.WriteVerbose("{0} - Starting wave in clock at {1:HH:mm:ss.fff}", Me.ToString, _WaveInClockTime)
                                End If
                            End If
                            ' Advances once per block, read or filled, so the clock counts audio
                            ' time. If the worker falls behind, the clock is in the past and it
                            ' does not sleep until it catches up.
                            _WaveInClockTime = _WaveInClockTime.Add(packetPeriod)
                        Else
                            studioReadData = New Byte(BufferedStreamHalf - 1) {}
                        End If
                        Dim callerReadData As Byte() = Nothing
                        ' Follows the same rules but never touches the clock; only the studio feed
                        ' paces the output.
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

                        ' Writes only once the clock has started (is later than MinValue) and a
                        ' file is open. Each write is one 100ms block of the two channels joined.
                        If _WaveInClockTime > Nothing AndAlso _RecordFileStream IsNot Nothing Then
                            Dim stereoAudioData As Byte() = Pan.GetJointStereo(24, studioReadData, callerReadData)
                            _RecordFileStream.Write(stereoAudioData, 0, stereoAudioData.Length)
                        End If
                    End SyncLock

                    ' Pace the thread to ensure that data availability is even
                    Dim TimeToNextRead As TimeSpan = _WaveInClockTime - Now
                    ' The sleep happens outside the lock, so StopStream and StartRecording can run
                    ' in the meantime. Example: clock 10:00:00.300 and Now 10:00:00.220 gives an
                    ' 80ms sleep. If the clock is unset or behind, the difference is negative and
                    ' the next pass follows at once.
                    If TimeToNextRead.TotalMilliseconds >= 1 Then
                        Threading.Thread.Sleep(TimeToNextRead)
                    End If
                Catch ex As ThreadAbortException
                Catch ex As Exception
                    ' A ThreadAbortException from CleanUp is caught silently above. The runtime
                    ' raises it again at the end of that handler, so it ends the thread through
                    ' the outer catch. Other errors are logged and the loop moves on to the next
                    ' pass.
                    Log.General.WriteError(ex.ToString)
                End Try
            Loop

        Catch ex As ThreadAbortException
        Catch Ex As Exception
            Log.General.WriteError(Ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Used for the thread name and as the prefix of every log line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("LWRecordStream {0}", _Name)
    End Function
#End Region


#Region "Start and Stop Stream"
    Public Sub StopStream()
        SyncLock _StreamLock
            Log.General.WriteLine("{0} - stop stream", Me.ToString)
            ' Because the reset happens under the lock, any pass already running finishes first;
            ' the worker then blocks at WaitOne on its next loop.
            _RunStream.Reset()
            If _Subscribed Then
                _MultiCastRtp.DropMulticastGroup(_StudioIp)
                _MultiCastRtp.DropMulticastGroup(_CallerIp)
                _Subscribed = False
            End If

            If _RecordFileStream IsNot Nothing Then
                ' Closed under the lock so a pass cannot write in the middle of the close. A later
                ' StartRecording recreates the file empty.
                _RecordFileStream.Flush()
                _RecordFileStream.Dispose()
                _RecordFileStream = Nothing
            End If
        End SyncLock
    End Sub
#End Region

#Region "IDisposable Support"
    Private Sub CleanUp()
        Me.StopStream()
        ' StopStream runs first, so the groups are dropped and the file is closed before the
        ' worker is aborted.
        If _Streaming IsNot Nothing Then _Streaming.Abort() : _Streaming = Nothing
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Cleanup runs once. Later calls only set the flag again.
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
