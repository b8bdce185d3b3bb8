Imports System.Net.Sockets

Public Class CheckSmtp

    '/// Member Variables
    Private m_Server As String
    Private m_SmtpUser As String
    Private m_SmtpPass As String
    Private m_isOk As Boolean
    Private m_ErrDes As String
    Private qqTcpClient As TcpClient
    Private qqNetworkStream As NetworkStream
    Private SmtpReply As String
    Private SmtpReplyCode As String
    Private m_TimeOut As Integer

    Public Sub New()
        Call Init()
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
        m_TimeOut = 30
        m_isOk = True
        m_ErrDes = ""
        qqTcpClient = New TcpClient
    End Sub

    Private Sub SendText(ByVal strMsg As String)
        Dim byteSMTPMessage As Byte()
        byteSMTPMessage = System.Text.Encoding.ASCII.GetBytes(strMsg.ToCharArray())
        qqNetworkStream.Write(byteSMTPMessage, 0, byteSMTPMessage.Length)
    End Sub

    Private Function ToBase64(ByRef pstrText As String) As String
        Dim objEncoder As New System.Text.ASCIIEncoding
        Dim receiveByte() As Byte = objEncoder.GetBytes(pstrText)
        Return Convert.ToBase64String(receiveByte)
    End Function

    Public Sub TcpConnect()
        qqTcpClient.Connect(m_Server, 25)
        qqNetworkStream = qqTcpClient.GetStream()
        SmtpReply = Me.GetResponse()
        SmtpReplyCode = Microsoft.VisualBasic.Left(SmtpReply, 3)
        ' Did response returned from TcpConnect method contain 220?
        If StrComp(SmtpReplyCode, "220") <> 0 Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Return
        End If

        Dim smtpHost As String = Replace(System.Environment.MachineName, " ", "")
        SendText("EHLO " & smtpHost & vbCrLf)
        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 2)
        ' Did response to EHLO command contain code "250"
        If StrComp(SmtpReplyCode, "25") <> 0 Then
            ' try HELO
            SendText("HELO" & vbCrLf)
            SmtpReply = GetResponse()
            SmtpReplyCode = Left(SmtpReply, 2)
            ' Did response HELO command contain code "250"
            If StrComp(SmtpReplyCode, "25") <> 0 Then
                m_isOk = False
                ErrDes = "HELO command: " & SmtpReply
                Return
            End If
        End If
    End Sub

    Private Sub AuthLogin()
        If Not StrComp(m_SmtpUser, "") = 0 And Not StrComp(m_SmtpPass, "") = 0 Then
            SendText("AUTH LOGIN" & vbCrLf)
            If StrComp(GetResponseCode(), "334") <> 0 Then
                m_isOk = False
                m_ErrDes = "Auth command failed"
                Return
            End If

            SendText(Me.ToBase64(m_SmtpUser) & vbCrLf)
            If StrComp(GetResponseCode(), "334") <> 0 Then
                m_isOk = False
                m_ErrDes = "User name invalide"
                Return
            End If

            SendText(Me.ToBase64(m_SmtpPass) & vbCrLf)
            If StrComp(GetResponseCode(), "235") <> 0 Then
                m_isOk = False
                m_ErrDes = "Login failed"
                Return
            End If
        End If
    End Sub

    Public Sub Disconnect()
        SendText("QUIT" + vbCrLf)
        GetResponseCode()
    End Sub

    Private Function GetResponseCode() As String
        Dim iNow, iElapsed As Double
        iNow = Now.TimeOfDay.TotalSeconds
        Dim byteData(qqTcpClient.ReceiveBufferSize) As [Byte]
        While Not qqNetworkStream.DataAvailable
            iElapsed = Now.TimeOfDay.TotalSeconds - iNow
            If iElapsed > m_TimeOut Then
                Return "TIMEOUT!"
            End If
        End While
        If qqNetworkStream.DataAvailable Then
            qqNetworkStream.Read(byteData, 0, qqTcpClient.ReceiveBufferSize)
            Dim strMessage As String = ""
            strMessage = System.Text.Encoding.ASCII.GetString(byteData)
            GetResponseCode = Microsoft.VisualBasic.Left(strMessage, 3)
        Else
            Return "TIMEOUT!"
        End If
    End Function

    Private Function GetResponse() As String
        Dim iNow, iElapsed As Double
        iNow = Now.TimeOfDay.TotalSeconds
        Dim byteData(qqTcpClient.ReceiveBufferSize) As [Byte]
        While Not qqNetworkStream.DataAvailable
            iElapsed = Now.TimeOfDay.TotalSeconds - iNow
            If iElapsed > m_TimeOut Then
                Return "TIMEOUT!"
            End If
        End While
        If qqNetworkStream.DataAvailable Then
            qqNetworkStream.Read(byteData, 0, qqTcpClient.ReceiveBufferSize)
            GetResponse = System.Text.Encoding.ASCII.GetString(byteData)
        Else
            Return "TIMEOUT!"
        End If
    End Function

    Public Sub CheckLogin()
        ' 1. TcpConnect ---------------------------------------------------------
        Me.TcpConnect()
        If Not m_isOk Then
            Me.Disconnect()
            Return
        End If

        ' 2. AuthLogin ----------------------------------------------------------
        Me.AuthLogin()
        If Not m_isOk Then
            Me.Disconnect()
            Return
        End If

        AddAddress("probe@verify.example")
        Me.Disconnect()
    End Sub

    Public Sub CheckLogin(ByVal sEmailAddress As String)
        ' 1. TcpConnect ---------------------------------------------------------
        Me.TcpConnect()
        If Not m_isOk Then
            Me.Disconnect()
            Return
        End If

        ' 2. AuthLogin ----------------------------------------------------------
        Me.AuthLogin()
        If Not m_isOk Then
            Me.Disconnect()
            Return
        End If

        AddAddress(sEmailAddress)
        Me.Disconnect()
    End Sub

    Private Sub AddAddress(ByVal soFrom As String)
        Dim qqFrom As String
        qqFrom = Replace(Replace(soFrom, vbCr, ""), vbLf, "")
        If qqFrom.IndexOf(">") = -1 Then
            qqFrom = "<" & qqFrom & ">"
        End If

        Dim strTmp As String = "MAIL FROM:" & qqFrom & vbCrLf
        Me.SendText(strTmp)
        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 2)
        ' Did response contain code "250"
        If StrComp(SmtpReplyCode, "25") <> 0 Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Return
        End If

        strTmp = "RCPT TO:" & "<probe@verify.example>" & vbCrLf
        SendText(strTmp)
        SmtpReply = GetResponse()
        SmtpReplyCode = Left(SmtpReply, 2)
        ' Did response contain code "250"
        If StrComp(SmtpReplyCode, "25") <> 0 Then
            m_isOk = False
            m_ErrDes = SmtpReply
            Return
        End If
    End Sub

End Class
