Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Microsoft.ApplicationBlocks.Data
Namespace DAL
''' <summary>
''' Data access for admin accounts: each method copies fields from a BLL.AdminClass into a
''' SqlParameter array and runs one stored procedure through SqlHelper, using the connection string
''' strConn inherited from DataAccess. Passwords are hashed with FormsAuthentication MD5 before they
''' leave this class, so Create, Login and ResetPassword must keep hashing identically for stored
''' and submitted values to match. User names go through util.NoHTML on create, update and login.
''' Reader-returning methods hand an open SqlDataReader to the caller, who must read and close it;
''' GetAll instead returns a disconnected DataSet.
''' </summary>
Public Class AdminProvider
    Inherits DataAccess
    ''' <summary>
    ''' One Common instance per provider, used only for its NoHTML call on names and on the reset
    ''' e-mail.
    ''' </summary>
    Private util As New FenlaRen.Core.Utilities.Common

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Create a new user on DB
    ''' </summary>
    ''' <param name="objAdmin">an object</param>
    Public Sub Create(ByVal objAdmin As BLL.AdminClass)
        ' A VB array bound of 5 gives six slots; five are filled here and the sixth stays Nothing.
        Dim arrParams(5) As SqlParameter
        arrParams(0) = New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
        arrParams(0).Value = util.NoHTML(objAdmin.UserName)

        arrParams(1) = New SqlParameter("@Password", SqlDbType.NVarChar, 450)
        ' HashPasswordForStoringInConfigFile with "MD5" yields a 32-character hex string, well
        ' inside the 450 size, so the plain password is never sent to the database.
        arrParams(1).Value = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(objAdmin.Password, "MD5")

        arrParams(2) = New SqlParameter("@Email", SqlDbType.VarChar, 50)
        arrParams(2).Value = objAdmin.Email

        arrParams(3) = New SqlParameter("@Permission", SqlDbType.Int, 4)
        arrParams(3).Value = objAdmin.Permission

        arrParams(4) = New SqlParameter("@Status", SqlDbType.Int, 4)
        arrParams(4).Value = objAdmin.Status
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "tbl_Admin_Create", arrParams)

    End Sub

    ''' <summary>
    ''' Delete a user 
    ''' </summary>
    ''' <param name="objAdmin">an object</param>
    Public Sub Delete(ByVal objAdmin As BLL.AdminClass)
        ' Bound 1 gives two slots; only the first is filled.
        Dim arrParams(1) As SqlParameter
        arrParams(0) = New SqlParameter("@UserID", SqlDbType.Int, 4)
        arrParams(0).Value = objAdmin.UserID
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "tbl_Admin_Delete", arrParams)
    End Sub

    ''' <summary>
    ''' Update user info
    ''' </summary>
    ''' <param name="objAdmin">an object</param>
    Public Sub Update(ByVal objAdmin As BLL.AdminClass)
        Dim arrParams(5) As SqlParameter
        arrParams(0) = New SqlParameter("@UserID", SqlDbType.NVarChar, 450)
        arrParams(0).Value = objAdmin.UserID

        arrParams(1) = New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
        arrParams(1).Value = util.NoHTML(objAdmin.UserName)

        arrParams(2) = New SqlParameter("@Email", SqlDbType.VarChar, 50)
        arrParams(2).Value = objAdmin.Email

        arrParams(3) = New SqlParameter("@Permission", SqlDbType.Int, 4)
        arrParams(3).Value = objAdmin.Permission

        arrParams(4) = New SqlParameter("@Status", SqlDbType.Int, 4)
        arrParams(4).Value = objAdmin.Status
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "tbl_Admin_Update", arrParams)

    End Sub

    ''' <summary>
    ''' Get User info
    ''' </summary>
    ''' <param name="objAdmin">an object</param>
    Public Function GetByID(ByVal objAdmin As BLL.AdminClass) As SqlDataReader
        ' Only the numeric UserID is sent; every other field of objAdmin is ignored for the
        ' lookup.
        Dim arrParams(1) As SqlParameter
        arrParams(0) = New SqlParameter("@UserID", SqlDbType.Int, 4)
        arrParams(0).Value = objAdmin.UserID
        ' The reader stays open on return; the caller must close it so the connection is released.
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "tbl_Admin_Select", arrParams)
    End Function

    ''' <summary>
    ''' Login System
    ''' </summary>
    ''' <param name="objAdmin">an object</param>
    Public Function Login(ByVal objAdmin As BLL.AdminClass) As SqlDataReader
        Dim arrParams(2) As SqlParameter
        arrParams(0) = New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
        ' The name is cleaned with NoHTML exactly as in Create, so a name stored with markup
        ' stripped still matches at login.
        arrParams(0).Value = util.NoHTML(objAdmin.UserName)

        arrParams(1) = New SqlParameter("@Password", SqlDbType.VarChar, 150)
        ' Hashed the same way as in Create; a 32-character MD5 hex value fits the 150 size, and
        ' any change to the algorithm here alone would stop every existing account from logging
        ' in.
        arrParams(1).Value = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(objAdmin.Password, "MD5")
        ' The caller treats the returned rows as the login result, so the reader must be read and
        ' closed by the caller.
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "tbl_Admin_Login", arrParams)
    End Function

    ''' <summary>
    ''' Get All Admin Information
    ''' </summary>
    Public Function GetAll(ByVal objAdmin As BLL.AdminClass) As DataSet
        Dim arrParams(2) As SqlParameter
        arrParams(0) = New SqlParameter("@Status", SqlDbType.Int, 4)
        ' Status and Permission are sent as filter values to tbl_Admin_GetAll; how they narrow the
        ' result is decided by that procedure.
        arrParams(0).Value = objAdmin.Status

        arrParams(1) = New SqlParameter("@Permission", SqlDbType.Int, 4)
        arrParams(1).Value = objAdmin.Permission

        ' ExecuteDataset fills and returns a DataSet, so no open reader is left for the caller
        ' here.
        Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "tbl_Admin_GetAll", arrParams)
    End Function

    ''' <summary>
    ''' Change Password
    ''' </summary>
    ''' <param name="objAdmin">An object</param>
    Public Function ResetPassword(ByVal objAdmin As BLL.AdminClass) As SqlDataReader
        Dim arrParams(3) As SqlParameter
        arrParams(0) = New SqlParameter("@NewPassword", SqlDbType.VarChar, 150)
        ' The new password is hashed exactly as in Create so that Login accepts it afterwards.
        arrParams(0).Value = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(objAdmin.Password, "MD5")

        arrParams(1) = New SqlParameter("@UserID", SqlDbType.VarChar, 150)
        arrParams(1).Value = objAdmin.UserID

        arrParams(2) = New SqlParameter("@Email", SqlDbType.VarChar, 50)
        ' Unlike the other e-mail parameters, this one is passed through NoHTML before being sent.
        arrParams(2).Value = util.NoHTML(objAdmin.Email)

        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "tbl_Admin_ResetPassword", arrParams)

    End Function

    ''' <summary>
    ''' Check Email already exits
    ''' </summary>
    Public Function CheckEmailAvaiable(ByVal objUser As BLL.AdminClass) As SqlDataReader
        Dim arrParams(1) As SqlParameter
        arrParams(0) = New SqlParameter("@Email", SqlDbType.VarChar, 50)
        arrParams(0).Value = objUser.Email
        ' Whether the address is taken is read from the returned rows; the caller must close the
        ' reader.
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "tbl_Admin_CheckEmail", arrParams)
    End Function

    ''' <summary>
    ''' Get User Information from Email
    ''' </summary>
    Public Function GetUserByEmail(ByVal objUser As BLL.AdminClass) As SqlDataReader
        Dim arrParams(1) As SqlParameter
        arrParams(0) = New SqlParameter("@Email", SqlDbType.VarChar, 50)
        arrParams(0).Value = objUser.Email
        ' Looks up by the raw e-mail value, without the NoHTML step used in ResetPassword.
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "tbl_Admin_GetUserByEmail", arrParams)
    End Function

    ''' <summary>
    ''' Check Exits Admin
    ''' </summary>
    Public Function CheckExitsAdmin(ByVal objUser As BLL.AdminClass) As SqlDataReader
        Dim arrParams(1) As SqlParameter
        arrParams(0) = New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
        ' The user name is sent as given, without the NoHTML step applied in Create and Login.
        arrParams(0).Value = objUser.UserName
        Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "tbl_Admin_Exits", arrParams)
    End Function
End Class
End Namespace
