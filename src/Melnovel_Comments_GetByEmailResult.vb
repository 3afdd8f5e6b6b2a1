''' <summary>
''' Holds one result row for LINQ to SQL with an email column and a name column, each filled through
''' its Storage field. The setters store a new value only when it differs by String.Equals, which
''' allows Nothing and compares case by case.
''' </summary>
Public Class Melnovel_Comments_GetByEmailResult

    Private _AddedByEmail As String

    Private _AddedBy As String

    Public Sub New()
        MyBase.New()
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_AddedByEmail", DbType:="VarChar(150)")> _
    Public Property AddedByEmail() As String
        Get
            Return Me._AddedByEmail
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._AddedByEmail, value) Then
                Me._AddedByEmail = value
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_AddedBy", DbType:="NVarChar(50)")> _
    Public Property AddedBy() As String
        Get
            Return Me._AddedBy
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._AddedBy, value) Then
                Me._AddedBy = value
            End If
        End Set
    End Property

End Class
