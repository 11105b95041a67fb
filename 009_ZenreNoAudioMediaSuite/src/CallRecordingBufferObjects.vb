''' <summary>
''' One packet's worth of call audio for the recording: the microphone and the playback mix, each
''' 16-bit mono at the device rate, written side by side as the two channels of the record file.
''' </summary>
Friend Class CallRecordingBufferObjects
    Public ReadOnly WaveInBuffer As Byte()
    Public ReadOnly WaveOutBuffer As Byte()

    Public Sub New(ByVal waveIn As Byte(), ByVal waveOut As Byte())
        WaveInBuffer = waveIn
        WaveOutBuffer = waveOut
    End Sub
End Class
