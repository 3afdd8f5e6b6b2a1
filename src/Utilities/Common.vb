Imports System.Web
Imports System.Text.RegularExpressions

Namespace Utilities
''' <summary>
''' Holds stateless helpers for web pages plus one shared Logging instance. Every method that reads
''' HttpContext.Current needs a live request on the calling thread, and the session helpers also
''' need session state to be enabled for the page.
''' </summary>
Public Class Common

    ''' <summary>
    ''' Receives the messages of exceptions swallowed by DeleteFile. Each Common instance creates
    ''' its own Logging object.
    ''' </summary>
    Public lg As New Logging

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Wraps each whole-word match of Search_Str in StartTag and EndTag, ignoring case, and keeps
    ''' the original casing through $1. For example, Highlight("cat", "The Cat sat in concat",
    ''' "&lt;b&gt;", "&lt;/b&gt;") gives "The &lt;b&gt;Cat&lt;/b&gt; sat in concat": "concat" is
    ''' skipped because \b requires a word boundary.
    ''' </summary>
    Public Function Highlight(ByVal Search_Str As String, ByVal InputTxt As String, ByVal StartTag As String, ByVal EndTag As String) As String
        ' Regex.Escape makes characters such as "." or "+" in the search text match literally
        ' rather than act as pattern syntax.
        Return System.Text.RegularExpressions.Regex.Replace(InputTxt, "\b(" + Regex.Escape(Search_Str) + ")\b", StartTag + "$1" + EndTag, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Sends the user to the login page unless the session holds a UserName value. strUrl is passed
    ''' on as ReURL so the login page can return to it.
    ''' </summary>
    Public Sub ValidateLogin(ByVal strUrl As String)
        Dim strReURL As String = ""
        If strUrl = "" Then
            strReURL = "/mt-inside/Login.aspx?msg=Denied&ReURL="
        Else
            strReURL = "/mt-inside/Login.aspx?msg=Denied&ReURL=" + strUrl
        End If

        ' GetSession returns "" for a missing key, and VB treats "" = Nothing as True, so a
        ' missing and an empty UserName both redirect. Passing True to Redirect ends the response,
        ' so code after a failed check does not run.
        If GetSession("UserName") = Nothing Then HttpContext.Current.Response.Redirect(strReURL, True)
    End Sub

    'Delete Files Function
    Public Sub DeleteFile(ByVal strPath As String)
        ' Any I/O or permission error is logged and not rethrown, so callers cannot tell whether
        ' the delete happened.
        Try
            Dim myFile As New System.IO.FileInfo(strPath)
            ' The Exists check makes a path with no file a silent no-op.
            If myFile.Exists Then System.IO.File.Delete(strPath)
        Catch ex As Exception
            ' The second argument labels where the log entry came from.
            lg.WriteLog(ex.Message, "Util Delete File")
        End Try
    End Sub

    Public Function HexValue(ByVal i As Integer) As String
        ' Formats as uppercase hex with no prefix or padding, e.g. 255 gives "FF" and 10 gives
        ' "A".
        Return (i.ToString("X"))
    End Function
    Public Function IntValue(ByVal HexValue As String) As Integer
        ' Inverse of HexValue: "FF" or "ff" gives 255. The HexNumber style rejects a "0x" prefix,
        ' and invalid text throws FormatException.
        Return Int32.Parse(HexValue, System.Globalization.NumberStyles.HexNumber)
    End Function
    ''' <summary>
    ''' Treats the upload as an image only if System.Drawing can decode it. An empty upload returns
    ''' False without touching the stream.
    ''' </summary>
    Public Function IsImage(ByVal file As HttpPostedFile) As Boolean
        Dim result As Boolean
        If file.ContentLength > 0 Then
            Try
                ' Decoding reads the stream as a side effect; the image is disposed at once
                ' because only success or failure matters.
                System.Drawing.Image.FromStream(file.InputStream).Dispose()
                result = True
            Catch ex As Exception
            End Try
            ' Rewinds the stream so a later save or read of the upload starts from the first byte.
            file.InputStream.Position = 0
        End If
        Return result
    End Function
    ''' <summary>
    ''' Means "parses as Int32", which is narrower than the VB library function of the same name.
    ''' Inside this class it shadows that function, so QuoteToUnicode uses this one.
    ''' </summary>
    Function IsNumeric(ByVal value As String) As Boolean
        Try
            ' "12" gives True. "12.5", "abc", "" and values beyond the Int32 range throw and give
            ' False.
            Convert.ToInt32(value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '*******************************************************************
    ' Name :  SetCookie
    ' Purpose : Set cookie value
    ' Date :  11/04/2008
    '*******************************************************************
    Public Sub SetCookie(ByVal CookieName As String, ByVal CookieValue As String, Optional ByVal ExpiresDate As Date = Nothing, Optional ByVal Domain As String = "")
        ' Indexing Response.Cookies by name creates the cookie when it does not exist yet, so this
        ' both adds and updates.
        HttpContext.Current.Response.Cookies(CookieName).Value = CookieValue
        ' "" compares equal to Nothing in VB, so an empty Domain leaves the cookie on the default
        ' domain.
        If Domain <> Nothing Then HttpContext.Current.Response.Cookies(CookieName).Domain = Domain
        ' A Date left as Nothing is DateTime.MinValue, so no expiry is set and the cookie lasts
        ' for the browser session.
        If ExpiresDate <> Nothing Then HttpContext.Current.Response.Cookies(CookieName).Expires = ExpiresDate
    End Sub
    '*******************************************************************
    ' Name :  SetSession
    ' Purpose : set session value
    ' Date :  11/04/2008
    '*******************************************************************
    Public Sub SetSession(ByVal SessionName As String, ByVal SessionValue As String)
        ' Add overwrites an existing item with the same name. Values are stored as strings, and
        ' GetSession reads them back that way.
        HttpContext.Current.Session.Add(SessionName, SessionValue)
    End Sub
    Public Function GetSession(ByVal SessionName As String) As String
        Dim SessionValue As String = ""
        Try
            ' A missing key makes Item return Nothing, so ToString throws. The catch below turns
            ' that, and a missing session, into "".
            SessionValue = HttpContext.Current.Session.Item(SessionName).ToString
            Return SessionValue
        Catch ex As Exception
            SessionValue = ""
            Return SessionValue
        End Try
    End Function
    '*******************************************************************
    ' Name :  GetCookie
    ' Purpose : get cookie value
    ' Date :  11/04/2008
    '*******************************************************************
    Public Function GetCookie(ByVal CookieName As String) As String
        Dim CookieValue As String = ""
        Try
            ' Request.Cookies returns Nothing for a cookie the browser did not send, and the
            ' resulting exception is caught so callers get "".
            CookieValue = System.Web.HttpContext.Current.Request.Cookies(CookieName).Value
            Return CookieValue
        Catch ex As Exception
            CookieValue = ""
            Return CookieValue
        End Try
    End Function
    '*******************************************************************
    ' Name :  FormatMultiline
    ' Purpose : Converts line breaks in HTML text to <br /> tags
    ' Date :  11/04/2008
    '*******************************************************************
    Public Function FormatMultiline(ByVal text As String) As String
        ' If no text was passed return String.Empty
        If text Is Nothing Then Return [String].Empty

        ' Null input has already returned String.Empty, so Length is safe to read here.
        Dim result As String = text

        If result.Length > 0 Then
            ' CRLF is collapsed first so a Windows line break yields one <br /> rather than two.
            ' For example, "a" & vbCrLf & "b" & vbCr & "c" becomes "a<br />b<br />c".
            result = result.Replace(vbCrLf, vbLf)
            ' Now replace carriage returns (/r) 
            result = result.Replace(vbCr, vbLf)
            ' Finally, replace line feeds (/n) 
            result = result.Replace(vbLf, "<br />")

            Return result
        Else
            ' An empty string is returned unchanged.
            Return text
        End If
    End Function

    '*******************************************************************
    ' Name :  Strip Out HTML
    ' Purpose : Strip Out HTML
    ' Date :  24/11/2007
    '*******************************************************************
    Public Function NoHTML(ByVal html As String) As String
        'Check for no input
        If (html = Nothing) Or (html = String.Empty) Then Return String.Empty
        ' Replace all HTML on sValue with Regex
        Return Regex.Replace(html, "<[^>]*>", String.Empty)
    End Function
    ''' <summary>
    ''' True gives 1 and False gives 0.
    ''' </summary>
    Public Function ConvertBoolToInt(ByVal b As Boolean) As Integer
        Return (If(b, 1, 0))
    End Function
    Public Function ConvertIntToBool(ByVal i As Integer) As Boolean
        ' Only 1 maps to True; 0, 2 and -1 all map to False.
        Return (If(i = 1, True, False))
    End Function
    ''' <summary>
    ''' Formats dt in the RFC 822 style used by feeds, e.g. "Tue, 05 Mar 2024 14:07:09 +0700". The
    ''' zone suffix comes from the local zone's offset at the current moment and counts whole hours
    ''' only.
    ''' </summary>
    Function GetRFC822Date(ByVal dt As DateTime) As String
        Dim timeOffset As Integer = System.TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now).Hours

        ' An offset of 7 becomes "+07". The PadRight below then turns it into "+0700".
        Dim timeZone As String = "+" & timeOffset.ToString().PadLeft(2, "0"c)
        Dim iOffset As Integer
        If timeOffset < 0 Then
            iOffset = timeOffset * -1
            ' A negative offset is made positive before padding so the sign is not padded. For -5,
            ' this gives "-05" and then "-0500".
            timeZone = "-" & iOffset.ToString().PadLeft(2, "0"c)
        End If
        ' InvariantCulture keeps the day and month names in English whatever the server culture.
        ' The zone digits and sign are not format specifiers, so they pass through literally.
        Return dt.ToString("ddd, dd MMM yyyy HH:mm:ss " + timeZone.PadRight(5, "0"c), System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Builds a URL-friendly form of the text one UTF-16 character at a time. Accented vowels and
    ''' đ/Đ map to their bare letters, the listed punctuation is dropped, and separators become "-".
    ''' For example, "Xin chào." gives "Xin-chao-".
    ''' </summary>
    Function utf8_to_ascii(ByVal strEncode As String) As String
        Dim strdecode, strchar As String
        Dim i, iLen As Integer
        iLen = Len(strEncode)
        i = 0
        strdecode = ""
        While i < iLen
            strchar = strEncode.Substring(i, 1)
            Select Case strchar
                ' Only precomposed characters match these cases. A letter written as base letter
                ' plus combining mark passes through Case Else unchanged.
                Case "â", "ầ", "ấ", "ậ", "ẩ", "ẫ", "ă", "ắ", "ặ", "ằ", "ẵ", "ẳ", "à", "ạ", "ả", "á", "ã"
                    strdecode &= "a"
                Case "Â", "Ầ", "Ấ", "Ậ", "Ẩ", "Ẫ", "Ă", "Ắ", "Ặ", "Ằ", "Ẵ", "Ẳ", "À", "Ạ", "Ả", "Á", "Ã"
                    strdecode &= "A"
                Case "ế", "ề", "ễ", "ể", "ệ", "è", "ẹ", "ẻ", "ẽ", "ê", "é"
                    strdecode &= "e"
                Case "Ế", "Ề", "Ễ", "Ể", "Ệ", "Ê", "É", "È", "Ẹ", "Ẻ", "Ẽ"
                    strdecode &= "E"
                Case "ồ", "ô", "ộ", "ó", "ổ", "ỏ", "ơ", "ở", "ợ", "ỡ", "õ", "ờ", "ớ", "ọ", "ố", "ò", "ỗ"
                    strdecode &= "o"
                Case "Ồ", "Ô", "Ộ", "Ó", "Ổ", "Ỏ", "Ơ", "Ở", "Ợ", "Ỡ", "Õ", "Ờ", "Ớ", "Ọ", "Ố", "Ò", "Ỗ"
                    strdecode &= "O"
                Case "ù", "ú", "ụ", "ủ", "ũ", "ư", "ừ", "ứ", "ử", "ự", "ữ", "ũ"
                    strdecode &= "u"
                Case "Ù", "Ú", "Ụ", "Ủ", "Ũ", "Ư", "Ừ", "Ứ", "Ử", "Ự", "Ữ", "Ũ"
                    strdecode &= "U"
                Case "ỷ", "ỵ", "ỹ", "ý", "ỳ"
                    strdecode &= "y"
                Case "Ỷ", "Ỵ", "Ỹ", "Ý", "Ỳ"
                    strdecode &= "Y"
                Case "í", "ì", "ỉ", "ĩ", "ị"
                    strdecode &= "i"
                Case "Í", "Ì", "Ỉ", "Ĩ", "Ị"
                    strdecode &= "I"
                Case "Đ"
                    strdecode &= "D"
                Case "đ"
                    strdecode &= "d"
                ' These characters are removed outright rather than replaced.
                Case "[", "]", "#", ":", "/", "\", "?", ">", "<", "*", "^", "~", "%", "+", "(", ")", ",", ";", "!", "@", "'"
                    strdecode &= ""
                ' Dot, space, &, quote, = and $ each become a single hyphen, so runs of them give
                ' runs of hyphens.
                Case ".", " ", "&", """", "=", "$", "--"
                    strdecode &= "-"
                Case Else
                    ' Characters not listed, including plain ASCII letters and digits, are copied
                    ' as they are.
                    strdecode &= strEncode.Substring(i, 1)
            End Select
            i = i + 1
        End While
        utf8_to_ascii = strdecode
    End Function
    'Convert Quote to Unicode
    Function QuoteToUnicode(ByVal iStr As String, Optional ByVal MaxLen As Long = 100000) As String
        Dim i, m, j As Long
        i = 1
        ' i is a 1-based search position for Mid and InStr, and the scan stops once it reaches
        ' MaxLen.
        While i < MaxLen
            m = InStr(i, iStr.ToString, "&", CompareMethod.Text)
            If m = 0 Then Exit While
            ' The ";" is searched from the "&" onward. An "&" with no later ";" is skipped.
            j = InStr(m, iStr, ";", CompareMethod.Text)
            If j <> 0 Then
                Dim entity As String
                If Mid(iStr, m + 1, 1) = "#" Then
                    entity = Mid(iStr, m + 2, j - m - 2)
                    ' Hex forms such as "&#x41;" and an empty "&#;" fail the Int32 parse and are
                    ' left untouched.
                    If IsNumeric(entity) Then
                        ' Two codes are mapped to fixed characters here rather than through the
                        ' general conversion below.
                        Select Case entity
                            Case "208"
                                iStr = Left(iStr, m - 1) & "Đ" & Mid(iStr, j + 1)
                            Case "462"
                                iStr = Left(iStr, m - 1) & "ă" & Mid(iStr, j + 1)
                            Case Else
                                ' Values above 65535 need a surrogate pair, which ConvertFromUtf32
                                ' produces. Smaller values fit in one char through ChrW.
                                iStr = Left(iStr, m - 1) & If(CLng(entity) > 65535, Char.ConvertFromUtf32(CInt(entity)), ChrW(CLng(entity))) & Mid(iStr, j + 1)
                        End Select
                    End If
                Else
                    entity = Mid(iStr, m + 1, j - m - 1)
                    ' Named entities other than these four are left as written.
                    Select Case entity
                        Case "quot"
                            iStr = Left(iStr, m - 1) & """" & Mid(iStr, j + 1)
                        Case "amp"
                            iStr = Left(iStr, m - 1) & "&" & Mid(iStr, j + 1)
                        Case "lt"
                            iStr = Left(iStr, m - 1) & "<" & Mid(iStr, j + 1)
                        Case "gt"
                            iStr = Left(iStr, m - 1) & ">" & Mid(iStr, j + 1)
                    End Select
                End If
            End If
            ' Scanning resumes just after the character that replaced the entity, so decoded text
            ' is not decoded again. For example, "&amp;lt;" becomes "&lt;", not "<".
            i = m + 1
        End While
        If Len(iStr) > MaxLen Then
            ' Finds the last space and last carriage return at or before position MaxLen. When
            ' both exist, the smaller position is used; when neither exists, the cut falls exactly
            ' at MaxLen.
            j = InStrRev(iStr, " ", MaxLen)
            m = InStrRev(iStr, vbCr, MaxLen)
            If j = 0 And m = 0 Then
                j = MaxLen
            ElseIf j > 0 And m > 0 Then
                If j > m Then
                    j = m
                End If
            ElseIf j = 0 And m > 0 Then
                j = m
            End If
            ' Left keeps the break character itself. With MaxLen 10, "hello world again" has its
            ' space at 6 and gives "hello ".
            QuoteToUnicode = Left(iStr, j)
        Else
            QuoteToUnicode = iStr
        End If
    End Function
    'Convert Unicode to Quote
    Function UnicodeToQuote(ByVal strEncode As String) As String
        Dim strdecode As String
        Dim i, iLen As Long
        Dim itmp As Integer
        iLen = Len(strEncode)
        i = 0
        strdecode = ""
        While i < iLen
            itmp = AscW(strEncode.Substring(i, 1))
            ' Printable ASCII, including &, < and ", is copied unchanged.
            If itmp >= 32 And itmp < 128 Then
                strdecode = strdecode & strEncode.Substring(i, 1)
            Else
                ' A character outside the BMP is two code units, so it becomes two separate
                ' references.
                strdecode = strdecode & "&#" & CStr(itmp) & ";"
            End If
            i = i + 1
        End While
        UnicodeToQuote = strdecode
    End Function
    '*******************************************************************
    ' Name :  Convert BBCode
    ' Purpose : Convert BBCode
    ' Date :  11/04/2008
    '*******************************************************************
    Public Function BBCode(ByVal strTextToReplace As String) As String

        ' Each tag is converted in its own pass, in this order. Nested tags such as
        ' [b][i]x[/i][/b] work because each pass sees the output of the earlier ones. Matching is
        ' case-sensitive, so [B] is left alone.
        Dim r As New Regex("\[url\]([^\]]+)\[\/url\]")
        ' The bracket-free content stops a match from spanning several tags. The URL goes through
        ' BBCodeUrlAttribute, which may blank it.
        strTextToReplace = r.Replace(strTextToReplace, New MatchEvaluator(AddressOf BBCodeUrlTag))
        r = New Regex("\[url=([^\]]+)\]([^\]]+)\[\/url\]")
        strTextToReplace = r.Replace(strTextToReplace, New MatchEvaluator(AddressOf BBCodeNamedUrlTag))
        r = New Regex("\[img\]([^\]]+)\[\/img\]")
        strTextToReplace = r.Replace(strTextToReplace, New MatchEvaluator(AddressOf BBCodeImgTag))
        ' The lazy .+? closes each [b] at its nearest [/b]. Without Singleline, "." does not match
        ' a newline, so a tag pair split across lines is not converted.
        r = New Regex("\[b\](.+?)\[\/b\]")
        strTextToReplace = r.Replace(strTextToReplace, "<b>$1</b>")
        r = New Regex("\[i\](.+?)\[\/i\]")
        strTextToReplace = r.Replace(strTextToReplace, "<i>$1</i>")
        r = New Regex("\[u\](.+?)\[\/u\]")
        strTextToReplace = r.Replace(strTextToReplace, "<u>$1</u>")
        ' "[size=14]Big[/size]" becomes <span style="font-size: 14px">Big</span>. The inner text
        ' may not contain "]".
        r = New Regex("\[size=([^\]]+)\]([^\]]+)\[\/size\]")
        strTextToReplace = r.Replace(strTextToReplace, New MatchEvaluator(AddressOf BBCodeSizeTag))
        r = New Regex("\[color=([^\]]+)\]([^\]]+)\[\/color\]")
        strTextToReplace = r.Replace(strTextToReplace, New MatchEvaluator(AddressOf BBCodeColorTag))

        Return strTextToReplace
    End Function

    Private Function BBCodeUrlTag(ByVal m As Match) As String
        Dim url As String = BBCodeUrlAttribute(m.Groups(1).Value)
        ' The same cleaned URL serves as both the link target and the visible text.
        Return "<a href=""" & url & """>" & url & "</a>"
    End Function

    ''' <summary>
    ''' Group 2 is the link text; only the URL in group 1 is cleaned.
    ''' </summary>
    Private Function BBCodeNamedUrlTag(ByVal m As Match) As String
        Return "<a href=""" & BBCodeUrlAttribute(m.Groups(1).Value) & """>" & m.Groups(2).Value & "</a>"
    End Function

    Private Function BBCodeImgTag(ByVal m As Match) As String
        Return "<img src=""" & BBCodeUrlAttribute(m.Groups(1).Value) & """ />"
    End Function

    Private Function BBCodeSizeTag(ByVal m As Match) As String
        Return "<span style=""font-size: " & BBCodeCssAttribute(m.Groups(1).Value) & "px"">" & m.Groups(2).Value & "</span>"
    End Function

    Private Function BBCodeColorTag(ByVal m As Match) As String
        Return "<span style=""color: " & BBCodeCssAttribute(m.Groups(1).Value) & """>" & m.Groups(2).Value & "</span>"
    End Function

    Private Function BBCodeUrlAttribute(ByVal url As String) As String
        ' Entities are decoded before the scheme check so an encoded scheme is judged by its real
        ' characters.
        Dim decoded As String = HttpUtility.HtmlDecode(url)
        ' Spaces and control characters are removed only for the scheme test; the returned value
        ' is built from decoded, not compact.
        Dim compact As String = Regex.Replace(decoded, "[\x00-\x20]", String.Empty)
        ' A scheme is letters, digits, "+", "." or "-" after a leading letter, then ":". A
        ' relative value such as "page.aspx?t=1:2" stops at "?" and has no scheme, so it is
        ' allowed.
        Dim schemeMatch As Match = Regex.Match(compact, "^([a-zA-Z][a-zA-Z0-9+.\-]*):")
        If schemeMatch.Success Then
            Dim scheme As String = schemeMatch.Groups(1).Value.ToLowerInvariant()
            If scheme <> Uri.UriSchemeHttp AndAlso scheme <> Uri.UriSchemeHttps AndAlso scheme <> Uri.UriSchemeFtp AndAlso scheme <> Uri.UriSchemeMailto Then
                ' Any scheme besides http, https, ftp and mailto is rejected, e.g. "data:x" yields
                ' an empty attribute.
                Return String.Empty
            End If
        End If
        ' Re-encoding makes quotes and angle brackets safe inside the double-quoted attribute.
        Return HttpUtility.HtmlEncode(decoded)
    End Function

    Private Function BBCodeCssAttribute(ByVal value As String) As String
        ' Keeps only "#", word characters, whitespace and . , % ( ) -, so "#ff0000;" becomes
        ' "#ff0000" and a stray quote or colon is removed.
        Dim cssValue As String = Regex.Replace(HttpUtility.HtmlDecode(value), "[^#\w\s.,%()\-]", String.Empty)
        ' Any value containing "expression", in any case, yields an empty value.
        If cssValue.IndexOf("expression", StringComparison.OrdinalIgnoreCase) >= 0 Then Return String.Empty
        Return HttpUtility.HtmlEncode(cssValue)
    End Function
    '*******************************************************************
    ' Name :  Convert Emoticon
    ' Purpose : Convert Emoticon
    ' Date :  11/04/2008
    '*******************************************************************
    Public Function ConvertEmoticon(ByVal VirtualFolder As String, ByVal strBody As String) As String
        ' Replaces each smiley code with an img tag pointing under VirtualFolder, one Replace pass
        ' per code. Order matters: a longer code must come before any code it contains, e.g. ":(("
        ' before ":(" and ";;)" before ";)", or the shorter one would consume part of it.
        strBody = Replace(strBody, ":-SS", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/42.gif"" border=""0"" />")
        strBody = Replace(strBody, ">:)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/19.gif"" border=""0"" alt=""devil"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, "/:)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/23.gif"" border=""0"" />")
        strBody = Replace(strBody, "(:|", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/37.gif"" border=""0"" />")
        strBody = Replace(strBody, ":((", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/20.gif"" border=""0"" alt=""crying"" width=""22"" height=""18"" />")
        strBody = Replace(strBody, ":))", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/21.gif"" border=""0"" alt=""laughing"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ";;)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/5.gif"" border=""0"" alt=""batting eyelashes"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ";))", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/71.gif"" border=""0"" />")
        strBody = Replace(strBody, ":O)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/34.gif"" border=""0"" />")
        strBody = Replace(strBody, ">:D<", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/6.gif"" border=""0"" alt=""big hug"" width=""42"" height=""18"" />")
        ' Replace compares case-sensitively by default, so ":d" is not converted while ":D" is.
        strBody = Replace(strBody, ":D", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/4.gif"" border=""0"" alt=""big grin"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ":-/", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/7.gif"" border=""0"" alt=""confused"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ":X", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/8.gif"" border=""0"" alt=""love struck"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ":>", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/9.gif"" border=""0"" alt=""blushing"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ":P", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/10.gif"" border=""0"" alt=""tongue"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ":-*", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/11.gif"" border=""0"" alt=""kiss"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ";)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/3.gif"" border=""0"" alt=""winking"" width=""18"" height=""18"" />")
        ' Later passes also scan the img markup inserted by earlier ones, so any new code must not
        ' occur inside that markup.
        strBody = Replace(strBody, ":)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/1.gif"" border=""0"" alt=""Happy"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ":(", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/2.gif"" border=""0"" alt=""sad"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, "=((", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/12.gif"" border=""0"" alt=""broken heart"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ":-O", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/13.gif"" border=""0"" alt=""surprise"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ":O", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/13.gif"" border=""0"" alt=""surprise"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, "X(", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/14.gif"" border=""0"" alt=""angry"" width=""34"" height=""18"" />")
        strBody = Replace(strBody, ":>", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/15.gif"" border=""0"" alt=""smug"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, "B-)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/16.gif"" border=""0"" alt=""cool"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, "#:-S", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/18.gif"" border=""0"" alt=""whew!"" width=""34"" height=""18"" />")
        strBody = Replace(strBody, ":-S", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/17.gif"" border=""0"" alt=""worried"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, ":|", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/22.gif"" border=""0"" />")
        strBody = Replace(strBody, "=))", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/24.gif"" border=""0"" />")
        strBody = Replace(strBody, "O:-)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/25.gif"" border=""0"" />")
        strBody = Replace(strBody, ":-B", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/26.gif"" border=""0"" />")
        strBody = Replace(strBody, "=;", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/27.gif"" border=""0"" />")
        strBody = Replace(strBody, "I-)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/28.gif"" border=""0"" />")
        strBody = Replace(strBody, "8-|", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/29.gif"" border=""0"" />")
        strBody = Replace(strBody, "L-)", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/30.gif"" border=""0"" />")
        strBody = Replace(strBody, ":-&", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/31.gif"" border=""0"" />")
        strBody = Replace(strBody, ":-$", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/32.gif"" border=""0"" />")
        strBody = Replace(strBody, "-(", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/33.gif"" border=""0"" />")
        strBody = Replace(strBody, "8-}", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/35.gif"" border=""0"" />")
        strBody = Replace(strBody, "<:-P", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/36.gif"" border=""0"" />")
        strBody = Replace(strBody, "=P~", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/38.gif"" border=""0"" />")
        strBody = Replace(strBody, ":-?", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/39.gif"" border=""0"" />")
        strBody = Replace(strBody, ":-W", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/43.gif"" border=""0"" />")
        strBody = Replace(strBody, ":-?", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/45.gif"" border=""0"" />")
        strBody = Replace(strBody, ">:P", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/47.gif"" border=""0"" />")
        strBody = Replace(strBody, "B-(", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/66.gif"" border=""0"" alt=""feeling beat up"" width=""18"" height=""18"" />")
        strBody = Replace(strBody, "~X(", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/102.gif"" border=""0"" />")
        strBody = Replace(strBody, ":-H", "<img src=""" & VirtualFolder & "/Library/Editor/fckeditor/editor/images/smiley/yahoo/103.gif"" border=""0"" />")
        Return strBody
    End Function
    '*******************************************************************
    ' Name :  DateTime To String (yyyyMMddhhmmss)
    ' Purpose : Convert DateTime to String
    ' Date :  01/11/2009
    '*******************************************************************
    Public Function DateTimeToNum() As String
        ' InvariantCulture fixes the date and time separators as "/" and ":" so the three Replace
        ' calls can strip them. This leaves 14 digits, e.g. a time of 12:05:09 contributes
        ' "120509" after the eight date digits.
        Return (Replace(Replace(Replace(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:yyyy/MM/dd HH:mm:ss}", Date.Now), " ", ""), "/", ""), ":", ""))
    End Function

End Class
End Namespace
