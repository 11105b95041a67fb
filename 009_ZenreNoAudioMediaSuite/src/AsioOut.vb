' Plays a queue of 16-bit samples through one ASIO output channel. Enqueue appends caller buffers
' to a ByteStreamBuffer, and drops a whole buffer when the queue already holds more samples than
' the limit derived from maxBufferSize. On each BufferUpdate from the shared Asio object, the
' handler pulls one driver buffer's worth of samples and widens them to the channel's sample type.
' It writes zeros when the queue returns no data. Reset empties the queue and marks it cleared for
' logging, ChangeOutput moves playback to another named channel, and CleanUp detaches from the
' driver.
Imports VelroTo.Common

Public Class AsioOut
    Inherits SoundOut

    Private WithEvents _Asio As Asio
    Private _DriverChannel As BlueWave.Interop.Asio.Channel
    Private _Buffer As ByteStreamBuffer
    Private _RandomSample As New Random
    Private _SampleSizeBytes As Integer
    Private _MaxQueueSamples As Integer
    Private _Cleared As Boolean

    ''' <summary>
    ''' Create a new ASIO Out stream
    ''' </summary>
    Public Sub New(ByVal asio As Asio, ByVal device As String, ByVal maxBufferSize As TimeSpan, ByVal preQueue As TimeSpan)
        _Asio = asio
        Dim txChannels As Dictionary(Of String, BlueWave.Interop.Asio.Channel) = Helper.ChannelsByName(asio.Driver.OutputChannels)
        ' On a missing name TryGetValue leaves _DriverChannel as Nothing, so the throw fires for
        ' any name ChannelsByName did not list.
        If txChannels.TryGetValue(device, _DriverChannel) = False AndAlso _DriverChannel Is Nothing Then
            Throw New ApplicationException(String.Format("ASIO (driver '{0}') Device '{1}' not found", _Asio.Driver.DriverName, device))
        End If

        ' The capacity is one second of 16-bit audio in bytes, for example 96000 at 48000 Hz.
        ' ToString needs _DriverChannel, so this line must follow the lookup.
        _Buffer = New ByteStreamBuffer(ToString, _Asio.SampleRate * Me.BitsPerSample / 8, _Asio.BufferSize, TimeSpan.MaxValue, TimeSpan.MaxValue)
        ' This is 2 bytes per 16-bit sample, used to turn queue byte counts into sample counts in
        ' Enqueue.
        _SampleSizeBytes = 2
        ' The limit uses the driver sample rate: at 48 kHz a 0.5 s maxBufferSize allows 24000
        ' queued samples.
        _MaxQueueSamples = _Asio.SampleRate * maxBufferSize.TotalSeconds
    End Sub

    ''' <summary>
    ''' Get the Stream as a String
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("ASIO Out ('{0}')", _DriverChannel.Name)
    End Function

    ''' <summary>
    ''' Buffer has been updated
    ''' </summary>
    Private Sub _Asio_BufferUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Asio.BufferUpdate
        Try
            ' CleanUp sets _Buffer to Nothing before detaching from _Asio, so an update arriving
            ' in between is skipped.
            If _Buffer IsNot Nothing Then
                Select Case _DriverChannel.SampleType
                    Case Asio.SampleType.ASIOSTInt32LSB
                        ' Two bytes are requested per driver sample, so a 256-sample driver buffer
                        ' takes 512 bytes. When Nothing comes back, the else branch writes silence
                        ' so old contents are not replayed.
                        Dim b As Byte() = _Buffer.GetData(_DriverChannel.BufferSize * 2)
                        If b IsNot Nothing Then
                            For n As Integer = 0 To _DriverChannel.BufferSize - 1
                                Dim v0 As Byte = b(n * 2)
                                Dim v1 As Byte = b(n * 2 + 1)
                                Dim tmp As Short = BitConverter.ToInt16(New Byte() {v0, v1}, 0)
                                ' Multiplying by 65536 puts the 16-bit value in the top bits.
                                ' 32767 becomes 2147418112 and -32768 becomes Int32.MinValue, so
                                ' the result always fits.
                                Dim scaled As Int32 = tmp * 65536
                                _DriverChannel.Buffer32(n) = scaled
                            Next
                        Else
                            For n As Integer = 0 To _DriverChannel.BufferSize - 1
                                _DriverChannel.Buffer32(n) = 0
                            Next
                        End If
                    Case Asio.SampleType.ASIOSTInt24LSB
                        Dim b As Byte() = _Buffer.GetData(_DriverChannel.BufferSize * 2)
                        If b IsNot Nothing Then
                            For n As Integer = 0 To _DriverChannel.BufferSize - 1
                                Dim v0 As Byte = b(n * 2)
                                Dim v1 As Byte = b(n * 2 + 1)
                                Dim tmp As Short = BitConverter.ToInt16(New Byte() {v0, v1}, 0)
                                ' Multiplying by 256 scales into 24-bit range: 32767 becomes
                                ' 8388352.
                                Dim scaled As Int32 = tmp * (2 ^ 8)
                                _DriverChannel.Buffer24(n) = scaled
                            Next
                        Else
                            For n As Integer = 0 To _DriverChannel.BufferSize - 1
                                _DriverChannel.Buffer24(n) = 0
                            Next
                        End If
                    Case Asio.SampleType.ASIOSTInt16LSB
                        Dim b As Byte() = _Buffer.GetData(_DriverChannel.BufferSize * 2)
                        If b IsNot Nothing Then
                            For n As Integer = 0 To _DriverChannel.BufferSize - 1
                                Dim v0 As Byte = b(n * 2)
                                Dim v1 As Byte = b(n * 2 + 1)
                                Dim tmp As Int16 = BitConverter.ToInt16(New Byte() {v0, v1}, 0)
                                _DriverChannel.Buffer16(n) = tmp
                            Next
                        Else
                            For n As Integer = 0 To _DriverChannel.BufferSize - 1
                                _DriverChannel.Buffer16(n) = 0
                            Next
                        End If
                    Case Else
                        ' This is caught and logged below, and the channel buffer is left
                        ' unwritten for this update.
                        Throw New NotSupportedException(String.Format("Sample type - {0}", _DriverChannel.SampleType))
                End Select
            End If
        Catch ex As Exception
            VelroTo.Common.Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clean Up
    ''' </summary>
    Protected Overrides Sub CleanUp()
        ' The queue is emptied before the reference to it is dropped.
        Reset()
        _Buffer = Nothing
        If _Asio IsNot Nothing AndAlso _DriverChannel IsNot Nothing Then _Asio.ClearBuffer(_DriverChannel)
        ' Clearing the WithEvents field detaches the BufferUpdate handler.
        _Asio = Nothing
        _DriverChannel = Nothing
    End Sub

    ''' <summary>
    ''' Enqueue a buffer for playing
    ''' </summary>
    Public Overrides Sub Enqueue(ByVal buffer() As Byte)
        ' After CleanUp, enqueued data is ignored.
        If _Buffer Is Nothing Then Exit Sub
        ' The queue length is counted in samples, so 960 queued bytes give 480.
        Dim QSize As Long = _Buffer.BufferCount / _SampleSizeBytes
        ' The check runs before adding, so the queue can pass the limit by one buffer. With a
        ' limit of 24000 and 23990 samples queued, a 960-byte buffer is still accepted, making
        ' 24470.
        If QSize > _MaxQueueSamples Then
            AudioControl.LogWaveOut.WriteLine(String.Format("{0} - Dropping {1} samples, samples in queue {2}/{3} max", ToString, buffer.Length / _SampleSizeBytes, QSize, _MaxQueueSamples))
        Else
            If _Buffer IsNot Nothing Then
                If buffer IsNot Nothing AndAlso buffer.Length > 1 Then
                    ' We send every get a random sample from the returned data
                    Dim RandomNumber As Integer = _RandomSample.Next(0, (buffer.Length - 1) / 2) * 2
                    Dim Wav(1) As Byte
                    Wav(0) = buffer(RandomNumber)
                    Wav(1) = buffer(RandomNumber + 1)
                    Dim Level As Short = BitConverter.ToInt16(Wav, 0)
                    OnLevel(Level)
                End If
                _Buffer.Add(buffer)
            End If
            ' The warning fires when the queue was empty before this buffer was added, unless a
            ' Reset emptied it.
            If Not _Cleared AndAlso QSize <= 0 Then
                AudioControl.LogWaveOut.WriteWarning(String.Format("{0} -  Enqueued {1} samples, queue empty", ToString, buffer.Length / _SampleSizeBytes))
            ElseIf AudioControl.LogWaveOut.Level >= TraceLevel.Verbose Then
                ' The message is only built at verbose level. The milliseconds come from QSize *
                ' 1000 / SampleRate, so 4800 samples at 48000 Hz give 100 ms.
                AudioControl.LogWaveOut.WriteVerbose(String.Format("{0} - Enqueued {1} samples, samples in queue {2}({4:0}ms)/{3} max", ToString, buffer.Length / _SampleSizeBytes, QSize, _MaxQueueSamples, QSize * 1000.0 / _Asio.SampleRate))
            End If
            ' The cleared state covers only the first Enqueue after Reset.
            _Cleared = False
        End If
    End Sub

    ''' <summary>
    ''' Reset the stream
    ''' </summary>
    Public Overrides Sub Reset()
        If _Buffer IsNot Nothing Then
            _Buffer.Clear()
        End If
        ' This makes the next Enqueue onto the now-empty queue log as normal rather than as a
        ' warning.
        _Cleared = True
    End Sub

    Public Overrides ReadOnly Property BitsPerSample As Integer
        Get
            Return 16
        End Get
    End Property

    Public Overrides ReadOnly Property SampleRate As Integer
        Get
            Return _Asio.SampleRate
        End Get
    End Property

    ''' <summary>
    ''' Change the device being displayed out
    ''' </summary>
    Public Overrides Sub ChangeOutput(ByVal deviceName As String, ByVal channel As Integer)
        ' The names are numbered as the constructor numbers them.
        Dim chan As BlueWave.Interop.Asio.Channel = Nothing
        ' Names must match the form produced by Helper.ChannelsByName, as in the constructor.
        If Helper.ChannelsByName(_Asio.Driver.OutputChannels).TryGetValue(deviceName, chan) Then
            ' Selecting the current channel again changes nothing.
            If chan Is _DriverChannel Then Exit Sub
            ' The old channel is cleared before the switch. The queue is kept, so playback
            ' continues on the new channel.
            _Asio.ClearBuffer(_DriverChannel)
            _DriverChannel = chan
            Exit Sub
        End If
        ' This is reached only when the name is not found.
        Throw New ApplicationException(String.Format("ASIO device {0} not found", deviceName))
    End Sub

End Class
