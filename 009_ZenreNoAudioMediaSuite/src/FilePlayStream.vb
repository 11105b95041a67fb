' Plays an audio file into a SoundOut device on a dedicated background thread, resampling it to
' the device's rate in paced chunks. StartStream opens the file and creates a resampler, then
' releases the worker. Each pass reads the next block of 16-bit data, converts it to float,
' resamples, converts it back and enqueues it. At end of file the worker stops the stream itself
' and raises PlayEnd. StopStream and the worker share one lock, so the reader and resampler are
' never released during a pass.
Imports System

Imports ZenreNo.Audio.CodecBase
Imports System.Threading
Imports VelroTo.Common
Imports VelroTo.Common.Conversion

Friend Class FilePlayStream : Implements IDisposable

#Region "Streaming"
    Private _Streaming As Thread
    Private _RunStream As New ManualResetEvent(False)
    Private _StreamLock As New Object
    ''' <summary>
    ''' Virtual clock advanced 20 ms per pass; the worker sleeps until it so output is fed at a
    ''' steady rate.
    ''' </summary>
    Private _WaveInClockTime As Date
    Private _WaveOut As SoundOut
    Private _Name As String
    Private _Filename As String
    Private _FileIn As FileIn

    Public Event PlayEnd As EventHandler


#Region "Constructors"
    Public Sub New(ByVal name As String, ByVal filename As String, ByVal waveOut As SoundOut)
        _Name = name
        _Filename = filename
        _WaveOut = waveOut

        ' The thread starts at once but blocks on _RunStream until StartStream sets it.
        _Streaming = New Thread(AddressOf RunStream) With {.IsBackground = True}
        _Streaming.Name = ToString() & " streaming"
        _Streaming.Priority = ThreadPriority.Highest
        _Streaming.Start()
    End Sub

#End Region

#Region "Finalisers/Dispose"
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
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Stopping first releases the reader and resampler under the lock, so the abort cannot land in
    ''' a pass that is using them.
    ''' </summary>
    Private Sub CleanUp()
        StopStream()

        If (_Streaming IsNot Nothing) Then
            _Streaming.Abort()
            _Streaming = Nothing
        End If

    End Sub
#End Region

#End Region

#Region "public variables"

    ''' <summary>
    ''' Throws if already started, because only StopStream clears the reader and resampler; stop the
    ''' stream, or let play end, before starting again. playLoop is passed straight to FileIn.
    ''' </summary>
    Public Sub StartStream(ByVal playLoop As Boolean)
        Log.General.WriteLine("{0} - Starting stream", ToString)

        If (_FileIn IsNot Nothing) Then Throw New ApplicationException("_FileIn is already instantiated")
        If (_Resampler IsNot Nothing) Then Throw New ApplicationException("_Resampler is already instantiated")

        _FileIn = New FileIn(_Filename, playLoop)
        ' Output rate over file rate, e.g. a 48000 Hz device and an 8000 Hz file give 6, so each
        ' input sample yields about six output samples.
        _Resampler = New libresampleInterface(_WaveOut.SampleRate / _FileIn.SampleRate)

        ' The clock starts at the current time, so the first chunk is sent immediately.
        _WaveInClockTime = Now

        _RunStream.Set()

        Log.General.WriteLine("{0} - Started file play stream", ToString)
    End Sub


    Private _Resampler As libresampleInterface
#End Region

#Region "Streaming methods"
    Private Sub RunStream()
        Try
            Do
                ' Wait for stream to start
                _RunStream.WaitOne()

                ' Decode data in source buffers
                Try
                    SyncLock _StreamLock
                        _WaveInClockTime = _WaveInClockTime.Add(TimeSpan.FromMilliseconds(20))

                        Dim inBuffer() As Byte = _FileIn.GetNextBytes
                        ' Nothing marks the end of the file. StopStream is called while this
                        ' thread already holds _StreamLock, which works because SyncLock is
                        ' re-entrant on the same thread. PlayEnd is then raised on the streaming
                        ' thread, still inside the lock.
                        If (inBuffer Is Nothing) Then
                            ' Play ended
                            StopStream()
                            RaiseEvent PlayEnd(Me, EventArgs.Empty)
                        Else
                            ' Resampling works on float samples, so the 16-bit PCM is converted to
                            ' float and back around it.
                            Dim inFloat() As Single = Helper.Convert16bitToFloatData(inBuffer)
                            Dim outFloat As Single() = _Resampler.Resample(inFloat)
                            Dim outBuffer As Byte() = Helper.ConvertFloatTo16bitData(outFloat)

                            _WaveOut.Enqueue(outBuffer)
                        End If
                    End SyncLock

                    ' No sleep when processing has fallen behind the clock, so the next chunk
                    ' follows at once.
                    Dim ts = _WaveInClockTime - Now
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

    Public Overrides Function ToString() As String
        Return String.Format("FilePlayStream {0}", _Name)
    End Function


    ''' <summary>
    ''' Resets the run event and disposes the reader and resampler under the lock; the next
    ''' StartStream creates fresh ones and reopens the file.
    ''' </summary>
    Public Sub StopStream()
        SyncLock _StreamLock

            Log.General.WriteLine("{0} - stop stream", ToString)
            _RunStream.Reset()

            If (_FileIn IsNot Nothing) Then
                _FileIn.Dispose()
                _FileIn = Nothing
            End If
            If (_Resampler IsNot Nothing) Then
                _Resampler.Dispose()
                _Resampler = Nothing
            End If

        End SyncLock
    End Sub


#End Region

End Class
