Imports System
Imports System.Web
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.SqlClient
Imports FenlaRen.Core.DAL
Imports FenlaRen.Core.Utilities
Imports System.Web.UI
Imports System.IO

Namespace BLL
''' <summary>
''' Business object for one comment; the CRUD and query methods pass Me to commentPrv. BlockIP
''' maintains a pipe-separated IP list file, and WriteAricleComment renders an article's or page's
''' comments into a static HTML file.
''' </summary>
Public Class Comments
    Private util As Common = New Common

    Public Property IsAdmin As Boolean
    Public Property PageTitle As String
    Public Property PagePath As String
    Public Property PageID As String

    Public Property ArticlePathReturn As String
    Public Property AddedByURL As String
    Public Property Status As Boolean
    Public Property KeyWord As String
    Public Property ArticleTitle As String
    Public Property ArticlePath As String
    Public Property Title As String
    Public Property CommentsID As Integer
    Public Property AddedBy As String
    Public Property AddedByEmail As String
    Public Property AddedByIP As String
    Public Property AddedDate As DateTime
    Public Property Body As String
    Public Property ArticleId As Integer

    ''' <summary>
    ''' Each instance owns a separate provider; every data call in this class goes through it.
    ''' </summary>
    Public commentPrv As DAL.CommentProvider = New DAL.CommentProvider

    Public Sub Create()
        commentPrv.Create(Me)
    End Sub
    Public Sub Update()
        commentPrv.Update(Me)
    End Sub
    Public Sub Delete()
        commentPrv.Delete(Me)
    End Sub
    Public Sub DeleteByArticle()
        commentPrv.DeleteByArticle(Me)
    End Sub
    Public Sub DeleteByPage()
        commentPrv.DeleteByPage(Me)
    End Sub
    Public Sub UpdateStatus()
        commentPrv.UpdateStatus(Me)
    End Sub
    Public Function BlockIP() As String
        Dim reStr As String = ""
        Try
            GetByID()
            Dim str As String = ""
            Dim rInfo As String = ""
            Dim str_blockip As String = Me.AddedByIP & "|"

            Dim rf As StreamReader = New StreamReader(Configs.FolderSaveData & "IPBlock.jt", System.Text.Encoding.UTF8)
            str = rf.ReadToEnd()
            rf.Close()

            reStr = str_blockip
            If ("|" & str).Contains("|" & str_blockip) = False Then
                rInfo = str & str_blockip
                Using writer As StreamWriter = New StreamWriter(Configs.FolderSaveData & "IPBlock.jt", False, System.Text.Encoding.UTF8)
                    writer.Write(rInfo)
                    writer.Flush()
                    writer.Close()
                    reStr += "True"
                End Using
            Else
                reStr += "False"
            End If
        Catch ex As Exception
        End Try
        Return reStr
    End Function
    ''' <summary>
    ''' Copies the provider's first row into this object; Title, Status and the page fields are not
    ''' set. A missing row leaves everything as it was, and parse errors are swallowed.
    ''' </summary>
    Public Sub GetByID()
        Try
            Dim dr As SqlDataReader = commentPrv.GetByID(Me)
            If (dr.Read) Then
                Me.AddedBy = dr("AddedBy").ToString
                Me.AddedByEmail = dr("AddedByEmail").ToString
                Me.AddedByIP = dr("AddedByIP").ToString
                Me.AddedDate = DateTime.Parse(dr("AddedDate").ToString)
                Me.Body = dr("Body").ToString
                Me.CommentsID = Integer.Parse(dr("CommentsID").ToString)
                Me.AddedByURL = dr("AddedByURL").ToString
                Me.ArticleId = Integer.Parse(dr("ArticleId").ToString)
            End If
            dr.Close()
        Catch ex As Exception

        End Try
    End Sub
    Public Function GetByArticle() As DataSet
        Return commentPrv.GetByArticle(Me)
    End Function
    Public Function GetAll() As DataSet
        Return commentPrv.GetAll()
    End Function
    Public Function GetAllPageComment() As DataSet
        Return commentPrv.GetAllPageComment()
    End Function
    Public Function Find() As DataSet
        Return commentPrv.Find(Me)
    End Function
    Friend Shared Function CommenterLink(ByVal url As String) As String
        Dim target As Uri = Nothing
        If String.IsNullOrEmpty(url) OrElse Not Uri.TryCreate(url, UriKind.Absolute, target) Then Return ""
        If target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps Then Return ""
        Return HttpUtility.HtmlAttributeEncode(url)
    End Function
    ''' <summary>
    ''' TypeComment 0 reads article comments and 1 reads page comments, each through the provider
    ''' with Me. The rendered list is written to Configs.CommentFile as Comments_{ownerID}.htm, or
    ''' that file is deleted when there are no comments. The return value is the comment count plus
    ''' one; any other TypeComment returns 1 and deletes Comments_.htm.
    ''' </summary>
    Public Function WriteAricleComment(ByVal TypeComment As Integer, Optional ByVal ArticleID As String = "") As Integer
        Dim ownerID As String = ""
        Dim CommentText As New System.Text.StringBuilder
        Dim i As Integer = 0
        ' The counter is 1-based, so after the loop it equals count+1; the heading subtracts 1.
        Dim CommentID As Integer = 1
        Dim strContent As New System.Text.StringBuilder
        Try
            If (TypeComment = 0) Then
                ' Comment Article
                CommentID = 1
                Dim dr As SqlDataReader = commentPrv.GetByArticleLow(Me)
                If (dr.HasRows) Then
                    While dr.Read
                        ' Every row overwrites Me's properties, so afterwards Me holds the last
                        ' comment's values, and ArticlePathReturn points at its anchor.
                        Me.ArticleId = Integer.Parse(dr("ArticlesId").ToString)
                        Me.AddedBy = dr("AddedBy").ToString
                        ' Stored times are shifted by Configs.TimeLine hours before display.
                        Me.AddedDate = DateTime.Parse(dr("AddedDate").ToString).AddHours(Configs.TimeLine)
                        ' The body goes through util.BBCode, and its result is inserted into the
                        ' paragraph as returned.
                        Me.Body = util.BBCode(dr("Body").ToString)
                        Me.AddedByURL = dr("AddedByURL").ToString
                        Me.ArticlePath = dr("ArticlePath").ToString
                        Me.ArticleTitle = dr("Title").ToString
                        ownerID = dr("ArticlesId").ToString
                        CommentText.Append("<li id=""Comments_" & CommentID & """>")
                        Dim linkUrl As String = CommenterLink(AddedByURL)
                        If (linkUrl = "") Then
                            CommentText.Append("<cite>" & HttpUtility.HtmlEncode(AddedBy) & ":</cite><br />")
                        Else
                            CommentText.Append("<cite><a href=""" & linkUrl & """ target=""blank"">" & HttpUtility.HtmlEncode(AddedBy) & ":</a></cite><br />")
                        End If

                        ' "HH:mm tt" prints a 24-hour time followed by the AM/PM designator.
                        CommentText.Append("<small class=""commentmetadata""><a href=""#Comments_" & CommentID & """>" & String.Format("{0:dd/MM/yyyy}", AddedDate) & " at " & String.Format("{0:HH:mm tt}", AddedDate) & "</a></small>")
                        CommentText.Append("<p>" & Me.Body & "</p>")
                        CommentText.Append("<span class=""number"">" & CommentID & "</span>")
                        CommentText.Append("</li>")

                        Me.ArticlePathReturn = Me.ArticlePath & "#Comments_" & CommentID.ToString
                        CommentID += 1

                    End While
                Else
                    ' With no rows, ownerID comes from the ArticleID argument, so the matching
                    ' file can still be deleted.
                    CommentText.Append("")
                    ownerID = ArticleID
                End If
                dr.Close()
            ElseIf (TypeComment = 1) Then
                ' Comment Page
                CommentID = 1
                Dim dr As SqlDataReader = commentPrv.GetByPageLow(Me)
                If (dr.HasRows) Then

                    While dr.Read
                        Me.AddedBy = dr("AddedBy").ToString
                        Me.AddedDate = DateTime.Parse(dr("AddedDate").ToString).AddHours(Configs.TimeLine)
                        Me.Body = util.BBCode(dr("Body").ToString)
                        Me.AddedByURL = dr("AddedByURL").ToString
                        Me.PagePath = dr("PagePath").ToString
                        Me.PageTitle = dr("PageTitle").ToString
                        ' Pages use PageID as the owner key in the file name.
                        ownerID = dr("PageID").ToString
                        CommentText.Append("<li id=""Comments_" & CommentID & """>")
                        Dim linkUrl As String = CommenterLink(AddedByURL)
                        If (linkUrl = "") Then
                            CommentText.Append("<cite>" & HttpUtility.HtmlEncode(AddedBy) & ":</cite><br />")
                        Else
                            CommentText.Append("<cite><a href=""" & linkUrl & """ target=""blank"">" & HttpUtility.HtmlEncode(AddedBy) & ":</a></cite><br />")
                        End If

                        CommentText.Append("<small class=""commentmetadata""><a href=""#Comments_" & CommentID & """>" & String.Format("{0:dd/MM/yyyy}", AddedDate) & " at " & String.Format("{0:HH:mm tt}", AddedDate) & "</a></small>")
                        CommentText.Append("<p>" & Me.Body & "</p>")
                        CommentText.Append("<span class=""number"">" & CommentID & "</span>")
                        CommentText.Append("</li>")

                        Me.ArticlePathReturn = Me.PagePath & "#Comments_" & CommentID.ToString
                        CommentID += 1

                    End While
                Else
                    CommentText.Append("")
                    ownerID = ArticleID
                End If
                dr.Close()
            End If
            ' For three comments the counter ends at 4, so the heading shows (3).
            strContent.Append("<h3><a href=""#Comments"" name=""Comments"" id=""Comments"" title=""Bình luận"">Bình luận (" & CommentID - 1 & ")</a></h3><div class=""hr fl"">&nbsp;</div>")
            strContent.Append("<ol class=""CommentList"">")
            strContent.Append(CommentText.ToString)
            strContent.Append("</ol>")
            Dim st As String = Configs.CommentFile & "Comments_" & ownerID & ".htm"
            ' Deleting on zero comments keeps a stale file from showing comments that have all
            ' been removed.
            If (CommentText.ToString.Length < 1) Then
                util.DeleteFile(st)
            Else
                ' Append is False, so each run replaces the whole file.
                Using sw As StreamWriter = New StreamWriter(st, False, System.Text.Encoding.UTF8)
                    sw.Write(strContent.ToString)
                    sw.Flush()
                    sw.Close()
                End Using
            End If
        Catch ex As Exception
        End Try
        Return CommentID
    End Function
End Class
End Namespace
