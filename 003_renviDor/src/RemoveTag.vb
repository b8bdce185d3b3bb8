' Turns HTML into plain text. A caller sets HtmlBody, and optionally BaseUrl, then reads
' ReturnText, which reruns the whole conversion on each read. The conversion first rewrites each
' anchor as its text followed by its URL, made absolute against the base URL where it can be. It
' then deletes whole blocks such as scripts, comments and the head, turns block closings and <br>
' into line breaks, and strips the remaining listed tags. The base URL is shared state: a <base
' href> found in the body replaces it and one trailing slash is cut, so BaseUrl can read back
' changed after a conversion.
Imports System
Imports System.Collections
Imports System.Text
Imports System.Web


Public Class RemoveTag

#Region "Fieds"
    Private m_HtmlBody As String = ""
    Private m_ReturnText As String = ""

    ''' <summary>
    ''' Set through BaseUrl, but a conversion overwrites it when the body has a &lt;base href&gt;.
    ''' One trailing "/" or "\" is cut before it is used.
    ''' </summary>
    Private m_BaseUrl As String = ""

#End Region

#Region "Property"

    Public Property BaseUrl() As String
        Get
            Return m_BaseUrl
        End Get
        Set(ByVal Value As String)
            m_BaseUrl = Value
        End Set
    End Property

    Public Property HtmlBody() As String
        Get
            Return m_HtmlBody
        End Get
        Set(ByVal Value As String)
            m_HtmlBody = Value
        End Set
    End Property

    Public ReadOnly Property ReturnText() As String
        Get
            ' Not cached: each read converts m_HtmlBody again and may change m_BaseUrl as a side
            ' effect.
            Return RemoveHtmlTag(m_HtmlBody)
        End Get


    End Property

#End Region

#Region "Function"


    Private Function RemoveHtmlTag(ByVal fHtml As String) As String
        ' In VB, Nothing compares equal to "", so a null body also returns "". In that case
        ' ProcessLink is not run and BaseUrl stays as it was.
        If fHtml = "" Then Return ""
        ' The whitespace pass below works on non-overlapping pairs: four spaces become two, and a
        ' lone CRLF becomes one space.
        Dim strHtml As String = fHtml
        'remove some blink
        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "\s\s", " ")
        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "\r\n", "")
        ' Links must be rewritten before any tag is stripped. The tag loop deletes <a ...> tags,
        ' which would lose the URL. ProcessLink must also read <base href> before the <head> block
        ' is removed below.
        strHtml = ProcessLink(strHtml)

        ' Remove script
        strHtml = RemoveCustomTag(strHtml, "<script", "</script>")

        ' Each block is removed from its opening prefix to the nearest closing text, content
        ' included. An opening with no closing is left for the tag loop, which drops only the tag
        ' itself.
        strHtml = RemoveCustomTag(strHtml, "<!--", "-->")
        strHtml = RemoveCustomTag(strHtml, "<head", "</head>")
        strHtml = RemoveCustomTag(strHtml, "<applet", "</applet>")
        strHtml = RemoveCustomTag(strHtml, "<map", "</map>")
        strHtml = RemoveCustomTag(strHtml, "<applet", "</applet>")

        strHtml = RemoveCustomTag(strHtml, "<applet", "</applet>")
        strHtml = RemoveCustomTag(strHtml, "<applet", "</applet>")

        strHtml = RemoveCustomTag(strHtml, "<IFRAME", "</IFRAME>")

        strHtml = RemoveCustomTag(strHtml, "<STYLE", "</STYLE>")

        Dim sStartRegExp, SEndRegExp As String

        ' Each entry is used as a tag-name prefix, case-insensitively, in the loop below.
        Dim arrTags As New ArrayList
        arrTags.Add("a")
        arrTags.Add("b")
        arrTags.Add("base")
        arrTags.Add("basefont")
        arrTags.Add("bdo")
        arrTags.Add("bgsound")
        arrTags.Add("big")
        arrTags.Add("blink")
        arrTags.Add("BLOCKQUOTE")
        arrTags.Add("body")
        arrTags.Add("BUTTON")
        arrTags.Add("CAPTION")
        arrTags.Add("CENTER")
        arrTags.Add("CITE")
        arrTags.Add("COL")
        arrTags.Add("COLGROUP")
        arrTags.Add("DD")
        arrTags.Add("DT")
        arrTags.Add("DL")
        arrTags.Add("DFN")
        arrTags.Add("DIR")
        arrTags.Add("div")
        arrTags.Add("EM")
        arrTags.Add("EMBED")
        arrTags.Add("FIELDSET")
        arrTags.Add("FONT")
        arrTags.Add("FORM")
        arrTags.Add("FRAMESET")
        arrTags.Add("FRAME")
        arrTags.Add("H1")
        arrTags.Add("H2")
        arrTags.Add("H3")
        arrTags.Add("H4")
        arrTags.Add("H5")
        arrTags.Add("H6")
        arrTags.Add("HR")
        arrTags.Add("html")
        arrTags.Add("i")
        arrTags.Add("img")
        arrTags.Add("input")
        arrTags.Add("ISINDEX ")
        arrTags.Add("KBD")
        arrTags.Add("LABEL")
        arrTags.Add("LAYER")
        arrTags.Add("LEGEND")
        arrTags.Add("LI")
        arrTags.Add("LINK")
        arrTags.Add("MENU")
        arrTags.Add("META")
        arrTags.Add("NOFRAMES")
        arrTags.Add("NOSCRIPT")
        arrTags.Add("NOLAYER")
        arrTags.Add("OBJECT")
        arrTags.Add("OL")
        arrTags.Add("OPTGROUP")
        arrTags.Add("OPTION")
        arrTags.Add("P")
        arrTags.Add("PRE")
        arrTags.Add("Q")
        arrTags.Add("S")
        arrTags.Add("SAMP")
        arrTags.Add("SELECT")
        arrTags.Add("SMALL")
        arrTags.Add("SPAN")
        arrTags.Add("STRIKE")
        arrTags.Add("STRONG")
        arrTags.Add("SUB")
        arrTags.Add("SUP")
        arrTags.Add("TABLE")
        arrTags.Add("TBODY")
        arrTags.Add("TD")
        arrTags.Add("TEXTAREA")
        arrTags.Add("TFOOT")
        arrTags.Add("TH")
        arrTags.Add("THEAD")
        arrTags.Add("TITLE")
        arrTags.Add("TR")
        arrTags.Add("TT")
        arrTags.Add("U")
        arrTags.Add("UL")
        arrTags.Add("VAR")


        ' Closing tags of rows, paragraphs, lists and similar blocks become <br> before the <br>
        ' conversion and before the tag loop. Without this, the loop would turn them into a single
        ' space. A table end gives a blank line.
        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</tr>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</table>", "<br><br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</div>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</p>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</COLGROUP>", "<br><br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</DD>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</DL>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</DT>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</DIR>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</LEGEND>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</LABEL>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</LI>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</UL>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "</OL>", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        '------------------------------------------------convert br
        strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, "<br\s*/?>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' Opening tags are deleted and closing tags become a space, so "<td>a</td><td>b</td>"
        ' gives "a b ", which the later Trim cuts to "a b".
        For i As Integer = 0 To arrTags.Count - 1
            Dim strTmp As String = arrTags(i)

            ' Opening tags are matched by prefix, so "b" also removes <body> and
            ' <blockquote>, and "i" removes <img>, <input> and <iframe>. A '>' inside an attribute
            ' value ends the match early.
            sStartRegExp = "\<" & strTmp & ".*?\>"
            strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, sStartRegExp, "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            SEndRegExp = "</" & strTmp & ">"
            strHtml = System.Text.RegularExpressions.Regex.Replace(strHtml, SEndRegExp, " ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Next


        ' Trimming comes before the &nbsp; replacement, so a leading or trailing &nbsp; still
        ' leaves a space. Other entities stay encoded.
        strHtml = strHtml.Trim

        ' &nbsp; is the only entity decoded here.
        strHtml = Replace(strHtml, "&nbsp;", " ")

        Return strHtml
    End Function
    ''' <summary>
    ''' Remove tags begin with BeginTag, end EndTag
    ''' </summary>
    Private Function RemoveCustomTag(ByVal strInput As String, ByVal BeginTag As String, ByVal EndTag As String) As String
        Dim strOut As String
        strOut = strInput
        ' BeginTag and EndTag go into the pattern unescaped. Lazy matching removes each block
        ' separately: "<script>x</script>keep<script>y</script>" leaves "keep". Because BeginTag
        ' is a prefix, "<head" also matches "<header".
        Dim strRegExp As String = BeginTag & ".*?" & EndTag
        strOut = System.Text.RegularExpressions.Regex.Replace(strOut, strRegExp, "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
        Return strOut
    End Function

#End Region

#Region " Convert Link "
    ''' <summary>
    ''' if there is a base url, put it before relative urls in links, and replace each link by its text and url
    ''' </summary>
    Private Function ProcessLink(ByVal strHtmlBody As String) As String
        Dim strHtmlTmp As String = strHtmlBody

        ' Only the first <base href> in the original body is used. When none matches, the base set
        ' by the caller or by an earlier conversion is kept.
        Call GetBaseUrl(strHtmlBody)
        If m_BaseUrl <> "" Then
            If (m_BaseUrl.EndsWith("/")) Or (m_BaseUrl.EndsWith("\")) Then
                m_BaseUrl = m_BaseUrl.Substring(0, m_BaseUrl.Length - 1)
            End If
        End If

        Dim sRegexp As String
        ' The alternatives take the href value as double-quoted, single-quoted, unquoted and
        ' followed by ">", or unquoted and followed by more attributes. strText runs to the first
        ' "</a>" and may still hold inner tags, which the tag loop strips later. Anchors without
        ' href do not match, so they keep only their text.
        sRegexp = "<a\s[^\>]*?href\s*=\s*(""(?<strUrl>\S.*?)"".*?\>(?<strText>.*?)\<\/a\>|'(?<strUrl>\S.*?)'.*?\>(?<strText>.*?)\<\/a\>|(?<strUrl>[^\s\>]*)\>(?<strText>.*?)\<\/a\>|(?<strUrl>.*?)\s.*?\>(?<strText>.*?)\<\/a\>)"

        strHtmlTmp = System.Text.RegularExpressions.Regex.Replace(strHtmlTmp, sRegexp, AddressOf Me.ReplaceLink, System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)


        Return strHtmlTmp
    End Function
    ''' <summary>
    ''' replace link here
    ''' </summary>
    Private Function ReplaceLink(ByVal m As System.Text.RegularExpressions.Match) As String
        Dim strOutput As String
        strOutput = m.Value
        Dim strUrl As String
        strUrl = m.Groups("strUrl").Value
        Dim strText As String
        strText = m.Groups("strText").Value
        If m_BaseUrl <> "" And strUrl.ToLower.IndexOf("http://") = -1 And strUrl.ToLower.IndexOf("https://") = -1 And Not strUrl.ToLower.StartsWith("mailto") Then

            Dim strOldUrl As String = strUrl
            Dim strRootUrl As String = m_BaseUrl
            If (strOldUrl.StartsWith("/")) Or (strOldUrl.StartsWith("\")) Then
                strOldUrl = strOldUrl.Substring(1)
                ' A root-relative link starts at the host of the base, not at its folder.
                strRootUrl = System.Text.RegularExpressions.Regex.Replace(m_BaseUrl, "^(\w+://[^/\\]*).*$", "$1")
            End If
            strUrl = strRootUrl + "/" + strOldUrl

        End If

        strOutput = strText & " " & strUrl & " "
        Return strOutput
    End Function

    ''' <summary>
    ''' get BASE url
    ''' </summary>
    Private Sub GetBaseUrl(ByVal strHtml As String)
        Dim sRegexp As String

        ' Matches only when href is the first attribute after "<base". An unquoted value ends at
        ' whitespace or ">".
        sRegexp = "<base\s*href\s*=\s*(""(?<strUrl>\S.*?)""|'(?<strUrl>\S.*?)'|(?<strUrl>.*?)[\s\>])"
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(strHtml, sRegexp, System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If (m.Success) Then m_BaseUrl = m.Groups("strUrl").Value
    End Sub

#End Region

#Region "Constructor"


    Public Sub New()
    End Sub
#End Region

End Class
