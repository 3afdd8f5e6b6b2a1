Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.ArticleCategory to objects for LINQ to SQL, keyed by CatID, with each property
''' bound to the column of its own name.
''' </summary>
<Table(Name:="dbo.ArticleCategory")> _
Public Class ArticleCategory
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property CatID As Integer
    <Column(DbType:="NVarChar(250)")> _
    Public Property Title As String
    <Column(DbType:="VarChar(250)")> _
    Public Property TitleNone As String
    <Column(DbType:="Int")> _
    Public Property SubCat As Integer
    <Column(DbType:="Int")> _
    Public Property SiteID As Integer
End Class
