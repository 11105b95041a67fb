Imports System.Net

''' <summary>
''' An ACK: for a final error response to an INVITE it belongs to the INVITE's transaction; for
''' a 2xx it is a request of its own inside the dialog.
''' </summary>
Public Class SIPAckRequest
    Inherits SIPRequest

    Public Sub New(ByVal requestUri As Uri)
        MyBase.New(RequestMethod.Ack, requestUri)
    End Sub

    ''' <summary>The ACK for a non-2xx final response: the INVITE's Via, Routes, From and Call-ID, the response's To.</summary>
    Public Sub New(ByVal invite As SIPRequest, ByVal response As SIPResponse)
        MyBase.New(RequestMethod.Ack, invite.RequestUri)
        Headers.Add(invite.FirstVia)
        Headers.Add(New SIPStandardHeader("Max-Forwards", CStr(SIPHeader.MAX_FORWARDS)))
        Headers.AddRange(invite.RouteHeaders)
        Headers.Add(invite.FromHeader)
        Headers.Add(response.ToHeader)
        Headers.Add(invite.CallIdHeader)
        Headers.Add(New SIPCallSequenceHeader(invite.CSeqHeader.Sequence, RequestMethod.Ack))
    End Sub

    ''' <summary>The ACK for a 2xx: to the dialog's target along its route set, with a new branch and the INVITE's CSeq number.</summary>
    Public Sub New(ByVal dialog As SIPDialog, ByVal response As SIPResponse, ByVal contact As SIPContactHeader, ByVal protocol As SIPTransport.TransportProtocol,
                   ByVal viaEp As IPEndPoint, ByVal rport As Boolean)
        MyBase.New(RequestMethod.Ack, SIPInDialogRequest.GetRequestUri(dialog), dialog, contact, response.CSeqHeader.Sequence)
        Headers.Insert(0, If(rport, New SIPViaHeader(protocol, viaEp, NewId(), "rport"), New SIPViaHeader(protocol, viaEp, NewId())))
        Headers.AddRange(SIPInDialogRequest.GetRouteHeaders(dialog.Routes, dialog.TargetUri))
    End Sub
End Class
