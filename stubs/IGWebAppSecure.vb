' Stand-in for the portal's sign-in (IGWebAppSecure; not rebuilt here). A request that carries a
' LoginID cookie of a login that the database stand-in knows is signed in as that login.

Namespace IGWebAppSecure

    Public Module Main

        Public Function GetCurrentLoginID() As Integer
            Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies("LoginID")
            Dim loginID As Integer
            If cookie Is Nothing OrElse Not Integer.TryParse(cookie.Value, loginID) Then Return 0
            Return loginID
        End Function

        Public Function GetCurrentPersonID() As Integer
            Return SqlServerStandIn.HRDatabase.PersonOfLogin(GetCurrentLoginID())
        End Function

    End Module

    ' Registered in web.config: marks a signed-in request for the handlers.
    Public Class SignInModule
        Implements IHttpModule

        Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
            AddHandler app.PostAcquireRequestState, AddressOf SignIn
        End Sub

        Private Sub SignIn(ByVal sender As Object, ByVal e As EventArgs)
            Dim context As HttpContext = CType(sender, HttpApplication).Context
            If GetCurrentPersonID() = 0 Then Return
            context.Items("WebPartID") = "HR"
            If context.Session IsNot Nothing Then context.Session("RecipientString") = "1 = 1"
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

End Namespace
