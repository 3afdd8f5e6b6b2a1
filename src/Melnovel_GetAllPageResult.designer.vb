Public Class Melnovel_GetAllPageResult

    Private _PageID As String

    Private _PageTitle As String

    Private _ReleaseDate As System.Nullable(Of Date)

    Private _PagePath As String

    Private _PostVisible As System.Nullable(Of Integer)

    Private _ViewCount As System.Nullable(Of Integer)

    Private _UserName As String

    Private _TotalComment As System.Nullable(Of Integer)

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PageID", DbType:="VarChar(30) NOT NULL", CanBeNull:=false)> _
    Public Property PageID() As String
        Get
            Return Me._PageID
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._PageID, value)  _
                        = false) Then
                Me._PageID = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PageTitle", DbType:="NVarChar(550)")> _
    Public Property PageTitle() As String
        Get
            Return Me._PageTitle
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._PageTitle, value)  _
                        = false) Then
                Me._PageTitle = value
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

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_PagePath", DbType:="NVarChar(500)")> _
    Public Property PagePath() As String
        Get
            Return Me._PagePath
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._PagePath, value)  _
                        = false) Then
                Me._PagePath = value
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
