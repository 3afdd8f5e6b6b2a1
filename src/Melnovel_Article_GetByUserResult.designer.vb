Public Class Melnovel_Article_GetByUserResult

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

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ArticlesID", DbType:="Int NOT NULL")> _
    Public Property ArticlesID() As Integer
        Get
            Return Me._ArticlesID
        End Get
        Set(ByVal value As Integer)
            If ((Me._ArticlesID = value)  _
                        = false) Then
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
            If (String.Equals(Me._Title, value)  _
                        = false) Then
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
            If (String.Equals(Me._Abstract, value)  _
                        = false) Then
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
            If (String.Equals(Me._TitleNone, value)  _
                        = false) Then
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
            If (Me._CreatedDate.Equals(value) = false) Then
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
            If (Me._ReleaseDate.Equals(value) = false) Then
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
            If (Me._Approved.Equals(value) = false) Then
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
            If (String.Equals(Me._ArticlePath, value)  _
                        = false) Then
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
            If (Me._PostVisible.Equals(value) = false) Then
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
            If (Me._ViewCount.Equals(value) = false) Then
                Me._ViewCount = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_UserName", DbType:="NVarChar(50) NOT NULL", CanBeNull:=false)> _
    Public Property UserName() As String
        Get
            Return Me._UserName
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._UserName, value)  _
                        = false) Then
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
            If (Me._IsMedia.Equals(value) = false) Then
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
            If (Me._IsPicture.Equals(value) = false) Then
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
            If (String.Equals(Me._ImagePath, value)  _
                        = false) Then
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
            If (Me._TotalComment.Equals(value) = false) Then
                Me._TotalComment = value
            End If
        End Set
    End Property

End Class
