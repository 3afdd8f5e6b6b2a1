Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.Tag for LINQ to SQL, keyed by TagID; TotalTag and SiteID are nullable integers,
''' so NULL loads as Nothing.
''' </summary>
<Table(Name:="dbo.Tag")> _
Public Class Tag
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property TagID As Integer
    <Column(DbType:="NVarChar(50)")> _
    Public Property TagName As String
    <Column(DbType:="Int")> _
    Public Property TotalTag As Nullable(Of Integer)
    <Column(DbType:="Int")> _
    Public Property SiteID As Nullable(Of Integer)
End Class
