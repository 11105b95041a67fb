''' <summary>
''' Owns one ASIO driver. It fixes the rate at 48 kHz, creates buffers, forwards buffer swaps,
''' zeroes requested output channels, and restarts swaps when none are seen for over a second.
''' </summary>
Public Class Asio
    Implements IDisposable

    ''' <summary>
    ''' Values match the ASIO sample type codes so channel SampleType can be cast directly. Setup
    ''' accepts only Int16LSB, Int24LSB and Int32LSB, and clearing handles the same three.
    ''' </summary>
    Public Enum SampleType As Integer
        ''' <summary>16 bit, most significant byte first (motorola/big endian)</summary>
        ASIOSTInt16MSB = 0
        ''' <summary>24 bit, most significant byte first (motorola/big endian)</summary>
        ASIOSTInt24MSB = 1     ' used for 20 bits as well
        ''' <summary>32 bit, most significant byte first (motorola/big endian)</summary>
        ASIOSTInt32MSB = 2
        ''' <summary>32 bit floating point, most significant byte first (motorola/big endian)</summary>
        ASIOSTFloat32MSB = 3
        ''' <summary>64 bit floating point, most significant byte first (motorola/big endian)</summary>
        ASIOSTFloat64MSB = 4

        ' these are used for 32 bit data buffer, with different alignment of the data inside
        ''' <summary>32 bit integer data in 16 bit container, most significant byte first</summary>
        ASIOSTInt32MSB16 = 8           ' 32 bit data with 16 bit alignment
        ''' <summary>32 bit integer data in 18 bit container, most significant byte first (motorola/big endian)</summary>
        ASIOSTInt32MSB18 = 9           ' 32 bit data with 18 bit alignment
        ''' <summary>32 bit integer data in 20 bit container, most significant byte first (motorola/big endian)</summary>
        ASIOSTInt32MSB20 = 10           ' 32 bit data with 20 bit alignment
        ''' <summary>32 bit integer data in 24 bit container, most significant byte first (motorola/big endian)</summary>
        ASIOSTInt32MSB24 = 11           ' 32 bit data with 24 bit alignment

        ''' <summary>16 bit, least significant byte first (intel/x86 little endian)</summary>
        ASIOSTInt16LSB = 16
        ''' <summary>24 bit, least significant byte first (intel/x86 little endian)</summary>
        ASIOSTInt24LSB = 17            ' used for 20 bits as well
        ''' <summary>32 bit integer data, least significant byte first</summary>
        ''' <remarks>Windows</remarks>
        ASIOSTInt32LSB = 18
        ''' <summary>32 bit floating point, least significant byte first (intel/x86 little endian)</summary>
        ''' <remarks>Windows</remarks>
        ASIOSTFloat32LSB = 19
        ''' <summary>64 bit floating point, least significant byte first (intel/x86 little endian)</summary>
        ''' <remarks>Windows</remarks>
        ASIOSTFloat64LSB = 20

        ' these are used for 32 bit data buffer, with different alignment of the data inside
        ''' <summary>32 bit integer data in 16 bit container, least significant byte first</summary>
        ASIOSTInt32LSB16 = 24
        ''' <summary>32 bit integer data in 18 bit container, least significant byte first (intel/x86 little endian)</summary>
        ASIOSTInt32LSB18 = 25
        ''' <summary>32 bit integer data in 20 bit container, least significant byte first (intel/x86 little endian)</summary>
        ASIOSTInt32LSB20 = 26
        ''' <summary>32 bit integer data in 24 bit container, least significant byte first (intel/x86 little endian)</summary>
        ASIOSTInt32LSB24 = 27

        ASIOSTDSDInt8LSB1 = &H20 ' 1 bit DSD as 8 uints
        ASIOSTDSDInt8MSB1 = &H21 ' 1 bit DSD as 8 uints
        ASIOSTDSDInt8NER8 = &H28 ' 1 byte = 8 x 1 bit DSD, 1 Channel after the other (NER8)

        ASIOSTLastEntry = &H29
    End Enum

    Public Shared Log As New VelroTo.Common.SwitchLog("ASIO", "", TraceLevel.Info, VelroTo.Common.Log.Instance)

    Private WithEvents _Driver As BlueWave.Interop.Asio.AsioDriver = Nothing
    Public Event BufferUpdate(ByVal sender As Object, ByVal e As System.EventArgs)

    Private _ClearOutputBufferRequest As New Dictionary(Of BlueWave.Interop.Asio.Channel, ClearBufferCount)
    Private _ClearOutputBufferRequestLock As New Object

    ''' <summary>
    ''' A class, not a structure, so the count read back from the dictionary is updated in place.
    ''' </summary>
    Private Class ClearBufferCount
        Public Count As Integer
    End Class

    Private _BufferSwapOccured As DateTime
    Private WithEvents _TimerCheck As New Timers.Timer(1000)
    Private _BufferSize As Integer

    Public Sub New(ByVal driverName As String, ByVal overrideBufferSize As Integer)
        ' Drivers are searched only if this key exists. The name must match exactly, and if
        ' several drivers match, the last one is selected.
        Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ASIO", False)
        If reg Is Nothing = False Then
            For Each driver As BlueWave.Interop.Asio.InstalledDriver In BlueWave.Interop.Asio.AsioDriver.InstalledDrivers
                If driver.Name = driverName Then
                    _Driver = BlueWave.Interop.Asio.AsioDriver.SelectDriver(driver)
                End If
            Next
        End If
        If _Driver Is Nothing Then
            Throw New ApplicationException(String.Format("ASIO driver '{0}' not found", driverName))
        End If

        _Driver.SetSampleRate(48000)

        AudioControl.Log.WriteLine("ASIO Driver: '{0}' (Version {1}). Inputs:{2}, Outputs:{3}, Buffer range:{4}-{5} (Preferred:{6}), Granularity:{7}, Sample rate:{8}", _Driver.DriverName, _Driver.Version, _Driver.NumberInputChannels, _Driver.NumberOutputChannels, _Driver.BufferSizex.MinSize, _Driver.BufferSizex.MaxSize, _Driver.BufferSizex.PreferredSize, _Driver.BufferSizex.Granularity, _Driver.SampleRate)

        ' The driver may keep its own rate, so the setting is read back and a refusal ends
        ' construction.
        If _Driver.SampleRate <> 48000 Then
            Throw New ApplicationException("ASIO Driver failed to be set to 48000 sample rate")
        End If

        ' Zero or negative uses the preferred size. Otherwise the size is clamped to the driver
        ' range, for example with 64-2048, 4096 becomes 2048 and 32 becomes 64. Granularity is not
        ' applied.
        If overrideBufferSize > 0 Then
            If overrideBufferSize > _Driver.BufferSizex.MaxSize Then
                AudioControl.Log.WriteLine("ASIO Driver create buffers with max size ({0} samples)", _Driver.BufferSizex.MaxSize)
                _BufferSize = _Driver.BufferSizex.MaxSize
            ElseIf overrideBufferSize < _Driver.BufferSizex.MinSize Then
                AudioControl.Log.WriteLine("ASIO Driver create buffers with min size ({0} samples)", _Driver.BufferSizex.MinSize)
                _BufferSize = _Driver.BufferSizex.MinSize
            Else
                AudioControl.Log.WriteLine("ASIO Driver create buffers with override size ({0} samples)", overrideBufferSize)
                _BufferSize = overrideBufferSize
            End If
        Else
            AudioControl.Log.WriteLine("ASIO Driver create buffers with preferred size ({0} samples)", _Driver.BufferSizex.PreferredSize)
            _BufferSize = _Driver.BufferSizex.PreferredSize
        End If
        _Driver.CreateBuffers(_BufferSize)

        ' Only channel 0 is checked, for inputs and outputs alike.
        If _Driver.NumberInputChannels > 0 Then
            Select Case CType(_Driver.InputChannels(0).SampleType, SampleType)
                Case SampleType.ASIOSTInt16LSB, SampleType.ASIOSTInt24LSB, SampleType.ASIOSTInt32LSB
                    AudioControl.Log.WriteLine("ASIO Driver: '{0}'. Input Sample type:{1}. Buffer size:{2}", _Driver.DriverName, CType(_Driver.InputChannels(0).SampleType, SampleType), _Driver.InputChannels(0).BufferSize)
                Case Else
                    Throw New NotSupportedException(String.Format("Input Sample type - {0}", CType(_Driver.InputChannels(0).SampleType, SampleType)))
            End Select
        End If
        If _Driver.NumberOutputChannels > 0 Then
            Select Case CType(_Driver.OutputChannels(0).SampleType, SampleType)
                Case SampleType.ASIOSTInt16LSB, SampleType.ASIOSTInt24LSB, SampleType.ASIOSTInt32LSB
                    AudioControl.Log.WriteLine("ASIO Driver: '{0}'. Output Sample type:{1}. Buffer size:{2}", _Driver.DriverName, CType(_Driver.OutputChannels(0).SampleType, SampleType), _Driver.OutputChannels(0).BufferSize)
                Case Else
                    Throw New NotSupportedException(String.Format("Output Sample type - {0}", CType(_Driver.OutputChannels(0).SampleType, SampleType)))
            End Select
        End If
    End Sub

    Public ReadOnly Property BufferSize() As TimeSpan
        Get
            ' Buffer length as time, for example 512 samples at 48000 Hz is about 10.7 ms.
            Return TimeSpan.FromSeconds(_BufferSize / SampleRate)
        End Get
    End Property

    Public Sub StartBufferSwaps()
        ' Reset before starting so the watchdog measures from now, not from an older swap.
        _BufferSwapOccured = Now
        _Driver.Start()
        _TimerCheck.Start()
    End Sub

    Public Sub StopBufferSwaps()
        ' The timer stops first so the watchdog cannot restart the driver while it is being
        ' stopped.
        _TimerCheck.Stop()
        _Driver.Stop()
    End Sub

    Public ReadOnly Property SampleRate() As Double
        Get
            Return _Driver.SampleRate
        End Get
    End Property

    Public Sub ShowControlPanel()
        _Driver.ShowControlPanel()
    End Sub

    Private Sub CleanUp()
        Try
            If _Driver Is Nothing = False Then
                StopBufferSwaps()

                _Driver.Release()
                _Driver = Nothing
            End If
        Catch ex As Exception
            Log.WriteError(ex.ToString)
        End Try
    End Sub

#Region "IDisposable Support"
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

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Runs on every driver buffer swap. Subscribers fill buffers first, and pending clears then
    ''' zero them, so a cleared channel outputs silence for that swap whatever was written.
    ''' </summary>
    Private Sub _Driver_BufferUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Driver.BufferUpdate
        Try
            Log.WriteVerbose("Driver_BufferUpdate")

            _BufferSwapOccured = Now

            RaiseEvent BufferUpdate(Me, EventArgs.Empty)

            SyncLock _ClearOutputBufferRequestLock
                If _ClearOutputBufferRequest.Count > 0 Then
                    ' Keys are copied so entries can be removed inside the loop without changing
                    ' the collection being enumerated.
                    Dim channels(_ClearOutputBufferRequest.Count - 1) As BlueWave.Interop.Asio.Channel
                    _ClearOutputBufferRequest.Keys.CopyTo(channels, 0)
                    For Each c In channels
                        Select Case CType(c.SampleType, SampleType)
                            Case SampleType.ASIOSTInt32LSB
                                For i As Integer = 0 To c.BufferSize - 1
                                    c.Buffer32(i) = 0
                                Next
                            Case SampleType.ASIOSTInt24LSB
                                For i As Integer = 0 To c.BufferSize - 1
                                    c.Buffer24(i) = 0
                                Next
                            Case SampleType.ASIOSTInt16LSB
                                For i As Integer = 0 To c.BufferSize - 1
                                    c.Buffer16(i) = 0
                                Next
                            Case Else
                                Throw New NotSupportedException(String.Format("Sample type - {0}", CType(c.SampleType, SampleType)))
                        End Select
                        Dim c2 As ClearBufferCount = _ClearOutputBufferRequest.Item(c)
                        ' Each channel is zeroed on two consecutive swaps before its request is
                        ' removed, so both of the alternating ASIO buffer halves are cleared.
                        c2.Count += 1
                        If c2.Count > 1 Then _ClearOutputBufferRequest.Remove(c)
                    Next
                End If
            End SyncLock

        Catch ex As Exception
            ' Exceptions stop here and never reach the driver's callback thread.
            Log.WriteError(ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property Driver() As BlueWave.Interop.Asio.AsioDriver
        Get
            Return _Driver
        End Get
    End Property

    ''' <summary>
    ''' Can be called from any thread, since it shares the lock with the swap handler. A repeat
    ''' request while one is pending does not restart its two-swap count.
    ''' </summary>
    Public Sub ClearBuffer(ByVal channel As BlueWave.Interop.Asio.Channel)
        SyncLock _ClearOutputBufferRequestLock
            If _ClearOutputBufferRequest.ContainsKey(channel) = False Then
                _ClearOutputBufferRequest.Add(channel, New ClearBufferCount)
            End If
        End SyncLock
    End Sub

    Private Sub _Driver_LogError(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _Driver.LogError
        Log.WriteLine("Driver: {0}", _Driver.ErrorLog)
    End Sub

    Private Sub _TimerCheck_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _TimerCheck.Elapsed
        ' Checked every 1000 ms. With no swap for over a second, the driver is stopped and
        ' restarted, and StartBufferSwaps resets the timestamp, so the next restart needs another
        ' full second without swaps.
        If Now - _BufferSwapOccured > TimeSpan.FromSeconds(1) Then
            Log.WriteError("ASIO Buffer swap not occured since {0:HH:mm:ss.fff}", _BufferSwapOccured)
            StopBufferSwaps()
            StartBufferSwaps()
        End If
    End Sub
End Class
