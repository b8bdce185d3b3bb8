Option Explicit On 

Imports Microsoft.Win32
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Sends one email message over raw SMTP on port 25 through a TcpClient, building every header and
''' MIME part by hand. Callers set the address, body, server and format properties, optionally call
''' AddAttachment, then call SendMail. SendMail runs TcpConnect, AuthLogin, AddAddress and
''' SendMailData in that order, stops after the first step that leaves m_isOk False, and ends every
''' path with Disconnect. Each step writes commands with SendText and reads the server's answer with
''' GetResponse or GetResponseCode, which poll the shared NetworkStream until data arrives or
''' TimeOut seconds pass. Results are reported through isOk, ErrDes, isSmtpProblem and isBadEmail
''' rather than through return values.
''' </summary>
Public Class qqSmtp

#Region " Summary of qqsmtp "

    'Descr.: qqSmtp is used for sending email messages directly to the SMTP server.
    'Other Neccessary Files: RemoveTag

    'Features:
    '1. Can send plain email to smtp server
    '2. support html body, plain text body, and mutiple part format
    '3. support attachment
    '4. Use MX record to sends mail directly to the recipient’s SMTP server

#End Region

#Region "列挙子とプライベート変数"

    Private m_From As String        '送信するメールの送信元メールアドレス
    ''' <summary>
    ''' Envelope sender used in MAIL FROM; AddAddress falls back to m_From when this is empty.
    ''' </summary>
    Private m_Return As String      '跳ね返りメール
    Private m_Subject As String     '送信するメールの件名
    Private m_TextBody As String    'メールの本文
    ''' <summary>
    ''' Besides being the HTML part, this is scanned by getCharSet for a meta charset when CharSet
    ''' is empty, and it is converted to text through RemoveTag when TextBody is empty.
    ''' </summary>
    Private m_HtmlBody As String


#Region "この時も"

    Private m_SmtpServer As String  'SMTPサーバー
    Private m_SmtpUser As String    'SMTP「アカウンパスセス要」サーバーの使用者名
    Private m_SmtpPass As String    'SMTP「アカウントパスセス要」サーバーのパスワード

    ''' <summary>
    ''' Single main recipient; with UseDirectSend its domain also picks the server to connect to.
    ''' </summary>
    Private m_To As String      'メールの宛先メールアドレス
    ''' <summary>
    ''' May hold several addresses separated by ';', each sent as its own RCPT TO and joined with
    ''' ',' in the Cc header.
    ''' </summary>
    Private m_Cc As String      'メールの追加宛先メールアドレス

    'TimeOut Second
    Private m_TimeOut As Integer
    'Reply To address
    Private m_ReplyTo As String

#End Region

    Private m_FromName As String    '送信するメールの送信者名
    Private m_CharSet As String     '送信するメールのキャラクターセットencoding
    ''' <summary>
    ''' Initial means undecided; SendMailData resolves it to ASCII (sent as 7bit) or QuotedPrintable
    ''' before any part is built.
    ''' </summary>
    Private m_ContentTransferEncoding As EnumContentEncoding
    ''' <summary>
    ''' Only text, html and mime produce a body when there is no attachment; any other value leaves
    ''' DATA with headers only.
    ''' </summary>
    Private m_MailFormat As EnumMailFormat  '  HTML or MIME

    ''' <summary>
    ''' True after Init and cleared by any failing step; SendMail reads it after each step to decide
    ''' whether to go on.
    ''' </summary>
    Private m_isOk As Boolean
    Private m_ErrDes As String
    ''' <summary>
    ''' Created in Init and closed by Disconnect, so it serves one SendMail call.
    ''' </summary>
    Private qqTcpClient As TcpClient
    ''' <summary>
    ''' Stays Nothing until a connection succeeds; Disconnect sends QUIT only when it is set.
    ''' </summary>
    Private qqNetworkStream As NetworkStream

#End Region

    ''' <summary>
    ''' Both boundaries are regenerated for every message built; the alternative boundary separates
    ''' text from HTML, the mixed one separates the body from attachments.
    ''' </summary>
    Private m_AltBoundary As String
    Private m_MixedBoundary As String
    ''' <summary>
    ''' Last full reply; SmtpReplyCode keeps its first two characters (three for DATA), so a check
    ''' against "25" accepts any 25x reply such as 250 or 251.
    ''' </summary>
    Private SmtpReply As String
    Private SmtpReplyCode As String
    ''' <summary>
    ''' Set only by AddAttachment for files that exist; AttachmentList keeps full paths that are
    ''' read again when the message is built.
    ''' </summary>
    Private HasAttachment As Boolean
    Private AttachmentList As ArrayList

    Private isConnected As Boolean

    Private NrOfEmailSent As Integer

    ''' <summary>
    ''' Set when the TCP connection or AUTH LOGIN fails, as opposed to a rejected address or
    ''' message.
    ''' </summary>
    Private m_IsSmtpProblem As Boolean
    ''' <summary>
    ''' When True, TcpConnect tries the mail exchanger of the To domain before SmtpServer.
    ''' </summary>
    Private m_UseDirectSend As Boolean
    ''' <summary>
    ''' Set only when the server refuses RCPT TO for the main recipient.
    ''' </summary>
    Private m_IsBadEmail As Boolean
    Private m_MxServer As String

#Region "列拳子"
    ''' <summary>
    ''' Initial leaves the body choice open; mime sends the text and HTML bodies together as
    ''' multipart/alternative.
    ''' </summary>
    Public Enum EnumMailFormat
        Initial = 0
        text = 1
        html = 2
        mime = 3
    End Enum
    Public Enum EnumContentEncoding
        Initial = 0
        QuotedPrintable = 1
        ASCII = 2
    End Enum

    ''' <summary>
    ''' ASCII encoding turns any non-ASCII character into '?', so everything passed here, including
    ''' the assembled message, must already be 7bit text or encoded.
    ''' </summary>
    Private Sub SendText(ByVal strMsg As String)
        Dim bytes As Byte()
        bytes = System.Text.Encoding.ASCII.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(bytes, 0, bytes.Length)
    End Sub
    ''' <summary>
    ''' Same write as SendText but in UTF-8, so non-ASCII characters go out as multibyte sequences.
    ''' </summary>
    Private Sub SendData(ByVal strMsg As String)
        Dim bytes As Byte()
        bytes = System.Text.Encoding.UTF8.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(bytes, 0, bytes.Length)
    End Sub
    Private Sub SendDataASCII(ByVal strMsg As String)
        Dim bytes As Byte()
        bytes = System.Text.Encoding.ASCII.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(bytes, 0, bytes.Length)
    End Sub
#End Region

#Region " Init Property Methods "

    ''' <summary>
    ''' When True, the message goes to the first MX host of the To address's domain, with SmtpServer
    ''' as fallback.
    ''' </summary>
    Public Property UseDirectSend() As Boolean
        Get
            Return m_UseDirectSend
        End Get
        Set(ByVal Value As Boolean)
            m_UseDirectSend = Value
        End Set
    End Property


    ''' <summary>
    ''' Set by AddAddress when the main recipient is refused; Cc refusals do not set it.
    ''' </summary>
    Public Property isBadEmail() As Boolean
        Get
            Return m_IsBadEmail
        End Get
        Set(ByVal Value As Boolean)
            m_IsBadEmail = Value
        End Set
    End Property

    Public Property FromName() As String
        Get
            Return m_FromName
        End Get
        Set(ByVal Value As String)
            m_FromName = Value
        End Set
    End Property

    ''' <summary>
    ''' Seconds that GetResponse and GetResponseCode wait for data before giving up with TIMEOUT!;
    ''' Init sets 10.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            Return m_TimeOut
        End Get
        Set(ByVal Value As Integer)
            m_TimeOut = Value
        End Set
    End Property

    '送信元メールアドレスのフォーマットに要注意
    Public Property From() As String
        Get
            Return m_From
        End Get
        Set(ByVal Value As String)
            m_From = Value
        End Set
    End Property


    Public Property [To]() As String
        Get
            Return m_To
        End Get
        Set(ByVal Value As String)
            m_To = Value
        End Set
    End Property

    'Cc address
    Public Property Cc() As String
        Get
            Return m_Cc
        End Get
        Set(ByVal Value As String)
            m_Cc = Value
        End Set
    End Property


    '返信先メールアドレス

    Public Property ReplyTo() As String
        Get
            Return m_ReplyTo
        End Get
        Set(ByVal Value As String)
            m_ReplyTo = Value
        End Set
    End Property

    ''' <summary>
    ''' Envelope sender for MAIL FROM, defaulting to From when empty.
    ''' </summary>
    Public Property ReturnAddress() As String
        Get
            Return m_Return
        End Get
        Set(ByVal Value As String)
            m_Return = Value
        End Set
    End Property


    Public Property Subject() As String
        Get
            Return m_Subject
        End Get
        Set(ByVal Value As String)
            m_Subject = Value
        End Set
    End Property

    Public Property TextBody() As String
        Get
            Return m_TextBody
        End Get
        Set(ByVal Value As String)
            ' Dot-stuffing is done on assignment: a '.' right after CRLF gets a second '.', so the
            ' server does not take that line as the end of DATA.
            m_TextBody = DoubDots(Value)
        End Set
    End Property

    Public Property HtmlBody() As String
        Get
            Return m_HtmlBody
        End Get
        Set(ByVal Value As String)
            m_HtmlBody = DoubDots(Value)
        End Set
    End Property

    'SMTPサーバー
    Public Property SmtpServer() As String
        Get
            Return m_SmtpServer
        End Get
        Set(ByVal Value As String)
            m_SmtpServer = Value
        End Set
    End Property


    ''' <summary>
    ''' AUTH LOGIN is attempted only when both SmtpUser and SmtpPass are non-empty.
    ''' </summary>
    Public Property SmtpUser() As String
        Get
            Return m_SmtpUser
        End Get
        Set(ByVal Value As String)
            m_SmtpUser = Value
        End Set
    End Property

    Public Property SmtpPass() As String
        Get
            Return m_SmtpPass
        End Get
        Set(ByVal Value As String)
            m_SmtpPass = Value
        End Set
    End Property

    ''' <summary>
    ''' SendMailData switches this to text when HtmlBody is empty and TextBody is not.
    ''' </summary>
    Public Property MailFormat() As EnumMailFormat
        Get
            Return m_MailFormat
        End Get
        Set(ByVal Value As EnumMailFormat)
            m_MailFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Empty means detect: SendMailData tries a meta charset in the HTML, then us-ascii or utf-8.
    ''' The value is also passed to Encoding.GetEncoding by QPEncode and QPEncodeHeader.
    ''' </summary>
    Public Property CharSet() As String
        Get
            Return m_CharSet
        End Get
        Set(ByVal Value As String)
            m_CharSet = Value
        End Set
    End Property

    Public Property ContentTransferEncoding() As EnumContentEncoding
        Get
            Return m_ContentTransferEncoding
        End Get
        Set(ByVal Value As EnumContentEncoding)
            m_ContentTransferEncoding = Value
        End Set
    End Property

    ''' <summary>
    ''' Read after SendMail: True means every command, including the final data, got an accepting
    ''' reply.
    ''' </summary>
    Public Property isOk() As Boolean
        Get
            Return m_isOk
        End Get
        Set(ByVal Value As Boolean)
            m_isOk = Value
        End Set
    End Property


    Public Property ErrDes() As String
        Get
            Return m_ErrDes.Trim(Chr(0))
        End Get
        Set(ByVal Value As String)
            m_ErrDes = Value

        End Set
    End Property


    Public Property isSmtpProblem() As Boolean
        Get
            Return m_IsSmtpProblem
        End Get
        Set(ByVal Value As Boolean)
            m_IsSmtpProblem = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Called by New. It resets addresses, bodies, credentials, the format to text and the timeout
    ''' to 10 seconds, and it creates a new TcpClient and attachment list. SmtpServer, ReplyTo and
    ''' ContentTransferEncoding are left as they were.
    ''' </summary>
    Public Sub Init()
        '初期化
        m_UseDirectSend = False
        m_IsBadEmail = False
        m_From = ""
        m_Return = ""
        m_Subject = ""
        m_TextBody = ""
        m_HtmlBody = ""
        m_SmtpUser = ""
        m_SmtpPass = ""
        m_To = ""
        m_Cc = ""
        m_TimeOut = 10
        m_isOk = True
        m_ErrDes = ""
        m_FromName = ""
        m_Return = ""
        m_MailFormat = EnumMailFormat.text
        m_CharSet = ""
        SmtpReply = ""
        SmtpReplyCode = ""
        qqTcpClient = New TcpClient()
        HasAttachment = False
        AttachmentList = New ArrayList
        m_IsSmtpProblem = False
    End Sub

    ''' <summary>
    ''' Strips CR and LF so a value placed in a command or header stays on one line.
    ''' </summary>
    Private Function RemoveLineBreaks(ByVal strValue As String) As String
        Return Replace(Replace(strValue, vbCr, ""), vbLf, "")
    End Function

    ''' <summary>
    ''' Encodes the ASCII bytes of the text, as AUTH LOGIN expects Base64 for the user name and
    ''' password.
    ''' </summary>
    Private Function ToBase64(ByRef pstrText As String) As String
        Dim encoder As New ASCIIEncoding
        Return Convert.ToBase64String(encoder.GetBytes(pstrText))
    End Function

#Region "SmtpServerに接続 → 送受信 → Disconnect"
    '1、Tcp接続
    '2、Auth login

    Private Sub TcpConnect()

        ' IsDomainSend records whether the first attempt goes to an MX host; only then does a
        ' failed connection get a second try on SmtpServer.
        Dim AddressDomain As String
        Dim IsBackUp As Boolean = False
        Dim IsDomainSend As Boolean = True

        ' Determine the SMTP server.

        If (m_UseDirectSend = True) Then
            ' Smtp サーバーを直接ドメインから取ります eg: yahoo.com  using MX record
            AddressDomain = GetDirectServer(m_To)
            ' No MX host was found, either because the address has no '@' or because the lookup
            ' failed, so SmtpServer is used with no retry.
            If (AddressDomain = "") Then
                AddressDomain = m_SmtpServer
                IsDomainSend = False
            End If
        Else
            AddressDomain = m_SmtpServer
        End If


        ' ２、ローカルHostの時
        If AddressDomain = "" Then
            AddressDomain = "127.0.0.1"
        End If

        Try
            ' The greeting is read right after connecting; its first two characters decide
            ' acceptance below, e.g. "220 ready" gives "22".
            qqTcpClient.Connect(AddressDomain, 25)
            qqNetworkStream = qqTcpClient.GetStream()
            SmtpReply = GetResponse()
            SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 2)
        Catch ex As Exception
            ' A failed MX connection falls through to the backup attempt; any other failure ends
            ' the session with isSmtpProblem set.
            If (m_UseDirectSend And IsDomainSend) Then
                IsBackUp = True
            Else
                m_isOk = False
                m_ErrDes = "event 1: Tcp connect " & ex.Message
                m_IsSmtpProblem = True
                Return
            End If
        End Try

        If (IsBackUp = True) Then
            Try
                ' Fallback to the configured server after the MX host could not be reached.
                qqTcpClient.Connect(m_SmtpServer, 25)
                qqNetworkStream = qqTcpClient.GetStream()
                SmtpReply = GetResponse()
                SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 2)
            Catch ex As Exception
                m_isOk = False
                m_ErrDes = "event 2: tcp backup connect " & ex.Message
                m_IsSmtpProblem = True
                Return
            End Try
        End If

        ' Any greeting not starting with 22, including TIMEOUT!, stops here without isSmtpProblem
        ' being set.
        If SmtpReplyCode <> "22" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Return
        End If

        'Smtp EHLO
        Dim MachineName As String = Replace(System.Environment.MachineName, " ", "")

        ' The machine name, with spaces removed, is the EHLO argument; a reply not starting with
        ' 25 leads to a plain HELO attempt.
        SendText("EHLO " & MachineName & vbNewLine)
        SmtpReply = GetResponse()
        SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 2)
        If SmtpReplyCode <> "25" Then
            SendText("HELO" & vbNewLine)
            SmtpReply = GetResponse()
            SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 2)
            If SmtpReplyCode <> "25" Then
                m_isOk = False
                ErrDes = "HELO command: " & SmtpReply
                Return
            End If
        End If
    End Sub


    ''' <summary>
    ''' Expects 334 after AUTH LOGIN and after the Base64 user name, then 235 after the Base64
    ''' password. Any other code, or TIMEOUT!, fails with isSmtpProblem set.
    ''' </summary>
    Private Sub AuthLogin()


        'Smtp Auth Login
        If m_SmtpUser <> "" And m_SmtpPass <> "" Then
            SendText("AUTH LOGIN" & vbNewLine)
            If GetResponseCode() <> "334" Then
                m_isOk = False
                m_IsSmtpProblem = True
                m_ErrDes = "Auth command failed"
                Return
            End If
            'send username
            SendText(ToBase64(m_SmtpUser) & vbNewLine)
            If GetResponseCode() <> "334" Then
                m_isOk = False
                m_IsSmtpProblem = True
                m_ErrDes = "User name invalide"
                Return
            End If
            SendText(ToBase64(m_SmtpPass) & vbNewLine)
            If GetResponseCode() <> "235" Then
                m_isOk = False
                m_IsSmtpProblem = True
                m_ErrDes = "Login failed"
                Return
            End If
        End If
    End Sub

    'FROM problem
    Private Sub AddAddress()
        ' Line breaks are removed first so each address cannot spread one command over several
        ' lines.
        m_From = RemoveLineBreaks(m_From)
        m_To = RemoveLineBreaks(m_To)
        m_Cc = RemoveLineBreaks(m_Cc)
        m_Return = RemoveLineBreaks(m_Return)

        ' Records the error without returning, so the commands below still run; SendMail stops
        ' after this method because isOk is False.
        If m_From = "" Or m_To = "" Then
            ''エラー（未設定の項目があります）
            m_isOk = False
            m_ErrDes = "from or to address is missing"
        End If

        ''mail from:<abc@abc.com>に幾つかのスペースを許容します。
        If m_From.IndexOf(">") = -1 Then
            m_From = "<" & m_From & ">"
        End If

        If m_To.IndexOf(">") = -1 Then
            m_To = "<" & m_To & ">"
        End If

        If Not (m_Cc = "") Then
            ' A single Cc longer than five characters is bracketed here; entries of a ';' list are
            ' bracketed one by one further down.
            If m_Cc.IndexOf(">") = -1 And m_Cc.Length > 5 And m_Cc.IndexOf(";") = -1 Then
                m_Cc = "<" & m_Cc & ">"
            End If

        End If

        'the sending email address is not the same as to the reply-to
        If m_Return = "" Then
            m_Return = m_From
        End If

        If m_Return.IndexOf(">") = -1 Then
            m_Return = "<" & m_Return & ">"
        End If

        '送信メール・アドレス
        Dim IstrAddress As String = "MAIL FROM:" & m_Return & vbNewLine
        SendText(IstrAddress)
        SmtpReply = GetResponse()
        SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 2)
        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = "MAIL FROM command: " & SmtpReply
            Return
        End If

        'TO
        IstrAddress = "RCPT TO:" & m_To & vbNewLine
        SendText(IstrAddress)
        SmtpReply = GetResponse()
        SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 2)

        ' Only a refusal of the main recipient marks isBadEmail.
        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = "RCPT TO command: " & SmtpReply
            m_IsBadEmail = True
            Return
        End If


        '複数のCCメールアドレスは「;」で分割すべきです（すでにuiチェックがあります）
        ''RCPT TO:xxxx@match.com\r\nRCPT TO:xxx@seniorpeople.com\r\nのような文字列を作ります
        If Not (m_Cc = "") AndAlso m_Cc.Length > 6 Then
            If m_Cc.IndexOf(";") <> -1 Then
                Dim cc() As String = m_Cc.Split(";"c)
                Dim ss As String
                For Each ss In cc
                    ss = Trim(ss)
                    If ss.IndexOf(">") = -1 Then ss = "<" & ss & ">"
                    IstrAddress = "RCPT TO:" & ss & vbNewLine
                    SendText(IstrAddress)
                    SmtpReply = GetResponse()
                    SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 2)
                    If SmtpReplyCode <> "25" Then
                        m_isOk = False
                        m_ErrDes = "RCPT TO cc command: " & SmtpReply
                        Return
                    End If
                Next ss
            Else
                ' A single Cc entry goes out as prepared above.
                IstrAddress = "RCPT TO:" & m_Cc & vbNewLine
                SendText(IstrAddress)
                SmtpReply = GetResponse()
                SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 2)
                If SmtpReplyCode <> "25" Then
                    m_isOk = False
                    m_ErrDes = "RCPT TO cc command: " & SmtpReply
                    Return
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds the whole DATA section as one string and sends it in one write. The charset and
    ''' transfer encoding are settled first because HtmlContent, TextContent and the QP encoders all
    ''' read them.
    ''' </summary>
    Private Sub SendMailData()

        Dim MailHeader, ReplyToAddress As String
        ' Detection order: a meta charset in the HTML, then us-ascii with 7bit when all the text
        ' is ASCII, else utf-8 with quoted-printable. A transfer encoding the caller set
        ' explicitly is kept.
        If m_CharSet = "" Then
            '文字セット検出
            Dim strAllText As String = m_HtmlBody & m_TextBody & m_FromName & m_Subject
            m_CharSet = getCharSet(strAllText)
            If m_CharSet = "" Then

                '文字セット検出||未検出
                If isAscii(strAllText) Then

                    m_CharSet = "us-ascii"
                    If (m_ContentTransferEncoding = EnumContentEncoding.Initial) Then
                        m_ContentTransferEncoding = EnumContentEncoding.ASCII
                    End If
                Else

                    m_CharSet = "utf-8"
                    If (m_ContentTransferEncoding = EnumContentEncoding.Initial) Then
                        m_ContentTransferEncoding = EnumContentEncoding.QuotedPrintable
                    End If
                End If
            End If
        End If

        '転送符号化を決定する
        If (m_ContentTransferEncoding = EnumContentEncoding.Initial) Then
            Dim strAllText As String = m_HtmlBody & vbCrLf & vbCrLf & m_TextBody
            If isAscii(strAllText) Then
                m_ContentTransferEncoding = EnumContentEncoding.ASCII
            Else
                m_ContentTransferEncoding = EnumContentEncoding.QuotedPrintable
            End If
        End If

        'Begin the data session Smtp command
        SendText("DATA" & vbNewLine)
        SmtpReply = GetResponse()
        ' DATA is checked on three characters because only 354 lets the message follow.
        SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 3)
        If SmtpReplyCode <> "354" Then
            m_isOk = False
            m_ErrDes = "DATA command: " & SmtpReply
            Return
        End If

        If m_ReplyTo = "" Then
            ReplyToAddress = m_From
        Else
            ReplyToAddress = m_ReplyTo
        End If
        ReplyToAddress = RemoveLineBreaks(ReplyToAddress)


        'Now we send the SMTP body data, which contains several headers.
        MailHeader = MailHeader & "Date: " & Now.ToString("ddd, d MMM yyyy HH:mm:ss zz", System.Globalization.CultureInfo.InvariantCulture) & "00" & vbNewLine

        'メール発信人情報
        Dim strFrom As String = m_From
        ' The display name is put in double quotes directly in front of the bracketed address.
        If Not m_FromName = "" Then
            strFrom = """" & RemoveLineBreaks(m_FromName) & """" & m_From
            '名前だけをエンコードし、アドレスはその外に置く（名前は文字セットの判定に入らないのでutf-8）
            If Not isAscii(m_FromName) Then
                strFrom = QPEncodeHeader(RemoveLineBreaks(m_FromName), "utf-8") & " " & m_From
            End If
        End If

        MailHeader &= "From: " & strFrom & vbNewLine
        MailHeader &= "To: " & m_To & vbNewLine

        ' The header lists Cc entries with ',' where the envelope used ';', and it is skipped
        ' under the same length test as the RCPT TO loop.
        If Not (m_Cc = "") AndAlso m_Cc.Length > 6 Then
            MailHeader &= "Cc: " & Replace(m_Cc, ";", ",") & vbNewLine
        End If


        ' A non-ASCII subject becomes one or more Q encoded words in CharSet, which may be a
        ' charset taken from a meta tag.
        m_Subject = RemoveLineBreaks(m_Subject)
        If Not isAscii(m_Subject) Then
            m_Subject = QPEncodeHeader(m_Subject, m_CharSet)
        End If

        '邮件主题
        MailHeader &= "Subject: " & m_Subject & vbNewLine
        MailHeader &= "Reply-To: " & ReplyToAddress & vbNewLine
        MailHeader &= "X-Mailer: " & Module1.Xmailer & vbNewLine

        ' A message with only a text body is sent as text even if html or mime was requested.
        If m_HtmlBody = "" And Not (m_TextBody = "") Then
            m_MailFormat = EnumMailFormat.text
        End If

        ' Without attachments the part headers are the message's own headers; mime wraps a text
        ' part followed by an HTML part in multipart/alternative and closes it with the final
        ' "--boundary--".
        If Not HasAttachment Then
            If m_MailFormat = EnumMailFormat.html Then

                '標題だけ
                MailHeader &= HtmlContent()
            ElseIf m_MailFormat = EnumMailFormat.text Then

                'プレーンテキストのヘッダーのみ
                MailHeader &= TextContent()
            ElseIf m_MailFormat = EnumMailFormat.mime Then

                '多様な形式のためのヘッダーを作る
                m_AltBoundary = NewBoundary("1")
                m_MixedBoundary = NewBoundary("2")
                '標題
                MailHeader &= "MIME-version: 1.0" & vbCrLf
                MailHeader &= "Content-type: multipart/alternative; boundary=" & m_AltBoundary & vbCrLf
                MailHeader &= vbCrLf & "This is a multi-part message in MIME format." & vbCrLf & vbCrLf
                MailHeader &= "--" & m_AltBoundary & vbCrLf

                ' When only HTML was given, TextContent derives the plain alternative from it and
                ' stores it in m_TextBody.
                MailHeader &= TextContent() & vbCrLf & vbCrLf
                MailHeader &= "--" & m_AltBoundary & vbCrLf

                MailHeader &= HtmlContent() & vbCrLf & vbCrLf
                MailHeader &= "--" & m_AltBoundary & "--"
            End If
        Else
            ' With attachments the outer container is multipart/mixed: the body (a nested
            ' multipart/alternative for mime) comes first, then each file, then the closing mixed
            ' boundary.
            m_AltBoundary = NewBoundary("1")
            m_MixedBoundary = NewBoundary("2")
            '標題
            MailHeader &= "MIME-version: 1.0" & vbCrLf
            MailHeader &= "Content-type: multipart/mixed; boundary=" & m_MixedBoundary & vbCrLf
            MailHeader &= vbCrLf & "This is a multi-part message in MIME format." & vbCrLf & vbCrLf
            MailHeader &= "--" & m_MixedBoundary & vbCrLf


            If m_MailFormat = EnumMailFormat.text Then
                MailHeader &= TextContent() & vbCrLf & vbCrLf


            ElseIf m_MailFormat = EnumMailFormat.html Then
                MailHeader &= HtmlContent() & vbCrLf & vbCrLf


            ElseIf m_MailFormat = EnumMailFormat.mime Then
                MailHeader &= "MIME-version: 1.0" & vbCrLf
                MailHeader &= "Content-type: multipart/alternative; boundary=" & m_AltBoundary & vbCrLf
                MailHeader &= vbCrLf & "This is a multi-part message in MIME format." & vbCrLf & vbCrLf
                MailHeader &= "--" & m_AltBoundary & vbCrLf

                MailHeader &= TextContent() & vbCrLf & vbCrLf
                MailHeader &= "--" & m_AltBoundary & vbCrLf

                MailHeader &= HtmlContent() & vbCrLf & vbCrLf
                MailHeader &= "--" & m_AltBoundary & "--" & vbCrLf & vbCrLf
            End If
            ' AttachmentString writes its own leading "--boundary" line for each file.
            MailHeader &= AttachmentString(m_MixedBoundary)
            MailHeader &= "--" & m_MixedBoundary & "--"
        End If

        ' CRLF "." CRLF ends DATA; the dot-stuffing in the bodies keeps earlier lines from
        ' matching it.
        MailHeader &= vbNewLine & "." & vbNewLine
        '最後にSMTPのデータを送り出すのお
        SendText(MailHeader)

        ' A 25x reply after the terminator means the server accepted the message.
        SmtpReply = GetResponse()
        SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 2)
        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = "SendText command: " & SmtpReply
            Return
        End If
    End Sub

    ''' <summary>
    ''' Returns the part headers and the HTML body: QP-encoded when QuotedPrintable is selected,
    ''' otherwise raw under a 7bit label; the whole result is dot-stuffed.
    ''' </summary>
    Private Function HtmlContent() As String
        Dim strContent As String
        strContent = strContent & "Content-type: text/html; charset=" & m_CharSet & vbCrLf

        If (m_ContentTransferEncoding = EnumContentEncoding.QuotedPrintable) Then
            strContent &= "Content-transfer-encoding: Quoted-Printable" & vbCrLf
            strContent &= vbCrLf
            'mail body
            strContent &= QPEncode(m_HtmlBody)

        Else
            strContent &= "Content-transfer-encoding: 7bit" & vbCrLf
            strContent &= vbCrLf
            'mail body
            strContent &= m_HtmlBody

        End If
        strContent = DoubDots(strContent)
        Return strContent
    End Function

    Private Function TextContent() As String
        Dim strContent As String
        Dim rt As RemoveTag

        ' When only HTML was given, RemoveTag converts it to text, and the result is kept in
        ' m_TextBody so that later calls reuse it.
        If m_TextBody = "" And Not (m_HtmlBody = "") Then
            rt = New RemoveTag
            rt.HtmlBody = m_HtmlBody
            m_TextBody = rt.ReturnText
            rt = Nothing
        End If

        strContent = strContent & "Content-type: text/plain; charset=" & m_CharSet & vbCrLf
        If (m_ContentTransferEncoding = EnumContentEncoding.QuotedPrintable) Then
            strContent &= "Content-transfer-encoding: Quoted-Printable" & vbCrLf
            strContent &= vbCrLf
            'mail body
            strContent &= QPEncode(m_TextBody)

        Else
            strContent &= "Content-transfer-encoding: 7bit" & vbCrLf
            strContent &= vbCrLf
            strContent &= m_TextBody
        End If

        strContent = DoubDots(strContent)
        Return strContent
    End Function

    ''' <summary>
    ''' Builds one base64 part for each listed file that still exists at send time; a file removed
    ''' after AddAttachment is skipped. Each part carries the file's name in both the Content-Type
    ''' name and the Content-Disposition FileName.
    ''' </summary>
    Private Function AttachmentString(ByVal Boundary As String)
        Dim strAttachment As String = ""

        Dim i As Integer
        Dim strFullFileName As String
        Dim objFile As FileInfo
        If HasAttachment Then
            For i = 0 To AttachmentList.Count - 1
                strFullFileName = AttachmentList(i)
                objFile = New FileInfo(strFullFileName)
                If objFile.Exists Then
                    Dim strFileName As String = objFile.Name()
                    Dim strFileType As String
                    Dim strTMP As String = ""

                    strFileType = GetContentType(objFile.Extension)

                    strTMP = strTMP & "--" & Boundary & vbCrLf

                    strTMP = strTMP & "Content-Type: " & strFileType & ";name=" & """" & strFileName & """" & vbCrLf
                    strTMP = strTMP & "Content-Transfer-Encoding: base64" & vbCrLf
                    strTMP = strTMP & "Content-Disposition: attachment; FileName = """ & strFileName & """" & vbCrLf
                    strTMP = strTMP & vbCrLf

                    strTMP = strTMP & Base64String(strFullFileName)
                    strTMP = strTMP & vbCrLf
                    strAttachment = strAttachment & strTMP
                End If
            Next
        End If
        Return strAttachment

    End Function

    ''' <summary>
    ''' The extension is ignored; every attachment is labelled application/octet-stream.
    ''' </summary>
    Private Function GetContentType(ByVal strExtension As String) As String
        Dim strContentType As String = "application/octet-stream"
        Return strContentType
    End Function

    ''' <summary>
    ''' Reads the whole file into memory, base64-encodes it and inserts a CRLF after every 76
    ''' characters: 200 encoded characters give breaks after characters 76 and 152, leaving lines of
    ''' 76, 76 and 48.
    ''' </summary>
    Private Function Base64String(ByVal inputFileName As String) As String
        Dim iTotal As Integer
        Dim InfLength As Long
        Dim objFile As New FileStream(inputFileName, FileMode.Open, FileAccess.Read)
        Dim InBytes(objFile.Length - 1) As Byte
        InfLength = objFile.Read(InBytes, 0, objFile.Length)
        objFile.Close()

        Dim OutString As String = Convert.ToBase64String(InBytes, 0, InBytes.Length)

        Dim i As Integer
        iTotal = 0
        ' Each pass steps 76 characters past the previous break plus the 2 just inserted, and it
        ' exits once that point reaches the end, so no trailing CRLF is added.
        For i = 0 To (OutString.Length / 74)
            iTotal = iTotal + 76
            If iTotal > (OutString.Length) Or iTotal = OutString.Length Then
                Exit For
            Else
                OutString = OutString.Insert(iTotal, vbCrLf)
                iTotal = iTotal + 2
            End If
        Next

        Return OutString
    End Function

    Private Sub Disconnect()
        '接続に失敗した時はストリームがないので、QUITを送らない
        If Not qqNetworkStream Is Nothing Then
            SendText("QUIT" & vbNewLine)
            GetResponseCode()
            qqNetworkStream.Close()
            qqNetworkStream = Nothing
        End If
        ' The client is closed even when no stream was opened, as after a failed connect.
        qqTcpClient.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Busy-waits on DataAvailable, measuring elapsed seconds through TimeOfDay, and returns
    ''' TIMEOUT! after TimeOut seconds. Otherwise it reads what has arrived and returns only the
    ''' three-digit code, e.g. a "334 " line followed by a prompt gives "334".
    ''' </summary>
    Private Function GetResponseCode() As String

        Dim strResult As String
        Dim TimeChecker As Date
        Dim StartSecond, NowSecond, CurrentSecond As Double
        TimeChecker = Now
        StartSecond = TimeChecker.TimeOfDay.TotalSeconds
        Dim inStream As Byte()
        ReDim inStream(qqTcpClient.ReceiveBufferSize)
        While qqNetworkStream.DataAvailable = False
            TimeChecker = Now
            NowSecond = TimeChecker.TimeOfDay.TotalSeconds
            CurrentSecond = NowSecond - StartSecond
            If CurrentSecond > m_TimeOut Then
                strResult = "TIMEOUT!"
                GoTo GetStringEnd
            End If
        End While
        If qqNetworkStream.DataAvailable Then
            Dim intRead As Integer = qqNetworkStream.Read(inStream, 0, qqTcpClient.ReceiveBufferSize)
            ' A reply is complete when its last line is three digits, optionally a space and text,
            ' then CRLF; a partial "250-first" line makes GetResponse read on until a line such as
            ' "250 last" arrives.
            strResult = System.Text.Encoding.ASCII.GetString(inStream, 0, intRead)
            '返信が幾つかのパケットで届く時は、最後の行（コードの後がスペース）まで読む
            If Not Regex.IsMatch(strResult, "(^|\n)\d{3}( [^\n]*)?\r\n$") Then strResult = strResult & GetResponse()
        Else
            strResult = "TIMEOUT!"
            GoTo GetStringEnd
        End If
        ' Only the code is kept; a timeout jumps past this and returns TIMEOUT! whole.
        strResult = Microsoft.VisualBasic.Left(strResult, 3)

GetStringEnd:
        GetResponseCode = strResult
    End Function

    ''' <summary>
    ''' Same polling as GetResponseCode but returns the full reply text for callers that compare its
    ''' first two or three characters. Multi-line replies are joined by recursion, and a timeout
    ''' during that appends TIMEOUT! to the part already read.
    ''' </summary>
    Private Function GetResponse() As String

        Dim strResult As String
        Dim TimeChecker As Date
        Dim StartSecond, NowSecond, CurrentSecond As Double
        TimeChecker = Now
        StartSecond = TimeChecker.TimeOfDay.TotalSeconds
        Dim inStream As Byte()
        ReDim inStream(qqTcpClient.ReceiveBufferSize)
        While qqNetworkStream.DataAvailable = False
            TimeChecker = Now
            NowSecond = TimeChecker.TimeOfDay.TotalSeconds
            CurrentSecond = NowSecond - StartSecond
            If CurrentSecond > m_TimeOut Then
                strResult = "TIMEOUT!"
                GoTo GetStringEnd
            End If
        End While

        If qqNetworkStream.DataAvailable Then
            Dim intRead As Integer = qqNetworkStream.Read(inStream, 0, qqTcpClient.ReceiveBufferSize)
            strResult = System.Text.Encoding.ASCII.GetString(inStream, 0, intRead)
            '返信が幾つかのパケットで届く時は、最後の行（コードの後がスペース）まで読む
            If Not Regex.IsMatch(strResult, "(^|\n)\d{3}( [^\n]*)?\r\n$") Then strResult = strResult & GetResponse()
        Else
            strResult = "TIMEOUT!"
            GoTo GetStringEnd
        End If

GetStringEnd:
        GetResponse = strResult
    End Function

    ''' <summary>
    ''' Dot-stuffing for DATA: "line1" CRLF ".x" becomes "line1" CRLF "..x", which the server turns
    ''' back into ".x".
    ''' </summary>
    Private Function DoubDots(ByVal strHtml2 As String) As String
        Dim strHtml As String = strHtml2
        strHtml = Replace(strHtml, vbCrLf & ".", vbCrLf & "..")
        Return strHtml
    End Function

    ''' <summary>
    ''' Takes the first meta tag's charset value, ignoring case, whether it is in double quotes, in
    ''' single quotes, or bare up to whitespace, '&gt;' or '"'; in content="text/html;
    ''' charset=iso-8859-1" the bare form stops at the closing quote and yields iso-8859-1. Returns
    ''' "" when nothing matches.
    ''' </summary>
    Private Function getCharSet(ByVal strHtml As String) As String

        Dim strCharset As String = ""
        Dim objMatch As Match
        Dim strPattern As String = "<meta.*?charset\s*=\s*(""(?<CharSet>\S.*?)""|'(?<CharSet>\S.*?)'|(?<CharSet>.*?)[\s\>""])"
        objMatch = Regex.Match(strHtml, strPattern, RegexOptions.IgnoreCase)
        If objMatch.Success Then
            strCharset = objMatch.Groups("CharSet").Value
        End If
        Return strCharset
    End Function

    ''' <summary>
    ''' Round-trips the text through ASCII; any non-ASCII character comes back as '?', so the
    ''' comparison fails.
    ''' </summary>
    Private Function isAscii(ByVal strText As String) As Boolean
        Dim strNewText As String
        Dim btNewText As Byte()
        btNewText = System.Text.Encoding.ASCII.GetBytes(strText)
        strNewText = System.Text.Encoding.ASCII.GetString(btNewText)
        If strNewText = strText Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Quoted-printable for bodies, working on the bytes in CharSet. Printable ASCII other than '='
    ''' is copied, CR, LF, space and tab are copied, and everything else becomes =XX, e.g. byte 0xE3
    ''' becomes "=E3" and counts 3. A soft break "=" CRLF is added once a line passes 70 counted
    ''' characters; spaces and tabs are not counted.
    ''' </summary>
    Private Function QPEncode(ByVal strInput As String) As String
        Dim intChar As Integer
        Dim strHex As String = ""
        Dim i, PerLinelen, PerLineLimit As Integer
        Dim sb As System.Text.StringBuilder
        sb = New System.Text.StringBuilder

        PerLinelen = 0
        PerLineLimit = 70
        Dim encEncode As System.Text.Encoding = System.Text.Encoding.GetEncoding(m_CharSet)
        Dim BodyByte() As Byte = encEncode.GetBytes(strInput)
        Dim CurByte As Byte

        For i = 0 To BodyByte.Length - 1
            ''For each char
            CurByte = BodyByte(i)
            intChar = CurByte
            If (intChar < 33 Or intChar = 61 Or intChar > 126) Then
                If intChar = 10 Or intChar = 13 Then
                    sb.Append(ChrW(intChar))
                    PerLinelen = 0
                ElseIf (intChar = 9 Or intChar = 32) Then
                    ''スペース、タブはエンコードしない
                    sb.Append(ChrW(intChar))
                Else
                    strHex = Hex(intChar).ToUpper
                    If strHex.Length = 1 Then
                        strHex = "0" & strHex
                    End If
                    sb.Append("=" & strHex)
                    PerLinelen = PerLinelen + 3
                End If
            Else
                sb.Append(ChrW(intChar))
                PerLinelen = PerLinelen + 1
            End If
            If PerLinelen > PerLineLimit Then
                sb.Append("=" & vbCrLf)
                PerLinelen = 0
            End If
        Next

        ' A space or tab just before CRLF is followed by "=" CRLF and then the original CRLF.
        sb.Replace(vbTab & vbCrLf, vbTab & "=" & vbCrLf & vbCrLf)
        sb.Replace(" " & vbCrLf, " =" & vbCrLf & vbCrLf)
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Builds an RFC 2047 Q encoded word: it also encodes '?' and '_' and writes a space as '_'.
    ''' After more than 58 counted characters it closes the word with "?=" and opens a new
    ''' "=?charset?Q?", so a long subject becomes several encoded words separated by spaces.
    ''' </summary>
    Private Function QPEncodeHeader(ByVal fstrInput As String, ByVal fCharSet As String) As String
        Dim intChar As Integer
        Dim strHex As String = ""
        Dim strHeader As String
        Dim i, PerLinelen, PerLineLimit As Integer
        Dim sb As System.Text.StringBuilder
        sb = New System.Text.StringBuilder

        PerLinelen = 0
        PerLineLimit = 58
        Dim encEncode As System.Text.Encoding = System.Text.Encoding.GetEncoding(fCharSet)
        Dim BodyByte() As Byte = encEncode.GetBytes(fstrInput)
        Dim CurByte As Byte
        For i = 0 To BodyByte.Length - 1
            If (PerLinelen > PerLineLimit) Then
                sb.Append("?=   =?" & fCharSet & "?Q?")
                PerLinelen = 0
            End If

            ''For each char
            CurByte = BodyByte(i)
            intChar = CurByte
            If (intChar < 33 Or intChar = 61 Or intChar = 63 Or intChar = 95 Or intChar > 126) Then
                If intChar = 10 Or intChar = 13 Then
                    sb.Append(ChrW(intChar))
                    PerLinelen = 0
                Else
                    strHex = Hex(intChar).ToUpper
                    If strHex.Length = 1 Then
                        strHex = "0" & strHex
                    End If
                    If strHex = "20" Then
                        sb.Append("_")
                        PerLinelen = PerLinelen + 1
                    Else
                        sb.Append("=" & strHex)
                        PerLinelen = PerLinelen + 3
                    End If
                End If
            Else
                sb.Append(ChrW(intChar))
                PerLinelen = PerLinelen + 1
            End If
        Next
        sb.Replace(vbTab & vbCrLf, vbTab & "=" & vbCrLf & vbCrLf)
        sb.Replace(" " & vbCrLf, " =" & vbCrLf & vbCrLf)
        strHeader = sb.ToString()

        strHeader = "=?" & fCharSet & "?Q?" & strHeader & "?="
        Return strHeader

    End Function
    ''' <summary>
    ''' A GUID without hyphens followed by the current second, prefixed with sInit so the
    ''' alternative ("1") and mixed ("2") boundaries always differ: "1", then 32 hex digits, then
    ''' the second.
    ''' </summary>
    Private Function NewBoundary(ByVal sInit As String) As String
        Dim Boundary As String
        Boundary = System.Guid.NewGuid.ToString
        Boundary = Replace(Boundary, "-", "")

        Dim intSecond As Integer = Now.Second()
        Boundary = Boundary & intSecond.ToString()

        Return sInit & Boundary
    End Function

    ''' <summary>
    ''' Returns the first entry that DnsMx.GetMXRecords gives for the text after the first '@', or
    ''' "" when there is no '@' or the lookup throws. The lookup error stays in ErrDes even though
    ''' TcpConnect then falls back to SmtpServer.
    ''' </summary>
    Private Function GetDirectServer(ByVal fEmailAddress As String) As String
        If (fEmailAddress.IndexOf("@") = -1) Then
            Return ""
        End If
        Dim DomainName As String = fEmailAddress.Substring(fEmailAddress.IndexOf("@") + 1)

        Dim strDirectServer As String
        Dim mxServerList As String()
        Try
            mxServerList = DnsMx.GetMXRecords(DomainName)
        Catch ex As Exception
            m_ErrDes = "dnsmx.getmxrecrods: " & DomainName & " " & ex.Message
            Return ""
        End Try

        strDirectServer = mxServerList(0)
        Return strDirectServer
    End Function

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' After it returns, isOk tells whether the message was accepted. Disconnect closes the
    ''' TcpClient, so Init must run again before the same instance sends another message.
    ''' </summary>
    Public Sub SendMail()
        'tcp接続
        TcpConnect()
        If Not m_isOk Then
            Disconnect()
            Return
        End If

        'ログイン
        AuthLogin()
        If Not m_isOk Then
            Disconnect()
            Return
        End If

        AddAddress()
        If Not m_isOk Then
            Disconnect()
            Return
        End If

        SendMailData()
        If Not m_isOk Then
            Disconnect()
            Return
        End If

        '接続したら閉じる
        Disconnect()
    End Sub

    ''' <summary>
    ''' A path that does not exist when added is ignored without an error; a path that is kept is
    ''' read only when the message is built.
    ''' </summary>
    Public Sub AddAttachment(ByVal strFullFileName As String)
        If File.Exists(strFullFileName) Then
            HasAttachment = True
            AttachmentList.Add(strFullFileName)
        End If
    End Sub


End Class
