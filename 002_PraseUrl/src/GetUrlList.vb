' Pulls link addresses out of an HTML string with regular expressions and turns them into absolute
' addresses. Callers set HtmlBody, and BrowserUrl if wanted, then read BaseUrl, UrlList or
' FullPathUrl; each read parses the stored HTML again, and nothing is cached. Links come from
' anchor href values, with script links and repeats dropped. The base comes from a base tag, or
' else from the folder of BrowserUrl. FullUrl joins each link to that base.
Imports System.Text.RegularExpressions

Public Class GetUrlList
    Private m_HtmlBody As String
    Private m_BrowserUrl As String

    Public WriteOnly Property HtmlBody() As String
        Set(ByVal Value As String)
            m_HtmlBody = Value
        End Set
    End Property

    ''' <summary>
    ''' Recomputed on every read, so it follows later changes to HtmlBody or BrowserUrl.
    ''' </summary>
    Public ReadOnly Property BaseUrl() As String
        Get
            Return GetBaseUrl(m_HtmlBody)
        End Get
    End Property


    Public ReadOnly Property UrlList() As ArrayList
        Get
            Return GetUrlList(m_HtmlBody)
        End Get
    End Property

    Public ReadOnly Property FullPathUrl() As ArrayList
        Get
            Return FullUrl(m_HtmlBody)
        End Get
    End Property

    Public Property BrowserUrl() As String
        Get
            Return m_BrowserUrl
        End Get
        Set(ByVal Value As String)
            m_BrowserUrl = Value
        End Set
    End Property

    Private Sub InitCom()
        m_HtmlBody = ""
        m_BrowserUrl = ""
    End Sub
    Public Sub New()
        InitCom()
    End Sub

    Private Function GetBaseUrl(ByVal strHtml As String) As String
        Dim strUrl As String = ""

        ' Takes the first base tag only. The href may be double-quoted, single-quoted or bare; a
        ' bare value ends at the first whitespace or '>'.
        Dim str_re As String = "<base\s*href\s*=\s*(""(?<strUrl>\S.*?)""|'(?<strUrl>\S.*?)'|(?<strUrl>.*?)[\s\>])"
        Dim mc As Match
        mc = Regex.Match(strHtml, str_re, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If mc.Success Then
            strUrl = mc.Groups("strUrl").Value
        End If

        ' With no base tag, the folder of the address the page was loaded from is used (its file
        ' name and query are cut off), so BrowserUrl must be set before reading.
        If strUrl = "" Then
            If m_BrowserUrl <> "" Then
                strUrl = Regex.Replace(m_BrowserUrl, "^(\w+://[^/?#]*/([^?#]*/)?)[^/?#]*([?#].*)?$", "$1")
            End If
        End If

        Return strUrl

    End Function

    Private Function GetUrlList(ByVal strHtml As String) As ArrayList
        Dim theArraylist As New ArrayList
        Dim str_re As String = "<a\s.*?href\s*=\s*(""(?<strUrl>\S.*?)""|'(?<strUrl>\S.*?)'|(?<strUrl>.*?)[\s\>])" '页面链接的正则表达式
        Dim mc As MatchCollection
        mc = Regex.Matches(strHtml, str_re, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        For Each m As Match In mc
            Dim UrlValue As String = m.Groups("strUrl").Value
            Dim UrlLength As Integer
            ' Only the first 15 characters are checked, so "javascript" appearing later in a long
            ' address does not exclude it.
            If UrlValue.Length > 15 Then
                UrlLength = 15
            Else
                UrlLength = UrlValue.Length
            End If
            Dim Url As String = UrlValue.Substring(0, UrlLength)
            If Url.ToLower.IndexOf("javascript") = -1 Then
                theArraylist.Add(UrlValue)
            End If
        Next
        theArraylist = RemoveDup(theArraylist)
        Return theArraylist
    End Function
    Private Function FullUrl(ByVal strHtmlBody As String) As ArrayList
        Dim theFullArraylist As New ArrayList
        Dim theArraylist As New ArrayList
        theArraylist = GetUrlList(strHtmlBody)
        theFullArraylist = New ArrayList
        If GetBaseUrl(strHtmlBody) = "" Then
            theFullArraylist = theArraylist
            Return theFullArraylist
        End If

        Dim strBaseUrl As String = GetBaseUrl(strHtmlBody)
        ' One trailing separator is trimmed so that the "/" added below is not doubled.
        If strBaseUrl.EndsWith("/") Or strBaseUrl.EndsWith("\") Then
            strBaseUrl = strBaseUrl.Substring(0, strBaseUrl.Length - 1)
        End If

        Dim i As Integer
        For i = 0 To theArraylist.Count - 1
            Dim strUrl As String = theArraylist(i)
            Dim strNewUrl As String
            ' Any link containing "http" anywhere, in any case, is treated as already absolute and
            ' kept as it is.
            If strUrl.ToLower.IndexOf("http") = -1 Then
                Dim strRootUrl As String = strBaseUrl
                If strUrl.StartsWith("/") Or strUrl.StartsWith("\") Then
                    strUrl = strUrl.Substring(1, strUrl.Length - 1)
                    ' A root-relative link starts at the host of the base, not at its folder.
                    strRootUrl = Regex.Replace(strBaseUrl, "^(\w+://[^/\\]*).*$", "$1")
                End If
                strNewUrl = strRootUrl + "/" + strUrl
            Else
                strNewUrl = strUrl
            End If

            theFullArraylist.Add(strNewUrl)
        Next
        Return theFullArraylist
    End Function

    ''' <summary>
    ''' Unlike the list version, the base is used exactly as given and is not trimmed. The result is
    ''' returned as an untyped Object.
    ''' </summary>
    Public Function FullUrl(ByVal fUrl As String, ByVal fBaseUrl As String)
        Dim strNewUrl As String
        Dim strUrl As String
        strUrl = fUrl
        If strUrl.ToLower.IndexOf("http") = -1 Then
            Dim strRootUrl As String = fBaseUrl
            If strUrl.StartsWith("/") Or strUrl.StartsWith("\") Then
                strUrl = strUrl.Substring(1, strUrl.Length - 1)
                ' A root-relative link starts at the host of the base, not at its folder.
                strRootUrl = Regex.Replace(fBaseUrl, "^(\w+://[^/\\]*).*$", "$1")
            End If
            strNewUrl = strRootUrl + "/" + strUrl
        Else
            strNewUrl = strUrl
        End If
        Return strNewUrl
    End Function

    ''' <summary>
    ''' Works on the caller's list itself and keeps the first of each equal string, in order;
    ''' comparison is case-sensitive. Example: [a,b,a,a] becomes [a,b].
    ''' </summary>
    Private Function RemoveDup(ByVal AL As ArrayList) As ArrayList
        Dim theArraylist As New ArrayList
        theArraylist = AL
        Dim j, i As Integer
        For i = 0 To theArraylist.Count - 1
            If i < 0 Then
                i = 0
            End If
            If i = theArraylist.Count - 1 Then
                Exit For
            End If
            Dim lintIndex As Integer = theArraylist.IndexOf(theArraylist(i), i + 1)
            If lintIndex > i Then
                theArraylist.RemoveAt(lintIndex)
                ' Stepping back makes the same index be checked again after the loop increments,
                ' so a third copy is also found.
                i = i - 1
            End If
        Next
        Return theArraylist
    End Function

End Class
