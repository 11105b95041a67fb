''' <summary>
'''   Contains the event data when a <see cref="LogLineEventHandler"/> event is raised
''' </summary>
Public Class LogLineEventArgs
    Inherits EventArgs

    Private _level As TraceLevel
    Private _text As String

    Public Sub New(ByVal text As String, ByVal level As TraceLevel)
        MyBase.New()
        _level = level
        _text = text
    End Sub

    ''' <summary>
    '''   Gets the log level of the line
    ''' </summary>
    ''' <value>A <see cref="Tracelevel"/> value</value>
    Public ReadOnly Property Level() As TraceLevel
        Get
            Return _level
        End Get
    End Property

    ''' <summary>
    '''   Gets the text of the log line
    ''' </summary>
    Public ReadOnly Property Text() As String
        Get
            Return _text
        End Get
    End Property
End Class
