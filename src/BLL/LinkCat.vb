Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports FenlaRen.Core.DAL

Namespace BLL
Public Class LinkCat
    Public util As New FenlaRen.Core.Utilities.Common
#Region "Variables"
    ''' <summary>
    ''' One Link is kept for the life of this object. WriteLinkCat type 5 reuses it for every
    ''' category, and each GetByCat call overwrites its LinkCat.
    ''' </summary>
    Private lnk As Link = New Link
    Public lnkPrv As LinkCatProvider
    Private _CatID As Integer
    Private _CatName As String
    Private _Description As String
    Private _TotalLink As Integer
    Public Property CatID() As Integer
        Get
            Return _CatID
        End Get
        Set(ByVal Value As Integer)
            _CatID = Value
        End Set
    End Property
    Public Property CatName() As String
        Get
            Return _CatName
        End Get
        Set(ByVal Value As String)
            _CatName = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property
    Public Property TotalLink() As Integer
        Get
            Return _TotalLink
        End Get
        Set(ByVal Value As Integer)
            _TotalLink = Value
        End Set
    End Property
#End Region
#Region "Constructor"
    Public Sub New()
        lnkPrv = New LinkCatProvider
    End Sub
#End Region
#Region "LinkCat - Create"
    Public Sub Create()
        lnkPrv.Create(Me)
    End Sub
#End Region
#Region "LinkCat - Update"
    Public Sub Update()
        lnkPrv.Update(Me)
    End Sub
#End Region
#Region "LinkCat - GetByID - String"
    Public Sub GetByID()
        Try
            Dim reader As SqlDataReader = lnkPrv.GetByID(Me)
            If reader.Read Then
                Me.CatID = Integer.Parse(reader("CatID").ToString)
                Me.CatName = reader("CatName").ToString
                Me.Description = reader("Description").ToString
            End If
            reader.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "LinkCat - Delete"
    Public Sub Delete()
        lnkPrv.Delete(Me)
    End Sub
#End Region
#Region "LinkCat - GetByName - string"
    Function GetByName() As DataSet
        Return lnkPrv.GetByName(Me)
    End Function
#End Region
#Region "LinkCat - GetAll - Out"
    Function GetAll() As DataSet
        Return lnkPrv.GetAll
    End Function
#End Region
#Region "LinkCat - WriteLinkCat"
    ''' <summary>
    ''' Renders all categories in a form chosen by type: 0 or 3 gives a checkbox list, 4 gives a
    ''' select box, and 5 gives per-category link boxes saved to a file. Any other type still walks
    ''' the rows but returns an empty string. On an exception the partly built text is returned, so
    ''' for type 5 only the exact result "OK" means the file was written.
    ''' </summary>
    Public Function WriteLinkCat(ByVal type As Integer, Optional ByVal SelectedID As String = "") As String
        Dim stb As New StringBuilder
        Dim tb As DataTable
        Try
            If type = 0 Or type = 3 Then
                stb.Append("<div class=""divCategory"">")
            ElseIf type = 4 Then
                stb.Append("<select name=""cboCategory"">")
                ' Value 0 is the catch-all entry placed before the real categories.
                stb.Append("<option value=""0"">View all categories</option>")
            End If
            tb = Me.GetAll.Tables(0)
            For Each row As DataRow In tb.Rows
                If type = 0 Or type = 3 Then
                    ' The CatID goes into both the id and the value, so the script added below can
                    ' find each box by "cboCategory" plus the ID.
                    stb.Append("<span class=""cboCatItem""><label><input type=""checkbox"" style=""width:1%;"" id=""cboCategory" & row("CatID").ToString & """ name=""cboCategory"" value=""" & row("CatID").ToString & """ />" & HttpUtility.HtmlEncode(row("CatName").ToString) & "</label></span>")
                ElseIf type = 4 Then
                    stb.Append("<option value=""" & row("CatID").ToString & """>" & HttpUtility.HtmlEncode(row("CatName").ToString) & "</option>")
                ElseIf type = 5 Then
                    ' Categories whose TotalLink is zero are skipped, so the saved file has no
                    ' empty boxes.
                    If Integer.Parse(row("TotalLink").ToString) > 0 Then
                        stb.Append("<div class=""otherBox fl""><h3>" & HttpUtility.HtmlEncode(row("CatName").ToString) & "</h3><div class=""hr fl"">&nbsp;</div><div class=""content-box""><ul>")
                        stb.Append(lnk.GetByCat(0, Integer.Parse(row("CatID").ToString)))
                        stb.Append("</ul></div></div>")
                    End If
                End If
            Next
            If type = 0 Or type = 3 Then
                stb.Append("</div>")
                ' With no selection the script block is left out entirely.
                If SelectedID = "" Then Return stb.ToString
                stb.Append("<script language=""javascript"" type=""text/javascript"">")
                ' Each non-empty ID becomes one gmobj call that ticks the matching checkbox. For
                ' "2,,5" the empty middle item is skipped, and boxes 2 and 5 are checked.
                For Each code As String In System.Text.RegularExpressions.Regex.Split(SelectedID, ",")
                    If Not code = "" Then stb.Append("gmobj(""cboCategory" & code & """).checked = true;")
                Next
                stb.Append("</script>")
            ElseIf type = 4 Then
                stb.Append("</select>")
            ElseIf type = 5 Then
                ' Overwrites, in UTF-8, the file that Link.ReadTopLink reads back. The builder's
                ' HTML is then replaced by "OK" as the return value.
                Dim write As New StreamWriter(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Link.htm", False, System.Text.Encoding.UTF8)
                write.Write(stb.ToString)
                write.Flush()
                write.Close()
                stb.Remove(0, stb.Length)
                stb.Append("OK")
            End If
        Catch ex As Exception
        Finally
            tb = Nothing
        End Try
        Return stb.ToString
    End Function
#End Region
End Class
End Namespace
