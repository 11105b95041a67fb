Imports System.Net
Imports ZenreNo.Audio

''' <summary>
''' Records the calls of one Livewire hybrid: the studio and caller multicast feeds go into one
''' stereo 24-bit 48 kHz raw file (studio left, caller right) through an LWRecordStream. The
''' stream runs while the device has a call; the file is moved to the recorded audio folder and
''' reported with RecordingAvailable when the last call stops.
''' </summary>
Public Class AudioRecordLWDeviceMediaSuite
    Inherits AudioRecordLWDevice

    Private _Stream As LWRecordStream
    Private ReadOnly _CallRecordingControl As Char
    Private ReadOnly _RecordedAudioFolder As String
    Protected ReadOnly RecordFile As String
    ''' <summary>
    ''' Session guid to record guid of every call on the device since the stream last stopped.
    ''' </summary>
    Private ReadOnly _Calls As New Dictionary(Of Guid, Guid)
    Private _StartTime As DateTime

    ''' <summary>
    ''' The Livewire multicast address of a channel: 239.192.high.low for a channel above 0,
    ''' 239.193.high.low for 0 or below. Channel 300 gives 239.192.1.44.
    ''' </summary>
    Public Shared Function GetLivewireIp(ByVal channel As Integer) As IPAddress
        Dim high As Integer = Math.Abs(channel) \ 256
        Return IPAddress.Parse(String.Format("{0}.{1}.{2}", If(channel > 0, "239.192", "239.193"), high, Math.Abs(channel) Mod 256))
    End Function

    Public Sub New(ByVal callRecordingControl As Char, ByVal deviceNumber As String, ByVal studioChannel As Integer, ByVal callerChannel As Integer, ByVal tempAudioFolder As String, ByVal recordedAudioFolder As String)
        Me.New(callRecordingControl, deviceNumber, GetLivewireIp(studioChannel), GetLivewireIp(callerChannel), tempAudioFolder, recordedAudioFolder)
    End Sub

    Public Sub New(ByVal callRecordingControl As Char, ByVal deviceNumber As String, ByVal studioIp As IPAddress, ByVal callerIp As IPAddress, ByVal tempAudioFolder As String, ByVal recordedAudioFolder As String)
        Me.New(callRecordingControl, deviceNumber, tempAudioFolder, recordedAudioFolder)
        _Stream = New LWRecordStream(callRecordingControl, deviceNumber, studioIp, callerIp, RecordFile)
    End Sub

    ''' <summary>
    ''' For a subclass with a stream of its own.
    ''' </summary>
    Protected Sub New(ByVal callRecordingControl As Char, ByVal deviceNumber As String, ByVal tempAudioFolder As String, ByVal recordedAudioFolder As String)
        _CallRecordingControl = callRecordingControl
        _RecordedAudioFolder = recordedAudioFolder
        RecordFile = IO.Path.Combine(tempAudioFolder, String.Format("recordLW{0}.pcm", deviceNumber))
    End Sub

    Protected Overridable Sub StartStream()
        _Stream.StartStream()
    End Sub

    Protected Overridable Sub StartRecording()
        _Stream.StartRecording()
    End Sub

    Protected Overridable Sub StopStream()
        _Stream.StopStream()
    End Sub

    Protected Overridable Sub DisposeStream()
        _Stream.Dispose()
    End Sub

    ''' <summary>
    ''' The first call starts the stream; "A" also starts recording it.
    ''' </summary>
    Public Overrides Sub StartAudio(ByVal phonecall As ISession)
        SyncLock _Calls
            If _Calls.ContainsKey(phonecall.PhonecallSessionGuid) Then Return
            _Calls.Add(phonecall.PhonecallSessionGuid, phonecall.PhonecallRecordGuid)
            If _Calls.Count = 1 Then
                StartStream()
                If _CallRecordingControl = "A"c Then StartRecordingManual()
            End If
        End SyncLock
    End Sub

    Public Overrides Sub StartRecordingManual()
        _StartTime = Now
        StartRecording()
    End Sub

    Public Overrides Sub AssociateCall(ByVal phonecall As ISession)
        SyncLock _Calls
            _Calls(phonecall.PhonecallSessionGuid) = phonecall.PhonecallRecordGuid
        End SyncLock
    End Sub

    Public Overrides Function HasCall(ByVal phonecallGuid As Guid) As Boolean
        Return _Calls.ContainsKey(phonecallGuid)
    End Function

    ''' <summary>
    ''' When the last call stops the stream stops and the recording, if one was made and there is
    ''' a recorded audio folder, is moved there as "guid.pcm" and reported.
    ''' </summary>
    Public Overrides Sub StopAudio(ByVal phonecallGuid As Guid)
        SyncLock _Calls
            If Not _Calls.ContainsKey(phonecallGuid) Then Return
            Dim touched As New Dictionary(Of Guid, Guid)(_Calls)
            _Calls.Remove(phonecallGuid)
            If _Calls.Count > 0 Then Return
            StopStream()
            Try
                If IO.File.Exists(RecordFile) AndAlso Not String.IsNullOrEmpty(_RecordedAudioFolder) Then
                    Dim recordingGuid As Guid = Guid.NewGuid()
                    IO.File.Move(RecordFile, IO.Path.Combine(_RecordedAudioFolder, recordingGuid.ToString() & ".pcm"))
                    OnRecordingAvailableChange(recordingGuid, touched, _StartTime, Now - _StartTime, 24, 48000, 2)
                ElseIf IO.File.Exists(RecordFile) Then
                    IO.File.Delete(RecordFile)
                End If
            Catch ex As Exception
                AudioControl.Log.WriteError(ex.ToString)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops every call, which ends any recording.
    ''' </summary>
    Public Sub Reset()
        Dim calls As Guid()
        SyncLock _Calls
            calls = _Calls.Keys.ToArray()
        End SyncLock
        For Each callGuid As Guid In calls
            StopAudio(callGuid)
        Next
    End Sub

    Public Overrides ReadOnly Property PlaybackSoundCard As String
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property PlaybackSoundCardChannel As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides Property OutputDebugAudio As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Reset()
            DisposeStream()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
