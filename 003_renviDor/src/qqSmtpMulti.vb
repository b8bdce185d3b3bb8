' Sends one e-mail through a plain SMTP conversation on port 25 and records the outcome through
' stored procedures. A caller sets the address, body and server properties, may add attachments,
' then calls SendMail. SendMail runs TcpConnect, AuthLogin, AddAddress and SendMailData in that
' order and stops at the first step that clears m_isOk. SendMailData picks a charset and transfer
' encoding and builds the headers and a text, html or multipart body in one string, with
' quoted-printable, base64 and dot-stuffing applied. Every server reply is read by GetResponse or
' GetResponseCode, which poll the shared network stream for up to TimeOut seconds.
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.IO
Imports System.Net.Sockets
Imports microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' One instance handles one message at a time. The connection, replies and flags of a send stay in
''' fields until Init clears them.
''' </summary>
Public Class qqSmtpMulti
    Private m_From As String
    Private m_Return As String
    Private m_Subject As String
    Private m_TextBody As String
    Private m_HtmlBody As String
    Private m_SmtpServer As String
    Private m_SmtpUser As String
    Private m_SmtpPass As String
    Private m_To As String
    Private m_Cc As String
    ''' <summary>
    ''' Number of seconds that GetResponse and GetResponseCode wait for reply bytes before they
    ''' return "TIMEOUT!".
    ''' </summary>
    Private m_TimeOut As Integer
    Private m_ReplyTo As String
    Private m_FromName As String
    Private m_CharSet As String
    ''' <summary>
    ''' Initial means not yet chosen. SendMailData changes it to ASCII (written as 7bit) or
    ''' QuotedPrintable before it builds any part.
    ''' </summary>
    Private m_ContentTransferEncoding As EnumContentEncoding
    Private m_MailFormat As EnumMailFormat
    ''' <summary>
    ''' Init sets this to True. Any step that fails clears it, and SendMail checks it after each
    ''' step to decide whether to go on.
    ''' </summary>
    Private m_isOk As Boolean
    ''' <summary>
    ''' Holds the raw server reply or exception text of a failure. SendMail looks for "invalid
    ''' address" in it to choose how the failure is recorded.
    ''' </summary>
    Private m_ErrDes As String

    Private qqTcpClient As TcpClient
    Private qqNetworkStream As NetworkStream
    ''' <summary>
    ''' Both boundaries are made again for each message by NewBoundary. The alt boundary separates
    ''' the text and html alternatives, and the mixed boundary separates the body from the
    ''' attachments.
    ''' </summary>
    Private m_AltBoundary As String
    Private m_MixedBoundary As String
    ''' <summary>
    ''' Raw text of the last reply, still padded with NUL characters from the receive buffer.
    ''' SmtpReplyCode keeps its first two or three characters for comparison.
    ''' </summary>
    Private SmtpReply As String
    Private SmtpReplyCode As String

    ''' <summary>
    ''' AddAttachment sets this when it accepts a file. It decides whether SendMailData builds a
    ''' multipart/mixed message.
    ''' </summary>
    Private HasAttachment As Boolean
    Private AttachmentList As ArrayList

    Private isConnected As Boolean
    Private NrOfEmailSent As Integer
    Private m_IsSmtpProblem As Boolean
    Private m_UseDirectSend As Boolean
    ''' <summary>
    ''' Set when the server rejects the primary recipient at RCPT TO. SendMail then calls
    ''' ProcessReturn instead of InsertErrLog.
    ''' </summary>
    Private m_IsBadEmail As Boolean
    Private m_MxServer As String
    ''' <summary>
    ''' The email, campaign and send ids are passed to the stored procedures. Init does not reset
    ''' them, so they carry over between sends until the caller changes them.
    ''' </summary>
    Private m_EmailId As Integer
    Private m_CamId As Integer
    Private m_SendId As Integer
    ''' <summary>
    ''' Chooses which status procedure StatusUpdate runs after a successful send.
    ''' </summary>
    Private m_isRetry As Boolean

    Property isRetry() As Boolean
        Get
            Return m_isRetry
        End Get
        Set(ByVal Value As Boolean)
            m_isRetry = Value
        End Set
    End Property
    Property EmailId() As Integer
        Get
            Return m_EmailId
        End Get
        Set(ByVal Value As Integer)
            m_EmailId = Value
        End Set
    End Property
    Property SendId() As Integer
        Get
            Return m_SendId
        End Get
        Set(ByVal Value As Integer)
            m_SendId = Value
        End Set
    End Property
    Property CamId() As Integer
        Get
            Return m_CamId
        End Get
        Set(ByVal Value As Integer)
            m_CamId = Value
        End Set
    End Property
    ''' <summary>
    ''' When True, TcpConnect first tries the server that GetDirectServer finds for the domain of
    ''' To, and uses SmtpServer when none is found.
    ''' </summary>
    Property UseDirectSend() As Boolean
        Get
            Return m_UseDirectSend
        End Get
        Set(ByVal Value As Boolean)
            m_UseDirectSend = Value
        End Set
    End Property
    Property isBadEmail() As Boolean
        Get
            Return m_IsBadEmail
        End Get
        Set(ByVal Value As Boolean)
            m_IsBadEmail = Value
        End Set
    End Property
    Property FromName() As String
        Get
            Return m_FromName
        End Get
        Set(ByVal Value As String)
            m_FromName = Value
        End Set
    End Property
    ''' <summary>
    ''' Value in seconds. Init sets 10.
    ''' </summary>
    Property TimeOut() As Integer
        Get
            Return m_TimeOut
        End Get
        Set(ByVal Value As Integer)
            m_TimeOut = Value
        End Set
    End Property
    Property From() As String
        Get
            Return m_From
        End Get
        Set(ByVal Value As String)
            m_From = Value
        End Set
    End Property
    ''' <summary>
    ''' One address. AddAddress puts it in angle brackets when it has no "&gt;". Direct send takes
    ''' the text after its first "@" as the domain.
    ''' </summary>
    Property [To]() As String
        Get
            Return m_To
        End Get
        Set(ByVal Value As String)
            m_To = Value
        End Set
    End Property
    ''' <summary>
    ''' May hold several addresses separated by semicolons.
    ''' </summary>
    Property Cc() As String
        Get
            Return m_Cc
        End Get
        Set(ByVal Value As String)
            m_Cc = Value
        End Set
    End Property
    Property ReplyTo() As String
        Get
            Return m_ReplyTo
        End Get
        Set(ByVal Value As String)
            m_ReplyTo = Value
        End Set
    End Property
    ''' <summary>
    ''' Used for MAIL FROM. When it is empty, AddAddress uses From.
    ''' </summary>
    Property ReturnAddress() As String
        Get
            Return m_Return
        End Get
        Set(ByVal Value As String)
            m_Return = Value
        End Set
    End Property
    Property Subject() As String
        Get
            Return m_Subject
        End Get
        Set(ByVal Value As String)
            m_Subject = Value
        End Set
    End Property

    ''' <summary>
    ''' The body is stored as given; HtmlContent and TextContent apply the dot-stuffing.
    ''' </summary>
    Property TextBody() As String
        Get
            Return m_TextBody
        End Get
        Set(ByVal Value As String)
            m_TextBody = Value
        End Set
    End Property
    Property HtmlBody() As String
        Get
            Return m_HtmlBody
        End Get
        Set(ByVal Value As String)
            m_HtmlBody = Value
        End Set
    End Property

    ''' <summary>
    ''' Relay host, always contacted on port 25. Init sets the loopback address.
    ''' </summary>
    Property SmtpServer() As String
        Get
            Return m_SmtpServer
        End Get
        Set(ByVal Value As String)
            m_SmtpServer = Value
        End Set
    End Property
    ''' <summary>
    ''' AuthLogin runs only when both the user name and the password are non-empty. Both are sent as
    ''' base64 of their ASCII bytes.
    ''' </summary>
    Property SmtpUser() As String
        Get
            Return m_SmtpUser
        End Get
        Set(ByVal Value As String)
            m_SmtpUser = Value
        End Set
    End Property
    Property SmtpPass() As String
        Get
            Return m_SmtpPass
        End Get
        Set(ByVal Value As String)
            m_SmtpPass = Value
        End Set
    End Property
    ''' <summary>
    ''' Can be text, html or mime. SendMailData forces text when HtmlBody is empty and TextBody is
    ''' not. When the value is Initial, no body part is written.
    ''' </summary>
    Property MailFormat() As qqSmtpMulti.EnumMailFormat
        Get
            Return m_MailFormat
        End Get
        Set(ByVal Value As qqSmtpMulti.EnumMailFormat)
            m_MailFormat = Value
        End Set
    End Property
    ''' <summary>
    ''' An empty value means the charset is detected. With quoted-printable encoding, the name goes
    ''' to Encoding.GetEncoding, which throws for an unknown name, and SendMail records that as a
    ''' failed send.
    ''' </summary>
    Property CharSet() As String
        Get
            Return m_CharSet
        End Get
        Set(ByVal Value As String)
            m_CharSet = Value
        End Set
    End Property
    Property ContentTransferEncoding() As qqSmtpMulti.EnumContentEncoding
        Get
            Return m_ContentTransferEncoding
        End Get
        Set(ByVal Value As qqSmtpMulti.EnumContentEncoding)
            m_ContentTransferEncoding = Value
        End Set
    End Property
    Property isOk() As Boolean
        Get
            Return m_isOk
        End Get
        Set(ByVal Value As Boolean)
            m_isOk = Value
        End Set
    End Property
    ''' <summary>
    ''' The trim removes the NUL padding that remains when a reply, read into a zero-filled buffer,
    ''' is stored as the error text.
    ''' </summary>
    Property ErrDes() As String
        Get
            Return m_ErrDes.Trim(Chr(0))
        End Get
        Set(ByVal Value As String)
            m_ErrDes = Value
        End Set
    End Property
    ''' <summary>
    ''' Set for connection and login failures, as opposed to a server rejecting an address or a
    ''' message.
    ''' </summary>
    Property isSmtpProblem() As Boolean
        Get
            Return m_IsSmtpProblem
        End Get
        Set(ByVal Value As Boolean)
            m_IsSmtpProblem = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets every per-message field and opens a new TcpClient. Properties and attachments must
    ''' therefore be set again before each SendMail. The constructor and the end of SendMail both
    ''' call this method. The ids and the retry flag are left unchanged.
    ''' </summary>
    Public Sub Init()

        m_UseDirectSend = False
        m_IsBadEmail = False

        m_From = ""
        m_Return = ""
        m_Subject = ""
        m_TextBody = ""
        m_HtmlBody = ""
        m_SmtpServer = "127.0.0.1"
        m_SmtpUser = ""
        m_SmtpPass = ""
        m_To = ""
        m_Cc = ""
        m_ReplyTo = ""
        m_TimeOut = 10
        m_isOk = True
        m_ErrDes = ""
        m_FromName = ""
        m_Return = ""
        m_MailFormat = qqSmtpMulti.EnumMailFormat.text
        m_ContentTransferEncoding = EnumContentEncoding.Initial
        m_CharSet = ""

        SmtpReply = ""
        SmtpReplyCode = ""

        ' The connection of the previous message is closed before a new client replaces it.
        If Not qqTcpClient Is Nothing Then qqTcpClient.Close()
        qqTcpClient = New TcpClient
        HasAttachment = False
        AttachmentList = New ArrayList
        m_IsSmtpProblem = False
    End Sub
    ''' <summary>
    ''' Sends every command and the message itself. ASCII encoding turns each non-ASCII character
    ''' into "?", which is why headers and bodies are first turned into 7bit or quoted-printable
    ''' text.
    ''' </summary>
    Private Sub SendText(ByVal strMsg As String)
        'Convert string to byte array and send
        Dim temp As Byte() = Encoding.ASCII.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(temp, 0, temp.Length)
    End Sub
    ''' <summary>
    ''' Writes UTF-8 bytes, so non-ASCII characters keep their multi-byte form.
    ''' </summary>
    Private Sub SendData(ByVal strMsg As String)
        'Convert string to byte array and send
        Dim temp As Byte() = Encoding.UTF8.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(temp, 0, temp.Length)
    End Sub
    Private Sub SendDataASCII(ByVal strMsg As String)
        'Convert string to byte array and send
        Dim temp As Byte() = Encoding.ASCII.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(temp, 0, temp.Length)
    End Sub

    ''' <summary>
    ''' Encodes the ASCII bytes of the text in the form AUTH LOGIN expects. For example, "user"
    ''' becomes "dXNlcg==".
    ''' </summary>
    Private Function ToBase64(ByRef pstrText As String) As String
        'Convert the text to Base64 encoding
        Dim obj As New ASCIIEncoding()
        Dim bytText As Byte() = obj.GetBytes(pstrText)

        Return Convert.ToBase64String(bytText)
    End Function


    ''' <summary>
    ''' Opens the connection, checks the greeting and introduces the client. On failure it clears
    ''' m_isOk and leaves the reason in m_ErrDes.
    ''' </summary>
    Private Sub TcpConnect()

        Dim strServer, strDomain As String
        Dim TryAgain As Boolean = False
        Dim IsDomainSend As Boolean = True

        ' Direct send looks up a mail server for the recipient's domain. When none is found,
        ' the relay is used and IsDomainSend is cleared, so a failed connect then ends the
        ' attempt instead of trying the relay a second time.
        If m_UseDirectSend Then

            ' GetDirectServer reads m_To before AddAddress puts it in brackets.
            strServer = GetDirectServer(m_To)
            If strServer = "" Then
                strServer = m_SmtpServer
                IsDomainSend = False
            End If
        Else
            strServer = m_SmtpServer
        End If
        Try
            qqTcpClient.Connect(strServer, 25)
            qqNetworkStream = qqTcpClient.GetStream

            'Replaced with a more reliable Function GetResponse
            SmtpReply = GetResponse()
            ' Replies are compared on their first two characters, so a greeting of "220 ready"
            ' gives "22". A timeout gives "TI", which fails the check below.
            SmtpReplyCode = Left(SmtpReply, 2)

        Catch ex As Exception
            'Does not throw an error, try to send again.

            If m_UseDirectSend And IsDomainSend Then
                TryAgain = True
            Else
                m_isOk = False
                m_ErrDes = ex.Message
                m_IsSmtpProblem = True
                Exit Sub
            End If
        End Try

        ' Second attempt on the relay. It happens only when the server found for the domain
        ' refused the connection.
        If TryAgain Then
            Try
                'if send direct error, send again use smtp server.

                qqTcpClient.Connect(m_SmtpServer, 25)
                qqNetworkStream = qqTcpClient.GetStream

                'Replaced with a more reliable Function GetResponse
                SmtpReply = GetResponse()
                SmtpReplyCode = Left(SmtpReply, 2)

            Catch ex As Exception

                m_isOk = False
                m_ErrDes = ex.Message
                m_IsSmtpProblem = True
                Exit Sub

            End Try
        End If


        ' A greeting other than 22x ends the attempt, with the greeting text as the error.
        If SmtpReplyCode <> "22" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If

        strDomain = Replace(System.Environment.MachineName, " ", "")
        SendText("EHLO " & strDomain & vbCrLf)

        'Replaced with a more reliable Function GetResponse
        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 2)

        ' A server that rejects EHLO gets a plain HELO. Any reply to that other than 25x ends the
        ' attempt.
        If SmtpReplyCode <> "25" Then
            SendText("HELO" & vbCrLf)

            'Replaced with a more reliable Function GetResponse
            SmtpReply = GetResponse()
            SmtpReplyCode = Left(SmtpReply, 2)
            If SmtpReplyCode <> "25" Then
                m_isOk = False
                ErrDes = SmtpReply
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs the AUTH LOGIN exchange, which expects 334 after the command, 334 after the user name
    ''' and 235 after the password. GetResponseCode returns three characters, so a timeout ("TIM")
    ''' fails at whichever step it happens.
    ''' </summary>
    Private Sub AuthLogin()
        'ESMTP authentication using Login
        If m_SmtpUser <> "" And m_SmtpPass <> "" Then
            SendText("AUTH LOGIN" & vbCrLf)
            If GetResponseCode() <> "334" Then
                m_isOk = False
                m_IsSmtpProblem = True
                m_ErrDes = "Auth command failed"
                Exit Sub
            End If
            SendText(ToBase64(m_SmtpUser) & vbCrLf)
            If GetResponseCode() <> "334" Then
                m_isOk = False
                m_IsSmtpProblem = True
                m_ErrDes = "User name invalide"
                Exit Sub
            End If
            SendText(ToBase64(m_SmtpPass) & vbCrLf)

            If GetResponseCode() <> "235" Then
                m_isOk = False
                m_IsSmtpProblem = True
                m_ErrDes = "Login failed"
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Normalises the addresses, then sends MAIL FROM and one RCPT TO for each recipient. Line
    ''' breaks are removed first so that a value cannot add extra commands or headers. The bracketed
    ''' forms stay in the fields and are reused in the To and Cc headers.
    ''' </summary>
    Private Sub AddAddress()
        Dim strText As String
        Dim strRcpt() As String

        m_From = StripLineBreaks(m_From)
        m_To = StripLineBreaks(m_To)
        m_Cc = StripLineBreaks(m_Cc)
        m_Return = StripLineBreaks(m_Return)

        'Added to check from or to address is empty
        If m_From = "" Or m_To = "" Then
            m_isOk = False
            m_ErrDes = "from or to address is missing"
        End If

        'Add the < > to address as required
        If m_From.IndexOf(">") = -1 Then
            m_From = "<" & m_From & ">"
        End If
        If m_To.IndexOf(">") = -1 Then
            m_To = "<" & m_To & ">"
        End If
        If m_Cc <> "" Then
            ' A list separated by semicolons is bracketed address by address when it is split.
            If m_Cc.IndexOf(">") = -1 And m_Cc.IndexOf(";") = -1 And m_Cc.Length > 5 Then
                m_Cc = "<" & m_Cc & ">"
            End If
        End If

        ' The return path defaults to From, which is already in brackets at this point.
        If m_Return = "" Then
            m_Return = m_From
        End If
        If m_Return.IndexOf(">") = -1 Then
            m_Return = "<" & m_Return & ">"
        End If

        'Added to implement the Return Part
        strText = "MAIL FROM:" & m_Return & vbCrLf
        SendText(strText)
        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 2)
        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If

        strText = "RCPT TO:" & m_To & vbCrLf
        SendText(strText)
        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 2)
        ' Only a rejected primary recipient marks the address as bad. A rejected Cc address below
        ' fails the send without setting that flag.
        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            m_IsBadEmail = True
            Exit Sub
        End If
        'add cc address
        If m_Cc <> "" And m_Cc.Length > 6 Then
            If m_Cc.IndexOf(";") <> -1 Then
                strRcpt = m_Cc.Split(CChar(";"))
                For Each Item As String In strRcpt
                    If Item.IndexOf(">") = -1 Then Item = "<" & Item.Trim & ">"
                    strText = "RCPT TO:" & Item & vbCrLf
                    SendText(strText)
                    SmtpReply = GetResponse()
                    SmtpReplyCode = Left(SmtpReply, 2)
                    If SmtpReplyCode <> "25" Then
                        m_isOk = False
                        m_ErrDes = SmtpReply
                        Exit Sub
                    End If
                Next
            Else
                strText = "RCPT TO:" & m_Cc & vbCrLf
                SendText(strText)
                SmtpReply = GetResponse()
                SmtpReplyCode = Left(SmtpReply, 2)
                If SmtpReplyCode <> "25" Then
                    m_isOk = False
                    m_ErrDes = SmtpReply
                    Exit Sub
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Chooses the charset and transfer encoding, sends DATA, and builds all headers and the body
    ''' in one string. It then ends the string with a lone dot line, writes it in one call and
    ''' checks the final reply.
    ''' </summary>
    Private Sub SendMailData()
        Dim strMailData As String
        Dim strReplyTo As String
        Dim strFrom As String

        ' Checking
        '1 Charset
        '2 content transfer encoding

        Dim strAllData As String

        m_Subject = StripLineBreaks(m_Subject)
        m_FromName = StripLineBreaks(m_FromName)
        m_ReplyTo = StripLineBreaks(m_ReplyTo)

        ' The detection order is as follows. A meta charset found in the html, the text, the
        ' sender name or the subject wins. Otherwise us-ascii is used for pure ASCII content and
        ' utf-8 for anything else. For example, content="text/html; charset=iso-8859-1" gives
        ' iso-8859-1, and the next block then picks the encoding.
        If m_CharSet = "" Then
            strAllData = m_HtmlBody & m_TextBody & m_FromName & m_Subject
            m_CharSet = getCharSet(strAllData)

            If m_CharSet = "" Then
                If isAscii(strAllData) Then
                    m_CharSet = "us-ascii"
                    If m_ContentTransferEncoding = EnumContentEncoding.Initial Then
                        m_ContentTransferEncoding = EnumContentEncoding.ASCII
                    End If
                Else
                    m_CharSet = "utf-8"
                    If m_ContentTransferEncoding = EnumContentEncoding.Initial Then
                        m_ContentTransferEncoding = EnumContentEncoding.QuotedPrintable
                    End If
                End If
            End If
        End If

        Dim strContent As String
        ' Reached while the encoding is still Initial, as after a given or a meta charset. ASCII
        ' bodies are sent as 7bit and any other body as quoted-printable.
        If m_ContentTransferEncoding = EnumContentEncoding.Initial Then
            strContent = m_HtmlBody & vbCrLf & vbCrLf & m_TextBody
            If isAscii(strContent) Then
                m_ContentTransferEncoding = EnumContentEncoding.ASCII
            Else
                m_ContentTransferEncoding = EnumContentEncoding.QuotedPrintable
            End If

        End If

        SendText("DATA" & vbCrLf)

        'Replaced with a more reliable Function GetResponse
        SmtpReply = GetResponse()
        ' DATA is checked on three characters: the server must reply 354.
        SmtpReplyCode = Left(SmtpReply, 3)
        If SmtpReplyCode <> "354" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If

        If m_ReplyTo = "" Then
            strReplyTo = m_From
        Else
            strReplyTo = m_ReplyTo
        End If

        ' The "zz" specifier gives the signed hour offset, such as "+02", and the appended "00"
        ' turns it into "+0200".
        strMailData = strMailData + "Date: " + Now.ToString("ddd, d MMM yyyy HH:mm:ss zz") + "00" + vbCrLf

        'Added to encode the M_FromName portion to Quoted-Printable format
        strFrom = m_From
        If m_FromName <> "" Then
            ' The quoted name is joined to the bracketed address. A non-ASCII name becomes
            ' encoded words, without quotes, and the address follows them as it is.
            strFrom = """" & m_FromName & """" & m_From
            If Not isAscii(m_FromName) Then
                strFrom = QPEncodeHeader(m_FromName, m_CharSet) & " " & m_From
            End If
        End If

        strMailData = strMailData & "From: " & strFrom & vbCrLf

        strMailData = strMailData & "To: " & m_To & vbCrLf

        If m_Cc <> "" And m_Cc.Length > 6 Then
            strMailData = strMailData & "Cc: " & m_Cc & vbCrLf
        End If

        ' An ASCII subject is sent as it is. Any other subject becomes encoded words in the chosen
        ' charset.
        If Not isAscii(m_Subject) Then
            m_Subject = QPEncodeHeader(m_Subject, m_CharSet)
        End If

        strMailData = strMailData + "Subject: " & m_Subject & vbCrLf
        strMailData = strMailData + "Reply-To: " & strReplyTo & vbCrLf

        'Replaced the Xmailer with a constant
        strMailData += "X-Mailer: " & Xmailer & vbCrLf

        'Code to see if it is a text only message
        'Will let the program optimise the mail format whether as text or multimart
        If m_HtmlBody = "" And m_TextBody <> "" Then
            m_MailFormat = qqSmtpMulti.EnumMailFormat.text
        End If

        ' Without attachments, the body is a single part or a multipart/alternative. With
        ' attachments, everything sits inside multipart/mixed.
        Select Case HasAttachment
            Case False
                'No attachment
                If m_MailFormat = qqSmtpMulti.EnumMailFormat.html Then
                    strMailData += HtmlContent()
                ElseIf m_MailFormat = qqSmtpMulti.EnumMailFormat.text Then
                    strMailData += TextContent()
                ElseIf m_MailFormat = qqSmtpMulti.EnumMailFormat.mime Then
                    'both html and Plain Text alt
                    m_AltBoundary = NewBoundary("1")
                    m_MixedBoundary = NewBoundary("2")

                    strMailData += "MIME-version: 1.0" + vbCrLf
                    strMailData += "Content-type: multipart/alternative; boundary=" + m_AltBoundary + vbCrLf

                    strMailData += vbCrLf + "This is a multi-part message in MIME format." + vbCrLf + vbCrLf

                    strMailData += "--" + m_AltBoundary + vbCrLf
                    strMailData += TextContent() & vbCrLf & vbCrLf

                    strMailData += "--" + m_AltBoundary + vbCrLf
                    strMailData += HtmlContent() & vbCrLf & vbCrLf

                    '--unique-boundary-1--
                    strMailData += "--" + m_AltBoundary + "--"

                End If
            Case True
                'There are attachment(s)
                m_AltBoundary = NewBoundary("1")
                m_MixedBoundary = NewBoundary("2")

                strMailData += "MIME-version: 1.0" + vbCrLf
                ' With attachments, the outer multipart/mixed uses m_MixedBoundary. A mime body nests
                ' a multipart/alternative that uses m_AltBoundary inside the first part, so the two
                ' boundaries must differ.
                strMailData += "Content-type: multipart/mixed; boundary=" + m_MixedBoundary + vbCrLf

                strMailData += vbCrLf + "This is a multi-part message in MIME format." + vbCrLf + vbCrLf

                strMailData += "--" + m_MixedBoundary + vbCrLf

                If m_MailFormat = qqSmtpMulti.EnumMailFormat.text Then

                    strMailData += TextContent() & vbCrLf & vbCrLf

                ElseIf m_MailFormat = qqSmtpMulti.EnumMailFormat.html Then

                    strMailData += HtmlContent() & vbCrLf & vbCrLf

                ElseIf m_MailFormat = qqSmtpMulti.EnumMailFormat.mime Then

                    ' The nested alternative part carries its own headers and its own closing
                    ' boundary inside the first mixed part.
                    strMailData += "MIME-version: 1.0" + vbCrLf
                    strMailData += "Content-type: multipart/alternative; boundary=" + m_AltBoundary + vbCrLf

                    strMailData += vbCrLf + "This is a multi-part message in MIME format." + vbCrLf + vbCrLf

                    strMailData += "--" + m_AltBoundary + vbCrLf
                    strMailData += TextContent() & vbCrLf & vbCrLf

                    strMailData += "--" + m_AltBoundary + vbCrLf
                    strMailData += HtmlContent() & vbCrLf & vbCrLf

                    '--unique-boundary-1--
                    strMailData += "--" + m_AltBoundary + "--" & vbCrLf & vbCrLf

                End If

                ' Each attachment part opens with the mixed boundary, and the closing delimiter
                ' follows after all of them.
                strMailData += AttachmentString(m_MixedBoundary)

                '--unique-boundary-2--
                strMailData += "--" + m_MixedBoundary + "--"

        End Select
        ' A lone dot on its own line ends DATA. DoubDots has already doubled the leading dots in
        ' the body parts, so their content cannot end it early.
        strMailData += vbCrLf + "." + vbCrLf

        SendText(strMailData)

        'Replaced with a more reliable Function GetResponse
        SmtpReply = GetResponse()
        ' After the dot, the server confirms acceptance with 250, compared here as "25".
        SmtpReplyCode = Left(SmtpReply, 2)
        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Builds the headers and body of the html part. It also stores the html, wrapped in html tags
    ''' where they are missing, back into m_HtmlBody. For example, "&lt;p&gt;Hi&lt;/p&gt;" becomes
    ''' "&lt;html&gt;&lt;p&gt;Hi&lt;/p&gt;&lt;/html&gt;".
    ''' </summary>
    Private Function HtmlContent() As String

        Dim strLine As String

        If m_HtmlBody.ToLower.IndexOf("<html") = -1 Then
            m_HtmlBody = "<html>" & m_HtmlBody
        End If

        If m_HtmlBody.ToLower.IndexOf("</html>") = -1 Then
            m_HtmlBody = m_HtmlBody & "</html>"
        End If

        strLine = strLine + "Content-type: text/html; charset=" + m_CharSet + vbCrLf

        If m_ContentTransferEncoding = EnumContentEncoding.QuotedPrintable Then

            strLine = strLine + "Content-transfer-encoding: Quoted-Printable" & vbCrLf

            strLine = strLine + vbCrLf
            strLine = strLine + QPEncode(m_HtmlBody)
        Else
            strLine = strLine + "Content-transfer-encoding: 7bit" & vbCrLf

            strLine = strLine + vbCrLf
            strLine = strLine + m_HtmlBody
        End If

        ' Applied to the whole part. A body that starts with "." is therefore doubled as well,
        ' because it follows the blank line after the headers.
        strLine = DoubDots(strLine)

        HtmlContent = strLine
    End Function
    ''' <summary>
    ''' When there is no text body, one is derived from the html through RemoveTag and stored in
    ''' m_TextBody, so a mime message gets both alternatives.
    ''' </summary>
    Private Function TextContent() As String

        Dim strLine As String

        If m_TextBody = "" And m_HtmlBody <> "" Then
            Dim objRemoveTag As New RemoveTag
            objRemoveTag.HtmlBody = m_HtmlBody
            m_TextBody = objRemoveTag.ReturnText
            objRemoveTag = Nothing
        End If

        strLine = strLine + "Content-type: text/plain; charset=" + m_CharSet + vbCrLf

        If m_ContentTransferEncoding = EnumContentEncoding.QuotedPrintable Then

            strLine = strLine + "Content-transfer-encoding: Quoted-Printable" & vbCrLf

            strLine = strLine + vbCrLf
            strLine = strLine + QPEncode(m_TextBody)
        Else
            strLine = strLine + "Content-transfer-encoding: 7bit" & vbCrLf

            strLine = strLine + vbCrLf
            strLine = strLine + m_TextBody
        End If

        strLine = DoubDots(strLine)

        TextContent = strLine

    End Function
    ''' <summary>
    ''' Builds one base64 part for each listed file and skips any file that no longer exists. Each
    ''' part starts with the given boundary, and the caller adds the closing one.
    ''' </summary>
    Private Function AttachmentString(ByVal Boundary As String)

        Dim strAttachment As String = ""
        Dim str64Attachment As String
        Dim intLoop As Integer
        Dim objFile As FileInfo
        Dim strFileName As String
        Dim strContentType, strFileShortName As String

        If HasAttachment Then
            For intLoop = 0 To AttachmentList.Count - 1
                strFileName = AttachmentList(intLoop)
                objFile = New FileInfo(strFileName)
                If objFile.Exists Then
                    strFileShortName = objFile.Name
                    strContentType = GetContentType(objFile.Extension)
                    str64Attachment = "--" & Boundary & vbCrLf
                    str64Attachment += "Content-Type: " + strContentType + ";name=" + Chr(34) + strFileShortName + Chr(34) + vbCrLf
                    str64Attachment += "Content-Transfer-Encoding: base64" + vbCrLf
                    str64Attachment += "Content-Disposition: attachment; FileName = " & Chr(34) & strFileShortName & Chr(34) & vbCrLf
                    str64Attachment += vbCrLf
                    str64Attachment += Base64String(strFileName)
                    str64Attachment += vbCrLf

                    strAttachment += str64Attachment
                End If
            Next
        End If
        Return strAttachment
    End Function
    ''' <summary>
    ''' Every extension maps to application/octet-stream.
    ''' </summary>
    Private Function GetContentType(ByVal strExtension As String) As String
        Dim strContentType As String = "application/octet-stream"
        Return strContentType
    End Function
    ''' <summary>
    ''' Reads the whole file and breaks the base64 text with CR LF every 76 characters. For example,
    ''' 200 characters give a breakLength of 3. Breaks go in at positions 76 and 154, and the next
    ''' position, 232, passes the new length of 204, so the lines hold 76, 76 and 48 characters. An
    ''' empty file gives an empty string.
    ''' </summary>
    Private Function Base64String(ByVal inputFileName As String) As String
        Dim fs As New System.IO.FileStream(inputFileName, IO.FileMode.Open, IO.FileAccess.Read)
        Dim binBuffer(CInt(fs.Length) - 1) As Byte
        Dim fileRead As Long = fs.Read(binBuffer, 0, fs.Length)

        fs.Close()

        Dim b64File As String = Convert.ToBase64String(binBuffer, 0, binBuffer.Length)
        Dim currentSpot As Integer = 0
        Dim breakLength As Integer = CInt(b64File.Length / 74)
        Dim intLoop As Integer

        For intLoop = 0 To breakLength

            currentSpot += 76

            If currentSpot > b64File.Length Or currentSpot = (b64File.Length) Then
                Exit For
            End If

            b64File = b64File.Insert(currentSpot, vbCrLf)

            currentSpot += 2
        Next

        Return b64File
    End Function
    ''' <summary>
    ''' Sends QUIT and reads the reply without checking it. SendMail calls this method on success
    ''' and after each failed step.
    ''' </summary>
    Private Sub Disconnect()
        SendText("QUIT" & vbCrLf)
        GetResponseCode()
    End Sub
    ''' <summary>
    ''' Waits up to m_TimeOut seconds for data, makes one Read of up to ReceiveBufferSize bytes and
    ''' returns the first three characters. Without data it returns "TIMEOUT!".
    ''' </summary>
    Private Function GetResponseCode() As String
        Dim strReply As String
        Dim byteData(1000) As Byte

        'Get the response code
        byteData = New [Byte](qqTcpClient.ReceiveBufferSize) {}
        Dim StartSecond As Double = Now.TimeOfDay.TotalSeconds
        Dim ElapsedSecond As Double
        ' Busy-polls DataAvailable and measures elapsed time from the time of day in seconds.
        Do Until qqNetworkStream.DataAvailable
            ElapsedSecond = Now.TimeOfDay.TotalSeconds - StartSecond
            If ElapsedSecond > m_TimeOut Then
                strReply = "TIMEOUT!"
                Return strReply
            End If
        Loop
        If qqNetworkStream.DataAvailable Then
            qqNetworkStream.Read(byteData, 0, qqTcpClient.ReceiveBufferSize)
            strReply = System.Text.Encoding.ASCII.GetString(byteData)
        Else
            strReply = "TIMEOUT!"
            Return strReply
        End If

        strReply = Microsoft.VisualBasic.Left(strReply, 3)

        Return strReply

    End Function
    ''' <summary>
    ''' Uses the same wait and single read as GetResponseCode, but returns the whole decoded text.
    ''' Callers cut it to a code and keep it for error messages.
    ''' </summary>
    Private Function GetResponse() As String

        Dim strReply As String

        'Get the response code
        Dim byteData(1000) As Byte
        byteData = New [Byte](qqTcpClient.ReceiveBufferSize) {}

        Dim StartSecond As Double = Now.TimeOfDay.TotalSeconds
        Dim ElapsedSecond As Double
        Do Until qqNetworkStream.DataAvailable
            ElapsedSecond = Now.TimeOfDay.TotalSeconds - StartSecond
            If ElapsedSecond > m_TimeOut Then
                strReply = "TIMEOUT!"
                Return strReply
            End If
        Loop

        If qqNetworkStream.DataAvailable Then
            qqNetworkStream.Read(byteData, 0, qqTcpClient.ReceiveBufferSize)
            strReply = System.Text.Encoding.ASCII.GetString(byteData)
        Else
            'Unknown error, should never reach here
            strReply = "TIMEOUT!"
            Return strReply
        End If

        GetResponse = strReply

    End Function
    ''' <summary>
    ''' Removes CR and LF anywhere in the value. Nothing is returned unchanged.
    ''' </summary>
    Private Function StripLineBreaks(ByVal strValue As String) As String
        If strValue Is Nothing Then
            Return strValue
        End If
        Return strValue.Replace(vbCr, "").Replace(vbLf, "")
    End Function
    ''' <summary>
    ''' For example, "a" CR LF ".b" becomes "a" CR LF "..b", and the receiving server removes one
    ''' dot again. A dot that does not follow a CR LF pair is left alone.
    ''' </summary>
    Private Function DoubDots(ByVal strHtml2 As String) As String

        'Replace . with .. at the start of the newline, otherwise it terminates the data command
        Dim strTarget As String
        strTarget = strHtml2

        strTarget = Replace(strTarget, vbCrLf & ".", vbCrLf & "..")

        DoubDots = strTarget
    End Function
    ''' <summary>
    ''' The regex takes the first meta tag with "charset=" on the same line and captures a
    ''' double-quoted, single-quoted or bare value. A bare value ends at whitespace, "&gt;" or a
    ''' double quote. For example, content="text/html; charset=utf-8" gives utf-8. When nothing
    ''' matches, the result is an empty string.
    ''' </summary>
    Private Function getCharSet(ByVal strHtml As String) As String

        Dim charSet As String = ""
        Dim strPattern As String = "<meta.*?charset\s*=\s*(""(?<CharSet>\S.*?)""|'(?<CharSet>\S.*?)'|(?<CharSet>.*?)[\s\>""])"

        Dim matchResults As Match = Regex.Match(strHtml, strPattern, RegexOptions.IgnoreCase)

        If matchResults.Success Then
            charSet = matchResults.Groups("CharSet").Value
        End If

        Return charSet

    End Function
    ''' <summary>
    ''' Round-trips the text through ASCII, which replaces each non-ASCII character with "?". The
    ''' text counts as ASCII when it comes back unchanged. For example, "café" comes back as "caf?",
    ''' so it is not ASCII.
    ''' </summary>
    Private Function isAscii(ByVal strText As String) As Boolean

        Dim strTemp As String

        Dim byteTemp As Byte() = ASCIIEncoding.ASCII.GetBytes(strText)

        strTemp = ASCIIEncoding.ASCII.GetString(byteTemp)

        If strTemp = strText Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Encodes the bytes of the text in m_CharSet. Printable ASCII other than "=" stays as it is,
    ''' and so do tab, space, CR and LF. Every other byte becomes "=" followed by two upper-case hex
    ''' digits. In utf-8, for example, "é" is the bytes C3 A9 and gives "=C3=A9".
    ''' </summary>
    Private Function QPEncode(ByVal strInput As String) As String
        'This is a more speedy method

        Dim asc As Integer
        Dim strHex As String = ""
        Dim i, lineLength, maxLength As Integer
        Dim resultString As New System.Text.StringBuilder
        lineLength = 0
        maxLength = 70

        Dim encEncode As System.Text.Encoding = System.Text.Encoding.GetEncoding(m_CharSet)
        Dim byteinput As Byte() = encEncode.GetBytes(strInput)


        For i = 0 To byteinput.Length - 1
            Dim singlebyte As Byte = byteinput(i)

            asc = singlebyte

            Select Case asc
                Case Is < &H21, &H3D, Is > &H7E
                    If asc = &HA Or asc = &HD Then
                        resultString.Append(Chr(asc))
                        lineLength = 0
                    ElseIf asc = &H9 Or asc = &H20 Then
                        resultString.Append(Chr(asc))
                    Else
                        strHex = Hex(asc).ToUpper
                        If strHex.Length = 1 Then
                            strHex = "0" & strHex
                        End If
                        resultString.Append("=" & strHex)
                        lineLength += 3
                    End If
                Case Else
                    resultString.Append(Chr(asc))
                    lineLength += 1
                    'Rule 5: Lines must not be too long
            End Select
            ' A soft break, "=" then CR LF, is added once the counted characters pass 70. A CR or
            ' LF resets the count.
            If lineLength > maxLength Then
                resultString.Append("=" & vbCrLf)
                lineLength = 0
            End If
        Next
        'fix tab/space at end of line
        resultString.Replace(vbTab & vbCrLf, vbTab & "=" & vbCrLf & vbCrLf)
        ' A space or tab before CR LF gets a soft break after it. For example, "a " CR LF becomes
        ' "a =" CR LF CR LF, so the trailing space survives transport.
        resultString.Replace(" " & vbCrLf, " " & "=" & vbCrLf & vbCrLf)
        Return resultString.ToString
    End Function
    ''' <summary>
    ''' Builds a Q encoded word of the form "=?charset?Q?...?=". Bytes are escaped as in QPEncode,
    ''' and a space becomes "_". Once more than 58 characters are written, the word is closed and a
    ''' new one is opened, separated by spaces. For example, "Café" in utf-8 gives
    ''' "=?utf-8?Q?Caf=C3=A9?=".
    ''' </summary>
    Private Function QPEncodeHeader(ByVal fstrInput As String, ByVal fCharSet As String) As String

        Dim asc As Integer
        Dim strHex As String = ""
        Dim i, lineLength, maxLength As Integer
        Dim resultString As New System.Text.StringBuilder
        lineLength = 0
        maxLength = 58
        Dim strHeader As String

        Dim encEncode As System.Text.Encoding = System.Text.Encoding.GetEncoding(fCharSet)
        Dim byteinput As Byte() = encEncode.GetBytes(fstrInput)


        For i = 0 To byteinput.Length - 1

            ' The limit is checked before each byte, so a word can run up to three characters past
            ' 58 before it is closed.
            If lineLength > maxLength Then
                resultString.Append("?=" & "  " & " =?" & fCharSet & "?Q?")
                lineLength = 0
            End If

            Dim singlebyte As Byte = byteinput(i)

            asc = singlebyte

            Select Case asc
                ' "?" (0x3F) and "_" (0x5F) are escaped too, since in an encoded word they end
                ' the word and stand for a space.
                Case Is < &H21, &H3D, &H3F, &H5F, Is > &H7E
                    If asc = &HA Or asc = &HD Then
                        resultString.Append(Chr(asc))
                        lineLength = 0
                    Else
                        strHex = Hex(asc).ToUpper
                        If strHex.Length = 1 Then
                            strHex = "0" & strHex
                        End If
                        If strHex = "20" Then
                            resultString.Append("_")
                            lineLength += 1
                        Else
                            resultString.Append("=" & strHex)
                            lineLength += 3

                        End If
                    End If
                Case Else
                    resultString.Append(Chr(asc))
                    lineLength += 1
            End Select
        Next
        'fix tab/space at end of line
        resultString.Replace(vbTab & vbCrLf, vbTab & "=" & vbCrLf & vbCrLf)
        resultString.Replace(" " & vbCrLf, " " & "=" & vbCrLf & vbCrLf)

        strHeader = resultString.ToString

        strHeader = "=?" & fCharSet & "?Q?" & strHeader & "?="

        Return strHeader
    End Function

    ''' <summary>
    ''' Builds the prefix, then the 32 hex digits of a new GUID without dashes, then the current
    ''' second (0 to 59). The prefixes "1" and "2" keep the alternative and mixed boundaries apart.
    ''' </summary>
    Private Function NewBoundary(ByVal sInit As String) As String

        Dim tmp As String
        tmp = System.Guid.NewGuid.ToString()
        tmp = Replace(tmp, "-", "")
        tmp += Now().Second.ToString
        NewBoundary = sInit & tmp
    End Function
    ''' <summary>
    ''' Takes the text after the first "@" as the domain, asks DnsMx.GetMXRecords for its records
    ''' and returns the first entry. An address without "@", or a lookup error, gives an empty
    ''' string, and TcpConnect then uses SmtpServer. The lookup error text is left in m_ErrDes.
    ''' </summary>
    Private Function GetDirectServer(ByVal fEmailAddress As String) As String

        If fEmailAddress.IndexOf("@") = -1 Then
            Return ""
        End If

        Dim DomainName As String
        Dim MxRecords() As String
        Dim MxServer As String

        DomainName = fEmailAddress.Substring(fEmailAddress.IndexOf("@") + 1)

        Try
            MxRecords = DnsMx.GetMXRecords(DomainName)
        Catch ex As Exception
            m_ErrDes = "dnsmx.getmxrecrods: " & DomainName & " " & ex.Message
            Return ""
        End Try


        MxServer = MxRecords(0)

        Return MxServer


    End Function
    ''' <summary>
    ''' Calls Init so the fields have their defaults and a TcpClient exists before the first send.
    ''' </summary>
    Public Sub New()
        Me.Init()
    End Sub
    ''' <summary>
    ''' Entry point for one send. The state argument must be an AutoResetEvent. It is signalled
    ''' last, after the outcome is written and Init has reset the object, so a caller waiting on it
    ''' can load the next message into the same instance.
    ''' </summary>
    Public Sub SendMail(ByVal state As Object)

        Try

            TcpConnect()

            ' Each step returns with m_isOk cleared on failure. QUIT is still sent before the jump
            ' to the outcome handling.
            If Not m_isOk Then
                Disconnect()
                GoTo EndSub
            End If

            AuthLogin()

            If Not m_isOk Then
                Disconnect()
                GoTo EndSub
            End If

            AddAddress()

            If Not m_isOk Then
                Disconnect()
                GoTo EndSub
            End If

            SendMailData()

            If Not m_isOk Then
                Disconnect()
                GoTo EndSub
            End If

            Disconnect()

        Catch ex As Exception
            qqLog.AddLog("MultiThreads sending error, qqSmtpMulti.vb SendMail try catch error." & ex.Message)
            ' The message was not handed over; it is recorded below as a send error.
            m_isOk = False
        End Try

EndSub:
        ' A success records the send through StatusUpdate. A failure is logged first. A rejected
        ' primary recipient, or an error containing "invalid address", then goes to ProcessReturn,
        ' and any other failure goes to InsertErrLog.
        If m_isOk Then
            StatusUpdate(m_EmailId, m_SendId, m_isRetry)
        Else
            qqLog.AddLog("MultiThreads sending error, qqSmtpMulti.vb SendMail error" & m_ErrDes)
            If m_IsBadEmail Or (m_ErrDes.ToLower.IndexOf("invalid address") <> -1) Then
                'delete from email list and insert into return.
                ProcessReturn(m_EmailId, m_CamId)
            Else
                InsertErrLog(m_EmailId, m_SendId)
            End If
        End If

        ' The reset happens before the signal, so the waiting caller never sees this message's
        ' fields.
        Init()
        CType(state, System.Threading.AutoResetEvent).Set()
    End Sub
    ''' <summary>
    ''' Ignores paths of files that do not exist. Accepted files are read and encoded only when the
    ''' message is built.
    ''' </summary>
    Public Sub AddAttachment(ByVal strFullFileName As String)
        If File.Exists(strFullFileName) Then
            HasAttachment = True
            AttachmentList.Add(strFullFileName)
        End If
    End Sub
    ''' <summary>
    ''' Runs Proc_BadEmail through SqlHelper with the email and send ids, using the connection
    ''' string in strConnect.
    ''' </summary>
    Public Sub UpdateBadEmail(ByVal sEmailId As Integer, ByVal sSentId As Integer)
        Dim objParams(1) As SqlParameter
        objParams(0) = New SqlParameter("@EmailId", sEmailId)
        objParams(1) = New SqlParameter("@SentId", sSentId)
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_BadEmail", objParams)
    End Sub
    Public Sub StatusUpdate(ByVal sEmailId As Integer, ByVal sSentId As Integer, ByVal sIsRetry As Boolean)
        Dim objParams(1) As SqlParameter
        Dim sSql As String

        If sIsRetry Then
            sSql = "Proc_SendingRetryStatusUpdate"
        Else
            sSql = "Proc_SendingStatusUpdate"
        End If

        objParams(0) = New SqlParameter("@SentId", sSentId)
        objParams(1) = New SqlParameter("@EmailId", sEmailId)
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, sSql, objParams)
    End Sub
    ''' <summary>
    ''' Records a failed send that was not routed to ProcessReturn.
    ''' </summary>
    Public Sub InsertErrLog(ByVal sEmailId As Integer, ByVal sSentId As Integer)
        Dim objParams(1) As SqlParameter
        objParams(0) = New SqlParameter("@SentId", sSentId)
        objParams(1) = New SqlParameter("@EmailId", sEmailId)
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SentErrAdd", objParams)

    End Sub

    ''' <summary>
    ''' Receives the campaign id rather than the send id.
    ''' </summary>
    Public Sub ProcessReturn(ByVal sEmailId As Integer, ByVal sCamId As Integer)
        Dim objParams(1) As SqlParameter
        objParams(0) = New SqlParameter("@EmailId", sEmailId)
        objParams(1) = New SqlParameter("@CamId", sCamId)
        'delete from the email list, and insert into Returns table.
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_HandleReturn", objParams)
    End Sub
    Public Enum EnumMailFormat
        Initial
        text
        html
        mime
    End Enum
    ''' <summary>
    ''' Initial means not yet decided. ASCII is written as 7bit.
    ''' </summary>
    Public Enum EnumContentEncoding
        Initial
        QuotedPrintable
        ASCII
    End Enum

End Class
