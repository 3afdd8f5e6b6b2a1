Imports System.Data.SqlClient
Imports System.Net

''' <summary>
''' Real requests to the example site, which the test command serves with XSP on 127.0.0.1:8080.
''' </summary>
Public Class SiteTests
    Private Const Site As String = "http://127.0.0.1:8080/Default.aspx"

    ''' <summary>
    ''' Redirects are not followed, so a 302 comes back to the test with its Location header. The
    ''' shared container keeps any cookies the site sets across calls, and the body is handed out
    ''' through ByRef.
    ''' </summary>
    Private Shared Function Fetch(ByVal url As String, ByVal cookies As CookieContainer, ByRef body As String) As HttpWebResponse
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.AllowAutoRedirect = False
        req.CookieContainer = cookies
        Dim res As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
        Using r As New StreamReader(res.GetResponseStream())
            body = r.ReadToEnd()
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Adds a user straight into the table for the sign-in tests, with the password stored as
    ''' given.
    ''' </summary>
    Private Shared Sub AddSiteUser(ByVal name As String, ByVal password As String)
        Using cn As New SqlConnection(Configs.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand("INSERT INTO Melnovel_tblUser (UserName, Password, Email, SiteID) VALUES (@n, @p, @e, 1)", cn)
            cmd.Parameters.AddWithValue("@n", name)
            cmd.Parameters.AddWithValue("@p", password)
            cmd.Parameters.AddWithValue("@e", name & "@example.org")
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub Home_page_shows_the_menu_and_the_newest_articles()
        NewRequest()
        Dim cat As New Categories With {.Title = "Site menu cat", .TitleNone = "site-menu-cat", .Description = "", .CatIndex = 1, .SubCat = 0}
        cat.Create()
        Dim a As New Articles With {.Title = "Site front story", .Abstract = "Front", .Approved = True, .CommentEnabled = True, .ReleaseDate = New Date(2099, 12, 31), .ExpireDate = New Date(2100, 1, 1), .CreatedDate = Date.Now, .ImagePath = "", .TitleNone = "site-front-story", .ArticlePassword = "", .PostVisible = "1", .ArticlePath = "/site-front-story", .IsTopPage = True}
        a.Create()
        Dim body As String = Nothing
        Fetch(Site, New CookieContainer(), body)
        Assert.Contains("Site menu cat", body)
        Assert.Contains("Site front story", body)
    End Sub

    <Fact>
    Public Sub Signed_in_user_is_kept_in_session_and_cookie()
        AddSiteUser("site-user", "pw1")
        Dim cookies As New CookieContainer()
        Dim body As String = Nothing
        ' Signing in by query string must show the user on the page and set a UserName cookie.
        Fetch(Site & "?user=site-user&password=pw1", cookies, body)
        Assert.Contains("<p class=""user"">site-user</p>", body)
        Dim all As CookieCollection = cookies.GetCookies(New Uri(Site))
        Assert.Equal("site-user", all("UserName").Value)

        ' Only the session cookie goes back, without UserName, and the user is still signed in, so
        ' the session is what holds the sign-in.
        Dim sessionOnly As New CookieContainer()
        sessionOnly.Add(all("ASP.NET_SessionId"))
        Fetch(Site, sessionOnly, body)
        Assert.Contains("<p class=""user"">site-user</p>", body)

        ' With that session, the admin page is served with 200 rather than redirected.
        Dim res As HttpWebResponse = Fetch(Site & "?page=admin", sessionOnly, body)
        Assert.Equal(HttpStatusCode.OK, res.StatusCode)
    End Sub

    <Fact>
    Public Sub Admin_page_without_a_user_redirects_to_login()
        Dim body As String = Nothing
        Dim res As HttpWebResponse = Fetch(Site & "?page=admin", New CookieContainer(), body)
        ' With no cookies, the admin page answers 302 Found and points back to the page that was
        ' asked for.
        Assert.Equal(HttpStatusCode.Found, res.StatusCode)
        Assert.StartsWith("/mt-inside/Login.aspx?msg=Denied&ReURL=/Default.aspx", res.Headers("Location"))
    End Sub

    <Fact>
    Public Sub Refused_sign_in_is_written_to_the_error_log()
        Dim body As String = Nothing
        Fetch(Site & "?user=nobody-here&password=wrong", New CookieContainer(), body)
        ' A refused sign-in leaves the user paragraph empty.
        Assert.Contains("<p class=""user""></p>", body)
        Dim n As Date = Date.Now
        ' The log is read from a path relative to the test's working directory, with one file per
        ' day named without zero padding: the 5th of the 3rd month gives Log_5-3-<year>.melnovel.
        Dim log As String = "../../../../example/Logging/Log_" & n.Day & "-" & n.Month & "-" & n.Year & ".melnovel"
        Dim lines As String() = File.ReadAllLines(log)
        ' Each log line joins the message, the page and the client IP with " ==> ".
        Assert.Contains(lines, Function(l) l.Contains("Sign-in refused for nobody-here ==> HomePage ==> 127.0.0.1"))
    End Sub
End Class
