Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Xml
Imports FenlaRen.Core.DAL

Namespace BLL
Public Class Pages
    Public util As New FenlaRen.Core.Utilities.Common
#Region "Variables"
    ''' <summary>
    ''' Every data method below passes this whole instance to the provider, which reads and fills
    ''' the properties directly.
    ''' </summary>
    Public PagePrv As New PageProvider()
    Private _PageID As String
    Private _PageTitle As String
    Private _PageTitleNone As String
    Private _Status As Boolean
    Private _CommentsEnabled As Boolean
    Private _ViewCount As Integer
    Private _CreatedDate As DateTime
    Private _ReleaseDate As DateTime
    Private _PagePath As String
    Private _PostBy As Integer
    Private _Parent As Integer
    Private _PostVisible As Integer
    Private _PagePassword As String
    Private _Body As String
    ''' <summary>
    ''' Set only from the XML file by ReadXmlById. The database loaders here leave it unchanged.
    ''' </summary>
    Private _TotalComment As Integer

    Public Property TotalComment() As Integer
        Get
            Return _TotalComment
        End Get
        Set(ByVal value As Integer)
            _TotalComment = value
        End Set
    End Property
    Public Property Body() As String
        Get
            Return _Body
        End Get
        Set(ByVal Value As String)
            _Body = Value
        End Set
    End Property
    Public Property PageID() As String
        Get
            Return _PageID
        End Get
        Set(ByVal Value As String)
            _PageID = Value
        End Set
    End Property
    Public Property PageTitle() As String
        Get
            Return _PageTitle
        End Get
        Set(ByVal Value As String)
            _PageTitle = Value
        End Set
    End Property
    Public Property PageTitleNone() As String
        Get
            Return _PageTitleNone
        End Get
        Set(ByVal Value As String)
            _PageTitleNone = Value
        End Set
    End Property
    Public Property Status() As Boolean
        Get
            Return _Status
        End Get
        Set(ByVal Value As Boolean)
            _Status = Value
        End Set
    End Property
    Public Property CommentsEnabled() As Boolean
        Get
            Return _CommentsEnabled
        End Get
        Set(ByVal Value As Boolean)
            _CommentsEnabled = Value
        End Set
    End Property
    Public Property ViewCount() As Integer
        Get
            Return _ViewCount
        End Get
        Set(ByVal Value As Integer)
            _ViewCount = Value
        End Set
    End Property
    Public Property CreatedDate() As DateTime
        Get
            Return _CreatedDate
        End Get
        Set(ByVal Value As DateTime)
            _CreatedDate = Value
        End Set
    End Property
    Public Property ReleaseDate() As DateTime
        Get
            Return _ReleaseDate
        End Get
        Set(ByVal Value As DateTime)
            _ReleaseDate = Value
        End Set
    End Property
    Public Property PagePath() As String
        Get
            Return _PagePath
        End Get
        Set(ByVal Value As String)
            _PagePath = Value
        End Set
    End Property
    Public Property PostBy() As Integer
        Get
            Return _PostBy
        End Get
        Set(ByVal Value As Integer)
            _PostBy = Value
        End Set
    End Property
    Public Property Parent() As Integer
        Get
            Return _Parent
        End Get
        Set(ByVal Value As Integer)
            _Parent = Value
        End Set
    End Property
    Public Property PostVisible() As Integer
        Get
            Return _PostVisible
        End Get
        Set(ByVal Value As Integer)
            _PostVisible = Value
        End Set
    End Property
    Public Property PagePassword() As String
        Get
            Return _PagePassword
        End Get
        Set(ByVal Value As String)
            _PagePassword = Value
        End Set
    End Property
#End Region
#Region "Constructor"
    Public Sub New()
        PagePrv = New PageProvider
    End Sub
#End Region
#Region "Page - Create"
    Public Sub Create()
        PagePrv.Create(Me)
    End Sub
#End Region
#Region "Page - Update"
    Public Sub Update()
        PagePrv.Update(Me)
    End Sub
#End Region
#Region "Page - Delete"
    Public Sub Delete()
        PagePrv.Delete(Me)
    End Sub
#End Region
#Region "Page - UpdateArticlePath - String"
    Public Sub UpdateArticlePath()
        PagePrv.UpdateArticlePath(Me)
    End Sub
#End Region
#Region "Page - UpdateViewCount - String"
    Public Sub UpdateViewCount()
        PagePrv.UpdateViewCount(Me)
    End Sub
#End Region
#Region "Page - GetAll - OUT"
    Public Function GetAll() As DataSet
        Return PagePrv.GetAll
    End Function
#End Region
#Region "Page - GetByEdit - String"
    ''' <summary>
    ''' Loads the page row for this instance, then reads the body from
    ''' ListFile/year/month/day/PageID.xml, the layout WriteXMLByID creates. Without a row nothing
    ''' changes, and without the file Body keeps its old value. Any exception is swallowed, leaving
    ''' fields set before it in place.
    ''' </summary>
    Public Sub GetByEdit()
        Try
            Using reader As SqlDataReader = PagePrv.GetByEdit(Me)
                If reader.Read Then
                    Me.PageID = reader("PageID").ToString
                    Me.PageTitle = reader("PageTitle").ToString
                    Me.PageTitleNone = reader("PageTitleNone").ToString
                    ' Status comes from an integer column through util.ConvertIntToBool, while
                    ' CommentsEnabled must already read as True or False for Boolean.Parse.
                    Me.Status = util.ConvertIntToBool(Integer.Parse(reader("Status").ToString))
                    Me.CommentsEnabled = Boolean.Parse(reader("CommentsEnabled").ToString)
                    Me.ViewCount = Integer.Parse(reader("ViewCount").ToString)
                    Me.CreatedDate = DateTime.Parse(reader("CreatedDate").ToString)
                    Me.ReleaseDate = DateTime.Parse(reader("ReleaseDate").ToString)
                    Me.PagePath = reader("PagePath").ToString
                    Me.PostVisible = Integer.Parse(reader("PostVisible").ToString)
                    Me.PagePassword = reader("PagePassword").ToString
                    ' Year, Month and Day give unpadded numbers, so day 5 of month 3 maps to
                    ' .../3/5/ and not .../03/05/. This matches the Integer.ToString parts
                    ' WriteXMLByID uses.
                    Dim xmlPath As String = Configs.PageFile & "ListFile/" & Year(Me.CreatedDate).ToString & "/" & Month(Me.CreatedDate).ToString & "/" & Day(Me.CreatedDate).ToString & "/" & Me.PageID & ".xml"
                    If File.Exists(xmlPath) Then
                        Dim doc As New XmlDocument
                        ' With no resolver, Load does not fetch external DTDs or entities the file
                        ' refers to.
                        doc.XmlResolver = Nothing
                        doc.Load(xmlPath)
                        Dim nodeList As XmlNodeList = doc.SelectNodes("Pages/Page")
                        Dim node As XmlNode
                        ' Only the first Pages/Page element is read. If there is none, Item(0) is
                        ' Nothing and the resulting exception is swallowed by the Catch.
                        node = nodeList.Item(0).SelectSingleNode("Body")
                        ' InnerText undoes the XML escaping but not the HtmlEncode applied by
                        ' WriteXMLByID, so Body holds HTML-encoded text, for example "&lt;p&gt;"
                        ' where the original had "<p>".
                        Me.Body = node.InnerText
                    End If
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "Page - GetAfterIns - String"
    ''' <summary>
    ''' Fills the same properties as GetByEdit from the provider's GetAfterIns row, but never
    ''' touches Body or the XML file.
    ''' </summary>
    Public Sub GetAfterIns()
        Try
            Using reader As SqlDataReader = PagePrv.GetAfterIns(Me)
                If reader.Read Then
                    Me.PageID = reader("PageID").ToString
                    Me.PageTitle = reader("PageTitle").ToString
                    Me.PageTitleNone = reader("PageTitleNone").ToString
                    Me.Status = util.ConvertIntToBool(Integer.Parse(reader("Status").ToString))
                    Me.CommentsEnabled = Boolean.Parse(reader("CommentsEnabled").ToString)
                    Me.ViewCount = Integer.Parse(reader("ViewCount").ToString)
                    Me.CreatedDate = DateTime.Parse(reader("CreatedDate").ToString)
                    Me.ReleaseDate = DateTime.Parse(reader("ReleaseDate").ToString)
                    Me.PagePath = reader("PagePath").ToString
                    Me.PostVisible = Integer.Parse(reader("PostVisible").ToString)
                    Me.PagePassword = reader("PagePassword").ToString
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "Page - WriteTop10Last"
    ''' <summary>
    ''' Rebuilds the saved Pages box that ReadTop10Last returns. It writes one list item per row
    ''' from GetTop10Last, with the path and title HTML-encoded, over the previous file. Failures
    ''' are swallowed and nothing is reported to the caller.
    ''' </summary>
    Public Sub WriteTop10Last()
        Dim stb As New StringBuilder()
        Try
            stb.Append("<div class=""otherBox fl""><h3>Pages</h3><div class=""hr fl"">&nbsp;</div><div class=""content-box""><ul>")
            Dim reader As SqlDataReader = PagePrv.GetTop10Last
            While reader.Read
                stb.Append("<li><a href=""" & HttpUtility.HtmlEncode(reader("PagePath").ToString) & """ title=""" & HttpUtility.HtmlEncode(reader("PageTitle").ToString) & """>" & HttpUtility.HtmlEncode(reader("PageTitle").ToString) & "</a></li>")
            End While
            reader.Close()
            stb.Append("</ul></div></div>")
            Dim write As New StreamWriter(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_PageTop10Last.htm", False, System.Text.Encoding.UTF8)
            write.Write(stb.ToString)
            write.Flush()
            write.Close()
        Catch ex As Exception
        Finally
            stb = Nothing
        End Try
    End Sub
#End Region
#Region "Page - ReadXmlById"
    ''' <summary>
    ''' Fills this instance from the XML file for the given date parts and ID. The path must resolve
    ''' inside Configs.PageFile &amp; "ListFile/"; otherwise, or when the file is absent, nothing
    ''' changes.
    ''' </summary>
    Public Sub ReadXmlById(ByVal dYear As String, ByVal dMonth As String, ByVal dDay As String, ByVal PageID As String)
        Try
            ' Days "01" to "09" lose the leading zero to match the unpadded folders WriteXMLByID
            ' creates, so "07" reads folder 7. Other values such as "10" or "7" pass unchanged,
            ' and the month is used exactly as given.
            Select Case dDay
                Case "01"
                    dDay = "1"
                Case "02"
                    dDay = "2"
                Case "03"
                    dDay = "3"
                Case "04"
                    dDay = "4"
                Case "05"
                    dDay = "5"
                Case "06"
                    dDay = "6"
                Case "07"
                    dDay = "7"
                Case "08"
                    dDay = "8"
                Case "09"
                    dDay = "9"
            End Select
            Dim xmlPath As String = Configs.PageFile & "ListFile/" & dYear & "/" & dMonth & "/" & dDay & "/" & PageID & ".xml"
            ' IsUnderFolder runs before File.Exists, so an ID or date part containing ".." that
            ' resolves outside ListFile is refused before any disk access.
            If IsUnderFolder(Configs.PageFile & "ListFile/", xmlPath) AndAlso File.Exists(xmlPath) Then
                Dim doc As New XmlDocument
                doc.XmlResolver = Nothing
                doc.Load(xmlPath)
                Dim nodeList As XmlNodeList = doc.SelectNodes("Pages/Page")
                Dim node As XmlNode
                node = nodeList.Item(0).SelectSingleNode("PageID")
                Me.PageID = node.InnerText
                node = nodeList.Item(0).SelectSingleNode("PageTitle")
                Me.PageTitle = node.InnerText
                node = nodeList.Item(0).SelectSingleNode("Body")
                Me.Body = node.InnerText
                ' Element names follow WriteXMLByID, including CommentEnabled, ArticlePassword,
                ' ArticlePath and Approved, which differ from the property names.
                node = nodeList.Item(0).SelectSingleNode("CommentEnabled")
                Me.CommentsEnabled = Boolean.Parse(node.InnerText)
                node = nodeList.Item(0).SelectSingleNode("ViewCount")
                Me.ViewCount = Integer.Parse(node.InnerText)
                node = nodeList.Item(0).SelectSingleNode("ReleaseDate")
                ' The text was written with DateTime.ToString, so parsing depends on running under
                ' the same culture that wrote it.
                Me.ReleaseDate = DateTime.Parse(node.InnerText)
                node = nodeList.Item(0).SelectSingleNode("TotalComment")
                Me.TotalComment = Integer.Parse(node.InnerText)
                node = nodeList.Item(0).SelectSingleNode("ArticlePassword")
                Me.PagePassword = node.InnerText
                node = nodeList.Item(0).SelectSingleNode("PostVisible")
                ' The text is converted implicitly to Integer. A non-numeric value throws, and
                ' PagePath and Status are then left unset.
                Me.PostVisible = node.InnerText
                node = nodeList.Item(0).SelectSingleNode("ArticlePath")
                Me.PagePath = node.InnerText
                node = nodeList.Item(0).SelectSingleNode("Approved")
                Me.Status = Boolean.Parse(node.InnerText)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "Page - ReadTop10Last"
    ''' <summary>
    ''' Returns the HTML last saved by WriteTop10Last, or an empty string if the file is missing or
    ''' unreadable.
    ''' </summary>
    Public Function ReadTop10Last() As String
        Dim result As String = ""
        Try
            Dim read As New StreamReader(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_PageTop10Last.htm", System.Text.Encoding.UTF8)
            result = read.ReadToEnd
            read.Close()
        Catch ex As Exception
        End Try
        Return result
    End Function
#End Region
#Region "Page - WriteXMLByID"
    ''' <summary>
    ''' Writes this page's fields to ListFile/year/month/day/ID.xml, creating the folders first. The
    ''' Body argument, not the Body property, is stored after HtmlEncode. Other values use ToString,
    ''' so booleans become "True" or "False", which ReadXmlById parses back.
    ''' </summary>
    Public Sub WriteXMLByID(ByVal ID As String, ByVal day As Integer, ByVal month As Integer, ByVal year As Integer, ByVal Body As String)
        Try
            Dim path As String = ""
            ' Folders use unpadded numbers, so day 5 becomes "5". This is why ReadXmlById strips
            ' leading zeros from the day.
            If Not Directory.Exists(Configs.PageFile & "ListFile/" & year.ToString & "/" & month.ToString & "/" & day.ToString & "/") Then
                Directory.CreateDirectory(Configs.PageFile & "ListFile/" & year.ToString & "/" & month.ToString & "/" & day.ToString & "/")
            End If
            path = Configs.PageFile & "ListFile/" & year.ToString & "/" & month.ToString & "/" & day.ToString & "/" & ID & ".xml"
            ' An ID that resolves outside ListFile makes the method return without writing the
            ' file.
            If Not IsUnderFolder(Configs.PageFile & "ListFile/", path) Then Return
            ' The XmlTextWriter creates or overwrites the file in UTF-8.
            Dim xmlWriter As New XmlTextWriter(path, System.Text.Encoding.UTF8)
            xmlWriter.WriteStartDocument()
            xmlWriter.WriteStartElement("Pages")
            xmlWriter.WriteStartElement("Page", Nothing)
            xmlWriter.WriteElementString("PageID", Me.PageID)
            xmlWriter.WriteElementString("PageTitle", Me.PageTitle)
            xmlWriter.WriteElementString("Body", HttpContext.Current.Server.HtmlEncode(Body))
            xmlWriter.WriteElementString("CommentEnabled", Me.CommentsEnabled.ToString)
            xmlWriter.WriteElementString("ViewCount", Me.ViewCount.ToString)
            xmlWriter.WriteElementString("ReleaseDate", Me.ReleaseDate.ToString)
            xmlWriter.WriteElementString("TotalComment", Me.TotalComment.ToString)
            xmlWriter.WriteElementString("ArticlePassword", Me.PagePassword)
            xmlWriter.WriteElementString("PostVisible", Me.PostVisible.ToString)
            xmlWriter.WriteElementString("ArticlePath", Me.PagePath)
            xmlWriter.WriteElementString("Approved", Me.Status.ToString)
            xmlWriter.WriteEndElement()
            xmlWriter.WriteEndElement()
            xmlWriter.Formatting = Formatting.Indented
            xmlWriter.Flush()
            xmlWriter.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Resolves both paths to absolute form and checks, ignoring case, that the candidate starts
    ''' with the base folder plus a trailing separator. The separator stops a sibling such as
    ''' ListFile2 from matching ListFile. A candidate of ListFile/../x.xml resolves to the parent
    ''' folder and returns False.
    ''' </summary>
    Private Function IsUnderFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim root As String = System.IO.Path.GetFullPath(baseFolder)
        If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then root &= System.IO.Path.DirectorySeparatorChar
        Dim full As String = System.IO.Path.GetFullPath(candidate)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
End Namespace
