Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.LinkCategory for LINQ to SQL, keyed by CatID, with each property bound to the
''' column of the same name.
''' </summary>
<Table(Name:="dbo.LinkCategory")> _
Public Class LinkCategory
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property CatID As Integer
    <Column(DbType:="NVarChar(50)")> _
    Public Property CatName As String
    <Column(DbType:="NVarChar(450)")> _
    Public Property Description As String
    <Column(DbType:="Int")> _
    Public Property SiteID As Nullable(Of Integer)
End Class
