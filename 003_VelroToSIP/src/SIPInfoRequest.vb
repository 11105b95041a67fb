''' <summary>
''' Builds an in-dialog INFO request that carries one DTMF key in an application/dtmf-relay body
''' with a fixed 400 duration, placing the given Via first among the headers.
''' </summary>
Public Class SIPInfoRequest
    Inherits SIPInDialogRequest

    Public Sub New(ByVal dialog As SIPDialog, ByVal contact As SIPContactHeader, via As SIPViaHeader, ByVal DTMFKey As String)
        MyBase.New(RequestMethod.Info, dialog, contact, dialog.GetNextSequenceNumber())
        Headers.Insert(0, via)
        ContentType = "application/dtmf-relay"
        Body = String.Format("Signal={0}{1}Duration=400", DTMFKey, Environment.NewLine)
    End Sub
End Class
