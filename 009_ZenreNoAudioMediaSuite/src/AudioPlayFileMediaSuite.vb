' Plays a file through one output device that lasts as long as the object, using at most one
' FilePlayStream at a time. StartAudio creates and starts a stream only when none exists.
' StopAudio, the end-of-play handler and cleanup release it so the next StartAudio can play again.
' Errors are logged rather than thrown, and level events from the output device are raised again
' as WaveOutLevel.
Imports VelroTo.Common
Imports ZenreNo.Audio
Imports ZenreNo.Audio.Interop.ASIO


Public Class AudioPlayFileMediaSuite
    Implements IDisposable


    Public Event WaveOutLevel As EventHandler(Of WaveLevelEventArgs)
    Private WithEvents _PlayStream As FilePlayStream
    Private WithEvents _WaveOut As SoundOut
    Public Sub New(ByVal outDevice As String, ByVal outChannel As Integer, ByVal waveOutMaxBufferSize As TimeSpan, ByVal waveOutPrequeue As TimeSpan, ByVal asio As Asio)

        ' An "ASIO:" prefix opens the rest of the name through the ASIO driver; any other name
        ' opens a wave device on the given channel.
        If outDevice.StartsWith("ASIO:", StringComparison.InvariantCultureIgnoreCase) Then
            _WaveOut = New AsioOut(asio, outDevice.Substring(5), waveOutMaxBufferSize, waveOutPrequeue)
        Else
            _WaveOut = New WaveOut(outDevice, outChannel, waveOutMaxBufferSize, waveOutPrequeue)
        End If


    End Sub

    ''' <summary>
    ''' While a stream is active, a further call is ignored, so changing the file or loop setting
    ''' needs StopAudio first; a failure to create or start the stream is logged, not passed to the
    ''' caller.
    ''' </summary>
    Public Sub StartAudio(ByVal fileName As String, playLoop As Boolean)
        Try
            ' do nothing if already playing
            If _PlayStream Is Nothing Then
                Log.General.WriteLine("StartAudio {0}", "PlayFile")
                ' The field is set first, as its PlayEnd handler is hooked only once it is.
                _PlayStream = New FilePlayStream("Play", fileName, _WaveOut)
                Try
                    _PlayStream.StartStream(playLoop)
                Catch
                    ' A stream that failed to start is released, so a later StartAudio plays.
                    StopAudio()
                    ' The rethrow reaches the outer Catch, which logs it.
                    Throw
                End Try
            End If
        Catch ex As Exception
            Log.General.WriteError("{0} - StartAudio - {1}", Me.ToString, ex.ToString)
        End Try
    End Sub

    Public Sub StopAudio()
        Try
            ' The stream is stopped before it is disposed, and the field is cleared so that
            ' StartAudio builds a new one.
            If _PlayStream IsNot Nothing Then
                _PlayStream.StopStream()
                _PlayStream.Dispose()
                _PlayStream = Nothing
            End If
        Catch ex As Exception
            Log.General.WriteError("{0} - StopAudio - {1}", Me.ToString, ex.ToString)
        End Try
    End Sub
    Protected Sub OnWaveOutLevel(e As WaveLevelEventArgs)
        RaiseEvent WaveOutLevel(Me, e)
    End Sub

    Private Sub CleanUp()
        Try
            StopAudio()
            ' The output device outlives each play stream and is disposed only here.
            _WaveOut.Dispose()
            _WaveOut = Nothing
        Catch ex As Exception
            Log.General.WriteError("AudioPlayFileMediaSuite.CleanUp - {0}", ex.ToString)
        End Try
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes a repeat Dispose do nothing, and CleanUp runs only when disposing is
        ' True.
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region " Event Handers "
    ''' <summary>
    ''' A file that has played to its end is released off the streaming thread, so the next
    ''' StartAudio plays again.
    ''' </summary>
    Private Sub _PlayStream_PlayEnd(ByVal sender As Object, ByVal e As EventArgs) Handles _PlayStream.PlayEnd
        Threading.ThreadPool.QueueUserWorkItem(Sub(state) StopAudio())
    End Sub

    Private Sub _WaveOut_Level(ByVal sender As Object, ByVal e As WaveLevelEventArgs) Handles _WaveOut.Level
        OnWaveOutLevel(e)
    End Sub

#End Region

End Class
