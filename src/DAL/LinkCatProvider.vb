' Runs the Melnovel_LinkCat stored procedures for link categories through SqlHelper, building
' parameters from a LinkCat object and adding the site key from Configs.SiteID on every call.
' Create, Update and Delete wrap their work in Try and rethrow any failure as a plain Exception
' carrying only the original message, so the SqlException type, the inner exception and the stack
' trace are not passed on. The read methods have no Try and let errors through unchanged. GetByID
' hands back an open SqlDataReader, while the list reads return a DataSet.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports FenlaRen.Core.BLL
Imports FenlaRen.Core.Utilities
Namespace DAL
    Public Class LinkCatProvider
        Inherits DataAccess

        Private util As New Common()

        Public Sub Create(ByVal lc As LinkCat)
            Try
                ' Four slots, with indices 0 to 2 filled. The procedure binds the parameters by
                ' name, not by position.
                Dim arParams(3) As SqlParameter
                arParams(0) = New SqlParameter("@CatName", SqlDbType.NVarChar, 50)
                arParams(0).Value = lc.CatName

                arParams(1) = New SqlParameter("@Description", SqlDbType.NVarChar, 450)
                arParams(1).Value = lc.Description

                arParams(2) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
                arParams(2).Value = Configs.SiteID

                SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_LinkCat_Create", arParams)
            Catch ex As Exception
                ' A new Exception is thrown here, so code further up can only tell failures apart
                ' by the message text.
                Throw New Exception(ex.Message)
            End Try
        End Sub

        Public Sub Update(ByVal lc As LinkCat)
            Try
                ' Sends the same fields as Create, plus CatID at index 0, which selects the row to
                ' change.
                Dim arParams(4) As SqlParameter
                arParams(0) = New SqlParameter("@CatID", SqlDbType.Int, 4)
                arParams(0).Value = lc.CatID

                arParams(1) = New SqlParameter("@CatName", SqlDbType.NVarChar, 50)
                arParams(1).Value = lc.CatName

                arParams(2) = New SqlParameter("@Description", SqlDbType.NVarChar, 450)
                arParams(2).Value = lc.Description

                arParams(3) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
                arParams(3).Value = Configs.SiteID

                SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_LinkCat_Update", arParams)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End Sub
        Public Sub Delete(ByVal lc As LinkCat)

            Try
                Dim arParams(2) As SqlParameter
                arParams(0) = New SqlParameter("@CatID", SqlDbType.Int, 4)
                ' The row is picked by CatID together with the configured site key below.
                arParams(0).Value = lc.CatID

                arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
                arParams(1).Value = Configs.SiteID

                SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_LinkCat_Delete", arParams)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End Sub
        Public Function GetByName(ByVal lc As LinkCat) As DataSet
            Dim arParams(2) As SqlParameter

            arParams(0) = New SqlParameter("@CatName", SqlDbType.NVarChar, 50)
            ' The name is wrapped in % wildcards for a substring match, so news becomes %news%.
            ' The parameter stays NVarChar(50), so the two wildcard characters count against that
            ' size.
            arParams(0).Value = "%" & lc.CatName & "%"

            arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(1).Value = Configs.SiteID

            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_LinkCat_GetByName", arParams)
        End Function
        ''' <summary>
        ''' Only Configs.SiteID is sent, so no LinkCat object is needed.
        ''' </summary>
        Public Function GetAll() As DataSet
            Dim arParams(1) As SqlParameter

            arParams(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(0).Value = Configs.SiteID

            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_LinkCat_GetAll", arParams)
        End Function
        ''' <summary>
        ''' Sends CatID and the configured site, and returns an open SqlDataReader that the caller
        ''' must close to release its connection.
        ''' </summary>
        Public Function GetByID(ByVal lc As LinkCat) As SqlDataReader
            Dim arParams(2) As SqlParameter

            arParams(0) = New SqlParameter("@CatID", SqlDbType.Int, 4)
            arParams(0).Value = lc.CatID

            arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(1).Value = Configs.SiteID

            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_LinkCat_GetByID", arParams)
        End Function

    End Class
End Namespace
