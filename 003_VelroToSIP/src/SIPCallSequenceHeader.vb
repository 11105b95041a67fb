''' <summary>
''' The CSeq header: a sequence number and the method it counts, for example "2 INVITE".
''' </summary>
Public Class SIPCallSequenceHeader
    Inherits SIPHeader

    Private _Sequence As Integer
    Private _Method As SIPRequest.RequestMethod

    Public Sub New(ByVal sequence As Integer, ByVal method As SIPRequest.RequestMethod)
        MyBase.New("CSeq", String.Format("{0} {1}", sequence, SIPRequest.MethodName(method)))
    End Sub

    Public Sub New(ByVal headerValue As String)
        MyBase.New("CSeq", headerValue)
    End Sub

    Public ReadOnly Property Sequence() As Integer
        Get
            Return _Sequence
        End Get
    End Property

    Public ReadOnly Property Method() As SIPRequest.RequestMethod
        Get
            Return _Method
        End Get
    End Property

    ''' <summary>
    ''' The text is rebuilt from the parsed number and method on every read, so what goes out
    ''' follows _Sequence and _Method, not the string last assigned.
    ''' </summary>
    Public Overrides Property Value() As String
        Get
            Return String.Format("{0} {1}", _Sequence, SIPRequest.MethodName(_Method))
        End Get
        Set(ByVal value As String)
            ' Empty entries are dropped, so "2  INVITE" parses as 2 and INVITE. Fewer than two
            ' parts throw IndexOutOfRangeException, and a non-numeric first part throws
            ' InvalidCastException from CInt.
            Dim parts As String() = value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            _Sequence = CInt(parts(0))
            _Method = SIPRequest.ParseMethod(parts(1))
        End Set
    End Property
End Class
