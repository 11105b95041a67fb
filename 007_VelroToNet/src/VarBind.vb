Imports System.IO

''' <summary>
''' One SNMP variable binding: an OID that must start 1.3, plus a value that SNMPPacket encodes
''' and decodes.
''' </summary>
Public Class VarBind
    Private _name As UInteger()
    ''' <summary>
    ''' The identifying name of the Varbind
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Name() As UInteger()
        Get
            Return _name
        End Get
    End Property

    Private _value As Object
    ''' <summary>
    ''' The value inside the Varbind
    ''' </summary>
    Public ReadOnly Property Value() As Object
        Get
            Return _value
        End Get
    End Property

    Private asntype As SNMPPacket.ASN1Type

    Public Sub New(ByVal name As UInteger(), ByVal value As Object)
        ' Names need at least two parts. ToBytes folds these first two into the single byte
        ' 43.
        If name(0) <> 1 Then Throw New NotSupportedException("First OID part must be 1")
        If name(1) <> 3 Then Throw New NotSupportedException("Second OID part must be 3")
        Me._name = name
        Me._value = value
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal bin As BinaryReader)
        ' first make sure this is a varbind
        If bin.ReadByte() <> 48 Then Throw New ArgumentOutOfRangeException("VarBind sequence not found")

        Dim name As UInteger()
        Dim length As Integer

        Dim readByte As Integer = bin.ReadByte()
        ' The sequence length is read only to move past it; it does not limit what is read
        ' after it.
        SNMPPacket.DecodeSequenceLength(readByte, length, bin)

        ' next make sure this is an OID
        If bin.ReadByte() <> 6 Then Throw New ArgumentOutOfRangeException("VarBind object identifier not found")
        Dim oidlen As Integer = bin.ReadByte()

        SNMPPacket.DecodeSequenceLength(oidlen, length, bin)

        Dim asnoid As Byte() = bin.ReadBytes(oidlen)

        ' convert the byte list into a usable UInt32() list
        name = DecodeOID(asnoid)

        ' BER packs the first two arcs as 40 × 1 + 3 = 43.
        If name(0) <> 43 Then Throw New ArgumentOutOfRangeException("VarBind object identifier invalid")

        ' Widen by one and shift right to split 43 back into 1 and 3, e.g. {43, 6, 1} becomes
        ' {1, 3, 6, 1}.
        ReDim Preserve name(name.Length)
        Array.Copy(name, 1, name, 2, name.Length - 2)
        name(0) = 1
        name(1) = 3

        Me._name = name
        Me._value = SNMPPacket.ReadASNValue(bin)
    End Sub

    Public Function ToBytes() As Byte()
        ' write this varbind into an array of bytes
        ' then put that into a memory stream
        ' and return the bytes used to make up an actual varbind

        Dim ms As New MemoryStream()
        ' need to set the initial size bytes later later
        Dim br As New BinaryWriter(ms)

        ' this byte used to say that this is a varbind
        br.Write(CByte(48))
        ' Placeholder for the sequence length, written once the content size is known.
        br.Write(CByte(0))
        br.Write(CByte(6))

        Dim oid As UInteger() = New UInteger(Me.Name.Length - 2) {}

        Array.Copy(Me.Name, 2, oid, 1, (Me.Name.Length - 2))

        oid(0) = 43

        Dim data As Byte() = EncodeOID(oid)
        br.Write(CByte(data.Length))
        br.Write(data)

        SNMPPacket.WriteASNValue(br, _value)

        ' Both lengths are single short-form bytes, so the encoded OID and the whole content
        ' must each stay under 128 bytes.
        br.Seek(1, SeekOrigin.Begin)
        br.Write(CByte(ms.Length - 2))

        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Base-128, most significant group first, with 0x80 set on every byte but the last. 300
    ''' gives 0x82 0x2C, and 0 gives one zero byte.
    ''' </summary>
    Private Function EncodeOID(ByVal oid As UInteger()) As Byte()
        Dim result As Byte() = Nothing
        Dim oidSize As Integer

        For Each unit As UInteger In oid
            If unit = 0 Then
                oidSize += 1
                ReDim Preserve result(oidSize - 1)
                result(oidSize - 1) = 0
            Else
                Dim bytes As Byte() = New Byte(16) {}
                Dim length As Integer = 0
                Do While unit > 0
                    length += 1
                    bytes(length - 1) = (unit And &H7F)
                    unit >>= 7
                Loop

                Do While length > 0
                    length -= 1

                    Dim [byte] As Integer = bytes(length)
                    If length > 0 Then
                        [byte] = [byte] Or &H80
                    End If

                    oidSize += 1
                    ReDim Preserve result(oidSize - 1)
                    result(oidSize - 1) = CByte([byte])
                Loop
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reverse of EncodeOID. An empty array throws, because the first byte is read before the
    ''' length is checked.
    ''' </summary>
    Public Shared Function DecodeOID(ByVal b As Byte()) As UInteger()
        Dim i As Integer
        Dim n As UInteger = 0
        Dim oid As New List(Of UInteger)()

        Do
            Dim cur As Byte = 0
            n = 0
            Do
                cur = b(i)
                i += 1
                n = (n << 7) + CUInt(cur And &H7F)
            Loop While ((cur And &H80) <> 0)

            oid.Add(n)
        Loop While i < b.Length
        Return oid.ToArray()
    End Function
End Class
