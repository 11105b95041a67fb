Imports ZenreNo.Audio

''' <summary>
''' The input meter of the diagnostics dialog: one sound card input kept running by a
''' WaveInLevelStream, with the level of each block read passed on as WaveInLevel.
''' </summary>
Public Class AudioWaveInLevelMediaSuite
    Implements IDisposable

    Public Event WaveInLevel As EventHandler(Of WaveLevelEventArgs)

    Private WithEvents _WaveIn As SoundIn
    Private _Stream As WaveInLevelStream

    ''' <summary>
    ''' The same "ASIO:" prefix rule as the devices picks the ASIO channel or the wave input.
    ''' </summary>
    Public Sub New(ByVal audioControl As AudioControlMediaSuite, ByVal waveIn As String, ByVal channel As Integer, ByVal minBufferSize As TimeSpan)
        If waveIn.StartsWith("ASIO:", StringComparison.InvariantCultureIgnoreCase) Then
            _WaveIn = New AsioIn(audioControl.AsioDriver, waveIn.Substring(5))
        Else
            _WaveIn = New WaveIn(waveIn, channel, minBufferSize)
        End If
        _Stream = New WaveInLevelStream(_WaveIn)
        _Stream.StartStream()
    End Sub

    Private Sub _WaveIn_Level(ByVal sender As Object, ByVal e As WaveLevelEventArgs) Handles _WaveIn.Level
        RaiseEvent WaveInLevel(Me, e)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Stream IsNot Nothing Then
            _Stream.Dispose()
            _Stream = Nothing
        End If
        If _WaveIn IsNot Nothing Then
            _WaveIn.Dispose()
            _WaveIn = Nothing
        End If
    End Sub
End Class
