' Abstract base for an audio back end. It holds the shared log switches, the RTP port pool, the
' default codec and packet size, and the temp-file folder. Derived classes supply the factories
' for devices, music-on-hold sources and file streams, plus SDP and codec negotiation and sound
' card enumeration. The constructor must run first, because it fills the read-only settings and
' the port pool that the rest of the code relies on. Ports are taken with GetPort and returned
' with FreePort, while PeekPort only looks at the next one. Level ranges and input types have
' overridable defaults.
Imports VelroTo.Common
Imports System.Net

Public MustInherit Class AudioControl
    Implements IDisposable

#Region "Logging"
    ''' <summary>
    ''' Shared by every instance and derived class; each switch starts at Info level and writes
    ''' through the common log instance.
    ''' </summary>
    Public Shared ReadOnly Log As New SwitchLog("Audio", "", System.Diagnostics.TraceLevel.Info, VelroTo.Common.Log.Instance)
    Public Shared ReadOnly LogRtpIn As New SwitchLog("AudioRtpIn", "RTP In", System.Diagnostics.TraceLevel.Info, VelroTo.Common.Log.Instance)
    Public Shared ReadOnly LogRtpInPacket As New SwitchLog("AudioRtpInPacket", "RTP In Packet", System.Diagnostics.TraceLevel.Info, VelroTo.Common.Log.Instance)
    Public Shared ReadOnly LogRtpOut As New SwitchLog("AudioRtpOut", "RTP Out", System.Diagnostics.TraceLevel.Info, VelroTo.Common.Log.Instance)
    Public Shared ReadOnly LogWaveIn As New SwitchLog("AudioWaveIn", "Wave In", System.Diagnostics.TraceLevel.Info, VelroTo.Common.Log.Instance)
    Public Shared ReadOnly LogWaveOut As New SwitchLog("AudioWaveOut", "Wave Out", System.Diagnostics.TraceLevel.Info, VelroTo.Common.Log.Instance)
    Public Shared ReadOnly LogMulticast As New SwitchLog("Multicast", "Livewire", System.Diagnostics.TraceLevel.Info, VelroTo.Common.Log.Instance)
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' The port bounds are both stored and used to seed the pool. defaultPayload is cast through
    ''' Integer into a Codecs value, so its payload number must match the numeric value of the codec
    ''' enum it stands for. The remaining codec arguments are fixed constants.
    ''' </summary>
    Protected Sub New(ByVal rtpLowPort As Integer, ByVal rtpHighPort As Integer, ByVal defaultPayload As RTPAVPProfile, ByVal defaultPacketSize As UInt32)
        RTPLOWPORT = rtpLowPort
        RTPHIGHPORT = rtpHighPort

        ' The pool is built from the same bounds, so low 5000 and high 5006 give the free ports
        ' 5000, 5002, 5004 and 5006.
        RtpPorts = New FreeRtpPorts(rtpLowPort, rtpHighPort)

        ' The temp audio path starts as the common application data folder; derived classes can
        ' replace the protected field.
        _FilePath = VelroTo.Common.Log.CommonApplicationData

        DefaultPacketSize = defaultPacketSize
        DefaultCodec = New CodecDefinition(CType(CInt(defaultPayload), CodecDefinition.Codecs), defaultPayload, 8000, 640000, _
                         1)
    End Sub

    Public ReadOnly RTPLOWPORT As Integer
    Public ReadOnly RTPHIGHPORT As Integer

    Public RtpPorts As FreeRtpPorts
    ''' <summary>
    ''' A list of free ports, handed out from the front and returned to the back.
    ''' </summary>
    Public Class FreeRtpPorts

        Private _FreeRtpPorts As New List(Of Integer)()
        Private ReadOnly _Low, _High As Integer

        Public Sub New(ByVal low As Integer, ByVal high As Integer)
            _Low = low
            _High = high
            ' Because of Step 2, only every second port counted from low is pooled. With low 5000
            ' and high 5005, the pool gets 5000, 5002 and 5004, and never 5005. If low is greater
            ' than high, the list stays empty and every GetPort throws.
            For q = low To high Step 2
                _FreeRtpPorts.Add(q)
            Next
        End Sub

        ''' <summary>
        ''' Returns the port GetPort would hand out next without removing it; it throws
        ''' InvalidOperationException when the pool is empty.
        ''' </summary>
        Public Function PeekPort() As Integer
            If _FreeRtpPorts.Count > 0 Then
                Return _FreeRtpPorts(0)
            Else
                Throw New InvalidOperationException("No free RTP ports")
            End If
        End Function

        ''' <summary>
        ''' Removing the first entry means a port is not handed out again until FreePort returns it.
        ''' The description is used only in the verbose log line.
        ''' </summary>
        Public Function GetPort(ByVal description As String) As Integer
            If _FreeRtpPorts.Count > 0 Then
                Dim q = _FreeRtpPorts(0)
                _FreeRtpPorts.RemoveAt(0)
                VelroTo.Common.Log.General.WriteVerbose(String.Format("Obtained RTP port {0} ({1} remaining) ({2})", q, _FreeRtpPorts.Count, description))
                Return q
            Else
                Throw New InvalidOperationException("No free RTP ports")
            End If
        End Function

        ''' <summary>
        ''' A freed port goes to the end, so ports never handed out are reused before freed ones.
        ''' Duplicates and ports outside low..high are ignored without error. Only range and
        ''' presence are checked, so a port inside the bounds is accepted even if it was not in the
        ''' initial step-2 sequence.
        ''' </summary>
        Public Sub FreePort(ByVal description As String, ByVal port As Integer)
            If Not _FreeRtpPorts.Contains(port) AndAlso port >= _Low AndAlso port <= _High Then
                _FreeRtpPorts.Add(port)
                VelroTo.Common.Log.General.WriteVerbose(String.Format("Freed RTP port {0} ({1} remaining) ({2})", port, _FreeRtpPorts.Count, description))
            End If
        End Sub

    End Class

    Public ReadOnly DefaultCodec As CodecDefinition

    Public ReadOnly DefaultPacketSize As UInt32

#End Region

#Region "Support Classes"

    Public Enum AudioControlType
        Visiblu
        MediaSuite
        Silent
    End Enum

#End Region

#Region "Object Creation Functions"

    ''' <summary>
    ''' The second overload also takes a prequeue count; its meaning is up to the derived class.
    ''' </summary>
    Public MustOverride Function CreateAudioDevice(ByVal callRecordingControl As Char, ByVal deviceName As String, ByVal parameters As DeviceParameters, ByVal recordedAudioFolder As String, ByVal supportedCodecs As Collections.Generic.List(Of CodecDefinition.Codecs)) As AudioDevice
    Public MustOverride Function CreateAudioDevice(ByVal callRecordingControl As Char, ByVal deviceName As String, ByVal parameters As DeviceParameters, ByVal recordedAudioFolder As String, ByVal supportedCodecs As Collections.Generic.List(Of CodecDefinition.Codecs), ByVal prequeue As Integer) As AudioDevice
    Public MustOverride Function CreateLWRecordDevice(ByVal callRecordingControl As Char, ByVal deviceName As String, ByVal parameters As DeviceParameters, ByVal recordedAudioFolder As String) As AudioRecordLWDevice
    Public MustOverride Function CreateLWRecordDevice2(ByVal callRecordingControl As Char, ByVal deviceName As String, ByVal parameters As DeviceParameters, ByVal recordedAudioFolder As String, ByVal localIP As IPAddress) As AudioRecordLWDevice
    Public MustOverride Function CreateAudioMOH(ByVal deviceName As String, ByVal parameters As MohParameters, ByVal supportedCodecs As Generic.List(Of CodecDefinition.Codecs)) As AudioMOH
    Public MustOverride Function CreateAudioLWMOH(ByVal deviceName As String, ByVal parameters As MohParameters, ByVal supportedCodecs As Generic.List(Of CodecDefinition.Codecs), ByVal localIp As IPAddress) As AudioMOH
    Public MustOverride Function CreateAudioFileStream(ByVal name As String, ByVal supportedCodecs As Collections.Generic.List(Of CodecDefinition.Codecs)) As AudioStreamfile

    ''' <summary>
    ''' These are lookups keyed by device name; what comes back for an unknown name depends on the
    ''' derived class.
    ''' </summary>
    Public MustOverride Function GetAudioDevice(ByVal deviceName As String) As AudioDevice
    Public MustOverride Function GetLWRecordDevice(ByVal deviceName As String) As AudioRecordLWDevice
    Public MustOverride Function GetAudioMOH(ByVal deviceName As String) As AudioMOH
    Public MustOverride Function CreateDemo() As Demo

#End Region

#Region "Support Functions"

    Public MustOverride ReadOnly Property Type() As AudioControlType
    ''' <summary>
    ''' Returns the folder set in the constructor, or whatever a derived class later assigned to
    ''' _FilePath.
    ''' </summary>
    Public ReadOnly Property TempAudioFilePath() As String
        Get
            Return _FilePath
        End Get
    End Property
    Protected _FilePath As String

    Public MustOverride Function GetBestFitCodecDefinition(ByVal sdp As String, ByVal supportedCodecs As Generic.List(Of CodecDefinition.Codecs)) As CodecDefinition
    Public MustOverride Function GetSDPBody(ByVal receiveEndpoint As IPEndPoint, ByVal direction As CodecDefinition.SessionDirection, ByVal ParamArray audioCodecs() As CodecDefinition) As String

    Public MustOverride Function GetDialableCodecs(ByVal handset As Boolean, ByVal hd As Boolean) As Collections.Generic.List(Of Collections.Generic.KeyValuePair(Of String, CodecDefinition))

#End Region

#Region "Sound Card Functions"

    ''' <summary>
    ''' Callback that the enumeration and channel-check routines can call with progress text.
    ''' </summary>
    Public Delegate Sub SoundProgressCheck(ByVal progressMessage As String)

    Public Structure WaveInDeviceInfo
        Public Details As String
        Public Channels As Integer
        Public InputTypes As Integer

        ''' <summary>
        ''' The values InputTypes holds; Wave is the key GetInputTypes offers by default.
        ''' </summary>
        Public Enum InputType
            Wave = 1
        End Enum
    End Structure
    Public Structure WaveOutDeviceInfo
        Public Details As String
        Public Channels As Integer
    End Structure

    ''' <summary>
    ''' Each enumeration has one overload with a progress callback and one without; results are
    ''' keyed by a string per device.
    ''' </summary>
    Public MustOverride Function GetWaveInDeviceChannels() As Generic.Dictionary(Of String, WaveInDeviceInfo)
    Public MustOverride Function GetWaveOutDeviceChannels() As Generic.Dictionary(Of String, WaveOutDeviceInfo)
    Public MustOverride Function GetWaveInDeviceChannels(ByVal progress As SoundProgressCheck) As Generic.Dictionary(Of String, WaveInDeviceInfo)
    Public MustOverride Function GetWaveOutDeviceChannels(ByVal progress As SoundProgressCheck) As Generic.Dictionary(Of String, WaveOutDeviceInfo)
    Public MustOverride Function CheckDeviceChannels(ByVal inputs As Generic.List(Of Generic.KeyValuePair(Of String, Integer)), ByVal outputs As Generic.List(Of Generic.KeyValuePair(Of String, Integer)), ByVal progress As SoundProgressCheck) As Boolean

#End Region

#Region "Diagnostics"

    Public MustOverride Sub ShowDiagnostics(ByVal owner As System.Windows.Forms.IWin32Window, ByVal iniFile As String, ByVal devices As Integer, ByVal mohs As Integer, ByVal deviceParametersCallback As DeviceParameters.GetDeviceParameters, ByVal mohParametersCallback As MohParameters.GetMohParameters)

#End Region

#Region "Sound Card Channel Selection Dialog"

    ''' <summary>
    ''' The default range is 0 to 100 in steps of 10 whatever the device, channel or input type;
    ''' override it to report device-specific ranges.
    ''' </summary>
    Public Overridable Sub GetInputLevelRange(ByVal device As String, ByVal channel As UInt32, ByVal inputType As Integer, ByRef min As Single, ByRef max As Single, ByRef [step] As Single)
        min = 0
        max = 100
        [step] = 10

    End Sub

    Public Overridable Sub GetOutputLevelRange(ByVal device As String, ByVal channel As UInt32, ByRef min As Single, ByRef max As Single, ByRef [step] As Single)
        min = 0
        max = 100
        [step] = 10
    End Sub

    ''' <summary>
    ''' The default offers a single input type, key 1, which matches InputType.Wave, labelled
    ''' "Windows mixer".
    ''' </summary>
    Public Overridable Function GetInputTypes(ByVal device As String, ByVal channel As UInt32) As Generic.Dictionary(Of Integer, String)
        Dim q As New Generic.Dictionary(Of Integer, String)
        q.Add(1, "Windows mixer")
        Return q
    End Function


#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The check is empty, so the base only marks itself disposed; derived overrides do their
        ' own cleanup.
        If Not Me.disposedValue Then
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

End Class
