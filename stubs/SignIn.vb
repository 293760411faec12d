' Stand-in for the larger program's sign-in service, registered in Web.config: signin.aspx?UserName=...&ReturnUrl=...
' signs the user in with a forms-authentication cookie (no password is asked) and sends them on; logout.aspx signs out.
Public Class SignInStandIn
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        If context.Request.Path.EndsWith("logout.aspx", StringComparison.OrdinalIgnoreCase) Then
            FormsAuthentication.SignOut()
            context.Response.Write("Signed out.")
        Else
            FormsAuthentication.SetAuthCookie(context.Request.QueryString("UserName"), False)
            If context.Request.QueryString("ReturnUrl") Is Nothing Then
                context.Response.Write("Signed in.")
            Else
                context.Response.Redirect(context.Request.QueryString("ReturnUrl"))
            End If
        End If
    End Sub
End Class
