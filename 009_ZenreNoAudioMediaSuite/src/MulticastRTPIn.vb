' Receives RTP over IPv4 multicast on port 5004 and hands each packet to a callback.
' MulticastRTPIn2 uses one UDP client per group, bound to that port and receiving from the moment
' it is built. MulticastRTPIn uses one raw socket for many groups: it parses each datagram's IP
' and UDP headers itself with TcpHeader and UdpHeader, then routes the packet by destination
' address to the callback registered for that group. Both start the next receive from their own
' receive callback until CleanUp or Dispose closes the socket. Groups must be joined after
' construction before group traffic arrives.
Imports VelroTo.Common

Class MulticastRTPIn2
    Implements IDisposable


    ''' <summary>
    ''' The socket binds to this fixed port, and both endpoints passed to the callback carry it.
    ''' </summary>
    Private Const LIVEWIREPORT As Integer = 5004

    Private _MulticastUdp As System.Net.Sockets.UdpClient
    Private _RtpClockStart As Date
    Private _Buffer As Byte() = New Byte(1500 - 1) {}
    Private _MulticastAddress As System.Net.IPAddress
    ''' <summary>
    ''' _LocalEP is the bound endpoint and _RemoteEP is the group at port 5004. Every callback gets
    ''' these two as source and destination, whichever host actually sent the datagram.
    ''' </summary>
    Private _LocalEP As System.Net.IPEndPoint, _RemoteEP As System.Net.IPEndPoint
    Private _Callback As RTPReceived

    Public Delegate Sub RTPReceived(ByVal source As System.Net.IPEndPoint, ByVal destination As System.Net.IPEndPoint, ByVal packet As StreamCoders.Network.RTPPacket)

    Public Sub New(ByVal localIP As System.Net.IPAddress, ByVal remoteIP As System.Net.IPAddress, ByVal callback As RTPReceived)
        ' Linux gives a socket bound to an interface address no multicast, and one bound to the
        ' wildcard every group joined on the port; bound to its group, it gets that group alone.
        _LocalEP = New Net.IPEndPoint(If(Environment.OSVersion.Platform = PlatformID.Unix, remoteIP, localIP), LIVEWIREPORT)
        _RemoteEP = New Net.IPEndPoint(remoteIP, LIVEWIREPORT)

        _MulticastUdp = New System.Net.Sockets.UdpClient

        _MulticastAddress = remoteIP

        _Callback = callback

        ' The state carries the client and an endpoint slot. EndReceive writes the sender's
        ' endpoint into that slot by reference, which replaces the reference held there but leaves
        ' _RemoteEP itself unchanged.
        Dim s As UdpState = New UdpState(_MulticastUdp, _RemoteEP)

        _MulticastUdp.DontFragment = True

        ' Address sharing must be set before Bind so that several sockets, in this process or
        ' others, can bind port 5004 at the same time.
        _MulticastUdp.ExclusiveAddressUse = False
        _MulticastUdp.Client.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReuseAddress, True)

        _MulticastUdp.Client.Bind(_LocalEP)

        ' Receiving starts at once, but group datagrams reach this socket only after
        ' JoinMulticastGroup.
        BeginReceive(s)
    End Sub

    Public Sub JoinMulticastGroup()
        Log.General.WriteLine("JoinMulticastGroup {0}", _MulticastAddress)
        ' No interface address is passed, so the operating system chooses the interface that
        ' joins.
        _MulticastUdp.JoinMulticastGroup(_MulticastAddress)
    End Sub
    Public Sub DropMulticastGroup()
        Log.General.WriteLine("DropMulticastGroup {0}", _MulticastAddress)
        _MulticastUdp.DropMulticastGroup(_MulticastAddress)
    End Sub

    Public Sub BeginReceive(ByVal s As UdpState)
        _MulticastUdp.BeginReceive(New AsyncCallback(AddressOf ReceiveMulticastCallback), s)
    End Sub

    ''' <summary>
    ''' Runs once per datagram and parses the whole payload as an RTP packet before calling the
    ''' callback. The Finally block starts the next receive even when parsing or the callback
    ''' throws, so one bad packet does not stop reception.
    ''' </summary>
    Private Sub ReceiveMulticastCallback(ByVal ar As IAsyncResult)
        Try

            Dim s As UdpState = ar.AsyncState

            Try
                Dim buff As Byte() = s.U.EndReceive(ar, s.E)

                Dim p As StreamCoders.Network.RTPPacket = New StreamCoders.Network.RTPPacket(buff)
                _Callback(_RemoteEP, _LocalEP, p)
            Finally
                BeginReceive(s)
            End Try

        Catch ex2 As ObjectDisposedException
        Catch ex As Exception
            ' Any error other than ObjectDisposedException, which a closed client raises from
            ' EndReceive, is written to the log if one exists.
            If Log.Instance IsNot Nothing Then Log.General.WriteError(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Closing the client makes the pending receive end with ObjectDisposedException. Clearing the
    ''' field makes a second call do nothing.
    ''' </summary>
    Public Sub CleanUp()
        Try
            If _MulticastUdp IsNot Nothing Then
                _MulticastUdp.Close()
                _MulticastUdp = Nothing
            End If
        Catch ex As Exception
            If Log.Instance IsNot Nothing Then Audio.AudioControl.Log.WriteError(ex.ToString)
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("MulticastRTPIn2")
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' CleanUp runs only on the first disposing call; later calls only set the flag again.
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If

        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Per-receive state passed through BeginReceive; E is overwritten with each sender's endpoint.
    ''' </summary>
    Public Class UdpState
        Public U As Net.Sockets.UdpClient
        Public E As Net.IPEndPoint

        Public Sub New(ByVal u As Net.Sockets.UdpClient, ByVal e As Net.IPEndPoint)
            Me.U = u
            Me.E = e
        End Sub
    End Class

#End Region


End Class

Class MulticastRTPIn
    Implements IDisposable


    Private Const LIVEWIREPORT As Integer = 5004

    ''' <summary>
    ''' A raw IPv4 socket for UDP, so each received buffer starts with the IP header and not with
    ''' the UDP payload.
    ''' </summary>
    Private _MulticastUdp As System.Net.Sockets.Socket
    Private _RtpClockStart As Date
    ''' <summary>
    ''' The same buffer is reused for every receive. The callback copies the datagram out before it
    ''' starts the next receive, and this relies on only one receive being pending at a time.
    ''' </summary>
    Private _Buffer As Byte() = New Byte(1500 - 1) {}
    ''' <summary>
    ''' Maps each joined group address to its callback. It is guarded by SyncLock because joins and
    ''' drops can run while the receive callback reads it.
    ''' </summary>
    Private _Listeners As New Dictionary(Of System.Net.IPAddress, RTPReceived)
    Private _localIP As System.Net.IPAddress

    Public Delegate Sub RTPReceived(ByVal source As System.Net.IPEndPoint, ByVal destination As System.Net.IPEndPoint, ByVal packet As StreamCoders.Network.RTPPacket)

    ''' <summary>
    ''' Binds to all interfaces with port 0, since port filtering happens in the callback. When
    ''' localIp is Nothing, memberships are added on IPAddress.Any and the operating system picks
    ''' the interface.
    ''' </summary>
    Public Sub New(ByVal localIp As System.Net.IPAddress)

        _MulticastUdp = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Raw, System.Net.Sockets.ProtocolType.Udp)
        _MulticastUdp.ReceiveBufferSize = 384000
        _MulticastUdp.Bind(New Net.IPEndPoint(System.Net.IPAddress.Any, 0))

        If localIp Is Nothing Then
            _localIP = System.Net.IPAddress.Any
        Else
            _localIP = localIp
        End If
        BeginReceive()

    End Sub

    ''' <summary>
    ''' Throws ApplicationException when the address is already registered, so each group has one
    ''' callback. Membership is added before the callback is stored, both under the lock, so if
    ''' SetSocketOption throws the dictionary is left unchanged.
    ''' </summary>
    Public Sub JoinMulticastGroup(ByVal address As System.Net.IPAddress, ByVal callback As RTPReceived)

        SyncLock _Listeners
            If _Listeners.ContainsKey(address) Then
                Throw New ApplicationException("Already listening")
            End If

            AudioControl.LogMulticast.WriteLine("JoinMulticastGroup {0}", address)

            Dim m As System.Net.Sockets.MulticastOption = New System.Net.Sockets.MulticastOption(address, _localIP)
            _MulticastUdp.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.AddMembership, m)
            _Listeners.Add(address, callback)
        End SyncLock
    End Sub
    ''' <summary>
    ''' The socket membership is dropped first and the listener is removed afterwards under the
    ''' lock. A datagram read between the two steps can still reach the old callback.
    ''' </summary>
    Public Sub DropMulticastGroup(ByVal address As System.Net.IPAddress)
        AudioControl.LogMulticast.WriteLine("DropMulticastGroup {0}", address)

        Dim m As System.Net.Sockets.MulticastOption = New System.Net.Sockets.MulticastOption(address, _localIP)
        _MulticastUdp.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.DropMembership, m)

        SyncLock _Listeners
            _Listeners.Remove(address)
        End SyncLock
    End Sub

    Public Sub BeginReceive()
        ' Reads at most 1500 bytes into the shared buffer. The socket itself is passed as state so
        ' the callback ends the receive on the same object.
        _MulticastUdp.BeginReceiveFrom(_Buffer, 0, 1500, Net.Sockets.SocketFlags.None, New Net.IPEndPoint(Net.IPAddress.Any, 0), New AsyncCallback(AddressOf ReceiveMulticastCallback), _MulticastUdp)
    End Sub

    ''' <summary>
    ''' For each datagram it copies the received bytes and parses the IP header. Only UDP sent to a
    ''' group that has a listener and to port 5004 is kept; that listener gets the real source and
    ''' destination endpoints and the UDP payload as an RTP packet. Every other case is logged at
    ''' verbose level and dropped.
    ''' </summary>
    Private Sub ReceiveMulticastCallback(ByVal ar As IAsyncResult)
        Try
            Dim u As System.Net.Sockets.Socket = CType(ar.AsyncState, System.Net.Sockets.Socket)
            Dim sourceEP As System.Net.IPEndPoint = Nothing
            Dim errorCode As Net.Sockets.SocketError

            ' Acquire the datagram from the specified IPEndPoint.
            Dim len As Integer = u.EndReceive(ar, errorCode)
            Try
                Select Case errorCode
                    Case Net.Sockets.SocketError.Success
                        ' Copies exactly len bytes so header parsing checks lengths against this
                        ' datagram and not against the 1500-byte buffer.
                        Dim received As Byte() = New Byte(len - 1) {}
                        Array.Copy(_Buffer, received, len)
                        ' Example: a 60-byte buffer starting 0x45 with total length 60 gives a
                        ' 20-byte IP header and a 40-byte UDP segment, and a UDP length of 40 then
                        ' leaves 32 bytes of RTP. A truncated or inconsistent header throws
                        ' ArgumentException, which the outer Catch logs.
                        Dim fromHeader As TcpHeader = New TcpHeader(received)
                        If fromHeader.Protocol = Net.Sockets.ProtocolType.Udp Then

                            Dim listener As RTPReceived = Nothing

                            Dim found As Boolean
                            SyncLock _Listeners
                                ' The lookup is keyed by the IP destination address, so only
                                ' joined groups match. The lock covers only the lookup, so joins
                                ' and drops on other threads wait just for that, and the listener
                                ' runs outside it.
                                found = _Listeners.TryGetValue(fromHeader.DestinationIp, listener)
                            End SyncLock
                            If found Then

                                ' If the IP packet carried no payload, fromHeader.Data is Nothing
                                ' and UdpHeader throws into the outer Catch.
                                Dim udp As UdpHeader = New UdpHeader(fromHeader.Data)
                                If udp.DestinationPortNumber = LIVEWIREPORT Then
                                    AudioControl.LogMulticast.WriteVerbose("ReceiveMulticastCallback - Len:{0} {1}:{2}->{3}:{4}", len, fromHeader.SourceIp.ToString, udp.SourcePortNumber, fromHeader.DestinationIp.ToString, udp.DestinationPortNumber)

                                    listener.Invoke(New System.Net.IPEndPoint(fromHeader.SourceIp, udp.SourcePortNumber), New System.Net.IPEndPoint(fromHeader.DestinationIp, udp.DestinationPortNumber), New StreamCoders.Network.RTPPacket(udp.Data))
                                Else
                                    AudioControl.LogMulticast.WriteVerbose("ReceiveMulticastCallback - Len:{0} {1}:{2}->{3}:{4} - ignoring", len, fromHeader.SourceIp.ToString, udp.SourcePortNumber, fromHeader.DestinationIp.ToString, udp.DestinationPortNumber)
                                End If

                            Else
                                AudioControl.LogMulticast.WriteVerbose("ReceiveMulticastCallback - Len:{0} {1}->{2} - no listener", len, fromHeader.SourceIp.ToString, fromHeader.DestinationIp.ToString)
                            End If
                        Else
                            AudioControl.LogMulticast.WriteVerbose("ReceiveMulticastCallback - Protocol:{0} {1}->{2} - ignoring", fromHeader.Protocol, fromHeader.SourceIp.ToString, fromHeader.DestinationIp.ToString)
                        End If
                    Case Else
                        Log.General.WriteError("ReceiveMulticastCallback - {0}", errorCode)
                End Select

            Finally
                ' The next receive starts for every outcome, including parse errors and failed
                ' error codes. Once the socket is closed this call fails and the outer Catch
                ' handles it.
                BeginReceive()
            End Try

        Catch ex2 As ObjectDisposedException
        Catch ex As Exception
            If Log.Instance IsNot Nothing Then Log.General.WriteError(ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Closing makes the pending receive end with ObjectDisposedException, which the callback
    ''' swallows. The field is cleared so repeated calls do nothing.
    ''' </summary>
    Public Sub CleanUp()
        Try
            If _MulticastUdp IsNot Nothing Then
                _MulticastUdp.Close()
                _MulticastUdp = Nothing
            End If
        Catch ex As Exception
            If Log.Instance IsNot Nothing Then Audio.AudioControl.Log.WriteError(ex.ToString)
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("MulticastRTPIn")
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If

        End If
        ' CleanUp runs only on the first disposing call.
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class

''' <summary>
''' Parses an IPv4 header and its payload from a raw buffer into read-only fields. Multi-byte fields
''' are big-endian on the wire, so each is copied to a temp array and reversed before BitConverter
''' reads it, which gives the right value on a little-endian host.
''' </summary>
Public Class TcpHeader

    Public ReadOnly Version As Byte
    Public ReadOnly HeaderLength As UInt16
    Public ReadOnly DifferentiatedServices As Byte 'RFC2474  
    Public ReadOnly TotalLength As UInt16
    Public ReadOnly Identification As Byte() = New Byte(1) {}
    Public ReadOnly Reserved As Boolean
    Public ReadOnly DontFragment As Boolean
    Public ReadOnly MoreFragments As Boolean
    Public ReadOnly FragmentOffset As UInt16
    Public ReadOnly TTL As Byte
    Public ReadOnly Protocol As Net.Sockets.ProtocolType
    Public ReadOnly HeaderChecksum As UInt16
    Public ReadOnly SourceIp As System.Net.IPAddress
    Public ReadOnly DestinationIp As System.Net.IPAddress
    Public ReadOnly Options As Byte()

    Public ReadOnly Data As Byte()

    Public Sub New(ByVal ipData As Byte())

        ' At least the 20-byte minimum header must be present before any of the fixed-offset
        ' reads.
        If ipData Is Nothing OrElse ipData.Length < 20 Then
            Throw New ArgumentException("IP header is truncated", "ipData")
        End If

        ' Takes the high nibble of byte 0: for 0x45, And 240 gives 64, and 64 divided by 16 gives
        ' version 4.
        Me.Version = (ipData(0) And 240) / 16
        'The 4 least significant bits of the first byte of the datagram contain the header length
        Me.HeaderLength = CType(ipData(0) And 15, Byte) * 4

        'The second byte of the datagram is Differentiated Services, Services=6 bits, ECN=2 bits. Currently unused
        Me.DifferentiatedServices = ipData(1)

        'Total Length / may not be atomic
        Dim tmp As Byte() = New Byte(1) {}
        Array.Copy(ipData, 2, tmp, 0, 2)
        Array.Reverse(tmp)
        ' Example: bytes 0x00 0x3C reversed to 0x3C 0x00 read as 60.
        Me.TotalLength = BitConverter.ToUInt16(tmp, 0)

        ' These checks run after both lengths are read. A total length smaller than the header
        ' length passes and just leaves Data as Nothing.
        If Me.HeaderLength < 20 OrElse Me.HeaderLength > ipData.Length Then
            Throw New ArgumentException("IP header length is out of range", "ipData")
        End If
        If Me.TotalLength > ipData.Length Then
            Throw New ArgumentException("IP total length exceeds the received data", "ipData")
        End If

        'Identification / may not be atomic
        Array.Copy(ipData, 4, Me.Identification, 0, 2)
        ' Identification is kept as the two bytes reversed and is not converted to a number.
        Array.Reverse(Me.Identification)

        'Reserved is the first bit of IP Flags, it should always be false, but we won't check that here!
        Me.Reserved = (ipData(6) And 128) = 128
        'DF Flag, second bit of the flags
        Me.DontFragment = (ipData(6) And 64) = 64
        'MF Flag. Third bit of the flags
        Me.MoreFragments = (ipData(6) And 32) = 32

        'Fragment offset / may not be atomic, bits across byte boundary
        Dim fragTemp As Byte() = New Byte(1) {}
        ' Bytes 6 and 7 hold 3 flag bits and a 13-bit offset. For example, 0x40 0x00 sets
        ' DontFragment and gives offset 0; the offset is stored as the raw field value.
        Array.Copy(ipData, 6, fragTemp, 0, 2)
        'Cut off the most significant 3 bits from the 16-bit short
        fragTemp(0) = CType(fragTemp(0) And 31, Byte)
        'Convert to little-endian
        Array.Reverse(fragTemp)
        Me.FragmentOffset = BitConverter.ToUInt16(fragTemp, 0)

        Me.TTL = ipData(8)

        ' The protocol number is cast straight to ProtocolType; the receive callback compares it
        ' with Udp, value 17.
        Me.Protocol = ipData(9)

        'Checksum only takes account of this IP packet header
        Dim checkTmp As Byte() = New Byte(1) {}
        Array.Copy(ipData, 10, checkTmp, 0, 2)
        'Convert to little-endian
        Array.Reverse(checkTmp)
        Me.HeaderChecksum = BitConverter.ToUInt16(checkTmp, 0)

        'Source and Destination Ips
        Dim addrTmp As Byte() = New Byte(3) {}
        Dim dstTmp As Byte() = New Byte(3) {}
        Array.Copy(ipData, 12, addrTmp, 0, 4)
        Array.Copy(ipData, 16, dstTmp, 0, 4)
        ' Four-byte arrays produce IPv4 addresses. The destination is the key MulticastRTPIn uses
        ' to find a listener.
        Me.SourceIp = New System.Net.IPAddress(addrTmp)
        Me.DestinationIp = New System.Net.IPAddress(dstTmp)

        'Options (if any exist so header is longer than 20 bytes)

        If Me.HeaderLength > 20 Then
            'IHL more than 5 so we have options
            ReDim Me.Options(Me.HeaderLength - 20 - 1)
            ' Options are bytes 20 up to HeaderLength, so a 24-byte header gives 4 option bytes.
            ' Options stays Nothing when the header is 20 bytes.
            Array.Copy(ipData, 20, Me.Options, 0, Me.HeaderLength - 20)
        End If


        'Finally the payload its self, we wont use the destination address or port or do any q-ing, this will be done when it is passed to the parent socket
        If Me.TotalLength > Me.HeaderLength Then
            ' The payload runs from HeaderLength to TotalLength, so bytes past TotalLength are
            ' ignored: 60 total minus a 20-byte header gives 40 bytes.
            ReDim Me.Data(Me.TotalLength - Me.HeaderLength - 1)
            Array.Copy(ipData, Me.HeaderLength, Me.Data, 0, Me.TotalLength - Me.HeaderLength)
        End If

    End Sub

End Class

''' <summary>
''' Parses the 8-byte UDP header and the payload length it declares from the bytes that followed the
''' IP header.
''' </summary>
Public Class UdpHeader

    Public ReadOnly SourcePortNumber As UInt16
    Public ReadOnly DestinationPortNumber As UInt16
    Public ReadOnly Length As UInt16
    Public ReadOnly CheckSum As UInt16
    Public ReadOnly Data As Byte()

    Public Sub New(ByVal udpData As Byte())
        ' Nothing or fewer than 8 bytes throws, which covers an IP packet with no payload.
        If udpData Is Nothing OrElse udpData.Length < 8 Then
            Throw New ArgumentException("UDP header is truncated", "udpData")
        End If

        'Source port, decimal 0 - 65535
        Dim tmp As Byte() = New Byte(1) {}
        Array.Copy(udpData, 0, tmp, 0, 2)
        Array.Reverse(tmp)
        ' Example: bytes 0x13 0x8C read as 5004, the port MulticastRTPIn accepts.
        Me.SourcePortNumber = BitConverter.ToUInt16(tmp, 0)

        'Destination port, decimal 0 - 65535
        Array.Copy(udpData, 2, tmp, 0, 2)
        Array.Reverse(tmp)
        Me.DestinationPortNumber = BitConverter.ToUInt16(tmp, 0)

        'Length of UDP header and data
        Array.Copy(udpData, 4, tmp, 0, 2)
        Array.Reverse(tmp)
        ' Length counts the 8 header bytes plus the data.
        Me.Length = BitConverter.ToUInt16(tmp, 0)

        ' Only lengths beyond the received bytes are rejected. A Length of 8 or less, including 0,
        ' leaves Data as Nothing.
        If Me.Length > udpData.Length Then
            Throw New ArgumentException("UDP length exceeds the received data", "udpData")
        End If

        'Used for error checking the header, optional so may be 0 in some implementations
        Array.Copy(udpData, 6, tmp, 0, 2)
        Array.Reverse(tmp)
        ' The checksum is read but not verified here.
        Me.CheckSum = BitConverter.ToUInt16(tmp, 0)

        If Me.Length > 8 Then
            ReDim Me.Data(Me.Length - 8 - 1)
            ' Example: a Length of 40 copies 32 bytes from offset 8, and any bytes past Length are
            ' dropped.
            Array.Copy(udpData, 8, Me.Data, 0, Me.Length - 8)
        End If

    End Sub

End Class
