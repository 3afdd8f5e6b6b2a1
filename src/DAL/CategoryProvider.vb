Imports FenlaRen.Core.BLL
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Namespace DAL

    ''' <summary>
    ''' Data access for article categories. Create and Update clean their input differently. The
    ''' reader returned by GetParentCat or GetByID keeps its connection until it is closed.
    ''' </summary>
    Public Class CategoryProvider
		Inherits DataAccess
		
	''' <summary>
	''' One Common instance serves each provider. Create and Update call its NoHTML and
	''' utf8_to_ascii on every write.
	''' </summary>
	Dim util As New FenlaRen.Core.Utilities.Common

    ''' <summary>
    ''' Title and Description are stripped with NoHTML before they are stored. TitleNone is built
    ''' from the stripped title, so HTML never reaches the ASCII copy.
    ''' </summary>
    Public Sub Create(ByVal Cat As Categories)
        Dim Prams(6) As SqlParameter
        Prams(0) = New SqlParameter("@Title", SqlDbType.NVarChar, 250)
        Prams(0).Value = util.NoHTML(Cat.Title)
        Prams(1) = New SqlParameter("@Description", SqlDbType.NVarChar, 350)
        Prams(1).Value = util.NoHTML(Cat.Description)
        Prams(2) = New SqlParameter("@SubCat", SqlDbType.Int, 4)
        Prams(2).Value = Cat.SubCat
        Prams(3) = New SqlParameter("@CatIndex", SqlDbType.Int, 4)
        Prams(3).Value = Cat.CatIndex
        Prams(4) = New SqlParameter("@TitleNone", SqlDbType.VarChar, 250)
        Prams(4).Value = util.utf8_to_ascii(util.NoHTML(Cat.Title))
        Prams(5) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        Prams(5).Value = Configs.SiteID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_ArticleCategory_Create", Prams)
    End Sub

    ''' <summary>
    ''' Title and Description are stored as given, without NoHTML, but TitleNone is still built from
    ''' the stripped title. For example, a title of "&lt;b&gt;News&lt;/b&gt;" is saved with its
    ''' tags, while TitleNone is built from the text "News". No SiteID is sent here, whereas Create
    ''' and Delete both send one.
    ''' </summary>
    Public Sub Update(ByVal Cat As Categories)
        Dim Prams(6) As SqlParameter
        Prams(0) = New SqlParameter("@Title", SqlDbType.NVarChar, 250)
        Prams(0).Value = Cat.Title
        Prams(1) = New SqlParameter("@Description", SqlDbType.NVarChar, 350)
        Prams(1).Value = Cat.Description
        Prams(2) = New SqlParameter("@SubCat", SqlDbType.Int, 4)
        Prams(2).Value = Cat.SubCat
        Prams(3) = New SqlParameter("@CatIndex", SqlDbType.Int, 4)
        Prams(3).Value = Cat.CatIndex
        Prams(4) = New SqlParameter("@CatID", SqlDbType.Int, 4)
        Prams(4).Value = Cat.CatID
        Prams(5) = New SqlParameter("@TitleNone", SqlDbType.VarChar, 250)
        Prams(5).Value = util.utf8_to_ascii(util.NoHTML(Cat.Title))
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_ArticleCategory_Update", Prams)
    End Sub

    ''' <summary>
    ''' Sends the category ID together with SiteID, and nothing is returned. The row count from
    ''' ExecuteNonQuery is discarded, so a missing ID goes unnoticed here.
    ''' </summary>
    Public Sub Delete(ByVal Cat As Categories)
        Dim Prams(2) As SqlParameter
        Prams(0) = New SqlParameter("@CatID", SqlDbType.Int, 4)
        Prams(0).Value = Cat.CatID
        Prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        Prams(1).Value = Configs.SiteID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_ArticleCategory_Delete", Prams)
    End Sub

    ''' <summary>
    ''' Both GetParentCat overloads call the same procedure with SubCat and SiteID. This one reads
    ''' SubCat from the Categories object and returns a DataSet that is already filled.
    ''' </summary>
    Public Function GetParentCat(ByVal Cat As Categories) As DataSet
        Dim Prams(2) As SqlParameter
        Prams(0) = New SqlParameter("@SubCat", SqlDbType.Int, 4)
        Prams(0).Value = Cat.SubCat
        Prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        Prams(1).Value = Configs.SiteID
        Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_ArticleCategory_GetParent", Prams)
    End Function

    ''' <summary>
    ''' This overload takes the parent ID directly and returns an open reader. Its array has two
    ''' slots, both filled.
    ''' </summary>
    Public Function GetParentCat(ByVal ParentCat As Integer) As SqlDataReader
        Dim Prams(1) As SqlParameter
        Prams(0) = New SqlParameter("@SubCat", SqlDbType.Int, 4)
        Prams(0).Value = ParentCat
        Prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        Prams(1).Value = Configs.SiteID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_ArticleCategory_GetParent", Prams)
    End Function

    Public Function GetByID(ByVal Cat As Categories) As SqlDataReader
            Dim Prams(2) As SqlParameter
        Prams(0) = New SqlParameter("@ID", SqlDbType.Int, 4)
        Prams(0).Value = Cat.CatID
        Prams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        Prams(1).Value = Configs.SiteID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_ArtileCategory_GetByID", Prams)
    End Function

End Class

End Namespace
