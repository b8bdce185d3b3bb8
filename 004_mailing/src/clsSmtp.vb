' Talks POP3 over a plain TCP connection and turns each retrieved message into a MailMessage. A
' qqPop must be driven in order: set PopServer, PopUser and PopPass, call Login, call GetStat to
' learn MaxMsgNr, call PraseMsg and Del for message numbers 1 to MaxMsgNr, and finish with logout.
' Every command goes out through SendText, and its reply comes back through GetResponse. A reply
' that does not start with +OK in Login, GetStat, PraseMsg or Del sets IsOk to False and stores
' the reply in ErrMsg instead of throwing. PraseMsg splits the message into header and content
' with regular expressions, walks multipart parts to one nested level, and fills the bodies and
' attachments.
Imports System
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Net.Sockets
Imports System.Text
Imports System.Collections
Imports System.Text.RegularExpressions
Imports System.Web
Imports qqMail

Public Class qqPop

    Private m_PopServer As String
    Private m_PopUser As String
    Private m_PopPass As String
    Private m_MaxMsgNr As Integer  '邮件数
    Private m_TimeOut As Integer
    ''' <summary>
    ''' Set True only in Init and only ever set to False afterwards, so after one failed step it
    ''' stays False for the rest of the object's life.
    ''' </summary>
    Private m_IsOk As Boolean
    ''' <summary>
    ''' Holds the whole reply of the last failed command, such as "TIMEOUT!" or a -ERR line.
    ''' </summary>
    Private m_ErrMsg As String

#Region " Private Function --- Init()"

    Private Sub Init()
        m_PopServer = ""
        m_PopUser = ""
        m_PopPass = ""
        m_MaxMsgNr = 0
        ' The timeout is in seconds. GetResponse uses it both for the wait for the first data and
        ' for the whole read, or for each pause of a multi-line reply.
        m_TimeOut = 60
        m_IsOk = True
        m_ErrMsg = ""
        ' Login connects this client and every later call goes through its stream, so Login must
        ' come first.
        qqTcpClient = New TcpClient()

    End Sub
#End Region

#Region " Property "
    Public ReadOnly Property IsOk() As Boolean
        Get
            Return m_IsOk
        End Get
    End Property
    Public ReadOnly Property ErrMsg() As String
        Get
            Return m_ErrMsg
        End Get

    End Property

    Public WriteOnly Property PopServer() As String
        Set(ByVal Value As String)
            m_PopServer = Value
        End Set
    End Property

    Public WriteOnly Property PopUser() As String
        Set(ByVal Value As String)
            m_PopUser = Value
        End Set
    End Property

    Public WriteOnly Property PopPass() As String
        Set(ByVal Value As String)
            m_PopPass = Value
        End Set
    End Property
    Public ReadOnly Property MaxMsgNr() As Integer
        Get
            Return m_MaxMsgNr
        End Get
    End Property

#End Region

#Region "  --- SMTP Conversation 部分"

    Private qqTcpClient As TcpClient
    Private qqNetworkStream As NetworkStream
    ''' <summary>
    ''' PopReply, ReplyCode and strCommand are scratch state shared by all commands and overwritten
    ''' by each one, so one qqPop must not run two commands at once.
    ''' </summary>
    Private PopReply As String
    Private ReplyCode As String
    Private strCommand As String

    ''' <summary>
    ''' Encoding.ASCII turns any non-ASCII character in a user name or password into a question mark
    ''' before it is sent.
    ''' </summary>
    Public Sub SendText(ByVal strMsg As String)
        'Sends data
        Dim Bytes() As Byte = Encoding.ASCII.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(Bytes, 0, Bytes.Length)
    End Sub


    Private Function RemoveWhiteSpace(ByVal strInput As String) As String

        Dim tmpStr As String

        tmpStr = Regex.Replace(strInput, "(?<Nor>.*)\s*\r\n", "${Nor}" & vbCrLf, RegexOptions.Singleline)
        tmpStr = Regex.Replace(tmpStr, "(?<Nor>.*\r\n)\s*", "${Nor}", RegexOptions.Singleline)
        Return (tmpStr)
    End Function


    ''' <summary>
    ''' Waits up to m_TimeOut seconds for data, then reads chunk by chunk with a 300 ms pause
    ''' between reads. Reading stops at the CRLF.CRLF terminator, when the total time passes the
    ''' timeout, or when no data has arrived after a pause, which ends a single-line reply.
    ''' A multi-line reply (bMultiLine) is read on through pauses until its terminator or an
    ''' error line; each pause may last up to m_TimeOut seconds.
    ''' </summary>
    Public Function GetResponse(Optional ByVal bMultiLine As Boolean = False) As String
        '获得数据
        Dim qqResponse As String
        qqResponse = ""

        Dim mStartTime As Double
        Dim mStopTime As Double
        Dim mElapsedTime As Double
        mStartTime = Now.TimeOfDay().TotalSeconds

        Do Until qqNetworkStream.DataAvailable
            mStopTime = Now.TimeOfDay.TotalSeconds
            mElapsedTime = mStopTime - mStartTime
            If mElapsedTime > m_TimeOut Then
                ' The literal is returned as the reply; its first three characters are not +OK, so
                ' callers treat a timeout like a server error.
                qqResponse = "TIMEOUT!"
                Return (qqResponse)
            End If
        Loop

        Do While qqNetworkStream.DataAvailable
            Dim tBytes() As Byte
            ' VB array bounds are inclusive, so the buffer holds ReceiveBufferSize + 1 bytes while
            ' Read fills at most ReceiveBufferSize; unused bytes stay zero and the next lines trim
            ' them off.
            tBytes = New Byte(qqTcpClient.ReceiveBufferSize) {}
            qqNetworkStream.Read(tBytes, 0, qqTcpClient.ReceiveBufferSize)
            Dim tmpStr As String
            tmpStr = Encoding.UTF8.GetString(tBytes)
            tmpStr = tmpStr.Trim(New Char() {Chr(0)})
            qqResponse = qqResponse & tmpStr
            mStopTime = Now.TimeOfDay.TotalSeconds
            mElapsedTime = mStopTime - mStartTime
            Dim mEnded As Boolean = False
            ' The terminator can arrive split across two reads, so the test runs on all text
            ' gathered so far and not on the last chunk.
            mEnded = Regex.IsMatch(qqResponse, "\r\n\.\r\n", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            ' A multi-line command that fails is answered with a single -ERR line.
            If bMultiLine And Left(qqResponse, 3) <> "+OK" And qqResponse.EndsWith(vbCrLf) Then mEnded = True
            ' For multi-line replies mStartTime is reset after each pause, so this elapsed test
            ' only counts the time since the last wait ended.
            If mEnded Or mElapsedTime > m_TimeOut Then
                Exit Do
            End If

            ' DataAvailable only reports bytes already received, so the pause gives the server
            ' time to send the rest of a reply before the loop test runs.
            Threading.Thread.Sleep(300)
            If bMultiLine Then
                mStartTime = Now.TimeOfDay.TotalSeconds
                Do Until qqNetworkStream.DataAvailable Or Now.TimeOfDay.TotalSeconds - mStartTime > m_TimeOut
                Loop
            End If
        Loop
        Return (qqResponse)
    End Function
    '========提取一行信息=============
    Private Function GetLineString(ByVal sstrPattern As String, ByVal sstrMother As String) As String
        Dim rtString As String
        rtString = ""
        Dim objMatch As Match = Regex.Match(sstrMother, sstrPattern, RegexOptions.IgnoreCase)
        If objMatch.Success Then
            rtString = objMatch.Groups("sReturn").Value.ToString
        End If
        Return (rtString)
    End Function
    '========提取范围=============
    Private Function GetString(ByVal sstrPattern As String, ByVal sstrMother As String) As String
        Dim rtString As String
        rtString = ""
        Dim objMatch As Match = Regex.Match(sstrMother, sstrPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If objMatch.Success Then
            rtString = objMatch.Groups("sReturn").Value.ToString
        End If
        Return (rtString)

    End Function


#End Region

    '--------------------------------------

    Public Sub New()
        Init()
    End Sub

    Public Sub Login()

        ' Port 110 is fixed and the session is plain text; the server greeting must be read before
        ' any command is sent.
        qqTcpClient.Connect(m_PopServer, 110)
        '获得stream,连接第一步
        qqNetworkStream = qqTcpClient.GetStream()

        PopReply = GetResponse()
        ReplyCode = Left(PopReply, 3)
        ' Each step stops at the first reply that is not +OK, so after a rejected USER the
        ' password is never sent.
        If ReplyCode <> "+OK" Then
            m_IsOk = False
            m_ErrMsg = PopReply
            Exit Sub
        End If


        strCommand = "USER " & m_PopUser & vbNewLine
        SendText(strCommand)
        PopReply = GetResponse()

        ReplyCode = Left(PopReply, 3)
        If ReplyCode <> "+OK" Then
            m_IsOk = False
            m_ErrMsg = PopReply
            Exit Sub
        End If

        strCommand = "PASS " & m_PopPass & vbNewLine
        SendText(strCommand)
        PopReply = GetResponse()

        ReplyCode = Left(PopReply, 3)
        If ReplyCode <> "+OK" Then
            m_IsOk = False
            m_ErrMsg = PopReply
            Exit Sub
        End If

    End Sub


    Public Sub GetStat()
        strCommand = "STAT" & vbNewLine
        SendText(strCommand)
        PopReply = GetResponse()

        ReplyCode = Left(PopReply, 3)
        If ReplyCode <> "+OK" Then
            m_IsOk = False
            m_ErrMsg = PopReply
            Exit Sub
        End If
        ' A reply such as "+OK 3 1200" gives "3": the lazy capture runs from the first whitespace
        ' to the next one, and the total size after it is ignored.
        Dim strPattern As String = "\+OK\s(?<sReturn>.*?)\s"
        Dim tmpStr As String = GetLineString(strPattern, PopReply)

        ' A count that is not numeric leaves m_MaxMsgNr unchanged, which is 0 on a fresh object,
        ' so a caller looping from 1 to MaxMsgNr runs zero times.
        If IsNumeric(tmpStr) Then
            m_MaxMsgNr = tmpStr
        End If

    End Sub

    Public Function PraseMsg(ByVal MsgId As Integer) As MailMessage

        ' With On Error Resume Next a runtime error, such as an out-of-range Substring, skips only
        ' that statement, so a malformed message still yields a MailMessage holding whatever
        ' fields were filled.
        On Error Resume Next

        Dim ArrAttachment As New ArrayList
        Dim objMail As New MailMessage()
        objMail.isEmpty = True

        strCommand = "RETR " & MsgId & vbNewLine
        SendText(strCommand)

        PopReply = ""
        PopReply = GetResponse(True)

        ReplyCode = Left(PopReply, 3)
        If ReplyCode <> "+OK" Then
            m_IsOk = False
            m_ErrMsg = PopReply
            ' Exit Function leaves the return value at Nothing, so callers get Nothing rather than
            ' an empty MailMessage when RETR fails.
            Exit Function
        End If


        '开始+OK完成

        Dim tmpStr As String = PopReply
        '将最后的-CRLF.CRLF删掉。
        Dim strPattern As String = "\r\n\.\r\n"


        tmpStr = Regex.Replace(tmpStr, strPattern, "")


        Dim sHeader As String
        Dim sContent As String

        Dim sTo As String
        Dim sFrom As String
        Dim sCc As String
        Dim sSubject As String
        Dim sContentType As String
        Dim sBoundary As String
        Dim sTextBody As String
        Dim sHtmlBody As String

        ' The header is the text after the +OK status line, up to the first blank line. It keeps
        ' the line break of its last line, so that line is read like the others.
        strPattern = "\+OK.*?\r\n(?<sReturn>.*?\r\n)\r\n"
        sHeader = GetString(strPattern, tmpStr)
        ' raw keeps the whole reply, including the +OK status line, with the terminator removed;
        ' it becomes RawContent.
        Dim raw As String = tmpStr
        ' IndexOf gives -1 when there is no blank line, so the content then starts at index 3 of
        ' the reply instead of raising an error.
        sContent = tmpStr.Substring(tmpStr.IndexOf(vbCrLf & vbCrLf) + 4)


        ''开始解Header
        ' Each name is anchored at a line start, so Delivered-To, Reply-To or a DKIM-Signature
        ' field list (h=from:to:...) above the header is not taken for it.
        sTo = GetLineString("(?m)^To\s*\:\s*(?<sReturn>.*)\r\n", sHeader).Trim
        sFrom = GetLineString("(?m)^From\s*\:\s*(?<sReturn>.*)\r\n", sHeader).Trim
        sCc = GetLineString("(?m)^Cc\s*\:\s*(?<sReturn>.*)\r\n", sHeader).Trim
        sSubject = GetLineString("(?m)^Subject\s*\:\s*(?<sReturn>.*)\r\n", sHeader).Trim
        ' The capture stops at the first semicolon or line break, so "text/html; charset=utf-8"
        ' yields "text/html" and all parameters are dropped.
        sContentType = GetLineString("(?m)^Content-Type\s*\:\s*(?<sReturn>.*?)[\;\r\n]", sHeader).Trim
        If sContentType = "" Then sContentType = "text/plain"

        '如果是text/html的话，将直接将内容截取，去掉头信息就是正文
        If sContentType.ToLower.IndexOf("html") <> -1 And sContentType.ToLower.IndexOf("text") <> -1 Then
            sHtmlBody = sContent
        ElseIf sContentType.ToLower.IndexOf("text") <> -1 Then
            sTextBody = sContent

        ElseIf sContentType.ToLower.IndexOf("multipart") <> -1 Then
            '---------------------------------------------
            Dim sBoundaryPattern As String = "boundary\s*=\s*(""(?<sReturn>\S.*?)""|'(?<sReturn>\S.*?)'|(?<sReturn>[^\s\;]+))"
            sBoundary = GetLineString(sBoundaryPattern, sHeader)

            Dim sTBoundary As String
            Dim sTHeader As String
            Dim sTBody As String
            Dim sTContentType As String

            Dim nStartPos As Integer
            Dim nEndPos As Integer
            Dim nLoop As Integer
            ' Starting at -2 makes the first loop test search from index 0.
            nLoop = -2
            Dim strSearch As String
            strSearch = "--" & sBoundary

            '开始Loop得到每一段
            nEndPos = 0
            nStartPos = 0

            ' Each pass takes the text between one delimiter and the next. With boundary b and
            ' content "--b CRLF A CRLF --b CRLF B CRLF --b--", delimiters sit at 0, 8 and 16. Pass
            ' one slices 0 to 8 and pass two slices 8 to 16. The third test searches from 18,
            ' finds no further --b and ends the loop, so the closing delimiter opens no part.
            Do While (sContent.IndexOf(strSearch, nLoop + 2) <> -1)

                If nLoop < 0 Then
                    nLoop = 0
                End If
                nStartPos = sContent.IndexOf(strSearch, nLoop)
                ' Searching from nStartPos + 2 steps past the leading dashes, so the same
                ' delimiter is not found again.
                nEndPos = sContent.IndexOf(strSearch, nStartPos + 2)
                ' A truncated message has no delimiter after its last one, so there is no part left.
                If nEndPos = -1 Then Exit Do
                nLoop = nEndPos

                ' The slice starts at nStartPos + sBoundary.Length, two characters before the end
                ' of the delimiter. In the example above it reads "-b CRLF A CRLF", so its first
                ' line holds the delimiter's tail; the part-header patterns below have no anchor
                ' and still find their fields.
                sTBoundary = sContent.Substring(nStartPos + sBoundary.Length, nEndPos - nStartPos - sBoundary.Length)

                'sTHeader sTBody 这样，这要重复以上动作
                sTHeader = GetString("(?<sReturn>.*?\r\n)\r\n", sTBoundary)
                sTBody = sTBoundary.Substring(sTBoundary.IndexOf(vbCrLf & vbCrLf) + 4)
                'Content_Type
                If sTHeader = "" Then
                    sTContentType = "text/plain"
                Else
                    ' Unlike the top-level lookups this pattern has no line anchor, so it takes
                    ' the first Content-Type text anywhere in the part header.
                    sTContentType = GetLineString("Content-Type\s*\:\s*(?<sReturn>.*?)[\;\r\n]", sTHeader).Trim
                End If

                ' Each matching part overwrites the body set by an earlier one, so with several
                ' text parts the last HTML part and the last other text part win.
                If sTContentType.ToLower.IndexOf("html") <> -1 And sTContentType.ToLower.IndexOf("text") <> -1 Then
                    '这是正文
                    sHtmlBody = sTBody
                ElseIf (sTContentType.ToLower.IndexOf("text") <> -1) Then
                    sTextBody = sTBody
                ElseIf sTContentType.ToLower.IndexOf("multipart") <> -1 Then
                    '有可能还有子循环
                    Dim psBoundaryPattern As String = "boundary\s*=\s*(""(?<sReturn>\S.*?)""|'(?<sReturn>\S.*?)'|(?<sReturn>[^\s\;]+))"
                    Dim sPBoundary As String
                    ' A nested multipart is split with its own boundary, taken from the part
                    ' header, using the same slicing as the outer loop. A multipart found at this
                    ' second level matches none of the branches below and is dropped.
                    sPBoundary = GetLineString(psBoundaryPattern, sTHeader)

                    Dim sTSBoundary As String
                    Dim sTSHeader As String
                    Dim sTSBody As String
                    Dim sTSContentType As String
                    Dim nSStartPos As Integer
                    Dim nSEndPos As Integer
                    Dim nSLoop As Integer

                    Dim sSSearch As String

                    nSLoop = -2
                    sSSearch = "--" & sPBoundary

                    '开始Loop得到每一段
                    nSEndPos = 0
                    nSStartPos = 0

                    Do While (sTBody.IndexOf(sSSearch, nSLoop + 2) <> -1)

                        If nSLoop < 0 Then nSLoop = 0

                        nSStartPos = sTBody.IndexOf(sSSearch, nSLoop)
                        nSEndPos = sTBody.IndexOf(sSSearch, nSStartPos + 2)
                        If nSEndPos = -1 Then Exit Do
                        nSLoop = nSEndPos

                        sTSBoundary = sTBody.Substring(nSStartPos + sPBoundary.Length, nSEndPos - nSStartPos - sPBoundary.Length)


                        sTSHeader = GetString("(?<sReturn>.*?\r\n)\r\n", sTSBoundary)
                        sTSBody = sTSBoundary.Substring(sTSBoundary.IndexOf(vbCrLf & vbCrLf) + 4)
                        'Content_Type

                        If sTSHeader = "" Then
                            sTSContentType = "text/plain"
                        Else
                            sTSContentType = GetLineString("Content-Type\s*\:\s*(?<sReturn>.*?)[\;\r\n]", sTSHeader).Trim
                        End If


                        If sTSContentType.ToLower.IndexOf("html") <> -1 And sTSContentType.ToLower.IndexOf("text") <> -1 Then
                            '这是正文
                            sHtmlBody = sTSBody
                        ElseIf (sTSContentType.ToLower.IndexOf("text") <> -1) Then
                            sTextBody = sTSBody
                        ElseIf sTSContentType.ToLower.IndexOf("image") <> -1 Or sTSContentType.ToLower.IndexOf("audio") <> -1 Or sTSContentType.ToLower.IndexOf("video") <> -1 Or sTSContentType.ToLower.IndexOf("application") <> -1 Then
                            objMail.HasAttachment = True
                            Dim sTSFileName As String
                            ' filename= is preferred and name= is only a fallback; the name
                            ' pattern would also match inside filename=. Both accept quoted or
                            ' bare values.
                            sTSFileName = GetLineString("filename\s*\=\s*(""(?<sReturn>\S.*?)""|'(?<sReturn>\S.*?)'|(?<sReturn>[^\;\r\n]+))", sTSHeader).Trim
                            If sTSFileName = "" Then
                                sTSFileName = GetLineString("name\s*\=\s*(""(?<sReturn>\S.*?)""|'(?<sReturn>\S.*?)'|(?<sReturn>[^\;\r\n]+))", sTSHeader).Trim
                            End If

                            Dim sTsFileString As String
                            sTsFileString = sTSBody
                            ' Line breaks are stripped so the encoded body becomes one string; the
                            ' content is stored as it came and is not decoded here.
                            sTsFileString = Regex.Replace(sTsFileString, "\r\n", "")

                            Dim objAttachment As New Attachment
                            objAttachment.FileName = sTSFileName
                            objAttachment.FileString = sTsFileString

                            ArrAttachment.Add(objAttachment)


                        End If

                    Loop
                    '------------------------------

                ElseIf sTContentType.ToLower.IndexOf("image") <> -1 Or sTContentType.ToLower.IndexOf("audio") <> -1 Or sTContentType.ToLower.IndexOf("video") <> -1 Or sTContentType.ToLower.IndexOf("application") <> -1 Then
                    ' A part that is itself an attachment is handled the same way as an attachment
                    ' inside a nested multipart.
                    objMail.HasAttachment = True
                    Dim sTFileName As String
                    sTFileName = GetLineString("filename\s*\=\s*(""(?<sReturn>\S.*?)""|'(?<sReturn>\S.*?)'|(?<sReturn>[^\;\r\n]+))", sTHeader).Trim
                    If sTFileName = "" Then
                        sTFileName = GetLineString("name\s*\=\s*(""(?<sReturn>\S.*?)""|'(?<sReturn>\S.*?)'|(?<sReturn>[^\;\r\n]+))", sTHeader).Trim
                    End If
                    Dim sTFileString As String
                    sTFileString = sTBody
                    sTFileString = Regex.Replace(sTFileString, "\r\n", "")
                    Dim objAttachment As New Attachment
                    objAttachment.FileName = sTFileName
                    objAttachment.FileString = sTFileString
                    ArrAttachment.Add(objAttachment)
                End If
            Loop

        ElseIf sContentType.ToLower.IndexOf("image") <> -1 Or sContentType.ToLower.IndexOf("audio") <> -1 Or sContentType.ToLower.IndexOf("video") <> -1 Or sContentType.ToLower.IndexOf("application") <> -1 Then
            ' A message whose whole content is a single non-text, non-multipart type becomes one
            ' attachment, named from the top-level header.
            objMail.HasAttachment = True
            Dim sFileName As String
            sFileName = GetLineString("filename\s*\=\s*(""(?<sReturn>\S.*?)""|'(?<sReturn>\S.*?)'|(?<sReturn>[^\;\r\n]+))", sHeader).Trim

            If sFileName = "" Then
                sFileName = GetLineString("name\s*\=\s*(""(?<sReturn>\S.*?)""|'(?<sReturn>\S.*?)'|(?<sReturn>[^\;\r\n]+))", sHeader).Trim
            End If
            Dim sFileString As String
            sFileString = sContent
            sFileString = Regex.Replace(sFileString, "\r\n", "")
            Dim objAttachment As New Attachment
            objAttachment.FileName = sFileName
            objAttachment.FileString = sFileString
            ArrAttachment.Add(objAttachment)
        End If

        ' Reached even after skipped errors, so isEmpty is False whenever RETR succeeded.
        objMail.isEmpty = False
        objMail.To = sTo
        objMail.From = sFrom
        objMail.Cc = sCc
        objMail.HtmlBody = sHtmlBody
        objMail.TextBody = sTextBody
        objMail.Subject = sSubject
        objMail.RawContent = raw
        If objMail.HasAttachment Then
            ' AttachmentList stays Nothing for messages without attachments, so callers check
            ' HasAttachment before using it.
            objMail.AttachmentList = ArrAttachment
        End If

        Return (objMail)

    End Function

    Public Sub Del(ByVal sMsgId As Integer)
        ' DELE only marks the message; a POP3 server removes marked messages when the session ends
        ' with QUIT, so logout must follow.
        SendText("DELE " & sMsgId & vbNewLine)

        PopReply = ""
        PopReply = GetResponse()

        ReplyCode = Left(PopReply, 3)
        If ReplyCode <> "+OK" Then
            m_IsOk = False
            m_ErrMsg = PopReply
            Exit Sub
        End If

    End Sub

    '退出连接
    Public Sub logout()

        ' The QUIT reply is read and discarded, and IsOk is not changed here.
        SendText("QUIT" & vbNewLine)
        GetResponse()
    End Sub

End Class

''' <summary>
''' Carries one parsed message. isEmpty starts True and PraseMsg clears it once a message has been
''' retrieved.
''' </summary>
Public Class MailMessage

    Private m_isEmpty As Boolean
    Private m_To As String
    Private m_From As String
    Private m_Cc As String
    Private m_Subject As String

    Private m_TextBody As String
    Private m_HtmlBody As String

    Private m_HasAttachment As Boolean

    Private m_Date As String
    Private m_RawContent As String

    Private m_AttachmentList As System.Collections.ArrayList


    Public Property isEmpty() As Boolean
        Get
            Return (m_isEmpty)
        End Get
        Set(ByVal Value As Boolean)
            m_isEmpty = Value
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

    Public Property From() As String
        Get
            Return (m_From)
        End Get
        Set(ByVal Value As String)
            m_From = Value
        End Set
    End Property

    Public Property Cc() As String
        Get
            Return (m_Cc)
        End Get
        Set(ByVal Value As String)
            m_Cc = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return (m_Subject)
        End Get
        Set(ByVal Value As String)
            m_Subject = Value
        End Set
    End Property

    ''' <summary>
    ''' When no HTML body was set, this falls back to the text body with each CRLF turned into
    ''' &lt;br&gt;. In VB a string that is Nothing compares equal to "", so unset fields count as
    ''' empty.
    ''' </summary>
    Public Property HtmlBody() As String
        Get
            Dim tmpStr As String
            tmpStr = ""
            If m_HtmlBody <> "" Then
                tmpStr = m_HtmlBody
            ElseIf m_TextBody <> "" Then
                tmpStr = Regex.Replace(m_TextBody, "\r\n", "<br>")
            End If

            Return (tmpStr)
        End Get
        Set(ByVal Value As String)
            m_HtmlBody = Value
        End Set

    End Property

    ''' <summary>
    ''' When no text body was set, this returns the plain text that RemoveTag produces from the HTML
    ''' body, and that conversion runs again on every read.
    ''' </summary>
    Public Property TextBody() As String
        Get
            Dim tmpStr As String
            tmpStr = ""
            If m_TextBody <> "" Then
                tmpStr = m_TextBody
            ElseIf m_HtmlBody <> "" Then
                Dim objRe As New RemoveTag
                objRe.HtmlBody = m_HtmlBody
                tmpStr = objRe.ReturnText
            End If


            Return (tmpStr)
        End Get
        Set(ByVal Value As String)
            m_TextBody = Value
        End Set
    End Property
    Public Property RawContent() As String
        Get
            Return (m_RawContent)
        End Get
        Set(ByVal Value As String)
            m_RawContent = Value
        End Set
    End Property

    Public Property HasAttachment() As Boolean
        Get
            Return (m_HasAttachment)
        End Get
        Set(ByVal Value As Boolean)
            m_HasAttachment = Value
        End Set
    End Property

    Public Property AttachmentList() As System.Collections.ArrayList
        Get
            Return (m_AttachmentList)
        End Get
        Set(ByVal Value As System.Collections.ArrayList)
            m_AttachmentList = Value
        End Set
    End Property


    Public Sub New()
        m_isEmpty = True
    End Sub

End Class
