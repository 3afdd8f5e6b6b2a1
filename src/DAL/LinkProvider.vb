Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports FenlaRen.Core.BLL
Imports FenlaRen.Core.Utilities
Namespace DAL
    Public Class LinkProvider
        Inherits DataAccess

        Private util As New Common()

        ''' <summary>
        ''' Create sends no category id. It is passed only through GetAll and SetTempLinkCat.
        ''' </summary>
        Public Sub Create(ByVal l As Link)
            Try
                ' The bound of 6 gives seven slots, but only six are filled, so the last slot
                ' stays Nothing when the array is handed to SqlHelper.
                Dim arParams(6) As SqlParameter
                arParams(0) = New SqlParameter("@LinkName", SqlDbType.NVarChar, 50)
                arParams(0).Value = l.LinkName

                arParams(1) = New SqlParameter("@LinkAddress", SqlDbType.NVarChar, 550)
                arParams(1).Value = l.LinkAddress

                arParams(2) = New SqlParameter("@LinkDesc", SqlDbType.NVarChar, 450)
                arParams(2).Value = l.LinkDesc

                arParams(3) = New SqlParameter("@TargetType", SqlDbType.Int, 4)
                arParams(3).Value = l.TargetType

                arParams(4) = New SqlParameter("@IsPrivate", SqlDbType.Int, 4)
                ' IsPrivate is passed without conversion, so Link.IsPrivate must already hold a
                ' value the Int parameter accepts.
                arParams(4).Value = l.IsPrivate

                arParams(5) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
                ' The site id comes from configuration, not from the Link. Every method in this
                ' class except SetTempLinkCat and RemoveTempLinkCat scopes its procedure to this
                ' site the same way.
                arParams(5).Value = Configs.SiteID

                SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Link_Create", arParams)
            Catch ex As Exception
                ' The rethrow keeps only the message, so callers catch a plain Exception here, not
                ' SqlException.
                Throw New Exception(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Update sends the same fields as Create plus LinkID. LinkID and SiteID together pick the
        ''' row to change, so a Link whose LinkID was never set from a stored row targets nothing
        ''' useful.
        ''' </summary>
        Public Sub Update(ByVal l As Link)
            Try
                ' Eight slots are declared and seven are filled. LinkID sits at index 5, before
                ' SiteID.
                Dim arParams(7) As SqlParameter
                arParams(0) = New SqlParameter("@LinkName", SqlDbType.NVarChar, 50)
                arParams(0).Value = l.LinkName

                arParams(1) = New SqlParameter("@LinkAddress", SqlDbType.NVarChar, 550)
                arParams(1).Value = l.LinkAddress

                arParams(2) = New SqlParameter("@LinkDesc", SqlDbType.NVarChar, 450)
                arParams(2).Value = l.LinkDesc

                arParams(3) = New SqlParameter("@TargetType", SqlDbType.Int, 4)
                arParams(3).Value = l.TargetType

                arParams(4) = New SqlParameter("@IsPrivate", SqlDbType.Int, 4)
                arParams(4).Value = l.IsPrivate

                arParams(5) = New SqlParameter("@LinkID", SqlDbType.Int, 4)
                arParams(5).Value = l.LinkID

                arParams(6) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
                arParams(6).Value = Configs.SiteID

                SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Link_Update", arParams)
            Catch ex As Exception
                ' Wrapping in a new Exception also drops the inner exception and the original
                ' stack trace. Only the text of the SQL error survives.
                Throw New Exception(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Only LinkID and SiteID are read from the Link. The other fields may be empty when
        ''' deleting.
        ''' </summary>
        Public Sub Delete(ByVal l As Link)
            Try
                Dim arParams(2) As SqlParameter
                arParams(0) = New SqlParameter("@LinkID", SqlDbType.Int, 4)
                arParams(0).Value = l.LinkID

                arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
                arParams(1).Value = Configs.SiteID

                SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Link_Delete", arParams)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Unlike the write methods, this has no Try block, so a SqlException from the call reaches
        ''' the caller unchanged.
        ''' </summary>
        Public Function GetByID(ByVal l As Link) As SqlDataReader
            Dim arParams(2) As SqlParameter
            arParams(0) = New SqlParameter("@LinkID", SqlDbType.Int, 4)
            arParams(0).Value = l.LinkID

            arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(1).Value = Configs.SiteID

            ' The connection stays open until the caller closes this reader.
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Link_GetByID", arParams)
        End Function
        ''' <summary>
        ''' This call is filtered by the category held in l.LinkCat, within the current site.
        ''' </summary>
        Public Function GetAll(ByVal l As Link) As DataSet
            ' Three slots hold two parameters. The last slot stays Nothing.
            Dim arParams(2) As SqlParameter

            arParams(0) = New SqlParameter("@LinkCat", SqlDbType.Int, 4)
            arParams(0).Value = l.LinkCat

            arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(1).Value = Configs.SiteID

            ' The result is a filled DataSet, so no connection is left open and the caller has
            ' nothing to close, unlike GetByID and GetAllCat.
            Return SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, "Melnovel_Link_getAll", arParams)
        End Function
        ''' <summary>
        ''' This call is keyed by the link's id, not by a category id.
        ''' </summary>
        Public Function GetAllCat(ByVal l As Link) As SqlDataReader
            Dim arParams(2) As SqlParameter
            arParams(0) = New SqlParameter("@LinkID", SqlDbType.Int, 4)
            arParams(0).Value = l.LinkID

            arParams(1) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
            arParams(1).Value = Configs.SiteID

            ' As with GetByID, the caller owns the returned reader and must close it to free the
            ' connection.
            Return SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, "Melnovel_Link_GetAllCat", arParams)
        End Function
        Public Sub SetTempLinkCat(ByVal l As Link, ByVal type As Integer)
            Try
                Dim arParams(3) As SqlParameter

                arParams(0) = New SqlParameter("@CatID", SqlDbType.Int, 4)
                arParams(0).Value = l.LinkCat

                arParams(1) = New SqlParameter("@Type", SqlDbType.Int, 4)
                arParams(1).Value = type

                arParams(2) = New SqlParameter("@LinkID", SqlDbType.Int, 4)
                arParams(2).Value = l.LinkID

                ' No SiteID is sent here, so this procedure is not scoped to the configured site
                ' the way Create, Update and Delete are.
                SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Link_SetTempLinkCat", arParams)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Only LinkID is sent, so no category narrows the rows this procedure acts on.
        ''' </summary>
        Public Sub RemoveTempLinkCat(ByVal l As Link)
            Try
                ' The bound of 1 gives two slots. Only LinkID is filled.
                Dim arParams(1) As SqlParameter
                arParams(0) = New SqlParameter("@LinkID", SqlDbType.Int, 4)
                arParams(0).Value = l.LinkID

                SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, "Melnovel_Link_RemoveTempLinkCat", arParams)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub
    End Class
End Namespace
