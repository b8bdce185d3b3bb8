Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Jobs 2-7 (lists, import, export, sign-up form, public subscribe with double opt-in, subscribers)
''' through the running site (scripts/web.sh, port WEB_PORT or 80) as a browser uses it.
''' </summary>
Public Class WebListTests
    Inherits Browser

    ' 2: lists are added (confirm text, double opt-in, POP unsubscribe box checked live), sorted and
    ' edited; at the free edition's two lists the add buttons are disabled and stay so on postbacks.
    <Fact>
    Public Sub ListsAreAddedSortedEditedAndLimitedByLicence()
        Exec("UPDATE tblGroup SET isDel = 1")
        SignIn()
        Open("List.aspx")
        Assert.EndsWith("/ListView.aspx", Url)
        Open("ListAdd.aspx")
        PostBack("GroupAdd", "add list")
        Assert.Contains("list name can not be blank", Html)
        PostBack("__EVENTTARGET", "UseConfirmText", "UseConfirmText", "on")
        PostBack("__EVENTTARGET", "DoubleOptin", "DoubleOptin", "on")
        PostBack("TxtName", "News", "TxtConfirmTextSubject", "Please confirm", "TxtConfirmText", "Welcome", "GroupAdd", "add list")
        Assert.Contains("##ConfirmLink## needs to be placed within confirm text", Html)
        PostBack("TxtConfirmText", "Welcome, please click ##ConfirmLink##", "GroupAdd", "add list")
        Assert.EndsWith("/ListView.aspx", Url)

        Open("ListAdd.aspx")
        PostBack("__EVENTTARGET", "UseEmail", "UseEmail", "on")
        ' (a mailbox of its own: the maintenance pass reads every list's unsubscribe mailbox, first list first)
        PostBack("TxtName", "Offers", "TxtPopServer", "127.0.0.1", "TxtPopUser", "offers@mail.test", "TxtPopPass", "wrong", "GroupAdd2", "add list")
        Assert.Contains("pop account setting is not correct", Html)
        PostBack("TxtPopPass", "offers", "GroupAdd2", "add list")
        Assert.EndsWith("/ListView.aspx", Url)
        Assert.Matches(New Regex("News.*Offers", RegexOptions.Singleline), Html)
        PostBack("__EVENTTARGET", SortLink("double opt-in"))
        Assert.Matches(New Regex("Offers.*News", RegexOptions.Singleline), Html)

        Open("ListAdd.aspx")
        Assert.Contains("you have reached the max. lists allowed in your license", Html)
        PostBack("__EVENTTARGET", "UseEmail", "UseEmail", "on")
        Assert.Contains("disabled", Regex.Match(Html, "<input[^>]*id=""GroupAdd""[^>]*>").Value)
        Assert.Contains("disabled", Regex.Match(Html, "<input[^>]*id=""GroupAdd2""[^>]*>").Value)

        Open("ListEdit.aspx?id=" & CStr(Scalar("SELECT GroupGUID FROM tblGroup WHERE isDel = 0 AND GroupName = 'Offers'")))
        Assert.Equal("offers", Attr(Regex.Match(Html, "<input[^>]*name=""TxtPopPass""[^>]*>").Value, "value"))
        PostBack("TxtDes", "monthly offers", "GroupUpdate", "save")
        Assert.EndsWith("/ListView.aspx", Url)
        Assert.Contains("monthly offers", Html)
    End Sub

    ' 3: a CSV file is uploaded into a list; its valid lines become subscribers, the bad line is
    ' skipped, and the upload under qqimport is removed afterwards. Each upload page takes only the
    ' file kind it reads, and the SQL Server import needs a sign-in.
    <Fact>
    Public Sub CsvImportAddsValidLinesAndRemovesTheUpload()
        Dim g As Integer = NewList(0, "")
        SignIn()
        Open("ListImport.aspx")
        PostBack("DdList", Guid(g), "DdFormat", "csv", "enter", "next")
        Assert.Contains("ListImportCsv.aspx?id=" & Guid(g), Url)
        Upload("File1", "subscribers.xls", "ann@example.com", "upload", "import")
        Assert.Contains("please select a csv or txt file", Html)
        Upload("File1", "subscribers.csv", "ann@example.com" & vbCrLf & "this is not an address" & vbCrLf & "ben@example.com" & vbCrLf & "cid@example.com" & vbCrLf, "upload", "import")
        Assert.EndsWith("/ListImportDone.aspx", Url)
        Dim uploads As String = Path.Combine(Path.GetDirectoryName(GetType(WebListTests).Assembly.Location), "../../../../004_mailing/src/qqimport")
        Assert.True(Directory.GetFiles(uploads, "subscribers.csv", SearchOption.AllDirectories).Length > 0)
        Dim n As Integer
        For i As Integer = 1 To 60
            n = CInt(Scalar("SELECT COUNT(*) FROM vwEmailGroup WHERE GroupId = @p0", g))
            If n = 3 AndAlso Directory.GetFiles(uploads, "subscribers.csv", SearchOption.AllDirectories).Length = 0 Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Assert.Equal(3, n)
        Assert.Equal(0, Directory.GetFiles(uploads, "subscribers.csv", SearchOption.AllDirectories).Length)
        Open("ListImportExcel.aspx?id=" & Guid(g))
        Upload("File1", "subscribers.csv", "ann@example.com", "upload", "import")
        Assert.Contains("please select an Excel file (.xls)", Html)
        Open("ListImportAccess.aspx")
        Upload("File1", "subscribers.csv", "ann@example.com", "upload", "next")
        Assert.Contains("please upload an Access database file (.mdb)", Html)
        Dim guest As New Browser
        guest.Open("ListImportSql.aspx")
        Assert.EndsWith("/Login.aspx", guest.Url)
    End Sub

    ' 4: the chosen list's members of the chosen kinds come back as outputexcel.xls.
    <Fact>
    Public Sub ExportSendsTheChosenMembersAsExcelFile()
        Dim g As Integer = NewList(2, "")
        Exec("UPDATE tblEmailGroupLink SET Unsubscribed = 1 WHERE GroupId = @p0 AND EmailId = (SELECT MIN(EmailId) FROM tblEmailGroupLink WHERE GroupId = @p0)", g)
        Dim gone As String = CStr(Scalar("SELECT MIN(EmailAddress) FROM vwEmailGroup WHERE GroupId = @p0 AND Unsubscribed = 1", g))
        Dim kept As String = CStr(Scalar("SELECT MIN(EmailAddress) FROM vwEmailGroup WHERE GroupId = @p0 AND Unsubscribed = 0", g))
        SignIn()
        Open("ListExport.aspx")
        PostBack("DdList", Guid(g), "NormalUser", Nothing, "generate", "export")
        Assert.Contains("please select at least one type of memeber to export", Html)
        PostBack("NormalUser", "on", "generate", "export")
        Assert.Equal("attachment; filename=outputexcel.xls", Disposition)
        Assert.Contains("<td>" & kept & "</td>", Html)
        Assert.DoesNotContain(gone, Html)
        Open("ListExport.aspx")
        PostBack("DdList", Guid(g), "NormalUser", Nothing, "UnSub", "on", "generate", "export")
        Assert.Contains("<td>" & gone & "</td>", Html)
        Assert.DoesNotContain(kept, Html)
    End Sub

    ' 5: the generated sign-up form posts the chosen fields to newssignup.aspx, which adds the
    ' visitor to the list in the form's category.
    <Fact>
    Public Sub SignUpFormIsGeneratedAndAddsTheVisitor()
        Dim g As Integer = NewList(0, "")
        SignIn()
        Open("ListSignUpForm.aspx")
        PostBack("__EVENTTARGET", "CkSubCategory", "CkSubCategory", "on")
        PostBack("DdList", Guid(g), "Fields", "FirstName", "Fields", "City", "TxtCategory", "7", "generate", "generate")
        Dim code As String = Field("TxtCode")
        Assert.Matches("<form method=""post"" action=""[^""]*/newssignup\.aspx"">", code)
        Assert.Contains("name=""FirstName""", code)
        Assert.DoesNotContain("name=""LastName""", code)
        Assert.Contains("<input type=""hidden"" name=""Category"" value=""7"">", code)

        ' posted as the visitor's browser sends it, to this site's newssignup.aspx
        Html = code.Replace(Regex.Match(code, "http://[^""]*/newssignup\.aspx").Value, Site & "newssignup.aspx")
        PostBack("EmailAddress", "dee@example.com", "FirstName", "Dee", "City", "Oslo")
        Assert.EndsWith("/confirm.aspx", Url)
        Assert.Equal(7, CInt(Scalar("SELECT CategoryId FROM vwEmailGroup WHERE GroupId = @p0 AND EmailAddress = 'dee@example.com' AND City = 'Oslo'", g)))
    End Sub

    ' 6: with double opt-in a visitor's sign-up waits until the link in the confirmation mail,
    ' which arrives over SMTP and POP3, is followed; a bad address is not added.
    <Fact>
    Public Sub DoubleOptInMailConfirmsTheSubscription()
        ' the confirmation goes out through the SMTP server of the global settings, which other tests change
        Exec("UPDATE enumSetting SET SmtpServer = @p0, SmtpUser = @p1, SmtpPass = @p1", "127.0.0.1", "")
        Dim subject As String = "Confirm " & System.Guid.NewGuid().ToString("N")
        Dim g As Integer = NewList(0, subject)
        Open("login.aspx")
        Html = "<form method=""post"" action=""newssignup.aspx""><input type=""hidden"" name=""GroupGuid"" value=""" & Guid(g) & """></form>"
        PostBack("EmailAddress", "not-an-address")
        Assert.EndsWith("/confirm.aspx", Url)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblEmailGroupLink WHERE GroupId = @p0", g)))
        Html = "<form method=""post"" action=""newssignup.aspx""><input type=""hidden"" name=""GroupGuid"" value=""" & Guid(g) & """></form>"
        PostBack("EmailAddress", "bob@mail.test", "FirstName", "Bob")
        Assert.EndsWith("/confirm.aspx", Url)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblEmailGroupLink WHERE GroupId = @p0 AND isConfirm = 0", g)))

        Dim link As String = Nothing
        For i As Integer = 1 To 40
            link = ConfirmLinkInMail("bob@mail.test", "bob", subject)
            If link IsNot Nothing Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Assert.NotNull(link)
        Open(Site & Regex.Match(link, "NewsSignUpConfirm\.aspx\?.*").Value)
        Assert.EndsWith("/confirm.aspx", Url)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblEmailGroupLink WHERE GroupId = @p0 AND isConfirm = 1", g)))
    End Sub

    ' 7: subscribers are added, searched by address, name and category, edited, put on and taken
    ' off another list, and removed; a user without the right to all lists (17) reaches none of
    ' this on another's list.
    <Fact>
    Public Sub SubscribersAreAddedSearchedEditedAndRemoved()
        Dim g As Integer = NewList(1, "")
        Dim other As Integer = NewList(0, "")
        SignIn()
        Open("Member.aspx")
        Assert.EndsWith("/MemberSearch.aspx", Url)
        Open("MemberAdd.aspx")
        PostBack("DdList", Guid(g), "TxtEmail", "eve@", "MemberAdd", "add")
        Assert.Contains("not a valid email address", Html)
        PostBack("TxtEmail", "eve@example.com", "TxtLastName", "Evans", "Sex", "IsFemale", "TxtCategory", "3", "MemberAdd2", "add")
        Assert.EndsWith("/MemberAddDone.aspx", Url)

        Open("MemberSearch.aspx")
        PostBack("DdList", Guid(g), "DdSearchBy", "LastName", "TxtKeyword", "vans", "Search", "search")
        Assert.Contains("eve@example.com", Html)
        Assert.Contains("1 records found", Html)
        PostBack("DdList", Guid(g), "DdSearchBy", "LastName", "TxtKeyword", "Evans & Sons", "Search", "search")
        Assert.Contains("0 records found", Html)
        Open("MemberSearch.aspx?g=" & Guid(g) & "&s=EmailAddress&p=1&k=example&c=3")
        Assert.Contains("eve@example.com", Html)
        Assert.Contains("1 records found", Html)
        Open(Link("edit"))
        Assert.Equal("Evans", Attr(Regex.Match(Html, "<input[^>]*name=""TxtLastName""[^>]*>").Value, "value"))
        PostBack("TxtCity", "Bergen", "MemberUpdate", "save")
        Assert.EndsWith("/MemberEditDone.aspx", Url)
        Assert.Equal("Bergen", CStr(Scalar("SELECT City FROM tblEmailAddress WHERE EmailAddress = 'eve@example.com'")))

        Open("MemberSearch.aspx?g=" & Guid(g) & "&s=EmailAddress&p=1&k=eve&c=all")
        Open(Link("edit"))
        PostBack("DdAvailable", Guid(other), "AddNew", "add")
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM vwEmailGroup WHERE GroupId = @p0 AND EmailAddress = 'eve@example.com'", other)))
        Open(Link("remove from list", Guid(other)))
        Assert.Contains("/MemberEdit.aspx?id=", Url)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblEmailGroupLink l JOIN tblEmailAddress a ON a.EmailId = l.EmailId WHERE a.EmailAddress = 'eve@example.com'")))

        Open("MemberSearch.aspx?g=" & Guid(g) & "&s=EmailAddress&p=1&k=eve&c=all")
        Open(Link("remove"))
        Assert.Contains("/MemberSearch.aspx?", Url)
        Assert.Contains("0 records found", Html)

        Dim name As String = "clerk " & g
        Exec("INSERT INTO tblRole (RoleName) VALUES (@p0)", name)
        Dim role As Integer = CInt(Scalar("SELECT RoleId FROM tblRole WHERE RoleName = @p0", name))
        Exec("INSERT INTO tblRoleAction (RoleId, ActionId) VALUES (@p0, 3); INSERT INTO tblRoleAction (RoleId, ActionId) VALUES (@p0, 6); INSERT INTO tblRoleAction (RoleId, ActionId) VALUES (@p0, 7)", role)
        Exec("INSERT INTO tblUser (UserName, Password, FromEmail, RoleId) VALUES (@p0, 'pw', 'bob@mail.test', @p1)", name, role)
        Dim clerk As Browser = New Browser().SignIn(name, "pw")
        Open("MemberSearch.aspx?g=" & Guid(g) & "&s=EmailAddress&p=1&k=&c=all")
        clerk.Open(Link("remove"))
        Assert.EndsWith("/AuthError.aspx", clerk.Url)
        Open(Link("edit"))
        clerk.Open(Link("remove from list", Guid(g)))
        Assert.EndsWith("/AuthError.aspx", clerk.Url)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblEmailGroupLink WHERE GroupId = @p0", g)))
        clerk.Open("MemberSearch.aspx?g=" & Guid(g) & "&s=EmailAddress&p=1&k=&c=all")
        Assert.EndsWith("/AuthError.aspx", clerk.Url)
        clerk.Open("ListImportCsv.aspx?id=" & Guid(g))
        Assert.EndsWith("/AuthError.aspx", clerk.Url)
    End Sub

    ''' <summary>The confirmation link in the mail with this subject in the mailbox, read with the
    ''' web app's own POP3 client; the mail is deleted once read.</summary>
    Private Shared Function ConfirmLinkInMail(ByVal user As String, ByVal pass As String, ByVal subject As String) As String
        Dim pop As New mailing.qqPop
        pop.PopServer = "127.0.0.1"
        pop.PopUser = user
        pop.PopPass = pass
        pop.Login()
        pop.GetStat()
        Dim link As String = Nothing
        For i As Integer = pop.MaxMsgNr To 1 Step -1
            Dim m As mailing.MailMessage = pop.PraseMsg(i)
            If m IsNot Nothing AndAlso m.Subject = subject Then
                link = Regex.Match(m.RawContent, "http://\S*NewsSignUpConfirm\.aspx\?g=\d+&e=\S+").Value
                pop.Del(i)
                Exit For
            End If
        Next
        pop.logout()
        Return link
    End Function
End Class
