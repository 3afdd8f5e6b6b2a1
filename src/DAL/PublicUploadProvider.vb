' Reads and changes upload records through stored procedures on a separate database. The
' constructor switches the inherited connection string to Configs.ConnectionStringUp before any
' method runs. None of these calls sends a site ID.
Imports System.Data
Imports Microsoft.VisualBasic
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Namespace DAL

Public Class PublicUploadProvider
    Inherits DataAccess

    Private objUtil As New FenlaRen.Core.Utilities.Common

    ''' <summary>
    ''' The base field initializer has already set strConn from Configs.ConnectionString. This
    ''' assignment replaces it for every SqlHelper call on this instance.
    ''' </summary>
    Public Sub New()
        strConn = Configs.ConnectionStringUp
    End Sub

    Public Function GetUpload(ByVal objPublicUpload As FenlaRen.Core.BLL.PublicUploads) As DataSet
        Dim params(3) As SqlParameter
        params(0) = New SqlParameter("@Status", SqlDbType.Int, 4)
        params(0).Value = objUtil.ConvertBoolToInt(objPublicUpload.Status)
        params(1) = New SqlParameter("@TotalRecord", SqlDbType.Int, 4)
        params(1).Value = objPublicUpload.TotalRecord
        ' SqlParameter truncates input longer than its Size, so at most 4 characters of OrderBy
        ' reach the procedure.
        params(2) = New SqlParameter("@OrderBy", SqlDbType.VarChar, 4)
        params(2).Value = objPublicUpload.OrderBy
        Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "GetUpload", params)
    End Function
    ''' <summary>
    ''' Sends only UploadID; which columns change on that row is up to the UpdateUpload procedure.
    ''' </summary>
    Public Sub UpdateUpload(ByVal objPublicUpload As FenlaRen.Core.BLL.PublicUploads)
        Dim params(1) As SqlParameter
        params(0) = New SqlParameter("@UploadID", SqlDbType.VarChar, 150)
        params(0).Value = objPublicUpload.UploadID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "UpdateUpload", params)
    End Sub

    Public Sub DeleteUpload(ByVal objPublicUpload As FenlaRen.Core.BLL.PublicUploads)
        Dim params(1) As SqlParameter
        params(0) = New SqlParameter("@UploadID", SqlDbType.VarChar, 150)
        params(0).Value = objPublicUpload.UploadID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "DeleteUpload", params)
    End Sub

    Public Function GetByID(ByVal objPublicUpload As FenlaRen.Core.BLL.PublicUploads) As SqlDataReader
        Dim params(1) As SqlParameter
        params(0) = New SqlParameter("@UploadID", SqlDbType.VarChar, 150)
        params(0).Value = objPublicUpload.UploadID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "GetByID", params)
    End Function

End Class
End Namespace
