' Handles user credential calls: resetting a stored password and checking a login, each scoped to
' the configured site. Passwords are sent exactly as the BLL.Users object holds them.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web
Imports FenlaRen.Core.Utilities
Imports System.Security.Cryptography

Namespace DAL

Public Class UserProvider
    Inherits DataAccess

    Private util As New Common

    Public Sub ResetPassword(ByVal u As BLL.Users)
        Try
            Dim parameters(3) As SqlParameter
            parameters(0) = New SqlParameter("@Password", SqlDbType.VarChar, 150)
            ' Whatever form Password has on the object is what gets stored; no transformation
            ' happens here.
            parameters(0).Value = u.Password
            parameters(1) = New SqlParameter("@ID", SqlDbType.Int, 4)
            parameters(1).Value = u.ID
            parameters(2) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            parameters(2).Value = Configs.SiteID
            SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Users_ResetPassword", parameters)
        Catch ex As Exception
            ' Only the message survives this rethrow; the original exception type and stack trace
            ' are dropped.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the procedure's result for the user name, password and site as an open reader that
    ''' the caller must close.
    ''' </summary>
    Public Function Login(ByVal u As BLL.Users) As SqlDataReader
        Dim parameters(3) As SqlParameter
        parameters(0) = New SqlParameter("@UserName", SqlDbType.NVarChar, 50)
        parameters(0).Value = u.UserName
        parameters(1) = New SqlParameter("@Password", SqlDbType.VarChar, 150)
        parameters(1).Value = u.Password
        parameters(2) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
        parameters(2).Value = Configs.SiteID
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Users_UserLogin", parameters)
    End Function
End Class
End Namespace
