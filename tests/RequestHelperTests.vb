Imports System.Reflection
Imports System.Web

Public Class RequestHelperTests
    Private ReadOnly util As New Common()

    <Fact>
    Public Sub Cookie_set_in_the_response_is_read_back()
        ' NewRequest installs a fresh HttpContext, whose Response collects what SetCookie writes.
        Dim ctx As HttpContext = NewRequest()
        util.SetCookie("UserName", "lan", New Date(2030, 1, 2), "example.org")
        Assert.Equal("lan", ctx.Response.Cookies("UserName").Value)
        Assert.Equal("example.org", ctx.Response.Cookies("UserName").Domain)
        Assert.Equal(New Date(2030, 1, 2), ctx.Response.Cookies("UserName").Expires)
        ' GetCookie reads the request's cookies, not the response's, so the cookie is added to the
        ' request by hand. A name that is not there gives an empty string.
        ctx.Request.Cookies.Add(New HttpCookie("UserName", "lan"))
        Assert.Equal("lan", util.GetCookie("UserName"))
        Assert.Equal("", util.GetCookie("Missing"))
    End Sub

    <Fact>
    Public Sub ValidateLogin_redirects_only_without_a_signed_in_user()
        Dim ctx As HttpContext = NewRequest()
        util.ValidateLogin("/mt-inside/Articles.aspx")
        ' With no signed-in user, the redirect carries the given path as ReURL.
        Assert.Equal("/mt-inside/Login.aspx?msg=Denied&ReURL=/mt-inside/Articles.aspx", ctx.Response.RedirectLocation)

        ' A UserName cookie alone signs nobody in; the session does (see SiteTests).
        ctx = NewRequest()
        ctx.Request.Cookies.Add(New HttpCookie("UserName", "lan"))
        util.ValidateLogin("")
        Assert.Equal("/mt-inside/Login.aspx?msg=Denied&ReURL=", ctx.Response.RedirectLocation)
    End Sub

    ' An upload as the site's request gives it; HttpPostedFile has no public constructor.
    Private Shared Function Posted(ByVal bytes As Byte()) As HttpPostedFile
        ' It is built through its non-public constructor with a file name, a content type and a
        ' stream over the bytes, plus 0 and the byte count.
        Return CType(Activator.CreateInstance(GetType(HttpPostedFile), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing,
            New Object() {"f.gif", "image/gif", New MemoryStream(bytes), 0L, CLng(bytes.Length)}, Nothing), HttpPostedFile)
    End Function

    <Fact>
    Public Sub IsImage_takes_a_non_empty_image_only()
        Dim gif As HttpPostedFile = Posted(Convert.FromBase64String("R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7"))
        Assert.True(util.IsImage(gif))
        ' IsImage must leave the stream at position 0, so a later read gets the whole file.
        Assert.Equal(0L, gif.InputStream.Position)
        ' The .gif name and image/gif type do not count; the bytes decide, and empty bytes are
        ' refused too.
        Assert.False(util.IsImage(Posted(Text.Encoding.ASCII.GetBytes("MZ not an image"))))
        Assert.False(util.IsImage(Posted(New Byte() {})))
    End Sub

    <Fact>
    Public Sub DeleteFile_removes_the_file_and_ignores_a_missing_one()
        NewRequest()
        Dim path As String = System.IO.Path.GetTempFileName()
        util.DeleteFile(path)
        Assert.False(File.Exists(path))
        ' The second call, on a path that no longer exists, must not throw.
        util.DeleteFile(path)
    End Sub
End Class
