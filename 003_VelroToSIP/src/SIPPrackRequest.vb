''' <summary>
''' Represents a SIP PRACK request.
''' </summary>
Public Class SIPPrackRequest
    Inherits SIPRequest

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal requestUri As Uri)
        MyBase.New(RequestMethod.Prack, requestUri)
    End Sub

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal originalRequest As SIPRequest, ByVal response As SIPResponse)
        ' Via, first Route, From and Call-ID come from the original request and To comes from the
        ' response, which carries the remote tag; CSeq is the original number plus one.
        MyBase.New(RequestMethod.Prack, originalRequest.RequestUri)
        Headers.Add(originalRequest.FirstVia)
        ' FirstRouteHeader may be Nothing; GetMessage skips Nothing entries when rendering.
        Headers.Add(originalRequest.FirstRouteHeader)
        Headers.Add(response.ToHeader)
        Headers.Add(originalRequest.FromHeader)
        Headers.Add(originalRequest.CallIdHeader)
        Headers.Add(New SIPCallSequenceHeader(originalRequest.CSeqHeader.Sequence + 1, RequestMethod.Prack))
    End Sub

    Public Sub New(ByVal session As SIPSession, transaction As SIPTransaction, response As SIPResponse)
        MyBase.New(RequestMethod.Prack, transaction.Request.RequestUri)
        Headers.Add(transaction.Request.FirstVia)
        ' For an INVITE whose response carries Record-Route, the route set built below takes the
        ' place of the original first Route.
        If Not TypeOf transaction.Request Is SIPInviteRequest OrElse response.RecordRouteHeaders.Count = 0 Then
            Headers.Add(transaction.Request.FirstRouteHeader)
        End If
        Headers.Add(response.ToHeader)
        Headers.Add(transaction.Request.FromHeader)
        Headers.Add(transaction.Request.CallIdHeader)
        If TypeOf transaction.Request Is SIPInviteRequest Then
            Dim recordRoutes = response.RecordRouteHeaders
            ' GetHeaders returns a new list, so reversing it leaves the response intact; the
            ' reversed Record-Route order is the calling side's route set, and GetRouteHeaders
            ' applies the strict-router rule with the original Request-URI as target.
            recordRoutes.Reverse()
            Headers.AddRange(SIPInDialogRequest.GetRouteHeaders(recordRoutes, transaction.Request.RequestUri))

        End If
        Headers.Add(New SIPStandardHeader("Max-Forwards", CStr(SIPHeader.MAX_FORWARDS)))
        ' CSeq comes from the first dialog's counter, so building this request also advances that
        ' counter.
        Headers.Add(New SIPCallSequenceHeader(session.Dialogs(0).GetNextSequenceNumber(), RequestMethod.Prack))
    End Sub
End Class
