Imports System
Imports System.Web
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.SqlClient
Imports FenlaRen.Core.DAL
Imports FenlaRen.Core.Utilities
Imports System.Web.UI
Imports System.IO
Imports System.Text.RegularExpressions

Namespace BLL
''' <summary>
''' Business object for one category row; Create, Update, Delete and GetParentCat hand the whole
''' object to CategoryPrv, so the provider reads whatever property values are set at the time of the
''' call. The other methods build HTML for menus, admin lists and breadcrumbs.
''' </summary>
Public Class Categories
    Public Property TitleNone As String
    Public Property CatIndex As Integer
    Public Property CatID As Integer
    Public Property Title As String
    Public Property SubCat As Integer
    Public Property Description As String

    Dim util As Common = New Common
    ''' <summary>
    ''' Each Categories instance creates its own provider, and every data call in this class goes
    ''' through it.
    ''' </summary>
    Public CategoryPrv As DAL.CategoryProvider = New DAL.CategoryProvider

    Public Sub Create()
        CategoryPrv.Create(Me)
    End Sub
    Public Sub Update()
        CategoryPrv.Update(Me)
    End Sub
    Public Sub Delete()
        CategoryPrv.Delete(Me)
    End Sub
    ''' <summary>
    ''' Returns a DataSet for this object's values; the integer-argument calls further down are
    ''' instead assigned to a SqlDataReader and iterated row by row.
    ''' </summary>
    Public Function GetParentCat() As DataSet
        Return CategoryPrv.GetParentCat(Me)
    End Function
#Region "Write Categories"
    ''' <summary>
    ''' Builds a two-level menu: top-level rows come from GetParentCat(0), and each row's CatID is
    ''' passed back to fetch its children, so n top-level rows cost n+1 provider calls. The file is
    ''' written only after all reading finishes, so any exception (all are swallowed) leaves the
    ''' previous file unchanged.
    ''' </summary>
    Public Sub WriteCategory()
        ' Collects the IDs for the script's MenuItem array; it is seeded with "0," for the home
        ' item, so it is never empty when trimmed later.
        Dim strIDs As New System.Text.StringBuilder
        Dim str As New System.Text.StringBuilder
        Dim drCat, drCate As SqlDataReader
        Try
            drCat = CategoryPrv.GetParentCat(0)
            str.Append("<ul>")
            str.Append("   <li class=""first"">")
            str.Append("       <a id=""mnu_item_0"" class=""selected"" href=""" & Configs.HomeUrl & """ title=""Trang chủ""><span>Trang chủ</span></a>")
            str.Append("   </li>")
            strIDs.Append("0,")
            While drCat.Read
                str.Append("   <li>")
                ' Link shape is /c{CatID}s{SubCat}/{TitleNone}; for CatID 5, SubCat 0 and
                ' TitleNone "tin-tuc" this gives /c5s0/tin-tuc. Only Title is HTML-encoded.
                str.Append("       <a id=""mnu_item_" & drCat("CatID").ToString & """ href=""/c" & drCat("CatID").ToString & "s" & drCat("SubCat").ToString & "/" & drCat("TitleNone").ToString & """><span>" & System.Web.HttpContext.Current.Server.HtmlEncode(drCat("Title").ToString) & "</span></a>")
                ' Only top-level IDs go into the array; child items get no id and are not listed.
                strIDs.Append(drCat("CatID").ToString & ",")
                drCate = CategoryPrv.GetParentCat(Int32.Parse(drCat("CatID").ToString))
                If drCate.HasRows = True Then
                    str.Append("       <ul>")
                    While drCate.Read
                        str.Append("           <li>")
                        str.Append("               <a href=""/c" & drCate("CatID").ToString & "s" & drCate("SubCat").ToString & "/" & drCate("TitleNone").ToString & """><span>" & System.Web.HttpContext.Current.Server.HtmlEncode(drCate("Title").ToString) & "</span></a>")
                        str.Append("           </li>")
                    End While
                    str.Append("       </ul>")
                End If
                str.Append("   </li>")
                ' Each child reader is closed before the next parent row opens a new one.
                drCate.Close()
            End While
            ' An empty list item is always appended after the last category.
            str.Append("   <li>")
            str.Append("   </li>")
            str.Append("</ul>")
            ' Drops the trailing comma: "0,3,7," becomes "0,3,7", giving var MenuItem=[0,3,7];.
            str.Append("<script language=""javascript"" type=""text/javascript"">var MenuItem=[" & Left(strIDs.ToString, strIDs.ToString.Length - 1) & "];</script>")
            drCat.Close()

            ' Append is False, so the fixed-name file is overwritten each run; ReadCategory reads
            ' a file of the same name under ~/Resource.
            Using wf As StreamWriter = New StreamWriter(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_cat.htm", False, System.Text.Encoding.UTF8)
                wf.Write(str)
                wf.Flush()
                wf.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The type value picks the output: 1 is the admin table, 2 a select with a "None" option, 3 a
    ''' checkbox div, 4 a select with "View all categories", and 5 a select named "c". For any other
    ''' value no wrapper is written and the rows add nothing, but the queries still run. There is no
    ''' Try here, so reader or parse errors reach the caller.
    ''' </summary>
    Public Function WriteCategoryInside(ByVal type As Integer, Optional ByVal selectedID As String = "") As String
        ' Counts every rendered row, parents and children alike; it drives row shading and the
        ' row-actions-{i} ids.
        Dim i As Integer = 0
        Dim str As New System.Text.StringBuilder
        If type = 1 Then
            str.Append("<table border=""0"" class=""tblMain"" width=""100%"">")
            str.Append("<tr class=""header"">")
            str.Append("<th align=""center""><input type=""checkbox"" name=""cboCheck"" onclick=""Util.CheckAll(document.aspnetForm.cboCheck);"" /></th>")
            str.Append("<th>Name</th>")
            str.Append("<th>Description</th>")
            str.Append("<th align=""center"">Posts</th>")
            str.Append("</tr>")
        ElseIf type = 2 Then
            str.Append("<select name=""cboCategory"">")
            str.Append("<option value=""0"">None</option>")
        ElseIf type = 3 Then
            str.Append("<div class=""divCategory"">")
        ElseIf type = 4 Then
            str.Append("<select name=""cboCategory"">")
            str.Append("<option value=""0"">View all categories</option>")
        ElseIf type = 5 Then
            str.Append("<select name=""c"">")
            str.Append("<option value=""0"">Toàn bộ các mục</option>")
        End If
        Dim dr As SqlDataReader = CategoryPrv.GetParentCat(0)
        Dim drCate As SqlDataReader
        While dr.Read
            If type = 1 Then
                ' Because i also advances for child rows, shading alternates over the flattened
                ' list: rows 1, 3, 5 are shaded.
                If (i Mod 2 <> 0) Then
                    str.Append("<tr style=""background-color:#F9F9F9;"">")
                Else
                    str.Append("<tr>")
                End If
                Dim strDel As String
                ' Category 1 (compared as a string) gets neither a selection checkbox nor a Delete
                ' link.
                If (dr("CatID").ToString <> "1") Then
                    strDel = "<span class=""delete""><a onclick=""javascript:return confirm('Are you sure ?!')"" href=""ArticleCategory.aspx?action=Delete&CatID=" & dr("CatID").ToString & """>Delete</a></span>"
                    str.Append("<td align=""center""><input type=""checkbox"" name=""cboCheck"" value=""" & dr("CatID").ToString & """ /></td>")
                Else
                    strDel = ""
                    str.Append("<td align=""center""></td>")
                End If
                ' The same i ties Util.DisplayAction(i) to the hidden div row-actions-{i}, so the
                ' two must stay in step.
                str.Append("<td onmouseover=""javascript:Util.DisplayAction(" & i.ToString & ");"" onmouseout=""javascript:Util.HideAction(" & i.ToString & ");""><a class=""lnkArticle"" href=""ArticleCategory.aspx?action=Edit&CatID=" & dr("CatID").ToString & """ title=""" & HttpUtility.HtmlEncode(dr("Title").ToString) & """>" & HttpUtility.HtmlEncode(dr("Title").ToString) & "</a><div style=""display:none;"" class=""row-actions"" id=""row-actions-" & i.ToString() & """><span class=""edit""><a href=""ArticleCategory.aspx?action=Edit&CatID=" & dr("CatID").ToString & """>Edit</a> | </span>" & strDel & "</div></td>")
                str.Append("<td>" & HttpUtility.HtmlEncode(dr("Description").ToString) & "</td>")
                str.Append("<td align=""center"">" & dr("TotalArticles").ToString & "</td>")
                str.Append("</tr>")
            ElseIf type = 2 Or type = 4 Or type = 5 Then
                If selectedID = dr("CatID").ToString Then
                    str.Append("<option selected=""selected"" value=""" & dr("CatID").ToString & """>" & HttpUtility.HtmlEncode(dr("Title").ToString) & "</option>")
                Else
                    str.Append("<option value=""" & dr("CatID").ToString & """>" & HttpUtility.HtmlEncode(dr("Title").ToString) & "</option>")
                End If
            ElseIf type = 3 Then
                ' The value is "CatID|SubCat", and the id cboCategory{CatID} is what the selection
                ' script at the end targets.
                str.Append("<span class=""cboCatItem""><label><input type=""checkbox"" id=""cboCategory" & dr("CatID").ToString & """ name=""cboCategory"" value=""" & dr("CatID").ToString & "|" & dr("SubCat").ToString & """ />" & HttpUtility.HtmlEncode(dr("Title").ToString) & "</label></span>")
            End If
            i += 1
            ' Children are queried for every type, including 2, where they produce no output.
            drCate = CategoryPrv.GetParentCat(Int32.Parse(dr("CatID").ToString))
            While drCate.Read
                If type = 1 Then
                    If (i Mod 2 <> 0) Then
                        str.Append("<tr style=""background-color:#F9F9F9;"">")
                    Else
                        str.Append("<tr>")
                    End If
                    Dim strDel As String
                    If (drCate("CatID").ToString <> "1") Then
                        strDel = "<span class=""delete""><a onclick=""javascript:return confirm('Are you sure ?!')"" href=""ArticleCategory.aspx?action=Delete&CatID=" & drCate("CatID").ToString & """>Delete</a></span>"
                        str.Append("<td align=""center""><input type=""checkbox"" name=""cboCheck"" value=""" & drCate("CatID").ToString & """ /></td>")
                    Else
                        strDel = ""
                        str.Append("<td align=""center""></td>")
                    End If
                    ' "+---" marks a child row; otherwise the cells match the parent row.
                    str.Append("<td onmouseover=""javascript:Util.DisplayAction(" & i.ToString & ");"" onmouseout=""javascript:Util.HideAction(" & i.ToString & ");""><a class=""lnkArticle"" href=""ArticleCategory.aspx?action=Edit&CatID=" & drCate("CatID").ToString & """ title=""" & HttpUtility.HtmlEncode(drCate("Title").ToString) & """>+---&nbsp;" & HttpUtility.HtmlEncode(drCate("Title").ToString) & "</a><div style=""display:none;"" class=""row-actions"" id=""row-actions-" & i.ToString() & """><span class=""edit""><a href=""ArticleCategory.aspx?action=Edit&CatID=" & drCate("CatID").ToString & """>Edit</a> | </span>" & strDel & "</div></td>")
                    str.Append("<td>" & HttpUtility.HtmlEncode(drCate("Description").ToString) & "</td>")
                    str.Append("<td align=""center"">" & drCate("TotalArticles").ToString & "</td>")
                    str.Append("</tr>")
                ElseIf type = 3 Then
                    str.Append("<span class=""cboCatItem"">&nbsp;&nbsp;&nbsp;&nbsp;<label><input type=""checkbox"" name=""cboCategory"" id=""cboCategory" & drCate("CatID").ToString & """ value=""" & drCate("CatID").ToString & "|" & drCate("SubCat").ToString & """ />" & HttpUtility.HtmlEncode(drCate("Title").ToString) & "</label></span>")
                ElseIf type = 4 Or type = 5 Then
                    If selectedID = drCate("CatID").ToString Then
                        str.Append("<option selected=""selected"" value=""" & drCate("CatID").ToString & """>----" & HttpUtility.HtmlEncode(drCate("Title").ToString) & "</option>")
                    Else
                        str.Append("<option value=""" & drCate("CatID").ToString & """>----" & HttpUtility.HtmlEncode(drCate("Title").ToString) & "</option>")
                    End If
                End If
                i += 1
            End While
            drCate.Close()

        End While
        ' The header row is repeated as a footer before the table closes.
        If type = 1 Then
            str.Append("<tr class=""header"">")
            str.Append("<th align=""center""><input type=""checkbox"" name=""cboCheck"" onclick=""Util.CheckAll(document.aspnetForm.cboCheck);"" /></th>")
            str.Append("<th>Name</th>")
            str.Append("<th>Description</th>")
            str.Append("<th align=""center"">Posts</th>")
            str.Append("</tr>")
            str.Append("</table>")
        ElseIf type = 2 Or type = 4 Or type = 5 Then
            str.Append("</select>")
        ElseIf type = 3 Then
            str.Append("</div>")
            ' For type 3, selectedID is a comma list: "3,,7" splits into "3", "" and "7"; the
            ' empty piece is skipped, so two checkboxes are ticked.
            If (selectedID <> "") Then
                str.Append("<script language=""javascript"" type=""text/javascript"">")
                Dim selectedIDs() As String = Regex.Split(selectedID, ",")
                For Each item As String In selectedIDs
                    If (item <> "") Then str.Append("gmobj(""cboCategory" & item & """).checked = true;")
                Next

                str.Append("</script>")
            End If
        End If

        dr.Close()
        Return str.ToString
    End Function
    ''' <summary>
    ''' Returns the cached menu file's text, or "" when the read fails for any reason, since
    ''' exceptions are swallowed.
    ''' </summary>
    Public Function ReadCategory() As String
        Dim str As String = ""
        Try
            Using rf As StreamReader = New StreamReader(HttpContext.Current.Server.MapPath("~/Resource/0afa541d68697b0b25e9b740ee9dab80_cat.htm"), System.Text.Encoding.UTF8)
                str = rf.ReadToEnd()
                rf.Close()
            End Using
        Catch ex As Exception
        End Try
        Return str
    End Function
#End Region
    ''' <summary>
    ''' Fills this object from the provider's first row; with no row the properties keep their
    ''' values. A parse failure is swallowed and may leave the properties partly assigned. TitleNone
    ''' is not read here.
    ''' </summary>
    Public Sub GetByID()
        Try
            Dim dr As SqlDataReader = CategoryPrv.GetByID(Me)
            If (dr.Read) Then
                Me.CatID = Int32.Parse(dr("CatID").ToString)
                Me.Description = dr("Description").ToString
                Me.Title = dr("Title").ToString
                Me.CatIndex = Int32.Parse(dr("CatIndex").ToString)
                Me.SubCat = Int32.Parse(dr("SubCat").ToString)
            End If
            dr.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds a breadcrumb and sets Title, SubCat and CatID for the current category. A _SubCat of
    ''' 0 is replaced by _CatID, so the query then matches just the one row.
    ''' </summary>
    Public Function WriteCat(ByVal _CatID As Integer, ByVal _SubCat As Integer, ByVal Home As String) As String
        Try
            If _SubCat = 0 Then _SubCat = _CatID
            Dim str As New System.Text.StringBuilder
            str.Append("<ul>")
            str.Append("     <li class=""first""><a href=""/"">" & Home & "</a></li>")
            Using db As New FenlaRenDataContext
                ' The SiteID filter binds only to the _SubCat branch. For _CatID 8 and _SubCat 3,
                ' rows 8 and 3 are returned, ordered by SubCat ascending.
                Dim query = From c In db.ArticleCategories Where (c.CatID = _CatID Or (c.CatID = _SubCat And c.SiteID = CInt(Configs.SiteID))) Order By c.SubCat Select c.CatID, c.Title, c.TitleNone, c.SubCat
                For Each t In query
                    ' The current category is shown as plain text and copies its values into Me;
                    ' every other row becomes a link in the same /c{CatID}s{SubCat}/{TitleNone}
                    ' shape as the menu.
                    If _CatID = t.CatID Then
                        str.Append("<li>" & HttpUtility.HtmlEncode(t.Title) & "</li>")
                        Me.Title = t.Title
                        Me.SubCat = _SubCat
                        Me.CatID = _CatID
                    Else
                        str.Append("<li><a href=""/c" & t.CatID & "s" & t.SubCat & "/" & t.TitleNone & """>" & HttpUtility.HtmlEncode(t.Title) & "</a></li>")
                    End If
                Next
            End Using
            str.Append("</ul>")
            Return str.ToString
        Catch ex As Exception
            ' Any failure discards the partial markup and returns "".
            Return ""
        End Try
    End Function
End Class
End Namespace
