''' <summary>
''' Turns an HTML mail body into plain text, and separately deletes a file after a fixed delay.
''' RemoveTag takes its input from HtmlBody and BaseUrl, and all of its work happens when ReturnText
''' is read, which runs RemoveHtmlTag. That method collapses whitespace, rewrites anchors to "text
''' url" through ProcessLink and ReplaceLink, cuts out whole blocks such as scripts and heads, turns
''' block-closing tags into line breaks, and strips the remaining listed tags. GetBaseUrl,
''' ProcessLink and ReplaceLink share m_BaseUrl: a &lt;base href&gt; in the body overrides it, and
''' ReplaceLink uses it to make relative links absolute. RemoveFile's Remove blocks its thread
''' before deleting FullFileName.
''' </summary>
Public Class RemoveFile
    Private m_FullFileName = ""
    Property FullFileName() As String
        Get
            Return m_FullFileName
        End Get
        Set(ByVal Value As String)
            m_FullFileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Sleep takes milliseconds, so the calling thread is held for about 500 seconds (over eight
    ''' minutes) before the delete. An empty name skips both the wait and the delete.
    ''' </summary>
    Public Sub Remove()
        If m_FullFileName<>"" Then
            System.Threading.Thread.Sleep(500000)
            System.IO.File.Delete(m_FullFileName)
        End If
    End Sub
End Class

''' <summary>
''' Nothing is cached: every read of ReturnText reruns the whole conversion on the current HtmlBody,
''' and each run may change m_BaseUrl.
''' </summary>
Public Class RemoveTag
    Private m_HtmlBody As String = ""
    Private m_ReturnText As String = ""
    ''' <summary>
    ''' Set by the caller, but replaced by GetBaseUrl whenever the body has a matching &lt;base
    ''' href&gt;. Each conversion also shortens it by one trailing slash.
    ''' </summary>
    Private m_BaseUrl As String = ""
    Property BaseUrl() As String
        Get
            Return m_BaseUrl
        End Get
        Set(ByVal Value As String)
            m_BaseUrl = Value
        End Set
    End Property
    Property HtmlBody() As String
        Get
            Return m_HtmlBody
        End Get
        Set(ByVal Value As String)
            m_HtmlBody = Value
        End Set
    End Property
    ''' <summary>
    ''' Results can differ between reads, because each read trims m_BaseUrl again. For example,
    ''' "x//" becomes "x/" and then "x", unless a &lt;base href&gt; in the body resets it each time.
    ''' </summary>
    ReadOnly Property ReturnText() As String
        Get
            Return Me.RemoveHtmlTag(Me.m_HtmlBody)
        End Get
    End Property
    Private Function RemoveHtmlTag(ByVal fHtml As String) As String
        Dim ri%
        ' An empty body returns at once, before any base-URL lookup, so m_BaseUrl is left
        ' untouched.
        If fHtml = "" Then
            RemoveHtmlTag = ""
            Exit Function
        End If
        RemoveHtmlTag = fHtml
        ' Replaces non-overlapping pairs of whitespace characters, so four spaces become two and
        ' three spaces also become two. A CRLF is itself such a pair and becomes a single space
        ' here.
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "\s\s", " ")
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "\r\n", "")

        '查找所有顺序的href="mailto:httpusermessage.asp?Shuffix=1"><img src="/skins/default/Mail/Items/ReceiveFolder.gif" border="0" ></a></td>

        RemoveHtmlTag = ProcessLink(RemoveHtmlTag)

        ' Runs after ProcessLink, so a <base> inside <head> has already been read before the head
        ' is cut out. Each call removes everything from the opening text through the nearest
        ' matching close.
        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<script", "</script>")
        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<!--", "-->")
        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<head", "</head>")
        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<applet", "</applet>")
        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<map", "</map>")

        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<applet", "</applet>")
        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<applet", "</applet>")
        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<applet", "</applet>")
        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<IFRAME", "</IFRAME>")


        RemoveHtmlTag = RemoveTag(RemoveHtmlTag, "<STYLE", "</STYLE>")

        ' Each name is used as a prefix in the loop below. So "a" also strips openings such as
        ' "<area", "b" strips those of "<body" and "<big", and "i" strips those of "<img" and
        ' "<input".
        Dim Tags As New System.Collections.ArrayList
        Dim stag As String
        Dim regstr As String
        Dim regstr2 As String

        Tags.Add("a")
        Tags.Add("b")
        Tags.Add("base")
        Tags.Add("basefont")
        Tags.Add("bdo")
        Tags.Add("bgsound")
        Tags.Add("big")
        Tags.Add("blink")
        Tags.Add("BLOCKQUOTE")
        Tags.Add("body")
        Tags.Add("BUTTON")
        Tags.Add("CAPTION")
        Tags.Add("CENTER")
        Tags.Add("CITE")
        Tags.Add("COL")
        Tags.Add("COLGROUP")
        Tags.Add("DD")
        Tags.Add("DT")
        Tags.Add("DL")
        Tags.Add("DFN")
        Tags.Add("DIR")
        Tags.Add("div")
        Tags.Add("EM")
        Tags.Add("EMBED")
        Tags.Add("FIELDSET")
        Tags.Add("FONT")
        Tags.Add("FORM")
        Tags.Add("FRAMESET")
        Tags.Add("FRAME")
        Tags.Add("H1")
        Tags.Add("H2")
        Tags.Add("H3")
        Tags.Add("H4")
        Tags.Add("H5")
        Tags.Add("H6")
        Tags.Add("HR")
        Tags.Add("html")

        Tags.Add("i")

        Tags.Add("img")
        Tags.Add("input")
        Tags.Add("ISINDEX ")
        Tags.Add("KBD")
        Tags.Add("LABEL")
        Tags.Add("LAYER")
        Tags.Add("LEGEND")
        Tags.Add("LI")
        Tags.Add("LINK")
        Tags.Add("MENU")
        Tags.Add("META")
        Tags.Add("NOFRAMES")
        Tags.Add("NOSCRIPT")
        Tags.Add("NOLAYER")
        Tags.Add("OBJECT")
        Tags.Add("OL")
        Tags.Add("OPTGROUP")
        Tags.Add("OPTION")
        Tags.Add("P")
        Tags.Add("PRE")
        Tags.Add("Q")
        Tags.Add("S")
        Tags.Add("SAMP")
        Tags.Add("SELECT")
        Tags.Add("SMALL")
        Tags.Add("SPAN")
        Tags.Add("STRIKE")
        Tags.Add("STRONG")
        Tags.Add("SUB")
        Tags.Add("SUP")
        Tags.Add("TABLE")
        Tags.Add("TBODY")
        Tags.Add("TD")
        Tags.Add("TEXTAREA")
        Tags.Add("TFOOT")
        Tags.Add("TH")
        Tags.Add("THEAD")
        Tags.Add("TITLE")
        Tags.Add("TR")
        Tags.Add("TT")
        Tags.Add("U")
        Tags.Add("UL")
        Tags.Add("VAR")

        ' Block-closing tags become <br> first, and every <br> becomes CRLF before the tag loop
        ' runs, because the loop's "b" entry would otherwise delete every <br>. A closed table
        ' yields two line breaks and a closed row yields one.
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</tr>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)


        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</table>", "<br><br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</div>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</p>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</COLGROUP>", "<br><br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</DD>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</DL>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</DT>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</DIR>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</LEGEND>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</LABEL>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</LI>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</UL>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "</OL>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' Matches <br>, <br/> and <br /> in any letter case.
        RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, "<br\s*/?>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)


        For ri = 0 To Tags.Count - 1
            stag = Tags(ri)
            ' The lazy ".*?" with Singleline stops at the first ">", even across lines, so an
            ' opening tag split over several lines is removed whole.
            regstr = "\<" + stag + ".*?\>"
            RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, regstr, "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            regstr2 = "</" + stag + ">"
            ' Closing tags become a space rather than nothing, so "<b>x</b>y" reads "x y".
            RemoveHtmlTag = System.Text.RegularExpressions.Regex.Replace(RemoveHtmlTag, regstr2, " ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Next

        RemoveHtmlTag = RemoveHtmlTag.Trim()

        ' Only &nbsp; is decoded, and only after Trim, so spaces made from it at either end
        ' remain.
        RemoveHtmlTag = Replace(RemoveHtmlTag, "&nbsp;", " ", 1, -1, CompareMethod.Binary)
        Exit Function

    End Function
    ''' <summary>
    ''' Removes each span from BeginTag to the nearest following EndTag, ignoring case and crossing
    ''' line breaks. A BeginTag with no EndTag after it is left in place. Both tags go into the
    ''' pattern unescaped.
    ''' </summary>
    Private Function RemoveTag(ByVal strInput As String, ByVal BeginTag As String, ByVal EndTag As String) As String
        RemoveTag = strInput
        Dim s1 As String = BeginTag + ".*?" + EndTag
        RemoveTag = System.Text.RegularExpressions.Regex.Replace(RemoveTag, s1, "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
    End Function 'RemoveTag

    Private Function ProcessLink(ByVal strHtmlBody As String) As String
        ProcessLink = strHtmlBody
        ' Runs before the base URL is trimmed and used, since it may replace m_BaseUrl with a
        ' value found in the body.
        GetBaseUrl(strHtmlBody)
        If m_BaseUrl<>"" Then
            ' One trailing slash is dropped because ReplaceLink always joins with "/". Base "x/"
            ' and href "a.htm" give "x/a.htm".
            If m_BaseUrl.EndsWith("/") Or m_BaseUrl.EndsWith("\") Then
                m_BaseUrl = m_BaseUrl.Substring(0, m_BaseUrl.Length - 1)
            End If
        End If
        Dim regstr As String
        ' Offers four forms of href value: double-quoted, single-quoted, unquoted and ended by
        ' ">", or unquoted and followed by more attributes. strText is the lazy span up to the
        ' first "</a>".
        regstr = "<a\s[^\>]*?href\s*=\s*(""(?<strUrl>\S.*?)"".*?\>(?<strText>.*?)\<\/a\>|'(?<strUrl>\S.*?)'.*?\>(?<strText>.*?)\<\/a\>|(?<strUrl>[^\s\>]*)\>(?<strText>.*?)\<\/a\>|(?<strUrl>.*?)\s.*?\>(?<strText>.*?)\<\/a\>)"
        ' Each whole anchor, from its start tag through "</a>", is replaced by ReplaceLink's
        ' output.
        ProcessLink = System.Text.RegularExpressions.Regex.Replace(ProcessLink, regstr, New System.Text.RegularExpressions.MatchEvaluator(AddressOf ReplaceLink), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
    End Function
    Private Function ReplaceLink(ByVal m As System.Text.RegularExpressions.Match) As String
        Dim Url As String
        Dim Text As String
        Dim RealUrl As String
        Dim RetLink As String
        Url = m.Groups("strUrl").Value
        Text = m.Groups("strText").Value

        If (m_BaseUrl<>"") And (Url.ToLower.IndexOf("http://")=-1) And (Url.ToLower.IndexOf("https://")=-1) And Not Url.ToLower.StartsWith("mailto") Then
            Dim UrlPath As String = Url
            Dim RootUrl As String = m_BaseUrl
            If UrlPath.StartsWith("/") Or UrlPath.StartsWith("\") Then
                UrlPath = UrlPath.Substring(1)
                ' A root-relative link starts at the host of the base, not at its folder.
                RootUrl = System.Text.RegularExpressions.Regex.Replace(m_BaseUrl, "^(\w+://[^/\\]*).*$", "$1")
            End If
            RealUrl = RootUrl + "/" + UrlPath
        Else
            RealUrl = Url
        End If
        ' Keeps the link text and then the URL, each followed by a space. Any tags inside the text
        ' are stripped later by the tag loop.
        RetLink = Text + " " + RealUrl + " "
        Return RetLink
    End Function
    Private Sub GetBaseUrl(ByVal strHtml As String)
        Dim regstr As String
        Dim m As System.Text.RegularExpressions.Match
        ' href must follow the tag name with only whitespace between them. The unquoted form ends
        ' at whitespace or ">".
        regstr = "<base\s*href\s*=\s*(""(?<strUrl>\S.*?)""|'(?<strUrl>\S.*?)'|(?<strUrl>.*?)[\s\>])"
        m = System.Text.RegularExpressions.Regex.Match(strHtml, regstr, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
        ' With no match, m_BaseUrl keeps whatever value the caller set.
        If m.Success Then
            m_BaseUrl = m.Groups("strUrl").Value
        End If
    End Sub

End Class
