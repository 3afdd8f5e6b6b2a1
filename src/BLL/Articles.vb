Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Data.SqlClient

Namespace BLL

    ''' <summary>
    ''' Holds one article's fields as properties and hands itself (Me) to DAL.ArticleProvider for
    ''' storage and queries, so callers set properties such as ArticlesId or CategoryId before
    ''' calling a method. The Create, Get and Read methods copy database rows or XML files back into
    ''' those same properties. Other methods build HTML fragments and RSS files and cache them on
    ''' disk. The matching Read methods return those cached files.
    ''' </summary>
    Public Class Articles

        Private _isTopPage As Boolean
        Public Property IsTopPage() As Boolean
            Get
                Return _isTopPage
            End Get
            Set(ByVal value As Boolean)
                _isTopPage = value
            End Set
        End Property

        Private _userID As Integer
        Public Property UserID() As Integer
            Get
                Return _userID
            End Get
            Set(ByVal value As Integer)
                _userID = value
            End Set
        End Property

        Private _articlePath As String
        Public Property ArticlePath() As String
            Get
                Return _articlePath
            End Get
            Set(ByVal value As String)
                _articlePath = value
            End Set
        End Property

        Private _articlesID As Integer
        Public Property ArticlesId() As Integer
            Get
                Return _articlesID
            End Get
            Set(ByVal value As Integer)
                _articlesID = value
            End Set
        End Property

        Private _title As String
        Public Property Title() As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                _title = value
            End Set
        End Property

        Private _abstract As String
        Public Property Abstract() As String
            Get
                Return _abstract
            End Get
            Set(ByVal value As String)
                _abstract = value
            End Set
        End Property

        Private _approved As Boolean
        Public Property Approved() As Boolean
            Get
                Return _approved
            End Get
            Set(ByVal value As Boolean)
                _approved = value
            End Set
        End Property

        Private _commentEnabled As Boolean
        Public Property CommentEnabled() As Boolean
            Get
                Return _commentEnabled
            End Get
            Set(ByVal value As Boolean)
                _commentEnabled = value
            End Set
        End Property

        Private _viewCount As Integer
        Public Property ViewCount() As Integer
            Get
                Return _viewCount
            End Get
            Set(ByVal value As Integer)
                _viewCount = value
            End Set
        End Property

        Private _votes As Double
        Public Property Votes() As Double
            Get
                Return _votes
            End Get
            Set(ByVal value As Double)
                _votes = value
            End Set
        End Property

        Private _totalRating As Integer
        Public Property TotalRating() As Integer
            Get
                Return _totalRating
            End Get
            Set(ByVal value As Integer)
                _totalRating = value
            End Set
        End Property

        Private _totalComment As Integer
        Public Property TotalComment() As Integer
            Get
                Return _totalComment
            End Get
            Set(ByVal value As Integer)
                _totalComment = value
            End Set
        End Property

        Private _categoryId As Integer
        Public Property CategoryId() As Integer
            Get
                Return _categoryId
            End Get
            Set(ByVal value As Integer)
                _categoryId = value
            End Set
        End Property

        Private _childCatId As Integer
        Public Property ChildCatId() As Integer
            Get
                Return _childCatId
            End Get
            Set(ByVal value As Integer)
                _childCatId = value
            End Set
        End Property

        Private _createdDate As Date
        Public Property CreatedDate() As Date
            Get
                Return _createdDate
            End Get
            Set(ByVal value As Date)
                _createdDate = value
            End Set
        End Property

        Private _expireDate As Date
        Public Property ExpireDate() As Date
            Get
                Return _expireDate
            End Get
            Set(ByVal value As Date)
                _expireDate = value
            End Set
        End Property

        Private _releaseDate As Date
        Public Property ReleaseDate() As Date
            Get
                Return _releaseDate
            End Get
            Set(ByVal value As Date)
                _releaseDate = value
            End Set
        End Property

        Private _imagePath As String
        Public Property ImagePath() As String
            Get
                Return _imagePath
            End Get
            Set(ByVal value As String)
                _imagePath = value
            End Set
        End Property

        Private _fromDate As Date
        Public Property FromDate() As Date
            Get
                Return _fromDate
            End Get
            Set(ByVal value As Date)
                _fromDate = value
            End Set
        End Property

        Private _toDate As Date
        Public Property ToDate() As Date
            Get
                Return _toDate
            End Get
            Set(ByVal value As Date)
                _toDate = value
            End Set
        End Property

        Private _catName As String
        Public Property CatName() As String
            Get
                Return _catName
            End Get
            Set(ByVal value As String)
                _catName = value
            End Set
        End Property

        Private _parentCat As Integer
        Public Property ParentCat() As Integer
            Get
                Return _parentCat
            End Get
            Set(ByVal value As Integer)
                _parentCat = value
            End Set
        End Property

        Private _parentName As String
        Public Property ParentName() As String
            Get
                Return _parentName
            End Get
            Set(ByVal value As String)
                _parentName = value
            End Set
        End Property

        Private _isMedia As Boolean
        Public Property IsMedia() As Boolean
            Get
                Return _isMedia
            End Get
            Set(ByVal value As Boolean)
                _isMedia = value
            End Set
        End Property

        Private _isPicture As Boolean
        Public Property IsPicture() As Boolean
            Get
                Return _isPicture
            End Get
            Set(ByVal value As Boolean)
                _isPicture = value
            End Set
        End Property

        Private _titleNone As String
        Public Property TitleNone() As String
            Get
                Return _titleNone
            End Get
            Set(ByVal value As String)
                _titleNone = value
            End Set
        End Property

        Private _articlePassword As String
        Public Property ArticlePassword() As String
            Get
                Return _articlePassword
            End Get
            Set(ByVal value As String)
                _articlePassword = value
            End Set
        End Property
        Private _body As String
        Public Property Body() As String
            Get
                Return _body
            End Get
            Set(ByVal value As String)
                _body = value
            End Set
        End Property
        ''' <summary>
        ''' The backing field is an Integer while the property is typed String, so the setter
        ''' converts its text to a number and the getter returns the number as text. Any value
        ''' assigned, such as the PostVisible column or the XML element, must therefore be numeric
        ''' text.
        ''' </summary>
        Private _postVisible As Integer
        Public Property PostVisible() As String
            Get
                Return _postVisible
            End Get
            Set(ByVal value As String)
                _postVisible = value
            End Set
        End Property
        Private _tagID As Integer
        Public Property TagID() As Integer
            Get
                Return _tagID
            End Get
            Set(ByVal value As Integer)
                _tagID = value
            End Set
        End Property
        Private _vByDate As Date
        Public Property VByDate() As Date
            Get
                Return _vByDate
            End Get
            Set(ByVal value As Date)
                _vByDate = value
            End Set
        End Property

        Private _catNameNone As String

        Public Property CatNameNone() As String
            Get
                Return _catNameNone
            End Get
            Set(ByVal value As String)
                _catNameNone = value
            End Set
        End Property
        Private _isVote As Boolean
        Public Property IsVote() As Boolean
            Get
                Return _isVote
            End Get
            Set(ByVal value As Boolean)
                _isVote = value
            End Set
        End Property

        ''' <summary>
        ''' Set from the ArrayCatID element of the XML body file and written back through
        ''' WriteXmlbyId's parameter; this class never splits it.
        ''' </summary>
        Private _arrayCatID As String
        Public Property ArrayCatID() As String
            Get
                Return _arrayCatID
            End Get
            Set(ByVal value As String)
                _arrayCatID = value
            End Set
        End Property

        Private _price As String
        Public Property Price() As String
            Get
                Return _price
            End Get
            Set(ByVal value As String)
                _price = value
            End Set
        End Property

        ''' <summary>
        ''' Used for RFC 822 dates and for turning a category name into an ASCII file name in
        ''' WriteRss.
        ''' </summary>
        Public Util As New FenlaRen.Core.Utilities.Common
        ''' <summary>
        ''' GetTopStory sets this instance's ArticleID for each row so that T.GetTag returns that
        ''' row's tags.
        ''' </summary>
        Public T As New BLL.Tags
        ''' <summary>
        ''' Every data method passes Me to this provider, and WriteRss also stores its open reader
        ''' in the provider's sqlDbRead field, so one instance should not run two of those methods
        ''' at the same time.
        ''' </summary>
        Public ArticlePrv As New DAL.ArticleProvider

        ''' <summary>
        ''' The provider both stores the article and returns a reader over the stored row. Reading
        ''' it back fills in values the database assigned, such as ArticlesId and CreatedDate, so
        ''' callers can use them right after Create.
        ''' </summary>
        Public Sub Create()
            Dim p As SqlDataReader = ArticlePrv.Create(Me)
            ' If no row comes back, every property keeps the value it had before the call. Each
            ' Parse works on ToString of the column, so a NULL column becomes empty text and makes
            ' Integer, Boolean or Date parsing throw.
            If (p.Read()) Then
                Me.ArticlesId = Integer.Parse(p("ArticlesID").ToString)
                Me.IsMedia = Boolean.Parse(p("IsMedia").ToString)
                Me.IsPicture = Boolean.Parse(p("IsPicture").ToString)
                Me.Title = p("Title").ToString()
                ' Abstract is kept HTML-decoded in memory; for example, a stored "&lt;p&gt;" comes
                ' back as "<p>".
                Me.Abstract = HttpContext.Current.Server.HtmlDecode(p("Abstract").ToString())
                Me.CommentEnabled = Boolean.Parse(p("CommentsEnabled").ToString())
                Me.ViewCount = Integer.Parse(p("ViewCount").ToString())
                Me.ReleaseDate = Date.Parse(p("ReleaseDate").ToString())
                Me.CreatedDate = Date.Parse(p("CreatedDate").ToString())
                Me.TotalComment = Integer.Parse(p("TotalComment").ToString())
                Me.ArticlePassword = p("ArticlePassword").ToString()
                Me.PostVisible = p("PostVisible").ToString()
                Me.ArticlePath = p("ArticlePath").ToString()
                Me.Approved = Boolean.Parse(p("Approved").ToString())
                Me.ImagePath = p("ImagePath").ToString()
            End If
            ' Closes the reader only when no exception occurred above; a parse failure leaves it
            ' to the provider or the garbage collector.
            p.Close()
        End Sub

        ''' <summary>
        ''' Same round-trip as Create through the provider's product path, but only copies back the
        ''' smaller set of columns a product row carries.
        ''' </summary>
        Public Sub CreateProduct()
            Dim p As SqlDataReader = ArticlePrv.CreateProduct(Me)
            If (p.Read()) Then
                Me.ArticlesId = Integer.Parse(p("ArticlesID").ToString)
                Me.Title = p("Title").ToString()
                Me.ViewCount = Integer.Parse(p("ViewCount").ToString())
                Me.ReleaseDate = Date.Parse(p("ReleaseDate").ToString())
                Me.CreatedDate = Date.Parse(p("CreatedDate").ToString())
                Me.PostVisible = p("PostVisible").ToString()
                Me.ArticlePath = p("ArticlePath").ToString()
                Me.ImagePath = p("ImagePath").ToString()
            End If
            p.Close()
        End Sub

        ''' <summary>
        ''' Writes whatever the properties currently hold, so a caller normally loads the article
        ''' with GetByEdit first, then changes fields.
        ''' </summary>
        Public Sub Update()
            ArticlePrv.Update(Me)
        End Sub

        ''' <summary>
        ''' Relies on ArticlesId and any other fields the provider reads from Me, not on a
        ''' parameter.
        ''' </summary>
        Public Sub Delete()
            ArticlePrv.Delete(Me)
        End Sub

        ''' <summary>
        ''' The integer t goes straight to the provider with this article; the class gives it no
        ''' meaning of its own.
        ''' </summary>
        Public Sub SetTempArticleCat(ByVal t As Integer)
            ArticlePrv.SetTempArticleCat(Me, t)
        End Sub

        Public Sub RemoveTempArticleCat()
            ArticlePrv.RemoveTempArticleCat(Me)
        End Sub

        Public Sub UpdateArticlePath()
            ArticlePrv.UpdateArticlePath(Me)
        End Sub

        Public Function GetAll() As DataSet
            Return ArticlePrv.GetAll(Me)
        End Function


        ''' <summary>
        ''' Returns an open reader that the caller must close. WriteRss expects its first result set
        ''' to hold the category name and its second to hold the article rows.
        ''' </summary>
        Public Function GetByCatInside() As SqlDataReader
            Return ArticlePrv.GetByCatInside(Me)
        End Function
        Public Function GetByCatInside2() As DataSet
            Return ArticlePrv.GetByCatInside2(Me)
        End Function

        Public Function GetByCat() As DataSet
            Return ArticlePrv.GetByCat(Me)
        End Function

        Public Function GetByTagInside() As DataSet
            Return ArticlePrv.GetByTagInside(Me)
        End Function

        Public Function GetArticle() As DataSet
            Return ArticlePrv.GetArticle()
        End Function

        Public Function Find(ByVal strKeyWord As String) As DataSet
            Return ArticlePrv.Find(strKeyWord)
        End Function

        ''' <summary>
        ''' Loads the fields a product edit form needs, then the body from the XML file that
        ''' WriteXmlbyId wrote for the same article.
        ''' </summary>
        Public Sub GetProEdit()
            Dim p As SqlDataReader = ArticlePrv.GetByEdit(Me)
            If p.Read() Then
                Me.ArticlesId = Integer.Parse(p("ArticlesID").ToString)
                Me.CreatedDate = Date.Parse(p("CreatedDate").ToString())
                Me.ImagePath = p("ImagePath").ToString()
                Me.ReleaseDate = Date.Parse(p("ReleaseDate").ToString())
                Me.Title = p("Title").ToString()
                Me.TitleNone = p("TitleNone").ToString()
                Me.ArticlePath = p("ArticlePath").ToString()
                Me.Price = p("Price").ToString()
                ' The path uses the creation date's parts with no zero padding, which matches the
                ' file name WriteXmlbyId builds from Integer.ToString. For example, article 42
                ' created on 5 March 2021 resolves to ArticleFile & "ListFile/2021/3/5/42.xml".
                Dim bodyPath As String = Configs.ArticleFile & "ListFile/" & CreatedDate.Year.ToString() & "/" & CreatedDate.Month.ToString & "/" & CreatedDate.Day.ToString & "/" & Me.ArticlesId.ToString & ".xml"
                If File.Exists(bodyPath) Then
                    Dim Xdoc As New XmlDocument
                    Dim NodeList As XmlNodeList
                    Dim Node As XmlNode
                    ' With no resolver, Load does not fetch external DTDs or entities that the
                    ' file refers to.
                    Xdoc.XmlResolver = Nothing
                    Xdoc.Load(bodyPath)
                    NodeList = Xdoc.SelectNodes("Articles/Article")
                    Node = NodeList.Item(0).SelectSingleNode("Body")
                    ' The file is expected to hold at least one Articles/Article node with a Body
                    ' child. Body keeps the HTML-encoded text WriteXmlbyId stored, because
                    ' InnerText undoes only the XML escaping. For example, "<b>" was saved as
                    ' "&lt;b&gt;" and comes back as "&lt;b&gt;", not as "<b>". If the file is
                    ' missing, Body keeps its previous value.
                    Me.Body = Node.InnerText
                End If
            End If
            p.Close()
        End Sub

        ''' <summary>
        ''' Loads every field the article edit form uses, including ExpireDate, IsTopPage and
        ''' IsVote, which Create and GetByID do not read, and then loads the body from the dated XML
        ''' file.
        ''' </summary>
        Public Sub GetByEdit()
            Dim p As SqlDataReader = ArticlePrv.GetByEdit(Me)
            If (p.Read()) Then
                Me.IsMedia = Boolean.Parse(p("IsMedia").ToString)
                Me.IsPicture = Boolean.Parse(p("IsPicture").ToString)
                Me.Approved = Boolean.Parse(p("Approved").ToString)
                Me.ArticlesId = Integer.Parse(p("ArticlesID").ToString)
                Me.Abstract = HttpContext.Current.Server.HtmlDecode(p("Abstract").ToString())
                Me.CommentEnabled = Boolean.Parse(p("CommentsEnabled").ToString())
                Me.CreatedDate = Date.Parse(p("CreatedDate").ToString())
                ' ExpireDate must not be NULL in the row, because Date.Parse of empty text throws.
                Me.ExpireDate = Date.Parse(p("ExpireDate").ToString())
                Me.ImagePath = p("ImagePath").ToString()
                Me.ReleaseDate = Date.Parse(p("ReleaseDate").ToString())
                Me.Title = p("Title").ToString()
                Me.TitleNone = p("TitleNone").ToString()
                Me.PostVisible = p("PostVisible").ToString()
                Me.ArticlePassword = p("ArticlePassword").ToString()
                Me.ArticlePath = p("ArticlePath").ToString()
                Me.IsTopPage = Boolean.Parse(p("IsTopPage").ToString())
                Me.IsVote = Boolean.Parse(p("IsVote").ToString())
                ' This is the same dated path and Body rule as in GetProEdit, so the stored
                ' CreatedDate must match the date WriteXmlbyId was given, or the file will not be
                ' found.
                Dim bodyPath As String = Configs.ArticleFile & "ListFile/" & CreatedDate.Year.ToString() & "/" & CreatedDate.Month.ToString & "/" & CreatedDate.Day.ToString & "/" & Me.ArticlesId.ToString & ".xml"
                If File.Exists(bodyPath) Then
                    Dim Xdoc As New XmlDocument
                    Dim NodeList As XmlNodeList
                    Dim Node As XmlNode
                    Xdoc.XmlResolver = Nothing
                    Xdoc.Load(bodyPath)
                    NodeList = Xdoc.SelectNodes("Articles/Article")
                    Node = NodeList.Item(0).SelectSingleNode("Body")
                    Me.Body = Node.InnerText
                End If
            End If
            p.Close()
        End Sub

        ''' <summary>
        ''' Loads the fields a reader-facing page needs, without the body file or ExpireDate;
        ''' leaving out CreatedDate means a later dated-path lookup would use whatever CreatedDate
        ''' already held.
        ''' </summary>
        Public Sub GetByID()
            Dim p As SqlDataReader = ArticlePrv.GetByID(Me)
            If (p.Read()) Then
                Me.ArticlesId = Integer.Parse(p("ArticlesID").ToString)
                Me.IsMedia = Boolean.Parse(p("IsMedia").ToString)
                Me.IsPicture = Boolean.Parse(p("IsPicture").ToString)
                Me.Title = p("Title").ToString()
                Me.ArticlePath = p("ArticlePath").ToString()
                Me.Abstract = HttpContext.Current.Server.HtmlDecode(p("Abstract").ToString())
                Me.CommentEnabled = Boolean.Parse(p("CommentsEnabled").ToString())
                Me.ViewCount = Integer.Parse(p("ViewCount").ToString())
                Me.ReleaseDate = Date.Parse(p("ReleaseDate").ToString())
                Me.TotalComment = Integer.Parse(p("TotalComment").ToString())
                Me.ImagePath = p("ImagePath").ToString()
                Me.ArticlePassword = p("ArticlePassword").ToString()
                Me.PostVisible = p("PostVisible").ToString()
            End If
            p.Close()
        End Sub

        Public Function GetOlder() As DataSet
            Return ArticlePrv.GetOlder(Me)
        End Function

        ''' <summary>
        ''' Builds a comma-terminated list of this article's categories. Mode 0 gives admin links,
        ''' mode 2 gives public links, mode 1 gives bare IDs, and any other mode gives an empty
        ''' string. Every entry ends with a comma, including the last one, so callers strip or keep
        ''' it themselves.
        ''' </summary>
        Public Function GetAllCat(ByVal t As Integer) As String
            Dim s As New StringBuilder
            Dim p As SqlDataReader = ArticlePrv.GetAllCat(Me)
            If p.HasRows Then
                While p.Read()
                    If t = 0 Then
                        ' The admin link lists articles by category. The Title column is written
                        ' as-is into the HTML.
                        s.Append("<a href=""ArticleUpdate.aspx?action=getByCat&CatID=").Append(p("CatID").ToString).Append(""">").Append(p("Title").ToString).Append("</a>,")
                    ElseIf t = 2 Then
                        ' The public URL puts CatID after "c", SubCat after "s", then the
                        ' TitleNone slug. For example, CatID 3, SubCat 7 and TitleNone "tin-tuc"
                        ' give "/c3s7/tin-tuc".
                        s.Append("<a href=""/c").Append(p("CatID").ToString).Append("s").Append(p("SubCat").ToString).Append("/").Append(p("TitleNone").ToString).Append(""" title=""").Append(p("Title").ToString).Append(""">").Append(p("Title").ToString).Append("</a>,")
                    ElseIf t = 1 Then
                        ' For example, categories 3 and 7 give "3,7,".
                        s.Append(p("CatID").ToString).Append(",")
                    End If
                End While
            End If
            p.Close()
            Return s.ToString
        End Function

        ''' <summary>
        ''' Only mode 0 emits anything: admin links filtered by tag, each followed by a comma. Mode
        ''' 1 and every other mode still run the query but return an empty string.
        ''' </summary>
        Public Function GetAllTag(ByVal t As Integer) As String
            Dim s As New StringBuilder
            Dim p As SqlDataReader = ArticlePrv.GetAllTag(Me)
            If p.HasRows Then
                While p.Read()
                    If t = 0 Then
                        s.Append("<a href=""ArticleUpdate.aspx?action=getByTag&TagID=").Append(p("TagID").ToString).Append(""">").Append(p("TagName").ToString).Append("</a>,")
                    ElseIf t = 1 Then
                        'Ignore
                    End If
                End While
            End If
            p.Close()
            Return s.ToString
        End Function

        Public Sub UpdateViewCount()
            ArticlePrv.UpdateViewCount(Me)
        End Sub

        ''' <summary>
        ''' Takes no article state; the provider call acts on its own.
        ''' </summary>
        Public Sub UpdateViewCountMonth()
            ArticlePrv.UpdateViewCountMonth()
        End Sub

        ''' <summary>
        ''' Renders the provider's latest-ten list as an HTML box and overwrites the cached file
        ''' that ReadTop10Last serves. Any exception is swallowed, so a failed run leaves the
        ''' previous file in place and the caller is not told.
        ''' </summary>
        Public Sub WriteTop10Last()
            Dim s As New StringBuilder
            Try
                s.Append("<div class=""otherBox fl""><h3>Bài mới nhất:</h3><div class=""hr fl"">&nbsp;</div><div class=""content-box""><ul>")
                Dim p As SqlDataReader = ArticlePrv.GetTop10Last()
                While p.Read()
                    ' ArticlePath is used directly as the href, so it is expected to be a
                    ' site-relative path.
                    s.Append("<li><a href=""" & p("ArticlePath").ToString & """ title=""" & p("Title").ToString & """>" & p("Title").ToString & "</a></li>")
                End While
                p.Close()
                s.Append("</ul></div></div>")
                ' Passing False truncates the file rather than appending, so each run replaces the
                ' whole fragment.
                Using writer As StreamWriter = New StreamWriter(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Top10Last.htm", False, System.Text.Encoding.UTF8)
                    writer.Write(s.ToString)
                    writer.Flush()
                    writer.Close()
                End Using
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Same as WriteTop10Last, but for the most-viewed list, and it feeds ReadTop10View.
        ''' </summary>
        Public Sub WriteTop10View()
            Dim s As New StringBuilder
            Try
                s.Append("<div class=""otherBox fl""><h3>Bài xem nhiều:</h3><div class=""hr fl"">&nbsp;</div><div class=""content-box""><ul>")
                Dim p As SqlDataReader = ArticlePrv.GetTop10View()
                While p.Read()
                    s.Append("<li><a href=""" & p("ArticlePath").ToString & """ title=""" & p("Title").ToString & """>" & p("Title").ToString & "</a></li>")
                End While
                p.Close()
                s.Append("</ul></div></div>")
                Using writer As StreamWriter = New StreamWriter(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Top10View.htm", False, System.Text.Encoding.UTF8)
                    writer.Write(s.ToString)
                    writer.Flush()
                    writer.Close()
                End Using
            Catch ex As Exception

            End Try
        End Sub


        ''' <summary>
        ''' Writes the archive sidebar, grouping month entries under a year heading. Unlike the
        ''' other writers it has no Try, so database, parse and file errors reach the caller.
        ''' </summary>
        Public Sub WriteArchive()
            Dim isFirst As Boolean = True
            Dim lastYear As String = ""
            Dim s As New StringBuilder
            s.Append("<div class=""otherBox fl""><h3>Lưu trữ</h3><div class=""hr fl"">&nbsp;</div><div class=""content-box archive""><ul>")
            Dim p As SqlDataReader = ArticlePrv.GetArchive()
            Dim month As String
            Dim year As String
            While p.Read()
                ' Name is expected to look like month, one separator character and a four-digit
                ' year. Padding with "00" and taking the last 7 characters lines the month up at
                ' the front. For example, "3/2021" becomes "003/2021", then "03/2021", which gives
                ' month "03" and year "2021". "12/2021" gives "12" and "2021".
                month = Left(Right("00" & p("Name").ToString, 7), 2)
                year = Right(Right("00" & p("Name").ToString, 7), 4)
                ' The first row always opens a year heading. After that, a heading appears only
                ' when the year differs from the previous row, so the provider must return rows
                ' grouped by year, or a year will show up more than once.
                If isFirst = True Then
                    s.Append("<li class=""isYear"">Năm ").Append(year).Append("</li>")
                ElseIf (Integer.Parse(year) <> Integer.Parse(lastYear)) Then
                    s.Append("<li class=""isYear"">Năm ").Append(year).Append("</li>")
                End If
                s.Append("<li>")
                ' The link follows the /year/month form, and the count comes from the row's value
                ' column.
                s.Append("     <a href=""/").Append(year).Append("/").Append(month).Append(""" title=""Xem bài viết trong thán ").Append(month).Append(" năm ").Append(year).Append(""">Tháng " & month & " (").Append(p("value").ToString).Append(" bài)</a>")
                s.Append("</li>")
                lastYear = year
                isFirst = False
            End While
            p.Close()
            s.Append("</ul></div></div>")
            ' The archive HTML is cached to disk here, and this class has no reader for it.
            Using writer As StreamWriter = New StreamWriter(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Archive.htm", False, System.Text.Encoding.UTF8)
                writer.Write(s.ToString)
                writer.Flush()
                writer.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Throws if WriteTop10View has never created the file, so the writer must run first.
        ''' </summary>
        Public Function ReadTop10View() As String
            Dim c As String
            Using reader As StreamReader = New StreamReader(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Top10View.htm", System.Text.Encoding.UTF8)
                c = reader.ReadToEnd()
            End Using
            Return c
        End Function

        ''' <summary>
        ''' Throws if WriteTop10Last has never created the file.
        ''' </summary>
        Public Function ReadTop10Last() As String
            Dim c As String
            Using reader As StreamReader = New StreamReader(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_Top10Last.htm", System.Text.Encoding.UTF8)
                c = reader.ReadToEnd()
            End Using
            Return c
        End Function

        ''' <summary>
        ''' Builds the home-page list of latest stories, with comment and view counts, icons, date,
        ''' author, categories and tags. Exceptions are swallowed, so the caller may receive a
        ''' partial fragment with unclosed divs, or an empty string.
        ''' </summary>
        Public Function GetTopStory() As String
            Dim s As New StringBuilder
            Dim icons As String
            Try
                Dim p As SqlDataReader = ArticlePrv.GetTopStory()
                s.Append("<div class=""content-post fl""><h2>Bài mới nhất:</h2><div class=""hr fl"">&nbsp;</div>")
                While p.Read()
                    icons = ""
                    ' Both IDs are set before GetAllCat(2) and T.GetTag run, because those calls
                    ' query by this article's ID and tag ID. Setting them later would attach the
                    ' previous row's categories and tags. After the loop, ArticlesId is left at
                    ' the last row's ID.
                    T.ArticleID = Integer.Parse(p("ArticlesID").ToString)
                    Me.ArticlesId = T.ArticleID
                    If Boolean.Parse(p("IsMedia").ToString) Then
                        icons = icons & "&nbsp;<img src=""/images/hasVideo.gif"" style=""padding:0 0px 5px 0;float:none;"" width=""15"" height=""9"" alt=""Video"" />"
                    End If
                    If Boolean.Parse(p("IsPicture").ToString) Then
                        icons = icons & "&nbsp;<img src=""/images/HasImage.gif"" style=""padding:0 0px 5px 0;float:none;"" width=""10"" height=""10"" alt=""Images"" />"
                    End If
                    s.Append("<div class=""post-detail fl"">")
                    s.Append("<div class=""post-detail-left fl"">")
                    s.Append("<div class=""post-detail-bg""><span class=""total-cm"">")
                    s.Append(p("TotalComment").ToString)
                    s.Append("</span><br />Comments<br />")
                    s.Append(p("ViewCount").ToString)
                    s.Append(" Views</div>")
                    s.Append("</div>")
                    s.Append("<div class=""post-detail-right fl""><h3>")
                    s.Append("<a href=""").Append(p("ArticlePath").ToString).Append(""" title=""").Append(p("Title").ToString).Append(""">").Append(p("Title").ToString).Append("</a>").Append(icons)
                    s.Append("</h3>")
                    s.Append("<div class=""post-desc"">")
                    s.Append(HttpContext.Current.Server.HtmlDecode(p("Abstract").ToString())).Append("...")
                    s.Append("</div>")
                    s.Append("<div class=""post-info"">")
                    ' The release time is shifted by Configs.TimeLine hours before formatting; for
                    ' example, with TimeLine 7, a stored 01:30 shows as 08:30.
                    s.Append("<a href=""").Append(p("ArticlePath").ToString).Append(""" title=""").Append(p("Title").ToString).Append(""">").Append(Format(Date.Parse(p("ReleaseDate").ToString).AddHours(Configs.TimeLine), "dd-MM-yyyy HH:mm tt"))
                    s.Append("</a> bởi <a href=""/Users/").Append(p("UserName").ToString).Append(""" title=""").Append(p("UserName").ToString).Append(""">").Append(p("UserName").ToString).Append("</a>")
                    ' Mode 2 of GetAllCat gives public category links for the current row's
                    ' ArticlesId.
                    s.Append(" mục ").Append(GetAllCat(2))
                    ' A length over 1 is taken to mean the article has tags. GetTag is called a
                    ' second time to build the output.
                    If (T.GetTag().Length > 1) Then s.Append("<br />Tags: ").Append(T.GetTag())
                    s.Append("</div>")
                    s.Append("</div>")
                    s.Append("</div><div class=""hr cut94 fl"">&nbsp;</div>")
                End While
                p.Close()
                s.Append("<div class=""post-footer2""><a href=""/blogs?Page=2").Append(""" title=""Xem tất cả bài viết ..."">Xem tất cả bài viết...</a></div>")
                s.Append("</div>")
            Catch ex As Exception

            End Try
            ' Whatever was built before any failure is returned.
            Return s.ToString
        End Function

        ''' <summary>
        ''' Caches GetTopStory's output for ReadTopStory. GetTopStory swallows its own errors, but
        ''' file errors here reach the caller.
        ''' </summary>
        Public Sub WriteTopStory()
            Using writer As StreamWriter = New StreamWriter(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_TopStory.htm", False, System.Text.Encoding.UTF8)
                writer.Write(GetTopStory)
            End Using
        End Sub

        ''' <summary>
        ''' Throws if WriteTopStory has never created the file.
        ''' </summary>
        Public Function ReadTopStory() As String
            Dim t As String
            Using reader As StreamReader = New StreamReader(Configs.FolderSaveData & "0afa541d68697b0b25e9b740ee9dab80_TopStory.htm", System.Text.Encoding.UTF8)
                t = reader.ReadToEnd()
            End Using
            Return t
        End Function

        ''' <summary>
        ''' Loads an article from its dated XML body file instead of the database. The day, month
        ''' and year strings must be unpadded, as WriteXmlbyId writes them; "05" would not find a
        ''' folder named "5". If the file is missing, nothing changes.
        ''' </summary>
        Public Sub ReadXmlbyId(ByVal id As String, ByVal day As String, ByVal month As String, ByVal year As String)
            Dim bodyPath As String = Configs.ArticleFile & "ListFile/" & year & "/" & month & "/" & day & "/" & id & ".xml"
            If File.Exists(bodyPath) Then
                Dim Xdoc As XDocument = XDocument.Load(bodyPath)
                ' Every element read here is one that WriteXmlbyId writes. The Booleans parse the
                ' "True" and "False" text that Boolean.ToString produced. ReleaseDate was written
                ' with Date.ToString in the current culture, so it only parses back if the culture
                ' is the same.
                Dim x = From b In Xdoc.Descendants("Article") Select ArticlesID = b.Element("ArticlesID").Value, Title = b.Element("Title").Value, Body = b.Element("Body").Value, CommentEnabled = Boolean.Parse(b.Element("CommentEnabled").Value), ViewCount = Integer.Parse(b.Element("ViewCount").Value), ReleaseDate = Date.Parse(b.Element("ReleaseDate").Value), TotalComment = Integer.Parse(b.Element("TotalComment").Value), IsMedia = Boolean.Parse(b.Element("IsMedia").Value), IsPicture = Boolean.Parse(b.Element("IsPicture").Value), ArticlePassword = b.Element("ArticlePassword").Value, PostVisible = b.Element("PostVisible").Value, ArticlePath = b.Element("ArticlePath").Value, Approved = Boolean.Parse(b.Element("Approved").Value), ImagePath = b.Element("ImagePath").Value, IsVote = Boolean.Parse(b.Element("IsVote").Value), CategoryId = Integer.Parse(b.Element("CategoryId").Value), ArrayCatID = b.Element("ArrayCatID").Value
                ' If the file holds more than one Article, SingleOrDefault throws. If it holds
                ' none, n is Nothing and the next line throws. CreatedDate is not part of the
                ' file, so it keeps its previous value.
                Dim n = x.SingleOrDefault
                Me.ArticlesId = n.ArticlesID
                Me.Title = n.Title
                Me.Body = n.Body
                Me.CommentEnabled = n.CommentEnabled
                Me.ViewCount = n.ViewCount
                Me.ReleaseDate = n.ReleaseDate
                Me.TotalComment = n.TotalComment
                Me.IsMedia = n.IsMedia
                Me.IsPicture = n.IsPicture
                Me.ArticlePassword = n.ArticlePassword
                Me.PostVisible = n.PostVisible
                Me.ArticlePath = n.ArticlePath
                Me.Approved = n.Approved
                Me.ImagePath = n.ImagePath
                Me.IsVote = n.IsVote
                Me.CategoryId = n.CategoryId
                Me.ArrayCatID = n.ArrayCatID
            End If
        End Sub

        ''' <summary>
        ''' Writes the XML body file that GetByEdit, GetProEdit and ReadXmlbyId read. Body,
        ''' CategoryID and ArrayCatID come from the parameters, and every other element comes from
        ''' this instance. The id parameter names the file, while the ArticlesID element comes from
        ''' Me.ArticlesId, so the two should match.
        ''' </summary>
        Public Sub WriteXmlbyId(ByVal id As Integer, ByVal day As Integer, ByVal month As Integer, ByVal year As Integer, ByVal Body As String, ByVal CategoryID As Integer, ByVal ArrayCatID As String)
            Dim bodyPath As String = Configs.ArticleFile & "ListFile/" & year.ToString & "/" & month.ToString & "/" & day.ToString & "/"
            ' The year/month/day folders are created on the first article of a day;
            ' CreateDirectory also builds any missing parent folders.
            If Not Directory.Exists(bodyPath) Then
                Directory.CreateDirectory(Configs.ArticleFile & "ListFile/" & year.ToString & "/" & month.ToString & "/" & day.ToString & "/")
            End If
            ' The file name uses the same unpadded date parts the readers rebuild from
            ' CreatedDate, so the date passed here should be the article's CreatedDate.
            bodyPath = Configs.ArticleFile & "ListFile/" & year.ToString & "/" & month.ToString & "/" & day.ToString & "/" & id.ToString & ".xml"
            Dim writer As XmlTextWriter = New XmlTextWriter(bodyPath, System.Text.Encoding.UTF8)
            writer.WriteStartDocument()
            writer.WriteStartElement("Articles")
            writer.WriteStartElement("Article", Nothing)
            writer.WriteElementString("ArticlesID", Me.ArticlesId.ToString)
            writer.WriteElementString("Title", Me.Title)
            ' The body is HTML-encoded before the XML writer escapes it again. Readers therefore
            ' get back the HTML-encoded text, not the raw HTML.
            writer.WriteElementString("Body", HttpContext.Current.Server.HtmlEncode(Body))
            writer.WriteElementString("CommentEnabled", Me.CommentEnabled.ToString)
            writer.WriteElementString("ViewCount", Me.ViewCount.ToString)
            ' This uses the current culture's date format; ReadXmlbyId's Date.Parse depends on the
            ' same culture.
            writer.WriteElementString("ReleaseDate", Me.ReleaseDate.ToString)
            writer.WriteElementString("TotalComment", Me.TotalComment.ToString)
            writer.WriteElementString("IsMedia", Me.IsMedia.ToString)
            writer.WriteElementString("IsPicture", Me.IsPicture.ToString)
            writer.WriteElementString("IsVote", Me.IsVote.ToString)
            writer.WriteElementString("ArticlePassword", Me.ArticlePassword)
            writer.WriteElementString("PostVisible", Me.PostVisible)
            writer.WriteElementString("ArticlePath", Me.ArticlePath)
            writer.WriteElementString("Approved", Me.Approved.ToString)
            writer.WriteElementString("ImagePath", Me.ImagePath)
            writer.WriteElementString("CategoryId", CategoryID.ToString)
            writer.WriteElementString("ArrayCatID", ArrayCatID)
            writer.WriteEndElement()
            writer.WriteEndElement()
            writer.Flush()
            writer.Close()
        End Sub

        ''' <summary>
        ''' Regenerates one RSS 2.0 file. The value 1000000 selects the site-wide feed, and any
        ''' other ID builds that category's feed from GetByCatInside. Every exception is swallowed,
        ''' so a failed run leaves the old feed file and the caller is not told.
        ''' </summary>
        Public Sub WriteRss(ByVal catID As Integer)
            Try
                Dim s As New StringBuilder
                Dim RSSFile As String
                Me.CategoryId = catID
                ' The site-wide branch names its file and channel itself and does not look up a
                ' category.
                If (catID = 1000000) Then
                    ArticlePrv.sqlDbRead = ArticlePrv.GetTop20NoCat()
                    RSSFile = Configs.RSSFile & "Trang-Chu.xml"
                    Me.CatName = "Trang Chủ"
                    While (ArticlePrv.sqlDbRead.Read())
                        s.Append("<item>")
                        s.Append("<title><![CDATA[").Append(HttpContext.Current.Server.HtmlDecode(ArticlePrv.sqlDbRead("Title").ToString)).Append(" ]]></title>")
                        s.Append("<description><![CDATA[").Append(HttpContext.Current.Server.HtmlDecode(ArticlePrv.sqlDbRead("Abstract").ToString())).Append(" ]]></description>")
                        ' The last character of HomeUrl, a trailing slash as the logo URL further
                        ' down assumes, is dropped so that a site-relative ArticlePath starting
                        ' with "/" joins without a double slash.
                        s.Append("<link>").Append(Left(Configs.HomeUrl, Configs.HomeUrl.Length - 1) & ArticlePrv.sqlDbRead("ArticlePath").ToString).Append("</link>")
                        s.Append("<pubDate>").Append(Util.GetRFC822Date(Date.Parse(ArticlePrv.sqlDbRead("ReleaseDate").ToString))).Append("</pubDate>")
                        s.Append("<guid>").Append(Left(Configs.HomeUrl, Configs.HomeUrl.Length - 1) & ArticlePrv.sqlDbRead("ArticlePath").ToString).Append("</guid>")
                        s.Append("</item>")
                    End While
                    ArticlePrv.sqlDbRead.Close()
                Else
                    ' The first result set carries the category name, and the second carries the
                    ' articles, which NextResult reaches below.
                    ArticlePrv.sqlDbRead = ArticlePrv.GetByCatInside(Me)
                    If ArticlePrv.sqlDbRead.Read() Then
                        Me.CatName = ArticlePrv.sqlDbRead("CategoryName")
                        ' The file name is the ASCII form of the category name, so two categories
                        ' whose names convert to the same text share one feed file.
                        RSSFile = Configs.RSSFile & Util.utf8_to_ascii(Me.CatName) & ".xml"
                    Else
                        ArticlePrv.sqlDbRead.Close()
                        Exit Sub
                    End If
                    ' Moves from the category row to the article rows. Without it, the loop would
                    ' read the category result set again.
                    ArticlePrv.sqlDbRead.NextResult()
                    While (ArticlePrv.sqlDbRead.Read())
                        s.Append("<item>")
                        s.Append("<title><![CDATA[").Append(HttpContext.Current.Server.HtmlDecode(ArticlePrv.sqlDbRead("Title").ToString)).Append(" ]]></title>")
                        s.Append("<description><![CDATA[").Append(HttpContext.Current.Server.HtmlDecode(ArticlePrv.sqlDbRead("Abstract").ToString())).Append(" ]]></description>")
                        s.Append("<link>").Append(Left(Configs.HomeUrl, Configs.HomeUrl.Length - 1) & ArticlePrv.sqlDbRead("ArticlePath").ToString).Append("</link>")
                        ' In the category feed, pubDate is shifted by Configs.TimeLine hours
                        ' before RFC 822 formatting.
                        s.Append("<pubDate>").Append(Util.GetRFC822Date(Date.Parse(ArticlePrv.sqlDbRead("ReleaseDate").ToString).AddHours(Configs.TimeLine))).Append("</pubDate>")
                        s.Append("<guid>").Append(Left(Configs.HomeUrl, Configs.HomeUrl.Length - 1) & ArticlePrv.sqlDbRead("ArticlePath").ToString).Append("</guid>")
                        s.Append("</item>")
                    End While
                    ArticlePrv.sqlDbRead.Close()
                End If
                Dim writer As StreamWriter
                ' StreamWriter's default encoding is UTF-8, which matches the declaration written
                ' next, and it overwrites any existing feed file.
                writer = New StreamWriter(RSSFile)
                writer.Write("<?xml version=""1.0"" encoding=""utf-8""?>")
                writer.Write("<rss version=""2.0"">")
                writer.Write("<channel>")
                writer.Write("<title>" & Configs.WebName & " - " & CatName & "</title>")
                writer.Write("<description>" & Configs.WebName & " - " & Configs.WebDescription & "</description>")
                writer.Write("<generator>FenlaRen's Blog Editor 2.0</generator>")
                writer.Write("<managingEditor>Admin</managingEditor>")
                writer.Write("<webMaster>webmaster@blog.example</webMaster>")
                writer.Write("<link>" & Configs.HomeUrl & "</link>")
                writer.Write("<copyright>FenlaRen's Blog</copyright>")
                writer.Write("<pubDate>" & Util.GetRFC822Date(Date.Now.AddHours(Configs.TimeLine)) & "</pubDate>")
                writer.Write("<lastBuildDate>" & Util.GetRFC822Date(Date.Now.AddHours(Configs.TimeLine)) & "</lastBuildDate>")
                writer.Write("<image><title>" & Configs.WebName & " - " & CatName & "</title><url>" & Configs.HomeUrl & "images/logo.gif</url><link>" & Configs.HomeUrl & "</link><width>384</width><height>95</height></image>")
                ' Tells readers they may cache the feed for 5 minutes.
                writer.Write("<ttl>5</ttl>")
                writer.Write(s.ToString)
                writer.Write("</channel>")
                writer.Write("</rss>")
                writer.Flush()
                writer.Close()
            Catch ex As Exception

            End Try
        End Sub
    End Class
End Namespace
