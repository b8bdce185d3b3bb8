' Tests an SMTP server and its credentials over a plain conversation on port 25, without sending a
' message. CheckLogin runs the steps in order. TcpConnect reads the greeting and sends EHLO,
' falling back to HELO, and AuthLogin runs AUTH LOGIN when both user and password are set.
' AddAddress then sends MAIL FROM and RCPT TO, and Disconnect sends QUIT and closes. Each step
' reports failure by setting isOk to False and ErrDes to the reply or a message, and CheckLogin
' stops after the first failed step.
Imports System.Net.Sockets
Public Class CheckSmtp
    Private m_Server As String
    Private m_SmtpUser As String
    Private m_SmtpPass As String
    ''' <summary>
    ''' Set True only in Init; the steps only ever set it False, so a failure stays visible after
    ''' later calls.
    ''' </summary>
    Private m_isOk As Boolean

    Private m_ErrDes As String
    ''' <summary>
    ''' Created once in Init and closed by Disconnect.
    ''' </summary>
    Private qqTcpClient As TcpClient
    ''' <summary>
    ''' Set by TcpConnect; SendText and both readers use it, so TcpConnect must run before any other
    ''' step.
    ''' </summary>
    Private qqNetworkStream As NetworkStream
    Private SmtpReply As String
    Private SmtpReplyCode As String
    ''' <summary>
    ''' Seconds a reader waits for the first data of a reply; defaults to 60.
    ''' </summary>
    Private m_TimeOut As Integer


    Public Sub New()
        Init()
    End Sub

    Public Property TimeOut() As Integer
        Get
            Return m_TimeOut
        End Get
        Set(ByVal Value As Integer)
            m_TimeOut = Value
        End Set
    End Property

    Public Property Server() As String
        Get
            Return m_Server
        End Get
        Set(ByVal Value As String)
            m_Server = Value
        End Set
    End Property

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
            Return m_ErrDes
        End Get
        Set(ByVal Value As String)
            m_ErrDes = Value
        End Set
    End Property


    Private Sub Init()
        m_Server = ""
        m_SmtpUser = ""
        m_SmtpPass = ""
        SmtpReply = ""
        SmtpReplyCode = ""
        m_TimeOut = 60
        m_isOk = True
        m_ErrDes = ""
        qqTcpClient = New TcpClient
    End Sub

    Private Sub SendText(ByVal strMsg As String)
        ' Commands go out as ASCII, and characters outside it become question marks.
        Dim byteData As Byte() = System.Text.Encoding.ASCII.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(byteData, 0, byteData.Length)
    End Sub

    Private Function ToBase64(ByRef pstrText As String) As String
        Dim aEncoding As New System.Text.ASCIIEncoding
        Return Convert.ToBase64String(aEncoding.GetBytes(pstrText))
    End Function

    Public Sub TcpConnect()
        Dim sLocalDomainName As String

        ' The port is fixed at 25; a refused or unknown server throws SocketException here instead
        ' of setting isOk.
        qqTcpClient.Connect(m_Server, 25)
        qqNetworkStream = qqTcpClient.GetStream()

        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 3)

        ' 220 is the greeting of a server ready for commands; any other reply, TIMEOUT! included,
        ' ends the check.
        If SmtpReplyCode <> "220" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If

        ' The EHLO argument is the domain name of the current Windows user.
        sLocalDomainName = Environment.UserDomainName
        SendText("EHLO " & sLocalDomainName & vbCrLf)
        SmtpReplyCode = GetResponseCode()
        ' 250, 251 and 252 all count as success; otherwise HELO is tried once, and on failure its
        ' full reply becomes ErrDes.
        If SmtpReplyCode <> "250" And SmtpReplyCode <> "251" And SmtpReplyCode <> "252" Then
            SendText("HELO" & vbCrLf)
            SmtpReply = GetResponse()

            SmtpReplyCode = Left(SmtpReply, 3)
            If SmtpReplyCode <> "250" And SmtpReplyCode <> "251" And SmtpReplyCode <> "252" Then
                m_isOk = False
                ErrDes = SmtpReply

                Exit Sub
            End If
        End If
    End Sub

    Private Sub AuthLogin()
        ' Without both a user name and a password no authentication is tried, and the step counts
        ' as passed.
        If m_SmtpUser <> "" And m_SmtpPass <> "" Then
            SendText("AUTH LOGIN" & vbCrLf)

            ' The server must answer AUTH LOGIN and the user name with 334 and a good password
            ' with 235; user and password each go as Base64 of their ASCII bytes.
            If GetResponseCode() <> "334" Then
                m_isOk = False
                m_ErrDes = "Auth command failed"

                Exit Sub
            End If

            SendText(ToBase64(m_SmtpUser) & vbCrLf)
            If GetResponseCode() <> "334" Then
                m_isOk = False
                m_ErrDes = "User name invalide"

                Exit Sub
            End If

            SendText(ToBase64(m_SmtpPass) & vbCrLf)
            If GetResponseCode() <> "235" Then
                m_isOk = False
                m_ErrDes = "Login failed"

                Exit Sub
            End If
        End If
    End Sub

    Public Sub Disconnect()
        SendText("QUIT" & vbCrLf)
        ' The reply to QUIT is read and dropped, and the connection is closed.
        GetResponseCode()
        qqTcpClient.Close()

    End Sub

    ''' <summary>
    ''' Returns the first three characters of a complete reply, or TIMEOUT! when no data arrives in
    ''' time; TIMEOUT! never equals a numeric code, so callers treat it as a failure.
    ''' </summary>
    Private Function GetResponseCode() As String
        Dim Result As String
        Dim Data As Byte()

        Dim intTimeBegin As Double = Now.TimeOfDay.TotalSeconds
        Dim intTimeEnd As Double

        ' VB array bounds are inclusive, so the buffer has ReceiveBufferSize + 1 bytes, and Read
        ' fills at most ReceiveBufferSize.
        Data = New Byte(qqTcpClient.ReceiveBufferSize) {}
        ' Polls without pausing until data arrives or TimeOut seconds pass, measured against the
        ' time of day.
        While qqNetworkStream.DataAvailable = False
            intTimeEnd = Now.TimeOfDay.TotalSeconds - intTimeBegin

            If intTimeEnd > m_TimeOut Then
                Result = "TIMEOUT!"

                Return Result
            End If
        End While

        If qqNetworkStream.DataAvailable Then
            ' A Read takes only what has arrived so far, so a reply that comes in several packets
            ' is read on until its last line (the code followed by a space).
            Dim Count As Integer = qqNetworkStream.Read(Data, 0, qqTcpClient.ReceiveBufferSize)
            Result = System.Text.Encoding.ASCII.GetString(Data, 0, Count)
            ' A 250- continuation line as the last line does not match, so GetResponse reads on:
            ' 250-SIZE followed later by 250 OK completes the reply.
            If Not System.Text.RegularExpressions.Regex.IsMatch(Result, "(^|\n)\d{3}( [^\n]*)?\r\n$") Then Result = Result & GetResponse()
        Else
            Result = "TIMEOUT!"
            Return Result
        End If

        Result = Left(Result, 3)
        GetResponseCode = Result
    End Function

    ''' <summary>
    ''' Waits and reads like GetResponseCode but returns the whole reply text; a follow-up read that
    ''' times out appends TIMEOUT! to the text already read.
    ''' </summary>
    Private Function GetResponse() As String
        Dim Result As String
        Dim Data As Byte()

        Dim intTimeBegin As Double = Now.TimeOfDay.TotalSeconds
        Dim intTimeEnd As Double

        Data = New Byte(qqTcpClient.ReceiveBufferSize) {}
        While qqNetworkStream.DataAvailable = False
            intTimeEnd = Now.TimeOfDay.TotalSeconds - intTimeBegin

            If intTimeEnd > m_TimeOut Then
                Result = "TIMEOUT!"

                Return Result
            End If
        End While

        If qqNetworkStream.DataAvailable Then
            Dim Count As Integer = qqNetworkStream.Read(Data, 0, qqTcpClient.ReceiveBufferSize)
            Result = System.Text.Encoding.ASCII.GetString(Data, 0, Count)
            If Not System.Text.RegularExpressions.Regex.IsMatch(Result, "(^|\n)\d{3}( [^\n]*)?\r\n$") Then Result = Result & GetResponse()
        Else
            Result = "TIMEOUT!"
        End If

        GetResponse = Result
    End Function

#Region "检查是否可以登陆"


    ''' <summary>
    ''' Uses a fixed sender address; every failed step still ends in Disconnect, so QUIT is sent and
    ''' the socket closed.
    ''' </summary>
    Public Sub CheckLogin()

        TcpConnect()
        If Not m_isOk Then
            Call Disconnect()
            Exit Sub
        End If

        AuthLogin()
        If Not m_isOk Then
            Call Disconnect()
            Exit Sub
        End If

        AddAddress("info@company.example")
        Call Disconnect()


    End Sub
    ''' <summary>
    ''' Same sequence, with sEmailAddress as the MAIL FROM sender.
    ''' </summary>
    Public Sub CheckLogin(ByVal sEmailAddress As String)

        TcpConnect()
        If Not m_isOk Then
            Call Disconnect()
            Exit Sub
        End If

        AuthLogin()
        If Not m_isOk Then
            Call Disconnect()
            Exit Sub
        End If

        AddAddress(sEmailAddress)
        Call Disconnect()


    End Sub

    ''' <summary>
    ''' Sends MAIL FROM for soFrom, then RCPT TO for a fixed recipient, stopping at the first reply
    ''' that does not start with 25.
    ''' </summary>
    Private Sub AddAddress(ByVal soFrom As String)

        Dim strCmd As String

        'Mail From Command        
        Dim sFrom As String = soFrom
        ' A bare address gets angle brackets, so user@host becomes <user@host>; a value that
        ' already holds > is sent as given.
        If sFrom.IndexOf(">") = -1 Then
            sFrom = "<" + sFrom + ">"
        End If


        strCmd = "MAIL FROM:" & sFrom & vbCrLf
        SendText(strCmd)
        SmtpReply = GetResponse()
        ' Only two characters are compared, so any 25x reply, such as 250 or 251, passes.
        SmtpReplyCode = Left(SmtpReply, 2)

        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = SmtpReply

            Exit Sub
        End If

        strCmd = "RCPT TO:<info@company.example>" & vbCrLf

        SendText(strCmd)
        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 2)

        If SmtpReplyCode <> "25" Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Exit Sub
        End If


    End Sub
#End Region
End Class
