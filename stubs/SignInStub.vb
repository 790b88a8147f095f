' STAND-IN for the hospital system's sign-in, which is not part of this project: it asks for a user code,
' keeps it in Session("UserCode") as the pages expect, and returns to the page that sent the visitor here.
' It checks no password and knows no users. Mapped at /Login.aspx in src/web.config.
Public Class SignInStub
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim returnUrl As String = If(context.Request("ReturnUrl"), "/")
        Dim userCode As String = context.Request.Form("UserCode")
        If context.Request.HttpMethod = "POST" AndAlso Not String.IsNullOrWhiteSpace(userCode) Then
            context.Session("UserCode") = userCode.Trim()
            context.Response.Redirect(returnUrl)
            Return
        End If
        context.Response.ContentType = "text/html"
        context.Response.Write("<!DOCTYPE html><html><head><title>Sign in</title></head><body>" &
            "<form method=""post"" action=""/Login.aspx?ReturnUrl=" & HttpUtility.HtmlAttributeEncode(HttpUtility.UrlEncode(returnUrl)) & """>" &
            "<label>User code <input name=""UserCode"" autofocus></label> <button type=""submit"">Sign in</button></form></body></html>")
    End Sub
End Class
