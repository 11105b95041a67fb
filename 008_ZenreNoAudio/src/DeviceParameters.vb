''' <summary>
''' Holds the names and channel numbers of the audio input and output devices, plus a lookup
''' delegate keyed by item.
''' </summary>
Public Structure DeviceParameters
    Public WaveIn As String
    Public WaveOut As String
    Public WaveInChannel As Integer
    Public WaveOutChannel As Integer
    Public Delegate Function GetDeviceParameters(ByVal itemKey As String) As DeviceParameters
End Structure
