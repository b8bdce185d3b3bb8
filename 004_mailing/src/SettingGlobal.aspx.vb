' Lets a permitted user view and edit the mailing application's global settings: SMTP and POP
' credentials, application URL, catch-all domain, soft return count and three switches. Page_Load
' sends visitors without a session to Login.aspx and those lacking permission 14 to
' AuthError.aspx, then fills the form from enumSetting on the first request only. Both update
' buttons run Validation, which tests a live SMTP login and the URL and, only when auto bounce is
' ticked, the catch-all domain, soft return and a live POP login. Only if every check passes does
' UpdateData pass the form to Proc_SettingUpdate. The auto-bounce checkbox shows or hides the
' PHBounce placeholder, as LoadData does from the stored flag.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.ApplicationBlocks.Data.SqlHelperParameterCache
Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports qqMail

Public Class SettingGlobal
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Update1 As System.Web.UI.WebControls.Button
    Protected WithEvents ErrDes As System.Web.UI.WebControls.Label
    Protected WithEvents UpdateStatus As System.Web.UI.WebControls.Label
    Protected WithEvents update2 As System.Web.UI.WebControls.Button
    Protected WithEvents TxtSmtpServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtSmtpUser As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtSmtpPass As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtApplicationUrl As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtCatchAll As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtPopServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtPopUser As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtPopPass As System.Web.UI.WebControls.TextBox
    Protected WithEvents TrUserName As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents CkAutoBounced As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TxtSoftReturn As System.Web.UI.WebControls.TextBox
    Protected WithEvents PHBounce As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents CkMultiThreads As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CkDirectSend As System.Web.UI.WebControls.CheckBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intAuthId As Integer
        ' Permission number passed to isAllowed; Setting.aspx sends users holding this permission,
        ' but not 13, to this page.
        intAuthId = 14

        If Session.Item("UserId") Is Nothing Then
            ' Response.Redirect(url) ends the response, so nothing after it runs for a visitor
            ' without a session; that is why UserId is only read in the Else branch.
            Response.Redirect("Login.aspx")
        Else
            Dim intUserId As Integer
            intUserId = CType(Session.Item("UserId"), Integer)
            If Not (isAllowed(intUserId, intAuthId)) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If


        ' Load runs before click handlers, so reloading on postback would overwrite the values
        ' just typed before Validation and UpdateData read them.
        If Page.IsPostBack = False Then
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Each row read overwrites the same controls, so with several rows the last one wins; with no
    ''' rows the controls keep their markup defaults.
    ''' </summary>
    Sub LoadData()
        Dim rdr As SqlDataReader
        Dim strQuery As String

        strQuery = "SELECT * FROM enumSetting"
        rdr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strQuery)

        While rdr.Read
            TxtSmtpServer.Text = DeNull(rdr.Item("SmtpServer"))
            TxtSmtpUser.Text = DeNull(rdr.Item("SmtpUser"))
            TxtSmtpPass.Text = DeNull(rdr.Item("SmtpPass"))
            TxtApplicationUrl.Text = DeNull(rdr.Item("ApplicationUrl"))
            TxtCatchAll.Text = DeNull(rdr.Item("CatchAllDomain"))
            TxtPopServer.Text = DeNull(rdr.Item("PopServer"))
            TxtPopUser.Text = DeNull(rdr.Item("PopUser"))
            TxtPopPass.Text = DeNull(rdr.Item("PopPass"))
            ' These four columns skip DeNull and are converted straight to text or Boolean, so
            ' they are expected to hold values.
            TxtSoftReturn.Text = rdr.Item("SoftReturn")
            CkAutoBounced.Checked = rdr.Item("AutoBounced")
            CkMultiThreads.Checked = rdr.Item("MultiThread")
            CkDirectSend.Checked = rdr.Item("DirectSend")
            ' Sets the bounce fields' visibility to match the stored flag on first load; later
            ' toggles are handled by CkAutoBounced_CheckedChanged.
            If rdr.Item("AutoBounced") = True Then
                PHBounce.Visible = True
            Else
                PHBounce.Visible = False
            End If
        End While


        rdr.Close()
    End Sub

    ''' <summary>
    ''' Reads the form and saves it in one stored procedure call; callers run Validation first, as
    ''' the soft return comment below relies on.
    ''' </summary>
    Sub UpdateData()
        ' VB identifiers are case-insensitive, so strSMTPpass, strSMTPServer and strSMTPUser below
        ' are these same variables.
        Dim strSmtpServer, strSmtpUser, strSMTPpass, strApplicationUrl As String
        Dim strCatchAll As String
        Dim intSoftReturn As Integer

        Dim strPopServer, strPopUser, strPopPass As String
        Dim blnDirectSend, blnMultiThread As Boolean
        Dim blnAutoBounced As Boolean
        Dim eParam() As SqlParameter

        strSmtpServer = TxtSmtpServer.Text.Trim
        strSmtpUser = TxtSmtpUser.Text.Trim
        strSmtpPass = TxtSmtpPass.Text.Trim
        strApplicationUrl = TxtApplicationUrl.Text.Trim
        strCatchAll = TxtCatchAll.Text
        ' Validation checks soft return only when auto bounce is on; with it off a blank or
        ' non-numeric box is saved as 0.
        If IsNumeric(TxtSoftReturn.Text.Trim) Then intSoftReturn = CInt(TxtSoftReturn.Text.Trim)

        strPopServer = TxtPopServer.Text.Trim
        strPopUser = TxtPopUser.Text.Trim
        strPopPass = TxtPopPass.Text.Trim

        blnAutoBounced = CkAutoBounced.Checked
        blnDirectSend = CkDirectSend.Checked
        blnMultiThread = CkMultiThreads.Checked

        ' ReDim with upper bound 11 gives twelve slots, 0 to 11, one per procedure parameter.
        ReDim eParam(11)
        eParam(0) = New SqlParameter("@SmtpServer", strSMTPServer)
        ' Size sets the declared length of each string parameter: 50 for most, 300 for
        ' @ApplicationUrl.
        eParam(0).Size = 50
        eParam(1) = New SqlParameter("@smtpUser", strSMTPUser)
        eParam(1).Size = 50
        eParam(2) = New SqlParameter("@SmtpPass", strSMTPPass)
        eParam(2).Size = 50
        eParam(3) = New SqlParameter("@ApplicationUrl", strApplicationUrl)
        eParam(3).Size = 300
        eParam(4) = New SqlParameter("@CatchAllDomain", strCatchAll)
        eParam(4).Size = 50
        ' No Size for the number and the three Booleans; SqlParameter infers their types from the
        ' values passed.
        eParam(5) = New SqlParameter("@SoftReturn", intSoftReturn)
        eParam(6) = New SqlParameter("@PopServer", strPopServer)
        eParam(6).Size = 50
        eParam(7) = New SqlParameter("@PopUser", strPopUser)
        eParam(7).Size = 50
        eParam(8) = New SqlParameter("@PopPass", strPopPass)
        eParam(8).Size = 50
        eParam(9) = New SqlParameter("@AutoBounced", blnAutoBounced)
        eParam(10) = New SqlParameter("@DirectSend", blnDirectSend)
        eParam(11) = New SqlParameter("@MultiThread", blnMultiThread)

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SettingUpdate", eParam)
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes; each failure clears blnValidate, appends an HTML
    ''' message and marks its box "inputzErr", so all problems are reported together.
    ''' </summary>
    Function Validation() As Boolean
        ' Resets error styling first so boxes corrected since the last attempt lose their red
        ' state.
        TxtPopServer.CssClass = "inputz"
        TxtPopUser.CssClass = "inputz"
        TxtPopPass.CssClass = "inputz"
        TxtCatchAll.CssClass = "inputz"
        TxtApplicationUrl.CssClass = "inputz"
        TxtSoftReturn.CssClass = "inputz"

        Dim strSmtpServer, strSmtpUser, strSMTPpass, strApplicationUrl As String
        Dim strCatchAll, strFromAddress As String
        Dim strPopServer, strPopUser, strPopPass As String
        Dim blnAutoBounced As Boolean
        Dim blnValidate As Boolean = True
        Dim strErr As String
        Dim smtp As CheckSmtp
        Dim intUserId As Integer

        strSmtpServer = TxtSmtpServer.Text.Trim
        strSmtpUser = TxtSmtpUser.Text.Trim
        strSmtpPass = TxtSmtpPass.Text.Trim
        smtp = New CheckSmtp
        smtp.Server = strSmtpServer
        smtp.SmtpUser = strSmtpUser
        smtp.SmtpPass = strSmtpPass

        ' get from address for login
        intUserId = CType(Session.Item("UserId"), Integer)
        ' The logged-in user's FromEmail is the sender address CheckLogin uses for the SMTP test.
        strFromAddress = GetOneString("SELECT FromEmail FROM tblUser WHERE UserId='" & intUserId.ToString & "'")

        ' A thrown exception is reported as a message and fails validation instead of ending the
        ' request.
        Try

            smtp.CheckLogin(strFromAddress)
            If smtp.isOk = False Then
                ' strErr starts as Nothing; VB's & treats Nothing as an empty string, so the first
                ' append works.
                strErr &= "smtp setting is not correct, " & smtp.ErrDes & "<br>please wait a few seconds before you try again<br>"
                blnValidate = False
                TxtSmtpServer.CssClass = "inputzErr"
                TxtSmtpUser.CssClass = "inputzErr"
                TxtSmtpPass.CssClass = "inputzErr"
            End If


        Catch ex As Exception
            blnValidate = False
            strErr &= ex.Message & "<br>"
        End Try

        strApplicationUrl = TxtApplicationUrl.Text.Trim

        If strApplicationUrl.IndexOf("http://") = -1 Then
            blnValidate = False
            strErr &= "application url needs to start with http:// <br>"
            TxtApplicationUrl.CssClass = "inputzErr"
        End If

        blnAutoBounced = CkAutoBounced.Checked
        ' With auto bounce off, the catch-all, soft return and POP values are saved without any of
        ' these checks.
        If blnAutoBounced = True Then
            strCatchAll = TxtCatchAll.Text.Trim
            If strCatchAll = "" Then
                blnValidate = False
                strErr &= "catch all account is required in order to use auto bounced function. <br>"
                TxtCatchAll.CssClass = "inputzErr"
            Else
                If IsValidDomain(strCatchAll) = False Then
                    blnValidate = False
                    strErr &= "catch all domain needs to be in formate of:@yourEmaildomain.com. <br>"
                    TxtCatchAll.CssClass = "inputzErr"
                End If

            End If

            Dim strSoftReturn As String
            strSoftReturn = TxtSoftReturn.Text.Trim
            ' Blank and non-numeric input get separate messages; "0" passes both tests.
            If strSoftReturn = "" Then
                blnValidate = False
                strErr &= "soft return can not be blank, you may use 0. <br>"
                TxtSoftReturn.CssClass = "inputzErr"
            Else
                If Not (IsNumeric(strSoftReturn)) Then
                    blnValidate = False
                    strErr &= "soft return must be a number. <br>"
                    TxtSoftReturn.CssClass = "inputzErr"
                End If

            End If

            strPopServer = TxtPopServer.Text.Trim
            strPopUser = TxtPopUser.Text.Trim
            strPopPass = TxtPopPass.Text.Trim

            ' One empty POP field marks all three boxes, and no login is tried.
            If strPopServer = "" Or strPopUser = "" Or strPopPass = "" Then
                TxtPopServer.CssClass = "inputzErr"
                TxtPopUser.CssClass = "inputzErr"
                TxtPopPass.CssClass = "inputzErr"
                blnValidate = False
                strErr &= "pop setting can not be empty<br>"
            Else
                Dim pop As New qqPop
                pop.PopServer = strPopServer
                pop.PopUser = strPopUser
                pop.PopPass = strPopPass

                Try
                    pop.Login()
                    If pop.IsOk = False Then
                        blnValidate = False
                        TxtPopServer.CssClass = "inputzErr"
                        TxtPopUser.CssClass = "inputzErr"
                        TxtPopPass.CssClass = "inputzErr"
                        strErr &= "pop account setting is not correct," & pop.ErrMsg & "<br>please wait 20 seconds before you try again<br>"

                    End If
                    ' Logout runs after the IsOk test whatever the result; if Login throws, the
                    ' Catch below handles it and logout is skipped.
                    pop.logout()
                    pop = Nothing

                Catch ex As Exception
                    blnValidate = False
                    strErr &= (ex.Message & "<br>")
                End Try
            End If
        End If 'if blnAutoBounced = True


        ' Clears the status label so an earlier success message is not shown beside the new
        ' errors.
        If blnValidate = False Then

            ErrDes.Text = strErr
            UpdateStatus.Text = ""
        End If

        Return (blnValidate)

    End Function

    ''' <summary>
    ''' Both update buttons run the same validate-then-save sequence.
    ''' </summary>
    Private Sub update2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles update2.Click
        If Validation() = True Then
            UpdateData()
            ' ToLongDateString shows the date only, in the server's culture format.
            UpdateStatus.Text = "<b>record has been updated on: " & Now.ToLongDateString & "</b>"
            ErrDes.Text = ""
        End If
    End Sub

    Private Sub Update1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Update1.Click
        If Validation() = True Then
            UpdateData()
            UpdateStatus.Text = "<b>record has been updated on: " & Now.ToLongDateString & "</b>"
            ErrDes.Text = ""
        End If
    End Sub
    Function IsValidDomain(ByVal fStrIn As String) As Boolean
        Return Regex.IsMatch(fStrIn, "\@\S*\.\w{2,4}")

    End Function

    ''' <summary>
    ''' Runs when a change to the checkbox is processed on postback; the saved value is still only
    ''' written by the update buttons.
    ''' </summary>
    Private Sub CkAutoBounced_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CkAutoBounced.CheckedChanged
        If CkAutoBounced.Checked = True Then
            PHBounce.Visible = True
        Else
            PHBounce.Visible = False
        End If
    End Sub
End Class
