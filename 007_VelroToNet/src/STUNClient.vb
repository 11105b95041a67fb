Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports VelroTo.Common

Public Class STUNClient
    Implements IDisposable
    ''' <summary>
    ''' Defaults offered to callers; the constructors always take server and port explicitly.
    ''' </summary>
    Public Const DEFAULTSTUNSERVER As String = "stunserver.org"
    Public Const DEFAULTSTUNPORT As Integer = 3478
    
    ''' <summary>
    ''' This shared field named Log hides the Log type inside this class, so every Log.Write call
    ''' here goes to the switchable STUN log. That is why the common instance is reached through a
    ''' fully qualified name.
    ''' </summary>
    Friend Shared Log As New SwitchLog("STUN", "STUN", TraceLevel.Info, Global.VelroTo.Common.Log.Instance)

    ''' <summary>
    ''' Discover returns one of these. UDPBlocked also covers the case where the first test gets no
    ''' reply at all.
    ''' </summary>
    Public Enum NatType As Integer
        UDPBlocked = 0
        SymmetricNAT = 1
        SymmetricUDPFirewall = 2
        PortRestrictedCone = 3
        RestrictedCone = 4
        FullCone = 5
        Open = 6
    End Enum

#Region " Private Types "
    Private Enum MessageType As UShort
        BindingRequest = 1
        BindingResponse = &H101
        BindingErrorResponse = &H111
        SharedSecretRequest = 2
        SharedSecretResponse = &H102
        SharedSecretErrorResponse = &H112
    End Enum
    Private Enum AttributeType As UShort
        MAPPED_ADDRESS = &H1
        RESPONSE_ADDRESS = &H2
        CHANGE_REQUEST = &H3
        SOURCE_ADDRESS = &H4
        CHANGED_ADDRESS = &H5
        USERNAME = &H6
        PASSWORD = &H7
        MESSAGE_INTEGRITY = &H8
        ERROR_CODE = &H9
        UNKNOWN_ATTRIBUTES = &HA
        REFLECTED_FROM = &HB
    End Enum

    ''' <summary>
    ''' Marshaled in sequence as 2 bytes of type, 2 of length and a 16-byte text field, 20 bytes in
    ''' all. Marshal.SizeOf of this structure is the offset of the first attribute when sending and
    ''' when receiving.
    ''' </summary>
    Private Structure MessageHeader
        Public MessageType As MessageType
        Public MessageLength As UShort
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> <VBFixedString(16)> Public TransactionId As String
    End Structure
    ''' <summary>
    ''' Marshals to 8 bytes: type, length and 4 data bytes. An outgoing attribute therefore always
    ''' takes 8 bytes. After decoding, an incoming one carries data of its real AttributeLength.
    ''' </summary>
    Private Structure MessageAttribute
        Public AttributeType As AttributeType
        Public AttributeLength As UShort
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public data() As Byte
    End Structure
#End Region
#Region " Members "
    ''' <summary>
    ''' Because the field is WithEvents, setting it to Nothing in Close detaches the receive
    ''' handler.
    ''' </summary>
    Private WithEvents _Udp As UdpClient
    ''' <summary>
    ''' Holds the caller's address plus the port the socket really bound. Discover compares it with
    ''' the server's mapped reply to detect the absence of NAT.
    ''' </summary>
    Private _LocalEndPoint As IPEndPoint
    Private _StunServerA1P1 As IPEndPoint
    ''' <summary>
    ''' Set from the CHANGED_ADDRESS of the latest binding response. Discover's third test sends
    ''' here, so it depends on the first test's reply having carried that attribute.
    ''' </summary>
    Private _ChangedAddress As IPEndPoint

    ''' <summary>
    ''' Keyed by transaction id. The receive handler adds entries, and DoTest takes and removes its
    ''' own.
    ''' </summary>
    Private _MappedAddress As New Dictionary(Of String, IPEndPoint)
    ''' <summary>
    ''' The receive handler sets this after every message it parses without error; DoTest waits on
    ''' it.
    ''' </summary>
    Private _ResponseReceived As New Threading.AutoResetEvent(False)
#End Region

    Public Sub New(server As String, port As Integer, localAddress As IPAddress)
        MyClass.New(server, port, localAddress, 0)
    End Sub
    ''' <summary>
    ''' With localPort 0 the socket picks a port, which is read back so _LocalEndPoint holds the
    ''' real one.
    ''' </summary>
    Public Sub New(server As String, port As Integer, localAddress As IPAddress, localPort As Integer)
        Dim Stunserver As IPAddress = Helper.GetIpAddress(server)

        _StunServerA1P1 = New IPEndPoint(Stunserver, port)
        _Udp = New UdpClient(localPort)
        Me._LocalEndPoint = New IPEndPoint(localAddress, _Udp.LocalEndPoint.Port)
    End Sub

    Public Sub Close()
        If _Udp IsNot Nothing Then
            _Udp.Close()
            _Udp = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Runs only the first test and returns Nothing if no reply comes within DoTest's wait.
    ''' </summary>
    Public Function RequestMappedAddress() As IPEndPoint
        Dim Test1endpoint = DoTest(_StunServerA1P1, False, False, Nothing)
        If (Test1endpoint Is Nothing) Then
            Log.WriteWarning("WAN UDP blocked")
            'WAN Unknown I need more details 
            Return Nothing
        End If

        Return Test1endpoint
    End Function
    ''' <summary>
    ''' Test 1 gets the mapping. If it equals the local endpoint, test 2 (change IP and port) tells
    ''' Open from SymmetricUDPFirewall. Behind NAT, a reply to test 2 means FullCone. Otherwise test
    ''' 3 goes to the changed address, and a different mapping means SymmetricNAT. Test 4 (change
    ''' port only) then separates PortRestrictedCone, with no reply, from RestrictedCone. Each test
    ''' can block about 9.5 seconds.
    ''' </summary>
    Public Function Discover() As NatType
        Dim Test1endpoint = DoTest(_StunServerA1P1, False, False, Nothing)
        If (Test1endpoint Is Nothing) Then
            Log.WriteWarning("WAN UDP blocked")
            'WAN UDP blocked
            Return NatType.UDPBlocked
        End If

        Dim mappedendpoint = Test1endpoint

        ' The endpoints are compared as strings, so both address and port must match. This relies
        ' on localAddress being the address the server sees.
        If (Test1endpoint.ToString = _LocalEndPoint.ToString) Then
            'Open Internet
            Dim Test2endpoint = DoTest(_StunServerA1P1, True, True, Nothing)
            If (Test2endpoint Is Nothing) Then
                Log.WriteWarning("Symmetric UDP firewall")
                'Symmetric UDP firewall
                Return NatType.SymmetricUDPFirewall
            Else
                'Open internet
                Log.WriteLine("Open internet")
                Return NatType.Open
            End If
        End If

        'NAT 
        Dim Test2endpoint1 = DoTest(_StunServerA1P1, True, True, Nothing)
        If (Test2endpoint1 Is Nothing) Then
            ' Uses the _ChangedAddress stored from test 1's reply.
            Dim Test3endpoint1 = DoTest(_ChangedAddress, False, False, Nothing)
            If (Test3endpoint1.ToString <> Test1endpoint.ToString) Then
                Log.WriteLine("Symmetric cone (very restrictive)")
                'Symmetric cone (very restrictive)
                Return NatType.SymmetricNAT
            Else
                Dim Test4endpoint = DoTest(_StunServerA1P1, False, True, Nothing)
                If (Test4endpoint Is Nothing) Then
                    Log.WriteLine("Port restricted cone (quite restrictive)")
                    'Port restricted cone (quite restrictive)
                    Return NatType.PortRestrictedCone
                Else
                    Log.WriteLine("Restricted")
                    ' Restricted – IP address restricted (shared mode)
                    Return NatType.RestrictedCone
                End If
            End If
        Else
            Log.WriteVerbose("Full cone")
            'Full cone MT: (not possible)
            Return NatType.FullCone
        End If

    End Function

#Region " STUN "
    ''' <summary>
    ''' Sends one binding request carrying a CHANGE_REQUEST attribute, then blocks up to 9500 ms. It
    ''' returns the mapped address of the reply with the same transaction id, or Nothing. Since one
    ''' shared event signals replies, tests must run one at a time.
    ''' </summary>
    Private Function DoTest(destination As IPEndPoint, changeIp As Boolean, changePort As Boolean, altResponseAddress As IPEndPoint) As IPEndPoint
        Dim CHANGE_IP As UInteger = 4
        Dim CHANGE_PORT As UInteger = 2

        'Request packet transaction id (to track the response)
        Dim transactionId = Guid.NewGuid().ToString().Replace("-", "").Substring(0, 15)
        Dim sendPacket = New MessageHeader()
        sendPacket.MessageType = MessageType.BindingRequest
        ' transactionId
        sendPacket.TransactionId = transactionId

        Dim atrChangeRequest = New MessageAttribute()
        atrChangeRequest.AttributeType = AttributeType.CHANGE_REQUEST
        Dim value As UInteger = 0
        If (changeIp) Then
            value = value Or CHANGE_IP
        End If
        If (changePort) Then
            value = value Or CHANGE_PORT
        End If
        ' With both flags set, the value is 4 Or 2 = 6. SwapUInt32 followed by GetBytes on a
        ' little-endian host gives 00 00 00 06, most significant byte first, and a length of 4.
        atrChangeRequest.data = BitConverter.GetBytes(SwapUInt32(value))
        atrChangeRequest.AttributeLength = CType(atrChangeRequest.data.Length, UInt16)

        If (altResponseAddress IsNot Nothing) Then
            Throw New NotImplementedException
        End If

        Log.WriteVerbose("STUN binding request from {0} to {1}, Respond with different IP: {2}, Port: {3}", _LocalEndPoint, destination, changeIp, changePort)
        ' Resetting before sending stops a signal left by an earlier late reply from ending this
        ' wait at once. It has to come before SendMessage, because the reply can arrive before
        ' WaitOne.
        _ResponseReceived.Reset()
        SendMessage(destination, sendPacket, atrChangeRequest)
        ' The timeout result is ignored; only the dictionary decides. A reply that arrives after
        ' the timeout leaves its entry in _MappedAddress.
        _ResponseReceived.WaitOne(9500, False)

        If (_MappedAddress.ContainsKey(transactionId)) Then
            Dim result = _MappedAddress(transactionId)
            ' Removing the entry keeps only unclaimed replies in the dictionary.
            _MappedAddress.Remove(transactionId)
            Return result
        End If

        Return Nothing
    End Function
#End Region
    ''' <summary>
    ''' Each datagram is parsed as a header followed by attributes, dispatched by message type, and
    ''' then the event is signalled. Any exception is logged and the event is not set, so DoTest
    ''' waits the full timeout. This includes a repeated attribute type, which makes Dictionary.Add
    ''' throw.
    ''' </summary>
    Private Sub _Udp_DataReceived(sender As Object, e As DataReceivedEventArgs) Handles _Udp.DataReceived
        Try
            Dim stunData = e.Data

            'Parse Message
            Dim hdr = DecodeMessageHeader(stunData)
            Log.WriteVerbose(String.Format("STUN Response: {0} - {1}", hdr.MessageType, hdr.TransactionId))

            Dim startPos = Marshal.SizeOf(hdr)
            Dim nextPos = startPos
            Dim attributes = New Dictionary(Of AttributeType, MessageAttribute)()
            ' Each step skips 4 header bytes plus the attribute's length. Example: MessageLength
            ' 24 holding two 8-byte addresses starts at 20, moves to 32, then to 44 = 20 + 24, and
            ' stops.
            While (nextPos < hdr.MessageLength + startPos)
                Dim att = DecodeMessageAttribute(stunData, nextPos)
                attributes.Add(att.AttributeType, att)
                nextPos += att.AttributeLength + 4 ' attributeHeader type+length = short + short
            End While

            Select Case hdr.MessageType
                Case MessageType.BindingResponse
                    ProcessStunBindingResponse(hdr, attributes)
                    Exit Select
                Case MessageType.BindingErrorResponse
                    ProcessStunErrorResponse(hdr, attributes)
                    Exit Select
                Case Else
                    Log.WriteError("Unexpected response {0} recieved", hdr.MessageType)
            End Select

            ' This is reached for every parsed type, including error and unexpected ones. DoTest
            ' then finds no entry and returns Nothing without waiting out the timeout.
            _ResponseReceived.[Set]()
            Return
        Catch ex As Exception
            Log.WriteError("STUN Receive - {0}", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' MAPPED_ADDRESS is required. CHANGED_ADDRESS is optional and, when present, overwrites the
    ''' shared _ChangedAddress. Only the first response for each transaction id is kept.
    ''' </summary>
    Private Sub ProcessStunBindingResponse(hdr As MessageHeader, attributes As Dictionary(Of AttributeType, MessageAttribute))
        If (attributes.ContainsKey(AttributeType.MAPPED_ADDRESS)) Then
            If (attributes.ContainsKey(AttributeType.CHANGED_ADDRESS)) Then
                _ChangedAddress = DecodeAddress(attributes(AttributeType.CHANGED_ADDRESS))
            End If

            If (_MappedAddress.ContainsKey(hdr.TransactionId)) Then
                Log.WriteWarning("Duplicated response received - the quoted transactionId already has a response")
            Else
                Dim ep = DecodeAddress(attributes(AttributeType.MAPPED_ADDRESS))
                _MappedAddress.Add(hdr.TransactionId, ep)
                Log.WriteVerbose("STUN binding response indicates request came from {0}", ep)
            End If
        Else
            Log.WriteError("Binding response received with no MAPPED_ADDRESS attribute")
        End If

    End Sub
    ''' <summary>
    ''' Byte 0 is skipped and byte 1 is the family, which must be 1. Bytes 2-3 are the port, high
    ''' byte first, so 0D 96 gives 3478. Bytes 4-7 are the IPv4 address; on a little-endian host
    ''' BitConverter and IPAddress(Long) keep those four bytes in order.
    ''' </summary>
    Private Shared Function DecodeAddress(att As MessageAttribute) As IPEndPoint
        Dim family As Byte = att.data(1)
        If (family <> &H1) Then
            Throw New NotSupportedException("Address family must always be 1")
        End If

        Dim port = New Byte(1) {}
        Array.Copy(att.data, 2, port, 0, 2)
        Array.Reverse(port)
        Dim ipBytes = New Byte(3) {}
        Array.Copy(att.data, 4, ipBytes, 0, 4)
        Return New IPEndPoint(New IPAddress(BitConverter.ToUInt32(ipBytes, 0)), BitConverter.ToUInt16(port, 0))
    End Function
    ''' <summary>
    ''' Only logs and adds no entry, so the waiting DoTest returns Nothing.
    ''' </summary>
    Private Sub ProcessStunErrorResponse(hdr As MessageHeader, attributes As Dictionary(Of AttributeType, MessageAttribute))
        If (attributes.ContainsKey(AttributeType.ERROR_CODE)) Then
            Log.WriteError("Error response received - no details")
        Else
            Log.WriteError("Error response received - no details")
        End If
    End Sub

    ''' <summary>
    ''' MessageLength counts attributes only, and each attribute takes its 8-byte marshaled size.
    ''' One CHANGE_REQUEST gives MessageLength 8 and a 28-byte datagram.
    ''' </summary>
    Private Sub SendMessage(destination As IPEndPoint, hdr As MessageHeader, ParamArray attributes() As MessageAttribute)

        Dim attrLength = 0
        If (attributes IsNot Nothing) Then
            For Each att In attributes
                attrLength = attrLength + Marshal.SizeOf(att)
            Next
        End If

        hdr.MessageLength = CType(attrLength, UInt16)
        Dim buffer = New Byte(Marshal.SizeOf(hdr) + attrLength - 1) {}

        'Encode Flags and make header
        Array.Copy(EncodeMessageHeader(hdr), 0, buffer, 0, Marshal.SizeOf(hdr))
        If (attributes IsNot Nothing) Then
            Dim pos = Marshal.SizeOf(hdr)
            For Each attr In attributes
                Dim size As Integer = Marshal.SizeOf(attr)
                Array.Copy(EncodeMessageAttribute(attr), 0, buffer, pos, size)
                pos = pos + size
            Next
        End If

        _Udp.SendPacket(buffer, destination)
    End Sub
    ''' <summary>
    ''' The structure is passed ByVal, so swapping to network order does not touch the caller's
    ''' copy. The buffer is pinned so its address stays fixed while StructureToPtr writes, and freed
    ''' right after.
    ''' </summary>
    Private Function EncodeMessageHeader(hdr As MessageHeader) As Byte()
        hdr = SwapMessageHeader(hdr)
        Dim msg = New Byte(Marshal.SizeOf(hdr) - 1) {}
        Dim pinnedPacket As GCHandle = GCHandle.Alloc(msg, GCHandleType.Pinned)
        Dim packet = pinnedPacket.AddrOfPinnedObject
        Marshal.StructureToPtr(hdr, packet, False)
        pinnedPacket.Free()
        Return msg
    End Function
    ''' <summary>
    ''' The first header-sized bytes of the datagram are marshaled, then type and length are swapped
    ''' back to host order.
    ''' </summary>
    Private Function DecodeMessageHeader(data As Byte()) As MessageHeader
        Dim hdr = New MessageHeader()
        Dim pinned As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
        hdr = CType(Marshal.PtrToStructure(pinned.AddrOfPinnedObject, GetType(MessageHeader)), MessageHeader)
        pinned.Free()
        hdr = SwapMessageHeader(hdr)
        Return hdr
    End Function
    ''' <summary>
    ''' The size is taken before the swap. The data is then copied again at offset 4, straight after
    ''' the type and length fields.
    ''' </summary>
    Private Function EncodeMessageAttribute(attribute As MessageAttribute) As Byte()
        Dim size = Marshal.SizeOf(attribute)
        attribute = SwapMessageAttribute(attribute)
        Dim msg = New Byte(size - 1) {}
        Dim pinned As GCHandle = GCHandle.Alloc(msg, GCHandleType.Pinned)
        Marshal.StructureToPtr(attribute, pinned.AddrOfPinnedObject, False)
        pinned.Free()

        Array.Copy(attribute.data, 0, msg, 4, attribute.data.Length)

        Return msg
    End Function
    ''' <summary>
    ''' Only the 4 header bytes go into the 8-byte scratch buffer, because the data is read
    ''' separately with its real length. Data stays Nothing when the length is 0.
    ''' </summary>
    Private Function DecodeMessageAttribute(data As Byte(), offset As Integer) As MessageAttribute
        Dim attribute = New MessageAttribute()
        Dim body = New Byte(Marshal.SizeOf(attribute) - 1) {}
        Array.Copy(data, offset, body, 0, 4)

        Dim pinned As GCHandle = GCHandle.Alloc(body, GCHandleType.Pinned)
        attribute = CType(Marshal.PtrToStructure(pinned.AddrOfPinnedObject, GetType(MessageAttribute)), MessageAttribute)
        pinned.Free()

        attribute = SwapMessageAttribute(attribute)
        If (attribute.AttributeLength > 0) Then
            'read data
            attribute.data = New Byte(attribute.AttributeLength - 1) {}
            Array.Copy(data, offset + 4, attribute.data, 0, attribute.AttributeLength)
        End If
        Return attribute
    End Function

    ''' <summary>
    ''' These helpers reverse bytes every time they run, converting between a little-endian host and
    ''' big-endian wire order. Each is applied once on encode and once on decode. For example,
    ''' BindingRequest 0x0001 becomes 0x0100 in memory and is written as 00 01.
    ''' </summary>
    Private Function SwapMessageHeader(hdr As MessageHeader) As MessageHeader
        hdr.MessageType = CType(SwapUInt16(CType(hdr.MessageType, UInt16)), MessageType)
        hdr.MessageLength = SwapUInt16(hdr.MessageLength)
        Return hdr
    End Function
    Private Function SwapMessageAttribute(hdr As MessageAttribute) As MessageAttribute
        hdr.AttributeType = CType(SwapUInt16(CType(hdr.AttributeType, UInt16)), AttributeType)
        hdr.AttributeLength = SwapUInt16(hdr.AttributeLength)
        Return hdr
    End Function
    Private Function SwapUInt16(value As UInt16) As UInt16
        Dim buffer = System.BitConverter.GetBytes(value)
        Array.Reverse(buffer)
        Return System.BitConverter.ToUInt16(buffer, 0)
    End Function
    Private Function SwapUInt32(value As UInteger) As UInteger
        Dim buffer = BitConverter.GetBytes(value)
        Array.Reverse(buffer)
        Return BitConverter.ToUInt32(buffer, 0)
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Close tests _Udp for Nothing itself, so repeated Close or Dispose calls are harmless.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not (Me.disposedValue) Then
            If disposing Then
                Me.Close()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
