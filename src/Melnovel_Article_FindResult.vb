''' <summary>
''' Holds one result row of twelve columns for LINQ to SQL to fill when a query or stored procedure
''' result is read. Each column is mapped by a ColumnAttribute whose Storage value names the private
''' field, so LINQ to SQL writes into that field when it builds the row. Each public property reads
''' its field and writes it only when the new value differs. Nothing is raised when a value changes,
''' and no property checks or trims its value.
''' </summary>
Public Class Melnovel_Article_FindResult

    ''' <summary>
    ''' Columns that allow NULL use Nullable types, so a NULL bit arrives as Nothing, not False, and
    ''' callers must tell the two apart.
    ''' </summary>
    Private _IsMedia As System.Nullable(Of Boolean)

    Private _IsPicture As System.Nullable(Of Boolean)

    Private _Title As String

    Private _Abstract As String

    Private _ArticlePath As String

    Private _ReleaseDate As System.Nullable(Of Date)

    ''' <summary>
    ''' The column is declared NOT NULL, so this is a plain Integer, and a new instance holds 0
    ''' until a value is set.
    ''' </summary>
    Private _ArticlesID As Integer

    Private _ImagePath As String

    Private _PostVisible As System.Nullable(Of Integer)

    Private _ViewCount As System.Nullable(Of Integer)

    Private _UserName As String

    Private _TotalComment As System.Nullable(Of Integer)

    ''' <summary>
    ''' All fields keep their defaults here: Nothing for the strings and Nullable fields, and 0 for
    ''' the article id.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Storage points LINQ to SQL at the backing field, so values read from the database go
    ''' straight into _IsMedia and skip this setter.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_IsMedia", DbType:="Bit")> _
    Public Property IsMedia() As System.Nullable(Of Boolean)
        Get
            Return Me._IsMedia
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            ' Nullable Equals treats two Nothing values as equal, so setting Nothing on an empty
            ' field does nothing. Nothing and False are not equal, so setting False on an empty
            ' field stores False.
            If Not Me._IsMedia.Equals(value) Then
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
            If Not Me._IsPicture.Equals(value) Then
                Me._IsPicture = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The length in DbType only describes the column for the mapping, and a Title longer than 550
    ''' characters is stored here as given.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Title", DbType:="NVarChar(550)")> _
    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(ByVal value As String)
            ' The shared String.Equals allows Nothing on either side and compares case by case, so
            ' changing "Abc" to "abc" is stored.
            If Not String.Equals(Me._Title, value) Then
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
            If Not String.Equals(Me._Abstract, value) Then
                Me._Abstract = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ArticlePath", DbType:="NVarChar(600)")> _
    Public Property ArticlePath() As String
        Get
            Return Me._ArticlePath
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._ArticlePath, value) Then
                Me._ArticlePath = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ReleaseDate", DbType:="DateTime")> _
    Public Property ReleaseDate() As System.Nullable(Of Date)
        Get
            Return Me._ReleaseDate
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            If Not Me._ReleaseDate.Equals(value) Then
                Me._ReleaseDate = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ArticlesID", DbType:="Int NOT NULL")> _
    Public Property ArticlesID() As Integer
        Get
            Return Me._ArticlesID
        End Get
        Set(ByVal value As Integer)
            ' Integers are compared directly: setting 5 when 5 is already held leaves the field as
            ' it is.
            If Not (Me._ArticlesID = value) Then
                Me._ArticlesID = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ImagePath", DbType:="VarChar(150)")> _
    Public Property ImagePath() As String
        Get
            Return Me._ImagePath
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._ImagePath, value) Then
                Me._ImagePath = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PostVisible", DbType:="Int")> _
    Public Property PostVisible() As System.Nullable(Of Integer)
        Get
            Return Me._PostVisible
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If Not Me._PostVisible.Equals(value) Then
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
            If Not Me._ViewCount.Equals(value) Then
                Me._ViewCount = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' CanBeNull False marks the column as non-null for the mapping only, and this setter still
    ''' accepts Nothing.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UserName", DbType:="NVarChar(50) NOT NULL", CanBeNull:=False)> _
    Public Property UserName() As String
        Get
            Return Me._UserName
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._UserName, value) Then
                Me._UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' As with ViewCount, Nothing here means the column was NULL, which is not the same as a count
    ''' of 0.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_TotalComment", DbType:="Int")> _
    Public Property TotalComment() As System.Nullable(Of Integer)
        Get
            Return Me._TotalComment
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If Not Me._TotalComment.Equals(value) Then
                Me._TotalComment = value
            End If
        End Set
    End Property

End Class
