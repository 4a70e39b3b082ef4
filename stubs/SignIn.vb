' Stand-in for the product's login, which is not part of this code:
' /SignIn.axd?UserCode=X sets Session("UserCode") = X.
Public Class SignInStub
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Session("UserCode") = context.Request("UserCode")
        context.Response.ContentType = "text/plain"
        context.Response.Write("OK")
    End Sub
End Class
