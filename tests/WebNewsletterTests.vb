Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Jobs 8-12 and 31 through the running site (scripts/web.sh) as a browser uses it: signed in as
''' admin, each page fetched over HTTP and its form posted back with the fields the page rendered.
''' </summary>
Public Class WebNewsletterTests
    Inherits Browser

    ' 8: a newsletter is written (link check, "get text"), listed, previewed with a subscriber's fields and edited.
    <Fact>
    Public Sub NewsletterIsWrittenListedPreviewedAndEdited()
        Dim g As Integer = NewList(2)
        SignIn()
        Open("NewsletterAdd.aspx")
        Dim body As String = "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""></head><body><p>Dear ##FirstName##</p><a href=""news.html"">news</a></body></html>"
        PostBack("TxtName", "Spring " & g, "DdList", Guid(g), "TxtSubject", "Spring news", "TxtHtmlBody", body, "CampaignAdd", "save")
        Assert.Contains("invalid url: news.html", Html)
        body = body.Replace("news.html", "http://example.com/news.html")
        body = body.Replace("</body>", "<a href=""https://example.com/s"">s</a></body>")
        PostBack("TxtHtmlBody", body, "butGetText", "get text")
        Assert.Contains("Dear ##FirstName##", Field("TxtTextBody"))
        PostBack("CampaignAdd", "save")
        Assert.EndsWith("/NewsletterView.aspx", Url)
        Assert.Contains("Spring " & g, Html)
        Dim cam As String = CStr(Scalar("SELECT CamGuid FROM tblCampaign WHERE GroupId = @p0", g))
        Open("NewsletterPreview.aspx?id=" & cam)
        Assert.Contains("<p>Dear First2</p>", Html)
        Exec("UPDATE tblEmailAddress SET FirstName = 'Ann <Annie>' WHERE FirstName = 'First2' AND EmailId IN (SELECT EmailId FROM tblEmailGroupLink WHERE GroupId = @p0)", g)
        Open("NewsletterPreview.aspx?id=" & cam)
        Assert.Contains("<p>Dear Ann &lt;Annie&gt;</p>", Html)
        Open("NewsletterEdit.aspx?id=" & cam)
        ' Mono writes a server table row's indentation before a text area's text; in a browser the
        ' page's script takes it off again, here the test does.
        Assert.Equal(body, Field("TxtHtmlBody").TrimStart())
        PostBack("TxtSubject", "Spring news 2", "CampaignUpdate", "update")
        Assert.Equal("Spring news 2", CStr(Scalar("SELECT Subject FROM tblCampaign WHERE GroupId = @p0", g)))
    End Sub

    ' 31: 006's uEditor shows the HTML body in its text area (other browsers) or behind its
    ' design frame (Internet Explorer) and hands the posted HTML back unchanged.
    <Fact>
    Public Sub EditorRendersAndRoundTripsHtml()
        Dim g As Integer = NewList(1)
        Dim body As String = "<html><head></head><body><b>Bold &amp; ""quoted""</b></body></html>"
        SignIn()
        Open("NewsletterAdd.aspx")
        PostBack("TxtName", "Editor " & g, "DdList", Guid(g), "TxtSubject", "s", "TxtHtmlBody", body, "CkUseEditor", "on")
        ' (The tab of Mono's indentation again, see above.)
        Assert.Equal(body, Field("UEditor1").TrimStart())
        PostBack("CampaignAdd", "save")
        Assert.Equal(body, CStr(Scalar("SELECT HtmlBody FROM tblCampaign WHERE GroupId = @p0", g)).TrimStart())

        UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)"
        Open("NewsletterEdit.aspx?id=" & CStr(Scalar("SELECT CamGuid FROM tblCampaign WHERE GroupId = @p0", g)))
        PostBack("CkUseEditor", "on")
        Assert.Contains("<iframe id=""UEditor1_uEditor"" src=""uEditor/uEditor.htm""", Html)
        ' The design frame's script posts the body behind a "1" (HTML view) or "2" (design view).
        PostBack("UEditor1", "2" & body.Replace("Bold", "Bolder"), "CampaignUpdate", "update")
        Assert.Equal(body.Replace("Bold", "Bolder"), CStr(Scalar("SELECT HtmlBody FROM tblCampaign WHERE GroupId = @p0", g)))
    End Sub

    ' 9: one newsletter sent now (a queued send for the service), one scheduled, shown with the clock and cancelled.
    <Fact>
    Public Sub NewsletterIsSentNowOrScheduledAndTheScheduleCancelled()
        Dim g As Integer = NewList(3)
        Dim cam As Integer = NewCampaign(g)
        Dim camGuid As String = CStr(Scalar("SELECT CamGuid FROM tblCampaign WHERE CamId = @p0", cam))
        SignIn()
        Open("NewsletterSend.aspx?id=" & camGuid)
        PostBack("enter", "next")
        PostBack("enter", "next")
        Assert.Contains("immediately", Html)
        Assert.Equal("3", Field("LbEmailNr", "span"))
        PostBack("enter", "send")
        Assert.EndsWith("/NewsletterSendDone.aspx", Url)
        Assert.Equal(3, CInt(Scalar("SELECT TotalEmails FROM tblCamSent WHERE CamId = @p0 AND Status = 0", cam)))

        Open("NewsletterSend.aspx?id=" & camGuid)
        PostBack("enter", "next")
        PostBack("when", "rbSchedule", "__EVENTTARGET", "rbSchedule")
        PostBack("TxtDate", Now.AddDays(2).ToString("yyyy/MM/dd"), "DdHour", "9", "enter", "next")
        PostBack("enter", "send")
        Assert.Equal(Now.AddDays(2).Date.AddHours(9), CDate(Scalar("SELECT SendDate FROM tblSchedule WHERE CamId = @p0 AND isDone = 0", cam)))
        Open("NewsletterView.aspx")
        Assert.Contains("img/clock.gif", Html)
        Open("NewsletterScheduleDel.aspx?id=" & camGuid)
        Assert.EndsWith("/NewsletterView.aspx", Url)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblSchedule WHERE CamId = @p0", cam)))
        Open("NewsletterSend2.aspx")
        Assert.Contains("No newsletter selected", Html)
    End Sub

    ' 9, the licence: the free edition sends to lists of at most 1,000 addresses; step 3 says so,
    ' links to the licence page and offers no send button.
    <Fact>
    Public Sub FreeEditionDoesNotSendToAListOverItsCap()
        Dim g As Integer = NewList(1)
        Dim rows As New StringBuilder
        For i As Integer = 1 To 1000
            rows.Append(If(i = 1, "", ",")).Append("(1, 'cap").Append(i).Append("-").Append(g).Append("@example.com')")
        Next
        Exec("INSERT INTO tblEmailAddress (OwnerId, EmailAddress) VALUES " & rows.ToString())
        Exec("INSERT INTO tblEmailGroupLink (EmailId, GroupId) SELECT EmailId, @p0 FROM tblEmailAddress WHERE EmailAddress LIKE @p1", g, "cap%-" & g & "@example.com")
        Dim cam As Integer = NewCampaign(g)
        SignIn()
        Open("NewsletterSend.aspx?id=" & CStr(Scalar("SELECT CamGuid FROM tblCampaign WHERE CamId = @p0", cam)))
        PostBack("enter", "next")
        PostBack("enter", "next")
        Assert.Equal("1001", Field("LbEmailNr", "span"))
        Assert.Contains("max. 1000 emails", Html)
        Assert.Contains("<a href=""SettingLicense.aspx"">", Html)
        Assert.Matches("<input type=""submit"" name=""enter""[^>]*disabled", Html)
    End Sub

    ' 10: the open pixel, the tracked link and the opt-out link of a delivered mail, as 003 writes them.
    <Fact>
    Public Sub MailOpenClickAndOptOutAreRecorded()
        Dim g As Integer = NewList(1)
        Dim cam As Integer = NewCampaign(g)
        Dim e As Integer = CInt(Scalar("SELECT MIN(EmailId) FROM tblEmailGroupLink WHERE GroupId = @p0", g))
        Dim link As Integer = NewLink(cam, "http://example.com/offer.html")

        Dim r As HttpWebResponse = Open("img.aspx?c=" & cam & "&e=" & e)
        Assert.Equal("image/gif", r.ContentType)
        Assert.StartsWith("GIF89a", Html)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblOpen WHERE CamId = @p0 AND EmailId = @p1 AND OpenIp = '127.0.0.1'", cam, e)))

        r = Open("mr.aspx?l=" & link & "&e=" & e, follow:=False)
        Assert.Equal("http://example.com/offer.html", r.Headers("Location"))
        Assert.Contains("ComeFrom=Newsletter." & cam, r.Headers("Set-Cookie"))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblClick WHERE LinkId = @p0 AND EmailId = @p1", link, e)))

        r = Open("Optout.aspx?g=" & g & "&c=" & cam & "&e=" & renviDor.Encryption.Encrypt(e), follow:=False)
        Assert.Equal("http://127.0.0.1/bye.html", r.Headers("Location"))
        Assert.True(CBool(Scalar("SELECT Unsubscribed FROM tblEmailGroupLink WHERE GroupId = @p0 AND EmailId = @p1", g, e)))
    End Sub

    ' 11: a campaign's activity, clicks and opens, each down to the subscriber.
    <Fact>
    Public Sub CampaignReportsShowSendsOpensAndClicks()
        Dim g As Integer = NewList(4)
        Dim cam As Integer = NewCampaign(g)
        Dim camGuid As String = CStr(Scalar("SELECT CamGuid FROM tblCampaign WHERE CamId = @p0", cam))
        Dim e As Integer = CInt(Scalar("SELECT MIN(EmailId) FROM tblEmailGroupLink WHERE GroupId = @p0", g))
        Dim link As Integer = NewLink(cam, "http://example.com/a.html")
        Exec("EXEC Proc_CamSendAdd @p0, @p1, 0, 'all'", cam, g)
        Exec("EXEC Proc_OpenAdd @p0, @p1, '10.0.0.1'; EXEC Proc_OpenAdd @p0, @p1, '10.0.0.1'", cam, e)
        Exec("DECLARE @u varchar(500); EXEC Proc_ClickAdd @p1, @p0, @u OUTPUT", link, e)
        SignIn()

        Open("ReportActivity.aspx?id=" & camGuid)
        Assert.Equal("4", Field("LbTotalEmail", "span"))
        Assert.Equal("2", Field("HLOpen", "a"))
        Assert.Equal("1", Field("HLOpenUnique", "a"))
        Assert.Equal("1", Field("HLClick", "a"))
        Assert.Contains("all", Field("dgSentLog", "table"))
        Open("ReportClick.aspx?id=" & camGuid)
        Dim linkGuid As String = CStr(Scalar("SELECT LinkGuid FROM tblLink WHERE LinkId = @p0", link))
        Assert.Contains("http://example.com/a.html", Html)
        Open("ReportClickDetail.aspx?id=" & linkGuid)
        Assert.Contains("m" & e & "@example.com", Html)
        Open("ReportOpen.aspx?id=" & camGuid)
        Dim detail As Match = Regex.Match(Html, "href=""(ReportOpenDetail\.aspx\?[^""]+)""")
        Assert.Contains(Now.ToString("yyyy-MM-dd"), detail.Value)
        Open(WebUtility.HtmlDecode(detail.Groups(1).Value))
        Assert.Contains("m" & e & "@example.com", Html)
        Assert.Contains("10.0.0.1", Html)
    End Sub

    ' 12: a list's subscriptions, unsubscriptions and bounces over dates, and its bounced addresses.
    <Fact>
    Public Sub ListReportsShowSubscriptionsAndBounces()
        Dim g As Integer = NewList(3)
        Dim first As Integer = CInt(Scalar("SELECT MIN(EmailId) FROM tblEmailGroupLink WHERE GroupId = @p0", g))
        Exec("DECLARE @u varchar(300); EXEC Proc_UnSubscribe @p0, 0, @p1, @u OUTPUT", first, g)
        ' one return marks an address bounced only with the global soft return setting at 0, which other tests change
        Exec("UPDATE enumSetting SET SoftReturn = @p0", 0)
        Exec("EXEC Proc_HandleReturn @p0", first + 1)
        SignIn()

        Open("ReportSubscription.aspx")
        PostBack("DdList", Guid(g), "Search", "view")
        Assert.Equal(New String() {"3", "1", "1", "+ 1"}, New String() {Field("LbutSub", "a"), Field("LbutUnSub", "a"), Field("LbutBounce", "a"), Field("LbNetGain", "span")})
        PostBack("__EVENTTARGET", "LbutUnSub")
        Assert.Contains("m" & first & "@example.com", Field("dgDetail", "table"))

        Open("ReportBounced.aspx")
        PostBack("DdList", Guid(g), "Search", "view")
        Assert.Equal("1", Field("LbBounced", "a"))
        PostBack("__EVENTTARGET", "LbBounced")
        Assert.Contains("m" & (first + 1) & "@example.com", Field("dgDetail", "table"))
    End Sub

    ' ---- the data a test starts from ----

    Private Function NewCampaign(ByVal g As Integer) As Integer
        Exec("INSERT INTO tblCampaign (CamName, GroupId, OwnerId, Subject, HtmlBody, TextBody) VALUES (@p1, @p0, 1, 'news', '<html><body>news</body></html>', 'news text')", g, "newsletter " & g)
        Return CInt(Scalar("SELECT CamId FROM tblCampaign WHERE GroupId = @p0", g))
    End Function

    ''' <summary>A tracked link as 003's sender adds it through Proc_LinkAdd.</summary>
    Private Function NewLink(ByVal cam As Integer, ByVal target As String) As Integer
        Return CInt(Scalar("DECLARE @l int; EXEC Proc_LinkAdd @p0, @p1, @p1, @l OUTPUT; SELECT @l", cam, target))
    End Function
End Class
