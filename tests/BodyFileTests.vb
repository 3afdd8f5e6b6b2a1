Imports FenlaRen.Core.BLL

Public Class BodyFileTests

    <Fact>
    Public Sub Page_body_is_written_under_year_month_day_and_read_back()
        NewRequest()
        Dim p As New Pages With {.PageID = "about-us", .PageTitle = "About us", .CommentsEnabled = True, .ViewCount = 3, .ReleaseDate = New Date(2026, 12, 5), .PagePath = "/about-us", .PostVisible = 1}
        ' The arguments are id, day, month, year and body. The file goes under year/month/day with
        ' no zero padding, so day 5 lands in folder "5".
        p.WriteXMLByID("about-us", 5, 12, 2026, "Who we are")
        Assert.True(File.Exists(Configs.PageFile & "ListFile/2026/12/5/about-us.xml"))

        Dim r As New Pages()
        ' Reading takes year, month, day and id as strings. "05" still finds the file written to
        ' folder "5".
        r.ReadXmlById("2026", "12", "05", "about-us")
        Assert.Equal("About us", r.PageTitle)
        Assert.Equal("Who we are", r.Body)
        Assert.True(r.CommentsEnabled)
        Assert.Equal(3, r.ViewCount)
        Assert.Equal("/about-us", r.PagePath)
    End Sub

    <Fact>
    Public Sub Page_body_outside_the_folder_is_refused()
        NewRequest()
        Dim p As New Pages With {.PageTitle = "Escape"}
        ' An id that climbs out of the folder must produce no file, either at the root of PageFile
        ' or under ListFile.
        p.WriteXMLByID("../../../../escaped", 5, 12, 2026, "x")
        Assert.False(File.Exists(Configs.PageFile & "escaped.xml"))
        Assert.False(File.Exists(Configs.PageFile & "ListFile/escaped.xml"))

        File.WriteAllText(Configs.PageFile & "outside.xml", "<Pages><Page><PageTitle>Outside</PageTitle></Page></Pages>")
        Dim r As New Pages()
        ' A read that reaches outside the folder leaves PageTitle unset, even though a matching
        ' file exists there.
        r.ReadXmlById("2026", "12", "05", "../../../../outside")
        Assert.Null(r.PageTitle)
    End Sub

    <Fact>
    Public Sub Article_body_is_written_under_year_month_day_and_read_back()
        NewRequest()
        Dim a As New Articles With {.ArticlesId = 7, .Title = "Body file", .ViewCount = 2, .ReleaseDate = New Date(2026, 12, 15), .PostVisible = "1", .ArticlePath = "/p/7", .ArticlePassword = "", .ImagePath = "", .Approved = True, .TotalComment = 2, .TotalRating = 5}
        ' After the body, the arguments are the category id and the comma list of category ids.
        ' Both are read back as CategoryId and ArrayCatID.
        a.WriteXmlbyId(7, 15, 12, 2026, "Hello body", 4, "4,5")
        Assert.True(File.Exists(Configs.ArticleFile & "ListFile/2026/12/15/7.xml"))

        Dim r As New Articles()
        r.ReadXmlbyId("7", "15", "12", "2026")
        Assert.Equal("Body file", r.Title)
        Assert.Equal("Hello body", r.Body)
        Assert.Equal(4, r.CategoryId)
        Assert.Equal("4,5", r.ArrayCatID)
        Assert.Equal(2, r.TotalComment)
        Assert.True(r.Approved)
    End Sub

    <Fact>
    Public Sub Article_body_is_found_by_GetByEdit_from_its_created_date()
        NewRequest()
        Dim a As Articles = NewArticle("Body edit " & Uid())
        ' The file is written under the article's CreatedDate parts, which is where GetByEdit
        ' looks for the body.
        a.WriteXmlbyId(a.ArticlesId, a.CreatedDate.Day, a.CreatedDate.Month, a.CreatedDate.Year, "Edited body", 0, "")

        Dim r As New Articles With {.ArticlesId = a.ArticlesId}
        r.GetByEdit()
        Assert.Equal(a.Title, r.Title)
        Assert.Equal("Edited body", r.Body)
    End Sub
End Class
