Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The web app's sign-in and settings jobs, through the running site (scripts/web.sh, port WEB_PORT or
''' 80) over HTTP, as a browser does them.
''' </summary>
Public Class WebSettingsTests

    <Fact>
    Public Sub SignInLandsOnFirstAllowedPageAndSignsOut()
        TestDatabase.Install()
        Dim b As New Browser
        b.Open("login.aspx")
        b.Submit("Button1", "txtUser=admin", "txtPass=wrong")
        Assert.Contains("User name or password invalide", b.Html)
        b.Submit("Button1", "txtUser=admin", "txtPass=admin")
        Assert.EndsWith("/ListView.aspx", b.Url)
        b.Open("Logout.aspx")
        Assert.EndsWith("/Login.aspx", b.Url)
        b.Open("SettingProfile.aspx")
        Assert.EndsWith("/Login.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub ProfileIsSaved()
        Dim b As Browser = Browser.SignIn("admin", "admin")
        b.Open("Setting.aspx")
        Assert.EndsWith("/SettingProfile.aspx", b.Url)
        b.Submit("Update1", "TxtFirstName=Ada", "TxtFromEmail=not-an-address")
        Assert.Contains("FromEmail needs to be a valid email address", b.Html)
        b.Submit("Update1", "TxtFirstName=Ada", "TxtFromEmail=alice@mail.test")
        Assert.Contains("record has been updated on:", b.Html)
        b.Open("SettingProfile.aspx")
        Assert.Equal("Ada", b.Field("TxtFirstName"))
        Assert.Equal("admin", b.Field("TxtPassword"))
    End Sub

    <Fact>
    Public Sub GlobalSettingsAreCheckedLiveAndSaved()
        Dim b As Browser = Browser.SignIn("admin", "admin")
        b.Open("SettingGlobal.aspx")
        ' starts with direct sending and auto bounce off, whatever other tests left in the settings
        b.Submit("Update1", "TxtSmtpServer=127.0.0.1", "TxtSmtpUser=alice@mail.test", "TxtSmtpPass=wrong", "TxtApplicationUrl=http://127.0.0.1/", "CkDirectSend", "CkAutoBounced")
        Assert.Contains("smtp setting is not correct, Login failed", b.Html)
        b.Submit("Update1", "TxtSmtpPass=alice", "CkMultiThreads=on")
        Assert.Contains("record has been updated on:", b.Html)
        Assert.DoesNotContain("TxtPopServer", b.Html)
        b.Change("CkAutoBounced", "CkAutoBounced=on")
        Assert.Contains("TxtPopServer", b.Html)
        b.Submit("Update1", "TxtCatchAll=@bounce.test", "TxtSoftReturn=3", "TxtPopServer=127.0.0.1", "TxtPopUser=bounce@bounce.test", "TxtPopPass=wrong")
        Assert.Contains("pop account setting is not correct", b.Html)
        b.Submit("Update1", "TxtPopPass=bounce")
        Assert.Contains("record has been updated on:", b.Html)
        b.Open("SettingGlobal.aspx")
        Assert.Equal("http://127.0.0.1/", b.Field("TxtApplicationUrl"))
        Assert.Equal("bounce@bounce.test", b.Field("TxtPopUser"))
        Assert.Equal("on", b.Field("CkMultiThreads"))
        Assert.Null(b.Field("CkDirectSend"))
        b.Change("CkAutoBounced", "CkAutoBounced")
        b.Submit("Update1", "CkMultiThreads")
        Assert.Contains("record has been updated on:", b.Html)
    End Sub

    <Fact>
    Public Sub UserIsAddedEditedAndDeleted()
        Dim b As Browser = Browser.SignIn("admin", "admin")
        b.Open("SettingUserAdd.aspx")
        b.Submit("UserAdd", "TxtUserName=admin", "TxtFromEmail=x")
        Assert.Contains("user name already exists", b.Html)
        b.Submit("UserAdd", "TxtUserName=webuser", "TxtPassword=pw", "TxtLastName=Webb", "TxtFromEmail=bob@mail.test")
        Assert.EndsWith("/SettingUserView.aspx", b.Url)
        Assert.Contains(">webuser<", b.Html)
        b.Open("SettingProfile.aspx?uid=" & Browser.UserId(b.Html, "webuser"))
        b.Submit("Update1", "TxtLastName=Webber")
        Assert.Contains("record has been updated on:", b.Html)
        b.Open("SettingUserView.aspx")
        Assert.Contains(">Webber<", b.Html)
        b.Open("SettingUserDel.aspx?uid=" & Browser.UserId(b.Html, "webuser"))
        Assert.EndsWith("/SettingUserView.aspx", b.Url)
        Assert.DoesNotContain(">webuser<", b.Html)
    End Sub

    <Fact>
    Public Sub RoleGrantsOnlyItsActions()
        Dim b As Browser = Browser.SignIn("admin", "admin")
        b.Open("SettingRole.aspx")
        b.Submit("AddNewRole", "TxtNew=profile only")
        Dim roleId As String = Regex.Match(b.Html, "profile only</td><td><a href=""SettingRoleAction\.aspx\?id=(\d+)""").Groups(1).Value
        Assert.NotEqual("", roleId)
        b.Open("SettingRoleAction.aspx?id=" & roleId)
        b.Submit("Button2", "Available=13")
        Assert.Matches("id=""Assigned""[^>]*>\s*<option value=""13"">", b.Html)
        b.Open("SettingUserAdd.aspx")
        b.Submit("UserAdd", "TxtUserName=clerk", "TxtPassword=clerk", "TxtFromEmail=bob@mail.test", "DdRole=" & roleId)

        Dim clerk As Browser = Browser.SignIn("clerk", "clerk")
        Assert.EndsWith("/SettingProfile.aspx", clerk.Url)
        Assert.Contains("href=""SettingProfile.aspx""", clerk.Html)
        Assert.DoesNotContain("href=""SettingGlobal.aspx""", clerk.Html)
        Assert.DoesNotContain("href=""List.aspx""", clerk.Html)
        clerk.Open("SettingGlobal.aspx")
        Assert.EndsWith("/AuthError.aspx", clerk.Url)

        b.Open("SettingRoleDel.aspx?id=" & roleId)
        b.Submit("RemoveRole")
        Assert.EndsWith("/SettingRole.aspx", b.Url)
        Assert.DoesNotContain("profile only", b.Html)
    End Sub

    <Fact>
    Public Sub LicenceUpgradeIsRefusedAndFreeEditionStays()
        Dim b As Browser = Browser.SignIn("admin", "admin")
        b.Open("SettingLicense.aspx")
        Assert.Contains("free version, no product key needed", b.Html)
        b.Submit("ButUpgrade", "TxtKey=QQ3-12345-67890-ABCDE")
        Assert.Contains("product key validation server is temporarily unavailable", b.Html)
        b.Open("SettingLicense.aspx")
        Assert.Contains("free version, no product key needed", b.Html)
    End Sub

    <Fact>
    Public Sub ErrorLogShowsLatestErrors()
        TestDatabase.Install()
        mailing.qqLog.AddLog("web test error " & Now.Ticks)
        Dim b As Browser = Browser.SignIn("admin", "admin")
        b.Open("ReportError.aspx")
        Assert.Matches("web test error \d+", b.Html)
    End Sub

    ''' <summary>A browser of the site: one cookie jar, the last page, and its form filled in as shown.</summary>
    Private Class Browser
        Private Shared ReadOnly Site As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("WEB_PORT"), "80") & "/"
        Private ReadOnly m_Cookies As New CookieContainer
        Public Url As String
        Public Html As String

        Public Shared Function SignIn(ByVal user As String, ByVal password As String) As Browser
            TestDatabase.Install()
            Dim b As New Browser
            b.Open("login.aspx")
            b.Submit("Button1", "txtUser=" & user, "txtPass=" & password)
            Return b
        End Function

        Public Shared Function UserId(ByVal html As String, ByVal userName As String) As String
            Return Regex.Match(html, ">" & userName & "<.*?SettingUserDel\.aspx\?uid=(\d+)", RegexOptions.Singleline).Groups(1).Value
        End Function

        Public Sub Open(ByVal path As String)
            Send(Site & path, Nothing)
        End Sub

        ''' <summary>The value the form would post for a field, Nothing when it posts none.</summary>
        Public Function Field(ByVal name As String) As String
            Return Fields()(name)
        End Function

        ''' <summary>Posts the form with the fields as shown, changed by "name=value" pairs (a bare name: not sent), and the button pressed.</summary>
        Public Sub Submit(ByVal button As String, ByVal ParamArray changes() As String)
            Post(button, "", changes)
        End Sub

        ''' <summary>Posts the form as an AutoPostBack control does when the user changes it.</summary>
        Public Sub Change(ByVal control As String, ByVal ParamArray changes() As String)
            Post(Nothing, control, changes)
        End Sub

        ' WebUtility, not System.Web's HttpUtility: on Mono that one puts the web configuration in place of
        ' this process's App.config, whose DnsMxServer the service code run by other tests reads.
        Private Sub Post(ByVal button As String, ByVal eventTarget As String, ByVal changes() As String)
            Dim f As Specialized.NameValueCollection = Fields()
            f("__EVENTTARGET") = eventTarget
            For Each c As String In changes
                Dim i As Integer = c.IndexOf("="c)
                If i < 0 Then f.Remove(c) Else f(c.Substring(0, i)) = c.Substring(i + 1)
            Next
            If button IsNot Nothing Then f(button) = "pressed"
            Dim body As New StringBuilder
            For Each k As String In f.AllKeys
                For Each v As String In f.GetValues(k)
                    body.Append(WebUtility.UrlEncode(k)).Append("="c).Append(WebUtility.UrlEncode(v)).Append("&"c)
                Next
            Next
            Dim action As String = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
            Send(New Uri(New Uri(Url), action).ToString(), body.ToString())
        End Sub

        Private Function Fields() As Specialized.NameValueCollection
            Dim f As New Specialized.NameValueCollection
            For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
                Dim type As String = Attr(m.Value, "type").ToLower(), name As String = Attr(m.Value, "name")
                If name = "" OrElse type = "submit" OrElse type = "button" Then Continue For
                If (type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
                f(name) = If(type = "checkbox" AndAlso Attr(m.Value, "value") = "", "on", Attr(m.Value, "value"))
            Next
            For Each m As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
                Dim options As MatchCollection = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>")
                For Each o As Match In options
                    If o.Value.Contains("selected") Then f.Add(Attr(m.Groups(1).Value, "name"), Attr(o.Value, "value"))
                Next
                If f(Attr(m.Groups(1).Value, "name")) Is Nothing AndAlso options.Count > 0 AndAlso Not m.Groups(1).Value.Contains("multiple") Then
                    f(Attr(m.Groups(1).Value, "name")) = Attr(options(0).Value, "value")
                End If
            Next
            For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
                f(Attr(m.Groups(1).Value, "name")) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ControlChars.Cr, ControlChars.Lf))
            Next
            Return f
        End Function

        Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
            Return WebUtility.HtmlDecode(Regex.Match(tag, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
        End Function

        Private Sub Send(ByVal target As String, ByVal body As String)
            Dim req As HttpWebRequest = CType(WebRequest.Create(target), HttpWebRequest)
            req.CookieContainer = m_Cookies
            req.Timeout = 120000
            If body IsNot Nothing Then
                req.Method = "POST"
                req.ContentType = "application/x-www-form-urlencoded"
                Dim data As Byte() = Encoding.UTF8.GetBytes(body)
                Using s As Stream = req.GetRequestStream()
                    s.Write(data, 0, data.Length)
                End Using
            End If
            Dim resp As HttpWebResponse
            Try
                resp = CType(req.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                resp = CType(ex.Response, HttpWebResponse)
            End Try
            Using r As New StreamReader(resp.GetResponseStream())
                Html = r.ReadToEnd()
            End Using
            Url = resp.ResponseUri.ToString()
            resp.Close()
        End Sub
    End Class
End Class
