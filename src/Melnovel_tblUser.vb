Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.Melnovel_tblUser for LINQ to SQL, keyed by the integer ID; UserName, Email and
''' SiteID may load as Nothing.
''' </summary>
<Table(Name:="dbo.Melnovel_tblUser")> _
Public Class Melnovel_tblUser
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property ID As Integer
    <Column(DbType:="NVarChar(50)")> _
    Public Property UserName As String
    <Column(DbType:="VarChar(150)")> _
    Public Property Email As String
    <Column(DbType:="Int")> _
    Public Property SiteID As Nullable(Of Integer)
End Class
