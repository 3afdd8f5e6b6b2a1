Imports System.Data.Linq.Mapping

''' <summary>
''' Maps rows of dbo.ArticleVote for LINQ to SQL, one per ArticleID key, with nullable vote fields.
''' </summary>
<Table(Name:="dbo.ArticleVote")> _
Public Class ArticleVote
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> _
    Public Property ArticleID As Integer
    <Column(DbType:="Float")> _
    Public Property Votes As Nullable(Of Double)
    <Column(DbType:="Int")> _
    Public Property TotalRating As Nullable(Of Integer)
End Class
