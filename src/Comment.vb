Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.Comment for LINQ to SQL, keyed by CommentsID; no column but the key is declared
''' NOT NULL.
''' </summary>
<Table(Name:="dbo.Comment")> _
Public Class Comment
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property CommentsID As Integer
    <Column(DbType:="Int")> _
    Public Property ArticleID As Nullable(Of Integer)
    ''' <summary>
    ''' PageID has the VarChar(30) type of the key of dbo.Page, which Page maps.
    ''' </summary>
    <Column(DbType:="VarChar(30)")> _
    Public Property PageID As String
    <Column(DbType:="NVarChar(50)")> _
    Public Property AddedBy As String
    <Column(DbType:="VarChar(150)")> _
    Public Property AddedByEmail As String
    <Column(DbType:="NVarChar(4000)")> _
    Public Property Body As String
    <Column(DbType:="Int")> _
    Public Property Status As Nullable(Of Integer)
End Class
