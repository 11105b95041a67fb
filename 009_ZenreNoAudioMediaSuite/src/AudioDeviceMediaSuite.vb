' Drives one sound-card endpoint for calls. A single DeviceStream, built from a capture device and
' an optional playback device, is shared by every call: it starts when the first call arrives and
' stops when the last one leaves. Calls are held in a dictionary keyed by session Guid, and
' StartAudio and StopAudio change it under _callSync. When the last call stops, StopAudio also
' moves the temporary recording into the recorded folder and raises the recording event. A
' background thread feeds silence into the capture input until the first RTP packet arrives, which
' also stops any ringing tone, and a five-second timer retries stops for call Guids that were not
' known.
Imports VelroTo.Common
Imports ZenreNo.Audio
Imports ZenreNo.Audio.Interop.ASIO
Imports System.Threading

Public Class AudioDeviceMediaSuite
    Inherits AudioDevice

    ''' <summary>
    ''' Set by StartRecordingManual; when the recording is published it is passed as the start and
    ''' used to work out the duration.
    ''' </summary>
    Private Shadows _StartTime As DateTime
    Private WithEvents _WaveOut As SoundOut
    Private WithEvents _WaveIn As SoundIn
    Private WithEvents _WavePlayer As AudioPlayFileMediaSuite
    Private _DeviceStream As DeviceStream
    ''' <summary>
    ''' Active calls keyed by session Guid; StartAudio, StopAudio and Reset change it only while
    ''' holding _callSync.
    ''' </summary>
    Private _Calls As Dictionary(Of Guid, AudioDeviceCallMediaSuite) = New Dictionary(Of Guid, AudioDeviceCallMediaSuite)
    Private ReadOnly _callSync As Object = New Object
    Private _RecordFile As String
    Private _WaveOutDevice As String
    Private _WaveOutChannel As Integer
    ''' <summary>
    ''' Maps session Guid to record Guid for each call touched since the stream last stopped; it is
    ''' passed to the recording event and cleared after the last call stops.
    ''' </summary>
    Private _TouchedCalls As Dictionary(Of Guid, Guid) = New Dictionary(Of Guid, Guid)
    Private _RecordedAudioFolder As String
    Private _SupportedCodecs As List(Of CodecDefinition.Codecs)
    Private _WaveOutMaxBufferSize As TimeSpan
    Private _WaveOutPreQueue As TimeSpan
    Private _AsioDriver As Asio
    ''' <summary>
    ''' Guards the ringing-tone flag so that stopping the tone and releasing the player happen
    ''' together.
    ''' </summary>
    Private _SyncLockObject As Object = New Object
    ''' <summary>
    ''' Guids passed to StopAudio while not in _Calls; a Guid seen a second time is dropped, which
    ''' is how the timer's retry clears it.
    ''' </summary>
    Private _orphanedCalls As List(Of Guid) = New List(Of Guid)
    Private _checkCallTimer As Timers.Timer
    ''' <summary>
    ''' Cleared while ClearOrphanedCalls runs so that its own StopAudio calls do not restart the
    ''' timer; the handler restarts the timer itself when orphans remain.
    ''' </summary>
    Private _canStartTimer As Boolean = True
    Private _prefetchsize As Integer
    Private _RingingTonePlaying As Boolean
    Private _CallRecordingControl As Char
    ''' <summary>
    ''' Signalled to end the silence-filling thread; StartAudio resets it before starting each new
    ''' thread.
    ''' </summary>
    Private abortSilentSend As AutoResetEvent = New AutoResetEvent(False)

    Public Sub New(callRecordingControl As Char, ByVal deviceName As String, ByVal inDevice As String, ByVal inChannel As Integer, ByVal outDevice As String, ByVal outChannel As Integer, ByVal tempAudioFolder As String, ByVal recordedAudioFolder As String, ByVal waveOutMaxBufferSize As TimeSpan, ByVal waveOutPreQueue As TimeSpan, ByVal waveInBufferSize As TimeSpan, ByVal waveInMaxBuffers As Integer, ByVal waveInPrefetch As TimeSpan, ByVal supportedCodecs As List(Of CodecDefinition.Codecs), ByVal asioDriver As Asio)
        ' This overload passes 20 as prefetchsize, which is handed to each
        ' AudioDeviceCallMediaSuite.
        Me.New(callRecordingControl, deviceName, inDevice, inChannel, outDevice, outChannel, tempAudioFolder, recordedAudioFolder, waveOutMaxBufferSize, waveOutPreQueue, waveInBufferSize, waveInMaxBuffers, waveInPrefetch, supportedCodecs, asioDriver, 20)
    End Sub

    Public Sub New(callRecordingControl As Char, ByVal deviceName As String, ByVal inDevice As String, ByVal inChannel As Integer, ByVal outDevice As String, ByVal outChannel As Integer, ByVal tempAudioFolder As String, ByVal recordedAudioFolder As String, ByVal waveOutMaxBufferSize As TimeSpan, ByVal waveOutPreQueue As TimeSpan, ByVal waveInBufferSize As TimeSpan, ByVal waveInMaxBuffers As Integer, ByVal waveInPrefetch As TimeSpan, ByVal supportedCodecs As List(Of CodecDefinition.Codecs), ByVal asioDriver As Asio, ByVal prefetchsize As Integer)
        Log.General.WriteLine("Creating device - {0} - IN: '{1}'({2}). OUT: '{3}'({4}).", deviceName, inDevice, inChannel + 1, outDevice, outChannel + 1)
        _CallRecordingControl = callRecordingControl
        _SupportedCodecs = supportedCodecs

        'new stream
        If outDevice IsNot Nothing Then
            ' A name prefixed "ASIO:" opens the rest of the name, after the five-character prefix,
            ' through the ASIO driver; any other name opens a wave device on the given channel.
            ' outDevice may be Nothing, which leaves no playback device, but inDevice is always
            ' dereferenced.
            If outDevice.StartsWith("ASIO:", StringComparison.InvariantCultureIgnoreCase) Then
                _WaveOut = New AsioOut(asioDriver, outDevice.Substring(5), waveOutMaxBufferSize, waveOutPreQueue)
            Else
                _WaveOut = New WaveOut(outDevice, outChannel, waveOutMaxBufferSize, waveOutPreQueue)
            End If
        End If
        If inDevice.StartsWith("ASIO:", StringComparison.InvariantCultureIgnoreCase) Then
            _WaveIn = New AsioIn(asioDriver, inDevice.Substring(5))
        Else
            _WaveIn = New WaveIn(inDevice, inChannel, waveInBufferSize)
        End If

        Log.General.WriteLine("{0} - waveInMaxBuffers size - {1}", Me.ToString, waveInMaxBuffers)
        Log.General.WriteLine("{0} - _WaveIn.InputBufferSize initial size - {1}ms", Me.ToString, _WaveIn.InputBufferSize.TotalMilliseconds)
        'increase wave in max buffers if necessary, minimum to be 40ms
        Dim waveInMaxBufferSize As TimeSpan
        ' Raises the buffer count until the total capture buffer both exceeds the prefetch and
        ' reaches 40 ms. Example: 10 ms input buffers, 3 buffers and a 20 ms prefetch give 30 ms,
        ' which passes the prefetch test but not the 40 ms floor, so the count becomes 4 and 40 ms
        ' ends the loop.
        Do
            waveInMaxBufferSize = TimeSpan.FromMilliseconds(_WaveIn.InputBufferSize.TotalMilliseconds * waveInMaxBuffers)
            If (waveInMaxBufferSize > waveInPrefetch AndAlso waveInMaxBufferSize >= TimeSpan.FromMilliseconds(40)) Then
                Exit Do
            End If
            Log.General.WriteWarning("{0} - increasing wave in max buffers to {1} - insufficient maximum buffer size.", Me.ToString, waveInMaxBuffers)
            waveInMaxBuffers += 1
        Loop

        ' With control "D" or no recorded-audio folder, no temporary file name is set, so
        ' DeviceStream gets Nothing and StopAudio finds no file to publish.
        If _CallRecordingControl = "D"c OrElse String.IsNullOrEmpty(recordedAudioFolder) Then
            _RecordFile = Nothing
        Else
            ' The file name includes the device name, so devices sharing one temp folder write to
            ' separate files.
            _RecordFile = System.IO.Path.Combine(tempAudioFolder, String.Format("record{0}.pcm", deviceName))
        End If
        _WaveOutDevice = outDevice
        _WaveOutChannel = outChannel

        Dim LogAudioPath As String = String.Empty
        If Not String.IsNullOrEmpty(recordedAudioFolder) Then
            LogAudioPath = recordedAudioFolder
        End If

        _RecordedAudioFolder = recordedAudioFolder
        ' The stream gets the max buffer size grown by the loop above, not the size from the
        ' original buffer count.
        _DeviceStream = New DeviceStream(deviceName, _WaveIn, _WaveOut, _RecordFile, waveInPrefetch, waveInMaxBufferSize)
        _WaveOutMaxBufferSize = waveOutMaxBufferSize
        _WaveOutPreQueue = waveOutPreQueue
        _AsioDriver = asioDriver
        _prefetchsize = prefetchsize


        ' The timer is not started here; StopAudio starts it only when orphaned Guids are pending.
        _checkCallTimer = New Timers.Timer(5000)
        AddHandler _checkCallTimer.Elapsed, AddressOf ClearOrphanedCalls

        Log.General.WriteLine("Device '{0}' input details - channel: {4}, swap buffer:{1}ms, prefetch:{2}ms, max in buffer:{3}ms", inDevice, _WaveIn.InputBufferSize.TotalMilliseconds, waveInPrefetch.TotalMilliseconds, waveInMaxBufferSize.TotalMilliseconds, inChannel)
        Log.General.WriteLine("Device '{0}' output details - channel: {3}, prequeue:{1}ms, max out buffer:{2}ms", outDevice, waveOutPreQueue.TotalMilliseconds, waveOutMaxBufferSize.TotalMilliseconds, outChannel)
    End Sub

    Public Property WavePlayer As AudioPlayFileMediaSuite
        Get
            ' Built lazily from the stored playback settings; after StopRingingTone or
            ' DisposeWavePlayer sets the field to Nothing, the next read builds a fresh player.
            If _WavePlayer Is Nothing Then
                _WavePlayer = New AudioPlayFileMediaSuite(_WaveOutDevice, _WaveOutChannel, _WaveOutMaxBufferSize, _WaveOutPreQueue, _AsioDriver)
            End If
            Return _WavePlayer
        End Get
        Set(value As AudioPlayFileMediaSuite)
            _WavePlayer = value
        End Set
    End Property

    Public Sub DisposeWavePlayer()
        If _WavePlayer IsNot Nothing Then
            _WavePlayer.Dispose()
            _WavePlayer = Nothing
        End If
    End Sub

    Public Overrides Property OutputDebugAudio As Boolean
        Get
            Return _DeviceStream.OutputDebugAudio
        End Get
        Set(value As Boolean)
            _DeviceStream.OutputDebugAudio = value
        End Set
    End Property

    Public Overrides Sub StartAudio(phonecall As ISession)
        SyncLock _callSync
            ' A repeat StartAudio for a session already held only logs, so neither the call nor
            ' the stream is added twice.
            If Not _Calls.ContainsKey(phonecall.PhonecallSessionGuid) Then
                ' The codec is picked from the remote side's audio offer, limited to the codecs
                ' this device was given.
                Dim codecDef As CodecDefinition = Helper.GetBestFitCodecDefinition(phonecall.RemoteAudioDetails, _SupportedCodecs)
                Log.General.WriteLine("{0} - start audio for call Session - {1}, Direction - {2}, RecordGuid - {3}", Me.ToString, phonecall.PhonecallSessionGuid, codecDef.Direction, phonecall.PhonecallRecordGuid)
                Dim call1 As AudioDeviceCallMediaSuite = New AudioDeviceCallMediaSuite(_WaveIn.SampleRate, codecDef, phonecall, _prefetchsize)
                ' The first RTP packet from this call stops the ringing tone and ends silence
                ' filling.
                AddHandler call1.RTPPacketReceived, AddressOf OnRTPPacketReceived
                _Calls.Add(phonecall.PhonecallSessionGuid, call1)
                ' Runs inside _callSync, the same lock StopAudio holds when it clears
                ' _TouchedCalls.
                AssociateCall(phonecall)
                ' Reset before the thread starts so that an earlier Set does not end the new
                ' thread at once.
                abortSilentSend.Reset()
                Dim silenceThread As Thread = New Thread(AddressOf FillInputBuffer) With {.IsBackground = True}
                silenceThread.Start()
                Log.General.WriteLine("Beginning to send silence to In buffer")
                ' start the stream on the first call
                If _Calls.Count = 1 Then
                    If _CallRecordingControl = "A"c Then
                        StartRecordingManual()
                    End If
                    _DeviceStream.StartStream()
                End If
                ' The call is added only after the stream is running.
                _DeviceStream.AddCall(call1)
            Else
                Log.General.WriteLine("{0} - start audio for call {1} (already started)", Me.ToString, phonecall.PhonecallSessionGuid)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub StartRecordingManual()
        If _DeviceStream IsNot Nothing Then
            ' _StartTime is overwritten on every call, so calling this again moves the start used
            ' for the published duration.
            _StartTime = Now
            _DeviceStream.StartRecordingThread()
        End If
    End Sub

    Private Sub FillInputBuffer()
        Try
            ' Every 20 ms the input gets silence until abortSilentSend is signalled by an RTP
            ' packet, the last StopAudio or CleanUp; an exception ends the thread and is logged.
            While (Not abortSilentSend.WaitOne(20, False))
                _WaveIn.FillInputWithSilence()
            End While

            Log.General.WriteLine("End of send silence to In buffer")
        Catch ex As Exception
            Log.General.WriteError("{0} - FillInputBuffer died miserably - " & ex.ToString)
        End Try
    End Sub

    Private Sub RemoveCallsEventHandlers()
        If _Calls IsNot Nothing Then
            For Each call1 As AudioDeviceCallMediaSuite In _Calls.Values
                RemoveHandler call1.RTPPacketReceived, AddressOf OnRTPPacketReceived
            Next
        End If
    End Sub

    Public Property RingingTonePlaying As Boolean
        Get
            Return _RingingTonePlaying
        End Get
        Set(value As Boolean)
            _RingingTonePlaying = value
        End Set
    End Property

    ''' <summary>
    ''' Handler attached to each call's RTPPacketReceived event in StartAudio.
    ''' </summary>
    Private Sub OnRTPPacketReceived()
        StopRingingTone()
        abortSilentSend.Set()
    End Sub

    Public Sub StopRingingTone()
        SyncLock _SyncLockObject
            ' Acts only when the flag is set and a player exists; the player is disposed and
            ' released so that WavePlayer builds a new one next time.
            If _RingingTonePlaying AndAlso _WavePlayer IsNot Nothing Then
                Log.General.WriteLine("{0} - Stopping the ringing tone, flagging ringing tone as stopped", Me.ToString)
                _WavePlayer.StopAudio()
                _WavePlayer.Dispose()
                _WavePlayer = Nothing
                _RingingTonePlaying = False
            End If
        End SyncLock

    End Sub
    Public Overrides Sub AssociateCall(phonecall As ISession)
        ' Calls without a record Guid are not tracked for the recording event.
        If phonecall.PhonecallRecordGuid = Guid.Empty Then Return

        ' If the session is already present, its first record Guid is kept.
        If Not _TouchedCalls.ContainsKey(phonecall.PhonecallSessionGuid) Then
            _TouchedCalls.Add(phonecall.PhonecallSessionGuid, phonecall.PhonecallRecordGuid)
            Log.General.WriteLine("{0} - Adding to _TouchedCalled - SessionGuid : {1}, PhonecallRecordGuid : {2}", Me.ToString, phonecall.PhonecallSessionGuid, phonecall.PhonecallRecordGuid)
        End If
    End Sub

    Public Overrides Function HasCall(phonecallGuid As Guid) As Boolean
        Return _Calls.ContainsKey(phonecallGuid)
    End Function

    Public Sub SendDTMF(tone As SByte, duration As UInteger, volume As UInteger)
        _DeviceStream.SendDTMF(tone, duration, volume)
    End Sub

    Public Overrides Sub StopAudio(phonecallGuid As Guid)
        Log.General.WriteLine("{0} - stop audio for call {1}", Me.ToString, phonecallGuid)
        SyncLock _callSync
            Dim call1 As AudioDeviceCallMediaSuite = Nothing
            ' For a known call, the call leaves the stream before it leaves the dictionary, then
            ' its jitter figures are logged and it is disposed.
            If _Calls.TryGetValue(phonecallGuid, call1) Then
                _DeviceStream.RemoveCall(call1)
                _Calls.Remove(phonecallGuid)
                Dim recordGuid As Guid = call1.PhonecallRecordGuid

                Log.General.WriteLine("{0} - stopped - {1} packets discarded, max jitter {2}ms.", Me.ToString, call1.RtpIn.JitterBuffer.DiscardedFrames, call1.RtpIn.JitterBuffer.MaximumAchievedJitter.TotalMilliseconds)
                call1.Dispose()
                call1 = Nothing

                ' when the last call is removed - stop the stream
                If _Calls.Count = 0 Then
                    abortSilentSend.Set()
                    Try
                        _DeviceStream.StopStream()
                        ' do we actually have a file ? - waveIn may have auto-disabled the device and
                        ' never opened a file
                        Try
                            ' File.Exists returns False for Nothing, so with no recording set up
                            ' neither branch runs. With a recorded folder, the file is moved there
                            ' under a new Guid name, after deleting any file of that name, and the
                            ' event gets the touched calls, the start time and the time elapsed
                            ' since then.
                            If IO.File.Exists(_RecordFile) AndAlso Not String.IsNullOrEmpty(_RecordedAudioFolder) Then
                                ' do not copy files around from pipe to pipe - rename the file to the recordGuid.net name
                                ' and then raise the event
                                Dim recordingGuid As Guid = Guid.NewGuid()
                                Dim filename As String = IO.Path.Combine(_RecordedAudioFolder, recordingGuid.ToString() & ".pcm")
                                IO.File.Delete(filename)
                                IO.File.Move(_RecordFile, filename)
                                OnRecordingAvailableChange(recordingGuid, _TouchedCalls, _StartTime, Now - _StartTime, 16, 48000, 2)
                            ElseIf IO.File.Exists(_RecordFile) Then
                                IO.File.Delete(_RecordFile)
                            End If
                        Catch ex As Exception
                            AudioControl.Log.WriteError(ex.ToString)
                        End Try
                    Finally
                        _TouchedCalls.Clear()
                    End Try
                End If
            Else
                ' For an unknown Guid, the first stop records it as orphaned and a second stop
                ' removes it; the timer's retry is that second stop, so a Guid still unknown after
                ' five seconds is cleared.
                If Not _orphanedCalls.Contains(phonecallGuid) Then
                    _orphanedCalls.Add(phonecallGuid)
                Else
                    _orphanedCalls.Remove(phonecallGuid)
                End If
            End If

            ' The timer is started from here only when ClearOrphanedCalls is not running.
            If _canStartTimer AndAlso _orphanedCalls.Count > 0 Then
                _checkCallTimer.Start()
                Log.General.WriteWarning("{0} - Orhpaned call timer started", Me.ToString)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The stream is disposed before the devices it was built on, and the event is signalled before
    ''' it is closed so that any silence thread is told to stop.
    ''' </summary>
    Private Sub CleanUp()

        If _DeviceStream IsNot Nothing Then
            _DeviceStream.Dispose()
            _DeviceStream = Nothing
        End If
        If _WaveOut IsNot Nothing Then
            _WaveOut.Dispose()
            _WaveOut = Nothing
        End If
        If _WaveIn IsNot Nothing Then
            _WaveIn.Dispose()
            _WaveIn = Nothing
        End If

        RemoveCallsEventHandlers()

        If _checkCallTimer IsNot Nothing Then
            RemoveHandler _checkCallTimer.Elapsed, AddressOf ClearOrphanedCalls
            _checkCallTimer.Stop()
            _checkCallTimer.Dispose()
        End If
        DisposeWavePlayer()
        abortSilentSend.Set()
        abortSilentSend.Close()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        CleanUp()
        MyBase.Dispose(disposing)
    End Sub

    ' reset is used to stop all phone calls and in theory will 
    ' trigger everything to clean up - I think.
    Public Sub Reset()
        SyncLock _callSync
            ' to prevent removal from a loop
            Dim calls(_Calls.Count - 1) As Guid
            _Calls.Keys.CopyTo(calls, 0)

            For Each callGuid As Guid In calls
                StopAudio(callGuid)
            Next
        End SyncLock
    End Sub

    '############################################################################################################################################
#Region "Input Audio Functions"
    '############################################################################################################################################

    Private Sub _WaveIn_Level(ByVal sender As Object, ByVal e As WaveLevelEventArgs) Handles _WaveIn.Level
        ' Passes capture level readings on to the base class's level event.
        OnWaveInLevel(e)
    End Sub

    '############################################################################################################################################
#End Region
    '############################################################################################################################################

    '############################################################################################################################################
#Region "Output Audio Functions"
    '############################################################################################################################################

    Private Sub _WaveOut_Level(ByVal sender As Object, ByVal e As WaveLevelEventArgs) Handles _WaveOut.Level
        OnWaveOutLevel(e)
    End Sub

    Public Overrides ReadOnly Property PlaybackSoundCard As String
        Get
            Return _WaveOutDevice
        End Get
    End Property

    Public Overrides ReadOnly Property PlaybackSoundCardChannel As Integer
        Get
            Return _WaveOutChannel
        End Get
    End Property

    '############################################################################################################################################
#End Region
    '############################################################################################################################################

    '############################################################################################################################################
#Region "Aux Audio Functions"
    '############################################################################################################################################

    Private Sub _WavePlayer_WaveOutLevel(ByVal sender As Object, ByVal e As WaveLevelEventArgs) Handles _WavePlayer.WaveOutLevel
        ' Levels from the ringing-tone player are reported through the same wave-out level path as
        ' the device's own playback.
        OnWaveOutLevel(e)
    End Sub

    '############################################################################################################################################
#End Region
    '############################################################################################################################################

    Private Sub ClearOrphanedCalls(sender As Object, args As EventArgs)
        ' Elapsed runs on a pool thread, and the timer is stopped first so it does not fire again
        ' while the retry runs.
        _canStartTimer = False
        _checkCallTimer.Stop()
        Log.General.WriteLine("{0} - Orhpaned timer fired", Me.ToString)
        SyncLock _callSync
            ' Copied because each StopAudio call can remove Guids from _orphanedCalls during the
            ' loop.
            Dim orphanedArray As Guid() = _orphanedCalls.ToArray
            For i As Integer = 0 To orphanedArray.Count - 1
                Me.StopAudio(orphanedArray(i))
            Next
            ' A Guid that was started after being orphaned is stopped here through the known-call
            ' path and so stays in the list; the timer restarts to clear it on the next pass.
            If _orphanedCalls.Count > 0 Then
                _checkCallTimer.Start()
                Log.General.WriteLine("{0} - Orhpaned timer started", Me.ToString)
            End If
        End SyncLock
        _canStartTimer = True
    End Sub
End Class
