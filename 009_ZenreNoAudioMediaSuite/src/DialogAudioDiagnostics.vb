' Runs one audio check at a time from a combo box: monitoring a music-on-hold input, monitoring a
' device input, or playing a looping file to a device output. Each selection change first tears
' down whatever test was running, then builds the matching input-level monitor or file player.
' Both sources raise level events that push samples into a shared ten-entry queue under a lock and
' invalidate the meter panel. The panel's paint handler takes the queue's peak and draws a
' gradient bar on a logarithmic scale. Closing the form runs the same teardown.
Imports VelroTo.Common
Imports System.Drawing.Drawing2D

Public Class DialogAudioDiagnostics

    ''' <summary>
    ''' Shared audio control, handed to every input monitor and supplying the ASIO driver to the
    ''' file player.
    ''' </summary>
    Private _AudioControl As AudioControlMediaSuite
    ''' <summary>
    ''' After each selection change at most one of these two sources is set, because StopLoopback
    ''' clears both before any new test starts.
    ''' </summary>
    Private WithEvents _PlayFile As AudioPlayFileMediaSuite
    Private WithEvents _WaveInLevel As AudioWaveInLevelMediaSuite

    Private _IniFile As String
    Private _Devices As Integer
    Private _Mohs As Integer
    ''' <summary>
    ''' Callbacks that take a 1-based number and return that entry's configuration, used when a test
    ''' starts.
    ''' </summary>
    Private _GetDeviceParameters As DeviceParameters.GetDeviceParameters
    Private _GetMohParameters As MohParameters.GetMohParameters
    Private _WaveOutMaxBufferSize As TimeSpan
    Private _WaveInMinBufferSize As TimeSpan
    Private _WaveOutPrequeue As TimeSpan

    ''' <summary>
    ''' Rolling window of the most recent levels from whichever source is running; the event
    ''' handlers and Paint all read or write it only while holding _LevelsLock.
    ''' </summary>
    Private _Levels As New Queue(Of Int16)
    Private _LevelsLock As New Object

    Public Sub New(ByVal audioControl As AudioControlMediaSuite, ByVal iniFile As String, ByVal devices As Integer, ByVal mohs As Integer, ByVal getDeviceParameters As DeviceParameters.GetDeviceParameters, ByVal getMohParameters As MohParameters.GetMohParameters, ByVal waveOutMaxBufferSize As TimeSpan, ByVal waveOutPrequeue As TimeSpan, ByVal waveInMinBufferSize As TimeSpan)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _AudioControl = audioControl
        _IniFile = iniFile
        _Devices = devices
        _Mohs = mohs
        _GetDeviceParameters = getDeviceParameters
        _GetMohParameters = getMohParameters
        _WaveOutMaxBufferSize = waveOutMaxBufferSize
        _WaveOutPrequeue = waveOutPrequeue
        _WaveInMinBufferSize = waveInMinBufferSize

        ' Check devices exist
        If devices < 1 Then
            ' The message box is shown before the throw, so the caller only has to catch the
            ' exception, not report it.
            MessageBox.Show("At least one device must be configured first", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New ApplicationException("At least one device must be configured first")
        End If

        ' Add the basic item
        ComboBoxTest.Items.Add("(Select a test)")
        ComboBoxTest.SelectedIndex = 0

        ' MOH tests
        If devices > 0 Then
            For moh As Integer = 1 To mohs
                ComboBoxTest.Items.Add(New AudioTest(AudioTest.TestType.MOH, moh, mohs))
            Next
        End If

        ' Device tests
        For device As Integer = 1 To devices
            ComboBoxTest.Items.Add(New AudioTest(AudioTest.TestType.DeviceInput, device, mohs))
            ComboBoxTest.Items.Add(New AudioTest(AudioTest.TestType.DeviceTone, device, mohs))
        Next

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub StartMOH(ByVal mohNumber As Integer)
        Dim moh As MohParameters = _GetMohParameters(mohNumber)
        ' Channels are stored 0-based and shown 1-based, so channel 0 displays as "Channel 1".
        Me.LabelDetails.Text = String.Format("{0} (Channel {1})", moh.WaveIn, moh.WaveInChannel + 1)
        StartWaveIn(moh.WaveIn, moh.WaveInChannel)
    End Sub

    Private Sub StartDeviceInput(ByVal deviceNumber As Integer)
        Dim device As DeviceParameters = _GetDeviceParameters(deviceNumber)
        Me.LabelDetails.Text = String.Format("{0} (Channel {1})", device.WaveIn, device.WaveInChannel + 1)
        StartWaveIn(device.WaveIn, device.WaveInChannel)
    End Sub

    Private Sub StartWaveIn(ByVal waveIn As String, ByVal waveInChannel As Integer)
        ' No separate start call follows; the level events handled below come from this instance.
        _WaveInLevel = New AudioWaveInLevelMediaSuite(_AudioControl, waveIn, waveInChannel, _WaveInMinBufferSize)
    End Sub

    Private Sub StartDeviceTone(ByVal deviceNumber As Integer)
        Dim device As DeviceParameters = _GetDeviceParameters(deviceNumber)
        _PlayFile = New AudioPlayFileMediaSuite(device.WaveOut, device.WaveOutChannel, _WaveOutMaxBufferSize, _WaveOutPrequeue, _AudioControl.AsioDriver)
        ' Plays demoAudio.dat from the application's startup folder.
        _PlayFile.StartAudio(IO.Path.Combine(Application.StartupPath, "demoAudio.dat"), True)
        Me.LabelDetails.Text = String.Format("{0} (Channel {1})", device.WaveOut, device.WaveOutChannel + 1)
    End Sub

    ''' <summary>
    ''' Sources are disposed before the queue is cleared, so no new levels are added afterwards, and
    ''' the invalidate then repaints the meter empty.
    ''' </summary>
    Private Sub StopLoopback()

        ' Stop things playing
        If _WaveInLevel IsNot Nothing Then
            _WaveInLevel.Dispose()
            _WaveInLevel = Nothing
        End If
        If _PlayFile IsNot Nothing Then
            _PlayFile.StopAudio()
            _PlayFile.Dispose()
            _PlayFile = Nothing
        End If

        ' Clear the level data
        SyncLock _LevelsLock
            _Levels.Clear()
        End SyncLock
        Me.LabelDetails.Text = "-"
        Me.PanelInputLevel.Invalidate()

    End Sub

    Private Sub DialogAudioDiagnostics_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        Try
            ' Teardown errors are only logged, so closing always completes.
            StopLoopback()
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try

    End Sub

    Private Sub ComboBoxTest_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxTest.SelectedIndexChanged

        Try

            ' Stop previous test
            StopLoopback()

            ' Start the new test
            If TypeOf ComboBoxTest.SelectedItem Is AudioTest Then
                Dim test As AudioTest = CType(ComboBoxTest.SelectedItem, AudioTest)
                Select Case test.Type
                    Case AudioTest.TestType.MOH
                        StartMOH(test.Device)
                    Case AudioTest.TestType.DeviceInput
                        StartDeviceInput(test.Device)
                    Case AudioTest.TestType.DeviceTone
                        StartDeviceTone(test.Device)
                End Select
            End If

        Catch ex As Exception
            ' Errors from stopping or starting are logged and also shown to the user, and the
            ' dialog stays open.
            Log.General.WriteError(ex.ToString)
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub _PlayFile_WaveOutLevel(ByVal sender As Object, ByVal e As WaveLevelEventArgs) Handles _PlayFile.WaveOutLevel

        SyncLock _LevelsLock
            _Levels.Enqueue(e.Level)
            ' Trims to the newest ten levels, so the meter tracks recent peaks rather than
            ' history.
            While _Levels.Count > 10
                _Levels.Dequeue()
            End While
        End SyncLock

        ' Invalidate is called outside the lock so the paint handler can take the lock without
        ' waiting on this handler.
        Me.PanelInputLevel.Invalidate()

    End Sub

    ''' <summary>
    ''' Same queue handling as the output handler, so input and output tests draw the same way.
    ''' </summary>
    Private Sub _WaveInLevel_WaveInLevel(ByVal sender As Object, ByVal e As WaveLevelEventArgs) Handles _WaveInLevel.WaveInLevel

        SyncLock _LevelsLock
            _Levels.Enqueue(e.Level)
            While _Levels.Count > 10
                _Levels.Dequeue()
            End While
        End SyncLock

        Me.PanelInputLevel.Invalidate()

    End Sub

    Private Sub PanelInputLevel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PanelInputLevel.Paint

        Try

            ' Find peak level
            Dim max As Int16
            SyncLock _LevelsLock
                For Each level As Int16 In _Levels.ToArray
                    If level > max Then max = level
                Next
            End SyncLock

            ' Draw background
            e.Graphics.FillRectangle(Brushes.Black, e.ClipRectangle)

            ' Draw the meter
            If max > 50 Then

                ' Calculate the height of the level
                Dim scale As Single
                ' Ten times log10 of peak over full scale, shifted by 46 and divided by 46 to get
                ' a height fraction: max=32767 gives 0, 46, 1.0 (full height); max=3277 gives -10,
                ' 36, about 0.78; max=51 gives about -28.1, 17.9, about 0.39, the smallest bar
                ' drawn.
                scale = CSng(Math.Log10(max / CDbl(Short.MaxValue)) * 10)
                scale = scale + 46
                Dim level As Single = scale / 46
                Dim panelRect As Rectangle = Me.PanelInputLevel.ClientRectangle
                Dim RectHeight As Integer = CInt(level * panelRect.Height)

                ' Create a gradient brush for the full height of the meter
                Using brush As New LinearGradientBrush(New Point(panelRect.Left, panelRect.Bottom), New Point(panelRect.Left, panelRect.Top), Color.Lime, Color.Red)

                    ' Then set a rect covering just the bottom nth, n=level
                    Dim RectLevel As New Rectangle(panelRect.Left, panelRect.Bottom - RectHeight, panelRect.Width, RectHeight)

                    ' Draw the meter
                    e.Graphics.FillRectangle(brush, RectLevel)

                End Using

            End If

        Catch ex As Exception
            ' Paint errors are logged without rethrowing, so a bad frame does not end the dialog.
            Log.General.WriteError(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' A combo box entry; ToString supplies the text the list shows, and Device holds the 1-based
    ''' number passed to the callbacks.
    ''' </summary>
    Private Class AudioTest

        Public ReadOnly Device As Integer
        Public ReadOnly Type As TestType
        Private ReadOnly _MohCount As Integer

        Public Enum TestType
            DeviceTone
            DeviceInput
            MOH
        End Enum

        Public Sub New(ByVal type As TestType, ByVal deviceNumber As Integer, ByVal mohCount As Integer)
            Me.Type = type
            Device = deviceNumber
            _MohCount = mohCount
        End Sub

        Public Overrides Function ToString() As String
            Select Case Type
                Case TestType.DeviceInput
                    Return String.Format("Device {0} input", Device)
                Case TestType.DeviceTone
                    Return String.Format("Device {0} output", Device)
                Case TestType.MOH
                    ' With a single MOH the label drops the number; the Device argument is passed
                    ' but unused by this format.
                    If _MohCount = 1 Then
                        Return String.Format("Music on hold", Device)
                    Else
                        Return String.Format("Music on hold {0}", Device)
                    End If
                Case Else
                    Throw New NotImplementedException
            End Select
        End Function

    End Class

End Class
