' Builds SqlParameter arrays from a Comments object and runs the matching Melnovel_Comments stored
' procedure through SqlHelper. Each method is one call, and no state is kept between calls. Writes
' go through ExecuteNonQuery, GetByID and the Low reads return an open SqlDataReader, and the
' other list reads return a filled DataSet. The connection string strConn comes from the
' DataAccess base. Most calls add the site key from Configs.SiteID rather than taking it from the
' Comments object, and only the sender name and email pass through util.NoHTML before they are
' sent.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports FenlaRen.Core.BLL
Imports FenlaRen.Core.Utilities
Namespace DAL
    Public Class CommentProvider
        Inherits DataAccess
        ''' <summary>
        ''' Supplies util.NoHTML for the sender fields and util.ConvertBoolToInt for the flag
        ''' parameters; each CommentProvider instance creates its own Common.
        ''' </summary>
        Public util As New Common()
        Public Sub Create(ByVal cm As Comments)
            ' VB sizes arrays by upper bound, so this holds ten slots, of which indices 0 to 8 are
            ' filled below. Stored procedure parameters bind by name, not by position in the
            ' array, but each new parameter still needs its own slot.
            Dim arParams(9) As SqlParameter
            arParams(0) = New SqlParameter("@AddedBy", SqlDbType.NVarChar, 50)             '//Tên người gởi comments
            ' Only the name here and the email below go through util.NoHTML; Body, URL, IP and
            ' PageID are sent as given.
            arParams(0).Value = util.NoHTML(cm.AddedBy)

            arParams(1) = New SqlParameter("@AddedByEmail", SqlDbType.VarChar, 150)        '//Email của người gởi
            arParams(1).Value = util.NoHTML(cm.AddedByEmail)

            arParams(2) = New SqlParameter("@AddedByIP", SqlDbType.VarChar, 20)         '//Địa chỉ IP truy cập
            arParams(2).Value = cm.AddedByIP

            ' NVarChar(4000) sets the declared size of the body parameter, and SqlClient sends no
            ' more than that size for variable-length types.
            arParams(3) = New SqlParameter("@Body", SqlDbType.NVarChar, 4000)
            arParams(3).Value = cm.Body

            arParams(4) = New SqlParameter("@ArticleId", SqlDbType.Int, 4)
            arParams(4).Value = cm.ArticleId

            arParams(5) = New SqlParameter("@AddedByURL", SqlDbType.VarChar, 550)
            arParams(5).Value = cm.AddedByURL

            arParams(6) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
            arParams(6).Value = cm.PageID

            arParams(7) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            ' The site key comes from configuration and not from cm, so a new comment is sent with
            ' the running site's id whatever the caller filled in.
            arParams(7).Value = Configs.SiteID
            arParams(8) = New SqlParameter("@IsAdmin", SqlDbType.Int, 4)
            ' The procedure takes an Int, so the flag goes through util.ConvertBoolToInt first.
            arParams(8).Value = util.ConvertBoolToInt(cm.IsAdmin)
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Comments_Create", arParams)
        End Sub
        Public Sub Update(ByVal cm As Comments)
            ' Seven parameters fill indices 0 to 6 of an eight-slot array. Unlike Create, the row
            ' is picked by CommentsID, and ArticleId, PageID, IP and IsAdmin are not sent.
            Dim arParams(7) As SqlParameter
            arParams(0) = New SqlParameter("@AddedBy", SqlDbType.NVarChar, 50)             '//Tên người gởi comments
            arParams(0).Value = util.NoHTML(cm.AddedBy)

            arParams(1) = New SqlParameter("@AddedByEmail", SqlDbType.VarChar, 150)        '//Email của người gởi
            arParams(1).Value = util.NoHTML(cm.AddedByEmail)

            arParams(2) = New SqlParameter("@Body", SqlDbType.NVarChar, 4000)
            arParams(2).Value = cm.Body

            arParams(3) = New SqlParameter("@AddedByURL", SqlDbType.VarChar, 550)
            arParams(3).Value = cm.AddedByURL

            arParams(4) = New SqlParameter("@CommentsID", SqlDbType.Int, 4)
            arParams(4).Value = cm.CommentsID

            arParams(5) = New SqlParameter("@Status", SqlDbType.Int, 4)
            ' Status uses the same conversion to Int as IsAdmin in Create.
            arParams(5).Value = util.ConvertBoolToInt(cm.Status)

            arParams(6) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(6).Value = Configs.SiteID

            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Comments_Update", arParams)
        End Sub
        Public Sub Delete(ByVal cm As Comments)
            Dim arParams(2) As SqlParameter
            arParams(0) = New SqlParameter("@CommentsID", SqlDbType.Int, 4)
            arParams(0).Value = cm.CommentsID

            arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(1).Value = Configs.SiteID

            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Comments_Delete", arParams)
        End Sub
        Public Sub DeleteByArticle(ByVal objComment As Comments)
            Dim arParams(1) As SqlParameter
            arParams(0) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
            arParams(0).Value = objComment.ArticleId

            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Comments_DeleteByArticle", arParams)
        End Sub

        Public Sub DeleteByPage(ByVal objComment As Comments)
            Dim arParams(1) As SqlParameter
            arParams(0) = New SqlParameter("@ArticleID", SqlDbType.VarChar, 30)
            arParams(0).Value = objComment.PageID

            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Comments_DeleteByPage", arParams)
        End Sub
        ''' <summary>
        ''' Sends only the converted status flag, CommentsID and the configured site, none of the
        ''' text fields that Update sends.
        ''' </summary>
        Public Sub UpdateStatus(ByVal cm As Comments)
            Dim arParams(3) As SqlParameter

            arParams(0) = New SqlParameter("@Status", SqlDbType.Int, 4)
            arParams(0).Value = util.ConvertBoolToInt(cm.Status)

            arParams(1) = New SqlParameter("@CommentsID", SqlDbType.Int, 4)
            arParams(1).Value = cm.CommentsID

            arParams(2) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(2).Value = Configs.SiteID

            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Comments_UpdateStatus", arParams)

        End Sub

        ''' <summary>
        ''' Returns an open SqlDataReader, so the caller owns the connection behind it and must
        ''' close or dispose the reader once done reading.
        ''' </summary>
        Public Function GetByID(ByVal cm As Comments) As SqlDataReader
            Dim arParams(2) As SqlParameter
            arParams(0) = New SqlParameter("@CommentsID", SqlDbType.Int, 4)
            arParams(0).Value = cm.CommentsID

            arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(1).Value = Configs.SiteID

            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Comments_GetByID", arParams)
        End Function

        ''' <summary>
        ''' Loads all rows from Melnovel_Comments_GetByArticleID into a disconnected DataSet;
        ''' GetByArticleLow runs the same procedure with the same parameter but streams the rows
        ''' instead.
        ''' </summary>
        Public Function GetByArticle(ByVal cm As Comments) As DataSet
            Dim arParams(1) As SqlParameter
            arParams(0) = New SqlParameter("@ArticleId", SqlDbType.Int, 4)
            arParams(0).Value = cm.ArticleId

            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Comments_GetByArticleID", arParams)
        End Function
        ''' <summary>
        ''' Returns a SqlDataReader over the same result as GetByArticle; the caller must close it
        ''' to release the connection.
        ''' </summary>
        Public Function GetByArticleLow(ByVal cm As Comments) As SqlDataReader
            Dim arParams(1) As SqlParameter
            arParams(0) = New SqlParameter("@ArticleId", SqlDbType.Int, 4)
            arParams(0).Value = cm.ArticleId

            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Comments_GetByArticleID", arParams)
        End Function
        ''' <summary>
        ''' PageID is a VarChar(30) key, unlike the Int article id, and the rows come back as a
        ''' DataSet.
        ''' </summary>
        Public Function GetByPage(ByVal objComment As Comments) As DataSet
            Dim arParams(1) As SqlParameter
            arParams(0) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
            arParams(0).Value = objComment.PageID

            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Comments_GetByPageID", arParams)
        End Function
        ''' <summary>
        ''' Returns a reader over the same procedure as GetByPage, so closing it is the caller's
        ''' job.
        ''' </summary>
        Public Function GetByPageLow(ByVal objComment As Comments) As SqlDataReader
            Dim arParams(1) As SqlParameter
            arParams(0) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
            arParams(0).Value = objComment.PageID

            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Comments_GetByPageID", arParams)
        End Function
        ''' <summary>
        ''' Needs no Comments object; the only value sent is Configs.SiteID.
        ''' </summary>
        Public Function GetAll() As DataSet
            Dim arParams(1) As SqlParameter
            arParams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(0).Value = Configs.SiteID

            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Comments_GetAll", arParams)
        End Function
        ''' <summary>
        ''' Same shape as GetAll, but it runs Melnovel_Comments_GetAllPage.
        ''' </summary>
        Public Function GetAllPageComment() As DataSet
            Dim arParams(1) As SqlParameter
            arParams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(0).Value = Configs.SiteID

            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Comments_GetAllPage", arParams)
        End Function
        Public Function Find(ByVal cm As Comments) As DataSet
            Dim arParams(2) As SqlParameter
            arParams(0) = New SqlParameter("@KeyWord", SqlDbType.NVarChar, 250)
            ' The keyword is wrapped in % wildcards for a substring match, so abc is sent as
            ' %abc%. A KeyWord of Nothing joins as an empty string and sends %%.
            arParams(0).Value = "%" & cm.KeyWord & "%"

            arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(1).Value = Configs.SiteID

            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Comments_Find", arParams)
        End Function
    End Class
End Namespace
