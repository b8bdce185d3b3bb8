' Converts an HTML string into plain text through a fixed chain of regular-expression
' replacements. A caller sets HtmlBody, and optionally BaseUrl, then reads ReturnText, which
' reruns the whole chain on every read. Anchors are first rewritten as their text followed by a
' URL, made absolute against the page's own base tag when present, else against BaseUrl. Then
' whole elements such as scripts, comments and head are dropped with their content, closing block
' tags become line breaks, and the remaining listed tags are stripped. The base URL is shared
' state, so reading ReturnText can replace the BaseUrl a caller set.
Imports System.Text.RegularExpressions

Public Class RemoveTag
    Private m_HtmlBody As String = ""
    Private m_ReturnText As String = ""
	''' <summary>
	''' ProcessLink may overwrite this with the page's base href and trims one trailing slash or
	''' backslash, so after ReturnText is read it can differ from what was assigned.
	''' </summary>
	Private m_BaseUrl As String = ""

    Public Property BaseUrl() As String
        Get
            Return m_BaseUrl
        End Get
        Set(ByVal Value As String)
            m_BaseUrl = Value
        End Set
    End Property

    Public  Property HtmlBody() As String
        Get
            Return m_HtmlBody
        End Get
        Set(ByVal Value As String)
            m_HtmlBody = Value
        End Set
    End Property


	''' <summary>
	''' Computed anew from the current HtmlBody on each read; nothing is cached.
	''' </summary>
	Public ReadOnly Property ReturnText() As String
		Get
			Return RemoveHtmlTag(m_HtmlBody)
		End Get
	End Property

    Private Function RemoveHtmlTag(ByVal fHtml As String) As String

        ' Empty input skips the whole pipeline, including the base-URL lookup.
        If (fHtml = "") Then
            Return ""
        End If

        Dim strInput As String = fHtml

        ' Pairs are replaced without overlap, so "a\r\nb" becomes "a b" and three spaces become
        ' two.
        strInput = Regex.Replace(strInput, "\s\s", " ")
        strInput = Regex.Replace(strInput, "\r\n", "")

        'Process Link

        strInput = ProcessLink(strInput)


        ' Runs after ProcessLink so that GetBaseUrl still sees a base tag inside the head before
        ' the head is dropped, and so that anchors are converted before the loop strips a tags.
        strInput = RemoveTag(strInput, "<script", "</script>")

        strInput = RemoveTag(strInput, "<!--", "-->")
        strInput = RemoveTag(strInput, "<head", "</head>")
        strInput = RemoveTag(strInput, "<applet", "</applet>")
        strInput = RemoveTag(strInput, "<map", "</map>")
        strInput = RemoveTag(strInput, "<applet", "</applet>")
        strInput = RemoveTag(strInput, "<applet", "</applet>")

        strInput = RemoveTag(strInput, "<applet", "</applet>")

        strInput = RemoveTag(strInput, "<IFRAME", "</IFRAME>")
        strInput = RemoveTag(strInput, "<STYLE", "</STYLE>")

        Dim i As Integer
        Dim strTag As String
        Dim strBeginTag As String
        Dim strEndTag As String
        ' The loop matches these names as prefixes and ignores case, so "b" also strips <br>,
        ' <body> and <blockquote> start tags, and "i" strips <img>, <input> and <iframe>.
        Dim alTag As New ArrayList()

        alTag.Add("a")
        alTag.Add("b")
        alTag.Add("base")
        alTag.Add("basefont")
        alTag.Add("bdo")
        alTag.Add("bgsound")
        alTag.Add("big")
        alTag.Add("blink")
        alTag.Add("BLOCKQUOTE")
        alTag.Add("body")
        alTag.Add("BUTTON")
        alTag.Add("CAPTION")

        alTag.Add("CENTER")
        alTag.Add("CITE")
        alTag.Add("COL")
        alTag.Add("COLGROUP")
        alTag.Add("DD")
        alTag.Add("DT")
        alTag.Add("DL")
        alTag.Add("DFN")
        alTag.Add("DIR")

        alTag.Add("div")
        alTag.Add("EM")
        alTag.Add("EMBED")
        alTag.Add("FIELDSET")
        alTag.Add("FONT")
        alTag.Add("FORM")
        alTag.Add("FRAMESET")
        alTag.Add("FRAME")
        alTag.Add("H1")
        alTag.Add("H2")
        alTag.Add("H3")
        alTag.Add("H4")
        alTag.Add("H5")

        alTag.Add("H6")
        alTag.Add("HR")
        alTag.Add("html")
        alTag.Add("i")
        alTag.Add("img")
        alTag.Add("input")
        alTag.Add("ISINDEX ")
        alTag.Add("KBD")
        alTag.Add("LABEL")
        alTag.Add("LAYER")
        alTag.Add("LEGEND")
        alTag.Add("LI")
        alTag.Add("LINK")
        alTag.Add("MENU")
        alTag.Add("META")
        alTag.Add("NOFRAMES")
        alTag.Add("NOSCRIPT")
        alTag.Add("NOLAYER")
        alTag.Add("OBJECT")
        alTag.Add("OL")
        alTag.Add("OPTGROUP")
        alTag.Add("OPTION")
        alTag.Add("P")
        alTag.Add("PRE")
        alTag.Add("Q")
        alTag.Add("S")
        alTag.Add("SAMP")
        alTag.Add("SELECT")
        alTag.Add("SMALL")
        alTag.Add("SPAN")
        alTag.Add("STRIKE")
        alTag.Add("STRONG")
        alTag.Add("SUB")
        alTag.Add("SUP")
        alTag.Add("TABLE")
        alTag.Add("TBODY")
        alTag.Add("TD")
        alTag.Add("TEXTAREA")
        alTag.Add("TFOOT")
        alTag.Add("TH")
        alTag.Add("THEAD")
        alTag.Add("TITLE")
        alTag.Add("TR")
        alTag.Add("TT")
        alTag.Add("U")
        alTag.Add("UL")
        alTag.Add("VAR")


        ' These closing tags must become <br> before the loop, which would otherwise turn them
        ' into a single space; tables and column groups get two breaks.
        strInput = Regex.Replace(strInput, "</tr>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</table>", "<br><br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</div>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</p>", "<br>", RegexOptions.IgnoreCase)

        strInput = Regex.Replace(strInput, "</COLGROUP>", "<br><br>", RegexOptions.IgnoreCase)

        strInput = Regex.Replace(strInput, "</DD>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</DL>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</DT>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</DIR>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</LEGEND>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</LABEL>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</LI>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</UL>", "<br>", RegexOptions.IgnoreCase)
        strInput = Regex.Replace(strInput, "</OL>", "<br>", RegexOptions.IgnoreCase)


        ' Handles <br>, <br/> and <br />; it must run before the loop, because the pattern for "b"
        ' would also match <br> and delete it.
        strInput = Regex.Replace(strInput, "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase)

        For i = 0 To alTag.Count - 1
            strTag = CStr(alTag(i))

            ' The lazy match stops at the first >, and with Singleline a start tag that spans
            ' several lines is removed whole.
            strBeginTag = "\<" + strTag + ".*?\>"

            strInput = Regex.Replace(strInput, strBeginTag, "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)

            strEndTag = "</" + strTag + ">"

            ' A space keeps neighbouring words apart, so "<b>one</b>two" becomes "one two".
            strInput = Regex.Replace(strInput, strEndTag, " ", RegexOptions.IgnoreCase)

        Next


        strInput = strInput.Trim()
        ' Only &nbsp; is decoded; other entities stay as written.
        strInput = Replace(strInput, "&nbsp;", " ")

        Return strInput

    End Function


    Private Function RemoveTag(ByVal strInput As String, ByVal BeginTag As String, ByVal EndTag As String) As String
        Dim strOut As String
        strOut = strInput
        ' The lazy .*? stops at the first EndTag, so content goes with the element and, for nested
        ' "<map><map></map></map>", one "</map>" is left. The markers are inserted as regex text
        ' without escaping.
        Dim strPattern As String = BeginTag + ".*?" + EndTag
        strOut = Regex.Replace(strOut, strPattern, "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return strOut
    End Function

	Private Function ProcessLink(ByVal strHtmlBody As String) As String
		Dim strOut As String
		strOut = strHtmlBody
		' When the page has a base tag, its href replaces any BaseUrl the caller set.
		GetBaseUrl(strHtmlBody)
		If m_BaseUrl <> "" Then
			If m_BaseUrl.EndsWith("/") Or m_BaseUrl.EndsWith("\") Then
				m_BaseUrl = m_BaseUrl.Substring(0, m_BaseUrl.Length - 1)
			End If
		End If
		' Alternatives cover a double-quoted, single-quoted, unquoted-to-> and
		' unquoted-to-whitespace href, each capturing the text up to </a>; inner tags in that text
		' are stripped later.
		Dim strPattern As String = "<a\s[^\>]*?href\s*=\s*(""(?<strUrl>\S.*?)"".*?\>(?<strText>.*?)\<\/a\>|'(?<strUrl>\S.*?)'.*?\>(?<strText>.*?)\<\/a\>|(?<strUrl>[^\s\>]*)\>(?<strText>.*?)\<\/a\>|(?<strUrl>.*?)\s.*?\>(?<strText>.*?)\<\/a\>)"
		strOut = Regex.Replace(strOut, strPattern, AddressOf ReplaceLink, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
		Return strOut
	End Function

	Private Function ReplaceLink(ByVal m As Match) As String
		Dim strLink As String = m.Value
		Dim strMatchUrl As String = m.Groups("strUrl").Value
		Dim strMatchText As String = m.Groups("strText").Value
		Dim newUrl As String
		If m_BaseUrl <> "" And strMatchUrl.ToLower().IndexOf("http://") = - 1 And strMatchUrl.ToLower().IndexOf("https://") = - 1 And Not strMatchUrl.ToLower().StartsWith("mailto") Then
			Dim strUrlPath As String = strMatchUrl
			Dim strRootUrl As String = m_BaseUrl
			If strUrlPath.StartsWith("/") Or strUrlPath.StartsWith("\") Then
				strUrlPath = strUrlPath.Substring(1)
				' A root-relative link starts at the host of the base, not at its folder.
				strRootUrl = Regex.Replace(m_BaseUrl, "^(\w+://[^/\\]*).*$", "$1")
			End If
			newUrl = strRootUrl + "/" + strUrlPath
		Else
			newUrl = strMatchUrl
		End If
		strLink = strMatchText + " " + newUrl + " "
		Return strLink
	End Function

	Private Sub GetBaseUrl(ByVal strHtml As String)
		' Matches only when href is the first attribute; \s* also accepts "<basehref=". The
		' unquoted form ends at whitespace or >.
		Dim strPattern As String = "<base\s*href\s*=\s*(""(?<strUrl>\S.*?)""|'(?<strUrl>\S.*?)'|(?<strUrl>.*?)[\s\>])"

		Dim m As Match = Regex.Match(strHtml, strPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
		' With no match, m_BaseUrl keeps its current value; with several base tags, the first one
		' wins.
		If m.Success Then
			m_BaseUrl = m.Groups("strUrl").Value
		End If
	End Sub

End Class
