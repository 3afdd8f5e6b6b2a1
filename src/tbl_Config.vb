Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.tbl_Config for LINQ to SQL, one per SiteID key.
''' </summary>
<Table(Name:="dbo.tbl_Config")> _
Public Class tbl_Config
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property SiteID As Integer
    <Column(DbType:="NVarChar(250)")> _
    Public Property WebName As String
End Class
