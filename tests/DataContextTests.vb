Imports System.Data.SqlClient

' FenlaRenDataContext and Categories.WriteCat, on rows the site's BLL classes create.
Public Class DataContextTests
    ''' <summary>
    ''' Eight hex characters of a new GUID tag every title, name and ID this class inserts, so each
    ''' Single lookup below finds exactly one row even when earlier runs left theirs behind.
    ''' </summary>
    Private Shared ReadOnly Key As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ' A year no other test uses, for the archive and the month counts.
    Private Shared ReadOnly Year As Integer = 1800 + New Random().Next(150)
    Private Shared ReadOnly UserName As String = "dc" & Key
    Private Shared UserID, ParentID, CatID, TagID, ArticleID As Integer
    Private Shared PageID As String
    Private Shared Made As Boolean

    ''' <summary>
    ''' xUnit builds a new instance for each test. Each instance gets a fresh request context, but
    ''' the shared Made flag lets only the first one insert the rows.
    ''' </summary>
    Public Sub New()
        NewRequest()
        If Not Made Then MakeRows()
    End Sub

    ' One author, a category under a parent, an approved article in it released on 30 June 23:30
    ' with a tag and two comments, and a published page with a comment and a draft page.
    Private Shared Sub MakeRows()
        Made = True
        Using c As New SqlConnection(Configs.ConnectionString), cmd As New SqlCommand("INSERT INTO Melnovel_tblUser (UserName, Email, SiteID) VALUES (@n, 'dc@example.com', 1)", c)
            cmd.Parameters.AddWithValue("@n", UserName)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        ' Each category is found again by its Key-tagged title, and the child can only be created
        ' once ParentID is known.
        Call New Categories With {.Title = "dc parent " & Key}.Create()
        Using db As New FenlaRenDataContext
            UserID = db.Melnovel_tblUsers.Single(Function(u) u.UserName = UserName).ID
            ParentID = db.ArticleCategories.Single(Function(x) x.Title = "dc parent " & Key).CatID
            Call New Categories With {.Title = "dc child " & Key, .SubCat = ParentID}.Create()
            CatID = db.ArticleCategories.Single(Function(x) x.Title = "dc child " & Key).CatID
        End Using
        ' 23:30 on 30 June is half an hour before July, which lets the archive test show that its
        ' last argument moves the article into the next month.
        Dim a As New Articles With {.Title = "dc article " & Key, .TitleNone = "dc-article", .Abstract = "dc abstract " & Key,
            .ArticlePath = "/a/dc.aspx", .ImagePath = "", .ArticlePassword = "", .PostVisible = "1", .Approved = True,
            .UserID = UserID, .ReleaseDate = New Date(Year, 6, 30, 23, 30, 0), .CreatedDate = Date.Now, .ExpireDate = Date.Now.AddYears(1)}
        a.Create()
        ArticleID = a.ArticlesId
        ' Setting CategoryId and calling SetTempArticleCat gives the TempArticleCats row that
        ' Every_table_maps_its_columns looks for.
        a.CategoryId = CatID
        a.SetTempArticleCat(0)
        Call New Tags With {.ArticleID = ArticleID, .TagName = "dctag" & Key}.Create()
        Dim p As New Pages With {.PageID = "dc" & Key, .PageTitle = "dc page", .PageTitleNone = "dc-page", .Status = True,
            .ReleaseDate = Date.Now, .PagePath = "/p/dc.aspx", .PostBy = UserID, .PostVisible = 1, .PagePassword = ""}
        p.Create()
        PageID = p.PageID
        ' The same object is created again under a second ID with Status False, giving the draft
        ' page that All_pages_gives_the_published_pages must leave out.
        p.PageID = "dd" & Key : p.Status = False : p.Create()
        ' There are two comments on the article, which is why HasOurArticle expects a TotalComment
        ' of 2.
        For Each who As String In {"Ann", "Bob"}
            Call New Comments With {.AddedBy = who, .AddedByEmail = who & "@example.com", .AddedByIP = "10.0.0.1", .Body = "dc",
                .ArticleId = ArticleID, .AddedByURL = ""}.Create()
        Next
        ' ArticleId 0 with a PageID makes a page comment, the single TotalComment in the page
        ' test.
        Call New Comments With {.AddedBy = "Cy", .AddedByEmail = "cy@example.com", .AddedByIP = "10.0.0.1", .Body = "dc",
            .ArticleId = 0, .PageID = PageID, .AddedByURL = ""}.Create()
        Using db As New FenlaRenDataContext
            TagID = db.Tags.Single(Function(t) t.TagName = "dctag" & Key).TagID
        End Using
    End Sub

    <Fact>
    Public Sub WriteCat_lists_the_parent_as_a_link_and_the_category_as_text()
        Dim c As New Categories
        Dim parentNone As String
        Using db As New FenlaRenDataContext
            ' The test never set TitleNone, so it is read back to build the expected link.
            parentNone = db.ArticleCategories.Single(Function(x) x.CatID = ParentID).TitleNone
        End Using
        ' The breadcrumb is Home, then the parent as a link built from "/c", its CatID, "s0/" and
        ' its TitleNone, then the child as plain text. With ParentID 12 and TitleNone "x" the href
        ' is "/c12s0/x".
        Assert.Equal("<ul>     <li class=""first""><a href=""/"">Home</a></li><li><a href=""/c" & ParentID & "s0/" & parentNone & """>dc parent " & Key &
                     "</a></li><li>dc child " & Key & "</li></ul>", c.WriteCat(CatID, ParentID, "Home"))
        ' WriteCat also loads the category it was given into the object's Title, SubCat and CatID.
        Assert.Equal(Tuple.Create("dc child " & Key, ParentID, CatID), Tuple.Create(c.Title, c.SubCat, c.CatID))
    End Sub

    <Fact>
    Public Sub Every_table_maps_its_columns()
        Using db As New FenlaRenDataContext
            Assert.Contains(db.Articles.ToList(), Function(x) x.ArticlesID = ArticleID And x.UserID = UserID And x.SiteID = 1)
            Assert.Contains(db.TempArticleCats.ToList(), Function(x) x.ArticleID = ArticleID And x.CatID = CatID)
            Assert.Contains(db.TagArticles.ToList(), Function(x) x.ArticleID = ArticleID And x.TagID = TagID)
            Assert.Contains(db.Comments.ToList(), Function(x) x.PageID = PageID And x.AddedByEmail = "cy@example.com")
            Assert.Contains(db.Pages.ToList(), Function(x) x.PageID = PageID And x.PagePath = "/p/dc.aspx")
            ' No row is asserted for these tables; enumerating them checks that their mapped
            ' columns can be read at all.
            db.ArticleVotes.ToList() : db.Links.ToList() : db.LinkCategories.ToList() : db.TempLinkCats.ToList() : db.tbl_Configs.ToList()
        End Using
    End Sub

    ''' <summary>
    ''' Rows are taken as Object and read late-bound, so one check works for the different result
    ''' types of each stored procedure.
    ''' </summary>
    Private Shared Sub HasOurArticle(ByVal rows As IEnumerable(Of Object))
        Dim r = rows.Single(Function(x) x.ArticlesID = ArticleID)
        Assert.Equal(Tuple.Create(CObj("dc article " & Key), CObj(UserName), CObj(2)), Tuple.Create(r.Title, r.UserName, r.TotalComment))
    End Sub

    <Fact>
    Public Sub Articles_by_category_tag_user_and_keyword()
        Using db As New FenlaRenDataContext
            HasOurArticle(db.Melnovel_Article_GetByCat(CatID, 1).ToList())
            HasOurArticle(db.Melnovel_Article_GetByTag(TagID, 1).ToList())
            HasOurArticle(db.Melnovel_Article_GetByUser(UserName, 1).ToList())
            ' The first argument is a LIKE pattern, and here it matches the Key-tagged abstract.
            HasOurArticle(db.Melnovel_Article_Find("%abstract " & Key & "%", 0, 1).ToList())
            HasOurArticle(db.Melnovel_Article_Get(1).ToList())
            Assert.Empty(db.Melnovel_Article_GetByUser(UserName, 2).ToList())
        End Using
    End Sub

    <Fact>
    Public Sub Comments_by_email_give_the_other_commenters_of_the_article_or_page()
        Using db As New FenlaRenDataContext
            ' Given "Bob" and the article, only Ann's comment comes back, so the named commenter
            ' is left out of the list.
            Dim r = db.Melnovel_Comments_GetByEmail("Bob", Nothing, ArticleID).Single()
            Assert.Equal(Tuple.Create("Ann@example.com", "Ann"), Tuple.Create(r.AddedByEmail, r.AddedBy))
            Assert.Equal("cy@example.com", db.Melnovel_Comments_GetByEmail("Dee", PageID, 0).Single().AddedByEmail)
        End Using
    End Sub

    <Fact>
    Public Sub Archive_takes_the_month_in_site_time()
        Using db As New FenlaRenDataContext
            ' With 0, the 23:30 release falls in month "06". With 1 it lands in "7", so that
            ' argument shifts it past midnight. The month is accepted with or without a leading
            ' zero.
            HasOurArticle(db.Melnovel_Article_Archive(Year.ToString, "06", 1, 0).ToList())
            HasOurArticle(db.Melnovel_Article_Archive(Year.ToString, "7", 1, 1).ToList())
            Assert.DoesNotContain(db.Melnovel_Article_Archive(Year.ToString, "7", 1, 0).ToList(), Function(x) x.ArticlesID = ArticleID)
        End Using
    End Sub

    <Fact>
    Public Sub All_pages_gives_the_published_pages()
        Using db As New FenlaRenDataContext
            Dim pages = db.Melnovel_GetAllPage(1).ToList()
            Dim r = pages.Single(Function(x) x.PageID = PageID)
            Assert.Equal(Tuple.Create("dc page", UserName, CType(1, Integer?)), Tuple.Create(r.PageTitle, r.UserName, r.TotalComment))
            Assert.DoesNotContain(pages, Function(x) x.PageID = "dd" & Key)
        End Using
    End Sub

    <Fact>
    Public Sub View_count_and_month_counts_go_up_and_down()
        Dim archive As String = Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Archive.htm"
        Dim month As String = "<a href=""/" & Year & "/08"" title=""Xem bài viết trong thán 08 năm " & Year & """>Tháng 08 ("
        Using db As New FenlaRenDataContext
            ' The article is new and no other test counts its views, so one update takes ViewCount
            ' to 1.
            Assert.Equal(0, db.Melnovel_Article_UpdateCount(ArticleID))
            Assert.Equal(1, db.Articles.Single(Function(x) x.ArticlesID = ArticleID).ViewCount)
            ' Year is unique to the run, so the August count starts from nothing. Two updates make
            ' 2 and one subtraction makes 1, and the second subtraction removes the month's link
            ' from the archive.
            Assert.Equal(0, db.Melnovel_PostCount_Update("08-" & Year, 1))
            db.Melnovel_PostCount_Update("08-" & Year, 1)
            Dim a As New Articles
            ' WriteArchive is called again before each read, so the file reflects the latest
            ' count.
            a.WriteArchive()
            Assert.Contains(month & "2 bài)</a>", File.ReadAllText(archive))
            Assert.Equal(0, db.Melnovel_PostCount_Substract("08-" & Year, 1))
            a.WriteArchive()
            Assert.Contains(month & "1 bài)</a>", File.ReadAllText(archive))
            db.Melnovel_PostCount_Substract("08-" & Year, 1)
            a.WriteArchive()
            Assert.DoesNotContain(month, File.ReadAllText(archive))
        End Using
    End Sub
End Class
