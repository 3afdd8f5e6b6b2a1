' Maps each row of dbo.TempLinkCat for LINQ to SQL, pairing a nullable category ID with a nullable
' link ID.
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.TempLinkCat")> _
Public Class TempLinkCat
    Private _CatID As Nullable(Of Integer)

    Private _LinkID As Nullable(Of Integer)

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

    ''' <summary>
    ''' Int without NOT NULL in DbType matches the Nullable type, so a database NULL loads as
    ''' Nothing instead of failing.
    ''' </summary>
    <Column(Storage:="_LinkID", DbType:="Int")> _
    Public Property LinkID() As Nullable(Of Integer)
        Get
            Return Me._LinkID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Equal values, including Nothing over Nothing, skip the assignment.
            If Not Me._LinkID.Equals(value) Then
                Me._LinkID = value
            End If
        End Set
    End Property
End Class
