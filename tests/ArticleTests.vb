' Rows for the article, category and tag tests, each with a unique name.
Friend Module ArticleData
    ''' <summary>
    ''' Takes the first eight hex digits of a fresh GUID. Titles and tag names stay unique between
    ''' runs, so the later lookups by name find only the row that was just written.
    ''' </summary>
    Function Uid() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ' Approved, for the top page, released in 2090 so it is the newest.
    Function NewArticle(ByVal title As String, Optional ByVal approved As Boolean = True, Optional ByVal release As Date = #1/1/2090#) As Articles
        Dim a As New Articles With {.Title = title, .TitleNone = title.Replace(" ", "-"), .Abstract = "About " & title,
            .Approved = approved, .CommentEnabled = True, .IsPicture = True, .IsTopPage = True, .IsVote = True,
            .ImagePath = "i.png", .ArticlePassword = "", .PostVisible = "0", .ArticlePath = "/a/" & title.Replace(" ", "-"),
            .CreatedDate = Date.Now, .ExpireDate = #1/1/2100#, .ReleaseDate = release}
        a.Create()
        Return a
    End Function

    Function NewCategory(ByVal title As String, Optional ByVal parent As Integer = 0) As Categories
        Dim c As New Categories With {.Title = title, .Description = "d " & title, .SubCat = parent}
        c.Create()
        ' The category id is not read back from Create here. It is found by selecting the row
        ' whose Title matches in GetParentCat's first table, which relies on the title being
        ' unique.
        c.CatID = CInt(c.GetParentCat().Tables(0).Select("Title = '" & title & "'")(0)("CatID"))
        Return c
    End Function

    Function NewTag(ByVal articleID As Integer, ByVal name As String) As Integer
        Dim t As New Tags With {.ArticleID = articleID, .TagName = name}
        t.Create()
        ' The new tag's id is likewise taken from the GetAll row with the same TagName, so a
        ' repeated name would pick whichever row comes first.
        Return CInt(t.GetAll().Tables(0).Select("TagName = '" & name & "'")(0)("TagID"))
    End Function

    ''' <summary>
    ''' Runs a DataTable Select on the first table; a title containing a single quote would break
    ''' the filter expression.
    ''' </summary>
    Function HasTitle(ByVal ds As DataSet, ByVal title As String) As Boolean
        Return ds.Tables(0).Select("Title = '" & title & "'").Length > 0
    End Function
End Module

Public Class ArticleTests
    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so NewRequest runs before every
    ''' test here.
    ''' </summary>
    Public Sub New()
        NewRequest()
    End Sub

    <Fact>
    Public Sub Articles_are_written_updated_and_deleted()
        Dim cat = NewCategory("Write " & Uid())
        Dim a = NewArticle("Write " & Uid())
        Assert.True(a.ArticlesId > 0)
        Assert.True(a.Approved AndAlso a.IsPicture AndAlso a.CommentEnabled AndAlso Not a.IsMedia)
        Assert.Equal(#1/1/2090#, a.ReleaseDate)
        ' Update covers the title and flags, while the path, the category link and the view count
        ' each go through their own method.
        a.Title &= " v2" : a.IsTopPage = False : a.Update()
        a.ArticlePath = "/new/path" : a.UpdateArticlePath()
        ' SetTempArticleCat(1) links the article to CategoryId. GetAllCat(1) later returns those
        ' ids as a comma-terminated list, for example "12,".
        a.CategoryId = cat.CatID : a.SetTempArticleCat(1)
        a.UpdateViewCount()
        Dim b As New Articles With {.ArticlesId = a.ArticlesId}
        ' GetByEdit supplies the editable fields. GetByID is needed afterwards for ArticlePath and
        ' ViewCount, which this test only checks after that second read.
        b.GetByEdit()
        Assert.Equal(a.Title, b.Title)
        Assert.False(b.IsTopPage)
        Assert.True(b.IsVote)
        Assert.Equal(#1/1/2100#, b.ExpireDate)
        b.GetByID()
        Assert.Equal("/new/path", b.ArticlePath)
        Assert.Equal(1, b.ViewCount)
        Assert.Equal(cat.CatID & ",", a.GetAllCat(1))
        a.RemoveTempArticleCat()
        Assert.Equal("", a.GetAllCat(1))
        a.Delete()
        Dim gone As New Articles With {.ArticlesId = a.ArticlesId}
        gone.GetByID()
        ' A deleted article reads back with no title, not with an exception.
        Assert.Null(gone.Title)
    End Sub

    <Fact>
    Public Sub CreateProduct_parses_the_price_and_writes_nothing_on_a_bad_one()
        ' The price is written with dots between thousands. CreateProduct is expected to drop
        ' them, so "1.250.000" is stored as "1250000".
        Dim p As New Articles With {.Title = "Product " & Uid(), .TitleNone = "product", .ImagePath = "p.png", .PostVisible = "0",
            .ArticlePath = "/p", .CreatedDate = Date.Now, .ReleaseDate = Date.Now, .Price = "1.250.000"}
        p.CreateProduct()
        Dim e As New Articles With {.ArticlesId = p.ArticlesId}
        e.GetProEdit()
        Assert.Equal(p.Title, e.Title)
        Assert.Equal("1250000", e.Price)
        ' A comma separator, a value too large for the stored number and a missing price each
        ' throw. The Assert.Single below shows that none of these failed calls added a row.
        p.Price = "12,50" : Assert.Throws(Of FormatException)(Sub() p.CreateProduct())
        p.Price = "99999999999" : Assert.Throws(Of OverflowException)(Sub() p.CreateProduct())
        p.Price = Nothing : Assert.Throws(Of NullReferenceException)(Sub() p.CreateProduct())
        Assert.Single(p.GetAll().Tables(0).Select("Title = '" & p.Title & "'"))
    End Sub

    <Fact>
    Public Sub Articles_are_read_by_site_category_tag_and_keyword()
        Dim key = Uid()
        Dim cat = NewCategory("Read " & key)
        ' Three articles share the key: one approved, one unapproved draft and one approved with
        ' an earlier release. This gives the category a mix for filtering and ordering.
        Dim a = NewArticle("Read " & key), draft = NewArticle("Draft " & key, approved:=False)
        Dim older = NewArticle("Older " & key, release:=#1/1/2080#)
        For Each x In {a, draft, older}
            x.CategoryId = cat.CatID : x.SetTempArticleCat(1)
        Next
        Dim tagID = NewTag(a.ArticlesId, "tag" & key)
        Assert.True(HasTitle(a.GetAll(), draft.Title))
        Dim byCat = a.GetByCat()
        ' The first table of GetByCat holds all three linked articles, draft included, and its
        ' first row carries the category name.
        Assert.Equal(3, byCat.Tables(0).Rows.Count)
        Assert.Equal(cat.Title, byCat.Tables(0).Rows(0)("CategoryName"))
        Assert.Equal(2, byCat.Tables(1).Rows.Count) ' the feed's items: approved only
        Using r = a.GetByCatInside()
            Assert.True(r.Read())
            Assert.Equal(cat.Title, r("CategoryName"))
        End Using
        ' GetByCatInside2 also returns all three, draft included.
        Assert.Equal(3, a.GetByCatInside2().Tables(0).Rows.Count)
        a.TagID = tagID
        Assert.Equal(a.Title, a.GetByTagInside().Tables(0).Rows(0)("Title"))
        Assert.True(HasTitle(a.GetArticle(), a.Title))
        Assert.False(HasTitle(a.GetArticle(), draft.Title))
        ' Find matches the key in the two approved titles ("Read" and "Older"), and the draft is
        ' left out.
        Assert.Equal(2, a.Find(key).Tables(0).Rows.Count)
        ' GetAllTag(0) renders the article's tags as comma-terminated links carrying TagID,
        ' whereas GetAllCat(0) renders categories the same way.
        Assert.Contains("TagID=" & tagID & """>tag" & key & "</a>,", a.GetAllTag(0))
        Assert.Contains(""">" & cat.Title & "</a>,", a.GetAllCat(0))
        ' Both GetOlder forms return the article released before this one. The provider form takes
        ' the article id and the category id.
        Assert.Equal(older.Title, a.GetOlder().Tables(0).Rows(0)("Title"))
        Using r = a.ArticlePrv.GetOlder(a.ArticlesId, cat.CatID)
            Assert.True(r.Read())
            Assert.Equal(older.Title, r("Title"))
        End Using
    End Sub

    <Fact>
    Public Sub Find_with_an_empty_keyword_lists_every_approved_article()
        Dim a = NewArticle("Any " & Uid()), d = NewArticle("Hidden " & Uid(), approved:=False)
        Dim all = a.Find("")
        Assert.True(HasTitle(all, a.Title))
        Assert.False(HasTitle(all, d.Title))
        ' With an empty keyword, Find returns as many rows as GetArticle.
        Assert.Equal(a.GetArticle().Tables(0).Rows.Count, all.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub Page_parts_are_written_and_read_back()
        Dim key = Uid()
        Dim cat = NewCategory("Parts " & key)
        Dim a = NewArticle("Parts " & key)
        a.CategoryId = cat.CatID : a.SetTempArticleCat(1)
        NewTag(a.ArticlesId, "pt" & key)
        ' One monthly view and one total view are recorded before the three page parts are
        ' written, so those parts have data to list.
        a.UpdateViewCountMonth() : a.UpdateViewCount()
        a.WriteTop10Last() : a.WriteTop10View() : a.WriteTopStory()
        Assert.Contains(""">" & a.Title & "</a></li>", a.ReadTop10Last())
        Dim view = a.ReadTop10View()
        ' Cuts out the text between the first "<li>" and its "</li>", which is the top entry of
        ' the most-viewed list.
        Dim first = view.Substring(view.IndexOf("<li>"), view.IndexOf("</li>") - view.IndexOf("<li>"))
        Assert.Contains(a.Title, first) ' the only view this month
        Dim story = a.ReadTopStory()
        Assert.Contains(""">" & a.Title & "</a>", story)
        ' The top story shows the abstract followed by "...", a category link of the form
        ' "/c{CatID}s0/{title with hyphens}", and a tag line.
        Assert.Contains("About " & a.Title & "...", story)
        Assert.Contains("/c" & cat.CatID & "s0/" & cat.Title.Replace(" ", "-"), story)
        Assert.Contains("Tags: <a href=""/t", story)
    End Sub

    <Fact>
    Public Sub WriteArchive_lists_the_months_newest_year_first()
        Using db As New FenlaRenDataContext()
            ' Posting twice to the same month and once to a later one should give a count of 2 and
            ' a count of 1. The regex below requires the later year's heading and month to come
            ' before the earlier year's.
            db.Melnovel_PostCount_Update("07-1901", 1) : db.Melnovel_PostCount_Update("07-1901", 1)
            db.Melnovel_PostCount_Update("02-1902", 1)
        End Using
        Dim a As New Articles
        a.WriteArchive()
        Assert.Matches("Năm 1902</li><li>.*?Tháng 02 \(1 bài\).*Năm 1901</li><li>.*?Tháng 07 \(2 bài\)",
                       File.ReadAllText(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Archive.htm"))
    End Sub

    <Fact>
    Public Sub Rss_feeds_for_the_home_page_and_a_category()
        Dim key = Uid()
        Dim cat = NewCategory("Feed " & key)
        Dim a = NewArticle("Feed " & key)
        a.CategoryId = cat.CatID : a.SetTempArticleCat(1)
        ' The argument 1000000 writes the home-page feed. A real category id writes a feed whose
        ' file name is the category title converted by utf8_to_ascii.
        a.WriteRss(1000000)
        ' The item title carries a trailing space inside the CDATA section.
        Assert.Contains("<title><![CDATA[" & a.Title & " ]]></title>", File.ReadAllText(Configs.RSSFile & "Trang-Chu.xml"))
        a.WriteRss(cat.CatID)
        Dim feed = File.ReadAllText(Configs.RSSFile & New Common().utf8_to_ascii(cat.Title) & ".xml")
        Assert.Contains("<title>FenlaRen - " & cat.Title & "</title>", feed)
        ' Item links are the article path prefixed with the local host.
        Assert.Contains("<link>http://localhost" & a.ArticlePath & "</link>", feed)
    End Sub

    <Fact>
    Public Sub A_vote_adds_to_the_totals_and_writes_its_xml_file()
        Dim a = NewArticle("Vote " & Uid())
        Dim v As New Votes With {.ArticleID = a.ArticlesId.ToString(), .Votes = 4, .TotalRating = 1}
        ' Each UpVote adds its Votes to the total and counts one rating. Votes of 4 and 5
        ' therefore give TotalVote 9 and TotalRate 2 in the article's XML file.
        v.UpVote()
        v.Votes = 5 : v.UpVote()
        Assert.Equal("<XML><TotalVote>9</TotalVote><TotalRate>2</TotalRate></XML>",
                     File.ReadAllText(Configs.FolderSaveData & "Articles/Votes/" & a.ArticlesId & ".xml"))
    End Sub

    <Fact>
    Public Sub Statistics_count_the_site_rows()
        ' The counters are read before and after adding one article, one tag and one category.
        ' Each should rise by exactly one while the page count stays the same.
        Dim before As New Analytics.Analytic
        before.GetStatus()
        NewTag(NewArticle("Stats " & Uid()).ArticlesId, "st" & Uid())
        NewCategory("Stats " & Uid())
        Dim after As New Analytics.Analytic
        after.GetStatus()
        Assert.Equal(CInt(before.TotalArticle) + 1, CInt(after.TotalArticle))
        Assert.Equal(CInt(before.TotalCat) + 1, CInt(after.TotalCat))
        Assert.Equal(CInt(before.TotalTag) + 1, CInt(after.TotalTag))
        Assert.Equal(before.TotalPage, after.TotalPage)
        ' The overall comment count is at least the sum of the two per-status counts.
        Assert.True(CInt(after.TotalComment) >= CInt(after.TotalComment0) + CInt(after.TotalComment1))
    End Sub
End Class
