Imports System.Data.SqlClient

Public Class AdminUserUploadTests
    ''' <summary>
    ''' A random eight-hex-digit prefix keeps each run's rows apart in shared tables. Uploads
    ''' filters on it, so rows left by earlier runs never reach the assertions.
    ''' </summary>
    Private Shared ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Private Shared Sub Insert(ByVal conn As String, ByVal sql As String, ByVal ParamArray values() As Object)
        Using c As New SqlConnection(conn), cmd As New SqlCommand(sql, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function AdminLogin(ByVal name As String, ByVal pw As String) As Boolean
        Return New AdminClass With {.UserName = name, .Password = pw}.Login()
    End Function

    Private Shared Function UserLogin(ByVal name As String, ByVal pw As String) As Boolean
        Return New Users With {.UserName = name, .Password = pw}.Login()
    End Function

    Private Shared Function Uploads(ByVal status As Boolean, ByVal order As String, Optional ByVal total As Integer = 1000) As String()
        Dim ds As DataSet = New PublicUploads With {.Status = status, .OrderBy = order, .TotalRecord = total}.GetUpload()
        ' The IDs keep the order GetUpload returned, so the ASC/DESC assertions really check
        ' OrderBy, and TotalRecord limits the rows before the Tag filter runs.
        Return ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("UploadID").ToString()).Where(Function(id) id.StartsWith(Tag)).ToArray()
    End Function

    <Fact>
    Public Sub Admin_account_is_created_found_updated_given_a_new_password_and_deleted()
        ' A name longer than 50 characters and an e-mail longer than 30 reach every lookup whole.
        Dim name As String = "adm" & Tag & New String("n"c, 50), mail As String = "adm" & Tag & New String("e"c, 25) & "@a.vn"
        Dim a As New AdminClass With {.UserName = name, .Password = "secret1", .Email = mail, .Permission = 2, .Status = 1}
        a.Create()
        Dim l As New AdminClass With {.UserName = name, .Password = "secret1"}
        Assert.True(l.Login())
        ' Permission and Status are compared as strings so that a single array assertion covers
        ' all three values.
        Assert.Equal({mail, "2", "1"}, {l.Email, l.Permission.ToString(), l.Status.ToString()})
        Assert.True(a.CheckExitsAdmin())
        Assert.True(a.CheckEmailAvaiable())
        Dim g As New AdminClass With {.UserID = l.UserID}
        g.GetByID()
        Assert.Equal(name, g.UserName)
        Dim all As DataSet = New AdminClass With {.Status = 1, .Permission = 2}.GetAll()
        Assert.Contains(all.Tables(0).Rows.Cast(Of DataRow)(), Function(r) CInt(r("UserID")) = l.UserID AndAlso r("UserName").ToString() = name)

        g.Email = "new" & Tag & New String("e"c, 25) & "@a.vn"
        g.Permission = 3
        g.Update()
        Dim g2 As New AdminClass With {.UserID = l.UserID}
        g2.GetByID()
        Assert.Equal({name, g.Email, "3", "1"}, {g2.UserName, g2.Email, g2.Permission.ToString(), g2.Status.ToString()})

        ' Per these assertions, the result is "name|email|newpassword" with a six-character
        ' password, and the old password stops working.
        Dim parts() As String = New AdminClass With {.Email = g.Email}.GetNewPassword().Split("|"c)
        Assert.Equal({name, g.Email}, parts.Take(2).ToArray())
        Assert.Equal(6, parts(2).Length)
        Assert.True(AdminLogin(name, parts(2)))
        Assert.False(AdminLogin(name, "secret1"))

        g2.Delete()
        Assert.False(AdminLogin(name, parts(2)))
        Assert.False(g2.CheckExitsAdmin())
    End Sub

    <Fact>
    Public Sub Admin_checks_answer_unknown_names_and_emails()
        Assert.Equal("", New AdminClass With {.Email = "none" & Tag & "@a.vn"}.GetNewPassword())
        Assert.False(New AdminClass With {.UserName = "free" & Tag}.CheckExitsAdmin())
        Assert.False(New AdminClass With {.Email = "free" & Tag & "@a.vn"}.CheckEmailAvaiable())
        Assert.False(AdminLogin("free" & Tag, "x"))
    End Sub

    <Fact>
    Public Sub Site_user_logs_in_and_resets_password()
        Dim name As String = "usr" & Tag
        Insert(Configs.ConnectionString, "INSERT INTO Melnovel_tblUser (UserName, Password, Email, SiteID) VALUES (@p0, @p1, @p2, @p3)",
               name, "pw1", name & "@u.vn", CInt(Configs.SiteID))
        Dim u As New Users With {.UserName = name, .Password = "pw1"}
        Assert.True(u.Login())
        Assert.Equal(name & "@u.vn", u.Email)
        Assert.True(u.ID > 0)
        u.Password = "pw2"
        u.ResetPassword()
        Assert.True(UserLogin(name, "pw2"))
        Assert.False(UserLogin(name, "pw1"))
    End Sub

    <Fact>
    Public Sub Uploads_are_listed_by_status_approved_and_deleted()
        Dim ids() As String = {Tag & "-1", Tag & "-2", Tag & "-3"}
        For i As Integer = 0 To 2
            ' Each upload starts with Status 0 and gets a later date (2097-02-05, 2098-02-06,
            ' 2099-02-07), so ascending date order equals ids order.
            Insert(Configs.ConnectionStringUp, "INSERT INTO PublicUpload (UploadID, UploadName, CreateDate, Status, UploadBy) VALUES (@p0, @p1, @p2, 0, @p3)",
                   ids(i), "pic" & i & ".jpg", New Date(2097 + i, 2, 5 + i, 10, 0, 0), "up" & Tag)
        Next
        Assert.Equal(ids, Uploads(False, "ASC"))
        Assert.Equal(ids.Reverse().ToArray(), Uploads(False, "DESC"))
        ' With TotalRecord 1 and DESC, only the newest row, ids(2), is returned.
        Assert.Equal({ids(2)}, Uploads(False, "DESC", 1))

        Dim up As New PublicUploads With {.UploadID = ids(1)}
        up.UpdateUpload()
        ' UpdateUpload moves ids(1) from the Status False list to the Status True list.
        Assert.Equal({ids(1)}, Uploads(True, "ASC"))
        Assert.Equal({ids(0), ids(2)}, Uploads(False, "ASC"))

        ' The folder comes from UploadBy and ids(2)'s CreateDate: year 2097+2=2099, month 02, day
        ' 5+2=07.
        Dim folder As String = "up" & Tag & "\2099\02\07\"
        ' Four size-prefixed copies plus the original name, each followed by "|", so the string
        ' ends with a trailing separator.
        Dim expected As String = String.Join("|", {"130x0__", "100x0__", "475x0__", "800x0__", ""}.Select(Function(p) folder & p & "pic2.jpg")) & "|"
        Assert.Equal(expected, New PublicUploads With {.UploadID = ids(2)}.DeleteUpload())
        Assert.Equal({ids(0)}, Uploads(False, "DESC"))
        ' The row was deleted by the previous call, so a second delete returns this message
        ' instead of paths.
        Assert.Equal("No Image Selected", New PublicUploads With {.UploadID = ids(2)}.DeleteUpload())
    End Sub
End Class
