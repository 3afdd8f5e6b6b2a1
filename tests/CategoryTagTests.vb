''' <summary>
''' Covers categories and tags against live storage. Categories made by NewCategory are read back,
''' renamed and written into the menu file, and WriteCategoryInside is checked in its numbered
''' forms: an indented table, checkboxes with a script that ticks the chosen ones, a select, and a
''' top-level-only select. Quotes and ampersands in titles are expected as entities in the lists and
''' the breadcrumb. Tag tests cover the joined edit list, the link list, renaming that refuses a
''' duplicate name, counts lowered by an article but not below zero, and the cloud weights computed
''' from an in-memory table.
''' </summary>
Public Class CategoryTagTests
    Public Sub New()
        NewRequest()
    End Sub

    <Fact>
    Public Sub Categories_are_stored_and_written_to_the_menu()
        Dim key = Uid()
        Dim top = NewCategory("Top " & key), child = NewCategory("Sub " & key, top.CatID)
        Dim c As New Categories With {.CatID = child.CatID}
        c.GetByID()
        Assert.Equal(top.CatID, c.SubCat)
        Assert.Equal("d Sub " & key, c.Description)
        ' A title longer than 50 characters is stored whole.
        Dim longTitle = "Sub2 " & key & New String("t"c, 50)
        c.Title = longTitle : c.CatIndex = 3 : c.Update()
        c.GetByID()
        Assert.Equal(longTitle, c.Title)
        Assert.Equal(3, c.CatIndex)
        c.WriteCategory()
        Dim menu = File.ReadAllText(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_cat.htm")
        Assert.Contains("id=""mnu_item_" & top.CatID & """", menu)
        Assert.Contains("<a href=""/c" & c.CatID & "s" & top.CatID & "/" & longTitle.Replace(" ", "-") & """><span>" & longTitle & "</span>", menu)
        c.Delete()
        Dim gone As New Categories With {.CatID = c.CatID}
        gone.GetByID()
        Assert.Null(gone.Title)
    End Sub

    <Fact>
    Public Sub WriteCategoryInside_lists_sub_categories_under_their_parent()
        Dim key = Uid()
        Dim top = NewCategory("Top " & key), child = NewCategory("Sub " & key, top.CatID)
        Dim a = NewArticle("In " & key)
        a.CategoryId = child.CatID : a.SetTempArticleCat(1)
        Assert.Matches("Top " & key & "</a>.*\+---&nbsp;Sub " & key & "</a>.*?<td align=""center"">1</td>", top.WriteCategoryInside(1))
        Dim boxes = top.WriteCategoryInside(3, child.CatID & ",")
        Assert.Contains("value=""" & child.CatID & "|" & top.CatID & """ />Sub " & key, boxes)
        Assert.Contains("gmobj(""cboCategory" & child.CatID & """).checked = true;", boxes)
        Assert.Contains("<option selected=""selected"" value=""" & child.CatID & """>----Sub " & key, top.WriteCategoryInside(4, child.CatID.ToString()))
        Dim parents = top.WriteCategoryInside(2)
        Assert.Contains("<option value=""" & top.CatID & """>Top " & key, parents)
        Assert.DoesNotContain("Sub " & key, parents) ' type 2 offers top-level categories only
        ' Quotes and ampersands in a title are written as text, in the lists and in the breadcrumb.
        top.Title = "Top """ & key & """ & co" : top.Update()
        Dim shown = "Top &quot;" & key & "&quot; &amp; co"
        Assert.Contains("title=""" & shown & """>" & shown & "</a>", top.WriteCategoryInside(1))
        Assert.Contains("<option value=""" & top.CatID & """>" & shown & "</option>", top.WriteCategoryInside(2))
        Assert.Contains(""">" & shown & "</a></li><li>Sub " & key & "</li>", child.WriteCat(child.CatID, top.CatID, "Home"))
    End Sub

    <Fact>
    Public Sub Tags_are_stored_linked_and_listed()
        Dim key = Uid()
        Dim a = NewArticle("Tagged " & key)
        Dim alpha = NewTag(a.ArticlesId, "alpha" & key)
        NewTag(a.ArticlesId, "beta" & key)
        Dim t As New Tags With {.ArticleID = a.ArticlesId}
        Assert.Equal("alpha" & key & " , beta" & key, t.GetTagByArticleEdit())
        Assert.Contains("<a href=""/t" & alpha & "/alpha" & key & """ title=""alpha" & key & """>alpha" & key & "</a>,<a", t.GetTag())
        Assert.Contains("Tags.AddThisTag('beta" & key & "','txtTags')", t.GetTagByArticleUpdate("txtTags"))
        t.TagID = alpha
        t.GetByID()
        Assert.Equal(1, t.TotalTag)
        Assert.True(HasTitle(t.GetArticleByTag(), a.Title))
        Assert.Contains("title=""alpha" & key & """", t.GetDefaultTag(1))
        t.GetDefaultTag(0)
        Assert.Contains("href=""/t" & alpha & "/alpha" & key & """", t.ReadDefaultTag())
        t.Delete()
        Dim gone As New Tags With {.TagID = alpha}
        gone.GetByID()
        Assert.Null(gone.TagName)
        Assert.Equal("beta" & key, t.GetTagByArticleEdit())
    End Sub

    <Fact>
    Public Sub Tags_Update_refuses_a_name_another_tag_has()
        Dim key = Uid()
        Dim a = NewArticle("Rename " & key)
        NewTag(a.ArticlesId, "one" & key)
        Dim t As New Tags With {.TagID = NewTag(a.ArticlesId, "two" & key), .TagName = "one" & key}
        Assert.False(t.Update())
        t.TagName = "three" & key
        Assert.True(t.Update())
        t.GetByID()
        Assert.Equal("three" & key, t.TagName)
    End Sub

    <Fact>
    Public Sub UpdateTotalArticle_lowers_counts_but_not_below_zero()
        Dim key = Uid()
        Dim a = NewArticle("Count " & key), b = NewArticle("Count2 " & key)
        Dim shared2 = NewTag(a.ArticlesId, "shared" & key)
        NewTag(b.ArticlesId, "shared" & key)
        Dim zero = NewTag(a.ArticlesId, "zero" & key)
        Dim t As New Tags With {.TagID = zero, .TotalTag = 0}
        t.tPrv.UpdateTotalArticle(t)
        t = New Tags With {.ArticleID = a.ArticlesId}
        t.UpdateTotalArticle()
        For Each expected In {New With {.ID = shared2, .Total = 1}, New With {.ID = zero, .Total = 0}}
            Dim g As New Tags With {.TagID = expected.ID}
            g.GetByID()
            Assert.Equal(expected.Total, g.TotalTag)
        Next
    End Sub

    <Fact>
    Public Sub GetCloud_weights_tags_by_their_share_of_the_largest_count()
        Dim cloud = Function(counts As Integer()) As String
                        Dim table As New DataTable
                        table.Columns.Add("TagID") : table.Columns.Add("TagName") : table.Columns.Add("TotalTag", GetType(Integer))
                        For i = 0 To counts.Length - 1
                            table.Rows.Add(i, ChrW(AscW("a"c) + i), counts(i))
                        Next
                        Return New Tags().GetCloud(table, "$tag$$weight$ ")
                    End Function
        ' 100%, 70%, 40%, 20%, 4% and 2% (under the 3% floor) of the largest count.
        Assert.Equal("a5 b4 c3 d2 e1 ", cloud({50, 35, 20, 10, 2, 1}))
        Assert.Equal("a1 b1 ", cloud({1, 1}))
        Assert.Equal("", cloud({0, 0}))
    End Sub
End Class
