Imports System.Reflection
Imports System.Web

''' <summary>
''' Gives the test a request context, as the site's pages have, for Server.HtmlEncode/HtmlDecode and
''' the cookies. Under Mono the first request context switches ConfigurationManager to the web
''' configuration for good, which has no web.config here; the tests' App.config is put back.
''' </summary>
Public Module WebContext
    Public Function NewRequest(Optional ByVal query As String = "") As HttpContext
        AppDomain.CurrentDomain.SetData(".appPath", Directory.GetCurrentDirectory())
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/Default.aspx", query), New HttpResponse(New StringWriter()))
        Dim cm As Type = GetType(System.Configuration.ConfigurationManager)
        cm.GetMethod("ChangeConfigurationSystem", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing,
            {Activator.CreateInstance(cm.Assembly.GetType("System.Configuration.ClientConfigurationSystem"), True)})
        Return HttpContext.Current
    End Function
End Module
