Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' The sending service (003) and the maintenance service's task (004 qqMaintenance.DoTask), run through
''' their own classes against the database stand-in and this machine's mail servers (scripts/mail.sh):
''' SMTP 127.0.0.1:25 with the mailboxes alice@mail.test and bob@mail.test (nobody@mail.test is unknown
''' to it), the catch-all bounce@bounce.test, POP3 127.0.0.1:110, and the MX records of mail.test.
''' </summary>
Public Class ServiceTests

    Private Shared ReadOnly Boxes As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(ServiceTests).Assembly.Location), "../../../../run/mail/mailboxes"))
    ' What a test sends: its tag (the newsletter's name, in its subject), the list, the ids of the list's
    ' addresses, the newsletter and its queued send.
    Private ReadOnly tag As String = NewTag()
    Private ids() As Integer, groupId, camId, sentId As Integer

    ' 19 + 24: a due send goes out through the relay (after the login check) to each address of the
    ' list with its fields merged, tracking links, the open image, a text part and the bounce address;
    ' the address the server refuses is recorded as a return; the batch is closed.
    <Fact>
    Public Sub CheckTaskSendsDueCampaignAndRecordsRefusedAddressAsReturn()
        Settings("127.0.0.1", "alice@mail.test", "alice", False, False)
        NewSend("alice@mail.test", "bob@mail.test", "nobody@mail.test")
        ' (a root-relative link under the base, and a merged city outside ASCII for Bob)
        Exec("UPDATE tblCampaign SET HtmlBody = @p1 WHERE CamId = @p0", camId, "<html><head><base href=""http://example.com/news/""></head><body><p>Hello ##FirstName## from ##City##</p><p><a href=""/more.html"">more news</a></p></body></html>")
        Exec("UPDATE tblEmailAddress SET City = @p1 WHERE EmailId = @p0", ids(1), "Bobvill" & ChrW(233))

        Dim svc As New renviDor.qqMailSend
        Invoke(svc, "OnStop")
        svc.CheckTask()

        Dim mail As String = WaitForMail("mail.test/alice", tag)
        Assert.Contains("Subject: " & tag & " for Alice", mail)
        Assert.Contains("Hello Alice from Alicetown", mail)
        Assert.Contains("Return-Path: <news-c" & camId & "-g" & groupId & "e-" & ids(0) & "@bounce.test>", mail)
        Assert.Matches("http://127\.0\.0\.1:8080/mr\.aspx\?l=\d+&e=" & ids(0), mail)
        Assert.Contains("http://127.0.0.1:8080/img.aspx?c=" & camId & "&e=" & ids(0), mail)
        Assert.Contains("Content-type: text/plain; charset=us-ascii", mail)
        Assert.Equal("http://example.com/more.html", CStr(Scalar("SELECT FullUrl FROM tblLink WHERE CamId = @p0", camId)))
        Assert.Contains("Hello Bob from Bobvill=C3=A9", WaitForMail("mail.test/bob", tag))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tblSent WHERE SentId = @p0 AND isSent = 1", sentId)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblReturn WHERE EmailId = @p0 AND CamId = @p1", ids(2), camId)))
        Assert.Equal(2, CInt(Scalar("SELECT Status FROM tblCamSent WHERE SentId = @p0", sentId)))

        ' 003's qqSmtp: a sender name outside ASCII is an encoded word before the address; each Cc of a list is a recipient.
        Dim m As New renviDor.qqSmtp With {.SmtpServer = "127.0.0.1", .From = "bob@mail.test", .FromName = "Zoë", .To = "alice@mail.test", .Cc = "bob@mail.test; alice@mail.test", .Subject = tag & "cc", .TextBody = "cc"}
        m.SendMail()
        Assert.True(m.isOk, m.ErrDes)
        Assert.Contains("From: =?utf-8?Q?Zo=C3=AB?= <bob@mail.test>", WaitForMail("mail.test/bob", tag & "cc"))
    End Sub

    ' 46: 004's copy of the sender keeps the template's us-ascii for Alice and sends Bob's mail, whose
    ' merged city is not ASCII, as utf-8. (In an AppDomain of its own: its HttpUtility would put System.Web's
    ' configuration in place of this process's App.config, see Site.vb.)
    <Fact>
    Public Sub MailingSenderSendsNonAsciiMergedFieldsAsUtf8()
        Settings("127.0.0.1", "", "", False, False)
        NewSend("alice@mail.test", "bob@mail.test")
        Exec("UPDATE tblEmailAddress SET City = @p1 WHERE EmailId = @p0", ids(1), "Bobvill" & ChrW(233))
        Dim domain As AppDomain = AppDomain.CreateDomain("mailing", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.SetData("SentId", sentId)
            domain.DoCallBack(AddressOf MailingSend)
        Finally
            AppDomain.Unload(domain)
        End Try
        Assert.Contains("charset=us-ascii", WaitForMail("mail.test/alice", tag))
        Dim mail As String = WaitForMail("mail.test/bob", tag)
        Assert.Contains("charset=utf-8", mail)
        Assert.Contains("Hello Bob from Bobvill=C3=A9", mail)
    End Sub

    Private Shared Sub MailingSend()
        Dim s As New mailing.qqSending With {.SentId = CInt(AppDomain.CurrentDomain.GetData("SentId"))}
        s.SendCampaign()
    End Sub

    ' 20: an address whose sending failed is sent again by the retry pass and marked done.
    <Fact>
    Public Sub CheckRetryTaskResendsFailedAddress()
        Settings("127.0.0.1", "", "", False, False)
        NewSend("alice@mail.test")
        Exec("UPDATE tblCamSent SET Status = 2 WHERE SentId = @p0", sentId)
        ' What the sender records when a message cannot be handed over.
        Exec("EXEC Proc_SentErrAdd @SentId = @p0, @EmailId = @p1", sentId, ids(0))

        Dim svc As New renviDor.qqMailSend
        Invoke(svc, "OnStop")
        svc.CheckRetryTask()

        Assert.Contains("Hello Alice", WaitForMail("mail.test/alice", tag))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblSentErr WHERE SentId = @p0 AND EmailId = @p1 AND isDone = 1", sentId, ids(0))))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblSent WHERE SentId = @p0 AND isSent = 1", sentId)))
    End Sub

    ' 21: with direct sending the message goes to the MX host of the recipient's domain (the name
    ' server of the DnsMxServer setting); the relay named in the settings does not answer.
    <Fact>
    Public Sub DirectSendDeliversByMxRecord()
        Settings("127.0.0.2", "", "", True, False)
        NewSend("alice@mail.test")

        Send(sentId)

        Assert.Contains("Hello Alice", WaitForMail("mail.test/alice", tag))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblSent WHERE SentId = @p0 AND isSent = 1", sentId)))
        ' 003's qqSmtp reports a relay that does not answer as a failure.
        Dim m As New renviDor.qqSmtp With {.SmtpServer = "127.0.0.2", .From = "alice@mail.test", .To = "alice@mail.test", .TextBody = "x"}
        m.SendMail()
        Assert.False(m.isOk)
    End Sub

    ' 22: multi-threaded sending hands each address to qqSmtpMulti on the thread pool, which records
    ' its status itself, before the run closes the batch; a message that cannot be built (a charset
    ' the framework does not know) is recorded as a send error, not as sent.
    <Fact>
    Public Sub MultiThreadSendingDeliversAndRecordsStatus()
        Settings("127.0.0.1", "", "", False, True)
        NewSend("alice@mail.test", "bob@mail.test")

        Send(sentId)

        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tblSent WHERE SentId = @p0 AND isSent = 1", sentId)))
        Assert.Contains("Hello Alice", WaitForMail("mail.test/alice", tag))
        Assert.Contains("Hello Bob", WaitForMail("mail.test/bob", tag))

        NewSend("alice@mail.test")
        Exec("UPDATE tblCampaign SET HtmlBody = @p1 WHERE CamId = @p0", camId, "<html><head><meta charset=""x-unknown""></head><body>Hello</body></html>")
        Send(sentId)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblSent WHERE SentId = @p0 AND isSent = 1", sentId)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblSentErr WHERE SentId = @p0", sentId)))
    End Sub

    ' 22: one qqSmtpMulti used for two messages, as its Init allows: the first with a list of Cc
    ' addresses, a sender name and subject outside ASCII and a line that starts with a dot; the
    ' second without a Reply-To of its own.
    <Fact>
    Public Sub QqSmtpMultiSendsTheMessageAsGiven()
        Dim email As New renviDor.qqSmtpMulti
        email.From = "alice@mail.test"
        email.FromName = "Zo" & ChrW(235)
        email.To = "alice@mail.test"
        email.Cc = "bob@mail.test;alice@mail.test"
        email.ReplyTo = "bob@mail.test"
        email.Subject = "Gr" & ChrW(252) & "sse " & tag & " ?_"
        email.TextBody = "Hello" & vbCrLf & ".dot " & tag
        email.SendMail(New Threading.AutoResetEvent(False))
        Dim mail As String = WaitForMail("mail.test/alice", ".dot " & tag)
        Assert.Contains("From: =?utf-8?Q?Zo=C3=AB?= <alice@mail.test>", mail)
        Assert.Contains("Subject: =?utf-8?Q?Gr=C3=BCsse_" & tag & "_=3F=5F?", mail)
        Assert.Contains("Reply-To: bob@mail.test", mail)
        Assert.Contains(vbLf & ".dot " & tag, WaitForMail("mail.test/bob", tag))

        email.From = "alice@mail.test"
        email.To = "alice@mail.test"
        email.Subject = tag & " again"
        email.TextBody = "Hello again"
        email.SendMail(New Threading.AutoResetEvent(False))
        Assert.Contains("Reply-To: <alice@mail.test>", WaitForMail("mail.test/alice", tag & " again"))
    End Sub

    ' 23: a relay login that the server refuses stops the run before any mail: the send goes back to
    ' the queue and the error log says why.
    <Fact>
    Public Sub FailedSmtpLoginRollsBackTheSend()
        Settings("127.0.0.1", "alice@mail.test", "wrong", False, False)
        NewSend("alice@mail.test")
        ' As Proc_SendingTaskList leaves a send it hands out.
        Exec("UPDATE tblCamSent SET Status = 1 WHERE SentId = @p0", sentId)
        Dim errors As Integer = CInt(Scalar("SELECT COUNT(*) FROM tblErrLog WHERE ErrDes LIKE 'SMTP server validation failure%'"))

        Send(sentId)

        Assert.Equal(0, CInt(Scalar("SELECT Status FROM tblCamSent WHERE SentId = @p0", sentId)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblSent WHERE SentId = @p0 AND isSent = 1", sentId)))
        Assert.Equal(errors + 1, CInt(Scalar("SELECT COUNT(*) FROM tblErrLog WHERE ErrDes LIKE 'SMTP server validation failure%'")))
        Threading.Thread.Sleep(1000)
        Assert.Null(FindMail("mail.test/alice", tag))

        ' A relay that cannot be reached at all puts the send back in the queue as well.
        Settings("127.0.0.2", "", "", False, False)
        NewSend("alice@mail.test")
        Exec("UPDATE tblCamSent SET Status = 1 WHERE SentId = @p0", sentId)
        Send(sentId)
        Assert.Equal(0, CInt(Scalar("SELECT Status FROM tblCamSent WHERE SentId = @p0", sentId)))
    End Sub

    ' 26: one maintenance pass turns a due schedule into a send, records the bounce waiting in the
    ' bounce mailbox as a return of the address that its bounce address names, and unsubscribes the
    ' sender of a mail to the list's unsubscribe mailbox, answering with the list's responder text
    ' from that mailbox. A bounce address without an id and a cut-off multipart mail are passed over,
    ' and fields named in a DKIM-Signature are not taken for the header's own.
    <Fact>
    Public Sub MaintenancePassSchedulesReadsBouncesAndUnsubscribes()
        Settings("127.0.0.1", "", "", False, False)
        NewList("alice@mail.test", "bob@mail.test", "dave@mail.test")
        Exec("UPDATE tblGroup SET UseEmailUnSubscription = 1, PopServer = '127.0.0.1', PopUser = 'unsub@mail.test', PopPass = 'unsub', EmailUnSubScriptionResponder = @p1 WHERE GroupId = @p0", groupId, "You are off the list " & tag)
        camId = NewCampaign(groupId, tag)
        Exec("EXEC Proc_ScheduleAdd @CamId = @p0, @SendDate = @p1, @GroupId = @p2, @IsSubCategory = 0, @CategoryWhere = ''", camId, Now.AddMinutes(-1), groupId)
        ' The bounce mailbox holds only this test's bounce (a run stopped earlier may have left one).
        For Each d As String In New String() {"new", "cur"}
            If Directory.Exists(Path.Combine(Boxes, "bounce.test/bounce", d)) Then
                For Each f As String In Directory.GetFiles(Path.Combine(Boxes, "bounce.test/bounce", d))
                    File.Delete(f)
                Next
            End If
        Next
        Dim smtp As New Net.Mail.SmtpClient("127.0.0.1", 25)
        smtp.Send("MAILER-DAEMON@smtp.test", "news-c" & camId & "-g" & groupId & "e-" & ids(2) & "@bounce.test", "Undelivered Mail Returned to Sender", "user unknown")
        smtp.Send("bob@mail.test", "unsub@mail.test", "unsubscribe " & tag, "please remove me")
        smtp.Send("MAILER-DAEMON@smtp.test", "news-c" & camId & "-g" & groupId & "e-@bounce.test", "Undelivered Mail Returned to Sender", "user unknown")
        WaitForMail("bounce.test/bounce", "news-c" & camId & "-g")
        WaitForMail("bounce.test/bounce", "e-@bounce.test")
        WaitForMail("mail.test/unsub", "unsubscribe " & tag)
        Drop("bounce.test/bounce", "To: bounce@bounce.test", "Subject: cut off", "Content-Type: multipart/mixed; boundary=""b1""", "", "preamble", "--b1", "Content-Type: text/plain", "", "half a")
        Drop("mail.test/unsub", "DKIM-Signature: v=1; a=rsa-sha256; d=mail.test; h=from:to:subject:date; bh=YQ==; b=YQ==",
             "From: Alice <alice@mail.test>", "Reply-To: alice@mail.test", "To: unsub@mail.test", "Subject: unsubscribe " & tag, "", "please remove me")

        Dim task As New mailing.qqMaintenance
        task.DoTask()

        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCamSent WHERE CamId = @p0 AND GroupId = @p1 AND Status = 0 AND TotalEmails = 3", camId, groupId)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblReturn WHERE EmailId = @p0", ids(2))))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblEmailGroupLink WHERE GroupId = @p0 AND EmailId = @p1 AND Unsubscribed = 1", groupId, ids(1))))
        Assert.Contains("Subject: Re:unsubscribe " & tag, WaitForMail("mail.test/bob", "You are off the list " & tag))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblEmailGroupLink WHERE GroupId = @p0 AND EmailId = @p1 AND Unsubscribed = 1", groupId, ids(0))))
        Dim reply As String = WaitForMail("mail.test/alice", "You are off the list " & tag)
        Assert.Contains("From: <unsub@mail.test>", reply)
        Assert.Contains("Subject: Re:unsubscribe " & tag, reply)
        ' Every message read is deleted.
        Assert.Equal(0, Directory.GetFiles(Path.Combine(Boxes, "bounce.test/bounce/new")).Length + Directory.GetFiles(Path.Combine(Boxes, "bounce.test/bounce/cur")).Length)
    End Sub

    ' 6, 26: 004's qqSmtp (confirmation and auto-reply mails) reports a server that does not answer and
    ' sends again with the same object; the sender's name and a long subject are encoded words, the body
    ' is in the charset it names; SendMailOpen reconnects after a refused mail and chooses charset and
    ' encoding for each mail.
    <Fact>
    Public Sub MailingSmtpReportsFailuresAndEncodesEachMail()
        Dim m As New mailing.qqSmtp With {.Server = "127.0.0.2", .From = "bob@mail.test", .FromName = "Zoë", .To = "alice@mail.test", .Subject = tag & "s? " & New String("é"c, 40), .CharSet = "gb2312", .TextBody = "中文"}
        m.SendMail()
        Assert.False(m.isOk)
        m.Server = "127.0.0.1"
        m.SendMail()
        Assert.True(m.isOk, m.ErrDes)
        m.SendMail()
        Assert.True(m.isOk, m.ErrDes)
        Dim mail As String = WaitForMail("mail.test/alice", tag & "s")
        Assert.Contains("From: =?utf-8?Q?Zo=C3=AB?= <bob@mail.test>", mail)
        ' (read as stored: FindMail's undoing of soft line breaks would join the folded subject)
        Dim raw As String = File.ReadAllText(Array.Find(Directory.GetFiles(Path.Combine(Boxes, "mail.test/alice"), "*", SearchOption.AllDirectories), Function(f) File.ReadAllText(f).Contains(tag & "s")))
        Assert.Matches("\nSubject: =\?utf-8\?Q\?[^?\s]{1,63}\?=(\s+=\?utf-8\?Q\?[^?\s]{1,63}\?=)+\r?\nReply-To", raw)
        Assert.Contains("charset=gb2312", mail)
        Assert.Contains("=D6=D0=CE=C4", mail)

        Dim o As New mailing.qqSmtp With {.From = "bob@mail.test", .To = "nobody@mail.test", .Subject = tag & "o1", .TextBody = "plain"}
        o.SendMailOpen()
        Assert.False(o.isOk)
        o.To = "alice@mail.test"
        o.SendMailOpen()
        Assert.True(o.isOk, o.ErrDes)
        o.Subject = tag & "o2"
        o.TextBody = "Zoë"
        o.SendMailOpen()
        Assert.True(o.isOk, o.ErrDes)
        Invoke(o, "Disconnect")
        Assert.Contains("Content-type: text/plain; charset=us-ascii", WaitForMail("mail.test/alice", tag & "o1"))
        Assert.Contains("Zo=C3=AB", WaitForMail("mail.test/alice", tag & "o2"))
    End Sub

    ' 15: the live check of the SMTP settings (004's CheckSmtp) reads an EHLO reply that comes in two
    ' packets whole, so the login that follows gets its own replies.
    <Fact>
    Public Sub CheckSmtpReadsAnEhloReplyInParts()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.3"), 25)
        listener.Start()
        Dim server As New Threading.Thread(
            Sub()
                Try
                    Using c As Net.Sockets.TcpClient = listener.AcceptTcpClient(), r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream())
                        w.AutoFlush = True
                        w.Write("220 fake" & vbCrLf)
                        For Each reply As String In New String() {"250-fake|250 AUTH LOGIN", "334 VXNlcm5hbWU6", "334 UGFzc3dvcmQ6", "235 ok", "250 ok", "250 ok", "221 bye"}
                            r.ReadLine()
                            For Each part As String In reply.Split("|"c)
                                w.Write(part & vbCrLf)
                                Threading.Thread.Sleep(300)
                            Next
                        Next
                    End Using
                Catch ex As Exception
                    ' the client went away early
                End Try
            End Sub)
        server.IsBackground = True
        server.Start()
        Try
            Dim check As New mailing.CheckSmtp With {.Server = "127.0.0.3", .SmtpUser = "alice@mail.test", .SmtpPass = "alice"}
            check.CheckLogin("alice@mail.test")
            Assert.True(check.isOk, check.ErrDes)
        Finally
            listener.Stop()
            server.Join(5000)
        End Try
    End Sub

    ' 26: the maintenance pass's POP3 reader splits a multipart mail at a boundary that is not quoted,
    ' so a part holding "--" (a signature line) stays whole, and reads a part's last header line.
    <Fact>
    Public Sub PopReaderSplitsMultipartMailAtUnquotedBoundary()
        ' A first mail by SMTP makes the mailbox.
        Call New Net.Mail.SmtpClient("127.0.0.1", 25).Send("carol@mail.test", "offers@mail.test", "first " & tag, "x")
        WaitForMail("mail.test/offers", "first " & tag)
        Drop("mail.test/offers", "To: offers@mail.test", "Subject: parts " & tag, "Content-Type: multipart/alternative; boundary=b1", "",
             "--b1", "Content-Type: text/plain", "", "plain text", "-- ", "Carol", "--b1--")
        Dim pop As New mailing.qqPop
        pop.PopServer = "127.0.0.1"
        pop.PopUser = "offers@mail.test"
        pop.PopPass = "offers"
        pop.Login()
        pop.GetStat()
        Dim text As String = Nothing
        For i As Integer = 1 To pop.MaxMsgNr
            Dim m As mailing.MailMessage = pop.PraseMsg(i)
            If m.Subject = "parts " & tag Then text = m.TextBody
            pop.Del(i)
        Next
        pop.logout()
        Assert.Equal("plain text" & vbCrLf & "-- " & vbCrLf & "Carol" & vbCrLf, text)
    End Sub

    ' A UU attachment saved with no folder given goes to the current folder, its text before the begin
    ' line skipped, in place of a longer file of the same name.
    <Fact>
    Public Sub UuAttachmentIsSavedInTheCurrentFolder()
        Dim name As String = tag & ".txt"
        File.WriteAllText(name, "an older, longer file")
        Try
            Dim att As New mailing.Attachment
            att.IsUUencode = True
            att.UUString = "the file:" & vbCrLf & "begin 644 " & name & vbCrLf & "#0V%T" & vbCrLf & "`" & vbCrLf & "end" & vbCrLf
            att.SaveAs("")
            Assert.Equal("Cat", File.ReadAllText(name))
        Finally
            File.Delete(name)
        End Try
    End Sub

    ' 25: Mono's installer host finds 003's ProjectInstaller in renviDor.exe and installs and uninstalls
    ' the service with it.
    <Fact>
    Public Sub InstallUtilInstallsAndUninstallsQqMailSend()
        Dim exe As String = GetType(renviDor.qqMailSend).Assembly.Location
        For Each args As String In New String() {"", "/uninstall "}
            ' Mono's installutil reads an argument that starts with "/" as an option, so the path is relative.
            Dim p As Process = Process.Start(New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe " & args & Path.GetFileName(exe)) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Path.GetDirectoryName(exe)})
            Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, output)
            Assert.DoesNotContain("Can not create installer", output)
        Next
    End Sub

    ' 27: 005's Installer1 tries to start both services; Mono cannot control services, so each
    ' attempt ends in its message box (closed here as a user would), and the install still finishes.
    <Fact>
    Public Sub Installer1TriesToStartBothServices()
        Dim boxes As New List(Of String)
        Dim done As Boolean = False
        Dim closer As New Threading.Thread(
            Sub()
                While Not done
                    Try
                        For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms
                            SyncLock boxes
                                If Not boxes.Contains(f.GetHashCode().ToString) Then boxes.Add(f.GetHashCode().ToString)
                            End SyncLock
                            f.BeginInvoke(New Windows.Forms.MethodInvoker(AddressOf f.Close))
                        Next
                    Catch ex As InvalidOperationException
                    End Try
                    Threading.Thread.Sleep(200)
                End While
            End Sub)
        closer.IsBackground = True
        closer.Start()
        Try
            Dim installer As New RemoveTmp.Installer1
            installer.Install(New Hashtable)
        Finally
            done = True
        End Try
        Assert.Equal(2, boxes.Count)
    End Sub

    ' ---- helpers: the settings page's procedure, lists, newsletters and sends made by their procedures ----
    ' (An address is one row per owner, which another test may have added with other fields: NewList
    ' adds with Proc_SubscriberAddUpdate, the add that replaces an existing address's fields.)

    Private Sub Settings(ByVal server As String, ByVal user As String, ByVal pass As String, ByVal direct As Boolean, ByVal multi As Boolean)
        Exec("EXEC Proc_SettingUpdate @SmtpServer = @p0, @smtpUser = @p1, @SmtpPass = @p2, @ApplicationUrl = 'http://127.0.0.1:8080/', " &
             "@CatchAllDomain = '@bounce.test', @SoftReturn = 0, @PopServer = '127.0.0.1', @PopUser = 'bounce@bounce.test', @PopPass = 'bounce', " &
             "@AutoBounced = 1, @DirectSend = @p3, @MultiThread = @p4", server, user, pass, direct, multi)
    End Sub

    Private Sub NewList(ByVal ParamArray addresses() As String)
        Dim owner As Integer = CInt(Scalar("SELECT UserId FROM tblUser WHERE UserName = 'admin'"))
        Exec("EXEC Proc_GroupAdd @GroupName = @p0, @GroupDescription = '', @OwnerId = @p1, @ReplyToEmail = '', @UseConfirmText = 0, " &
             "@DoubleOptin = 0, @ConfirmText = '', @OptinRedirectUrl = '', @OptoutRedirectUrl = '', @UseEmailUnSubscription = 0, @PopServer = '', " &
             "@PopUser = '', @PopPass = '', @EmailResponder = '', @AutoBounced = 1, @ConfirmTextSubject = '', @EmailFormat = 1, @DblOptinUrl = ''", NewTag(), owner)
        groupId = CInt(Scalar("SELECT MAX(GroupId) FROM tblGroup"))
        ReDim ids(addresses.Length - 1)
        For i As Integer = 0 To addresses.Length - 1
            Dim name As String = StrConv(addresses(i).Split("@"c)(0), VbStrConv.ProperCase)
            Exec("DECLARE @id int; EXEC Proc_SubscriberAddUpdate @GroupId = @p0, @isHtml = 1, @isConfirm = 1, @EmailAddress = @p1, @FirstName = @p2, " &
                 "@LastName = '', @CategoryId = 0, @Sex = 2, @Company = '', @Address = '', @PostCode = '', @City = @p3, @Country = '', " &
                 "@OtherInfo1 = '', @OtherInfo2 = '', @rEmailId = @id OUTPUT", groupId, addresses(i), name, If(name = "Alice", "Alicetown", "Bobville"))
            ids(i) = CInt(Scalar("SELECT e.EmailId FROM tblEmailAddress e JOIN tblEmailGroupLink l ON l.EmailId = e.EmailId WHERE l.GroupId = @p0 AND e.EmailAddress = @p1", groupId, addresses(i)))
        Next
    End Sub

    Private Function NewCampaign(ByVal groupId As Integer, ByVal tag As String) As Integer
        Dim owner As Integer = CInt(Scalar("SELECT OwnerId FROM tblGroup WHERE GroupId = @p0", groupId))
        Exec("EXEC Proc_CamAdd @GroupId = @p0, @OwnerId = @p1, @CamName = @p2, @Subject = @p3, @HtmlBody = @p4, @TextBody = '', @UseHtmlEditor = 0",
             groupId, owner, tag, tag & " for ##FirstName##",
             "<html><body><p>Hello ##FirstName## from ##City##</p><p><a href=""http://example.com/news"">more news</a></p></body></html>")
        Return CInt(Scalar("SELECT MAX(CamId) FROM tblCampaign WHERE CamName = @p0", tag))
    End Function

    ''' <summary>A newsletter with the test's tag to a new list of these addresses, queued for sending.</summary>
    Private Sub NewSend(ByVal ParamArray addresses() As String)
        NewList(addresses)
        camId = NewCampaign(groupId, tag)
        Exec("EXEC Proc_CamSendAdd @CamId = @p0, @GroupId = @p1, @IsSubCategory = 0, @CategoryWhere = ''", camId, groupId)
        sentId = CInt(Scalar("SELECT MAX(SentId) FROM tblCamSent WHERE CamId = @p0", camId))
    End Sub

    Private Shared Sub Send(ByVal sentId As Integer)
        Dim s As New renviDor.qqSending
        s.SentId = sentId
        s.isRetry = False
        s.SendCampaign()
    End Sub

    Private Shared Function NewTag() As String
        Return "T" & System.Guid.NewGuid.ToString("N").Substring(0, 10)
    End Function

    Private Shared Sub Invoke(ByVal target As Object, ByVal method As String)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, Nothing)
    End Sub

    ''' <summary>The first delivered mail of the mailbox (domain/user) holding the text, quoted-printable undone; Nothing if none.</summary>
    Private Shared Function FindMail(ByVal box As String, ByVal text As String) As String
        Dim dir As String = Path.Combine(Boxes, box)
        If Not Directory.Exists(dir) Then Return Nothing
        For Each f As String In Directory.GetFiles(dir, "*", SearchOption.AllDirectories)
            If Path.GetFileName(Path.GetDirectoryName(f)) = "new" OrElse Path.GetFileName(Path.GetDirectoryName(f)) = "cur" Then
                Dim mail As String = File.ReadAllText(f).Replace("=" & vbCrLf, "").Replace("=" & vbLf, "").Replace("=3D", "=")
                If mail.Contains(text) Then Return mail
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Puts a mail, its lines joined with CRLF, straight into the mailbox (domain/user) that POP3 serves.</summary>
    Private Shared Sub Drop(ByVal box As String, ByVal ParamArray lines() As String)
        File.WriteAllText(Path.Combine(Boxes, box, "new", NewTag()), String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Private Shared Function WaitForMail(ByVal box As String, ByVal text As String) As String
        For i As Integer = 1 To 80
            Dim mail As String = FindMail(box, text)
            If mail IsNot Nothing Then Return mail
            Threading.Thread.Sleep(250)
        Next
        Throw New Xunit.Sdk.XunitException("no mail with " & text & " in the mailbox " & box)
    End Function
End Class
