Imports System.IO 
Imports VelroTo.Common

Public Class SNMPPacket
    ''' <summary>
    ''' Each member's value is the tag byte that marks that PDU kind on the wire.
    ''' </summary>
    Public Enum SNMPCommand As Byte
        GetRequestPDU = &HA0 'Works
        GetNextRequestPDU = &HA1 'Compiles only
        GetResponsePDU = &HA2
        SetRequestPDU = &HA3
        TrapPDUv1 = &HA4
        TrapPDUv2 = &HA7
        GetBulkRequest = &HA5
        InformRequest = &HA6
    End Enum
    ''' <summary>
    ''' These are tag bytes. ReadASNValue decodes only Null, OctetString, Integer, Gauge,
    ''' ObjectIdentifier, TimeTicks and IPAddress and throws on any other tag. WriteASNValue emits
    ''' only Null, OctetString, Integer and IPAddress.
    ''' </summary>
    Public Enum ASN1Type As Byte
        EndMarker = &H0
        [Boolean] = &H1
        [Integer] = &H2
        OctetString = &H4
        Null = &H5
        ObjectIdentifier = &H6
        UInt32 = &H47
        BitString = &H3
        Sequence = &H30
        Counter32 = &H41
        Counter64 = &H46
        Gauge = &H42
        TimeTicks = &H43
        IPAddress = &H40
        Opaque = &H44
        NetAddress = &H45
    End Enum

    Public ReadOnly Property Community As String
    Public ReadOnly Property Pdu As Pdu


    ''' <summary>
    ''' This builds an outgoing packet, which ToBytes serializes.
    ''' </summary>
    Public Sub New(community As String, pdu As Pdu)
        Me.Community = community
        Me.Pdu = pdu
    End Sub

    ''' <summary>
    ''' Fields are read in a fixed order: sequence tag, sequence length, version, community. The
    ''' same reader then goes to Pdu, which continues at the byte after the community string. It
    ''' throws if the first byte is not the sequence tag or the version is not 0.
    ''' </summary>
    Public Sub New(data As Byte())

        Dim stream = New MemoryStream(data)
        Dim bin = New BinaryReader(stream)
        Dim sequenceHeader = bin.ReadByte
        If sequenceHeader <> &H30 Then Throw New ArgumentOutOfRangeException("Packet sequence not found")
        ' This first length byte is either a short-form length or a long-form marker.
        ' DecodeSequenceLength replaces it with the real body length and reports how many header
        ' bytes come before the body.
        Dim sequenceLen As Integer = bin.ReadByte()
        Dim sequenceAdjustment As Integer
        DecodeSequenceLength(sequenceLen, sequenceAdjustment, bin)
        Log.General.WriteVerbose(BitConverter.ToString(data))

        ' Example: a 200-byte body in long form (30 81 C8) expects 200 + 3 = 203 received bytes. A
        ' mismatch is only logged and parsing goes on.
        If data.Length <> sequenceLen + sequenceAdjustment Then
            Log.General.WriteWarning("SNMP reported packet length {0} differs from received data length {1} ({2})", sequenceLen, data.Length, BitConverter.ToString(data))
        End If

        Dim version = CByte(ReadASNValue(bin))
        If version <> 0 Then Throw New ArgumentOutOfRangeException("Invalid SNMP version")

        Me.Community = CStr(ReadASNValue(bin))
        Me.Pdu = New Pdu(bin)

    End Sub

    ''' <summary>
    ''' After the call, sequenceLength is the body length and adjustment counts the tag byte plus
    ''' every length byte. A first byte below 0x80 is kept as it is, with adjustment 2. For 81 C8
    ''' the length is 200 and the adjustment 3; for 82 01 2C it is 300 and 4. Long forms with bit
    ''' 0x40 set, or with more than two length bytes, throw.
    ''' </summary>
    Public Shared Sub DecodeSequenceLength(ByRef sequenceLength As Integer, ByRef adjustment As Integer, bin As BinaryReader)
        'BER Encoding https://msdn.microsoft.com/en-us/library/windows/desktop/bb648637(v=vs.85).aspx
        If ((sequenceLength And &H80) = &H80) Then 'Bit8 Set?
            If ((sequenceLength And &H40) = &H40) Then 'Bit7 Set?
                'I don't support extended sequence length yet, not that we need it yet.
                Throw New NotImplementedException
            End If
            Select Case (sequenceLength And &H7F)
                Case 1
                    sequenceLength = bin.ReadByte
                    adjustment = 3
                Case 2
                    sequenceLength = GetBigEndianInt16(bin)
                    adjustment = 4
                Case Else
                    'I don't support long form of more than 2 bytes for holding length as I don't even see our messages exceeding 200 bytes.
                    Throw New NotImplementedException
            End Select

        Else
            'Don't need to modify, just 2 bytes is encoded length.
            adjustment = 2
        End If
    End Sub
    ''' <summary>
    ''' Two bytes are read most significant first. Unless the BIGENDIAN constant is True they are
    ''' reversed for BitConverter, so 01 2C gives 300. The result is unsigned, from 0 to 65535.
    ''' </summary>
    Public Shared Function GetBigEndianInt16(bin As BinaryReader) As Integer
        Dim bytes = bin.ReadBytes(2)

#If BIGENDIAN = False Then
        Array.Reverse(bytes)
#End If

        Return BitConverter.ToUInt16(bytes, 0)
    End Function
    Public Shared Function GetMSB(b As Byte) As Byte

        Dim version As Integer = b And &HF
    End Function

#Region "Include lib here so we don't need an extra file"
    ''' <summary>
    ''' A placeholder length byte is written at offset 1 and overwritten once everything else is in
    ''' the stream. It is the total minus the tag and that byte, so a 40-byte message gets 38. Only
    ''' one length byte is ever written, so the body must fit short form.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Dim stream = New MemoryStream()
        Dim bin = New BinaryWriter(stream)
        bin.Write(CByte(SNMPPacket.ASN1Type.Sequence))
        bin.Write(CByte(0)) ' zeroth Length byte (SNMP Length less sequence and this length byte)
        ' A Byte is written as Integer tag, length 1, value 0.
        WriteASNValue(bin, CByte(0)) ' version

        WriteASNValue(bin, Me.Community)
        bin.Write(Me.Pdu.ToBytes())
        ' The seek has to come after all writes, because only then is the length known. ToArray
        ' returns the whole buffer whatever the position.
        stream.Seek(1, SeekOrigin.Begin)

        bin.Write(CByte(stream.Length - 2))
        Return stream.ToArray

    End Function

    ''' <summary>
    ''' Each branch writes tag, length, then value, most significant byte first. Strings go through
    ''' BinaryWriter.Write(String), which prefixes the UTF-8 byte count as a 7-bit encoded length.
    ''' Below 128 bytes that prefix is one byte equal to the count, the same as a short-form length.
    ''' Types not listed throw NotImplementedException.
    ''' </summary>
    Public Shared Sub WriteASNValue(ByRef bin As BinaryWriter, value As Object)
        If value Is Nothing Then
            bin.Write(CByte(ASN1Type.Null))
            bin.Write(CByte(0))
        ElseIf TypeOf value Is String Then
            bin.Write(CByte(ASN1Type.OctetString))
            bin.Write(CStr(value))
        ElseIf TypeOf value Is Integer Then
            bin.Write(CByte(ASN1Type.Integer))
            bin.Write(CByte(4))
            ' HostToNetworkOrder puts the high byte first, so 1 is written as 00 00 00 01. Four
            ' bytes are always used, even for small values.
            bin.Write(System.Net.IPAddress.HostToNetworkOrder(CInt(value)))
        ElseIf TypeOf value Is Short Then
            bin.Write(CByte(ASN1Type.Integer))
            bin.Write(CByte(2))
            bin.Write(System.Net.IPAddress.HostToNetworkOrder(CShort(value)))
        ElseIf TypeOf value Is System.Net.IPAddress Then
            bin.Write(CByte(ASN1Type.IPAddress))
            bin.Write(CByte(4))
            bin.Write(DirectCast(value, System.Net.IPAddress).GetAddressBytes)
        ElseIf TypeOf value Is Byte _
            OrElse TypeOf value Is Pdu.PduErrorStatus _
            OrElse TypeOf value Is SNMPPacket.ASN1Type Then
            'Byte is also used for PduErrorStatus So included here.
            'and some of the class enumerations too.
            bin.Write(CByte(ASN1Type.Integer))
            bin.Write(CByte(1))
            ' CByte turns an enum member into its underlying number, written as a one-byte
            ' Integer.
            bin.Write(CByte(value))
        Else
            Throw New NotImplementedException
        End If
    End Sub
    ''' <summary>
    ''' One tag, length and value are consumed, leaving the reader just past them so calls can be
    ''' chained. The result type follows the tag: Nothing, String, Integer, Double minutes, a raw
    ''' 5-byte array, IPAddress, or whatever VarBind.DecodeOID returns.
    ''' </summary>
    Public Shared Function ReadASNValue(ByRef bin As BinaryReader) As Object
        Dim asnType = CType(bin.ReadByte(), ASN1Type)

        Select Case asnType
            Case ASN1Type.Null
                ' The length byte is consumed but not checked, so the reader stays aligned only
                ' when it is 0.
                Dim length = bin.ReadByte()
                Return Nothing

            Case ASN1Type.OctetString
                Try
                    Dim length As Integer = bin.ReadByte(), adjustment As Integer
                    ' Long-form string lengths are decoded here too; the adjustment is not needed.
                    DecodeSequenceLength(length, adjustment, bin)
                    Dim chars = Text.Encoding.UTF8.GetChars(bin.ReadBytes(length))
                    Return New String(chars)
                Catch ex As Exception
                    Log.General.WriteError(ex.ToString)
                    Throw
                End Try

            Case ASN1Type.Integer, ASN1Type.Gauge
                Dim length = bin.ReadByte()
                ' ReadInt32 reads little-endian, and NetworkToHostOrder swaps it into a signed
                ' big-endian value, so FF FF FF FF gives -1.
                If length = 4 Then Return System.Net.IPAddress.NetworkToHostOrder(bin.ReadInt32)
                If length = 3 Then
                    Dim bytes = bin.ReadBytes(3)
                    ' Shorter lengths are read as unsigned: 01 00 00 gives 65536, and a 2-byte FF
                    ' FF gives 65535.
                    Dim vb3 = 65536 * bytes(0) + 256 * bytes(1) + bytes(2)
                    Return vb3
                End If
                If length = 2 Then
                    Dim bytes = bin.ReadBytes(2)
                    Dim vb2 As Integer = (CInt(bytes(0)) << 8) Or (bytes(1))
                    Return vb2
                End If
                If length = 1 Then
                    Dim vb1 As Integer = bin.ReadByte
                    Return vb1
                End If
                Throw New NotImplementedException

            Case ASN1Type.ObjectIdentifier
                Dim length = bin.ReadByte()
                Dim bytes = bin.ReadBytes(CInt(length))
                ' An OID of one byte or none is rejected.
                If bytes.Length > 1 Then Return VarBind.DecodeOID(bytes)
                Throw New NotSupportedException("Invalid OID Length")

            Case ASN1Type.TimeTicks
                Dim length = bin.ReadByte()
                ' Five-byte tick values are returned raw, without conversion.
                If length = 5 Then Return bin.ReadBytes(5)
                ' Time ticks count hundredths of a second; the value is returned in minutes.
                If length = 4 Then
                    ' The mask keeps values with the top bit set positive. For example, 6000 ticks
                    ' become 60 seconds, which is 1.0 minute.
                    Dim vb4 As Long = System.Net.IPAddress.NetworkToHostOrder(bin.ReadInt32) And &HFFFFFFFFL
                    Dim t4 = TimeSpan.FromSeconds(vb4 / 100)
                    Return t4.TotalMinutes
                End If
                If length = 3 Then
                    Dim bytes = bin.ReadBytes(3)
                    Dim vb3 = 65536 * bytes(0) + 256 * bytes(1) + bytes(2)
                    Dim t3 = TimeSpan.FromSeconds(vb3 / 100)
                    Return t3.TotalMinutes ' (From Days to Milliseconds)
                End If
                If length = 2 Then
                    Dim bytes = bin.ReadBytes(2)
                    Dim vb2 As Integer = (CInt(bytes(0)) << 8) Or (bytes(1))
                    Dim t2 = TimeSpan.FromSeconds(vb2 / 100)
                    Return t2.TotalMinutes
                End If
                If length = 1 Then
                    Dim vb1 As Integer = bin.ReadByte
                    Dim t = TimeSpan.FromSeconds(vb1 / 100)
                    Return t.TotalMinutes
                End If
                Throw New NotSupportedException("Invalid timeticks length")

            Case ASN1Type.IPAddress
                Dim length = bin.ReadByte()
                ' Only four-byte IPv4 values are accepted.
                If length = 4 Then Return New System.Net.IPAddress(bin.ReadBytes(4))
                Throw New NotSupportedException("Invalid IP Address")

            Case Else
                Throw New NotImplementedException(asnType.ToString)

        End Select

    End Function

#End Region

    Shared Function ToUid(uidStr As String) As UInt32()
        'ParseUID
        Dim uidStrS = uidStr.Split(CChar("."))
        Dim uida As New List(Of UInt32)
        For Each s In uidStrS
            If String.IsNullOrEmpty(s) = False Then uida.Add(UInt32.Parse(s))
        Next
        Return uida.ToArray
    End Function
    ''' <summary>
    ''' This is the inverse of ToUid, with a leading dot: {1,3,6,1} gives ".1.3.6.1" and an empty
    ''' array gives an empty string.
    ''' </summary>
    Shared Function FromUid(uid As UInt32()) As String
        Dim sb As New System.Text.StringBuilder
        For Each i In uid
            sb.AppendFormat(".{0}", i)
        Next
        Return sb.ToString
    End Function

End Class
