' Handles article tags through a tag data provider. It covers CRUD, the tag names of one article
' as plain text or as HTML links, and a weighted tag cloud. GetCloud turns a table of tags and
' counts into markup from a placeholder template. GetDefaultTag feeds it provider data and, for
' type 0, also writes the result to a file under Configs.FolderSaveData. ReadDefaultTag reads that
' file back later, and GetTag refreshes it on every call. Most methods swallow exceptions and
' return whatever they had built so far, or an empty string.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Text
Imports System.Web

Namespace BLL
    Public Class Tags

        Private _TagID As Integer
        Private _TagName As String
        Private _TotalTag As Integer
        Private _ArticleID As Integer
        Public Property ArticleID() As Integer
            Get
                Return Me._ArticleID
            End Get
            Set(ByVal value As Integer)
                Me._ArticleID = value
            End Set
        End Property
        ''' <summary>
        ''' Public and created per instance; every method passes Me, so the provider reads TagID,
        ''' TagName, ArticleID and TotalTag from this object.
        ''' </summary>
        Public tPrv As New DAL.TagProvider
        Private util As New Utilities.Common
        Public Property TagID() As Integer
            Get
                Return Me._TagID
            End Get
            Set(ByVal value As Integer)
                Me._TagID = value
            End Set
        End Property
        Public Property TagName() As String
            Get
                Return Me._TagName
            End Get
            Set(ByVal value As String)
                Me._TagName = value
            End Set
        End Property
        Public Property TotalTag() As Integer
            Get
                Return Me._TotalTag
            End Get
            Set(ByVal value As Integer)
                Me._TotalTag = value
            End Set
        End Property

        Public Sub Create()
            tPrv.Create(Me)
        End Sub
        Public Function Update() As Boolean
            Dim result As Boolean = False
            Try
                ' The provider answers with a status row. A TagUpdateStatus of "1" means failure
                ' here, and any other value means success. No row, or any exception, also yields
                ' False.
                Dim da As SqlClient.SqlDataReader = tPrv.Update(Me)
                If da.Read Then
                    If da("TagUpdateStatus").ToString() = "1" Then
                        result = False
                    Else
                        result = True
                    End If
                End If
                da.Close()
            Catch ex As Exception
                result = False
            Finally

            End Try
            Return result
        End Function
        Public Sub Delete()
            tPrv.Delete(Me)
        End Sub
        ''' <summary>
        ''' Fills TagID, TagName and TotalTag from the first row. When no row exists, the fields
        ''' keep their values. A parse error is swallowed, so the fields may be only partly updated.
        ''' </summary>
        Public Sub GetByID()
            Try
                Dim da As SqlClient.SqlDataReader = tPrv.GetByID(Me)
                If da.Read Then
                    Me.TagID = Integer.Parse(da("TagID").ToString())
                    Me.TagName = da("TagName").ToString()
                    Me.TotalTag = Integer.Parse(da("TotalTag").ToString())
                End If
                da.Close()
            Catch ex As Exception

            Finally

            End Try

        End Sub
        Public Function GetAll() As DataSet
            Return tPrv.GetAll()
        End Function
        ''' <summary>
        ''' Joins the article's tag names with " , ", for example "news , sport". No tags gives "",
        ''' and an exception returns what was joined before it occurred.
        ''' </summary>
        Public Function GetTagByArticleEdit() As String
            Dim result As String = ""
            Try
                Dim index As Integer = 0
                Dim da As SqlClient.SqlDataReader
                Dim splitChar As String = " , "
                da = tPrv.GetTagByArticleEdit(Me)
                While da.Read
                    If index = 0 Then
                        result += da("TagName").ToString
                    Else
                        result += splitChar & da("TagName").ToString
                    End If
                    index += 1
                End While
                da.Close()
            Catch ex As Exception

            End Try
            Return result
        End Function
        Public Function GetTag() As String
            Dim result As String = ""
            Try
                Dim index As Integer = 0
                Dim da As SqlClient.SqlDataReader
                Dim splitChar As String = ","
                da = tPrv.GetTagByArticleEdit(Me)
                While da.Read
                    If index = 0 Then
                        ' Each link points to /t{TagID}/{TagName converted by utf8_to_ascii}. The
                        ' visible text and title are the HTML-encoded original name, and links are
                        ' joined with a bare ",".
                        result += "<a href=""" & "/t" & HttpUtility.HtmlEncode(da("TagID").ToString) & "/" & HttpUtility.HtmlEncode(util.utf8_to_ascii(da("TagName").ToString)) & """ title=""" & HttpUtility.HtmlEncode(da("TagName").ToString()) & """>" & HttpUtility.HtmlEncode(da("TagName").ToString) & "</a>"
                    Else
                        result += splitChar & "<a href=""" & "/t" & HttpUtility.HtmlEncode(da("TagID").ToString) & "/" & HttpUtility.HtmlEncode(util.utf8_to_ascii(da("TagName").ToString)) & """ title=""" & HttpUtility.HtmlEncode(da("TagName").ToString()) & """>" & HttpUtility.HtmlEncode(da("TagName").ToString) & "</a>"
                    End If
                    index += 1
                End While
                da.Close()

                ' Side effect: every call rebuilds the tag cloud and rewrites its file. The
                ' returned links do not depend on that file.
                Me.GetDefaultTag(0)
            Catch ex As Exception

            End Try
            Return result
        End Function

        ''' <summary>
        ''' Lists every tag, not just this article's, as a javascript: link that passes the tag name
        ''' and TargetID to the client function Tags.AddThisTag.
        ''' </summary>
        Public Function GetTagByArticleUpdate(ByVal TargetID As String) As String
            Dim result As String = ""
            Try
                Dim index As Integer = 0
                Dim da As SqlClient.SqlDataReader
                Dim splitChar As String = " , "
                da = tPrv.GetAllTags()
                While da.Read
                    If index = 0 Then
                        result += "<a href=""javascript:Tags.AddThisTag('" & ScriptArgument(da("TagName").ToString) & "','" & ScriptArgument(TargetID) & "');"" title=""Add this tag"">" & HttpUtility.HtmlEncode(da("TagName").ToString) & "</a>"
                    Else
                        result += splitChar & "<a href=""javascript:Tags.AddThisTag('" & ScriptArgument(da("TagName").ToString) & "','" & ScriptArgument(TargetID) & "');"" title=""Add this tag"">" & HttpUtility.HtmlEncode(da("TagName").ToString) & "</a>"
                    End If
                    index += 1
                End While
                da.Close()
            Catch ex As Exception

            End Try
            Return result
        End Function
        ''' <summary>
        ''' Encodes in reverse order of decoding. The browser first HTML-decodes the attribute, then
        ''' percent-decodes the javascript: URL, then parses the JS string. Escaping "%" as "%25"
        ''' stops URL decoding from producing quotes or other characters inside the script.
        ''' </summary>
        Private Shared Function ScriptArgument(ByVal value As String) As String
            Return HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(value).Replace("%", "%25"))
        End Function
        Public Function ReadDefaultTag() As String
            Dim result As String = ""
            Try
                ' Reads the cloud file written by GetDefaultTag(0). A missing or unreadable file
                ' gives "".
                Dim objReader As New StreamReader(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Tags.htm", System.Text.Encoding.UTF8)
                result = objReader.ReadToEnd()
                objReader.Close()
            Catch ex As Exception

            End Try
            Return result
        End Function
        Public Function GetArticleByTag() As DataSet
            Return tPrv.GetArticleByTag(Me)
        End Function
        Public Function GetCloud(ByVal tagData As DataTable, ByVal cloudTemplate As String) As String
            Dim tagCloud As New StringBuilder
            Dim maxCount, minCount As Double
            ' Compute on an empty table returns DBNull, whose text fails TryParse and leaves the
            ' value at 0.
            Double.TryParse(tagData.Compute("min(TotalTag)", Nothing).ToString, minCount)
            Double.TryParse(tagData.Compute("max(TotalTag)", Nothing).ToString, maxCount)
            For Each row As DataRow In tagData.Rows
                ' Each count is taken as a percentage of the largest count. For example, with
                ' maxCount 10 a count of 7 gives 70, so weight 4. When maxCount is 0, the result
                ' is NaN, every comparison fails, and the row gets weight 0.
                Dim percent As Double = (Double.Parse(row("TotalTag").ToString) / maxCount) * 100
                Dim weight As Integer = 0
                ' Weights 2 to 5 require maxCount above 1. When every tag has count 1, each row
                ' scores 100 percent but falls through to weight 1. Rows under 3 percent are left
                ' out.
                If (percent >= 99 And maxCount > 1) Then
                    weight = 5
                ElseIf (percent >= 70 And maxCount > 1) Then
                    weight = 4
                ElseIf (percent >= 40 And maxCount > 1) Then
                    weight = 3
                ElseIf (percent >= 20 And maxCount > 1) Then
                    weight = 2
                ElseIf (percent >= 3) Then
                    weight = 1
                Else
                    weight = 0
                End If
                If weight > 0 Then
                    ' Fills the template placeholders: $weight$, the HTML-encoded name as $tag$,
                    ' the encoded ASCII form of the name as $urlencodetag$, and the encoded TagID
                    ' as $urlencodetagid$.
                    tagCloud.Append(cloudTemplate.Replace("$weight$", weight.ToString()).Replace("$tag$", HttpUtility.HtmlEncode(row("TagName").ToString())).Replace("$urlencodetag$", HttpUtility.HtmlEncode(util.utf8_to_ascii(row("TagName").ToString()))).Replace("$urlencodetagid$", HttpUtility.HtmlEncode(row("TagID").ToString())))
                End If
            Next
            Return tagCloud.ToString
        End Function

        ''' <summary>
        ''' Type 0 builds the public cloud inside a box, saves it to the file, and returns it. Type
        ''' 1 returns bare edit links to TagUpdate.aspx without saving. Any other type returns "".
        ''' </summary>
        Public Function GetDefaultTag(ByVal type As Integer) As String
            Dim tagCloud As New StringBuilder
            Dim cloudTemplate As String = ""
            Try
                If type = 0 Then
                    tagCloud.Append("<div class=""otherBox fl""><h3>Tags</h3><div class=""hr fl"">&nbsp;</div><div class=""content-box""><ul id=""tagCloud"">")
                    cloudTemplate = "<li><a rel=""nofollow"" href=""/t$urlencodetagid$/$urlencodetag$"" class=""weight$weight$"" title=""$tag$"">$tag$</a></li>"
                    tagCloud.Append(GetCloud(tPrv.GetTagData().Tables(0), cloudTemplate))
                    tagCloud.Append("</ul>")
                    tagCloud.Append("</div></div>")

                    ' Passing False as the append flag overwrites the previous cloud each time
                    ' instead of adding to it.
                    Dim writer As New StreamWriter(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Tags.htm", False, System.Text.Encoding.UTF8)
                    writer.Write(tagCloud)
                    writer.Flush()
                    writer.Close()
                ElseIf type = 1 Then
                    cloudTemplate = "<a href=""TagUpdate.aspx?action=Edit&TagID=$urlencodetagid$&TagName=$urlencodetag$"" class=""weight$weight$"" title=""$tag$"">$tag$</a>"
                    tagCloud.Append(GetCloud(tPrv.GetTagData().Tables(0), cloudTemplate))
                End If
            Catch ex As Exception

            End Try
            Return tagCloud.ToString
        End Function

        ''' <summary>
        ''' For each tag of the current article, lowers the tag's stored total by one, skipping
        ''' totals already at 0 so none go negative. TagID and TotalTag are reused to carry each
        ''' update, so afterwards they hold the last tag processed.
        ''' </summary>
        Public Sub UpdateTotalArticle()
            Try

                Dim da As SqlClient.SqlDataReader = tPrv.GetTagByArticle(Me)
                While da.Read
                    If Integer.Parse(da("TotalTag").ToString()) > 0 Then
                        Me.TagID = Integer.Parse(da("TagID").ToString())
                        Me.TotalTag = Integer.Parse(da("TotalTag").ToString()) - 1
                        Me.tPrv.UpdateTotalArticle(Me)
                    End If
                End While
                da.Close()

            Catch ex As Exception

            End Try
        End Sub

    End Class
End Namespace
