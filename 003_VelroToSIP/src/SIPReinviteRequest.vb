''' <summary>
''' Builds a re-INVITE inside an existing dialog, taking the dialog's next CSeq and placing the
''' given Via first.
''' </summary>
Public Class SIPReinviteRequest
    Inherits SIPInDialogRequest
    Public Sub New(ByVal dialog As SIPDialog, ByVal contact As SIPContactHeader, via As SIPViaHeader)
        MyBase.New(RequestMethod.Invite, dialog, contact, dialog.GetNextSequenceNumber())
        Headers.Insert(0, via)
    End Sub

End Class
