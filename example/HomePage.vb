''' <summary>
''' The example site's home page: the category menu and the newest articles. ?user=NAME&amp;password=P
''' signs a site user in (kept in session and a cookie; a failure goes to the error log), and
''' ?page=admin asks for a signed-in user first.
''' </summary>
Public Class HomePage
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim util As New Common()
        Dim name As String = context.Request("user")
        If Not String.IsNullOrEmpty(name) Then
            Dim u As New Users With {.UserName = name, .Password = context.Request("password")}
            If u.Login() Then
                util.SetSession("UserName", u.UserName)
                util.SetCookie("UserName", u.UserName)
            Else
                util.lg.WriteLog("Sign-in refused for " & name, "HomePage")
            End If
        End If
        If context.Request("page") = "admin" Then
            util.ValidateLogin(context.Request.RawUrl)
            If context.Response.IsRequestBeingRedirected Then Return
        End If

        Dim categories As New Categories()
        categories.WriteCategory()
        Dim signedIn As String = util.GetSession("UserName")
        If signedIn = "" Then signedIn = util.GetCookie("UserName")
        context.Response.ContentType = "text/html"
        context.Response.Write("<html><head><meta charset=""utf-8"" /><title>" & Configs.WebTitle & "</title></head><body>")
        context.Response.Write("<p class=""user"">" & HttpUtility.HtmlEncode(signedIn) & "</p>")
        context.Response.Write("<div class=""menu"">" & categories.ReadCategory() & "</div>")
        context.Response.Write(New Articles().GetTopStory())
        context.Response.Write("</body></html>")
    End Sub
End Class
