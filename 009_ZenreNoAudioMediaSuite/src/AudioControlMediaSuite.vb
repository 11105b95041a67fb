' Adapts the general audio control to the MediaSuite, ASIO and wave-device libraries. It creates
' and caches call devices, record devices and music-on-hold sources in dictionaries keyed by
' device name, and resets each device when it is handed out. It also scans ASIO channels and then
' wave devices to check that the channel counts callers need are present. Codec, SDP and
' device-list queries are passed on to a shared helper. The optional ASIO driver is opened once in
' the constructor and passed to each device and MOH created later, so it is disposed only after
' all of them.
Imports System.Net

Imports ZenreNo.Audio
Imports StreamCoders.Network
Imports StreamCoders.SDP
Imports StreamTools.Network
Imports BlueWave.Interop.Asio
Imports VelroTo.Common
Imports StreamCoders

Public Class AudioControlMediaSuite
    Inherits AudioControl

    ''' <summary>
    ''' Call devices keyed by device number; each entry is built once and then reused, with Reset
    ''' called each time it is handed out.
    ''' </summary>
    Private _Devices As New Dictionary(Of String, AudioDeviceMediaSuite)
    ''' <summary>
    ''' Record devices from CreateLWRecordDevice, kept apart from _LWRecordDevices2, so one device
    ''' number can have an entry in both.
    ''' </summary>
    Private _LWRecordDevices As New Dictionary(Of String, AudioRecordLWDeviceMediaSuite)
    Private _LWRecordDevices2 As New Dictionary(Of String, AudioRecordLWDeviceMediaSuite2)
    ''' <summary>
    ''' Holds both wave-input MOHs and LW MOHs under one key space, so a name created by either
    ''' factory is returned by the other as it stands.
    ''' </summary>
    Private _Mohs As New Dictionary(Of String, AudioMOH)
    ''' <summary>
    ''' Read only by CreateDemo; devices created here get their addresses from their own parameters
    ''' instead.
    ''' </summary>
    Private _LocalIp As IPAddress
    ''' <summary>
    ''' These wave timing and buffer settings are fixed at construction and copied into every device
    ''' and MOH built later, so changing them afterwards has no effect on cached entries.
    ''' </summary>
    Dim _WaveOutMaxBufferSize As TimeSpan
    Dim _WaveOutPrequeue As TimeSpan
    Dim _WaveInBufferSize As TimeSpan
    Dim _WaveInPrefetch As TimeSpan
    Dim _WaveInMaxBuffers As Integer
    ''' <summary>
    ''' When set, CreateAudioDevice passes an empty recording folder to each new device.
    ''' </summary>
    Dim _DisableCallRecording As Boolean

    ''' <summary>
    ''' Stays Nothing when no driver name is given or the driver fails to construct; every ASIO
    ''' branch below tests for this.
    ''' </summary>
    Dim WithEvents _AsioDriver As Asio

    ''' <summary>
    ''' Passes the RTP port range, payload and packet size to the base class, stores the wave timing
    ''' settings, and optionally opens an ASIO driver by name.
    ''' </summary>
    Public Sub New(ByVal rtpLowPort As Integer, ByVal rtpHighPort As Integer, ByVal defaultPayload As RTPAVPProfile, ByVal defaultPacketSize As UInt32, ByVal localIP As IPAddress, ByVal waveOutMaxBufferSize As TimeSpan, ByVal waveOutPrequeue As TimeSpan, ByVal waveInBufferSize As TimeSpan, ByVal waveInMaxBuffers As Integer, ByVal waveInPrefetch As TimeSpan, ByVal asioDriver As String, ByVal asioOverrideBufferSize As Integer, ByVal disableCallRecording As Boolean)

        MyBase.New(rtpLowPort, rtpHighPort, defaultPayload, defaultPacketSize)
        Me._LocalIp = localIP
        Me._WaveOutMaxBufferSize = waveOutMaxBufferSize
        Me._WaveOutPrequeue = waveOutPrequeue
        Me._WaveInBufferSize = waveInBufferSize
        Me._WaveInPrefetch = waveInPrefetch
        Me._WaveInMaxBuffers = waveInMaxBuffers
        Me._DisableCallRecording = disableCallRecording

        ' Logs the library version and release date once for each control created.
        AudioControl.Log.WriteLine("MediaSuite Version '{0}' (Released {1:d})", StreamCoders.MediaSuite.Version, StreamCoders.MediaSuite.ReleaseDate)

        ' A null or empty driver name skips ASIO entirely, leaving only wave devices to be found.
        If String.IsNullOrEmpty(asioDriver) = False Then
            ' If the Asio constructor throws, the field stays Nothing; if StartBufferSwaps throws,
            ' the driver is already assigned and stays so. Either way the error is logged and
            ' construction carries on.
            Try
                _AsioDriver = New Asio(asioDriver, asioOverrideBufferSize)
                _AsioDriver.StartBufferSwaps()
            Catch ex As Exception
                AudioControl.Log.WriteError("Failed to load ASIO driver '{0}' - {1}", asioDriver, ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds and disposes a speech encoder and decoder without using them, and logs how many
    ''' milliseconds that took; the other Preload methods follow the same pattern for their own
    ''' types.
    ''' </summary>
    Public Sub PreloadEncoder()
        ' Timing uses the wall clock through Now, so the logged figure has only the clock's
        ' resolution and can shift if the system time changes.
        Dim Start As DateTime = Now

        Using Encoder As New StreamCoders.Encoder.SpeechEncoder
        End Using
        Using Decoder As New StreamCoders.Decoder.SpeechDecoder
        End Using

        AudioControl.Log.WriteVerbose("Preloaded encoder in {0}ms", (Now - Start).TotalMilliseconds)
    End Sub

    Public Sub PreloadRTPFrame()
        Dim Start As DateTime = Now

        Using Frame As New RTPFrame()
        End Using

        AudioControl.Log.WriteVerbose("Preloaded RTPFrame in {0}ms", (Now - Start).TotalMilliseconds)
    End Sub

    Public Sub PreloadStreamTools()
        Dim Start As DateTime = Now

        ' The returned address is discarded; only the elapsed time of the call is logged.
        StreamCoders.Network.Helper.GetLocalIP()

        AudioControl.Log.WriteVerbose("Preloaded StreamTools in {0}ms", (Now - Start).TotalMilliseconds)
    End Sub

    Public Sub PreloadSDP()
        Dim Start As DateTime = Now

        Using sdp As New SDPMessage

        End Using

        AudioControl.Log.WriteVerbose("Preloaded SDP in {0}ms", (Now - Start).TotalMilliseconds)

    End Sub


    ''' <summary>
    ''' Lets callers of the base class tell this implementation apart from others without a type
    ''' check.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As ZenreNo.Audio.AudioControl.AudioControlType
        Get
            Return AudioControlType.MediaSuite
        End Get
    End Property

    ''' <summary>
    ''' Uses a prequeue of 20 for callers that do not supply one.
    ''' </summary>
    Public Overrides Function CreateAudioDevice(
    ByVal callRecordingControl As Char,
    ByVal deviceNumber As String,
    ByVal parameters As ZenreNo.Audio.DeviceParameters,
    ByVal recordedAudioFolder As String,
    ByVal supportedCodecs As System.Collections.Generic.List(Of ZenreNo.Audio.CodecDefinition.Codecs)) As ZenreNo.Audio.AudioDevice

        Return Me.CreateAudioDevice(callRecordingControl, deviceNumber, parameters, recordedAudioFolder, supportedCodecs, 20)
    End Function

    ''' <summary>
    ''' Looks up the device number in the cache and builds a device only on a miss. On a hit, the
    ''' parameters, folder, codec list and prequeue passed in are not used, so a device keeps its
    ''' first configuration for the lifetime of this control.
    ''' </summary>
    Public Overrides Function CreateAudioDevice(
        ByVal callRecordingControl As Char,
        ByVal deviceNumber As String,
        ByVal parameters As ZenreNo.Audio.DeviceParameters,
        ByVal recordedAudioFolder As String,
        ByVal supportedCodecs As System.Collections.Generic.List(Of ZenreNo.Audio.CodecDefinition.Codecs),
        ByVal prequeue As Integer) As ZenreNo.Audio.AudioDevice

        Dim Device As AudioDeviceMediaSuite = Nothing

        If Me._Devices.TryGetValue(deviceNumber, Device) = False Then
            ' The recording folder is blanked only at creation time; a device already cached keeps
            ' whatever folder it was built with.
            If Me._DisableCallRecording Then
                AudioControl.Log.WriteVerbose("Call recording disabled for device {0}", deviceNumber)
                recordedAudioFolder = String.Empty
            End If

            ' The shared ASIO driver, which may be Nothing, and the stored wave buffer settings
            ' are handed to the device here; _FilePath comes from the base class.
            Device = New AudioDeviceMediaSuite(callRecordingControl, deviceNumber, parameters.WaveIn, parameters.WaveInChannel, parameters.WaveOut, parameters.WaveOutChannel, Me._FilePath, recordedAudioFolder, Me._WaveOutMaxBufferSize, Me._WaveOutPrequeue, Me._WaveInBufferSize, Me._WaveInMaxBuffers, Me._WaveInPrefetch, supportedCodecs, AsioDriver, prequeue)
            ' The device is added only after construction succeeds, so a constructor that throws
            ' leaves no entry behind and the next call tries again.
            Me._Devices.Add(deviceNumber, Device)
        End If

        ' Reset runs on both new and cached devices, so each caller gets the device in its reset
        ' state.
        Device.Reset()
        Return Device
    End Function

    ''' <summary>
    ''' Builds a record device either from channel numbers or from two addresses, depending on the
    ''' wave-in setting, then caches and resets it like CreateAudioDevice.
    ''' </summary>
    Public Overrides Function CreateLWRecordDevice(
    ByVal callRecordingControl As Char,
    ByVal deviceNumber As String,
    ByVal parameters As ZenreNo.Audio.DeviceParameters,
    ByVal recordedAudioFolder As String) As ZenreNo.Audio.AudioRecordLWDevice
        Dim Device As AudioRecordLWDeviceMediaSuite = Nothing
        If Me._LWRecordDevices.TryGetValue(deviceNumber, Device) = False Then
            ' The exact, case-sensitive string "LIVEWIRE" selects the channel-number constructor;
            ' any other value is treated as an address.
            If parameters.WaveIn = "LIVEWIRE" Then
                Device = New AudioRecordLWDeviceMediaSuite(callRecordingControl, deviceNumber, parameters.WaveInChannel, parameters.WaveOutChannel, TempAudioFilePath, recordedAudioFolder)
            Else
                ' IPAddress.Parse throws FormatException when WaveIn or WaveOut is not a valid
                ' address, for example an empty string, so nothing is cached and the caller sees
                ' the exception.
                Device = New AudioRecordLWDeviceMediaSuite(callRecordingControl, deviceNumber, System.Net.IPAddress.Parse(parameters.WaveIn), System.Net.IPAddress.Parse(parameters.WaveOut), TempAudioFilePath, recordedAudioFolder)
            End If

            Me._LWRecordDevices.Add(deviceNumber, Device)
        End If

        Device.Reset()
        Return Device
    End Function

    ''' <summary>
    ''' Works like CreateLWRecordDevice but builds the second record type, which takes no
    ''' call-recording control character and does take the local address. Entries are kept in their
    ''' own dictionary.
    ''' </summary>
    Public Overrides Function CreateLWRecordDevice2(
    ByVal callRecordingControl As Char,
    ByVal deviceNumber As String,
    ByVal parameters As ZenreNo.Audio.DeviceParameters,
    ByVal recordedAudioFolder As String,
    ByVal localIP As IPAddress) As ZenreNo.Audio.AudioRecordLWDevice
        Dim Device As AudioRecordLWDeviceMediaSuite2 = Nothing
        If Me._LWRecordDevices2.TryGetValue(deviceNumber, Device) = False Then
            If parameters.WaveIn = "LIVEWIRE" Then
                ' localIP is used only when the device is first built; later calls for the same
                ' device number leave it unchanged.
                Device = New AudioRecordLWDeviceMediaSuite2(deviceNumber, parameters.WaveInChannel, parameters.WaveOutChannel, TempAudioFilePath, recordedAudioFolder, localIP)
            Else
                Device = New AudioRecordLWDeviceMediaSuite2(deviceNumber, System.Net.IPAddress.Parse(parameters.WaveIn), System.Net.IPAddress.Parse(parameters.WaveOut), TempAudioFilePath, recordedAudioFolder, localIP)
            End If

            Me._LWRecordDevices2.Add(deviceNumber, Device)
        End If

        Device.Reset()
        Return Device
    End Function

    ''' <summary>
    ''' Returns the cached MOH for the name or builds a wave-input MOH. Unlike the device factories
    ''' it does not call Reset, so a cached MOH is returned in its current state.
    ''' </summary>
    Public Overrides Function CreateAudioMOH(
    ByVal deviceName As String,
    ByVal parameters As ZenreNo.Audio.MohParameters,
    ByVal supportedCodecs As System.Collections.Generic.List(Of ZenreNo.Audio.CodecDefinition.Codecs)) As ZenreNo.Audio.AudioMOH

        Dim Moh As AudioMOH = Nothing
        If Me._Mohs.TryGetValue(deviceName, Moh) = False Then
            ' Uses the base class default packet size and the stored wave-in buffer and prefetch
            ' settings along with the shared ASIO driver.
            Moh = New AudioMOHMediaSuite(deviceName, parameters.WaveIn, parameters.WaveInChannel, Me.DefaultPacketSize, Me._WaveInBufferSize, Me._WaveInPrefetch, supportedCodecs, AsioDriver)
            Me._Mohs.Add(deviceName, Moh)
        End If

        Return Moh
    End Function

    ''' <summary>
    ''' Builds a MOH fed from an address derived from the configured input channel, sharing the
    ''' _Mohs cache with CreateAudioMOH.
    ''' </summary>
    Public Overrides Function CreateAudioLWMOH(
    ByVal deviceName As String,
    ByVal parameters As MohParameters,
    ByVal supportedCodecs As System.Collections.Generic.List(Of ZenreNo.Audio.CodecDefinition.Codecs),
    ByVal localIp As IPAddress) As ZenreNo.Audio.AudioMOH

        Dim Moh As AudioMOH = Nothing
        ' The address is computed on every call, even when a cached MOH is returned and the value
        ' goes unused.
        Dim Ip As IPAddress = AudioRecordLWDeviceMediaSuite.GetLivewireIp(parameters.WaveInChannel)
        If Me._Mohs.TryGetValue(deviceName, Moh) = False Then
            ' localIp, parameters and codecs matter only on first creation; a cached entry keeps
            ' its original ones.
            Moh = New AudioLWMOHMediaSuite(deviceName, Ip, supportedCodecs, parameters, localIp)
            Me._Mohs.Add(deviceName, Moh)
        End If
        Return Moh
    End Function

    ''' <summary>
    ''' Lookup only: returns Nothing for an unknown name rather than creating a device, and resets a
    ''' device that is found before returning it.
    ''' </summary>
    Public Overrides Function GetAudioDevice(ByVal deviceName As String) As ZenreNo.Audio.AudioDevice
        Dim Device As AudioDeviceMediaSuite = Nothing
        If Me._Devices.TryGetValue(deviceName, Device) Then
            Device.Reset()

            Return Device
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Searches only _LWRecordDevices, so devices created through CreateLWRecordDevice2 are not
    ''' found by this lookup.
    ''' </summary>
    Public Overrides Function GetLWRecordDevice(ByVal deviceName As String) As ZenreNo.Audio.AudioRecordLWDevice
        Dim Device As AudioRecordLWDeviceMediaSuite = Nothing
        If Me._LWRecordDevices.TryGetValue(deviceName, Device) Then
            Device.Reset()

            Return Device
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns MOHs from either MOH factory because they share one dictionary; no Reset is done
    ''' here.
    ''' </summary>
    Public Overrides Function GetAudioMOH(ByVal deviceName As String) As ZenreNo.Audio.AudioMOH
        Dim Moh As AudioMOH = Nothing
        If Me._Mohs.TryGetValue(deviceName, Moh) Then
            Return Moh
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Each call builds a new demo limited to the two G.711 codecs and bound to the address given
    ''' at construction.
    ''' </summary>
    Public Overrides Function CreateDemo() As ZenreNo.Audio.Demo
        Return New DemoMediaSuite(Me, Me._LocalIp, New List(Of CodecDefinition.Codecs)({CodecDefinition.Codecs.G711aLaw, CodecDefinition.Codecs.G711uLaw}))
    End Function

    ''' <summary>
    ''' These parameterless overloads pass a Nothing progress callback on to the helper.
    ''' </summary>
    Public Overrides Function GetWaveInDeviceChannels() As System.Collections.Generic.Dictionary(Of String, ZenreNo.Audio.AudioControl.WaveInDeviceInfo)
        Return Me.GetWaveInDeviceChannels(Nothing)
    End Function

    Public Overrides Function GetWaveOutDeviceChannels() As System.Collections.Generic.Dictionary(Of String, ZenreNo.Audio.AudioControl.WaveOutDeviceInfo)
        Return Me.GetWaveOutDeviceChannels(Nothing)
    End Function

    ''' <summary>
    ''' Device enumeration is passed on to the helper with the ASIO driver, so ASIO channels are
    ''' listed only when a driver loaded in the constructor.
    ''' </summary>
    Public Overrides Function GetWaveInDeviceChannels(ByVal progressCallBack As ZenreNo.Audio.AudioControl.SoundProgressCheck) As System.Collections.Generic.Dictionary(Of String, ZenreNo.Audio.AudioControl.WaveInDeviceInfo)

        Return Helper.GetWaveInDeviceChannels(_AsioDriver, progressCallBack)
    End Function

    Public Overrides Function GetWaveOutDeviceChannels(ByVal progressCallBack As ZenreNo.Audio.AudioControl.SoundProgressCheck) As System.Collections.Generic.Dictionary(Of String, ZenreNo.Audio.AudioControl.WaveOutDeviceInfo)

        Return Helper.GetWaveOutDeviceChannels(_AsioDriver, progressCallBack)
    End Function


    ''' <summary>
    ''' Adds to inputsfound each requested (name, value) pair that a present input satisfies,
    ''' checking ASIO channels first and then wave inputs, and stops as soon as the found count
    ''' equals the requested count. progress is called with no null check, so callers must supply
    ''' one.
    ''' </summary>
    Private Sub CheckDeviceInputs(ByVal inputstofind As List(Of KeyValuePair(Of String, Integer)), ByVal inputsfound As List(Of KeyValuePair(Of String, Integer)), ByVal progress As AudioControl.SoundProgressCheck)
        Dim counter As Integer = 0
        ' Local to a single scan, used only to give repeated device names unique keys; entries
        ' that match nothing are thrown away when the method returns.
        Dim foundDevices As New Dictionary(Of String, AudioControl.WaveInDeviceInfo)

        If _AsioDriver IsNot Nothing Then
            ' Every ASIO channel is reported as a one-channel device named "ASIO:" plus the
            ' channel name, so a request matches it only when its value is 0.
            For Each asioChannel As BlueWave.Interop.Asio.Channel In AsioDriver.Driver.InputChannels

                counter += 1
                ' This first progress report sits outside the Try, so an exception from the
                ' callback here ends the scan instead of being logged per channel.
                progress(String.Format("Checking ASIO input {0} of {1} - ({2} of {3} found)", counter, AsioDriver.Driver.InputChannels.Length, inputsfound.Count, inputstofind.Count))
                Try
                    Dim DeviceInfo As AudioControl.WaveInDeviceInfo = Nothing
                    DeviceInfo.Details = "ASIO Device: " & asioChannel.Name
                    DeviceInfo.Channels = 1

                    VelroTo.Common.Log.General.WriteVerbose("ASIO Output '{0}'.", asioChannel.Name)

                    Dim DeviceName As String = "ASIO:" & asioChannel.Name
                    ' Repeated names get numbered suffixes starting at 2: a second "ASIO:Mic"
                    ' becomes "ASIO:Mic (2)", a third "ASIO:Mic (3)". Requested names must use the
                    ' same suffix to match.
                    If foundDevices.ContainsKey(DeviceName) Then
                        Dim NameCount As Integer = 2
                        While foundDevices.ContainsKey(String.Format("{0} ({1})", DeviceName, NameCount))
                            NameCount += 1
                        End While

                        DeviceInfo.Details = DeviceInfo.Details & " (" & NameCount & ")"
                        DeviceName = String.Format("{0} ({1})", DeviceName, NameCount)
                        foundDevices.Add(DeviceName, DeviceInfo)
                    Else
                        foundDevices.Add(DeviceName, DeviceInfo)
                    End If

                    For Each d As KeyValuePair(Of String, Integer) In inputstofind
                        If d.Key = DeviceName Then
                            ' A request is satisfied only when the channel count is strictly
                            ' greater than its value: a two-channel device satisfies values 0 and
                            ' 1 but not 2.
                            If DeviceInfo.Channels > d.Value Then
                                ' Every request with the same name and a low enough value is
                                ' added, so duplicate requests are each counted once a matching
                                ' device is seen.
                                inputsfound.Add(d)
                            End If
                        End If
                    Next

                    progress(String.Format("Checking ASIO input {0} of {1} - ({2} of {3} found)", counter, AsioDriver.Driver.InputChannels.Length, inputsfound.Count, inputstofind.Count))
                    ' With an empty request list the counts are already equal (0 = 0), so the loop
                    ' stops after the first channel and the method returns before any wave devices
                    ' are scanned.
                    If inputsfound.Count = inputstofind.Count Then
                        Exit For
                    End If

                Catch ex As Exception
                    VelroTo.Common.Log.General.WriteError("Failed to add Device: '{0}' - {1}", asioChannel.Name, ex.ToString)
                End Try
            Next
        End If

        ' Wave inputs are opened only when ASIO did not satisfy every request, which avoids
        ' test-opening devices when ASIO alone is enough.
        If inputstofind.Count = inputsfound.Count Then Exit Sub

        counter = 0
        ' This instance is used only to read the device list; each candidate is test-opened on its
        ' own instance below.
        Using WaveInput As New StreamCoders.Wave.WaveInput
            progress("Checking for wave inputs")
            Dim WaveInputDevices As List(Of StreamCoders.Devices.AudioDeviceInfo) = WaveInput.Devices

            If WaveInputDevices IsNot Nothing Then
                For Each Device As StreamCoders.Devices.AudioDeviceInfo In WaveInputDevices
                    counter += 1
                    progress(String.Format("Checking wave input {0} of {1} - ({2} of {3} found)", counter, WaveInputDevices.Count, inputsfound.Count, inputstofind.Count))
                    Try
                        ' Entries whose index equals UInt32.MaxValue are skipped without being
                        ' opened or named.
                        If Device.Index = UInt32.MaxValue Then
                            Continue For
                        End If

                        Dim DeviceInfo As AudioControl.WaveInDeviceInfo = Nothing
                        DeviceInfo.Details = Device.Name

                        ' Reported counts above 32 are stored as 2; for example a device reporting
                        ' 64 channels satisfies only request values 0 and 1.
                        If Device.Channels > 32 Then
                            DeviceInfo.Channels = 2
                        Else
                            DeviceInfo.Channels = CInt(Device.Channels)
                        End If

                        DeviceInfo.InputTypes = 1

                        Dim Status As Boolean

                        ' A new one-channel input is created for each device, so the open test
                        ' depends only on whether the named device can be opened. CloseDevice is
                        ' called whether or not the open succeeded, and Using disposes the
                        ' instance afterwards.
                        Using WaveInput2 As New StreamCoders.Wave.WaveInput
                            WaveInput2.Channels = 1
                            If WaveInput2.Init Then
                                Status = WaveInput2.OpenDevice(Device.Name)
                            Else
                                Status = False
                            End If
                            WaveInput2.CloseDevice()
                        End Using

                        If Status Then
                            ' When bit 16384 is clear in the format mask, a warning is logged, but
                            ' the device is still accepted.
                            If (CInt(Device.Formats) And 16384) <> 16384 Then
                                VelroTo.Common.Log.General.WriteWarning("Input '{0}'. {1} channels. Formats:{2}, Supports:{3} (48k 16 bit audio not supported)", Device.Name, Device.Channels, Device.Formats, Device.Supports)
                            End If
                            VelroTo.Common.Log.General.WriteVerbose("Input '{0}'. {1} channels. Formats:{2}, Supports:{3}", Device.Name, Device.Channels, Device.Formats, Device.Supports)

                            Dim DeviceName As String = Device.Name
                            ' Only devices that opened take a name slot, so suffix numbering
                            ' counts devices that opened rather than all listed devices.
                            If foundDevices.ContainsKey(DeviceName) Then
                                Dim NameCount As Integer = 2
                                While foundDevices.ContainsKey(String.Format("{0} ({1})", DeviceName, NameCount))
                                    NameCount += 1
                                End While

                                DeviceInfo.Details = DeviceInfo.Details & " (" & NameCount & ")"
                                DeviceName = String.Format("{0} ({1})", DeviceName, NameCount)
                                foundDevices.Add(DeviceName, DeviceInfo)
                            Else
                                foundDevices.Add(DeviceName, DeviceInfo)
                            End If

                            For Each d As KeyValuePair(Of String, Integer) In inputstofind
                                If d.Key = DeviceName Then
                                    If DeviceInfo.Channels > d.Value Then
                                        inputsfound.Add(d)
                                    End If
                                End If
                            Next

                            progress(String.Format("Checking wave input {0} of {1} - ({2} of {3} found)", counter, WaveInputDevices.Count, inputsfound.Count, inputstofind.Count))

                            If inputsfound.Count = inputstofind.Count Then Exit For
                        Else
                            ' A device that fails to open is logged and left out, so requests
                            ' naming it stay unmatched.
                            VelroTo.Common.Log.General.WriteWarning("Ignoring WAVE Input '{0}'. {1} channels. - unable to open", Device.Name, Device.Channels)
                        End If
                    Catch ex As Exception
                        ' An exception for one device is logged and the scan moves on to the next.
                        VelroTo.Common.Log.General.WriteError("Failed to add Device: '{0}' - {1}", Device.Name, ex.ToString)
                    End Try
                Next

            End If
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors CheckDeviceInputs for outputs, with the same naming, matching and early-exit rules,
    ''' and also reports each accepted device through progress as "Found" plus its details.
    ''' </summary>
    Private Sub CheckDeviceOutputs(ByVal outputstofind As List(Of KeyValuePair(Of String, Integer)), ByVal outputsfound As List(Of KeyValuePair(Of String, Integer)), ByVal progress As AudioControl.SoundProgressCheck)

        Dim counter As Integer = 0
        Dim foundDevices As New Dictionary(Of String, AudioControl.WaveOutDeviceInfo)

        If _AsioDriver IsNot Nothing Then
            For Each asioChannel As BlueWave.Interop.Asio.Channel In AsioDriver.Driver.OutputChannels

                counter += 1
                progress(String.Format("Checking ASIO output {0} of {1} - ({2} of {3} found)", counter, AsioDriver.Driver.OutputChannels.Length, outputsfound.Count, outputstofind.Count))
                Try
                    Dim DeviceInfo As AudioControl.WaveOutDeviceInfo = Nothing
                    DeviceInfo.Details = "ASIO Device: " & asioChannel.Name
                    ' As with inputs, each ASIO output counts as one channel, so only a request
                    ' value of 0 can match it.
                    DeviceInfo.Channels = 1

                    VelroTo.Common.Log.General.WriteVerbose("ASIO Output '{0}'.", asioChannel.Name)

                    Dim DeviceName As String = "ASIO:" & asioChannel.Name
                    If foundDevices.ContainsKey(DeviceName) Then
                        Dim NameCount As Integer = 2
                        While foundDevices.ContainsKey(String.Format("{0} ({1})", DeviceName, NameCount))
                            NameCount += 1
                        End While

                        DeviceInfo.Details = DeviceInfo.Details & " (" & NameCount & ")"
                        DeviceName = String.Format("{0} ({1})", DeviceName, NameCount)
                        foundDevices.Add(DeviceName, DeviceInfo)
                    Else
                        foundDevices.Add(DeviceName, DeviceInfo)
                    End If

                    ' The details include any numeric suffix added just above, so the reported
                    ' text matches the key requests must use.
                    progress("Found " & DeviceInfo.Details)

                    For Each d As KeyValuePair(Of String, Integer) In outputstofind
                        If d.Key = DeviceName Then
                            If DeviceInfo.Channels > d.Value Then
                                outputsfound.Add(d)
                            End If
                        End If
                    Next

                    progress(String.Format("Checking ASIO output {0} of {1} - ({2} of {3} found)", counter, AsioDriver.Driver.OutputChannels.Length, outputsfound.Count, outputstofind.Count))
                    If outputsfound.Count = outputstofind.Count Then
                        Exit For
                    End If

                Catch ex As Exception
                    VelroTo.Common.Log.General.WriteError("Failed to add Device: '{0}' - {1}", asioChannel.Name, ex.ToString)
                End Try
            Next
        End If


        ' Outputs with an empty request list end here after at most one ASIO channel, or at once
        ' when there is no driver.
        If outputsfound.Count = outputstofind.Count Then Exit Sub


        counter = 0
        Using WaveOutput As New StreamCoders.Wave.WaveOutput

            progress("Checking for wave outputs")

            Dim outputDevices As List(Of StreamCoders.Devices.AudioDeviceInfo) = WaveOutput.Devices

            If outputDevices IsNot Nothing Then
                For Each Device As StreamCoders.Devices.AudioDeviceInfo In outputDevices
                    counter += 1
                    progress(String.Format("Checking wave output {0} of {1} - ({2} of {3} found)", counter, outputDevices.Count, outputsfound.Count, outputstofind.Count))
                    Try
                        ' The same UInt32.MaxValue index test as for inputs, skipping the entry
                        ' before it is opened.
                        If Device.Index = UInt32.MaxValue Then Continue For

                        Dim DeviceInfo As AudioControl.WaveOutDeviceInfo = Nothing
                        DeviceInfo.Details = Device.Name
                        If Device.Channels > 32 Then
                            DeviceInfo.Channels = 2
                        Else
                            DeviceInfo.Channels = CInt(Device.Channels)
                        End If

                        Dim Status As Boolean

                        ' Each candidate is opened on its own one-channel output and closed again
                        ' inside the Using, whether the open succeeded or not.
                        Using WaveOutput2 As New StreamCoders.Wave.WaveOutput
                            WaveOutput2.Channels = 1
                            If WaveOutput2.Init Then
                                Status = WaveOutput2.OpenDevice(Device.Name)
                            Else
                                Status = False
                            End If
                            WaveOutput2.CloseDevice()
                        End Using

                        If Status Then
                            ' Unlike the input scan, a clear 16384 bit is logged at verbose level
                            ' instead of as a warning.
                            If (CInt(Device.Formats) And 16384) <> 16384 Then
                                VelroTo.Common.Log.General.WriteVerbose("Output '{0}'. {1} channels. Formats:{2}, Supports:{3} (48k 16 bit audio not supported)", Device.Name, Device.Channels, Device.Formats, Device.Supports)
                            End If

                            VelroTo.Common.Log.General.WriteVerbose("Output '{0}'. {1} channels. Formats:{2}, Supports:{3}", Device.Name, Device.Channels, Device.Formats, Device.Supports)

                            Dim DeviceName As String = Device.Name
                            If foundDevices.ContainsKey(DeviceName) Then
                                Dim NameCount As Integer = 2
                                While foundDevices.ContainsKey(String.Format("{0} ({1})", DeviceName, NameCount))
                                    NameCount += 1
                                End While

                                DeviceInfo.Details = DeviceInfo.Details & " (" & NameCount & ")"
                                DeviceName = String.Format("{0} ({1})", DeviceName, NameCount)
                                foundDevices.Add(DeviceName, DeviceInfo)
                            Else
                                foundDevices.Add(DeviceName, DeviceInfo)
                            End If

                            progress("Found " & DeviceInfo.Details)

                            For Each d As KeyValuePair(Of String, Integer) In outputstofind
                                If d.Key = DeviceName Then
                                    If DeviceInfo.Channels > d.Value Then
                                        outputsfound.Add(d)
                                    End If
                                End If
                            Next

                            progress(String.Format("Checking wave output {0} of {1} - ({2} of {3} found)", counter, outputDevices.Count, outputsfound.Count, outputstofind.Count))
                            If outputsfound.Count = outputstofind.Count Then
                                Exit For
                            End If
                        Else
                            VelroTo.Common.Log.General.WriteWarning("Ignoring WAVE Output '{0}'. {1} channels. - unable to open", Device.Name, Device.Channels)
                        End If
                    Catch ex As Exception
                        VelroTo.Common.Log.General.WriteError("Failed to add Device: '{0}' - {1}", Device.Name, ex.ToString)

                    End Try
                Next
            End If

            ' The listing instance is closed before Using disposes it, even though it was used
            ' only to read devices.
            WaveOutput.CloseDevice()
        End Using
    End Sub

    ''' <summary>
    ''' Scans inputs and then outputs, each filling its own found list, and returns True only when
    ''' every requested input and output was matched. Both scans always run, and the same progress
    ''' callback is used for both.
    ''' </summary>
    Public Overrides Function CheckDeviceChannels(ByVal inputs As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Integer)), ByVal outputs As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Integer)), ByVal progress As ZenreNo.Audio.AudioControl.SoundProgressCheck) As Boolean
        Dim inputsfound As New List(Of KeyValuePair(Of String, Integer))
        Dim outputsfound As New List(Of KeyValuePair(Of String, Integer))

        Me.CheckDeviceInputs(inputs, inputsfound, progress)
        Me.CheckDeviceOutputs(outputs, outputsfound, progress)

        ' Each side is compared by count; an empty request list counts as fully matched.
        Return (inputsfound.Count = inputs.Count) And (outputsfound.Count = outputs.Count)
    End Function

    ''' <summary>
    ''' SDP parsing and codec selection are done entirely by the helper.
    ''' </summary>
    Public Overrides Function GetBestFitCodecDefinition(ByVal sdp As String, ByVal supportedCodecs As List(Of CodecDefinition.Codecs)) As ZenreNo.Audio.CodecDefinition
        Return Helper.GetBestFitCodecDefinition(sdp, supportedCodecs)
    End Function

    ''' <summary>
    ''' Builds the named codec list offered for dialling: one G.711 entry matching the default
    ''' payload, plus extra codecs only for non-handset HD calls.
    ''' </summary>
    Public Overrides Function GetDialableCodecs(ByVal handset As Boolean, ByVal hd As Boolean) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition))
        Dim List As New List(Of KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition))

        ' When the default payload is neither PCMA nor PCMU, no G.711 entry is added, and the list
        ' is empty unless the HD branch below applies.
        If Me.DefaultCodec.Payload = RTPAVPProfile.PCMA Then
            List.Add(New KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition)("Normal (G711 A-law)", CodecDefinition.CreateG711aCodec(RTPAVPProfile.PCMA)))
        ElseIf Me.DefaultCodec.Payload = RTPAVPProfile.PCMU Then
            List.Add(New KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition)("Normal (G711 u-law)", CodecDefinition.CreateG711uCodec(RTPAVPProfile.PCMU)))
        End If

        ' For example, hd True with handset False adds all seven entries below, while hd True with
        ' handset True adds none of them.
        If hd AndAlso handset = False Then

            List.Add(New KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition)("G722", CodecDefinition.CreateG722Codec(RTPAVPProfile.G722)))
            List.Add(New KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition)("SPEEX NB", New CodecDefinition(CodecDefinition.Codecs.SPEEX, RTPAVPProfile.DynamicStart, 8000, 64000, 1)))
            List.Add(New KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition)("SPEEX WB", New CodecDefinition(CodecDefinition.Codecs.SPEEX, RTPAVPProfile.DynamicStart, 16000, 128000, 1)))
            List.Add(New KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition)("G726 32k", New CodecDefinition(CodecDefinition.Codecs.G726, RTPAVPProfile.G721, 8000, 32000, 1)))
            List.Add(New KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition)("G729a", New CodecDefinition(CodecDefinition.Codecs.G729a, RTPAVPProfile.DynamicStart, 8000, 8000, 1)))
            List.Add(New KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition)("MP1 L2 48k 64kbps", New CodecDefinition(RTPAVPProfile.MPA, 2, 48000, 64000, 1)))
            List.Add(New KeyValuePair(Of String, ZenreNo.Audio.CodecDefinition)("MP1 L2 48k 128kbps", New CodecDefinition(RTPAVPProfile.MPA, 2, 48000, 128000, 1)))
        End If

        Return List
    End Function

    ''' <summary>
    ''' SDP text is produced by the helper from the endpoint, direction and codecs passed in.
    ''' </summary>
    Public Overrides Function GetSDPBody(ByVal receiveEndpoint As System.Net.IPEndPoint, ByVal direction As ZenreNo.Audio.CodecDefinition.SessionDirection, ByVal ParamArray audioCodecs() As ZenreNo.Audio.CodecDefinition) As String
        Return Helper.GetSDPBody(receiveEndpoint, direction, audioCodecs)
    End Function

    ''' <summary>
    ''' Always reports a range of 0 to 0 with step 0, whatever device, channel or input type is
    ''' asked about.
    ''' </summary>
    Public Overrides Sub GetInputLevelRange(ByVal device As String, ByVal channel As UInteger, ByVal inputType As Integer, ByRef min As Single, ByRef max As Single, ByRef [step] As Single)
        min = 0
        max = 0
        [step] = 0
    End Sub

    ''' <summary>
    ''' Reports the same zero range for every output, like GetInputLevelRange.
    ''' </summary>
    Public Overrides Sub GetOutputLevelRange(ByVal device As String, ByVal channel As UInteger, ByRef min As Single, ByRef max As Single, ByRef [step] As Single)
        min = 0
        max = 0
        [step] = 0
    End Sub


    ''' <summary>
    ''' Builds a new stream on every call without caching it; name is not passed on to the stream.
    ''' </summary>
    Public Overrides Function CreateAudioFileStream(ByVal name As String, ByVal supportedCodecs As System.Collections.Generic.List(Of ZenreNo.Audio.CodecDefinition.Codecs)) As ZenreNo.Audio.AudioStreamfile
        Return New AudioStreamFileMediaSuite(Me, supportedCodecs)
    End Function

    ''' <summary>
    ''' Disposes and clears call devices, MOHs and both record-device sets, then the ASIO driver
    ''' last, since devices and MOHs were handed that driver when created.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' All the steps share one Try, so an exception from one Dispose skips everything after
            ' it; it is logged and base disposal still runs.
            Try
                For Each Device As AudioDeviceMediaSuite In Me._Devices.Values
                    Device.Dispose()
                Next
                Me._Devices.Clear()

                For Each Moh As AudioMOH In Me._Mohs.Values
                    Moh.Dispose()
                Next
                Me._Mohs.Clear()

                For Each Device As AudioRecordLWDevice In Me._LWRecordDevices.Values
                    Device.Dispose()
                Next
                Me._LWRecordDevices.Clear()

                For Each Device As AudioRecordLWDevice In Me._LWRecordDevices2.Values
                    Device.Dispose()
                Next
                Me._LWRecordDevices2.Clear()

                If _AsioDriver IsNot Nothing Then
                    _AsioDriver.Dispose()
                    ' The field is cleared, so later ASIO checks on this instance see no driver.
                    _AsioDriver = Nothing
                End If
            Catch ex As Exception
                Log.WriteError(ex.ToString)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Shows the diagnostics dialog modally over owner, passing it this control and the wave buffer
    ''' settings, and disposes the dialog when it closes.
    ''' </summary>
    Public Overrides Sub ShowDiagnostics(ByVal owner As System.Windows.Forms.IWin32Window, ByVal iniFile As String, ByVal devices As Integer, ByVal mohs As Integer, ByVal deviceParametersCallback As ZenreNo.Audio.DeviceParameters.GetDeviceParameters, ByVal mohParametersCallback As ZenreNo.Audio.MohParameters.GetMohParameters)
        Using DiagnosticsDialog As New DialogAudioDiagnostics(Me, iniFile, devices, mohs, deviceParametersCallback, mohParametersCallback, _WaveOutMaxBufferSize, _WaveOutPrequeue, _WaveInBufferSize)
            DiagnosticsDialog.ShowDialog(owner)
        End Using
    End Sub

    Public ReadOnly Property WaveOutMaxBufferSize() As TimeSpan
        Get
            Return _WaveOutMaxBufferSize
        End Get
    End Property

    Public ReadOnly Property WaveOutPrequeue() As TimeSpan
        Get
            Return _WaveOutPrequeue
        End Get
    End Property

    ''' <summary>
    ''' Exposes the driver opened in the constructor, or Nothing when there is none; the factories
    ''' above read it through this property.
    ''' </summary>
    Public ReadOnly Property AsioDriver() As Asio
        Get
            Return _AsioDriver
        End Get
    End Property

    ''' <summary>
    ''' Lists installed ASIO driver names only when the HKLM SOFTWARE\ASIO registry key exists,
    ''' opened read-only; otherwise it returns an empty list. Each read builds a new list.
    ''' </summary>
    Public ReadOnly Property AsioDrivers() As List(Of String)
        Get
            Dim asioKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ASIO", False)
            Dim asioList As New List(Of String)
            If asioKey IsNot Nothing Then
                For Each driver As InstalledDriver In BlueWave.Interop.Asio.AsioDriver.InstalledDrivers
                    asioList.Add(driver.Name)
                Next
                asioKey.Close()
            End If
            Return asioList
        End Get
    End Property

End Class
