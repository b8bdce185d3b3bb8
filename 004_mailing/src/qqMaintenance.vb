' Runs periodic maintenance. DoTask calls three steps in a fixed order, and an exception escaping
' one of them skips the rest and is written to the log. The first step runs stored procedures. The
' second reads the bounce mailbox over POP3 and records bounced addresses. The third reads each
' group's unsubscription mailbox, records each sender and may send a reply. Both mailbox steps
' call qqPop in the order Login, GetStat, then PraseMsg and Del per message, then logout, deleting
' each message they process.
Imports System
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports qqMail

Public Class qqMaintenance

    Public Sub New()
    End Sub

    Public Sub DoTask()
        Try
            DatabaseMaintenance()
            CheckBounced()
            CheckEmailUnSub()
        Catch e As Exception
            Dim objLog As New qqLog
            objLog.AddLog(e.Message)
        End Try
    End Sub

    Private Sub DatabaseMaintenance()

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_ScheduleCheck")
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SendingAbort")
        ' Proc_Maintenance runs only on Sunday from 2:00 to 2:19 local time, so DoTask must be
        ' called at least once every 20 minutes to hit that window; two calls inside the window
        ' run it twice.
        If Now.DayOfWeek() = DayOfWeek.Sunday And Now.Hour() = 2 And Now.Minute() < 20 Then
            SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_Maintenance")
        End If

    End Sub

    Private Sub CheckBounced()

        Dim AutoBounced As Boolean = False
        Dim cnReader As SqlDataReader
        Dim PopServer As String
        Dim PopUser As String
        Dim PopPass As String

        Dim strSql As String = "SELECT AutoBounced, PopServer, PopUser, PopPass FROM enumSetting"
        cnReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql)
        ' Only the last row's values survive the loop; with no rows AutoBounced stays False and no
        ' mailbox is checked.
        While cnReader.Read
            AutoBounced = cnReader("AutoBounced")
            PopServer = DeNullString(cnReader("PopServer"))
            PopUser = DeNullString(cnReader("PopUser"))
            PopPass = DeNullString(cnReader("PopPass"))
        End While

        cnReader.Close()

        If AutoBounced Then
            '检查
            If PopServer = "" Or PopUser = "" Or PopPass = "" Then Exit Sub

            Dim objPop As New qqPop
            objPop.PopServer = PopServer
            objPop.PopUser = PopUser
            objPop.PopPass = PopPass

            Try

                objPop.Login()
                objPop.GetStat()

                Dim nCount As Integer = objPop.MaxMsgNr

                Dim I As Integer
                For I = 1 To nCount
                    Dim NewMail = New MailMessage
                    ' When RETR fails PraseMsg returns Nothing. Reading NewMail.To then throws,
                    ' and the Catch below ends the pass without deleting the remaining messages or
                    ' calling logout.
                    NewMail = objPop.PraseMsg(I)
                    Dim strMailTo As String = NewMail.To.Trim
                    Dim nEmailId As Integer
                    If strMailTo.ToLower.StartsWith("news") Then
                        '新闻
                        Dim strPattern As String = "news.*?e\-(?<strEmailId>\d*)\@"
                        Dim objMatch As Match = Regex.Match(strMailTo, strPattern, RegexOptions.IgnoreCase)
                        If objMatch.Success Then
                            Dim strEmailId As String = objMatch.Groups("strEmailId").Value.ToString
                            ' An empty digit run, as in newse-@host, or one too large for Integer
                            ' names no address, so the mail is skipped like any other non-bounce.
                            If Integer.TryParse(strEmailId, nEmailId) Then ProcessReturn(nEmailId)
                        End If
                    End If

                    '删除
                    objPop.Del(I)
                    ' IsOk reports any failure since the qqPop was created, not only this DELE,
                    ' because qqPop never sets it back to True.
                    If objPop.IsOk = False Then
                        Dim objLog As New qqLog()
                        objLog.AddLog(objPop.ErrMsg.Trim(New Char() {Chr(0)}))
                    End If

                Next
                ' logout sends QUIT, which is when the server removes the messages marked by Del.
                objPop.logout()

            Catch e As Exception
                Dim objLog As New qqLog()
                objLog.AddLog(e.Message)
            End Try

        End If

    End Sub

    Private Sub ProcessReturn(ByVal sEmailId As Integer)

        Dim arParam(0) As SqlParameter
        arParam(0) = New SqlParameter("@EmailId", sEmailId)

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_HandleReturn", arParam)

    End Sub

    Private Sub CheckEmailUnSub()
        '==========================================
        '通过Email进行退订处理
        '==========================================
        Dim cnReader As SqlDataReader
        Dim strSql As String

        strSql = "SELECT GroupId FROM tblGroup WHERE isDel=0 AND UseEmailUnSubscription =1"
        cnReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql)
        ' Each enabled, non-deleted group is handled in turn while this reader stays open.
        While cnReader.Read()
            Dim sGroupId As Integer = cnReader("GroupId")
            GroupEmailUnSub(sGroupId)
        End While
        cnReader.Close()

    End Sub

    Private Sub GroupEmailUnSub(ByVal sGroupId As Integer)
        Dim cnSetting As SqlDataReader
        Dim cnReader As SqlDataReader
        Dim strSql As String

        Dim SmtpServer As String
        Dim SmtpUser As String
        Dim SmtpPass As String

        SmtpServer = ""
        SmtpUser = ""
        SmtpPass = ""

        strSql = "SELECT * FROM enumSetting"
        cnSetting = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql)

        ' Only the last row's SMTP values are kept.
        While cnSetting.Read
            SmtpServer = DeNullString(cnSetting("SmtpServer"))
            SmtpUser = DeNullString(cnSetting("SmtpUser"))
            SmtpPass = DeNullString(cnSetting("SmtpPass"))
        End While

        cnSetting.Close()

        Dim strEmailUnSubScriptionResponder As String
        Dim PopServer As String
        Dim PopUser As String
        Dim PopPass As String

        strEmailUnSubScriptionResponder = ""
        PopServer = ""
        PopUser = ""
        PopPass = ""

        Dim strSql3 As String
        strSql3 = "SELECT PopServer, PopUser,PopPass, EmailUnSubScriptionResponder FROM tblGroup WHERE GroupId=@GroupId"

        cnReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql3, New SqlParameter("@GroupId", sGroupId))

        While cnReader.Read
            strEmailUnSubScriptionResponder = DeNullString(cnReader("EmailUnSubScriptionResponder"))
            PopServer = DeNullString(cnReader("PopServer"))
            PopUser = DeNullString(cnReader("PopUser"))
            PopPass = DeNullString(cnReader("PopPass"))

        End While

        cnReader.Close()

        ' Groups without a complete POP account are skipped.
        If PopServer = "" Or PopUser = "" Or PopPass = "" Then Exit Sub

        Dim objPop As New qqPop
        objPop.PopServer = PopServer
        objPop.PopUser = PopUser
        objPop.PopPass = PopPass

        Try

            objPop.Login()
            objPop.GetStat()

            Dim nCount As Integer = objPop.MaxMsgNr

            Dim I As Integer
            For I = 1 To nCount
                Dim NewMail = New MailMessage
                NewMail = objPop.PraseMsg(I)
                Dim strFrom As String = NewMail.From
                Dim strSubject As String = NewMail.Subject
                Dim strTo As String = NewMail.To

                strSubject = "Re:" & strSubject

                Dim strUnSubEmailAddress As String
                strUnSubEmailAddress = ""

                ' For a From value like "Name <a@b>" the address inside the angle brackets is
                ' taken. Without brackets the whole field is used as it is, and brackets around
                ' text without an @ leave the address empty.
                If strFrom.IndexOf("<") <> -1 And strFrom.IndexOf(">") <> -1 Then
                    Dim strPattern As String = "\<(?<strEmail>.*?\@.*?)\>"
                    Dim objMatch As Match = Regex.Match(strFrom, strPattern, RegexOptions.IgnoreCase)
                    If objMatch.Success Then
                        strUnSubEmailAddress = objMatch.Groups("strEmail").Value.ToString
                    End If
                Else
                    strUnSubEmailAddress = strFrom
                End If

                Dim strUnSubTo As String
                strUnSubTo = ""

                If strTo.IndexOf("<") <> -1 And strTo.IndexOf(">") <> -1 Then
                    Dim strPattern As String = "\<(?<strEmail>.*?\@.*?)\>"
                    Dim objMatch As Match = Regex.Match(strTo, strPattern, RegexOptions.IgnoreCase)
                    If objMatch.Success Then
                        strUnSubTo = objMatch.Groups("strEmail").Value.ToString
                    End If
                Else
                    strUnSubTo = strTo
                End If

                '处理
                ProcessInfo(sGroupId, strUnSubEmailAddress)
                ' Every sender reaches ProcessInfo, bounce notices included; only the reply is
                ' held back when the subject contains delivery, fail, delay or notification. The
                ' added "Re:" prefix contains none of these words.
                If Not (strSubject.ToLower.IndexOf("delivery") <> -1 Or strSubject.ToLower.IndexOf("fail") <> -1 Or strSubject.ToLower.IndexOf("delay") <> -1) And strSubject.ToLower.IndexOf("notification") = -1 Then
                    ' The reply goes from the address the mail was sent to back to its sender,
                    ' with the group's responder text as the body.
                    If IsValidEmail(strUnSubTo) And IsValidEmail(strUnSubEmailAddress) Then
                        Dim objMail As New qqSmtp()
                        objMail.From = strUnSubTo
                        objMail.strReturn = strUnSubTo
                        objMail.Subject = strSubject
                        objMail.TextBody = strEmailUnSubScriptionResponder
                        objMail.To = strUnSubEmailAddress
                        objMail.SendMail()
                        objMail = Nothing

                    End If
                End If

                '删除
                objPop.Del(I)

            Next

            objPop.logout()
        Catch e As Exception
            Dim objLog As New qqLog()
            objLog.AddLog(e.Message)

        Finally
            objPop = Nothing
        End Try

    End Sub

    Private Sub ProcessInfo(ByVal sGroupId As Integer, ByVal sEmailAddress As String)

        ' Empty or invalid addresses are ignored; the address parameter is limited to 120
        ' characters.
        If sEmailAddress <> "" And IsValidEmail(sEmailAddress) Then
            Dim arParam(1) As SqlParameter
            arParam(0) = New SqlParameter("@GroupId", sGroupId)
            arParam(1) = New SqlParameter("@EmailAddress", sEmailAddress)
            arParam(1).Size = 120
            ' The error is logged here, so one failing address does not stop the loop over
            ' messages.
            Try
                SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_HandleEmailUnSub", arParam)
            Catch e As Exception
                Dim objLog As New qqLog()
                objLog.AddLog(e.Message)
            End Try

        End If
    End Sub


End Class
