' Captures mono 16-bit 48 kHz audio from one channel of a wave input device, through a WaveInput
' object that does its own buffering and signalling. The constructor configures the device, opens
' it by name if one is given, and sizes its transfer buffers from a minimum buffer time of at
' least 10 ms. Start, Stop, WaitSamplesAvailable and SamplesAvailable pass straight through to the
' device. GetData also raises a level event from one randomly chosen sample. CleanUp stops and
' disposes the device.
Imports VelroTo.Common

''' <summary>
''' The WaveIn Input
''' </summary>
Friend Class WaveIn
    Inherits SoundIn

    ''' <summary>
    ''' The Wave Input Device
    ''' </summary>
    Private _Win As StreamCoders.Wave.WaveInput

    ''' <summary>
    ''' The Bytes Per Second
    ''' </summary>
    Private _Bytesps As Integer

    ''' <summary>
    ''' The buffer size
    ''' </summary>
    Private _BufferSize As TimeSpan = TimeSpan.FromMilliseconds(10)

    ''' <summary>
    ''' Current device name
    ''' </summary>
    Private _DeviceName As String

    ''' <summary>
    ''' The current channel number (zero based index)
    ''' </summary>
    Private _Channel As Integer

    ''' <summary>
    ''' The random sample number
    ''' </summary>
    Private _RandomSample As System.Random = New System.Random

    ''' <summary>
    ''' Create a new Wave In
    ''' </summary>
    Public Sub New(ByVal deviceName As String, ByVal channel As Integer, ByVal minBufferSize As TimeSpan)
        _DeviceName = deviceName
        _Channel = channel
        _Win = New StreamCoders.Wave.WaveInput
        _Win.BitsPerSample = 16
        _Win.Channels = 1
        ' One bit selects the zero-based channel: channel 0 gives mask 1 and channel 2 gives mask
        ' 4.
        _Win.ChannelMask = CType(2 ^ channel, StreamCoders.Devices.AudioChannel)
        _Win.SampleRate = 48000
        ' CleanUp checks _Win for Nothing, so a device that fails here is dropped before the
        ' throw; one that fails to open is disposed first.
        If Not _Win.Init() Then
            _Win = Nothing
            Throw New ApplicationException(String.Format("WaveInput could not be initalised", deviceName))
        End If
        ' An empty or null name skips OpenDevice, so no device is opened by name.
        If Not String.IsNullOrEmpty(deviceName) Then
            If Not _Win.OpenDevice(deviceName) Then
                _Win.Dispose()
                _Win = Nothing
                Throw New ApplicationException(String.Format("Device '{0}' could not be opened. Check it is not in use by another application or ASIO driver.", deviceName))
            End If
        End If
        _Win.TransferBufferCount = 20
        ' This works out to 16 * 1 / 8 * 48000 = 96000 bytes per second.
        _Bytesps = _Win.BitsPerSample * _Win.Channels / 8 * _Win.SampleRate
        ' A requested minimum below 10 ms is ignored; a larger one replaces the default.
        If minBufferSize > _BufferSize Then
            _BufferSize = minBufferSize
        End If
        ' At the default 10 ms this gives 96000 * 0.01 = 960 bytes per transfer buffer, and the 20
        ' buffers set above together hold 200 ms.
        _Win.TransferBufferSize = _Bytesps * _BufferSize.TotalSeconds
    End Sub

    Public Overrides ReadOnly Property InputBufferSize As TimeSpan
        Get
            Return _BufferSize
        End Get
    End Property

    Public Overrides Sub Start()
        _Win.Start()
        ' Clearing right after Start discards anything held from before this start.
        _Win.ClearBuffers()
    End Sub

    Public Overrides ReadOnly Property SampleRate() As Integer
        Get
            Return _Win.SampleRate
        End Get
    End Property

    Public Overrides ReadOnly Property BitsPerSample() As Integer
        Get
            Return _Win.BitsPerSample
        End Get
    End Property

    Public Overrides Function WaitSamplesAvailable(ByVal timeout As TimeSpan) As Boolean
        ' Rounding up keeps a sub-millisecond timeout from becoming 0; for example, 0.5 ms becomes
        ' 1.
        Return _Win.WaitSamplesAvailable(CInt(Math.Ceiling(timeout.TotalMilliseconds)))
    End Function

    Public Overrides ReadOnly Property SamplesAvailable() As Boolean
        Get
            Return _Win.SamplesAvailable
        End Get
    End Property

    Public Overrides Function GetData() As Byte()
        Dim Val As Byte()
        Dim RandomNumber As Integer

        Dim bytes As Byte() = _Win.GetAllData
        If bytes IsNot Nothing Then
            ' The logged duration is 1000 * bytes / _Bytesps, so 960 bytes give 10 ms.
            AudioControl.LogWaveIn.WriteVerbose("{0} - Got {1} bytes ({2}ms). {3} bytes available", ToString, bytes.Length, 1000 * bytes.Length / _Bytesps, _Win.BytesAvailable)
            If bytes.Length > 1 Then
                ' We send every get a random sample from the returned data
                RandomNumber = _RandomSample.Next(0, (bytes.Length - 1) / 2) * 2
                ReDim Val(1)
                Val(0) = bytes(RandomNumber)
                Val(1) = bytes(RandomNumber + 1)
                Dim Level As Short = BitConverter.ToInt16(Val, 0)
                OnLevel(Level)
            End If
            Return bytes
        End If
        Return Nothing
    End Function

    Public Overrides Sub [Stop]()
        _Win.Stop()
        _Win.ClearBuffers()
    End Sub

    ''' <summary>
    ''' This source adds no silence.
    ''' </summary>
    Public Overrides Sub FillInputWithSilence()
    End Sub

    Protected Overrides Sub CleanUp()
        Try
            If _Win IsNot Nothing Then
                Me._Win.Stop()
                Me._Win.Dispose()
                Me._Win = Nothing
            End If
        Catch ex As Exception
            ' Error logging is skipped when Log.Instance is Nothing.
            If Log.Instance IsNot Nothing Then
                Log.General.WriteError(ex.ToString)
            End If
        End Try
    End Sub

    Public Overrides Function ToString() As String
        ' The channel number is shown one-based.
        Return String.Format("WIN '{0}'(Channel {1})", _DeviceName, _Channel + 1)
    End Function

End Class
