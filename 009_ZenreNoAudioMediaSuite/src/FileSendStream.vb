' Reads an audio file in 20 ms frames and sends each frame as RTP to every registered call, paced
' by a dedicated background thread. StartStream opens the file and a resampler to 48 kHz, then
' releases the thread, which is blocked on _RunStream until then. Each pass converts the frame to
' floats, resamples it to 48 kHz, then SendRTP resamples it again to each call's rate before
' encoding and sending. StopStream, which also runs when the file ends, closes the file and
' resampler under _StreamLock, so a frame in progress always finishes first. StartStream must not
' be called again until StopStream has run.
Imports System.IO
Imports VelroTo.Common

Public Class FileSendStream
    Implements IDisposable

    Private _Streaming As System.Threading.Thread
    ''' <summary>
    ''' Gates the streaming loop: StartStream sets it, StopStream resets it, and the loop blocks in
    ''' WaitOne while it is reset.
    ''' </summary>
    Private _RunStream As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Held for a whole frame by RunStream and by StopStream, so _FileIn and _Resampler are never
    ''' disposed while a frame is being read or resampled.
    ''' </summary>
    Private _StreamLock As New Object
    ''' <summary>
    ''' Deadline for the end of the current frame: set to Now by StartStream and moved on 20 ms per
    ''' frame, so pacing comes from this clock rather than from processing time.
    ''' </summary>
    Private _WaveInClockTime As DateTime
    ''' <summary>
    ''' The list is also the lock object shared by AddCall, RemoveCall and SendRTP.
    ''' </summary>
    Private _RtpCall As New List(Of AudioDeviceCallMediaSuite)
    Private _Name As String
    Private _FileIn As FileIn
    Public Event PlayEnd As EventHandler
    Private _Resampler As libresampleInterface
    Private _Filename As String


    Public Sub New(ByVal name As String)
        _Name = name
        _Streaming = New System.Threading.Thread(AddressOf RunStream) With {.IsBackground = True}
        _Streaming.Name = Me.ToString & " streaming"
        _Streaming.Priority = Threading.ThreadPriority.Highest
        _Streaming.Start()
    End Sub

    Public Sub AddCall(ByVal pc As AudioDeviceCallMediaSuite)
        SyncLock _RtpCall
            _RtpCall.Add(pc)
        End SyncLock
    End Sub

    Public Sub RemoveCall(ByVal pc As AudioDeviceCallMediaSuite)
        SyncLock _RtpCall
            _RtpCall.Remove(pc)
        End SyncLock
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return _Filename
        End Get
    End Property

    ''' <summary>
    ''' Throws if a stream is already open, so StopStream must run (or PlayEnd must have fired)
    ''' before a second call.
    ''' </summary>
    Public Sub StartStream(ByVal fileName As String, ByVal playLoop As Boolean)
        Log.General.WriteLine("{0} - Starting stream file '{1}'", Me.ToString, fileName)

        If _FileIn IsNot Nothing Then
            Throw New ApplicationException("_FileIn is already instantiated")
        End If

        If _Resampler IsNot Nothing Then
            Throw New ApplicationException("_Resampler is already instantiated")
        End If

        _Filename = fileName
        _FileIn = New FileIn(fileName, playLoop)
        ' The ratio brings the file's rate up to 48 kHz: an 8000 Hz file gives 6.0, and a 48000 Hz
        ' file gives 1.0.
        _Resampler = New libresampleInterface(48000 / _FileIn.SampleRate)
        _WaveInClockTime = Now
        ' Released only after the file, resampler and clock are assigned, so the loop never sees
        ' them half set up.
        _RunStream.Set()
    End Sub

    ''' <summary>
    ''' Loops for the life of the thread. Each pass waits for the gate, processes one frame under
    ''' _StreamLock, then sleeps until the frame's deadline. The timing warnings fire when more than
    ''' 10 ms has passed since the pass began.
    ''' </summary>
    Private Sub RunStream()
        Try
            While True
                _RunStream.WaitOne()
                Dim timeEntered As Date = Now
                Try
                    SyncLock _StreamLock
                        ' A delay here means StopStream or another holder kept the lock.
                        If (Now - timeEntered) > TimeSpan.FromMilliseconds(10) Then
                            Log.General.WriteWarning("{0} - RunStream in synclock - Excessive processing time - {1}ms", Me.ToString, (Now - timeEntered).TotalMilliseconds)
                        End If
                        ' The gate can still be open after the file was cleared, in which case the
                        ' pass does nothing.
                        If Not _FileIn Is Nothing Then
                            ' Advanced before reading, so the sleep below waits for the end of
                            ' this 20 ms frame.
                            _WaveInClockTime = _WaveInClockTime.Add(TimeSpan.FromMilliseconds(20))
                            Dim data() As Byte = _FileIn.GetNextBytes

                            If (Now - timeEntered) > TimeSpan.FromMilliseconds(10) Then
                                Log.General.WriteWarning("{0} - RunStream got next bytes - Excessive processing time - {1}ms", Me.ToString, (Now - timeEntered).TotalMilliseconds)
                            End If

                            ' Nothing marks the end of the file. StopStream closes the gate and
                            ' releases the file, and PlayEnd is then raised on the streaming
                            ' thread while _StreamLock is still held; the nested lock is allowed
                            ' because Monitor locks are re-entrant.
                            If data Is Nothing Then
                                StopStream()
                                RaiseEvent PlayEnd(Me, EventArgs.Empty)
                            Else
                                Dim singleData() As Single = Helper.Convert16bitToFloatData(data)
                                Dim singleDataResampled() As Single = _Resampler.Resample(singleData)

                                If (Now - timeEntered) > TimeSpan.FromMilliseconds(10) Then
                                    Log.General.WriteWarning("{0} - RunStream reampled - Excessive processing time - {1}ms", Me.ToString, (Now - timeEntered).TotalMilliseconds)
                                End If

                                SendRTP(singleDataResampled)

                                If (Now - timeEntered) > TimeSpan.FromMilliseconds(10) Then
                                    Log.General.WriteWarning("{0} - RunStream sent RTP - Excessive processing time - {1}ms", Me.ToString, (Now - timeEntered).TotalMilliseconds)
                                End If
                            End If
                        End If
                    End SyncLock
                    ' When processing falls behind, waitSpan is negative, so nothing sleeps and
                    ' the following frames run back to back until the clock is caught up.
                    Dim waitSpan As TimeSpan = _WaveInClockTime - Now
                    If waitSpan.TotalMilliseconds > 0 Then
                        System.Threading.Thread.Sleep(waitSpan)
                    End If
                Catch ex As System.Threading.ThreadAbortException
                Catch ex As Exception
                    ' An error in one frame is logged and the loop goes on with the next frame.
                    Log.General.WriteError(ex.ToString)
                End Try
            End While
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            Log.General.WriteError("{0} - {1}", Me.ToString, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each call gets its own copy of the 48 kHz frame, resampled through that call's
    ''' ResamplerFromNative, converted to 16-bit and encoded by that call's encoder. Because the Try
    ''' encloses the loop, an exception for one call skips the remaining calls for this frame.
    ''' </summary>
    Private Sub SendRTP(ByVal waveInFloat() As Single)
        Try
            Log.General.WriteVerbose("{0} - SendRTP", Me.ToString)


            Dim i As Integer
            ' Holding the list lock makes AddCall and RemoveCall wait until this frame has gone to
            ' every call.
            SyncLock _RtpCall
                For Each pc As AudioDeviceCallMediaSuite In _RtpCall
                    'resample data to phonecall sample rate 
                    Dim waveData() As Single = pc.ResamplerFromNative.Resample(waveInFloat)

                    Dim outbuffer() As Byte = Helper.ConvertFloatTo16bitData(waveData)
                    'encode the data using this audio device's encoder and dispose of the frame after the rtp session has sent it

                    Using phoneCallEncodedFrame As StreamCoders.Network.RTPFrame = pc.Encoder.EncodeToFrame(outbuffer)
                        ' A Nothing frame means the encoder produced no packet for this input, so
                        ' nothing is sent for this call.
                        If phoneCallEncodedFrame Is Nothing Then
                            AudioControl.Log.WriteVerbose("{0} - encoder returned no packet", Me.ToString)
                        Else
                            'send encoded rtp frame to remote end using the RTP Session for this phonecall
                            pc.RtpOut.Send(phoneCallEncodedFrame)
                        End If
                    End Using
                    i += 1
                Next
            End SyncLock
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("FileSendStream {0}", _Name)
    End Function

    ''' <summary>
    ''' Can be called repeatedly. With nothing open it only closes the gate and clears the file
    ''' name.
    ''' </summary>
    Public Sub StopStream()
        SyncLock _StreamLock
            Log.General.WriteVerbose("{0} - stop stream", Me.ToString)
            _RunStream.Reset()
            If Not _FileIn Is Nothing Then
                _FileIn.Dispose()
                _FileIn = Nothing
            End If
            If Not _Resampler Is Nothing Then
                _Resampler.Dispose()
                _Resampler = Nothing
            End If
            _Filename = Nothing
        End SyncLock

    End Sub

    ''' <summary>
    ''' Stops first so the file is released, then aborts the thread; RunStream swallows the
    ''' ThreadAbortException.
    ''' </summary>
    Private Sub CleanUp()
        StopStream()

        If _Streaming IsNot Nothing Then
            _Streaming.Abort()
            _Streaming = Nothing
        End If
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
