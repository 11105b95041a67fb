' Carries one call's audio between the local audio device and an RTP peer. The constructor builds
' the codec encoder and decoder, two resamplers between the native rate and the codec rate, and an
' RTP session whose receiver and sender share one participant joining the local port to the remote
' endpoint. Encoded payloads passed to AddEncodedBuffer are decoded, converted to float, resampled
' to the native rate and queued in a float buffer, which GetRTPBuffer48kFloat drains. The RTPIn
' packet event and DTMF detections are raised again as this class's own events. Dispose runs
' CleanUp once; CleanUp detaches the participant and then disposes and clears each resource.
Option Explicit On 
Option Strict On
Imports System.Net
Imports ZenreNo.Audio
Imports VelroTo.Common
Imports StreamCoders.Network
Imports System.Text
Imports StreamCoders
Imports StreamCoders.Signals

Public Class AudioDeviceCallMediaSuite
    Implements IDisposable

    ''' <summary>
    ''' Declared WithEvents so that _RtpIn_RTPPacketReceived can handle its packet event.
    ''' </summary>
    Private WithEvents _RtpIn As RTPIn
    Private _RtpOut As RTPOut

    Private _LastReceivedBufferPCMFloat() As Single
    Private _Encoder As Encoder
    Private _ResamplerFromNative As libresampleInterface
    Private _ResamplerToNative As libresampleInterface
    Private _Decoder As Decoder
    Private _PhonecallRecordGuid As Guid 'corresponds to id
    Private _SessionGuid As Guid 'corresponds to session guid
    Private _Session As RTPSession
    Private _Receiver As RTPReceiver
    Private _Sender As RTPSender
    Private _Participant As RTPParticipant
    ''' <summary>
    ''' Created with the field rather than in the constructor, so it exists even if construction
    ''' fails early. It holds decoded samples at the native rate until GetRTPBuffer48kFloat removes
    ''' them.
    ''' </summary>
    Private _RtpInBuffer As New FloatStreamBuffer

    'combined peer to peer audio RtpIn buffer

    Private _LocalEndPoint As IPEndPoint
    Private _RemoteEndpoint As IPEndPoint
    Public DtmfDetector As DTMFDetector
    Public DtmfGenerator As DTMFGenerator

    Public Event DTMFDetected As EventHandler(Of DTMFReceivedEventArgs)
    Public Event RTPPacketReceived()

    Public Sub New(nativeSampleRateIn As Integer, codec As CodecDefinition, phonecall As ISession)
        ' Uses a default prefetch of 20 ms.
        MyClass.New(nativeSampleRateIn, codec, phonecall, 20)
    End Sub

    Public Sub New(nativeSampleRateIn As Integer, codec As CodecDefinition, phonecall As ISession, prefetchsize As Integer)
        'base data
        Try
            _SessionGuid = phonecall.PhonecallSessionGuid
            _PhonecallRecordGuid = phonecall.PhonecallRecordGuid

            _Encoder = Encoder.CreateEncoder(codec)
            _Decoder = Decoder.CreateDecoder(codec)
            ' VB "/" is floating division, so each factor is a Double ratio. For an 8000 Hz codec
            ' and a 48000 Hz native rate, this outgoing factor is 8000/48000 ≈ 0.1667, and the
            ' incoming factor on the next line is 6.0.
            _ResamplerFromNative = New libresampleInterface(_Encoder.SampleRate / nativeSampleRateIn)
            _ResamplerToNative = New libresampleInterface(nativeSampleRateIn / _Encoder.SampleRate)

            _LocalEndPoint = phonecall.LocalAudioEndpoint
            _RemoteEndpoint = codec.ConnectionEndpoint
            _Session = New RTPSession()
            _Sender = New RTPSender()
            _Receiver = New RTPReceiver()
            ' The prefetch in milliseconds becomes a TimeSpan. The RTP clock rate comes from the
            ' encoder and the payload type from the codec definition.
            _RtpIn = New RTPIn(phonecall.LocalAudioEndpoint, _Session, TimeSpan.FromMilliseconds(prefetchsize), phonecall.Jitter, _Encoder.TimeStampClockRate, CInt(codec.Payload))
            _RtpOut = New RTPOut(codec.ConnectionEndpoint, _Session)
            ' Binds the local audio port on any local address. This one participant is later added
            ' to both the receiver and the sender.
            _Participant = New RTPParticipant(New IPEndPoint(IPAddress.Any, phonecall.LocalAudioEndpoint.Port), codec.ConnectionEndpoint, Nothing, Nothing)
            ' The receiver and sender are registered with the session before the participant is
            ' added to each of them.
            _Session.AddReceiver(_Receiver)
            _Session.AddSender(_Sender)
            _Receiver.AddParticipant(_Participant)
            _Sender.AddParticipant(_Participant)
            AudioControl.LogRtpOut.WriteLine("{0} - Added participant {1} ({2})", Me.ToString(), _SessionGuid, _Participant.LocalRTPEndpoint)
        Catch ex As Exception
            ' On any failure, the error is logged, CleanUp releases whatever has been built so
            ' far, and the original exception is rethrown to the caller.
            AudioControl.LogRtpOut.WriteError("{0} - Failed to create audio call - {1} (Local EP:{2}, Remote EP:{3})", Me.ToString, ex.ToString, phonecall.LocalAudioEndpoint, codec.ConnectionEndpoint)
            Me.CleanUp()
            Throw
        End Try
    End Sub

    Public ReadOnly Property PhonecallRecordGuid As Guid
        Get
            Return _PhonecallRecordGuid
        End Get
    End Property

    Public ReadOnly Property RtpIn As RTPIn
        Get
            Return _RtpIn
        End Get
    End Property

    Public ReadOnly Property RtpOut As RTPOut
        Get
            Return _RtpOut
        End Get
    End Property

    Public ReadOnly Property ResamplerFromNative As libresampleInterface
        Get
            Return _ResamplerFromNative
        End Get
    End Property

    Public ReadOnly Property ResamplerToNative As libresampleInterface
        Get
            Return _ResamplerToNative
        End Get
    End Property

    Public ReadOnly Property Encoder As Encoder
        Get
            Return _Encoder
        End Get
    End Property

    Public ReadOnly Property Decoder As Decoder
        Get
            Return _Decoder
        End Get
    End Property

    ''' <summary>
    ''' This class never reads or writes this value itself. It only keeps whatever array a caller
    ''' stores.
    ''' </summary>
    Public Property LastReceivedBuffer48kPCMFloat() As Single()
        Get
            Return _LastReceivedBufferPCMFloat
        End Get
        Set(value As Single())
            _LastReceivedBufferPCMFloat = value
        End Set
    End Property

    ' feeds into RtpIn BufferIn (using RTPIn.AddEncodedBuffer method)
    Public Function AddEncodedBuffer(data As Byte()) As Integer
        Dim rawShortBuffer As Byte()
        Dim startTime As Date = Now
        ' startTime is taken once, so each of the 20 ms checks below measures total time since
        ' decoding began, not the time of that one step.
        rawShortBuffer = Me.Decoder.Decode(data)
        If Now - startTime > TimeSpan.FromMilliseconds(20) Then
            Log.General.WriteWarning("{0} - AddEncodedBuffer - Excessive processing time Decode - {1}ms", Me.ToString, (Now - startTime).TotalMilliseconds)
        End If
        Dim rawfloatBuffer As Single()
        Dim resampledBuffer As Single()
        ' The decoder returns Nothing when it has too few bytes to decode. In that case nothing is
        ' queued, but the current buffered count is still returned.
        If rawShortBuffer IsNot Nothing Then
            rawfloatBuffer = Helper.Convert16bitToFloatData(rawShortBuffer)
            If Now - startTime > TimeSpan.FromMilliseconds(20) Then
                Log.General.WriteWarning("{0} - AddEncodedBuffer - Excessive processing time Convert16bitToFloatData - {1}ms", Me.ToString, (Now - startTime).TotalMilliseconds)
            End If
            ' Converts from the codec rate to the native rate. With the 6.0 factor, 160 decoded
            ' samples become about 960.
            resampledBuffer = Me.ResamplerToNative.Resample(rawfloatBuffer)
            If Now - startTime > TimeSpan.FromMilliseconds(20) Then
                Log.General.WriteWarning("{0} - AddEncodedBuffer - Excessive processing time Resample - {1}ms", Me.ToString, (Now - startTime).TotalMilliseconds)
            End If
            _RtpInBuffer.Add(resampledBuffer)
            If Now - startTime > TimeSpan.FromMilliseconds(20) Then
                Log.General.WriteWarning("{0} - AddEncodedBuffer - Excessive processing time Add - {1}ms", Me.ToString, (Now - startTime).TotalMilliseconds)
            End If
        Else
            AudioControl.Log.WriteVerbose("{0} -  decoder returned nothing (probably insufficient bytes to decode yet)", Me.ToString)
        End If
        ' Returns the total number of samples now buffered, not the number added by this call.
        Return _RtpInBuffer.Samples
    End Function

    ''' <summary>
    ''' Removes up to length samples from the incoming buffer. Despite the name, they are at
    ''' whatever native rate was passed to the constructor.
    ''' </summary>
    Public Function GetRTPBuffer48kFloat(length As Integer) As Single()
        Return _RtpInBuffer.GetData(length)
    End Function

    Public Overrides Function ToString() As String
        ' Used as the prefix of every log line, so log entries identify the call by its remote
        ' endpoint.
        Return String.Format("Call {0}", _RemoteEndpoint)
    End Function

    ''' <summary>
    ''' Detaches the participant from the receiver and the session first, then stops it, then
    ''' disposes the receiver, sender, session, participant, RTP streams, codecs, resamplers and
    ''' buffer. Each field is set to Nothing afterward, so a repeated call skips what is already
    ''' gone.
    ''' </summary>
    Private Sub CleanUp()
        'removing participant and disposing
        If _Session IsNot Nothing Then
            AudioControl.LogRtpOut.WriteLine("{0} - Removing recv participant {1}", Me.ToString(), _SessionGuid)
            _Receiver.RemoveParticipant(_Participant)
            _Session.RemoveSender(_Sender)
            _Session.RemoveReceiver(_Receiver)
        Else
            AudioControl.LogRtpOut.WriteLine("{0} - Not removing recv participant - session is nothing", Me.ToString())
        End If
        If _Participant IsNot Nothing Then
            _Participant.StopReceive()
        End If
        If _Receiver IsNot Nothing Then
            _Receiver.Dispose()
            _Receiver = Nothing
        End If
        If _Sender IsNot Nothing Then

            AudioControl.LogRtpOut.WriteLine("{0} - Removing send participant {1}", Me.ToString(), _SessionGuid)
            ' The sender releases the shared participant before it is disposed. The participant
            ' itself is disposed later, after the session.
            _Sender.RemoveParticipant(_Participant)
            _Sender.Dispose()
            _Sender = Nothing
        Else
            AudioControl.LogRtpOut.WriteLine("{0} - Not removing send participant - sender is nothing", Me.ToString())
        End If

        If _Session IsNot Nothing Then
            _Session.Dispose()
            _Session = Nothing
        End If
        If _Participant IsNot Nothing Then
            _Participant.Dispose()
            _Participant = Nothing
        End If
        If _RtpIn IsNot Nothing Then
            _RtpIn.Dispose()
            _RtpIn = Nothing
        End If
        If _RtpOut IsNot Nothing Then
            _RtpOut.Dispose()
            _RtpOut = Nothing
        End If
        If _Encoder IsNot Nothing Then
            _Encoder.Dispose()
            _Encoder = Nothing
        End If
        If _Decoder IsNot Nothing Then
            _Decoder.Dispose()
            _Decoder = Nothing
        End If
        If _ResamplerFromNative IsNot Nothing Then
            _ResamplerFromNative.Dispose()
            _ResamplerFromNative = Nothing
        End If
        If _ResamplerToNative IsNot Nothing Then
            _ResamplerToNative.Dispose()
            _ResamplerToNative = Nothing
        End If
        If _RtpInBuffer IsNot Nothing Then
            _RtpInBuffer.Dispose()
            _RtpInBuffer = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Called from outside this class to report detected digits. It raises DTMFDetected with this
    ''' instance as the sender.
    ''' </summary>
    Sub OnDtmfDetected(digits As String)
        RaiseEvent DTMFDetected(Me, New DTMFReceivedEventArgs(digits))
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' CleanUp runs only on the first call and only when disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If
        End If
        ' The flag is set even when disposing is False, so a later Dispose(True) will not release
        ' anything.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Stops a finalizer from running for this instance, because its resources have already
        ' been released.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Forwards each RTPIn packet notification as this class's RTPPacketReceived event, without any
    ''' data.
    ''' </summary>
    Private Sub _RtpIn_RTPPacketReceived() Handles _RtpIn.RTPPacketReceived
        RaiseEvent RTPPacketReceived()
    End Sub

End Class
