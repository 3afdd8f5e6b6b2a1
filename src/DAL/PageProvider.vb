' Wraps the site's page stored procedures. Each method copies fields from a BLL.Pages object into
' SqlParameter values and hands them to SqlHelper, which opens a connection from the inherited
' strConn for that one call. Most calls add @SiteID from Configs.SiteID so rows are scoped to the
' configured site; GetAfterIns sends no site ID. Flags are turned into integers through
' Common.ConvertBoolToInt. Methods returning SqlDataReader leave the reader open, so the caller
' must read it and close it to free the connection.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web
Imports FenlaRen.Core.Utilities
Imports System.Security.Cryptography

Namespace DAL


Public Class PageProvider
    Inherits DataAccess

    ''' <summary>
    ''' Helper instance used only for the bool-to-int conversions in Create and Update.
    ''' </summary>
    Private util As New Common

    Public Sub Create(ByVal p As BLL.Pages)
        ' VB sizes arrays by upper bound, so parameters(11) has twelve slots, and slots after the
        ' last assigned index stay Nothing. Adding a parameter means raising the bound and keeping
        ' the indexes contiguous.
        Dim parameters(11) As SqlParameter
        parameters(0) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
        parameters(0).Value = p.PageID
        parameters(1) = New SqlParameter("@PageTitle", SqlDbType.NVarChar, 550)
        parameters(1).Value = p.PageTitle
        parameters(2) = New SqlParameter("@PageTitleNone", SqlDbType.VarChar, 550)
        parameters(2).Value = p.PageTitleNone
        parameters(3) = New SqlParameter("@Status", SqlDbType.Int, 4)
        ' Status and CommentsEnabled go through ConvertBoolToInt because the procedure takes them
        ' as Int.
        parameters(3).Value = util.ConvertBoolToInt(p.Status)
        parameters(4) = New SqlParameter("@CommentsEnabled", SqlDbType.Int, 4)
        parameters(4).Value = util.ConvertBoolToInt(p.CommentsEnabled)
        parameters(5) = New SqlParameter("@ReleaseDate", SqlDbType.DateTime)
        parameters(5).Value = p.ReleaseDate
        parameters(6) = New SqlParameter("@PagePath", SqlDbType.NVarChar, 600)
        parameters(6).Value = p.PagePath
        parameters(7) = New SqlParameter("@PostBy", SqlDbType.Int, 4)
        parameters(7).Value = p.PostBy
        parameters(8) = New SqlParameter("@PostVisible", SqlDbType.Int, 4)
        parameters(8).Value = p.PostVisible
        parameters(9) = New SqlParameter("@PagePassword", SqlDbType.VarChar, 150)
        parameters(9).Value = p.PagePassword
        parameters(10) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        ' SiteID comes from configuration, not from the page object, so a page is created under
        ' the running site whatever the caller sets.
        parameters(10).Value = Configs.SiteID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Pages_Create", parameters)
    End Sub
    ''' <summary>
    ''' Sends only the editable fields. PageTitleNone, PagePath and PostBy are left out, so changing
    ''' PagePath goes through UpdateArticlePath.
    ''' </summary>
    Public Sub Update(ByVal p As BLL.Pages)
        Dim parameters(8) As SqlParameter
        parameters(0) = New SqlParameter("@PageTitle", SqlDbType.NVarChar, 550)
        parameters(0).Value = p.PageTitle
        parameters(1) = New SqlParameter("@Status", SqlDbType.Int, 4)
        parameters(1).Value = util.ConvertBoolToInt(p.Status)
        parameters(2) = New SqlParameter("@CommentsEnabled", SqlDbType.Int, 4)
        parameters(2).Value = util.ConvertBoolToInt(p.CommentsEnabled)
        parameters(3) = New SqlParameter("@ReleaseDate", SqlDbType.DateTime)
        parameters(3).Value = p.ReleaseDate
        parameters(4) = New SqlParameter("@PostVisible", SqlDbType.Int, 4)
        parameters(4).Value = p.PostVisible
        parameters(5) = New SqlParameter("@PagePassword", SqlDbType.VarChar, 150)
        parameters(5).Value = p.PagePassword
        ' PageID and SiteID identify the row to change. Array order does not matter here, because
        ' SqlClient binds stored-procedure parameters by name.
        parameters(6) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
        parameters(6).Value = p.PageID
        parameters(7) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(7).Value = Configs.SiteID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Pages_Update", parameters)
    End Sub
    Public Sub Delete(ByVal p As BLL.Pages)
        Dim parameters(2) As SqlParameter
        parameters(0) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
        parameters(0).Value = p.PageID
        parameters(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(1).Value = Configs.SiteID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Pages_Delete", parameters)
    End Sub

    ''' <summary>
    ''' Writes only the stored PagePath for one page of this site.
    ''' </summary>
    Public Sub UpdateArticlePath(ByVal p As BLL.Pages)
        Dim parameters(3) As SqlParameter
        parameters(0) = New SqlParameter("@PagePath", SqlDbType.NVarChar, 600)
        parameters(0).Value = p.PagePath
        parameters(1) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
        parameters(1).Value = p.PageID
        parameters(2) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(2).Value = Configs.SiteID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Pages_UpdatePath", parameters)
    End Sub

    Public Function GetAll() As DataSet
        Dim parameters(1) As SqlParameter
        parameters(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(0).Value = Configs.SiteID
        Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Pages_GetAll", parameters)
    End Function

    ''' <summary>
    ''' Loads one page of the current site by PageID for editing. The caller owns the returned
    ''' reader.
    ''' </summary>
    Public Function GetByEdit(ByVal ob As BLL.Pages) As SqlDataReader
        Dim parameters(2) As SqlParameter
        parameters(0) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
        parameters(0).Value = ob.PageID
        parameters(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(1).Value = Configs.SiteID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Pages_GetByEdit", parameters)
    End Function

    Public Function GetAfterIns(ByVal p As BLL.Pages) As SqlDataReader
        Dim parameters(1) As SqlParameter
        parameters(0) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
        parameters(0).Value = p.PageID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Pages_GetByEdit", parameters)
    End Function

    ''' <summary>
    ''' Any exception from the view-count procedure is caught and dropped, so the caller never sees
    ''' a failure from the counter update.
    ''' </summary>
    Public Sub UpdateViewCount(ByVal P As BLL.Pages)
        Try
            Dim parameters(2) As SqlParameter
            parameters(0) = New SqlParameter("@PageID", SqlDbType.VarChar, 30)
            parameters(0).Value = P.PageID
            parameters(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            parameters(1).Value = Configs.SiteID
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Pages_UpdateCount", parameters)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns an open reader for the current site's result, which the caller must close.
    ''' </summary>
    Public Function GetTop10Last() As SqlDataReader
        Dim parameters(1) As SqlParameter
        parameters(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(0).Value = Configs.SiteID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Pages_GetTop10Last", parameters)
    End Function

End Class
End Namespace
