''' <summary>
''' Covers comments, pages, links and link categories end to end. Local helpers create uniquely
''' named rows so that lookups by body, title or name find only this run's data. Comments are
''' created, moderated, rendered into per-article or per-page HTML files, and deleted by id, article
''' or page. BlockIP adds each address to the block file only once. Pages and links are saved,
''' edited and rendered, with names escaped and only http or https addresses used as links.
''' </summary>
Public Class CommentPageLinkTests
    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Private Shared Function NewArticle(ByVal path As String) As Integer
        Dim a As New Articles With {.Title = Unique("cpl article "), .TitleNone = "cpl-article", .ArticlePath = path,
            .Abstract = "", .ImagePath = "", .ArticlePassword = "", .PostVisible = "1", .Approved = True,
            .CommentEnabled = True, .ReleaseDate = Date.Now, .CreatedDate = Date.Now, .ExpireDate = Date.Now.AddYears(1)}
        a.Create()
        Assert.True(a.ArticlesId > 0)
        Return a.ArticlesId
    End Function

    Private Shared Function NewPage(ByVal title As String) As Pages
        Dim p As New Pages With {.PageID = Unique("cpl"), .PageTitle = title, .PageTitleNone = "cpl-page", .Status = True,
            .CommentsEnabled = True, .ReleaseDate = Date.Now.AddDays(1), .PagePath = "/Page/" & title & ".aspx",
            .PostVisible = 1, .PagePassword = "pw"}
        p.Create()
        Return p
    End Function

    Private Shared Function NewComment(ByVal articleId As Integer, ByVal pageId As String, ByVal body As String,
                                       Optional ByVal url As String = "http://ann.example/", Optional ByVal ip As String = "10.1.2.3") As Comments
        Dim c As New Comments With {.AddedBy = "Ann", .AddedByEmail = "ann@example.com", .AddedByIP = ip,
            .Body = body, .ArticleId = articleId, .PageID = pageId, .AddedByURL = url}
        c.Create()
        Dim found As DataRow = New Comments With {.KeyWord = body}.Find().Tables(0).Rows(0)
        c.CommentsID = CInt(found("CommentsID"))
        Return c
    End Function

    Private Shared Function CommentFile(ByVal id As String) As String
        Return Configs.CommentFile & "Comments_" & id & ".htm"
    End Function

    <Fact>
    Public Sub Comments_are_created_moderated_found_written_and_deleted()
        NewRequest()
        Dim key As String = Unique("cplkey")
        Dim articleId As Integer = NewArticle("/a/cpl.aspx")
        Dim page As Pages = NewPage(Unique("cplpage"))
        Dim first As Comments = NewComment(articleId, Nothing, "[b]first[/b] " & key)
        Dim second As Comments = NewComment(articleId, Nothing, "second " & key)
        NewComment(0, page.PageID, "on page " & key)

        Dim got As New Comments With {.CommentsID = first.CommentsID}
        got.GetByID()
        Assert.Equal(Tuple.Create("Ann", "10.1.2.3", articleId, "http://ann.example/"), Tuple.Create(got.AddedBy, got.AddedByIP, got.ArticleId, got.AddedByURL))

        Dim writer As New Comments With {.ArticleId = articleId}
        Assert.Equal(3, writer.WriteAricleComment(0))
        Dim html As String = File.ReadAllText(CommentFile(articleId.ToString))
        Assert.Contains("Bình luận (2)", html)
        Assert.Contains("<a href=""http://ann.example/"" target=""blank"">Ann:</a>", html)
        Assert.Contains("<p><b>first</b> " & key & "</p>", html)
        Assert.Equal("/a/cpl.aspx#Comments_2", writer.ArticlePathReturn)

        second.Status = False
        second.UpdateStatus()
        first.Body = "edited " & key
        first.Status = True
        first.Update()
        Assert.Equal(2, writer.WriteAricleComment(0))
        html = File.ReadAllText(CommentFile(articleId.ToString))
        Assert.DoesNotContain("second", html)
        Assert.Contains("edited " & key, html)

        Dim pageWriter As New Comments With {.PageID = page.PageID}
        Assert.Equal(2, pageWriter.WriteAricleComment(1))
        Assert.Contains("on page " & key, File.ReadAllText(CommentFile(page.PageID)))
        Assert.Equal(page.PagePath & "#Comments_1", pageWriter.ArticlePathReturn)

        Dim all As DataTable = New Comments().GetAll().Tables(0)
        Assert.Equal(2, all.Select("Body LIKE '%" & key & "'").Length)
        Assert.Equal(page.PageTitle, New Comments().GetAllPageComment().Tables(0).Select("Body = 'on page " & key & "'")(0)("PageTitle"))

        Dim finder As New Comments With {.KeyWord = key}
        first.Delete()
        Assert.Equal(2, finder.Find().Tables(0).Rows.Count)
        writer.DeleteByArticle()
        Assert.Equal(1, finder.Find().Tables(0).Rows.Count)
        pageWriter.DeleteByPage()
        Assert.Equal(0, finder.Find().Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub Comment_rules_BlockIP_commenter_link_empty_keyword_and_file()
        NewRequest()
        Dim rnd As New Random()
        Dim ip As String = "10." & rnd.Next(256) & "." & rnd.Next(256) & "." & rnd.Next(256)
        Dim articleId As Integer = NewArticle("/a/cplrules.aspx")
        Dim c As Comments = NewComment(articleId, Nothing, Unique("cplrule"), "javascript:alert(1)", ip)
        ' An address goes into IPBlock.jt once, also after a listed address that ends with it;
        ' blocking it again answers False.
        Dim longer As Comments = NewComment(articleId, Nothing, Unique("cplrule"), , "1" & ip)
        Assert.Equal("1" & ip & "|True", New Comments With {.CommentsID = longer.CommentsID}.BlockIP())
        Dim blocker As New Comments With {.CommentsID = c.CommentsID}
        Assert.Equal(ip & "|True", blocker.BlockIP())
        Assert.Equal(ip & "|False", blocker.BlockIP())
        Dim blocked As String = File.ReadAllText(Configs.FolderSaveData & "IPBlock.jt")
        Assert.Contains("1" & ip & "|", blocked)
        Assert.Equal(("|" & blocked).IndexOf("|" & ip & "|"), ("|" & blocked).LastIndexOf("|" & ip & "|"))
        ' A commenter URL that is not http or https gives no link.
        Dim w As New Comments With {.ArticleId = articleId}
        w.WriteAricleComment(0)
        Dim html As String = File.ReadAllText(CommentFile(articleId.ToString))
        Assert.Contains("<cite>Ann:</cite>", html)
        Assert.DoesNotContain("javascript", html)
        ' An empty keyword finds every comment.
        Assert.Equal(1, New Comments().Find().Tables(0).Select("CommentsID = " & c.CommentsID).Length)
        ' With no comments left, the article's comment file is deleted.
        c.Delete() : longer.Delete()
        w.WriteAricleComment(0, articleId.ToString)
        Assert.False(File.Exists(CommentFile(articleId.ToString)))
    End Sub

    <Fact>
    Public Sub Pages_are_created_edited_read_listed_and_deleted()
        Dim title As String = Unique("cplpage")
        Dim p As Pages = NewPage(title)
        Dim got As New Pages With {.PageID = p.PageID}
        got.GetByEdit()
        Assert.Equal(Tuple.Create(title, True, True, 0, "/Page/" & title & ".aspx", "pw"), Tuple.Create(got.PageTitle, got.Status, got.CommentsEnabled, got.ViewCount, got.PagePath, got.PagePassword))

        p.PageTitle = title & " edited"
        p.CommentsEnabled = False
        p.Update()
        p.PagePath = "/Page/" & title & "-2.aspx"
        p.UpdateArticlePath()
        p.UpdateViewCount()
        Dim after As New Pages With {.PageID = p.PageID}
        after.GetAfterIns()
        Assert.Equal(Tuple.Create(title & " edited", True, False, 1, p.PagePath, "pw"), Tuple.Create(after.PageTitle, after.Status, after.CommentsEnabled, after.ViewCount, after.PagePath, after.PagePassword))

        p.PageTitle &= " & ""co""" : p.Update()
        p.WriteTop10Last()
        Assert.Contains("<li><a href=""" & p.PagePath & """ title=""" & title & " edited &amp; &quot;co&quot;"">", p.ReadTop10Last())
        Assert.Equal(1, p.GetAll().Tables(0).Select("PageID = '" & p.PageID & "'").Length)
        p.Delete()
        Assert.Equal(0, p.GetAll().Tables(0).Select("PageID = '" & p.PageID & "'").Length)
    End Sub

    Private Shared Function NewLinkCat(ByVal name As String) As LinkCat
        Dim lc As New LinkCat With {.CatName = name, .Description = "links of " & name}
        lc.Create()
        lc.CatID = CInt(lc.GetByName().Tables(0).Rows(0)("CatID"))
        Return lc
    End Function

    <Fact>
    Public Sub Links_are_filed_under_categories_and_listed()
        Dim cat As LinkCat = NewLinkCat(Unique("cplcat"))
        Dim name As String = Unique("cpllink")
        For Each isPrivate As Boolean In {False, True}
            Dim l As New Link With {.LinkName = name & isPrivate.ToString, .LinkAddress = "http://" & name & isPrivate.ToString & ".example/",
                .LinkDesc = "d", .TargetType = 1, .IsPrivate = isPrivate, .LinkCat = cat.CatID}
            l.Create()
            l.SetTempLinkCat(0)
        Next
        Dim lister As New Link With {.LinkCat = cat.CatID}
        Dim rows As DataTable = lister.GetAll().Tables(0)
        Assert.Equal(2, rows.Rows.Count)
        Dim link As New Link With {.LinkID = CInt(rows.Select("LinkName = '" & name & "True'")(0)("LinkID"))}
        link.GetByID()
        Assert.Equal(Tuple.Create(name & "True", True, 1), Tuple.Create(link.LinkName, link.IsPrivate, link.TargetType))
        Assert.Equal(cat.CatID & ",", link.GetAllCat(1))
        Assert.Contains("CatID=" & cat.CatID & """>" & cat.CatName & "</a>,", link.GetAllCat(0))

        Dim byCat As String = lister.GetByCat(0, cat.CatID)
        Assert.Equal("<li><a href=""http://" & name & "False.example/"" title=""" & name & "False"" target=""_top"">" & name & "False</a></li>", byCat)
        Assert.Equal("OK", cat.WriteLinkCat(5))
        Assert.Contains("<h3>" & cat.CatName & "</h3><div class=""hr fl"">&nbsp;</div><div class=""content-box""><ul>" & byCat & "</ul>", link.ReadTopLink())
        ' A name is shown as text, and an address that is not http or https gives an empty href.
        Dim marked As New Link With {.LinkName = "<b>" & name, .LinkAddress = "javascript:alert(1)", .LinkDesc = "d", .TargetType = 2, .LinkCat = cat.CatID}
        marked.Create() : marked.SetTempLinkCat(0)
        Assert.Contains("<li><a href="""" title=""&lt;b&gt;" & name & """>&lt;b&gt;" & name & "</a></li>", lister.GetByCat(0, cat.CatID))

        link.LinkName = name & "Renamed"
        link.Update()
        link.GetByID()
        Assert.Equal(name & "Renamed", link.LinkName)
        link.RemoveTempLinkCat()
        Assert.Equal("", link.GetAllCat(1))
        link.Delete()
        Assert.Equal(0, New Link With {.LinkCat = 0}.GetAll().Tables(0).Select("LinkID = " & link.LinkID).Length)
    End Sub

    <Fact>
    Public Sub Link_categories_are_kept_and_written_in_each_form()
        Dim cat As LinkCat = NewLinkCat(Unique("cplcat"))
        cat.CatName &= "x"
        cat.Description = "changed"
        cat.Update()
        Dim got As New LinkCat With {.CatID = cat.CatID}
        got.GetByID()
        Assert.Equal(Tuple.Create(cat.CatName, "changed"), Tuple.Create(got.CatName, got.Description))
        Dim box As String = "<span class=""cboCatItem""><label><input type=""checkbox"" style=""width:1%;"" id=""cboCategory" & cat.CatID & """ name=""cboCategory"" value=""" & cat.CatID & """ />" & cat.CatName & "</label></span>"
        Dim checkedForm As String = cat.WriteLinkCat(0, cat.CatID & ",")
        Assert.Contains(box, checkedForm)
        Assert.EndsWith("</div><script language=""javascript"" type=""text/javascript"">gmobj(""cboCategory" & cat.CatID & """).checked = true;</script>", checkedForm)
        Dim plain As String = cat.WriteLinkCat(3)
        Assert.StartsWith("<div class=""divCategory"">", plain)
        Assert.Contains(box, plain)
        Assert.EndsWith("</div>", plain)
        Dim menu As String = cat.WriteLinkCat(4)
        Assert.StartsWith("<select name=""cboCategory""><option value=""0"">View all categories</option>", menu)
        Assert.Contains("<option value=""" & cat.CatID & """>" & cat.CatName & "</option>", menu)
        ' An empty category gets no box in the sidebar file.
        cat.WriteLinkCat(5)
        Assert.DoesNotContain(cat.CatName, New Link().ReadTopLink())
        ' A name with markup is written as text.
        cat.CatName = "<i>" & cat.CatName : cat.Update()
        Assert.Contains("<option value=""" & cat.CatID & """>&lt;i&gt;" & cat.CatName.Substring(3) & "</option>", cat.WriteLinkCat(4))
        cat.Delete()
        Assert.Equal(0, cat.GetByName().Tables(0).Rows.Count)
    End Sub
End Class
