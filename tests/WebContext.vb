Imports System.Web

''' <summary>
''' Gives the test a request context, as the site's pages have, for Server.HtmlEncode/HtmlDecode and
''' the cookies. Configs is read first, with no request context: under one, Mono reads the settings
''' from a web.config, which the tests do not have.
''' </summary>
Public Module WebContext
    Public Function NewRequest(Optional ByVal query As String = "") As HttpContext
        HttpContext.Current = Nothing
        Dim siteID As String = Configs.SiteID
        AppDomain.CurrentDomain.SetData(".appPath", Directory.GetCurrentDirectory())
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/Default.aspx", query), New HttpResponse(New StringWriter()))
        Return HttpContext.Current
    End Function
End Module
