Imports System.Data.Linq.Mapping

''' <summary>
''' Maps each row of dbo.Article to one object for LINQ to SQL; no Column attribute sets a Name, so
''' each property binds to the column of the same name.
''' </summary>
<Table(Name:="dbo.Article")> _
Public Class Article
    ''' <summary>
    ''' LINQ to SQL uses ArticlesID alone to identify a loaded row when it updates or deletes it.
    ''' </summary>
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property ArticlesID As Integer
    <Column(DbType:="NVarChar(550)")> _
    Public Property Title As String
    <Column(DbType:="VarChar(550)")> _
    Public Property TitleNone As String
    <Column(DbType:="NVarChar(600)")> _
    Public Property ArticlePath As String
    <Column(DbType:="DateTime")> _
    Public Property ReleaseDate As Nullable(Of Date)
    <Column(DbType:="Int")> _
    Public Property ViewCount As Nullable(Of Integer)
    <Column(DbType:="Int")> _
    Public Property UserID As Nullable(Of Integer)
    <Column(DbType:="Int")> _
    Public Property SiteID As Nullable(Of Integer)
End Class
