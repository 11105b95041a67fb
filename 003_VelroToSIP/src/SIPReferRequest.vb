''' <summary>
''' Represents a SIP REFER request.
''' </summary>
Public Class SIPReferRequest
    Inherits SIPInDialogRequest

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(requestUri As Uri)
        MyBase.New(RequestMethod.Refer, requestUri)
    End Sub

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(dialog As SIPDialog, contact As SIPContactHeader, via As SIPViaHeader, ByVal referTo As String, referredBy As Uri)
        ' Consumes the dialog's next CSeq number. The Via is inserted ahead of the base
        ' headers.
        MyBase.New(RequestMethod.Refer, dialog, contact, dialog.GetNextSequenceNumber())
        Headers.Insert(0, via)
        Headers.Add(New SIPStandardHeader("Refer-To", String.Format("{0}", referTo)))
        ' Referred-By carries the supplied referrer URI.
        Headers.Add(New SIPContactHeader("Referred-By", String.Format("<{0}>", referredBy)))
        Headers.Add(New SIPStandardHeader("Supported", "replaces"))
    End Sub
End Class
