''' <summary>
''' Checks Common's text helpers by giving each a fixed string and comparing the exact output, with
''' no database involved. Each test calls one helper family on the Common that the instance holds.
''' Only the BBCode tests call NewRequest first, so those helpers run with a request context in
''' place.
''' </summary>
Public Class TextUtilitiesTests
    Private ReadOnly util As New Common()

    <Fact>
    Public Sub NoHTML_strips_tags_and_keeps_text()
        Assert.Equal("Hello world", util.NoHTML("<p>Hello <b>world</b></p>"))
        Assert.Equal("", util.NoHTML(""))
    End Sub

    <Fact>
    Public Sub Utf8_to_ascii_makes_a_path_name()
        ' Diacritics become their plain letters and spaces become hyphens.
        Assert.Equal("Tin-tuc-Viet-Nam", util.utf8_to_ascii("Tin tức Việt Nam"))
        Assert.Equal("Dau-hoi", util.utf8_to_ascii("Đầu hỏi?"))
    End Sub

    <Fact>
    Public Sub BBCode_converts_tags()
        NewRequest()
        Assert.Equal("<b>bold</b> <i>it</i> <u>u</u>", util.BBCode("[b]bold[/b] [i]it[/i] [u]u[/u]"))
        Assert.Equal("<a href=""http://a.b/c"">http://a.b/c</a>", util.BBCode("[url]http://a.b/c[/url]"))
        Assert.Equal("<a href=""https://x.y"">site</a>", util.BBCode("[url=https://x.y]site[/url]"))
        Assert.Equal("<img src=""/i.png"" />", util.BBCode("[img]/i.png[/img]"))
        Assert.Equal("<span style=""font-size: 12px"">t</span>", util.BBCode("[size=12]t[/size]"))
        Assert.Equal("<span style=""color: #ff0000"">t</span>", util.BBCode("[color=#ff0000]t[/color]"))
    End Sub

    <Fact>
    Public Sub BBCode_refuses_other_schemes_and_css_expressions()
        NewRequest()
        ' A disallowed scheme empties the attribute but keeps the link text.
        Assert.Equal("<a href="""">x</a>", util.BBCode("[url=javascript:alert(1)]x[/url]"))
        ' A scheme split by an entity is refused as well, and here the text is dropped too.
        Assert.Equal("<a href=""""></a>", util.BBCode("[url]java&#09;script:alert(1)[/url]"))
        Assert.Equal("<img src="""" />", util.BBCode("[img]data:text/html,x[/img]"))
        Assert.Equal("<span style=""color: "">t</span>", util.BBCode("[color=expression(alert(1))]t[/color]"))
        ' Ampersands and quotes are encoded in both the href and the text.
        Assert.Equal("<a href=""/a?b=1&amp;c=&quot;2&quot;"">/a?b=1&amp;c=&quot;2&quot;</a>", util.BBCode("[url]/a?b=1&c=""2""[/url]"))
    End Sub

    <Fact>
    Public Sub ConvertEmoticon_replaces_smileys_with_images()
        Dim html As String = util.ConvertEmoticon("/site", "hi :) :((")
        ' Each smiley maps to its own image and size under the given root. ":((" is matched whole,
        ' not as ":(" followed by "(".
        Assert.Equal("hi <img src=""/site/Library/Editor/fckeditor/editor/images/smiley/yahoo/1.gif"" border=""0"" alt=""Happy"" width=""18"" height=""18"" /> <img src=""/site/Library/Editor/fckeditor/editor/images/smiley/yahoo/20.gif"" border=""0"" alt=""crying"" width=""22"" height=""18"" />", html)
    End Sub

    <Fact>
    Public Sub Highlight_marks_whole_words_ignoring_case()
        ' Matching ignores case but keeps the text's own "Blog", and "blogger" is not a whole-word
        ' match.
        Assert.Equal("a <em>Blog</em> blogger", util.Highlight("blog", "a Blog blogger", "<em>", "</em>"))
        ' The dot is literal, so "axb" is left alone.
        Assert.Equal("1 <em>a.b</em> axb", util.Highlight("a.b", "1 a.b axb", "<em>", "</em>"))
    End Sub

    <Fact>
    Public Sub FormatMultiline_turns_every_line_break_into_br()
        Assert.Equal("a<br />b<br />c<br />d", util.FormatMultiline("a" & vbCrLf & "b" & vbCr & "c" & vbLf & "d"))
        Assert.Equal("", util.FormatMultiline(Nothing))
    End Sub

    <Fact>
    Public Sub QuoteToUnicode_and_UnicodeToQuote_round_trip()
        Assert.Equal("Vi&#7879;t &#272;", util.UnicodeToQuote("Việt Đ"))
        Assert.Equal("Việt Đ", util.QuoteToUnicode("Vi&#7879;t &#272;"))
        Assert.Equal("""a"" & <b> Đă", util.QuoteToUnicode("&quot;a&quot; &amp; &lt;b&gt; &#208;&#462;"))
        ' The second argument keeps the first 8 characters, and "one two " is exactly 8.
        Assert.Equal("one two ", util.QuoteToUnicode("one two three", 8))
        ' A reference above 65535, and the two halves that UnicodeToQuote gives for it.
        Assert.Equal("😀😀", util.QuoteToUnicode("&#128512;" & util.UnicodeToQuote("😀")))
    End Sub

    <Fact>
    Public Sub GetRFC822Date_formats_with_the_zone()
        Dim s As String = util.GetRFC822Date(New Date(2026, 12, 5, 14, 3, 9))
        ' The zone is matched as any sign and four digits, so the test holds in every time zone.
        Assert.Matches("^Sat, 05 Dec 2026 14:03:09 [+-]\d{4}$", s)
    End Sub

    <Fact>
    Public Sub Hex_and_number_helpers()
        Assert.Equal("FF", util.HexValue(255))
        Assert.Equal(255, util.IntValue("ff"))
        Assert.True(util.IsNumeric("42"))
        Assert.False(util.IsNumeric("4x"))
        Assert.Equal(1, util.ConvertBoolToInt(True))
        ' 2 gives False, so this is not a non-zero test.
        Assert.False(util.ConvertIntToBool(2))
        Assert.Matches("^\d{14}$", util.DateTimeToNum())
    End Sub
End Class
