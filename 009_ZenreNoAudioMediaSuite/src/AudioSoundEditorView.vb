' Plays the editor's temporary sound file through a wave or ASIO output, and links output
' selection, loading and deleting selections to an audio editor. A background thread waits on a
' manual-reset event. While playing, it reads 20 ms blocks of 16-bit stereo from the temp file,
' mixes both channels into one, and queues them to the output, timing each block against a running
' clock. UI-thread calls open the file, set the start and end byte offsets and signal the event.
' StopStream resets the event and closes the file under a shared lock, which is also held while
' the thread reads. After each block the cursor moves on the UI thread, and reaching the end
' offset calls OnSoundDone, which stops and rewinds.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows.Forms
Imports VelroTo.Common
Imports StreamCoders
Imports StreamCoders.Devices
Imports StreamCoders.Wave
Imports ZenreNo.Audio
Imports System.ComponentModel.Design
Imports RTP_NET
Imports RTP_NET.Media
Imports SDP_NET

''' <summary>
''' WaveEdit player using Media Suite SoundOut class.
''' </summary>
Public Class WaveEditPlayerMediaSuite
    Inherits WaveEditPlayer

    Private _WaveOut As SoundOut
    Private _PlaybackDevice As String
    Private _PlaybackChannel As Integer
    ''' <summary>
    ''' Open only from StartPlayer or PlayFromStart until StopStream. While stopped or paused it is
    ''' Nothing, which is how RunStream and StopStream tell whether there is anything to read or
    ''' close.
    ''' </summary>
    Private _TempFile As FileStream
    Private _TempFileReader As BinaryReader
    Private _Streaming As Thread
    ''' <summary>
    ''' Gate for the streaming thread: a set event means play, and StopStream's reset parks the
    ''' thread at WaitOne.
    ''' </summary>
    Private _RunStream As New ManualResetEvent(False)
    ''' <summary>
    ''' _StreamLock keeps the streaming thread and UI-thread calls off the file at the same time.
    ''' _ClockTime is when the next block is due, and it advances by BufferSize per block, so timing
    ''' does not drift with processing time.
    ''' </summary>
    Private _StreamLock As New Object, _ClockTime As Date
    ''' <summary>
    ''' Byte offsets into the temp file. _Position is the start or the resume point saved by
    ''' PausePlayer, and 0 means start from the selection. _EndPosition is where playback stops.
    ''' </summary>
    Private _Position As Long, _EndPosition As Long
    Private _Mix As New Mixer
    Private ReadOnly BufferSize As TimeSpan = TimeSpan.FromMilliseconds(20)
    ''' <summary>
    ''' Size of one mono output block; the streaming thread reads twice this from the stereo file.
    ''' </summary>
    Private _BufferBytes As Integer
    Private _AsioDriver As Asio

    ''' <summary>
    ''' Create a new WaveEdit player using Media Suite SoundOut class.
    ''' </summary>
    ''' <param name="playbackDevice">The name of the wavOut device to playback on.</param>
    ''' <param name="playbackChannel">The number of the wavOut channel to playback on.</param>
    ''' <param name="maxBufferSize">Set the maximum length of the output buffer.</param>
    ''' <param name="waveOutPrequeue">Set the minimum amount of audio to buffer locally.</param>
    Public Sub New(ByVal playbackDevice As String, ByVal playbackChannel As Integer, ByVal maxBufferSize As TimeSpan, ByVal waveOutPrequeue As TimeSpan, ByVal asio As Asio)
        MyBase.New()
        Log.General.WriteLine("Editing with AudioSoundEditor/Media Suite player")
        _PlaybackDevice = playbackDevice
        _PlaybackChannel = playbackChannel
        _AsioDriver = asio

        ' The "ASIO:" prefix selects the ASIO driver and is stripped (five characters) to leave
        ' the channel name. Any other string is taken as a wave device name.
        If playbackDevice.StartsWith("ASIO:", StringComparison.InvariantCultureIgnoreCase) Then
            _WaveOut = New AsioOut(asio, playbackDevice.Substring(5), maxBufferSize, waveOutPrequeue)
        Else
            _WaveOut = New WaveOut(playbackDevice, playbackChannel, maxBufferSize, waveOutPrequeue)
        End If

        'Buffersize of 20ms 
        Dim bytesPerSec As Integer = CInt(_WaveOut.BitsPerSample / 8 * 48000)
        ' Example: 16 bits per sample gives 2 × 48000 = 96000 bytes per second, and times 0.02 s
        ' that is 1920 bytes per block. The rate is fixed at 48000 whatever the file holds.
        _BufferBytes = CInt(bytesPerSec * BufferSize.TotalSeconds)

        ' Started at once but blocked on _RunStream until playback begins. As a background thread
        ' it does not keep the process alive.
        _Streaming = New Thread(AddressOf RunStream) With {.IsBackground = True}
        _Streaming.Name = Me.ToString & " streaming"
        _Streaming.Priority = ThreadPriority.Highest
        _Streaming.Start()

    End Sub

    Public Overrides Function InitOutputs(ByVal ToolStripDropDownButtonDevice As System.Windows.Forms.ToolStripDropDownButton, ByVal deviceSelected As EventHandler) As ToolStripMenuItem
        Dim returnValue As ToolStripMenuItem = Nothing
        Log.General.WriteLine("InitOutputs")
        ' ASIO channels all get channel 0 and a key of "ASIO:" plus the name, matching the
        ' constructor's prefix test. This branch returns without listing wave devices.
        If TypeOf (_WaveOut) Is AsioOut Then
            ' Output the Asio devices to the Output menu tree
            If _AsioDriver.Driver.OutputChannels IsNot Nothing Then
                For Each channel As BlueWave.Interop.Asio.Channel In _AsioDriver.Driver.OutputChannels
                    Try
                        ' Create a New Menu item with the name of the Driver + The Input mode ( AES, ADAT )
                        Dim item As New MediaSuiteToolstripMenuItem(String.Format("ASIO: {0}", channel.Name), channel.Name, 0)
                        ToolStripDropDownButtonDevice.DropDownItems.Add(item)
                        AddHandler item.Click, deviceSelected
                        If ("ASIO:" & channel.Name) = _PlaybackDevice Then
                            returnValue = item
                        End If

                    Catch ex As Exception
                        Log.General.WriteWarning("InitOutputs (ASIO) - {0} - {1}", channel.Name, ex.ToString)
                    End Try
                Next
            End If

            Return returnValue
        End If

        Using waveOutput As New WaveOutput
            If waveOutput.Devices IsNot Nothing Then
                For Each dev As AudioDeviceInfo In waveOutput.Devices
                    Try
                        Dim nchannels As Integer = CInt(dev.Channels)

                        If nchannels > 32 Then
                            nchannels = 2 ' cope with drivers incorrectly returning 65535 as number of channels!
                        End If
                        ' Devices with an index of 32767 or more are still listed but are not
                        ' passed to EnableOutputDevice.
                        If dev.Index < 32767 Then
                            Editor.EnableOutputDevice(dev.Index, False)
                        End If
                        ' One item per channel, numbered from 1 in the label but from 0 in the
                        ' item, which is the value ChangeOutput receives.
                        For j As Integer = 0 To nchannels - 1
                            Dim item As New MediaSuiteToolstripMenuItem(String.Format("{0} (Channel {1})", dev.Name, j + 1), dev.Name, j)
                            ToolStripDropDownButtonDevice.DropDownItems.Add(item)
                            AddHandler item.Click, deviceSelected
                            ' A wave output is preselected when its device name and channel
                            ' number equal those passed to the constructor.
                            If dev.Name = _PlaybackDevice AndAlso j = _PlaybackChannel Then
                                returnValue = item
                            End If
                        Next
                    Catch ex As Exception
                        Log.General.WriteWarning("InitOutputs - {0} - {1}", dev.Name, ex.ToString)
                    End Try
                Next
            End If

            ' Nothing when no device and channel match the constructor's values, so no item is
            ' preselected.
            Return returnValue
        End Using

    End Function

    Public Overrides Sub InitPlayer(ByVal output As System.Windows.Forms.ToolStripMenuItem)
        ' Stopping first clears the output and closes the temp file before the device changes.
        StopPlayer()
        Dim o As MediaSuiteToolstripMenuItem = CType(output, MediaSuiteToolstripMenuItem)
        ' A failed switch is logged and shown to the user rather than thrown.
        Try
            _WaveOut.ChangeOutput(o.Soundcard, o.Channel)
        Catch ex As Exception
            Log.General.WriteWarning(ex.Message)
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Overrides Sub SetPlayerOutput(ByVal output As System.Windows.Forms.ToolStripMenuItem)
        InitPlayer(output)
    End Sub

    Public Overrides Sub PausePlayer()
        ' The offset is saved before StopStream closes the file; StartPlayer then resumes here
        ' because _Position is above zero.
        _Position = _TempFile.Position
        StopStream()
    End Sub

    Public Overrides Sub StartPlayer()
        'Open the Temp file
        _TempFile = New FileStream(Editor.GetTempFilePathname, FileMode.Open, FileAccess.Read, FileShare.Read)
        _TempFileReader = New BinaryReader(_TempFile)

        ' Above zero means resume after a pause; zero means start from the waveform selection or
        ' the beginning.
        If _Position > 0 Then
            If _Position < _TempFile.Length Then
                _TempFile.Position = _Position
                ' Keeps the end offset inside the file as reopened.
                If _EndPosition >= _TempFile.Length Then
                    _EndPosition = _TempFile.Length - 1
                End If
                _ClockTime = Now
                _RunStream.Set()
            Else
                ' A resume point at or past the end stops instead of playing, and OnSoundPlaying
                ' is not raised.
                StopStream()
                Exit Sub
            End If
        Else
            Dim selectionExists As Boolean = False
            Dim selStart As Integer = 0, selEnd As Integer = 0
            Editor.DisplayWaveformAnalyzer.GetSelection(selectionExists, selStart, selEnd)
            If selectionExists Then
                Editor.DisplayWaveformAnalyzer.VerticalLineSetPosition(0, selStart)
                ' A zero-length selection is just a cursor, so play runs from it to the end of the
                ' file.
                If selStart = selEnd Then
                    ' Selection times map proportionally onto file bytes and are rounded down to a
                    ' multiple of 4, one 16-bit stereo frame. Example: length 1000002, duration
                    ' 1000 and selStart 333 give 333000.666; CInt makes 333001, and \ 4 * 4 gives
                    ' 333000.
                    _Position = CInt(_TempFile.Length * selStart / Editor.GetSoundDuration)
                    _Position = _Position \ 4 * 4
                    _EndPosition = _TempFile.Length - 1
                Else
                    _Position = CInt(_TempFile.Length * selStart / Editor.GetSoundDuration)
                    _Position = _Position \ 4 * 4
                    _EndPosition = CInt(_TempFile.Length * selEnd / Editor.GetSoundDuration)
                    _EndPosition = _EndPosition \ 4 * 4
                End If
            Else
                Editor.DisplayWaveformAnalyzer.VerticalLineSetPosition(0, 0)
                _Position = 0
                _EndPosition = _TempFile.Length - 1
            End If
        End If

        'Start playing thread
        _TempFile.Position = _Position
        ' Seeking and restarting the clock before setting the event makes the first block come
        ' from the chosen offset and be due at once.
        _ClockTime = Now
        _RunStream.Set()

        OnSoundPlaying()
    End Sub

    Public Overrides Sub PlayFromStart()
        'Open the Temp file
        If _TempFile Is Nothing Then
            ' Unlike StartPlayer, an already open file is reused, and any saved resume point or
            ' selection is ignored.
            _TempFile = New FileStream(Editor.GetTempFilePathname, FileMode.Open, FileAccess.Read, FileShare.Read)
            _TempFileReader = New BinaryReader(_TempFile)
        End If
        Editor.DisplayWaveformAnalyzer.VerticalLineSetPosition(0, 0)
        _Position = 0
        _EndPosition = _TempFile.Length - 1
        'Start playing thread
        _TempFile.Position = _Position
        _ClockTime = Now
        _RunStream.Set()
        OnSoundPlaying()
    End Sub

    Public Overrides Sub DeleteSelection()
        Dim selExists As Boolean = False
        Dim selStart As Integer = 0, selEnd As Integer = 0
        ' Selection bounds go to DeleteRange in the analyser's units unchanged; with no selection
        ' nothing happens.
        Editor.DisplayWaveformAnalyzer.GetSelection(selExists, selStart, selEnd)
        If selExists Then
            Editor.DeleteRange(selStart, selEnd)
        End If
    End Sub

    Public Overrides Sub StopPlayer()
        StopStream()
        ' Resetting to 0 makes the next StartPlayer use the selection rather than resume.
        _Position = 0
        OnSoundStopped()
    End Sub

    Public Overrides Sub LoadFile(ByVal filename As String)
        Editor.CloseSound()
        Editor.SetLoadingMode(AudioSoundEditor.enumLoadingModes.lmLinear)
        DialogWaveEdit.CheckEditorError(Editor.LoadSound(filename), "LoadSound")
    End Sub

    Public Overrides Sub LoadFileRAW(ByVal filename As String, ByVal bitRate As Integer, ByVal sampleRate As Integer, ByVal channels As Integer)
        Editor.CloseSound()
        Editor.SetLoadingMode(AudioSoundEditor.enumLoadingModes.lmLinear)
        ' The bit depth picks the raw PCM encode mode. Any other depth throws
        ' NotSupportedException after the current sound has already been closed.
        Select Case bitRate
            Case 8
                DialogWaveEdit.CheckEditorError(Editor.LoadSoundFromRawFile(filename, AudioSoundEditor.enumRAWEncodeModes.bm_pcm8, False, sampleRate, channels), "LoadSoundFromRawFile")
            Case 16
                DialogWaveEdit.CheckEditorError(Editor.LoadSoundFromRawFile(filename, AudioSoundEditor.enumRAWEncodeModes.bm_pcm16, False, sampleRate, channels), "LoadSoundFromRawFile")
            Case 24
                DialogWaveEdit.CheckEditorError(Editor.LoadSoundFromRawFile(filename, AudioSoundEditor.enumRAWEncodeModes.bm_pcm24, False, sampleRate, channels), "LoadSoundFromRawFile")
            Case 32
                DialogWaveEdit.CheckEditorError(Editor.LoadSoundFromRawFile(filename, AudioSoundEditor.enumRAWEncodeModes.bm_pcm32, False, sampleRate, channels), "LoadSoundFromRawFile")
            Case Else
                Throw New System.NotSupportedException()
        End Select
    End Sub

    Public Overrides Sub CleanUp()
        Try
            ' Stopping first parks the thread and closes the file before the output is disposed.
            ' The abort then ends RunStream through its silent ThreadAbortException handler, and
            ' any failure here is logged.
            StopStream()
            _WaveOut.Dispose()
            _WaveOut = Nothing
            _Streaming.Abort()
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

#Region "Playing"

    ''' <summary>
    ''' This routine is running on a separate thread.
    ''' </summary>
    Private Sub RunStream()
        Try
            Dim waittime As TimeSpan
            Dim buffer As Byte(), monoF As Single(), monoAudioBuffer As Byte()
            Dim stereoAudio As Pan.StereoChannelsF
            Dim done As Boolean
            While True
                _RunStream.WaitOne() 'Pause here, until something happens
                SyncLock _StreamLock
                    ' Continue While leaves the SyncLock and returns to WaitOne. This covers a
                    ' stop that closed the reader after the thread had passed the wait.
                    If _TempFileReader Is Nothing Then Continue While
                    ' Twice _BufferBytes of stereo input yields _BufferBytes of mono output. With
                    ' 16-bit samples that is 3840 bytes, or 960 frames, which is 20 ms at 48 kHz.
                    monoAudioBuffer = New Byte(_BufferBytes * 2 - 1) {}
                    _TempFileReader.Read(monoAudioBuffer, 0, _BufferBytes * 2)
                    ' Done is tested after the read, so the block that crosses _EndPosition is
                    ' still played in full.
                    done = _TempFile.Position >= _TempFile.Length OrElse _TempFile.Position >= _EndPosition
                    stereoAudio = Pan.SplitJointStereoF(16, monoAudioBuffer)
                    _Mix.ClearBuffers()
                    _Mix.AddBuffer(stereoAudio.Left)
                    _Mix.AddBuffer(stereoAudio.Right)
                    monoF = _Mix.GetMix
                    buffer = Helper.ConvertFloatTo16bitData(monoF)
                    _WaveOut.Enqueue(buffer)
                    ' BeginInvoke does not wait, so moving the cursor holds up neither the lock
                    ' nor the pacing.
                    Editor.ParentForm.BeginInvoke(New MethodInvoker(AddressOf SetPlaybackHead))
                End SyncLock
                ' This call runs outside the lock on purpose. Invoke waits for OnSoundDone on
                ' the UI thread, which takes _StreamLock in StopStream, so holding the lock
                ' here would deadlock.
                If done Then
                    Editor.ParentForm.Invoke(New MethodInvoker(AddressOf OnSoundDone))
                End If

                'Pause until next buffer
                _ClockTime = _ClockTime.Add(BufferSize)
                ' When processing falls behind, waittime is negative and the thread does not
                ' sleep, so blocks go out back to back until the clock is caught up.
                waittime = _ClockTime - Now
                If waittime.TotalMilliseconds > 0 Then
                    Thread.Sleep(waittime)
                End If
            End While
        Catch ex As ThreadAbortException
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
            ' On any other error, playback is stopped on the UI thread as if the sound had
            ' finished, and the thread ends.
            Editor.ParentForm.Invoke(New MethodInvoker(AddressOf OnSoundDone))
        End Try
    End Sub

    Private Sub SetPlaybackHead()
        Try
            ' The position fraction times the duration gives the cursor in ms. If StopStream ran
            ' between BeginInvoke and this call, _TempFile is Nothing and the resulting exception
            ' is logged.
            Editor.DisplayWaveformAnalyzer.VerticalLineSetPosition(0, CInt(_TempFile.Position / _TempFile.Length * Editor.GetSoundDuration)) 'ms
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    Public Sub StopStream()
        SyncLock _StreamLock
            ' Done under _StreamLock, so a block read that is under way finishes before the reader
            ' and file are closed.
            If _RunStream IsNot Nothing Then
                _RunStream.Reset()
            End If
            If _WaveOut IsNot Nothing Then
                _WaveOut.Reset()
            End If
            If _TempFileReader IsNot Nothing Then
                _TempFileReader.Close()
                _TempFileReader = Nothing
            End If
            If _TempFile IsNot Nothing Then
                _TempFile.Close()
                _TempFile.Dispose()
                _TempFile = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke from RunStream. It stops, rewinds _Position so the next
    ''' start uses the selection, then raises the base notification.
    ''' </summary>
    Public Overrides Sub OnSoundDone()
        StopStream()
        _Position = 0
        MyBase.OnSoundDone()
    End Sub
#End Region

    ''' <summary>
    ''' Carries the device name and channel that InitPlayer passes to ChangeOutput; the Text is only
    ''' the label.
    ''' </summary>
    Private Class MediaSuiteToolstripMenuItem
        Inherits ToolStripMenuItem
        Public ReadOnly Soundcard As String
        Public ReadOnly Channel As Integer
        Public Sub New(ByVal text As String, ByVal soundcard As String, ByVal channel As Integer)
            MyBase.New(text)
            Me.Soundcard = soundcard
            Me.Channel = channel
        End Sub
    End Class

End Class

''' <summary>
''' Event arguments carrying a string of DTMF digits, fixed at construction.
''' </summary>
Public Class DTMFReceivedEventArgs
    Inherits EventArgs
    Public ReadOnly Digits As String
    Public Sub New(ByVal digits As String)
        Me.Digits = digits
    End Sub
End Class
