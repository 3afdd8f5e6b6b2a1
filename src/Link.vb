Imports System.Data.Linq.Mapping

''' <summary>
''' Kept out of the root namespace so that BLL.Link stays what DAL.LinkProvider binds to; the data
''' context finds it through the project's import of FenlaRen.Core.Entities.
''' </summary>
Namespace Entities
<Table(Name:="dbo.Link")> _
Public Class Link
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property LinkID As Integer
    <Column(DbType:="NVarChar(50)")> _
    Public Property LinkName As String
    <Column(DbType:="NVarChar(550)")> _
    Public Property LinkAddress As String
    <Column(DbType:="Bit")> _
    Public Property IsPrivate As Nullable(Of Boolean)
    <Column(DbType:="Int")> _
    Public Property SiteID As Nullable(Of Integer)
End Class
End Namespace
