Imports System.Web

Public Class RequestHelperTests
    Private ReadOnly util As New Common()

    <Fact>
    Public Sub Cookie_set_in_the_response_is_read_back()
        Dim ctx As HttpContext = NewRequest()
        util.SetCookie("UserName", "lan", New Date(2030, 1, 2), "example.org")
        Assert.Equal("lan", ctx.Response.Cookies("UserName").Value)
        Assert.Equal("example.org", ctx.Response.Cookies("UserName").Domain)
        Assert.Equal(New Date(2030, 1, 2), ctx.Response.Cookies("UserName").Expires)
        ctx.Request.Cookies.Add(New HttpCookie("UserName", "lan"))
        Assert.Equal("lan", util.GetCookie("UserName"))
        Assert.Equal("", util.GetCookie("Missing"))
    End Sub

    <Fact>
    Public Sub ValidateLogin_redirects_only_without_a_signed_in_user()
        Dim ctx As HttpContext = NewRequest()
        util.ValidateLogin("/mt-inside/Articles.aspx")
        Assert.Equal("/mt-inside/Login.aspx?msg=Denied&ReURL=/mt-inside/Articles.aspx", ctx.Response.RedirectLocation)

        ctx = NewRequest()
        ctx.Request.Cookies.Add(New HttpCookie("UserName", "lan"))
        util.ValidateLogin("")
        Assert.Null(ctx.Response.RedirectLocation)
    End Sub

    <Fact>
    Public Sub DeleteFile_removes_the_file_and_ignores_a_missing_one()
        NewRequest()
        Dim path As String = System.IO.Path.GetTempFileName()
        util.DeleteFile(path)
        Assert.False(File.Exists(path))
        util.DeleteFile(path)
    End Sub
End Class
