Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.Page for LINQ to SQL; unlike the other mapped tables, its key PageID is a
''' VarChar(30) string rather than an integer.
''' </summary>
<Table(Name:="dbo.Page")> _
Public Class Page
    <Column(DbType:="VarChar(30) NOT NULL", IsPrimaryKey:=True)> _
    Public Property PageID As String
    <Column(DbType:="NVarChar(550)")> _
    Public Property PageTitle As String
    <Column(DbType:="NVarChar(600)")> _
    Public Property PagePath As String
    <Column(DbType:="DateTime")> _
    Public Property ReleaseDate As Nullable(Of Date)
    <Column(DbType:="Int")> _
    Public Property SiteID As Nullable(Of Integer)
End Class
