' Collects incoming call audio on a dedicated high-priority background thread, downsamples it to 8
' kHz 16-bit PCM and runs each registered call's DTMF detector over it. AddCall and RemoveCall
' attach and detach per-call detectors under the shared stream lock, which the worker also holds
' for a whole pass, so list changes never interleave with a pass. StartStream clears each call's
' incoming RTP buffer and releases the worker. StopStream blocks the worker before its next pass.
' Detected digits are handed to the thread pool, which notifies the call and raises DTMFDetected
' away from the streaming thread.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Imports ZenreNo.Audio.CodecBase
Imports Resampler.NET
Imports System.Threading
Imports VelroTo.Common
Imports StreamCoders.Network

Public Class DTMFReceiveStream : Implements IDisposable

    ''' <summary>
    ''' Calls whose audio is scanned; guarded by _StreamLock because the worker iterates it while
    ''' AddCall and RemoveCall change it.
    ''' </summary>
    Private _RtpCall As New List(Of AudioDeviceCallMediaSuite)
#Region "Streaming"
    Private _Streaming As Thread
    Private _RunStream As New ManualResetEvent(False)
    Private _StreamLock As New Object
    ''' <summary>
    ''' Virtual clock for when the next pass is due; each pass adds one packet duration and the
    ''' worker sleeps until it, so the pace follows wall time rather than processing cost.
    ''' </summary>
    Private _WaveInClockTime As Date
    Private _Name As String
    Public Event DTMFDetected As EventHandler(Of DTMFReceivedEventArgs)

    Private _Resampler As libresampleInterface

#End Region

#Region "Constructors"
    Public Sub New(ByVal name As String)
        _Name = name

        ' The thread starts at once but blocks on _RunStream until StartStream sets it.
        _Streaming = New Thread(AddressOf RunStream) With {.IsBackground = True}
        _Streaming.Name = ToString() & " streaming"
        _Streaming.Priority = ThreadPriority.Highest
        _Streaming.Start()

        ' Ratio 8000/48000 = 1/6, so a 20 ms block of 960 samples at 48 kHz becomes about 160
        ' samples at 8 kHz, the rate the detectors are set to.
        _Resampler = New libresampleInterface(8000 / 48000)

    End Sub

#Region "Finalisers/Dispose"
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Cleanup runs once and only for an explicit Dispose; the disposing = False path only
        ' marks the object disposed.
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Stopping first blocks the worker before its next pass; the thread is then aborted and only
    ''' after that is the resampler it uses disposed.
    ''' </summary>
    Private Sub CleanUp()
        StopStream()

        If (_Streaming IsNot Nothing) Then
            _Streaming.Abort()
            _Streaming = Nothing
        End If

        If (_Resampler IsNot Nothing) Then
            _Resampler.Dispose()
            _Resampler = Nothing
        End If

    End Sub
#End Region

#End Region

#Region "public variables"

    Public Sub AddCall(ByVal pc As AudioDeviceCallMediaSuite)
        Dim start As Date = Now

        Log.General.WriteLine("{0} - AddCall", Me.ToString(), pc.ToString())

        ' The detector is initialised before the call joins the list, so a failed Init throws and
        ' leaves the call unregistered, and the worker never sees a call without a detector.
        SyncLock _StreamLock
            pc.DtmfDetector = New StreamCoders.Signals.DTMFDetector
            pc.DtmfDetector.SampleFrequency = 8000
            If (pc.DtmfDetector.Init() = False) Then
                Throw New ApplicationException("DtmfDetector could not be initalized")
            End If

            _RtpCall.Add(pc)
        End SyncLock

        ' The elapsed time includes any wait for the lock while the worker is mid-pass.
        If (Now - start > TimeSpan.FromMilliseconds(10)) Then
            Log.General.WriteWarning("{0} - AddCall - Excessive processing time - {1}ms", Me.ToString(), (Now - start).TotalMilliseconds)
        End If

    End Sub

    Public Sub RemoveCall(ByVal pc As AudioDeviceCallMediaSuite)
        Dim start As Date = Now

        Log.General.WriteLine("{0} - RemoveCall", Me.ToString(), pc.ToString())

        SyncLock _StreamLock
            ' Removal under the lock ensures no pass is using this call's detector when it is
            ' disposed.
            _RtpCall.Remove(pc)

            If (pc.DtmfDetector IsNot Nothing) Then
                pc.DtmfDetector.Dispose()
                pc.DtmfDetector = Nothing
            End If

        End SyncLock

        If (Now - start > TimeSpan.FromMilliseconds(10)) Then
            Log.General.WriteWarning("{0} - RemoveCall - Excessive processing time - {1}ms", Me.ToString(), (Now - start).TotalMilliseconds)
        End If
    End Sub

    Public Sub StartStream()



        Log.General.WriteLine("{0} - Starting stream", ToString)

        _WaveInClockTime = Date.MinValue

        ' Resetting each call's RTP input discards audio buffered while stopped, so detection
        ' starts on fresh packets.
        SyncLock _StreamLock

            For Each pc As AudioDeviceCallMediaSuite In _RtpCall

                pc.RtpIn.Reset()
            Next
        End SyncLock

        ' The clock starts at the current time, so the first pass runs immediately and later
        ' passes follow one packet apart.
        _WaveInClockTime = Now


        ' Manual-reset event: it stays set, so the worker loops pass after pass until StopStream
        ' resets it.
        _RunStream.Set()

        Log.General.WriteLine("{0} - Started DTMF stream", ToString)
    End Sub


#End Region

#Region "Streaming methods"
    Private Sub RunStream()
        ' Other exceptions in a pass are logged and the loop continues; a ThreadAbortException is
        ' rethrown by the runtime after the inner handler, reaches the outer one and ends the
        ' thread.
        Try
            Do
                ' Wait for stream to start
                _RunStream.WaitOne()

                ' Decode data in source buffers
                Try
                    Dim timeNow = Now

                    SyncLock _StreamLock
                        ' Measures only the wait to acquire the lock, which AddCall, RemoveCall
                        ' and StopStream also take.
                        If (Now - timeNow > TimeSpan.FromMilliseconds(20)) Then
                            Log.General.WriteWarning("{0} - Excessive processing time getting stream lock- {1}ms", Me.ToString(), (Now - timeNow).TotalMilliseconds)
                        End If

                        If (_RtpCall.Count > 0) Then
                            ' The first call's encoder packet size sets the interval for every
                            ' call; 20 ms packets give 50 passes a second.
                            _WaveInClockTime = _WaveInClockTime.Add(_RtpCall(0).Encoder.PacketSize)

                            ReadDTMF()

                        End If
                    End SyncLock

                    Dim ts = _WaveInClockTime - Now
                    ' When processing has fallen behind the clock the difference is negative, so
                    ' there is no sleep and the next pass starts at once to catch up.
                    If (ts.TotalMilliseconds > 0) Then Thread.Sleep(ts)

                Catch ex As ThreadAbortException
                Catch ex As Exception
                    Log.General.WriteError(ex.ToString)
                End Try
            Loop


        Catch ex As ThreadAbortException
            'just expect this has been stopped 
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs under _StreamLock. For each call it asks for one packet's worth of 48 kHz float
    ''' samples; when too few are buffered it drains the next jitter-buffer frame into the call's
    ''' decoder and retries, giving up for this pass once the jitter buffer is empty.
    ''' </summary>
    Private Sub ReadDTMF()
        Dim start As Date = Now


        For Each pc As AudioDeviceCallMediaSuite In _RtpCall

            If (Now - start > TimeSpan.FromMilliseconds(20)) Then
                Log.General.WriteWarning("{0} - ReadDTMF - Excessive processing time looping through calls - {1}ms", Me.ToString(), (Now - start).TotalMilliseconds)
            End If

            Dim inBuffer() As Single
            Do
                ' Request size is 48000 × packet seconds, e.g. 48000 × 0.02 = 960 samples, taken
                ' from the first call's encoder for all calls.
                inBuffer = pc.GetRTPBuffer48kFloat(CInt(48000 * _RtpCall(0).Encoder.PacketSize.TotalSeconds))
                If (Now - start > TimeSpan.FromMilliseconds(20)) Then
                    Log.General.WriteWarning("{0} - ReadDTMF - Excessive processing time GetRTPBuffer48kFloat - {1}ms", Me.ToString(), (Now - start).TotalMilliseconds)
                End If


                ' Nothing means fewer samples are buffered than were requested.
                If (inBuffer Is Nothing) Then
                    Dim rtpFrame As RTPFrame = pc.RtpIn.GetNextBuffer()
                    If (Now - start > TimeSpan.FromMilliseconds(20)) Then
                        Log.General.WriteWarning("{0} - ReadDTMF - Excessive processing time GetNextBuffer - {1}ms", Me.ToString(), (Now - start).TotalMilliseconds)
                    End If

                    ' No frame left, so inBuffer stays Nothing and this call is reported as short
                    ' of samples below.
                    If (rtpFrame Is Nothing) Then Exit Do

                    Dim count As Integer = 0
                    Do
                        Dim packet As IRTPPacket = rtpFrame.GetNextPacket()
                        If (Now - start > TimeSpan.FromMilliseconds(20)) Then
                            Log.General.WriteWarning("{0} - ReadDTMF - Excessive processing time GetNextPacket - {1}ms", Me.ToString(), (Now - start).TotalMilliseconds)
                        End If
                        ' All packets of the frame are decoded; the outer loop retries the sample
                        ' read.
                        If (packet Is Nothing) Then Exit Do

                        count = pc.AddEncodedBuffer(packet.DataPointer)
                        AudioControl.LogRtpIn.WriteVerbose("{0} - {1} - packet {2} taken from jitter buffer and added {3} samples to internal buffer.", Me.ToString, pc.ToString, packet.SequenceNumber, count)
                    Loop
                End If
            Loop Until inBuffer IsNot Nothing

            If (inBuffer IsNot Nothing) Then
                ' The latest block is kept on the call and reset to Nothing in a pass where none
                ' was available.
                pc.LastReceivedBuffer48kPCMFloat = inBuffer

                Dim outBuffer As Single() = _Resampler.Resample(inBuffer)

                ' Detectors receive 8 kHz 16-bit PCM bytes, matching the SampleFrequency set in
                ' AddCall.
                Dim playbackBuffer As Byte() = Helper.ConvertFloatTo16bitData(outBuffer)

                ' Detection errors are logged per call so the remaining calls in this pass are
                ' still processed.
                Try
                    If (pc.DtmfDetector IsNot Nothing) Then
                        Dim result As String = pc.DtmfDetector.Detect(playbackBuffer)
                        If (String.IsNullOrEmpty(result) = False) Then
                            Log.General.WriteLine("{0} - DTMF detected - '{1}'", Me.ToString(), result)
                            ' Queued to the thread pool so event handlers run outside the stream
                            ' lock and cannot delay the timed loop; DTMFCall carries both the call
                            ' and the digits in the single state object.
                            ThreadPool.QueueUserWorkItem(AddressOf OnDtmfDetected, New DTMFCall(pc, result))

                        End If
                    End If

                    If (Now - start > TimeSpan.FromMilliseconds(20)) Then
                        Log.General.WriteWarning("{0} - ReadDTMF - Excessive processing after notifying DTMF - {1}ms", Me.ToString(), (Now - start).TotalMilliseconds)
                    End If
                Catch ex As Exception
                    Log.General.WriteError("{0} - DTMF Detection - {1}", Me.ToString(), ex.ToString)
                End Try


            Else
                AudioControl.Log.WriteVerbose("{0} - insufficient samples available in RTP in stream buffer ({1} requested)", Me.ToString(), CInt(48000 * _RtpCall(0).Encoder.PacketSize.TotalSeconds))

                pc.LastReceivedBuffer48kPCMFloat = Nothing
            End If
        Next


        If (Now - start > TimeSpan.FromMilliseconds(20)) Then
            Log.General.WriteWarning("{0} - ReadDTMF - Excessive processing time - {1}ms", Me.ToString(), (Now - start).TotalMilliseconds)
        End If

    End Sub

    ''' <summary>
    ''' Runs on a pool thread; the call's own handler is invoked before the class event. Exceptions
    ''' are caught because an unhandled one on a pool thread ends the process.
    ''' </summary>
    Private Sub OnDtmfDetected(ByVal state As Object)
        Try
            Dim dCall As DTMFCall = CType(state, DTMFCall)

            dCall.pc.OnDtmfDetected(dCall.Digits)
            RaiseEvent DTMFDetected(Me, New DTMFReceivedEventArgs(dCall.Digits))
        Catch ex As Exception
            Log.General.WriteError("OnDtmfDetected - {0}", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Pairs a call with its detected digits for QueueUserWorkItem's single state argument.
    ''' </summary>
    Private Class DTMFCall
        Public ReadOnly pc As AudioDeviceCallMediaSuite
        Public ReadOnly Digits As String

        Public Sub New(ByVal pc As AudioDeviceCallMediaSuite, ByVal digits As String)
            Me.pc = pc
            Me.Digits = digits
        End Sub
    End Class

    Public Overrides Function ToString() As String
        Return String.Format("DTMFReceiveStream {0}", _Name)
    End Function

    ''' <summary>
    ''' Only resets the run event under the lock, so the worker finishes any pass in progress and
    ''' then waits; calls stay registered and StartStream resumes them.
    ''' </summary>
    Public Sub StopStream()
        Dim start As Date = Now

        SyncLock _StreamLock

            Log.General.WriteLine("{0} - stop stream", ToString)
            _RunStream.Reset()

        End SyncLock

        If (Now - start > TimeSpan.FromMilliseconds(10)) Then
            Log.General.WriteWarning("{0} - StopStream - Excessive processing time - {1}ms", Me.ToString(), (Now - start).TotalMilliseconds)
        End If
    End Sub


#End Region

End Class
