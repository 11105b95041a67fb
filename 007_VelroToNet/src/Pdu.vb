Imports System.IO

''' <summary>
''' An SNMP v1 protocol data unit: the command, request id, error status and index, and the
''' variable bindings. Lengths use the short BER form, as in SNMPPacket and VarBind.
''' </summary>
Public Class Pdu
    Public Enum PduErrorStatus As Byte
        noError = 0
        tooBig = 1
        noSuchName = 2
        badValue = 3
        [readOnly] = 4
        genErr = 5
    End Enum

    Public ReadOnly Property Type As SNMPPacket.SNMPCommand
    Public ReadOnly Property Id As Integer
    Public ReadOnly Property ErrorStatus As PduErrorStatus
    Public ReadOnly Property ErrorIndex As Integer
    Public ReadOnly Property Vars As VarBind()

    ''' <summary>
    ''' A PDU built for sending keeps ErrorStatus and ErrorIndex at their defaults of noError and 0.
    ''' </summary>
    Public Sub New(ByVal type As SNMPPacket.SNMPCommand, ByVal id As Integer, ByVal ParamArray vars As VarBind())
        Me.Type = type
        Me.Id = id
        Me.Vars = vars
    End Sub

    Public Sub New(ByVal bin As BinaryReader)
        ' The first byte is the PDU tag, read as the command.
        Type = CType(bin.ReadByte(), SNMPPacket.SNMPCommand)
        Dim length As Integer = bin.ReadByte()
        Dim adjustment As Integer
        SNMPPacket.DecodeSequenceLength(length, adjustment, bin)

        ' Request id, error status and error index follow in that order, each as an ASN.1 value.
        Id = CInt(SNMPPacket.ReadASNValue(bin))
        ErrorStatus = CType(SNMPPacket.ReadASNValue(bin), PduErrorStatus)
        ErrorIndex = CInt(SNMPPacket.ReadASNValue(bin))

        ' The variable bindings must open with a SEQUENCE tag, or the read is rejected.
        If bin.ReadByte() <> SNMPPacket.ASN1Type.Sequence Then Throw New ArgumentOutOfRangeException("Varbind list not found")
        Dim listLength As Integer = bin.ReadByte()
        SNMPPacket.DecodeSequenceLength(listLength, adjustment, bin)
        ' Each VarBind reads its own bytes, and the loop ends when the reader reaches the end of
        ' the list.
        Dim listEnd As Long = bin.BaseStream.Position + listLength
        Dim list As New List(Of VarBind)
        While bin.BaseStream.Position < listEnd
            list.Add(New VarBind(bin))
        End While
        Vars = list.ToArray()
    End Sub

    Public Function ToBytes() As Byte()
        Dim stream As New MemoryStream()
        Dim bin As New BinaryWriter(stream)
        bin.Write(CByte(Type))
        ' The tag is followed by one placeholder length byte, which is patched once the content is
        ' written.
        bin.Write(CByte(0)) ' Length, written once the content size is known
        SNMPPacket.WriteASNValue(bin, Id)
        SNMPPacket.WriteASNValue(bin, ErrorStatus)
        ' ErrorIndex is written as one byte, so CByte throws for a value above 255.
        SNMPPacket.WriteASNValue(bin, CByte(ErrorIndex))

        Dim list As Byte() = Vars.SelectMany(Function(v) v.ToBytes()).ToArray()
        bin.Write(CByte(SNMPPacket.ASN1Type.Sequence))
        ' The list length is written as a single byte, so CByte throws for more than 255 bytes of
        ' bindings.
        bin.Write(CByte(list.Length))
        bin.Write(list)

        stream.Seek(1, SeekOrigin.Begin)
        ' The patched length is everything after the tag and length bytes: a 32-byte stream gets
        ' 30.
        bin.Write(CByte(stream.Length - 2))
        Return stream.ToArray()
    End Function
End Class
