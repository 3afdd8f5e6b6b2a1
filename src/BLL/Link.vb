Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports FenlaRen.Core.DAL

Namespace BLL
Public Class Link
    Public util As New FenlaRen.Core.Utilities.Common
#Region "Variables"
    Private _LinkID As Integer
    Private _LinkName As String
    Private _LinkAddress As String
    Private _LinkDesc As String
    Private _TargetType As Integer
    Private _IsPrivate As Boolean
    Private _LinkCat As Integer
    ''' <summary>
    ''' Created in the constructor, and every data method hands this whole instance to it, so the
    ''' provider reads and fills the properties above directly.
    ''' </summary>
    Public lnkPrv As LinkProvider

    Public Property LinkCat() As Integer
        Get
            Return _LinkCat
        End Get
        Set(ByVal Value As Integer)
            _LinkCat = Value
        End Set
    End Property
    Public Property LinkID() As Integer
        Get
            Return _LinkID
        End Get
        Set(ByVal Value As Integer)
            _LinkID = Value
        End Set
    End Property
    Public Property LinkName() As String
        Get
            Return _LinkName
        End Get
        Set(ByVal Value As String)
            _LinkName = Value
        End Set
    End Property
    Public Property LinkAddress() As String
        Get
            Return _LinkAddress
        End Get
        Set(ByVal Value As String)
            _LinkAddress = Value
        End Set
    End Property
    Public Property LinkDesc() As String
        Get
            Return _LinkDesc
        End Get
        Set(ByVal Value As String)
            _LinkDesc = Value
        End Set
    End Property
    Public Property TargetType() As Integer
        Get
            Return _TargetType
        End Get
        Set(ByVal Value As Integer)
            _TargetType = Value
        End Set
    End Property
    Public Property IsPrivate() As Boolean
        Get
            Return _IsPrivate
        End Get
        Set(ByVal Value As Boolean)
            _IsPrivate = Value
        End Set
    End Property
#End Region
#Region "Constructor"
    Public Sub New()
        lnkPrv = New LinkProvider
    End Sub
#End Region
#Region "Link - Create"
    Public Sub Create()
        lnkPrv.Create(Me)
    End Sub
#End Region
#Region "Link - UpdateLink"
    Public Sub Update()
        lnkPrv.Update(Me)
    End Sub
#End Region
#Region "Link - GetByID - String"
    ''' <summary>
    ''' Copies the first row the provider returns for this instance into the properties. With no row
    ''' the properties keep their old values, and LinkCat is never read back here. Any exception is
    ''' swallowed, for example Boolean.Parse on an empty IsPrivate, so fields assigned before the
    ''' failure stay set.
    ''' </summary>
    Public Sub GetByID()
        Try
            Dim reader As SqlDataReader = lnkPrv.GetByID(Me)
            If reader.Read Then
                Me.IsPrivate = Boolean.Parse(reader("IsPrivate").ToString)
                Me.LinkAddress = reader("LinkAddress").ToString
                Me.LinkDesc = reader("LinkDesc").ToString
                Me.LinkID = Integer.Parse(reader("LinkID").ToString)
                Me.LinkName = reader("LinkName").ToString
                Me.TargetType = Integer.Parse(reader("TargetType").ToString)
            End If
            reader.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "Link - GetAllCat - Int to get return value"
    ''' <summary>
    ''' Builds one string from every category row. A t of 0 gives HTML links to LinkManager.aspx
    ''' with the name HTML-encoded, a t of 1 gives bare IDs, and any other t gives an empty string.
    ''' Each entry ends with a comma that is never trimmed, so categories 3 and 7 with t = 1 give
    ''' "3,7,".
    ''' </summary>
    Function GetAllCat(ByVal t As Integer) As String
        Dim result As New StringBuilder
        Try
            Dim reader As SqlDataReader = lnkPrv.GetAllCat(Me)
            If reader.HasRows = True Then
                While reader.Read
                    If t = 0 Then
                        result.Append("<a href=""/LinkManager.aspx?action=getByCat&CatID=").Append(reader("CatID").ToString).Append(""">").Append(HttpUtility.HtmlEncode(reader("CatName").ToString)).Append("</a>,")
                    ElseIf t = 1 Then
                        result.Append(reader("CatID").ToString).Append(",")
                    End If
                End While
            End If
            reader.Close()
        Catch ex As Exception
        End Try
        ' If the provider call or any row throws, whatever was appended before the failure is
        ' returned.
        Return result.ToString
    End Function
#End Region
#Region "Link - Delete"
    Public Sub Delete()
        lnkPrv.Delete(Me)
    End Sub
#End Region
#Region "Link - GetAll - Out"
    Function GetAll() As DataSet
        Return lnkPrv.GetAll(Me)
    End Function
#End Region
#Region "Link - GetByCat - Int to get return value"
    ''' <summary>
    ''' Only type 0 produces output; any other type returns an empty string. The category is stored
    ''' on this instance before GetAll because GetAll passes the whole instance to the provider.
    ''' </summary>
    Function GetByCat(ByVal type As Integer, ByVal LinkCat As Integer) As String
        Dim tb As DataTable
        Dim strTarget As String = ""
        Dim result As New StringBuilder
        Try
            If type = 0 Then
                Me.LinkCat = LinkCat
                tb = GetAll.Tables(0)
                For Each row As DataRow In tb.Rows
                    ' TargetType 0 and any unknown value open a new window (_blank), 1 uses _top,
                    ' and 2 adds no target attribute at all.
                    Select Case row("TargetType").ToString
                        Case "0"
                            strTarget = " target=""_blank"""
                        Case "1"
                            strTarget = " target=""_top"""
                        Case "2"
                            strTarget = ""
                        Case Else
                            strTarget = " target=""_blank"""
                    End Select
                    ' A row is listed only when its IsPrivate text is exactly "False", so True or
                    ' a null value hides the link. The name is HTML-encoded for both the title and
                    ' the text, while the address goes through Comments.CommenterLink instead.
                    If row("IsPrivate").ToString = "False" Then result.Append("<li><a href=""" & Comments.CommenterLink(row("LinkAddress").ToString) & """ title=""" & HttpUtility.HtmlEncode(row("LinkName").ToString) & """" & strTarget & ">" & HttpUtility.HtmlEncode(row("LinkName").ToString) & "</a></li>")
                Next
            End If
        Catch ex As Exception
        Finally
            tb = Nothing
        End Try
        Return result.ToString
    End Function
#End Region
#Region "Link - SetTempLinkCat"
    Public Sub SetTempLinkCat(ByVal type As Integer)
        lnkPrv.SetTempLinkCat(Me, type)
    End Sub
#End Region
#Region "Link - RemoveTempLinkCat"
    Public Sub RemoveTempLinkCat()
        lnkPrv.RemoveTempLinkCat(Me)
    End Sub
#End Region
#Region "Link - ReadTopLink"
    ''' <summary>
    ''' Returns the link HTML that LinkCat.WriteLinkCat with type 5 saves to this same file under
    ''' Configs.FolderSaveData, or an empty string if the file is missing or cannot be read.
    ''' </summary>
    Public Function ReadTopLink() As String
        Dim result As String = ""
        Try
            Dim read As New StreamReader(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Link.htm", System.Text.Encoding.UTF8)
            result = read.ReadToEnd
            read.Close()
        Catch ex As Exception
        End Try
        Return result
    End Function
#End Region
End Class

End Namespace
