' Loads site-wide statistic counts for one site into seven string properties. GetStatus calls
' SetStatus, which runs a stored procedure with the configured site ID and returns an open reader.
' GetStatus copies the first row into the properties and closes the reader. Call GetStatus before
' reading the properties, which otherwise stay Nothing.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data


Namespace Analytics
Public Class Analytic
  Inherits DataAccess
  Private _TotalArticle As String
  Public Property TotalArticle() As String
    Get
      Return _TotalArticle
    End Get
    Set(value As String)
      _TotalArticle = value
    End Set
  End Property
  Private _TotalPage As String
  Public Property TotalPage() As String
    Get
      Return _TotalPage
    End Get
    Set(value As String)
      _TotalPage = value
    End Set
  End Property
  Private _TotalCat As String
  Public Property TotalCat() As String
    Get
      Return _TotalCat
    End Get
    Set(value As String)
      _TotalCat = value
    End Set
  End Property
  Private _TotalTag As String
  Public Property TotalTag() As String
    Get
      Return _TotalTag
    End Get
    Set(value As String)
      _TotalTag = value
    End Set
  End Property
  Private _TotalComment0 As String
  Public Property TotalComment0() As String
    Get
      Return _TotalComment0
    End Get
    Set(value As String)
      _TotalComment0 = value
    End Set
  End Property
  Private _TotalComment As String
  Public Property TotalComment() As String
    Get
      Return _TotalComment
    End Get
    Set(value As String)
      _TotalComment = value
    End Set
  End Property

  Private _TotalComment1 As String
  Public Property TotalComment1() As String
    Get
      Return _TotalComment1
    End Get
    Set(value As String)
      _TotalComment1 = value
    End Set
  End Property
  ''' <summary>
  ''' Only the first row is read. If no row comes back or any step throws, the exception is
  ''' swallowed and every property keeps its previous value, so a failed load looks the same as
  ''' unchanged data.
  ''' </summary>
  Public Sub GetStatus()
    Try
      Dim Rd As SqlDataReader = SetStatus
      If Rd.Read Then
        ' Each value goes through ToString, so a DBNull column becomes an empty string instead of
        ' failing.
        TotalArticle = Rd("TotalArticle").ToString
        TotalPage = Rd("TotalPage").ToString
        TotalCat = Rd("TotalCat").ToString
        TotalTag = Rd("TotalTag").ToString
        TotalComment = Rd("TotalComment").ToString
        TotalComment0 = Rd("TotalComment0").ToString
        TotalComment1 = Rd("TotalComment1").ToString

      End If
      Rd.Close()
    Catch ex As Exception

    End Try
  End Sub
  ''' <summary>
  ''' The reader is returned still open, and the caller owns it and must close it, as GetStatus
  ''' does.
  ''' </summary>
  Function SetStatus() As SqlDataReader
    Dim params(1) As SqlParameter
    params(0) = New SqlParameter("@SiteID", SqlDbType.Int, 4)
    params(0).Value = Configs.SiteID
    Return SqlHelper.ExecuteReader(Configs.ConnectionString, CommandType.StoredProcedure, "Melnovel_Statitics_View", params)
  End Function
End Class
End Namespace
