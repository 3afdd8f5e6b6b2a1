Imports System.Web

''' <summary>
''' Gives the test a request context, as the site's pages have, for Server.HtmlEncode/HtmlDecode and
''' the cookies.
''' </summary>
Public Module WebContext
    Public Function NewRequest(Optional ByVal query As String = "") As HttpContext
        AppDomain.CurrentDomain.SetData(".appPath", Directory.GetCurrentDirectory())
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/Default.aspx", query), New HttpResponse(New StringWriter()))
        Return HttpContext.Current
    End Function
End Module
