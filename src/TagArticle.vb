' Maps each row of the dbo.TagArticle table to an object for LINQ to SQL, pairing a nullable tag
' ID with a nullable article ID.
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.TagArticle")> _
Public Class TagArticle
    Private _TagID As Nullable(Of Integer)

    Private _ArticleID As Nullable(Of Integer)

    <Column(Storage:="_TagID", DbType:="Int")> _
    Public Property TagID() As Nullable(Of Integer)
        Get
            Return Me._TagID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Nullable Equals counts two empty values as equal, so assigning Nothing over Nothing,
            ' or 5 over 5, leaves the field untouched.
            If Not Me._TagID.Equals(value) Then
                Me._TagID = value
            End If
        End Set
    End Property

    <Column(Storage:="_ArticleID", DbType:="Int")> _
    Public Property ArticleID() As Nullable(Of Integer)
        Get
            Return Me._ArticleID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Me._ArticleID.Equals(value) Then
                Me._ArticleID = value
            End If
        End Set
    End Property
End Class
