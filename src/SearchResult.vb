' Holds the rows of two article listings: one for the by-category listing, and one for the by-tag
' listing, which adds TagName. Each public property carries a LINQ to SQL ColumnAttribute. Its
' Storage names the private field behind the property, so the mapper can fill that field directly,
' and its DbType records the SQL column type. The classes share no state and need no call order: a
' row is created with the empty constructor and then filled one column at a time. Every setter
' compares first and stores the value only when it differs, with no other side effect.
Imports Microsoft.VisualBasic
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Linq.Mapping
''' <summary>
''' Row for the by-category listing. Each of its fifteen fields maps to one result column through
''' the ColumnAttribute on the matching property.
''' </summary>
Public Class Melnovel_Article_GetByCatResult
    ''' <summary>
    ''' This is the only non-nullable field. A new instance starts at 0, and the field cannot hold a
    ''' NULL, which fits the Int NOT NULL declared on its property.
    ''' </summary>
    Private _ArticlesID As Integer
    Private _Title As String
    Private _Abstract As String
    Private _TitleNone As String
    ''' <summary>
    ''' Nullable fields start as Nothing. A column that is never filled therefore reads back as no
    ''' value, not as a default date, flag or count.
    ''' </summary>
    Private _CreatedDate As System.Nullable(Of Date)
    Private _ReleaseDate As System.Nullable(Of Date)
    Private _Approved As System.Nullable(Of Boolean)
    Private _ArticlePath As String
    Private _PostVisible As System.Nullable(Of Integer)
    Private _ViewCount As System.Nullable(Of Integer)
    Private _UserName As String
    Private _IsMedia As System.Nullable(Of Boolean)
    Private _IsPicture As System.Nullable(Of Boolean)
    Private _ImagePath As String
    Private _TotalComment As System.Nullable(Of Integer)

    ''' <summary>
    ''' The parameterless constructor leaves every field at its default, 0 or Nothing, so a mapper
    ''' can create the row before it sets the columns.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Storage points the mapper at _ArticlesID, so rows loaded from the database fill the field
    ''' directly and bypass the setter below. If the field or the Storage string is renamed, the
    ''' other has to change with it.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ArticlesID", DbType:="Int NOT NULL")> _
    Public Property ArticlesID() As Integer
        Get
            Return Me._ArticlesID
        End Get
        Set(ByVal value As Integer)
            ' The setter compares before assigning. Nothing else runs on a change, so the end
            ' state is the same either way; the check only skips a redundant store.
            If ((Me._ArticlesID = value) _
                        = False) Then
                Me._ArticlesID = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The NVarChar(550) length is column metadata only. The setter neither checks nor trims a
    ''' longer string.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Title", DbType:="NVarChar(550)")> _
    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(ByVal value As String)
            ' Shared String.Equals accepts Nothing on either side and compares ordinally. Setting
            ' Nothing over Nothing stores nothing. Nothing against an empty string counts as a
            ' change, and so does "abc" against "ABC", so either is stored.
            If (String.Equals(Me._Title, value) = False) Then
                Me._Title = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Abstract", DbType:="NVarChar(4000)")> _
    Public Property Abstract() As String
        Get
            Return Me._Abstract
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Abstract, value) = False) Then
                Me._Abstract = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This column is declared VarChar, unlike the NVarChar Title, so it is non-Unicode in the
    ''' mapping. The property itself still accepts any .NET string.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TitleNone", DbType:="VarChar(550)")> _
    Public Property TitleNone() As String
        Get
            Return Me._TitleNone
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._TitleNone, value) = False) Then
                Me._TitleNone = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CreatedDate", DbType:="DateTime")> _
    Public Property CreatedDate() As System.Nullable(Of Date)
        Get
            Return Me._CreatedDate
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            ' Nullable.Equals treats two empty values as equal, so Nothing over Nothing is
            ' skipped. An empty value never equals one that holds a date, so either direction
            ' counts as a change.
            If (Me._CreatedDate.Equals(value) = False) Then
                Me._CreatedDate = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ReleaseDate", DbType:="DateTime")> _
    Public Property ReleaseDate() As System.Nullable(Of Date)
        Get
            Return Me._ReleaseDate
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            If (Me._ReleaseDate.Equals(value) = False) Then
                Me._ReleaseDate = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Bit column mapped to Nullable(Of Boolean) has three states: True, False, or Nothing when
    ''' the column is NULL.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Approved", DbType:="Bit")> _
    Public Property Approved() As System.Nullable(Of Boolean)
        Get
            Return Me._Approved
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If (Me._Approved.Equals(value) = False) Then
                Me._Approved = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ArticlePath", DbType:="NVarChar(600)")> _
    Public Property ArticlePath() As String
        Get
            Return Me._ArticlePath
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._ArticlePath, value) = False) Then
                Me._ArticlePath = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PostVisible", DbType:="Int")> _
    Public Property PostVisible() As System.Nullable(Of Integer)
        Get
            Return Me._PostVisible
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._PostVisible.Equals(value) = False) Then
                Me._PostVisible = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing here stands for a NULL column, which is distinct from a count of 0. Reading .Value
    ''' while HasValue is False throws InvalidOperationException.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ViewCount", DbType:="Int")> _
    Public Property ViewCount() As System.Nullable(Of Integer)
        Get
            Return Me._ViewCount
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._ViewCount.Equals(value) = False) Then
                Me._ViewCount = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' CanBeNull:=False together with NOT NULL declares this column required in the mapping. The
    ''' setter uses the same ordinal comparison as the other string properties.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UserName", DbType:="NVarChar(50) NOT NULL", CanBeNull:=False)> _
    Public Property UserName() As String
        Get
            Return Me._UserName
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._UserName, value) = False) Then
                Me._UserName = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IsMedia", DbType:="Bit")> _
    Public Property IsMedia() As System.Nullable(Of Boolean)
        Get
            Return Me._IsMedia
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If (Me._IsMedia.Equals(value) = False) Then
                Me._IsMedia = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IsPicture", DbType:="Bit")> _
    Public Property IsPicture() As System.Nullable(Of Boolean)
        Get
            Return Me._IsPicture
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If (Me._IsPicture.Equals(value) = False) Then
                Me._IsPicture = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' At 150 non-Unicode characters, this is the shortest string column. As with the others, the
    ''' limit lives only in the attribute.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ImagePath", DbType:="VarChar(150)")> _
    Public Property ImagePath() As String
        Get
            Return Me._ImagePath
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._ImagePath, value) = False) Then
                Me._ImagePath = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A NULL total arrives as Nothing, so code that adds up comment counts has to check HasValue
    ''' before using .Value.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TotalComment", DbType:="Int")> _
    Public Property TotalComment() As System.Nullable(Of Integer)
        Get
            Return Me._TotalComment
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._TotalComment.Equals(value) = False) Then
                Me._TotalComment = value
            End If
        End Set
    End Property
End Class
#Region "Melnovel_Article_GetByTagResult Class"

''' <summary>
''' Row type for the by-tag listing. It holds the same columns and mappings as
''' Melnovel_Article_GetByCatResult plus TagName, but it is a separate class. A change to one
''' class's columns or types has to be copied into the other by hand.
''' </summary>
Public Class Melnovel_Article_GetByTagResult

    ''' <summary>
    ''' This is the only column this class has beyond the category row. Its property declares it
    ''' NVarChar(50), and it stays Nothing until set.
    ''' </summary>
    Private _TagName As String

    Private _ArticlesID As Integer

    Private _Title As String

    Private _Abstract As String

    Private _TitleNone As String

    Private _CreatedDate As System.Nullable(Of Date)

    Private _ReleaseDate As System.Nullable(Of Date)

    Private _Approved As System.Nullable(Of Boolean)

    Private _ArticlePath As String

    Private _PostVisible As System.Nullable(Of Integer)

    Private _ViewCount As System.Nullable(Of Integer)

    Private _UserName As String

    Private _IsMedia As System.Nullable(Of Boolean)

    Private _IsPicture As System.Nullable(Of Boolean)

    Private _ImagePath As String

    Private _TotalComment As System.Nullable(Of Integer)

    ''' <summary>
    ''' This is the same empty constructor as the category row. TagName starts as Nothing along with
    ''' the other reference and nullable fields.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Storage names _TagName, so the mapper writes the field directly. The comparison in the
    ''' setter only runs for assignments made in code.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TagName", DbType:="NVarChar(50)")> _
    Public Property TagName() As String
        Get
            Return Me._TagName
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._TagName, value) = False) Then
                Me._TagName = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ArticlesID", DbType:="Int NOT NULL")> _
    Public Property ArticlesID() As Integer
        Get
            Return Me._ArticlesID
        End Get
        Set(ByVal value As Integer)
            ' This matches the category row's ArticlesID: a non-nullable Integer mapped to Int NOT
            ' NULL, starting at 0, with the same compare-then-store setter.
            If ((Me._ArticlesID = value) _
                        = False) Then
                Me._ArticlesID = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Title", DbType:="NVarChar(550)")> _
    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Title, value) = False) Then
                Me._Title = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Abstract", DbType:="NVarChar(4000)")> _
    Public Property Abstract() As String
        Get
            Return Me._Abstract
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Abstract, value) = False) Then
                Me._Abstract = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TitleNone", DbType:="VarChar(550)")> _
    Public Property TitleNone() As String
        Get
            Return Me._TitleNone
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._TitleNone, value) = False) Then
                Me._TitleNone = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_CreatedDate", DbType:="DateTime")> _
    Public Property CreatedDate() As System.Nullable(Of Date)
        Get
            Return Me._CreatedDate
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            If (Me._CreatedDate.Equals(value) = False) Then
                Me._CreatedDate = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ReleaseDate", DbType:="DateTime")> _
    Public Property ReleaseDate() As System.Nullable(Of Date)
        Get
            Return Me._ReleaseDate
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            ' The comparison is the same as for CreatedDate. For example, setting ReleaseDate to a
            ' date when it holds Nothing makes Equals return False, so the new date is stored.
            If (Me._ReleaseDate.Equals(value) = False) Then
                Me._ReleaseDate = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Approved", DbType:="Bit")> _
    Public Property Approved() As System.Nullable(Of Boolean)
        Get
            Return Me._Approved
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If (Me._Approved.Equals(value) = False) Then
                Me._Approved = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ArticlePath", DbType:="NVarChar(600)")> _
    Public Property ArticlePath() As String
        Get
            Return Me._ArticlePath
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._ArticlePath, value) = False) Then
                Me._ArticlePath = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PostVisible", DbType:="Int")> _
    Public Property PostVisible() As System.Nullable(Of Integer)
        Get
            Return Me._PostVisible
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._PostVisible.Equals(value) = False) Then
                Me._PostVisible = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ViewCount", DbType:="Int")> _
    Public Property ViewCount() As System.Nullable(Of Integer)
        Get
            Return Me._ViewCount
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Me._ViewCount.Equals(value) = False) Then
                Me._ViewCount = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This carries the same required-column metadata as the category row's UserName. The two
    ''' attributes have to stay identical for both listings to map the column alike.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UserName", DbType:="NVarChar(50) NOT NULL", CanBeNull:=False)> _
    Public Property UserName() As String
        Get
            Return Me._UserName
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._UserName, value) = False) Then
                Me._UserName = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IsMedia", DbType:="Bit")> _
    Public Property IsMedia() As System.Nullable(Of Boolean)
        Get
            Return Me._IsMedia
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If (Me._IsMedia.Equals(value) = False) Then
                Me._IsMedia = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IsPicture", DbType:="Bit")> _
    Public Property IsPicture() As System.Nullable(Of Boolean)
        Get
            Return Me._IsPicture
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            If (Me._IsPicture.Equals(value) = False) Then
                Me._IsPicture = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ImagePath", DbType:="VarChar(150)")> _
    Public Property ImagePath() As String
        Get
            Return Me._ImagePath
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._ImagePath, value) = False) Then
                Me._ImagePath = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TotalComment", DbType:="Int")> _
    Public Property TotalComment() As System.Nullable(Of Integer)
        Get
            Return Me._TotalComment
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            ' Equals against the stored value decides the store. If both are empty, nothing
            ' happens. Setting 5 over Nothing returns False from Equals, so 5 is written. Setting
            ' 5 over 5 is skipped.
            If (Me._TotalComment.Equals(value) = False) Then
                Me._TotalComment = value
            End If
        End Set
    End Property

End Class

#End Region
