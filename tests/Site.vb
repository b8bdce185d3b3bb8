Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' A browser of the running site (scripts/web.sh, port WEB_PORT or 80): one cookie jar, the last page,
''' and its form posted back with the fields the page rendered. A web test class is one such browser.
''' </summary>
Public Class Browser
    Public Shared ReadOnly Site As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("WEB_PORT"), "80") & "/"
    Private ReadOnly Jar As New CookieContainer
    Public Html As String
    Public Url As String
    Public Disposition As String
    Public UserAgent As String = "Mozilla/5.0 (X11; Linux x86_64; rv:115.0) Gecko/20100101 Firefox/115.0"

    Public Sub New()
        TestDatabase.Install()
    End Sub

    Public Function SignIn(Optional ByVal user As String = "admin", Optional ByVal password As String = "admin") As Browser
        Open("login.aspx")
        PostBack("txtUser", user, "txtPass", password, "Button1", "Sign in")
        Assert.DoesNotContain("login.aspx", Url.ToLower())
        Return Me
    End Function

    Public Function Open(ByVal target As String, Optional ByVal follow As Boolean = True, Optional ByVal body As Byte() = Nothing, Optional ByVal type As String = Nothing) As HttpWebResponse
        Dim req As HttpWebRequest = CType(WebRequest.Create(If(target.StartsWith("http"), target, Site & target)), HttpWebRequest)
        req.CookieContainer = Jar
        req.AllowAutoRedirect = follow
        req.UserAgent = UserAgent
        req.Timeout = 120000
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = type
            Using s As Stream = req.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using
        End If
        Dim r As HttpWebResponse
        Try
            r = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            Using sr As New StreamReader(ex.Response.GetResponseStream())
                Throw New Exception(target & ": " & ex.Message & vbCrLf & sr.ReadToEnd(), ex)
            End Using
        End Try
        Using sr As New StreamReader(r.GetResponseStream(), Encoding.UTF8)
            Html = sr.ReadToEnd()
        End Using
        Url = r.ResponseUri.ToString()
        Disposition = r.Headers("Content-Disposition")
        r.Close()
        Return r
    End Function

    ''' <summary>The fields the browser would post for the page's form (buttons only when named), the
    ''' name/value pairs given replacing those of that name (Nothing drops it; a name given twice posts both).</summary>
    Private Function Form(ByVal pairs() As String) As List(Of KeyValuePair(Of String, String))
        Dim f As New List(Of KeyValuePair(Of String, String))
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim type As String = If(Attr(m.Value, "type"), "text").ToLower()
            If type = "submit" OrElse type = "button" OrElse type = "image" OrElse type = "file" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\schecked\b", RegexOptions.IgnoreCase) Then Continue For
            f.Add(New KeyValuePair(Of String, String)(Attr(m.Value, "name"), If(Attr(m.Value, "value"), If(type = "checkbox" OrElse type = "radio", "on", ""))))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            f.Add(New KeyValuePair(Of String, String)(Attr(m.Value, "name"), WebUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value, "^\r?\n", ""))))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*>.*?</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim opts As MatchCollection = Regex.Matches(m.Value, "<option\b[^>]*\sselected\b[^>]*>", RegexOptions.IgnoreCase)
            If opts.Count = 0 AndAlso Not m.Value.Contains("multiple") Then opts = Regex.Matches(m.Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            For Each o As Match In opts
                f.Add(New KeyValuePair(Of String, String)(Attr(m.Value, "name"), Attr(o.Value, "value")))
                If Not m.Value.Contains("multiple") Then Exit For
            Next
        Next
        Dim given As New HashSet(Of String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            Dim name As String = pairs(i)
            If given.Add(name) Then f.RemoveAll(Function(p) p.Key = name)
            If pairs(i + 1) IsNot Nothing Then f.Add(New KeyValuePair(Of String, String)(name, pairs(i + 1)))
        Next
        f.RemoveAll(Function(p) p.Key Is Nothing)
        Return f
    End Function

    Private Function Action() As String
        Dim a As String = WebUtility.HtmlDecode(Attr(Regex.Match(Html, "<form\b[^>]*>", RegexOptions.IgnoreCase).Value, "action"))
        Return New Uri(New Uri(Url), a).ToString()
    End Function

    ' WebUtility, not System.Web's HttpUtility: on Mono that one puts the web configuration in place of
    ' this process's App.config, whose DnsMxServer the service code run by other tests reads.
    ''' <summary>Posts the page's form back, with the name/value pairs given (see Form).</summary>
    Public Sub PostBack(ByVal ParamArray pairs() As String)
        Dim sb As New StringBuilder
        For Each p As KeyValuePair(Of String, String) In Form(pairs)
            sb.Append(If(sb.Length = 0, "", "&")).Append(WebUtility.UrlEncode(p.Key)).Append("=").Append(WebUtility.UrlEncode(p.Value))
        Next
        Open(Action(), body:=Encoding.UTF8.GetBytes(sb.ToString()), type:="application/x-www-form-urlencoded")
    End Sub

    ''' <summary>Posts the form as multipart/form-data with a file in the file input named field.</summary>
    Public Sub Upload(ByVal field As String, ByVal fileName As String, ByVal content As String, ByVal ParamArray pairs() As String)
        Dim boundary As String = "----" & System.Guid.NewGuid().ToString("N")
        Dim sb As New StringBuilder
        For Each p As KeyValuePair(Of String, String) In Form(pairs)
            sb.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & p.Key & """" & vbCrLf & vbCrLf & p.Value & vbCrLf)
        Next
        sb.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & field & """; filename=""" & fileName & """" & vbCrLf)
        sb.Append("Content-Type: text/csv" & vbCrLf & vbCrLf & content & vbCrLf & "--" & boundary & "--" & vbCrLf)
        Open(Action(), body:=Encoding.UTF8.GetBytes(sb.ToString()), type:="multipart/form-data; boundary=" & boundary)
    End Sub

    Public Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\s" & name & "\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>""']+))", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return WebUtility.HtmlDecode(m.Groups(1).Value & m.Groups(2).Value & m.Groups(3).Value)
    End Function

    ''' <summary>The value the form posts for a field (Nothing when none); with a tag, the shown
    ''' content of the element of that tag with this id.</summary>
    Public Function Field(ByVal id As String, Optional ByVal tag As String = Nothing) As String
        If tag Is Nothing Then Return Form(New String() {}).Find(Function(p) p.Key = id).Value
        Dim m As Match = Regex.Match(Html, "<" & tag & "\b[^>]*\s(?:id|name)=""" & id & """[^>]*>(.*?)</" & tag & ">", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Assert.True(m.Success, id & " not on the page " & Url)
        Return If(tag = "table", m.Groups(1).Value, WebUtility.HtmlDecode(m.Groups(1).Value))
    End Function

    ''' <summary>The address of the first link on the page with this text (and this in its address).</summary>
    Public Function Link(ByVal text As String, Optional ByVal within As String = "") As String
        Dim m As Match = Regex.Match(Html, "<a\b[^>]*\shref=""([^""]*" & within & "[^""]*)""[^>]*>" & text & "</a>")
        Assert.True(m.Success, "no link " & text & " on " & Url)
        Return New Uri(New Uri(Url), WebUtility.HtmlDecode(m.Groups(1).Value)).ToString()
    End Function

    ''' <summary>The postback target of a grid's sort link in the header.</summary>
    Public Function SortLink(ByVal text As String) As String
        Return Regex.Match(WebUtility.HtmlDecode(Html), "__doPostBack\('([^']*)',''\)"">" & text & "<").Groups(1).Value
    End Function

    ' ---- the data a web test starts from ----

    ''' <summary>A list of the administrator's with n confirmed subscribers m(EmailId)@example.com,
    ''' FirstName First1..n, whose sign-ups land on the site's confirm.aspx and whose opt-out goes to
    ''' http://127.0.0.1/bye.html; with a subject, it sends a double opt-in confirmation.</summary>
    Public Shared Function NewList(ByVal n As Integer, Optional ByVal subject As String = "") As Integer
        Dim name As String = "list " & System.Guid.NewGuid().ToString("N")
        Exec("INSERT INTO tblGroup (GroupName, OwnerId, OptinRedirectUrl, DblOptinUrl, OptoutRedirectUrl, EmailFormat, UseConfirmText, DoubleOptin, ConfirmTextSubject, ConfirmText) " &
             "VALUES (@p0, 1, @p1, @p1, 'http://127.0.0.1/bye.html', 1, @p2, @p2, @p3, 'Please confirm: ##ConfirmLink##')", name, Site & "confirm.aspx", subject <> "", subject)
        Dim g As Integer = CInt(Scalar("SELECT GroupId FROM tblGroup WHERE GroupName = @p0", name))
        For i As Integer = 1 To n
            Exec("INSERT INTO tblEmailAddress (OwnerId, EmailAddress, FirstName) VALUES (1, @p0, @p1)", name & i, "First" & i)
            Dim e As Integer = CInt(Scalar("SELECT EmailId FROM tblEmailAddress WHERE EmailAddress = @p0", name & i))
            Exec("UPDATE tblEmailAddress SET EmailAddress = @p1 WHERE EmailId = @p0; INSERT INTO tblEmailGroupLink (EmailId, GroupId) VALUES (@p0, @p2)", e, "m" & e & "@example.com", g)
        Next
        Return g
    End Function

    ''' <summary>The GroupGUID of the list.</summary>
    Public Shared Function Guid(ByVal g As Integer) As String
        Return CStr(Scalar("SELECT GroupGUID FROM tblGroup WHERE GroupId = @p0", g))
    End Function
End Class
