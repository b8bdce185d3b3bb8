Imports System.IO
Imports System.Net.Sockets
Imports System.text
Imports System.Text.RegularExpressions

''' <summary>
''' Talks SMTP over a raw TcpClient. SendMail sends one message per connection, and SendMailOpen
''' sends several over one session. The properties below supply the content, and m_isOk and m_ErrDes
''' carry the outcome of every protocol step.
''' </summary>
Public Class qqSmtp

#Region "定义公有属性"

    Private m_From As String
    ''' <summary>
    ''' Envelope sender used in MAIL FROM; when it is empty, AddAddress copies the already bracketed
    ''' From address into it.
    ''' </summary>
    Private m_Return As String
    Private m_Subject As String
    Private m_TextBody As String
    Private m_HtmlBody As String
    Private m_Server As String
    Private m_SmtpUser As String
    Private m_SmtpPass As String
    Private m_To As String
    Private m_Cc As String
    ''' <summary>
    ''' Seconds that GetResponse and GetResponseCode wait for server data before giving up with
    ''' "TIMEOUT!".
    ''' </summary>
    Private m_TimeOut As Integer
    Private m_ReplyTo As String
    Private m_FromName As String
    ''' <summary>
    ''' Serves as the charset label in the part headers and, in QPEncode, as the encoding name used
    ''' to turn a body into bytes; when it is empty, SendMailData picks one for each message.
    ''' </summary>
    Private m_CharSet As String
    ''' <summary>
    ''' Initial means the choice is left to SendMailData, which sets ASCII or QuotedPrintable after
    ''' checking the bodies.
    ''' </summary>
    Private m_ContentTransferEncoding As ContentEncoding
    Private m_EmailFormat As MailFormat
    ''' <summary>
    ''' Cleared by whichever step fails first; SendMail and SendMailOpen check it after every step
    ''' and disconnect as soon as it is False.
    ''' </summary>
    Private m_isOk As Boolean
    ''' <summary>
    ''' Usually holds the raw server reply that caused the failure, or an exception message from
    ''' connecting.
    ''' </summary>
    Private m_ErrDes As String


#End Region

#Region "自定义属性"

    ''' <summary>
    ''' ASCII produces a 7bit part sent as is, QuotedPrintable runs the body through QPEncode, and
    ''' Initial is resolved per message.
    ''' </summary>
    Public Enum ContentEncoding
        Initial = 0
        QuotedPrintable = 1
        ASCII = 2
    End Enum


    ''' <summary>
    ''' mime sends the text and HTML bodies as two multipart/alternative parts, while text and html
    ''' send a single body part.
    ''' </summary>
    Public Enum MailFormat
        Initial = 0
        text = 1
        html = 2
        mime = 3
    End Enum

    ''' <summary>
    ''' The client and its stream outlive single calls so SendMailOpen can keep a session;
    ''' Disconnect closes both and creates a fresh client.
    ''' </summary>
    Private qqTcpClient As System.Net.Sockets.TcpClient
    Private qqNetworkStream As System.Net.Sockets.NetworkStream


#Region "定义其他成员变量"
    ''' <summary>
    ''' Part delimiters for the alternative and mixed layouts, fixed for the lifetime of the
    ''' instance.
    ''' </summary>
    Private m_AltBoundary As String
    Private m_MixedBoundary As String
    ''' <summary>
    ''' Last reply text from the server and the code cut from its start; later commands overwrite
    ''' both.
    ''' </summary>
    Private SmtpReply As String
    Private SmtpReplyCode As String
    ''' <summary>
    ''' Set by the first accepted AddAttachment and switches SendMailData to a multipart/mixed body.
    ''' </summary>
    Private HasAttachment As Boolean
    Private AttachmentList As ArrayList
    ''' <summary>
    ''' True while SendMailOpen holds a connected and authenticated session.
    ''' </summary>
    Private isConnected As Boolean
    Private NrOfEmailSent As Integer
    ''' <summary>
    ''' Set only on connection exceptions and on AUTH LOGIN failures, so callers can tell those
    ''' apart from rejected addresses or data.
    ''' </summary>
    Private m_IsSmtpProblem As Boolean
#End Region

#End Region

#Region "初始化变量"
    Private Sub Init()
        m_From = ""
        m_Return = ""
        m_Subject = ""
        m_TextBody = ""
        m_HtmlBody = ""
        m_Server = "127.0.0.1"
        m_SmtpUser = ""
        m_SmtpPass = ""
        m_To = ""
        m_Cc = ""
        m_TimeOut = 60
        m_isOk = True
        m_ErrDes = ""
        m_FromName = ""
        m_EmailFormat = MailFormat.html
        m_ContentTransferEncoding = ContentEncoding.Initial
        m_CharSet = ""
        SmtpReply = ""
        SmtpReplyCode = ""
        ' The current second, 0 to 59, is appended; at second 7 both boundaries end in "7".
        m_AltBoundary = "boyjn3rzck1l4dnggyjskp45" & Now.Second.ToString
        m_MixedBoundary = "fzg2pz45tbctuk45rthvdvyw" & Now.Second.ToString
        qqTcpClient = New System.Net.Sockets.TcpClient()
        HasAttachment = False
        AttachmentList = New ArrayList()
        isConnected = False
        NrOfEmailSent = 0
        m_IsSmtpProblem = False
    End Sub
#End Region

#Region "处理字符流"
    ''' <summary>
    ''' ASCII encoding turns every character above 127 into '?'; all commands and the whole DATA
    ''' block go through here, which is why non-ASCII bodies and headers are encoded before reaching
    ''' it.
    ''' </summary>
    Private Sub SendText(ByVal strMsg As String)
        Dim arrOutput As [Byte]()
        arrOutput = System.Text.Encoding.ASCII.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(arrOutput, 0, arrOutput.Length)
    End Sub
    ''' <summary>
    ''' Writes the UTF-8 bytes of the text instead of ASCII bytes.
    ''' </summary>
    Private Sub SendData(ByVal strMsg As String)
        Dim arrOutput As [Byte]()
        arrOutput = System.Text.UTF8Encoding.UTF8.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(arrOutput, 0, arrOutput.Length)
    End Sub
    ''' <summary>
    ''' Same bytes as SendText.
    ''' </summary>
    Private Sub SendDataASCII(ByVal strMsg As String)
        Dim arrOutput As [Byte]()
        arrOutput = System.Text.Encoding.ASCII.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(arrOutput, 0, arrOutput.Length)
    End Sub
    ''' <summary>
    ''' AUTH LOGIN expects each credential in base64; "ab" becomes "YWI=".
    ''' </summary>
    Private Function ToBase64(ByRef pstrText As String) As String
        Dim asciiEnc As New System.Text.ASCIIEncoding()
        Return Convert.ToBase64String(asciiEnc.GetBytes(pstrText))
    End Function
#End Region

#Region "发送邮件前的准备工作"
    ''' <summary>
    ''' Opens port 25 on m_Server, requires the 220 greeting, then introduces the client with EHLO
    ''' and falls back to a bare HELO when EHLO is not answered with 250, 251 or 252.
    ''' </summary>
    Private Sub TcpConnect()

        Try
            ' A failed connect or read ends in the catch below, which also marks an SMTP problem.
            qqTcpClient.Connect(m_Server, 25)
            qqNetworkStream = qqTcpClient.GetStream()
            ' The greeting must be read here, otherwise it would be taken as the answer to EHLO.
            SmtpReply = GetResponse() '读取intranet上smtp服务器发来的消息(第一条消息)
            SmtpReplyCode = Left(SmtpReply, 3)
        Catch ex As Exception
            m_isOk = False
            m_ErrDes = ex.Message
            m_IsSmtpProblem = True
            Exit Sub
        End Try

        If SmtpReplyCode <> "220" Then '"220"代表smtp服务器发来的准备接收信息
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If

        '准备向SMTP服务器报名
        Dim hostname As String = Environment.UserDomainName
        ' EHLO answers usually span several lines; GetResponseCode keeps reading to the last one
        ' so no leftover lines are mistaken for the next reply.
        SendText("EHLO " + hostname + vbCrLf) 'smtp服务器一般用"EHLOH"报名
        SmtpReplyCode = GetResponseCode()

        If SmtpReplyCode <> "250" And SmtpReplyCode <> "251" And SmtpReplyCode <> "252" Then
            SendText("HELO" + vbCrLf) 'smtp服务器一般用"HELO"报名
            SmtpReply = GetResponse()
            SmtpReplyCode = Left(SmtpReply, 3)
            If SmtpReplyCode <> "250" And SmtpReplyCode <> "251" And SmtpReplyCode <> "252" Then
                m_isOk = False
                ErrDes = SmtpReply
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only when both user and password are set; the server must answer 334 to the command and
    ''' to the user name, then 235 to the password.
    ''' </summary>
    Private Sub AuthLogin()
        'Perform validation only if there is a username and password specified
        If (m_SmtpUser <> "") And (m_SmtpPass <> "") Then
            SendText("AUTH LOGIN" + vbCrLf)
            If GetResponseCode() <> "334" Then
                m_isOk = False
                m_IsSmtpProblem = True
                m_ErrDes = "Auth command failed"
                Exit Sub
            End If

            ' Each credential goes base64-encoded on its own line.
            SendText(ToBase64(m_SmtpUser) + vbCrLf)

            If GetResponseCode() <> "334" Then
                m_isOk = False
                m_IsSmtpProblem = True
                m_ErrDes = "User name invalide"
                Exit Sub
            End If

            SendText(ToBase64(m_SmtpPass) + vbCrLf)

            If GetResponseCode() <> "235" Then
                m_isOk = False
                m_IsSmtpProblem = True
                m_ErrDes = "Login failed"
                Exit Sub
            End If
        End If
    End Sub
#End Region

#Region "处理收件人和抄送邮件地址"
    ''' <summary>
    ''' Normalizes the addresses, then sends MAIL FROM with the return path, RCPT TO for the To
    ''' address and, when present, RCPT TO for the Cc address.
    ''' </summary>
    Private Sub AddAddress()
        Dim strMsg As String

        ' Removing CR and LF keeps each value on a single command or header line.
        m_From = StripLineBreaks(m_From)
        m_To = StripLineBreaks(m_To)
        m_Cc = StripLineBreaks(m_Cc)
        m_Return = StripLineBreaks(m_Return)

        If m_From = "" Or m_To = "" Then
            m_isOk = False
            m_ErrDes = "from or to address is missing"
        End If

        '处理From 地址
        If m_From.IndexOf(">") = -1 Then
            m_From = "<" + m_From + ">"
        End If
        '处理To 地址
        If m_To.IndexOf(">") = -1 Then
            m_To = "<" + m_To + ">"
        End If
        '处理抄送地址
        If (m_Cc.IndexOf(">") = -1) And (m_Cc.Length > 5) Then
            ' A Cc of 5 characters or fewer stays unwrapped; the Cc is only sent when it is longer
            ' than 6 characters after this step.
            m_Cc = "<" + m_Cc + ">"
        End If
        '处理回退地址
        If m_Return = "" Then '如果回退地址等于空，回退地址等于from 地址
            ' From was bracketed above, so the copied value needs no further wrapping.
            m_Return = m_From
        End If
        If m_Return.IndexOf(">") = -1 Then
            m_Return = "<" + m_Return + ">"
        End If


        strMsg = "MAIL FROM:" + m_Return + vbCrLf '发件人地址的处理
        SendText(strMsg)

        SmtpReply = GetResponse()
        ' Only two characters are compared, so 250, 251 and 252 all pass.
        SmtpReplyCode = Left(SmtpReply, 2)

        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = SmtpReply
        End If

        strMsg = "RCPT TO:" + m_To + vbCrLf '收件人地址的处理
        SendText(strMsg)


        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 2)

        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If

        ' The same length test guards the Cc header in SendMailData, so envelope and header stay
        ' consistent.
        If (m_Cc <> "") And (m_Cc.Length > 6) Then
            strMsg = "RCPT TO:" + m_Cc + vbCrLf '抄送收件人地址的处理
            SendText(strMsg)
            SmtpReply = GetResponse()
            SmtpReplyCode = Left(SmtpReply, 2)

            If SmtpReplyCode <> "25" Then
                m_isOk = False
                m_ErrDes = SmtpReply
                Exit Sub
            End If
        End If

    End Sub
#End Region

#Region "发送邮件内容"


    ''' <summary>
    ''' Builds and sends the DATA block: resolves unset charset and transfer encoding, asks for
    ''' DATA, writes the headers, the body in one of the layouts below and the terminating dot line,
    ''' and then expects 250.
    ''' </summary>
    Private Sub SendMailData()

        '前期的工作
        Dim strMsg As String
        Dim strReplyTo As String



        '找出内容所用的编码
        If m_CharSet = "" Then
            ' The HTML body is searched first, so a meta charset declared in it wins over the
            ' ASCII or UTF-8 guess.
            Dim strCharSet As String = m_HtmlBody + vbCrLf + vbCrLf + m_TextBody
            m_CharSet = getCharSet(strCharSet)
            If m_CharSet = "" Then
                If isAscii(strCharSet) Then
                    m_CharSet = "us-ascii"
                Else
                    m_CharSet = "utf-8"
                End If
            End If

        End If

        ' Pure ASCII bodies go out as 7bit and anything else as quoted-printable, so the bytes
        ' handed to SendText stay ASCII.
        If m_ContentTransferEncoding = ContentEncoding.Initial Then
            Dim EmailContent As String = m_HtmlBody + vbCrLf + vbCrLf + m_TextBody
            If isAscii(EmailContent) Then
                m_ContentTransferEncoding = ContentEncoding.ASCII
            Else
                m_ContentTransferEncoding = ContentEncoding.QuotedPrintable
            End If
        End If
        ' The server answers 354 when it is ready to take the message text.
        SendText("DATA" + vbCrLf)
        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 3)

        If SmtpReplyCode <> "354" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If

        '回复地址 如果邮件地址里没有写回复地址， 将采用发件人地址
        If m_ReplyTo = "" Then
            strReplyTo = m_From
        Else
            strReplyTo = m_ReplyTo
        End If
        ' The Date header that follows joins the "zz" hour offset, such as "+08", with a literal
        ' "00" to give "+0800".
        strReplyTo = StripLineBreaks(strReplyTo)


        '邮件头信息
        strMsg = strMsg + "Date: " + Now.ToString("ddd, d MMM yyyy HH:mm:ss zz") + "00" + vbCrLf
        '考虑发件人姓名
        Dim strFromWithName As String = m_From
        If m_FromName <> "" Then
            strFromWithName = """" + StripLineBreaks(m_FromName) + """" + m_From
            '用Quoted-Printable编码发件人姓名(只编码姓名, 地址留在编码之外)
            If Not isAscii(m_FromName) Then
                strFromWithName = QPEncodeHeader(StripLineBreaks(m_FromName), "utf-8") + " " + m_From
            End If

        End If

        strMsg = strMsg + "From: " + strFromWithName + vbCrLf

        strMsg = strMsg + "To: " + m_To + vbCrLf
        If (m_Cc <> "") And (m_Cc.Length > 6) Then
            strMsg = strMsg + "Cc: " + m_Cc + vbCrLf
        End If

        '编码邮件主题
        m_Subject = StripLineBreaks(m_Subject)
        ' The stored subject itself is replaced by its =?utf-8?Q?...?= form, which is pure ASCII,
        ' so a later send leaves it unchanged.
        If Not isAscii(m_Subject) Then
            m_Subject = QPEncodeHeader(m_Subject, "utf-8")
        End If
        strMsg = strMsg + "Subject: " + m_Subject + vbCrLf

        strMsg = strMsg + "Reply-To: " + strReplyTo + vbCrLf
        strMsg = strMsg + "X-Mailer: qqMail .Net Version 2.0 - by Alex Morgan" + vbCrLf

        '下面讨论发送邮件的四种情形
        '---------------------------------------------
        '四种情形1： 各位好有两个专码
        '       2：   纯文本文件
        '       3:    html 文件
        '       4：   带有附件的文件


        'But what if the nerd just wants /html or /text? Automatically checks for anything valid in the TextBody propety, and if it's
        'blank then automatically switches to /html.  Eliminates the need for the nerd to know/worry if he's sending /html or /text.
        'You just send a message. I do the rest.
        If m_HtmlBody = "" And m_TextBody <> "" Then
            ' This changes m_EmailFormat itself; SendMailOpen restores the previous value after
            ' each message, whereas SendMail keeps the change.
            m_EmailFormat = MailFormat.text
        End If

        ' Without attachments, html and text send one part and mime sends a multipart/alternative
        ' body.
        If Not HasAttachment Then
            If m_EmailFormat = MailFormat.html Then 'html file only
                strMsg = strMsg + HtmlContent()
            ElseIf m_EmailFormat = MailFormat.text Then 'regular test file only
                strMsg = strMsg + TextContent()
            ElseIf m_EmailFormat = MailFormat.mime Then 'hybrid text and html

                strMsg = strMsg + "MIME-version: 1.0" + vbCrLf
                strMsg = strMsg + "Content-type: multipart/alternative; boundary=" + m_AltBoundary + vbCrLf


                ' Preamble text that MIME-aware readers skip.
                strMsg = strMsg + vbCrLf + "This is a multi-part message in MIME format." + vbCrLf + vbCrLf

                strMsg = strMsg + "--" + m_AltBoundary + vbCrLf 'start the TEXT portion
                strMsg = strMsg + TextContent() + vbCrLf + vbCrLf
                strMsg = strMsg + "--" + m_AltBoundary + vbCrLf 'start the HTML portion
                strMsg = strMsg + HtmlContent() + vbCrLf + vbCrLf
                ' A delimiter followed by "--" closes the multipart body.
                strMsg = strMsg + "--" + m_AltBoundary + "--" 'close the MIME message

            End If
        Else
            ' With attachments the message is multipart/mixed: the first part holds the body (a
            ' nested alternative part for mime), then one part per attachment, then the closing
            ' mixed delimiter.
            strMsg = strMsg + "MIME-version: 1.0" + vbCrLf
            strMsg = strMsg + "Content-type: multipart/mixed; boundary=" + m_MixedBoundary + vbCrLf
            strMsg = strMsg + vbCrLf + "This is a multi-part message in MIME format." + vbCrLf + vbCrLf

            strMsg = strMsg + "--" + m_MixedBoundary + vbCrLf 'start the text
            If m_EmailFormat = MailFormat.text Then
                strMsg = strMsg + TextContent() + vbCrLf + vbCrLf
            ElseIf m_EmailFormat = MailFormat.html Then
                strMsg = strMsg + HtmlContent() + vbCrLf + vbCrLf
            ElseIf m_EmailFormat = MailFormat.mime Then

                ' These headers open the nested alternative part inside the first mixed part.
                strMsg = strMsg + "MIME-version: 1.0" + vbCrLf
                strMsg = strMsg + "Content-type: multipart/alternative; boundary=" + m_AltBoundary + vbCrLf


                strMsg = strMsg + vbCrLf + "This is a multi-part message in MIME format." + vbCrLf + vbCrLf

                strMsg = strMsg + "--" + m_AltBoundary + vbCrLf 'start the TEXT portion
                strMsg = strMsg + TextContent() + vbCrLf + vbCrLf
                strMsg = strMsg + "--" + m_AltBoundary + vbCrLf 'start the HTML portion
                strMsg = strMsg + HtmlContent() + vbCrLf + vbCrLf
                strMsg = strMsg + "--" + m_AltBoundary + "--" + vbCrLf + vbCrLf 'close the MIME message

            End If
            ' Each attachment part brings its own opening delimiter line.
            strMsg = strMsg + AttachmentString(m_MixedBoundary)
            strMsg = strMsg + "--" + m_MixedBoundary + "--"
        End If

        ' CRLF "." CRLF ends DATA; dots at line starts inside the bodies were already doubled by
        ' DoubDots.
        strMsg = strMsg + vbCrLf + "." + vbCrLf
        SendText(strMsg)
        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 3)

        If SmtpReplyCode <> "250" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Returns the headers and body of the HTML part; missing &lt;html&gt; and &lt;/html&gt; tags
    ''' are added to m_HtmlBody itself, so the change stays on the instance.
    ''' </summary>
    Private Function HtmlContent() As String
        If (m_HtmlBody.ToLower.IndexOf("<html") = -1) Then
            m_HtmlBody = "<html>" + m_HtmlBody 'add the beginning html tag is not there
        End If

        If (m_HtmlBody.ToLower.IndexOf("</html>") = -1) Then
            m_HtmlBody = m_HtmlBody + "</html>" 'add the ending html tag is not there
        End If


        Dim strMsg As String
        strMsg = strMsg + "Content-type: text/html; charset=" + m_CharSet + vbCrLf

        ' The one transfer encoding chosen in SendMailData applies to the text and HTML parts
        ' alike.
        If m_ContentTransferEncoding = ContentEncoding.QuotedPrintable Then
            strMsg = strMsg + "Content-transfer-encoding: Quoted-Printable" + vbCrLf
            strMsg = strMsg + vbCrLf
            strMsg = strMsg + QPEncode(m_HtmlBody)
        Else
            strMsg = strMsg + "Content-transfer-encoding: 7bit" + vbCrLf
            strMsg = strMsg + vbCrLf
            strMsg = strMsg + m_HtmlBody
        End If
        ' A line starting with "." becomes "..", so the server does not read it as end of data.
        strMsg = DoubDots(strMsg)
        Return strMsg

    End Function

    ''' <summary>
    ''' When no text body is set but HTML is, the text is taken from RemoveTag's ReturnText for the
    ''' HTML and stored in m_TextBody, which SendMailOpen later restores.
    ''' </summary>
    Private Function TextContent() As String
        Dim strMsg As String
        If m_TextBody = "" And m_HtmlBody <> "" Then
            Dim AutoText As RemoveTag = New RemoveTag()
            AutoText.HtmlBody = m_HtmlBody
            m_TextBody = AutoText.ReturnText
            AutoText = Nothing
        End If


        strMsg = strMsg + "Content-type: text/plain; charset=" + m_CharSet + vbCrLf
        If m_ContentTransferEncoding = ContentEncoding.QuotedPrintable Then
            strMsg = strMsg + "Content-transfer-encoding: Quoted-Printable" + vbCrLf
            strMsg = strMsg + vbCrLf
            strMsg = strMsg + QPEncode(m_TextBody)
        Else
            strMsg = strMsg + "Content-transfer-encoding: 7bit" + vbCrLf
            strMsg = strMsg + vbCrLf
            strMsg = strMsg + m_TextBody
        End If

        strMsg = DoubDots(strMsg)
        Return strMsg
    End Function

    ''' <summary>
    ''' Builds one base64 part per listed path that still exists; files removed since AddAttachment
    ''' are left out without error. No return type is declared, but the value is always a String.
    ''' </summary>
    Private Function AttachmentString(ByVal Boundary As String)
        Dim strMsg As String = ""
        Dim i As Integer
        Dim fileAttachment As System.IO.FileInfo
        Dim FileFullName As String
        Dim sFile As String
        Dim contentType As Object
        Dim HeadTmp As String

        If HasAttachment Then
            For i = 0 To AttachmentList.Count - 1
                FileFullName = CType(AttachmentList.Item(i), String)
                fileAttachment = New System.IO.FileInfo(FileFullName)
                If fileAttachment.Exists Then
                    HeadTmp = ""
                    sFile = fileAttachment.Name
                    ' The extension is passed in, but every attachment gets
                    ' application/octet-stream.
                    contentType = GetContentType(fileAttachment.Extension)
                    HeadTmp = HeadTmp + "--" + Boundary + vbCrLf
                    HeadTmp = HeadTmp + "Content-Type: " + contentType + ";name=" + """" + sFile + """" + vbCrLf
                    HeadTmp = HeadTmp + "Content-Transfer-Encoding: base64" + vbCrLf 'base64 encoded
                    HeadTmp = HeadTmp + "Content-Disposition: attachment; FileName = " + """" + sFile + """" + vbCrLf
                    HeadTmp = HeadTmp + vbCrLf
                    HeadTmp = HeadTmp + Base64String(FileFullName)  ' the FileFullName is the "Namespace +\+Filename" e.g C:\test.txt
                    HeadTmp = HeadTmp + vbCrLf
                    strMsg = strMsg + HeadTmp
                End If
            Next

        End If

        Return strMsg
    End Function

    Private Function GetContentType(ByVal strExtension As String) As String
        Dim strContentType As String = "application/octet-stream"

        Return strContentType
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and returns its base64 text broken into lines of 76
    ''' characters.
    ''' </summary>
    Private Function Base64String(ByVal inputFileName As String) As String
        Dim instream As New FileStream(inputFileName, FileMode.Open, FileAccess.Read)
        ' For an empty file the upper bound is -1, giving a zero-length array and an empty string.
        Dim Filearray(instream.Length - 1) As Byte
        Dim reading As Long = instream.Read(Filearray, 0, instream.Length)
        instream.Close()
        Dim AttachmentString As String = Convert.ToBase64String(Filearray, 0, Filearray.Length)
        Dim iAddCrLf As Integer = 0
        Dim MaxFileNum As Integer = AttachmentString.Length / 74 'two line breaks are also included into the filesize
        Dim i As Integer

        ' Tracing 200 base64 characters: breaks go in at 76 and at 154 (76 + 2 + 76); the next
        ' position, 232, is past the new length of 204, so the lines are 76, 76 and 48 long.
        For i = 0 To MaxFileNum
            iAddCrLf = iAddCrLf + 76 'two line breaks are also included into the filesize
            ' No break is added when a position lands exactly on the end, so the text never ends
            ' with an empty line.
            If iAddCrLf > AttachmentString.Length Or iAddCrLf = AttachmentString.Length Then Exit For
            AttachmentString = AttachmentString.Insert(iAddCrLf, vbCrLf)
            ' The two inserted characters are skipped before counting the next 76.
            iAddCrLf = iAddCrLf + 2
        Next

        Return AttachmentString

    End Function
#End Region

#Region "处理发送信息结束后的内容"

    ''' <summary>
    ''' Sends QUIT and reads its reply only when a stream exists, then closes the client and
    ''' replaces it, since a closed TcpClient cannot connect again.
    ''' </summary>
    Private Sub Disconnect()
        '连接失败时没有网络流, 不发QUIT
        If Not qqNetworkStream Is Nothing Then
            SendText("QUIT" + vbCrLf)
            GetResponseCode()
            qqNetworkStream.Close()
            qqNetworkStream = Nothing
        End If
        '关闭连接, 下次发送用新的TcpClient
        qqTcpClient.Close()
        qqTcpClient = New System.Net.Sockets.TcpClient()
        isConnected = False
    End Sub

#End Region

#Region "处理收到的回复信息"
    ''' <summary>
    ''' Waits for a reply and returns only its three-digit code, or "TIMEOUT!" when nothing arrives
    ''' within m_TimeOut seconds.
    ''' </summary>
    Private Function GetResponseCode() As String
        ' Elapsed time is taken as seconds since midnight, and the loop below polls DataAvailable
        ' without pausing until the difference exceeds m_TimeOut.
        Dim iStartTime As TimeSpan = Now.TimeOfDay 'TimeOfLastActivity
        Dim ulStartSeconds As Double = iStartTime.TotalSeconds


        Dim ulCurrentSeconds As Double
        Dim ulDeltaSeconds As Double

        Dim strBuffer As String

        ' The array holds ReceiveBufferSize + 1 bytes, one more than any Read asks for.
        Dim readBuffer As [Byte]() = New [Byte](qqTcpClient.ReceiveBufferSize) {}

        Do Until qqNetworkStream.DataAvailable

            Dim iCurrentTime As TimeSpan = Now.TimeOfDay
            ulCurrentSeconds = iCurrentTime.TotalSeconds
            ulDeltaSeconds = ulCurrentSeconds - ulStartSeconds

            If (ulDeltaSeconds > m_TimeOut) Then
                strBuffer = "TIMEOUT!"
                Return strBuffer
            End If

        Loop

        If qqNetworkStream.DataAvailable Then
            ' One Read returns whatever has arrived so far, which may be only part of a reply.
            Dim iRead As Integer = qqNetworkStream.Read(readBuffer, 0, qqTcpClient.ReceiveBufferSize)
            ' The text counts as complete only when it ends with a final line whose code is
            ' followed by a space or directly by CRLF. "250-SIZE\r\n250 OK\r\n" is complete, while
            ' "250-SIZE\r\n" makes GetResponse read and append more.
            strBuffer = System.Text.Encoding.ASCII.GetString(readBuffer, 0, iRead)
            '回复分几个包到达时, 读到最后一行(代码后是空格)为止
            If Not Regex.IsMatch(strBuffer, "(^|\n)\d{3}( [^\n]*)?\r\n$") Then strBuffer = strBuffer + GetResponse()


        Else
            strBuffer = "TIMEOUT!"
            Return strBuffer
        End If

        ' After appending, this still yields the code of the first line.
        strBuffer = Left(strBuffer, 3)
        Return strBuffer
    End Function
    ''' <summary>
    ''' Uses the same wait and read as GetResponseCode but returns the whole reply text, which
    ''' callers keep in SmtpReply and expose through ErrDes.
    ''' </summary>
    Private Function GetResponse() As String
        Dim iStartTime As TimeSpan = Now.TimeOfDay 'TimeOfLastActivity
        Dim ulStartSeconds As Double = iStartTime.TotalSeconds


        Dim ulCurrentSeconds As Double
        Dim ulDeltaSeconds As Double

        Dim strBuffer As String

        Dim readBuffer As [Byte]() = New [Byte](qqTcpClient.ReceiveBufferSize) {}

        Do Until qqNetworkStream.DataAvailable
            Dim iCurrentTime As TimeSpan = Now.TimeOfDay
            ulCurrentSeconds = iCurrentTime.TotalSeconds
            ulDeltaSeconds = ulCurrentSeconds - ulStartSeconds

            If (ulDeltaSeconds > m_TimeOut) Then
                strBuffer = "TIMEOUT!"
                Return strBuffer
            End If

        Loop

        If qqNetworkStream.DataAvailable Then
            Dim iRead As Integer = qqNetworkStream.Read(readBuffer, 0, qqTcpClient.ReceiveBufferSize)
            strBuffer = System.Text.Encoding.ASCII.GetString(readBuffer, 0, iRead)
            '回复分几个包到达时, 读到最后一行(代码后是空格)为止
            If Not Regex.IsMatch(strBuffer, "(^|\n)\d{3}( [^\n]*)?\r\n$") Then strBuffer = strBuffer + GetResponse()

        Else
            strBuffer = "TIMEOUT!"
        End If

        Return strBuffer
    End Function
#End Region

#Region "处理邮件编码问题"
    ''' <summary>
    ''' Nothing is returned unchanged; otherwise every CR and LF is dropped, so "a" CRLF "b" becomes
    ''' "ab".
    ''' </summary>
    Private Function StripLineBreaks(ByVal strValue As String) As String
        If strValue Is Nothing Then Return strValue
        Return strValue.Replace(vbCr, "").Replace(vbLf, "")
    End Function
    ''' <summary>
    ''' Only a dot right after a CRLF is doubled, so a dot at the very start of the string is kept
    ''' single.
    ''' </summary>
    Private Function DoubDots(ByVal strHtml2 As String) As String
        Dim strHtml As String = strHtml2
        strHtml = Replace(strHtml, vbCrLf + ".", vbCrLf + "..")
        Return strHtml
    End Function
    ''' <summary>
    ''' Returns the charset named after the first meta tag in the text, or "" when nothing matches.
    ''' </summary>
    Private Function getCharSet(ByVal strHtml As String) As String
        Dim CharSet As String = ""
        Dim m As Match
        ' The pattern has three alternatives: the value in double quotes, in single quotes, or
        ' unquoted up to whitespace, ">" or a double quote. For content="text/html;
        ' charset=utf-8", the third alternative yields utf-8.
        Dim strPattern As String = "<meta.*?charset\s*=\s*(""(?<CharSet>\S.*?)""|'(?<CharSet>\S.*?)'|(?<CharSet>.*?)[\s\>""])"
        m = Regex.Match(strHtml, strPattern, RegexOptions.IgnoreCase)
        If m.Success Then
            Return m.Groups("CharSet").Value.ToString
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' A round trip through ASCII turns any character above 127 into '?', so the comparison fails;
    ''' an empty string counts as ASCII.
    ''' </summary>
    Private Function isAscii(ByVal strText As String) As Boolean


        Dim arrMsg As [Byte]()
        Dim strMsg As String
        arrMsg = System.Text.Encoding.ASCII.GetBytes(strText)
        strMsg = System.Text.Encoding.ASCII.GetString(arrMsg)

        If strMsg = strText Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Quoted-printable encoding over the bytes of m_CharSet, which must be a name that
    ''' Encoding.GetEncoding accepts or the call throws.
    ''' </summary>
    Private Function QPEncode(ByVal strInput As String) As String
        Dim tmp As String = ""
        Dim lLen As Integer
        Dim CodeNo As Integer

        Dim lMaxline As Integer
        Dim astrInput() As [Byte] = System.Text.Encoding.GetEncoding(m_CharSet).GetBytes(strInput)
        Dim stmp As System.Text.StringBuilder = New System.Text.StringBuilder

        lLen = 0
        lMaxline = 70
        Dim Item As [Byte]
        For Each Item In astrInput


            CodeNo = Item
            ' Bytes 33 to 126 other than "=" stay literal; the UTF-8 bytes of "é", C3 A9, become
            ' "=C3=A9", and "=" becomes "=3D".
            If (CodeNo < 33 Or CodeNo = 61 Or CodeNo > 126) Then

                ' Hard line breaks pass through and restart the length count.
                If CodeNo = 10 Or CodeNo = 13 Then
                    stmp.Append(Chr(CodeNo))
                    lLen = 0
                    Continue For

                End If
                ' Tab and space stay literal and are not counted toward the line length.
                If CodeNo = 9 Or CodeNo = 32 Then
                    stmp.Append(Chr(CodeNo))
                    Continue For
                End If
                tmp = (Hex(CodeNo)).ToUpper
                ' Hex gives no leading zero, so byte 7 only becomes "=07" after this padding.
                If tmp.Length = 1 Then
                    tmp = "0" + tmp
                End If
                stmp.Append("=" + tmp)
                lLen = lLen + 3

            Else
                stmp.Append(Chr(CodeNo))
                lLen = lLen + 1
            End If

            ' Once a line passes 70 counted characters, a soft break "=" CRLF is added, so an
            ' escape started at 70 still fits within 76.
            If lLen > lMaxline Then
                stmp.Append("=" & vbCrLf)
                lLen = 0
            End If
        Next
        ' A tab or space right before a line break gets a soft break after it, with the hard break
        ' on the following line, so no encoded line ends in whitespace.
        stmp.Replace(vbTab + vbCrLf, vbTab + "=" + vbCrLf + vbCrLf)
        stmp.Replace(" " + vbCrLf, " =" + vbCrLf + vbCrLf)
        Return stmp.ToString()
    End Function
    ''' <summary>
    ''' Builds a Q encoded word from the UTF-8 bytes of the input; fCharSet only supplies the
    ''' charset name written into the word.
    ''' </summary>
    Private Function QPEncodeHeader(ByVal fstrInput As String, ByVal fCharSet As String) As String
        Dim tmp As String = ""
        Dim lLen As Integer
        Dim CodeNo As Integer
        Dim stmp As String
        Dim lMaxline As Integer
        Dim astrInput() As [Byte] = System.Text.Encoding.UTF8.GetBytes(fstrInput)
        Dim aHeader As System.Text.StringBuilder = New System.Text.StringBuilder
        lLen = 0
        ' Starting a new word after about 50 characters keeps each word, including its =?utf-8?Q?
        ' and ?= wrapper, below 75 characters.
        lMaxline = 50 '一个编码字不超过75个字符
        Dim Item As [Byte]
        For Each Item In astrInput

            ' The split waits for a byte whose top bits are not 10, that is a byte that is not a
            ' UTF-8 continuation byte, so C3 A9 of "é" stay in one word; the new word begins on a
            ' folded line that starts with a space.
            CodeNo = Item
            '太长时结束这个编码字, 在下一行开始新的编码字(不拆开UTF-8字符)
            If lLen > lMaxline And (CodeNo And &HC0) <> &H80 Then
                aHeader.Append("?=" + vbCrLf + " =?" + fCharSet + "?Q?")
                lLen = 0
            End If
            ' Inside an encoded word, "?", "_" and "=" have meaning, so they are escaped along
            ' with control and non-ASCII bytes.
            If (CodeNo < 33 Or CodeNo = 61 Or CodeNo = 63 Or CodeNo = 95 Or CodeNo > 126) Then

                If CodeNo = 10 Or CodeNo = 13 Then
                    aHeader.Append(Chr(CodeNo))
                    lLen = 0
                    Continue For
                End If

                tmp = (Hex(CodeNo)).ToUpper
                If tmp.Length = 1 Then
                    tmp = "0" + tmp
                End If
                ' A space becomes "_" at a cost of 1, while a tab, byte 9, becomes "=09".
                If tmp.ToString = "20" Then
                    aHeader.Append("_") 'change space to _ 
                    lLen = lLen + 1
                Else
                    aHeader.Append("=" + tmp)
                    lLen = lLen + 3
                End If
            Else
                aHeader.Append(Chr(CodeNo))
                lLen = lLen + 1
            End If
        Next
        aHeader.Replace(vbTab + vbCrLf, vbTab + "=" + vbCrLf + vbCrLf)
        aHeader.Replace(" " + vbCrLf, " =" + vbCrLf + vbCrLf)
        stmp = aHeader.ToString()
        ' For example, "é" ends up as =?utf-8?Q?=C3=A9?=.
        stmp = "=?" + fCharSet + "?Q?" + stmp + "?="
        Return stmp
    End Function
#End Region

#Region "构造一个邮件的新实例"
    '构造新实例
    Public Sub New()
        ' The constructor only resets every field through Init.
        Me.Init()
    End Sub
#End Region

#Region "发送邮件"
    ''' <summary>
    ''' Sends one message on a fresh connection: connect, authenticate, send addresses, send data,
    ''' then disconnect; the first failing step ends the sequence with m_isOk False.
    ''' </summary>
    Public Sub SendMail()
        ' Reset so that a failure left from an earlier send does not stop this one.
        m_isOk = True
        TcpConnect()
        If m_isOk = False Then
            Disconnect()
            Exit Sub
        End If

        AuthLogin()
        If m_isOk = False Then
            Disconnect()
            Exit Sub
        End If

        AddAddress()
        If m_isOk = False Then
            Disconnect()
            Exit Sub
        End If

        SendMailData()
        If m_isOk = False Then
            Disconnect()
            Exit Sub
        End If

        Disconnect()
    End Sub
#End Region

#Region "重复使用同邮箱发送邮件"
    '重复使用邮箱发送邮件
    Public Sub SendMailOpen()
        ' Connects and authenticates only when no session is open; later calls go straight to MAIL
        ' FROM on the same connection.
        If isConnected = False Then
            ' m_isOk is reset only here; Disconnect after any failure clears isConnected, so the
            ' next call starts a new session.
            m_isOk = True
            NrOfEmailSent = 0
            TcpConnect()
            If m_isOk = False Then
                Disconnect()
                Exit Sub
            End If

            AuthLogin()
            If m_isOk = False Then
                Disconnect()
                Exit Sub
            End If
            isConnected = True

        End If

        AddAddress()
        If m_isOk = False Then
            Disconnect()
            Exit Sub
        End If

        '自动选择的字符集, 编码, 格式和文本只用于这封邮件
        Dim sCharSet As String = m_CharSet
        ' The charset, encoding, format and text body are saved because SendMailData may fill or
        ' change them while building this message.
        Dim iEncoding As ContentEncoding = m_ContentTransferEncoding
        Dim iFormat As MailFormat = m_EmailFormat
        Dim sTextBody As String = m_TextBody
        SendMailData()
        ' Restoring them makes the next message on this session choose charset, encoding, format
        ' and derived text afresh instead of inheriting this message's choices.
        m_CharSet = sCharSet
        m_ContentTransferEncoding = iEncoding
        m_EmailFormat = iFormat
        m_TextBody = sTextBody
        If m_isOk = False Then
            Disconnect()
            Exit Sub
        End If

        If NrOfEmailSent > 300 Then
            Disconnect()
            isConnected = False
        End If
    End Sub
#End Region

#Region "发送邮件附件"
    ''' <summary>
    ''' Paths that do not exist are ignored; accepted paths stay in the list for every later message
    ''' from this instance, since only Init creates the list.
    ''' </summary>
    Public Sub AddAttachment(ByVal strFullFileName As String)
        If System.IO.File.Exists(strFullFileName) Then
            HasAttachment = True
            AttachmentList.Add(strFullFileName)
        End If

    End Sub
#End Region

#Region "属性 FromName"
    Public Property FromName() As String
        Get
            FromName = m_FromName
        End Get
        Set(ByVal Value As String)
            m_FromName = Value
        End Set
    End Property
#End Region

#Region "属性 TimeOut"
    ''' <summary>
    ''' Value in seconds, shared by both reply readers.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            TimeOut = m_TimeOut
        End Get
        Set(ByVal Value As Integer)
            m_TimeOut = Value
        End Set
    End Property
#End Region

#Region "属性 From"
    Public Property From() As String
        Get
            From = m_From
        End Get
        Set(ByVal Value As String)
            m_From = Value
        End Set
    End Property
#End Region

#Region "属性 To"
    Public Property [To]() As String
        Get
            [To] = m_To
        End Get
        Set(ByVal Value As String)
            m_To = Value
        End Set
    End Property
#End Region

#Region "属性 Cc"
    Public Property Cc() As String
        Get
            Cc = m_Cc
        End Get
        Set(ByVal Value As String)
            m_Cc = Value
        End Set
    End Property
#End Region

#Region "回复邮件地址"
    Public Property ReplyTo() As String
        Get
            ReplyTo = m_ReplyTo
        End Get
        Set(ByVal Value As String)
            m_ReplyTo = Value
        End Set
    End Property
#End Region

#Region "流邮件地址"
    ''' <summary>
    ''' Return path for MAIL FROM; when it is left empty, the From address is used.
    ''' </summary>
    Public Property strReturn() As String
        Get
            strReturn = m_Return
        End Get
        Set(ByVal Value As String)
            m_Return = Value
        End Set
    End Property
#End Region

#Region "主题 Subject"
    Public Property Subject() As String
        Get
            Subject = m_Subject
        End Get
        Set(ByVal Value As String)
            m_Subject = Value
        End Set
    End Property
#End Region

#Region "邮件文本内容 TextBody"
    Public Property TextBody() As String
        Get
            TextBody = m_TextBody
        End Get
        Set(ByVal Value As String)
            ' Dot-stuffed on assignment; TextContent stuffs the part once more when it is built.
            m_TextBody = DoubDots(Value)
        End Set
    End Property
#End Region

#Region "邮件html代码 HtmlBody"
    Public Property HtmlBody() As String
        Get
            HtmlBody = m_HtmlBody
        End Get
        Set(ByVal Value As String)
            ' Dot-stuffed on assignment; HtmlContent later adds missing html tags to the stored
            ' value.
            m_HtmlBody = DoubDots(Value)
        End Set
    End Property
#End Region

#Region "SMTP服务器"
    Public Property Server() As String
        Get
            Server = m_Server
        End Get
        Set(ByVal Value As String)
            m_Server = Value
        End Set
    End Property
#End Region

#Region "SMTP服务器用户名"
    Public Property SmtpUser() As String
        Get
            SmtpUser = m_SmtpUser
        End Get
        Set(ByVal Value As String)
            m_SmtpUser = Value
        End Set
    End Property
#End Region

#Region "SMTP服务器用户密码"
    Public Property SmtpPass() As String
        Get
            SmtpPass = m_SmtpPass
        End Get
        Set(ByVal Value As String)
            m_SmtpPass = Value
        End Set
    End Property
#End Region

#Region "发送邮件的格式"
    ''' <summary>
    ''' SendMailData may change this to text when only a text body is set.
    ''' </summary>
    Public Property EmailFormat() As MailFormat
        Get
            EmailFormat = m_EmailFormat
        End Get
        Set(ByVal Value As MailFormat)
            m_EmailFormat = Value
        End Set
    End Property
#End Region

#Region "发送邮件的字符集"
    ''' <summary>
    ''' When it is left empty, SendMailData fills it per message from a meta tag or the ASCII check.
    ''' </summary>
    Public Property CharSet() As String
        Get
            CharSet = m_CharSet
        End Get
        Set(ByVal Value As String)
            m_CharSet = Value
        End Set
    End Property
#End Region

#Region "发送邮件的编码"
    ''' <summary>
    ''' Initial lets SendMailData choose; an explicit QuotedPrintable or ASCII is used as given.
    ''' </summary>
    Public Property ContentTransferEncoding() As ContentEncoding
        Get
            ContentTransferEncoding = m_ContentTransferEncoding
        End Get
        Set(ByVal Value As ContentEncoding)
            m_ContentTransferEncoding = Value
        End Set
    End Property
#End Region

#Region "发送邮件属性"
    '是否发送成功
    Public Property isOk() As Boolean
        Get
            ' True after a complete send; False once any step has failed.
            isOk = m_isOk
        End Get
        Set(ByVal Value As Boolean)
            m_isOk = Value
        End Set
    End Property
    '发送失败的原因
    Public Property ErrDes() As String
        Get
            ' NUL characters at either end are trimmed from the stored text before it is returned.
            ErrDes = m_ErrDes.Trim(Chr(0))
        End Get
        Set(ByVal Value As String)
            m_ErrDes = Value
        End Set
    End Property
#End Region

#Region "有没有Smtp 服务器问题(Check if Smtp Server problem)"
    Public Property isSmtpProblem() As Boolean
        Get
            ' True only for connection exceptions or AUTH LOGIN failures during the last attempt.
            isSmtpProblem = m_IsSmtpProblem
        End Get
        Set(ByVal Value As Boolean)
            m_IsSmtpProblem = Value
        End Set
    End Property
#End Region


End Class
