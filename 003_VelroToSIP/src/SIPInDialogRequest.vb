''' <summary>
''' Base class of the requests sent inside an established dialog.
''' </summary>
Public MustInherit Class SIPInDialogRequest
    Inherits SIPRequest

    Public Sub New(ByVal method As SIPRequest.RequestMethod, ByVal requestUri As Uri)
        MyBase.New(method, requestUri)
    End Sub

    Public Sub New(ByVal method As SIPRequest.RequestMethod, ByVal dialog As SIPDialog, ByVal contact As SIPContactHeader, ByVal sequenceNumber As Integer)
        MyBase.New(method, GetRequestUri(dialog), dialog, contact, sequenceNumber)
        ' Route headers go after the headers the base constructor builds from the dialog, using
        ' the same strict-router rule that GetRequestUri applies.
        Headers.AddRange(GetRouteHeaders(dialog.Routes, dialog.TargetUri))
    End Sub

    Public Shared Function GetRouteHeaders(ByVal routes As List(Of SIPHeader), ByVal targetUri As Uri) As List(Of SIPHeader)
        Dim result As New List(Of SIPHeader)
        Dim strictRouter As Boolean
        Dim index As Integer
        If routes IsNot Nothing Then
            ' Each entry is cast to SIPRouteHeader. A first route without loose routing is dropped
            ' here because GetRequestUri puts its URI in the Request-URI, and the dialog's target
            ' URI is then appended as the last Route.
            For Each route As SIPRouteHeader In routes
                If index = 0 AndAlso Not route.IsLooseRouter Then
                    strictRouter = True
                Else
                    result.Add(New SIPRouteHeader("Route", route.Value))
                End If
                index += 1
            Next
            If strictRouter Then
                result.Add(New SIPRouteHeader("Route", targetUri))
            End If
        End If
        Return result
    End Function

    Public Shared Function GetRequestUri(ByVal dialog As SIPDialog) As Uri
        Dim routes As List(Of SIPHeader) = dialog.Routes
        ' With routes [R1 strict, R2] the request is sent to R1's URI and carries Route R2
        ' followed by the target; with an empty, Nothing or loose first route the target URI is
        ' used.
        If routes IsNot Nothing AndAlso routes.Count > 0 Then
            Dim firstRoute As SIPRouteHeader = Nothing
            For Each route As SIPRouteHeader In routes
                firstRoute = route
                Exit For
            Next
            If firstRoute IsNot Nothing AndAlso Not firstRoute.IsLooseRouter Then
                Return firstRoute.Uri
            End If
            Return dialog.TargetUri
        End If
        Return dialog.TargetUri
    End Function
End Class
