' Stand-in for the sign-in of the larger program, which is not part of this project. It takes a user
' name and a hospital code, stores them as Session("UserName") and Session("HoCode"), and goes back
' to the address it was given (ReturnUrl). web.config maps it and names it in the setting SignInUrl.

Public Class SignInStandIn
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal Context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim ReturnUrl As String = Context.Request("ReturnUrl")
        If Context.Request.HttpMethod = "POST" Then
            Context.Session("UserName") = Context.Request.Form("UserName")
            Context.Session("HoCode") = Context.Request.Form("HoCode")
            Context.Response.Redirect(If(String.IsNullOrEmpty(ReturnUrl), "/", ReturnUrl), False)
            Return
        End If
        Context.Response.ContentType = "text/html"
        Context.Response.Write("<!DOCTYPE html><html><head><title>Sign in</title></head><body><form method=""post"">" & _
                               "<input type=""hidden"" name=""ReturnUrl"" value=""" & HttpUtility.HtmlAttributeEncode(ReturnUrl) & """ />" & _
                               "<p>User name <input name=""UserName"" /></p><p>Hospital code <input name=""HoCode"" /></p>" & _
                               "<p><input type=""submit"" value=""Sign in"" /></p></form></body></html>")
    End Sub
End Class
