Imports System.Net

''' <summary>
''' The Livewire call recorder on LWRecordStream2, which receives each feed with its own UDP
''' socket. Calls are recorded only when StartRecordingManual is called.
''' </summary>
Public Class AudioRecordLWDeviceMediaSuite2
    Inherits AudioRecordLWDeviceMediaSuite

    ''' <summary>
    ''' The base constructor used here creates no stream, so the base's own private stream stays
    ''' Nothing and every stream call goes through the overrides below to this field.
    ''' </summary>
    Private _Stream As LWRecordStream2

    Public Sub New(ByVal deviceNumber As String, ByVal studioChannel As Integer, ByVal callerChannel As Integer, ByVal tempAudioFolder As String, ByVal recordedAudioFolder As String, ByVal localIp As IPAddress)
        Me.New(deviceNumber, GetLivewireIp(studioChannel), GetLivewireIp(callerChannel), tempAudioFolder, recordedAudioFolder, localIp)
    End Sub

    Public Sub New(ByVal deviceNumber As String, ByVal studioIp As IPAddress, ByVal callerIp As IPAddress, ByVal tempAudioFolder As String, ByVal recordedAudioFolder As String, ByVal localIp As IPAddress)
        ' "M" as the recording control means StartAudio never starts recording by itself, because
        ' the base does that only for "A".
        MyBase.New("M"c, deviceNumber, tempAudioFolder, recordedAudioFolder)
        ' RecordFile is already set by the base constructor, so this stream writes the file that
        ' StopAudio later moves or deletes.
        _Stream = New LWRecordStream2(deviceNumber, studioIp, callerIp, localIp, RecordFile)
    End Sub

    ''' <summary>
    ''' Each override sends the base's start, record, stop and dispose steps to LWRecordStream2.
    ''' </summary>
    Protected Overrides Sub StartStream()
        _Stream.StartStream()
    End Sub

    Protected Overrides Sub StartRecording()
        _Stream.StartRecording()
    End Sub

    Protected Overrides Sub StopStream()
        _Stream.StopStream()
    End Sub

    Protected Overrides Sub DisposeStream()
        _Stream.Dispose()
    End Sub
End Class
