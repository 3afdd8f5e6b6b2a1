' Maps each row of dbo.TempArticleCat for LINQ to SQL, holding a nullable category ID and a
' nullable article ID, each from an Int column.
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.TempArticleCat")> _
Public Class TempArticleCat
    Private _CatID As Nullable(Of Integer)

    Private _ArticleID As Nullable(Of Integer)

    ''' <summary>
    ''' Storage names the private field, so LINQ to SQL fills _CatID directly when loading rows
    ''' rather than calling this setter.
    ''' </summary>
    <Column(Storage:="_CatID", DbType:="Int")> _
    Public Property CatID() As Nullable(Of Integer)
        Get
            Return Me._CatID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Me._CatID.Equals(value) Then
                Me._CatID = value
            End If
        End Set
    End Property

    <Column(Storage:="_ArticleID", DbType:="Int")> _
    Public Property ArticleID() As Nullable(Of Integer)
        Get
            Return Me._ArticleID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Only a differing value is stored, with Nothing and a number counted as different.
            If Not Me._ArticleID.Equals(value) Then
                Me._ArticleID = value
            End If
        End Set
    End Property
End Class
