''' <summary>
''' Builds an in-dialog UPDATE request from the dialog's next sequence number, placing the given Via
''' before all other headers.
''' </summary>
Public Class SIPUpdateRequest
    Inherits SIPInDialogRequest

    Public Sub New(ByVal dialog As SIPDialog, ByVal contact As SIPContactHeader, ByVal via As SIPViaHeader)
        MyBase.New(SIPRequest.RequestMethod.Update, dialog, _
                   contact, dialog.GetNextSequenceNumber)
        Headers.Insert(0, via)
    End Sub
End Class
