Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The web app's sign-in and settings jobs, through the running site (scripts/web.sh, port WEB_PORT or
''' 80) over HTTP, as a browser does them.
''' </summary>
Public Class WebSettingsTests
    Inherits Browser

    <Fact>
    Public Sub SignInLandsOnFirstAllowedPageAndSignsOut()
        ' A wrong password is tried first, so the error text comes from this attempt and the page
        ' is still the login form when the correct credentials are posted.
        Open("login.aspx")
        PostBack("txtUser", "admin", "txtPass", "wrong", "Button1", "pressed")
        Assert.Contains("User name or password invalide", Html)
        ' Valid admin credentials land on ListView.aspx, while the clerk in
        ' RoleGrantsOnlyItsActions lands on SettingProfile.aspx, so the landing page depends on
        ' the role.
        PostBack("txtUser", "admin", "txtPass", "admin", "Button1", "pressed")
        Assert.EndsWith("/ListView.aspx", Url)
        Open("Logout.aspx")
        Assert.EndsWith("/Login.aspx", Url)
        ' After logout, a protected page must send the browser back to Login.aspx, which shows the
        ' session no longer counts as signed in.
        Open("SettingProfile.aspx")
        Assert.EndsWith("/Login.aspx", Url)
    End Sub

    <Fact>
    Public Sub ProfileIsSaved()
        SignIn()
        Open("Setting.aspx")
        Assert.EndsWith("/SettingProfile.aspx", Url)
        ' The bad address must produce the validation message; only the second post, with a valid
        ' address, is expected to save.
        PostBack("TxtFirstName", "Ada", "TxtFromEmail", "not-an-address", "Update1", "pressed")
        Assert.Contains("FromEmail needs to be a valid email address", Html)
        PostBack("TxtFirstName", "Ada", "TxtFromEmail", "alice@mail.test", "Update1", "pressed")
        Assert.Contains("record has been updated on:", Html)
        ' Reopening the page, rather than reading the post's response, shows the values were
        ' stored; the password field still reads admin because no new password was posted.
        Open("SettingProfile.aspx")
        Assert.Equal("Ada", Field("TxtFirstName"))
        Assert.Equal("admin", Field("TxtPassword"))
    End Sub

    <Fact>
    Public Sub GlobalSettingsAreCheckedLiveAndSaved()
        SignIn()
        Open("SettingGlobal.aspx")
        ' starts with direct sending and auto bounce off, whatever other tests left in the settings
        PostBack("TxtSmtpServer", "127.0.0.1", "TxtSmtpUser", "alice@mail.test", "TxtSmtpPass", "wrong", "TxtApplicationUrl", "http://127.0.0.1/", "CkDirectSend", Nothing, "CkAutoBounced", Nothing, "Update1", "pressed")
        Assert.Contains("smtp setting is not correct, Login failed", Html)
        ' Only the password is resent here, so the check relies on the server, user and URL from
        ' the failed post still being in the form.
        PostBack("TxtSmtpPass", "alice", "CkMultiThreads", "on", "Update1", "pressed")
        Assert.Contains("record has been updated on:", Html)
        Assert.DoesNotContain("TxtPopServer", Html)
        ' Setting __EVENTTARGET to the checkbox triggers its postback without pressing Update1, so
        ' the page is redrawn with the POP fields that were absent while auto bounce was off.
        PostBack("__EVENTTARGET", "CkAutoBounced", "CkAutoBounced", "on")
        Assert.Contains("TxtPopServer", Html)
        ' The POP account is checked live like the SMTP one, so a wrong password is refused before
        ' anything is saved.
        PostBack("TxtCatchAll", "@bounce.test", "TxtSoftReturn", "3", "TxtPopServer", "127.0.0.1", "TxtPopUser", "bounce@bounce.test", "TxtPopPass", "wrong", "Update1", "pressed")
        Assert.Contains("pop account setting is not correct", Html)
        PostBack("TxtPopPass", "bounce", "Update1", "pressed")
        Assert.Contains("record has been updated on:", Html)
        Open("SettingGlobal.aspx")
        Assert.Equal("http://127.0.0.1/", Field("TxtApplicationUrl"))
        Assert.Equal("bounce@bounce.test", Field("TxtPopUser"))
        ' Checkbox fields read "on" when ticked, and the test expects Nothing for a cleared box.
        Assert.Equal("on", Field("CkMultiThreads"))
        Assert.Null(Field("CkDirectSend"))
        ' Auto bounce is switched off and the soft return cleared, then multi-threading is saved
        ' off, leaving the settings near where this test found them.
        PostBack("__EVENTTARGET", "CkAutoBounced", "CkAutoBounced", Nothing, "TxtSoftReturn", "")
        PostBack("CkMultiThreads", Nothing, "Update1", "pressed")
        Assert.Contains("record has been updated on:", Html)
    End Sub

    <Fact>
    Public Sub UserIsAddedEditedAndDeleted()
        SignIn()
        Open("SettingUserAdd.aspx")
        ' Reusing the name admin must be refused before any other field matters.
        PostBack("TxtUserName", "admin", "TxtFromEmail", "x", "UserAdd", "pressed")
        Assert.Contains("user name already exists", Html)
        PostBack("TxtUserName", "webuser", "TxtPassword", "pw", "TxtLastName", "Webb", "TxtFromEmail", "bob@mail.test", "UserAdd", "pressed")
        Assert.EndsWith("/SettingUserView.aspx", Url)
        Assert.Contains(">webuser<", Html)
        ' UserId reads the uid from the user list currently in Html; after the redirect above,
        ' that is SettingUserView.aspx.
        Open("SettingProfile.aspx?uid=" & UserId("webuser"))
        PostBack("TxtLastName", "Webber", "Update1", "pressed")
        Assert.Contains("record has been updated on:", Html)
        Open("SettingUserView.aspx")
        Assert.Contains(">Webber<", Html)
        ' Deletion happens on opening the page with a uid and redirects back to the list.
        Open("SettingUserDel.aspx?uid=" & UserId("webuser"))
        Assert.EndsWith("/SettingUserView.aspx", Url)
        Assert.DoesNotContain(">webuser<", Html)
    End Sub

    <Fact>
    Public Sub RoleGrantsOnlyItsActions()
        SignIn()
        Open("SettingRole.aspx")
        PostBack("TxtNew", "profile only", "AddNewRole", "pressed")
        ' If the row is missing, the match yields an empty string, which the next assertion
        ' rejects.
        Dim roleId As String = Regex.Match(Html, "profile only</td><td><a href=""SettingRoleAction\.aspx\?id=(\d+)""").Groups(1).Value
        Assert.NotEqual("", roleId)
        Open("SettingRoleAction.aspx?id=" & roleId)
        ' The value 13 is moved from Available and must then be the first option in Assigned.
        PostBack("Available", "13", "Button2", "pressed")
        Assert.Matches("id=""Assigned""[^>]*>\s*<option value=""13"">", Html)
        Open("SettingUserAdd.aspx")
        PostBack("TxtUserName", "clerk", "TxtPassword", "clerk", "TxtFromEmail", "bob@mail.test", "DdRole", roleId, "UserAdd", "pressed")

        ' A separate Browser holds the clerk's sign-in, so the admin session is still available
        ' for deleting the role afterwards.
        Dim clerk As Browser = New Browser().SignIn("clerk", "clerk")
        Assert.EndsWith("/SettingProfile.aspx", clerk.Url)
        Assert.Contains("href=""SettingProfile.aspx""", clerk.Html)
        Assert.DoesNotContain("href=""SettingGlobal.aspx""", clerk.Html)
        Assert.DoesNotContain("href=""List.aspx""", clerk.Html)
        ' Menu links are hidden for actions the role lacks, and opening such a page directly leads
        ' to AuthError.aspx.
        clerk.Open("SettingGlobal.aspx")
        Assert.EndsWith("/AuthError.aspx", clerk.Url)

        Open("SettingRoleDel.aspx?id=" & roleId)
        PostBack("RemoveRole", "pressed")
        Assert.EndsWith("/SettingRole.aspx", Url)
        Assert.DoesNotContain("profile only", Html)
    End Sub

    <Fact>
    Public Sub LicenceUpgradeIsRefusedAndFreeEditionStays()
        SignIn()
        Open("SettingLicense.aspx")
        Assert.Contains("free version, no product key needed", Html)
        ' The upgrade fails with a server-unavailable message, and the reload checks that the free
        ' edition is unchanged.
        PostBack("TxtKey", "QQ3-12345-67890-ABCDE", "ButUpgrade", "pressed")
        Assert.Contains("product key validation server is temporarily unavailable", Html)
        Open("SettingLicense.aspx")
        Assert.Contains("free version, no product key needed", Html)
    End Sub

    <Fact>
    Public Sub ErrorLogShowsLatestErrors()
        ' The tick count makes the entry unique to this run, and it is written straight to the log
        ' instead of being caused through the site.
        mailing.qqLog.AddLog("web test error " & Now.Ticks)
        SignIn()
        Open("ReportError.aspx")
        Assert.Matches("web test error \d+", Html)
    End Sub

    ''' <summary>
    ''' Singleline lets the lazy .*? cross lines from the name cell to the nearest following delete
    ''' link, so "&gt;webuser&lt;" followed by "SettingUserDel.aspx?uid=7" gives "7"; an absent name
    ''' gives "".
    ''' </summary>
    Private Function UserId(ByVal userName As String) As String
        Return Regex.Match(Html, ">" & userName & "<.*?SettingUserDel\.aspx\?uid=(\d+)", RegexOptions.Singleline).Groups(1).Value
    End Function
End Class
