Imports Xunit

Public Class LibraryTests

    ' 001: the HTML of a mail becomes its text part; a link becomes "text url".
    <Fact>
    Public Sub RemoveTagTurnsHtmlIntoText()
        Dim rt As New HtmlToText.RemoveTag
        rt.HtmlBody = "<html><head><title>t</title></head><body><p>Hello <b>World</b></p><a href=""http://example.com/x"">Site</a></body></html>"
        Dim text As String = rt.ReturnText
        Assert.Contains("Hello World", text)
        Assert.Contains("Site http://example.com/x", text)
        Assert.DoesNotContain("<", text)

        ' With a base: a named anchor before text, self-closing line breaks, an unquoted href before
        ' other attributes, secure, mail and root-relative links (003's and 004's copies alike).
        For Each copy As Object In New Object() {New HtmlToText.RemoveTag, New renviDor.RemoveTag, New mailing.RemoveTag}
            copy.HtmlBody = "<base href=""http://example.com/news/""><a name=""top""></a>Intro<br/>Next<br /><a href=http://example.com/u class=x>U</a> <a href=""https://example.com/s"">S</a> <a href=""mailto:a@example.com"">M</a> <a href=""/r.html"">R</a>"
            Assert.Equal("Intro" & vbCrLf & "Next" & vbCrLf & "U http://example.com/u  S https://example.com/s  M mailto:a@example.com  R http://example.com/r.html", copy.ReturnText)
        Next
    End Sub

    ' 002: the links of a newsletter, its base URL and the links made absolute against it.
    <Fact>
    Public Sub GetUrlListGivesLinksBaseAndAbsoluteUrls()
        Dim g As New PraseUrl.GetUrlList
        g.HtmlBody = "<base href=""http://example.com/news/""><a href=""a.html"">a</a> <a href='/b.html'>b</a> <a href=""javascript:x()"">j</a> <a href=""http://other.example/c"">c</a> <a href=""a.html"">again</a>"
        Assert.Equal("http://example.com/news/", g.BaseUrl)
        Assert.Equal(New String() {"a.html", "/b.html", "http://other.example/c"}, g.UrlList.ToArray(GetType(String)))
        Assert.Equal(New String() {"http://example.com/news/a.html", "http://example.com/b.html", "http://other.example/c"}, g.FullPathUrl.ToArray(GetType(String)))
        ' Without a base tag, links are taken relative to the folder of the page's address.
        g = New PraseUrl.GetUrlList
        g.BrowserUrl = "http://example.com/news/index.html"
        g.HtmlBody = "<a href=""a.html"">a</a>"
        Assert.Equal(New String() {"http://example.com/news/a.html"}, g.FullPathUrl.ToArray(GetType(String)))
    End Sub
End Class
