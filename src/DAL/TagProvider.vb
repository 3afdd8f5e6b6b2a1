' Maps tag operations onto stored procedures, passing fields from a BLL.Tags object as named
' parameters through SqlHelper. Most methods add @SiteID from configuration, but
' GetTagByArticleEdit, GetTagByArticle and UpdateTotalArticle send no site ID. Create and
' UpdateTotalArticle wrap failures in a new Exception that keeps only the message. The other
' methods let SqlHelper exceptions through unchanged. Methods that return a reader leave the
' caller responsible for closing it.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web
Imports FenlaRen.Core.Utilities
Imports System.Security.Cryptography

Namespace DAL

Public Class TagProvider
    Inherits DataAccess

    ''' <summary>
    ''' Used only for the NoHTML pass on new tag names.
    ''' </summary>
    Private util As New Common

    Public Sub Create(ByVal t As BLL.Tags)
        Try
            Dim parameters(3) As SqlParameter
            parameters(0) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
            parameters(0).Value = t.ArticleID
            parameters(1) = New SqlParameter("@TagName", SqlDbType.NVarChar, 50)
            ' The name is filtered by Common.NoHTML before it is stored; Update sends TagName as
            ' given.
            parameters(1).Value = util.NoHTML(t.TagName)
            parameters(2) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            parameters(2).Value = Configs.SiteID
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Tag_Create", parameters)
        Catch ex As Exception
            ' The rethrown exception is a plain Exception carrying only the original message. The
            ' original type, inner exception and stack trace are not kept, so callers cannot catch
            ' a SqlException from this method.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a reader over whatever the rename procedure selects. The caller must close it even
    ''' when only the update matters.
    ''' </summary>
    Public Function Update(ByVal t As BLL.Tags) As SqlDataReader
        Dim parameters(3) As SqlParameter
        parameters(0) = New SqlParameter("@TagName", SqlDbType.NVarChar, 50)
        parameters(0).Value = t.TagName
        parameters(1) = New SqlParameter("@TagID", SqlDbType.Int, 4)
        parameters(1).Value = t.TagID
        parameters(2) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(2).Value = Configs.SiteID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Tags_UpdateTagName", parameters)
    End Function

    ''' <summary>
    ''' Passes TagID together with the site ID, so the delete targets the tag within this site.
    ''' </summary>
    Public Sub Delete(ByVal t As BLL.Tags)
        Dim parameters(2) As SqlParameter
        parameters(0) = New SqlParameter("@TagID", SqlDbType.Int, 4)
        parameters(0).Value = t.TagID
        parameters(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(1).Value = Configs.SiteID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Tags_Delete", parameters)
    End Sub

    ''' <summary>
    ''' Fetches one tag by TagID, limited to the current site. The returned reader stays open until
    ''' the caller closes it.
    ''' </summary>
    Public Function GetByID(ByVal t As BLL.Tags) As SqlDataReader
        Dim parameters(2) As SqlParameter
        parameters(0) = New SqlParameter("@TagID", SqlDbType.Int, 4)
        parameters(0).Value = t.TagID
        parameters(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(1).Value = Configs.SiteID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Tags_GetByID", parameters)
    End Function

    Public Function GetTagByArticleEdit(ByVal t As BLL.Tags) As SqlDataReader
        Dim parameters(1) As SqlParameter
        parameters(0) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
        parameters(0).Value = t.ArticleID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Tags_GetByArticle", parameters)
    End Function

    Public Function GetAllTags() As SqlDataReader
        Dim parameters(1) As SqlParameter
        parameters(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(0).Value = Configs.SiteID
        ' This uses the same procedure as GetAll but returns a reader. GetTagData calls the
        ' differently named Melnovel_Tags_GetAll.
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_TagsGetAll", parameters)
    End Function

    ''' <summary>
    ''' Lists the current site's articles for one tag as a DataSet, so no connection stays open
    ''' after the call.
    ''' </summary>
    Public Function GetArticleByTag(ByVal t As BLL.Tags) As DataSet
        Dim parameters(2) As SqlParameter
        parameters(0) = New SqlParameter("@TagID", SqlDbType.Int, 4)
        parameters(0).Value = t.TagID
        parameters(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(1).Value = Configs.SiteID
        Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetByTag", parameters)
    End Function

    Public Function GetAll() As DataSet
        Dim parameters(1) As SqlParameter
        parameters(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(0).Value = Configs.SiteID
        Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_TagsGetAll", parameters)
    End Function

    Public Function GetTagData() As DataSet
        Dim parameters(1) As SqlParameter
        parameters(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(0).Value = Configs.SiteID
        Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Tags_GetAll", parameters)
    End Function

    Public Function GetTagByArticle(ByVal t As BLL.Tags) As SqlDataReader
        ' An upper bound of 0 declares a one-element array, enough for the single @ArticleID.
        Dim parameters(0) As SqlParameter
        parameters(0) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
        parameters(0).Value = t.ArticleID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Tags_GetByArticleID", parameters)
    End Function

    ''' <summary>
    ''' Sends the caller-supplied TotalTag as the count for TagID; the value is not computed here.
    ''' </summary>
    Public Sub UpdateTotalArticle(ByVal t As BLL.Tags)
        Try
            Dim parameters(1) As SqlParameter
            parameters(0) = New SqlParameter("@TagID", SqlDbType.Int, 4)
            parameters(0).Value = t.TagID
            parameters(1) = New SqlParameter("@TotalTag", SqlDbType.Int, 4)
            parameters(1).Value = t.TotalTag
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Tags_UpdateTotalArticle", parameters)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

End Class
End Namespace
