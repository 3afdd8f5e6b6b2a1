Imports FenlaRen.Core.BLL
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Namespace DAL

    ''' <summary>
    ''' Each public method copies values from an Articles object, plain arguments or Configs.SiteID
    ''' into typed SqlParameter objects. It then runs one stored procedure through SqlHelper, using
    ''' strConn inherited from DataAccess. Methods that return SqlDataReader give back an open
    ''' reader, and its connection stays open until the caller closes it. Methods that return
    ''' DataSet have already read every row and released the connection. Parameters are matched to
    ''' the procedure by name. A name changed here must also be changed in the procedure's
    ''' declaration, or the call fails when it runs.
    ''' </summary>
    Public Class ArticleProvider
        Inherits DataAccess

        Dim util As New FenlaRen.Core.Utilities.Common

#Region "Insert, Update, Delete"

        Public Function Create(ByVal a As Articles) As SqlDataReader
            ' In Visual Basic the number in Dim is the last index, so prams(17) has 18 slots. Only
            ' indexes 0 to 16 are filled below, and slot 17 stays Nothing. Every parameter array
            ' in this class is sized the same way: one slot more than it fills.
            Dim prams(17) As SqlParameter
            ' A string longer than its parameter Size is cut to that Size when sent. Here Title
            ' keeps at most 550 characters and Abstract at most 3000.
            prams(0) = New SqlParameter("@Title", SqlDbType.NVarChar, 550)
            prams(0).Value = a.Title
            ' IsPicture, Approved, CommentsEnabled, IsMedia, PostVisible, IsTopPage and IsVote are
            ' all declared as 4-byte Int, not bit. The procedure receives them as integers.
            prams(1) = New SqlParameter("@IsPicture", SqlDbType.Int, 4)
            prams(1).Value = a.IsPicture
            prams(2) = New SqlParameter("@Abstract", SqlDbType.NVarChar, 3000)
            prams(2).Value = a.Abstract
            prams(3) = New SqlParameter("@Approved", SqlDbType.Int, 4)
            prams(3).Value = a.Approved
            prams(4) = New SqlParameter("@CommentsEnabled", SqlDbType.Int, 4)
            prams(4).Value = a.CommentEnabled
            ' ExpireDate and ReleaseDate are typed DateTime with no size. SqlClient rejects a .NET
            ' date outside the SQL DateTime range, for example one before 1753, when the command
            ' executes. No row is created in that case.
            prams(5) = New SqlParameter("@ExpireDate", SqlDbType.DateTime)
            prams(5).Value = a.ExpireDate
            prams(6) = New SqlParameter("@ReleaseDate", SqlDbType.DateTime)
            prams(6).Value = a.ReleaseDate
            ' ImagePath, TitleNone and ArticlePassword are VarChar rather than NVarChar. They go
            ' out as non-Unicode text, so characters outside the database code page may not be
            ' stored exactly.
            prams(7) = New SqlParameter("@ImagePath", SqlDbType.VarChar, 150)
            prams(7).Value = a.ImagePath
            prams(8) = New SqlParameter("@IsMedia", SqlDbType.Int, 4)
            prams(8).Value = a.IsMedia
            prams(9) = New SqlParameter("@TitleNone", SqlDbType.VarChar, 550)
            prams(9).Value = a.TitleNone
            prams(10) = New SqlParameter("@ArticlePassword", SqlDbType.VarChar, 150)
            prams(10).Value = a.ArticlePassword
            prams(11) = New SqlParameter("@PostVisible", SqlDbType.Int, 4)
            prams(11).Value = a.PostVisible
            prams(12) = New SqlParameter("@ArticlePath", SqlDbType.NVarChar, 600)
            prams(12).Value = a.ArticlePath
            ' UserID and CreateDate are sent only here. Update passes neither of them.
            prams(13) = New SqlParameter("@UserID", SqlDbType.Int, 4)
            prams(13).Value = a.UserID
            prams(14) = New SqlParameter("@CreateDate", SqlDbType.DateTime)
            prams(14).Value = a.CreatedDate
            prams(15) = New SqlParameter("@IsTopPage", SqlDbType.Int, 4)
            prams(15).Value = a.IsTopPage
            prams(16) = New SqlParameter("@IsVote", SqlDbType.Int, 4)
            prams(16).Value = a.IsVote
            ' Whatever rows the procedure selects come back as an open reader. The caller must
            ' read it and close it to release the connection. If the call throws, no reader is
            ' returned.
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_Create", prams)
        End Function

        ''' <summary>
        ''' Only nine values are sent. Abstract, approval, password, user and flag fields are not
        ''' passed for products.
        ''' </summary>
        Public Function CreateProduct(ByVal a As Articles) As SqlDataReader
            Dim prams(9) As SqlParameter
            prams(0) = New SqlParameter("@Title", SqlDbType.NVarChar, 550)
            prams(0).Value = a.Title
            prams(1) = New SqlParameter("@ReleaseDate", SqlDbType.DateTime)
            prams(1).Value = a.ReleaseDate
            prams(2) = New SqlParameter("@ImagePath", SqlDbType.VarChar, 150)
            prams(2).Value = a.ImagePath
            prams(3) = New SqlParameter("@TitleNone", SqlDbType.VarChar, 550)
            prams(3).Value = a.TitleNone
            prams(4) = New SqlParameter("@PostVisible", SqlDbType.Int, 4)
            prams(4).Value = a.PostVisible
            prams(5) = New SqlParameter("@ArticlePath", SqlDbType.NVarChar, 600)
            prams(5).Value = a.ArticlePath
            ' CreateDate comes from the object, not from the server clock, so the caller must set
            ' it before calling.
            prams(6) = New SqlParameter("@CreateDate", SqlDbType.DateTime)
            prams(6).Value = a.CreatedDate
            prams(7) = New SqlParameter("@Price", SqlDbType.Int, 4)
            ' Every dot is removed before parsing, so "1.250.000" becomes 1250000 and "12.50"
            ' becomes 1250. A Nothing price throws NullReferenceException. Commas, spaces or an
            ' empty string throw FormatException, and values past 2147483647 throw
            ' OverflowException. In each case nothing is written.
            prams(7).Value = Integer.Parse(a.Price.Replace(".", ""))
            prams(8) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            ' SiteID is parsed here, so a non-numeric value throws before the procedure runs.
            prams(8).Value = Integer.Parse(Configs.SiteID)
            ' The rows come back as an open reader, just as in Create. Because Price and SiteID
            ' are parsed above, a bad value in either fails before any database call is made.
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Product_Create", prams)
        End Function

        ''' <summary>
        ''' Sends the same fields as Create except UserID and CreateDate, and adds ArticlesID to
        ''' pick the row. ExecuteNonQuery's row count is discarded, so the caller cannot tell
        ''' whether any row matched the ID.
        ''' </summary>
        Public Sub Update(ByVal a As Articles)
            Dim prams(16) As SqlParameter
            prams(0) = New SqlParameter("@Title", SqlDbType.NVarChar, 550)
            prams(0).Value = a.Title
            prams(1) = New SqlParameter("@IsPicture", SqlDbType.Int, 4)
            prams(1).Value = a.IsPicture
            prams(2) = New SqlParameter("@Abstract", SqlDbType.NVarChar, 3000)
            prams(2).Value = a.Abstract
            prams(3) = New SqlParameter("@Approved", SqlDbType.Int, 4)
            prams(3).Value = a.Approved
            prams(4) = New SqlParameter("@CommentsEnabled", SqlDbType.Int, 4)
            prams(4).Value = a.CommentEnabled
            prams(5) = New SqlParameter("@ExpireDate", SqlDbType.DateTime)
            prams(5).Value = a.ExpireDate
            prams(6) = New SqlParameter("@ReleaseDate", SqlDbType.DateTime)
            prams(6).Value = a.ReleaseDate
            prams(7) = New SqlParameter("@ImagePath", SqlDbType.VarChar, 150)
            prams(7).Value = a.ImagePath
            ' The key goes out as @ArticlesID. UpdateArticlePath, SetTempArticleCat,
            ' RemoveTempArticleCat and GetByEdit use @ArticleID instead. Each name must match its
            ' own procedure's declaration.
            prams(8) = New SqlParameter("@ArticlesID", SqlDbType.Int, 4)
            prams(8).Value = a.ArticlesId
            prams(9) = New SqlParameter("@IsMedia", SqlDbType.Int, 4)
            prams(9).Value = a.IsMedia
            prams(10) = New SqlParameter("@TitleNone", SqlDbType.VarChar, 550)
            prams(10).Value = a.TitleNone
            prams(11) = New SqlParameter("@ArticlePassword", SqlDbType.VarChar, 150)
            prams(11).Value = a.ArticlePassword
            prams(12) = New SqlParameter("@PostVisible", SqlDbType.Int, 4)
            prams(12).Value = a.PostVisible
            prams(13) = New SqlParameter("@ArticlePath", SqlDbType.NVarChar, 600)
            prams(13).Value = a.ArticlePath
            prams(14) = New SqlParameter("@IsTopPage", SqlDbType.Int, 4)
            prams(14).Value = a.IsTopPage
            prams(15) = New SqlParameter("@IsVote", SqlDbType.Int, 4)
            prams(15).Value = a.IsVote
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Article_Update", prams)
        End Sub

        ''' <summary>
        ''' SiteID is sent along with the article ID. Here it is assigned as it stands, whereas
        ''' CreateProduct parses it with Integer.Parse first.
        ''' </summary>
        Public Sub Delete(ByVal a As Articles)
            Dim prams(2) As SqlParameter
            prams(0) = New SqlParameter("@ArticlesID", SqlDbType.Int, 4)
            prams(0).Value = a.ArticlesId
            prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            prams(1).Value = Configs.SiteID
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Article_Delete", prams)
        End Sub

        ''' <summary>
        ''' Sends only ArticlePath and ArticlesId. No other field of the Articles object needs to be
        ''' set for this call.
        ''' </summary>
        Public Sub UpdateArticlePath(ByVal a As Articles)
            Dim prams(2) As SqlParameter
            prams(0) = New SqlParameter("@ArticlePath", SqlDbType.NVarChar, 600)
            prams(0).Value = a.ArticlePath
            prams(1) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
            prams(1).Value = a.ArticlesId
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Article_UpdatePath", prams)
        End Sub

        Public Sub SetTempArticleCat(ByVal a As Articles, ByVal t As Integer)
            Dim prams(3) As SqlParameter
            prams(0) = New SqlParameter("@CatID", SqlDbType.Int, 4)
            prams(0).Value = a.CategoryId
            prams(1) = New SqlParameter("@Type", SqlDbType.Int, 4)
            prams(1).Value = t
            prams(2) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
            prams(2).Value = a.ArticlesId
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Article_SetTempArticleCat", prams)
        End Sub

        ''' <summary>
        ''' Only the article ID is sent, with no category or type, unlike SetTempArticleCat.
        ''' </summary>
        Public Sub RemoveTempArticleCat(ByVal a As Articles)
            Dim prams(1) As SqlParameter
            prams(0) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
            prams(0).Value = a.ArticlesId
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Article_RemoveTempArticleCat", prams)
        End Sub

#End Region

#Region "Get Data"

        Public Function GetAll(ByVal a As Articles) As DataSet
            Dim prams(1) As SqlParameter
            prams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            prams(0).Value = Configs.SiteID
            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetAll", prams)
        End Function

        ''' <summary>
        ''' TagID is read from the Articles object and sent together with SiteID. The result is a
        ''' filled DataSet, so no connection is left open.
        ''' </summary>
        Public Function GetByTagInside(ByVal a As Articles) As DataSet
            Dim prams(2) As SqlParameter
            prams(0) = New SqlParameter("@TagID", SqlDbType.Int, 4)
            prams(0).Value = a.TagID
            prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            prams(1).Value = Configs.SiteID
            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetByTagInside", prams)
        End Function

        ''' <summary>
        ''' Returns a DataSet that is fully loaded before the method returns.
        ''' </summary>
        Public Function GetByCat(ByVal a As Articles) As DataSet
            Dim prams(2) As SqlParameter
            prams(0) = New SqlParameter("@CatID", SqlDbType.Int, 4)
            prams(0).Value = a.CategoryId
            prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            prams(1).Value = Configs.SiteID
            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetByCat", prams)
        End Function

        ''' <summary>
        ''' GetByCat, GetByCatInside and GetByCatInside2 call the same procedure with the same
        ''' parameters. They differ only in return type.
        ''' </summary>
        Public Function GetByCatInside(ByVal a As Articles) As SqlDataReader
            Dim prams(2) As SqlParameter
            prams(0) = New SqlParameter("@CatID", SqlDbType.Int, 4)
            prams(0).Value = a.CategoryId
            prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            prams(1).Value = Configs.SiteID
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetByCat", prams)
        End Function


        Public Function GetByCatInside2(ByVal a As Articles) As DataSet
            Dim prams(2) As SqlParameter
            prams(0) = New SqlParameter("@CatID", SqlDbType.Int, 4)
            prams(0).Value = a.CategoryId
            prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            prams(1).Value = Configs.SiteID
            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetByCat", prams)
        End Function

        ''' <summary>
        ''' GetByEdit and GetByID each take one article ID but call different procedures. They also
        ''' spell the parameter differently, and neither sends SiteID.
        ''' </summary>
        Public Function GetByEdit(ByVal a As Articles) As SqlDataReader
            Dim prams(1) As SqlParameter
            prams(0) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
            prams(0).Value = a.ArticlesId
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetByEdit", prams)
        End Function

        Public Function GetByID(ByVal a As Articles) As SqlDataReader
            Dim prams(1) As SqlParameter
            prams(0) = New SqlParameter("@ArticlesID", SqlDbType.Int, 4)
            prams(0).Value = a.ArticlesId
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetByID", prams)
        End Function

        ''' <summary>
        ''' This overload sends the article ID, the category ID and SiteID, and returns a DataSet.
        ''' </summary>
        Public Function GetOlder(ByVal a As Articles) As DataSet
            Dim prams(3) As SqlParameter
            prams(0) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
            prams(0).Value = a.ArticlesId
            prams(1) = New SqlParameter("@CatID", SqlDbType.Int, 4)
            prams(1).Value = a.CategoryId
            prams(2) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            prams(2).Value = Configs.SiteID
            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetOlder", prams)
        End Function

        ''' <summary>
        ''' This overload calls the same procedure with only the two IDs and no SiteID. It returns a
        ''' reader that the caller must close.
        ''' </summary>
        Public Function GetOlder(ByVal ArticleID As Integer, ByVal CatID As Integer) As SqlDataReader
            Dim prams(2) As SqlParameter
            prams(0) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
            prams(0).Value = ArticleID
            prams(1) = New SqlParameter("@CatID", SqlDbType.Int, 4)
            prams(1).Value = CatID
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetOlder", prams)
        End Function

        ''' <summary>
        ''' GetAllCat and GetAllTag read only ArticlesId from the object and return open readers.
        ''' </summary>
        Public Function GetAllCat(ByVal a As Articles) As SqlDataReader
            Dim prams(1) As SqlParameter
            prams(0) = New SqlParameter("@ArticlesID", SqlDbType.Int, 4)
            prams(0).Value = a.ArticlesId
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetAllCat", prams)
        End Function

        Public Function GetAllTag(ByVal a As Articles) As SqlDataReader
            Dim prams(1) As SqlParameter
            prams(0) = New SqlParameter("@ArticlesID", SqlDbType.Int, 4)
            prams(0).Value = a.ArticlesId
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetAllTag", prams)
        End Function

        ''' <summary>
        ''' Every exception is caught and dropped, including a NullReferenceException when a is
        ''' Nothing. Callers never learn that a count was not stored.
        ''' </summary>
        Public Sub UpdateViewCount(ByVal a As Articles)
            Try
                Dim prams(1) As SqlParameter
                prams(0) = New SqlParameter("@ArticleID", SqlDbType.Int, 4)
                prams(0).Value = a.ArticlesId
                SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Article_UpdateCount", prams)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' No parameters are sent, not even SiteID. Unlike UpdateViewCount, any exception reaches
        ''' the caller.
        ''' </summary>
        Public Sub UpdateViewCountMonth()
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Article_UpdateCountMonth")
        End Sub

        ''' <summary>
        ''' GetTop10Last, GetTop10View, GetArchive, GetTop20NoCat and GetTopStory share one shape.
        ''' SiteID is their only parameter, and the rows come back in an open reader that the caller
        ''' must close.
        ''' </summary>
        Public Function GetTop10Last() As SqlDataReader
            Dim Prams(1) As SqlParameter
            Prams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            Prams(0).Value = Configs.SiteID
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetTop10Last", Prams)
        End Function

        Public Function GetTop10View() As SqlDataReader
            Dim Prams(1) As SqlParameter
            Prams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            Prams(0).Value = Configs.SiteID
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetTop10View", Prams)
        End Function

        ''' <summary>
        ''' The procedure called here is Melnovel_PostCount_GetAll, so its name differs from the
        ''' method's name.
        ''' </summary>
        Public Function GetArchive() As SqlDataReader
            Dim Prams(1) As SqlParameter
            Prams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            Prams(0).Value = Configs.SiteID
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_PostCount_GetAll", Prams)
        End Function

        Public Function GetTop20NoCat() As SqlDataReader
            Dim Prams(1) As SqlParameter
            Prams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            Prams(0).Value = Configs.SiteID
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetTop20NoCat", Prams)
        End Function

        Public Function GetTopStory() As SqlDataReader
            Dim Prams(1) As SqlParameter
            Prams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            Prams(0).Value = Configs.SiteID
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Article_GetTopStory", Prams)
        End Function

        ''' <summary>
        ''' GetArticle and GetAll both send only SiteID but call different procedures. Both return a
        ''' filled DataSet.
        ''' </summary>
        Public Function GetArticle() As DataSet
            Dim Prams(1) As SqlParameter
            Prams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            Prams(0).Value = Configs.SiteID
            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Article_Get", Prams)
        End Function

        ''' <summary>
        ''' The keyword goes out wrapped in percent signs, so "news" becomes "%news%" and Nothing or
        ''' "" becomes "%%". Any % or _ already in the keyword passes through unchanged. The
        ''' 1000-character size includes the two added signs.
        ''' </summary>
        Public Function Find(ByVal strKeyWord As String) As DataSet
            Dim prams(2) As SqlParameter
            prams(0) = New SqlParameter("@KeyWord", SqlDbType.NVarChar, 1000)
            prams(0).Value = "%" & strKeyWord & "%"
            prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            prams(1).Value = Configs.SiteID
            ' The matches are loaded into a DataSet, so no reader is left for the caller to close.
            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Article_Find", prams)
        End Function

#End Region

    End Class

End Namespace
