' Captures one ASIO input channel and turns it into a queue of 16-bit samples that callers read
' through the SoundIn contract. The shared Asio object raises BufferUpdate. While the stream is
' started, the handler narrows each driver sample to 16 bits, appends it to a ByteStreamBuffer and
' signals _SamplesAvailable. A caller blocks in WaitSamplesAvailable, then calls GetData, which
' drains the whole queue and resets the signal. _RunningLock serialises the handler, GetData,
' Start and Stop, so a drain or a clear never interleaves with an update. Nothing is collected
' until Start is called.
Imports VelroTo.Common

Public Class AsioIn
    Inherits SoundIn

    Private WithEvents _Asio As Asio
    Private _Channel As Integer
    Private _Buffer As ByteStreamBuffer
    Private _RandomSample As New Random
    Private _Running As Boolean = False
    Private _RunningLock As New Object
    Private _SamplesAvailable As New Threading.AutoResetEvent(False)
    Private _DriverChannel As BlueWave.Interop.Asio.Channel

    ''' <summary>
    ''' Create a new ASIO In stream
    ''' </summary>
    Public Sub New(ByVal asio As Asio, ByVal device As String)
        _Asio = asio
        Dim rxChannels As Dictionary(Of String, BlueWave.Interop.Asio.Channel) = Helper.ChannelsByName(asio.Driver.InputChannels)
        ' On a missing name TryGetValue sets _DriverChannel to Nothing, so this throws for any
        ' name Helper.ChannelsByName did not produce.
        If rxChannels.TryGetValue(device, _DriverChannel) = False AndAlso _DriverChannel Is Nothing Then
            Throw New ApplicationException(String.Format("ASIO (driver '{0}') Device {1} not found", asio.Driver.DriverName, device))
        End If

        ' This is one second of 16-bit audio in bytes: at 48000 Hz, 48000 * 16 / 8 = 96000.
        Dim cbufSize As Integer = _Asio.SampleRate * Me.BitsPerSample / 8
        ' ToString reads _DriverChannel.Name, so the channel lookup above must run before this
        ' line.
        _Buffer = New ByteStreamBuffer(ToString, cbufSize, _Asio.BufferSize, TimeSpan.MaxValue, TimeSpan.MaxValue)
    End Sub

    Public Overrides ReadOnly Property InputBufferSize As TimeSpan
        Get
            Return _Asio.BufferSize
        End Get
    End Property

    ''' <summary>
    ''' Add a block of silence
    ''' </summary>
    Public Overrides Sub FillInputWithSilence()
        ' 160 zero bytes are 80 silent 16-bit samples.
        _Buffer.Add(New Byte(160 - 1) {})
    End Sub

    ''' <summary>
    ''' Get the Stream as a String
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("ASIO In ('{0}')", _DriverChannel.Name)
    End Function

    ''' <summary>
    ''' Buffer has been updated
    ''' </summary>
    Private Sub _Asio_BufferUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Asio.BufferUpdate
        Try
            ' Stop takes the same lock, so it cannot clear the queue while an update is half
            ' written.
            SyncLock _RunningLock
                If _Running Then
                    AudioControl.LogWaveIn.WriteVerbose("{0} - buffer update - {1} samples", Me.ToString, _DriverChannel.BufferSize)
                    Select Case _DriverChannel.SampleType
                        Case Asio.SampleType.ASIOSTInt32LSB
                            Dim b As Byte()
                            For n As Integer = 0 To _DriverChannel.BufferSize - 1
                                Dim v As Int32 = _DriverChannel.Buffer32(n)
                                ' Integer division by 65536 keeps the top 16 bits. For example,
                                ' 2147418112 becomes 32767. Division truncates toward zero, so
                                ' small negative values such as -1 become 0.
                                Dim scaled As Short = v \ 65536
                                b = BitConverter.GetBytes(scaled)
                                ' Each sample is appended as its own 2-byte array in
                                ' BitConverter's byte order, which GetData reads back the same
                                ' way.
                                _Buffer.Add(New Byte() {b(0), b(1)})
                            Next
                        Case Asio.SampleType.ASIOSTInt24LSB
                            Dim b As Byte()
                            For n As Integer = 0 To _DriverChannel.BufferSize - 1
                                Dim v As Int32 = _DriverChannel.Buffer24(n)
                                ' Dividing by 256 drops the low 8 bits of a 24-bit value, so
                                ' 8388607 becomes 32767.
                                Dim scaled As Short = v \ (2 ^ 8)
                                b = BitConverter.GetBytes(scaled)
                                _Buffer.Add(New Byte() {b(0), b(1)})
                            Next
                        Case Asio.SampleType.ASIOSTInt16LSB
                            Dim b As Byte()
                            For n As Integer = 0 To _DriverChannel.BufferSize - 1
                                Dim v As Int16 = _DriverChannel.Buffer16(n)
                                b = BitConverter.GetBytes(v)
                                _Buffer.Add(New Byte() {b(0), b(1)})
                            Next
                        Case Else
                            ' This is caught below and only logged, so a channel of an unsupported
                            ' type never queues data.
                            Throw New NotSupportedException(String.Format("Sample type - {0}", _DriverChannel.SampleType))
                    End Select
                    ' The event is set only after something is queued, so a waiter never wakes to
                    ' an empty queue.
                    If _Buffer.BufferCount > 0 Then
                        AudioControl.LogWaveIn.WriteVerbose("{0} - set samples available", Me.ToString)
                        _SamplesAvailable.Set()
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' Errors are logged here instead of being raised back into the driver's BufferUpdate
            ' caller.
            VelroTo.Common.Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    Public Overrides ReadOnly Property BitsPerSample As Integer
        Get
            Return 16
        End Get
    End Property

    ''' <summary>
    ''' Clean up
    ''' </summary>
    Protected Overrides Sub CleanUp()
        ' Setting a WithEvents field to Nothing detaches BufferUpdate, so no further updates reach
        ' this instance.
        _Asio = Nothing
        _Buffer = Nothing
        _SamplesAvailable.Close()
    End Sub

    Public Overrides Function GetData() As Byte()
        ' While the buffer is prefetching, nothing is drained and the signal is left as it is.
        If Not _Buffer.Prefetching Then
            Dim ret As Byte()
            SyncLock _RunningLock
                ret = _Buffer.GetAllData()
                AudioControl.LogWaveIn.WriteVerbose("{0} - clear samples available", Me.ToString)
                ' The reset happens under the same lock as the drain. A later update therefore
                ' sets the event again and cannot be lost between the two steps.
                _SamplesAvailable.Reset()
            End SyncLock
            If ret IsNot Nothing Then
                AudioControl.LogWaveIn.WriteVerbose("{0} - Got {1} bytes.", Me.ToString, ret.Length)
                If ret.Length > 1 Then
                    ' We send every get a random sample from the returned data
                    Dim RandomNumber As Integer = _RandomSample.Next(0, (ret.Length - 1) / 2) * 2
                    Dim Buffer(1) As Byte
                    Buffer(0) = ret(RandomNumber)
                    Buffer(1) = ret(RandomNumber + 1)
                    Dim Level As Short = BitConverter.ToInt16(Buffer, 0)
                    OnLevel(Level)
                End If
                Return ret
            Else
                Return Nothing
            End If
        Else
            AudioControl.LogWaveIn.WriteVerbose("{0} - No samples returned - prefetching.", Me.ToString)
            Return Nothing
        End If
    End Function

    Public Overrides ReadOnly Property SampleRate As Integer
        Get
            Return _Asio.SampleRate
        End Get
    End Property

    Public Overrides ReadOnly Property SamplesAvailable As Boolean
        Get
            ' 1920 bytes are 960 16-bit samples, which is 20 ms at 48 kHz.
            Return _Buffer.BufferCount >= 1920
        End Get
    End Property

    Public Overrides Sub Start()
        SyncLock _RunningLock
            _Running = True
        End SyncLock
    End Sub
    Public Overrides Sub [Stop]()
        SyncLock _RunningLock
            _Running = False
            ' Queued audio and the signal are dropped, so a later Start does not deliver samples
            ' captured before Stop.
            _Buffer.Clear()
            _SamplesAvailable.Reset()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Wait for samples to be available
    ''' </summary>
    Public Overrides Function WaitSamplesAvailable(ByVal timeout As TimeSpan) As Boolean
        ' This returns True if an update signalled within the timeout. Because the event is an
        ' AutoResetEvent, a successful wait also clears it.
        Return _SamplesAvailable.WaitOne(timeout, False)
    End Function

End Class
