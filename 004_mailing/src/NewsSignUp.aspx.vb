Imports System.Data
Imports System.Text.RegularExpressions
Imports Microsoft.ApplicationBlocks.Data.SqlHelper
''' <summary>
''' Handles a posted newsletter sign-up form: it stores the subscriber in the group given by the
''' form, sends the group's confirmation text when that is enabled, then redirects the visitor.
''' </summary>
Public Class newssignup
    Inherits System.Web.UI.Page

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Works in a fixed order: read the form, set the confirm flag from the group's settings, add
    ''' the subscriber, load the sender and SMTP settings, send the confirmation, then redirect.
    ''' Adding the subscriber must come before the mail step, because ReplaceLink needs the EmailId
    ''' that Add sets in fmEmailId.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim sRedirectUrl, sApplicationUrl As String
        ' Existing records are replaced only when ReplaceExist is exactly "1" after trimming; a
        ' missing field or any other value leaves this False.
        Dim bisReplace As Boolean = False
        Dim sFirstName, sFromName, sCompany, sAddress, sPostCode, sCity, sCountry, sSex As String
        Dim fmEmailId As Integer
        Dim sFromEmail, sOptinRedirectUrl As String
        Dim iCategoryId As Integer = 0
        Dim sLastName As String
        Dim sEmail As String
        Dim sGroupGuid As String
        Dim nGroupId As Integer
        Dim bIsConfirm As Boolean
        Dim sSmtpServer, sSmtpUser, sSmtpPass As String
        Dim bIsHtml As Boolean
        Dim sIsHtml As String
        Dim nSex As Integer
        Dim bIsUseConfirmText As Boolean
        Dim aGroup As group
        '1. get all the data from the form. 
        '1.1 if need replace
        If Not Request.Form("ReplaceExist") Is Nothing Then
            Dim sReplaceExist As String = Request.Form("ReplaceExist").Trim
            If sReplaceExist = "1" Then
                bisReplace = True
            Else
                bisReplace = False
            End If
        End If
        '1.2 catgeory
        Dim sCatgeoryId As String
        ' A non-numeric or missing Category leaves iCategoryId at 0.
        If Not Request.Form("Category") Is Nothing Then
            sCatgeoryId = Request.Form("Category").Trim
            If IsNumeric(sCatgeoryId) Then
                iCategoryId = CInt(sCatgeoryId)
            End If
        End If
        '1.3 personal info
        If Not Request.Form("FirstName") Is Nothing Then
            sFirstName = Request.Form("FirstName").Trim
        End If
        If Not Request.Form("LastName") Is Nothing Then
            sLastName = Request.Form("LastName").Trim
        End If
        If Not Request.Form("EmailAddress") Is Nothing Then
            sEmail = Request.Form("EmailAddress").Trim
        End If
        If Not Request.Form("Company") Is Nothing Then
            sCompany = Request.Form("Company").Trim
        End If
        If Not Request.Form("Address") Is Nothing Then
            sAddress = Request.Form("Address").Trim
        End If
        If Not Request.Form("PostCode") Is Nothing Then
            sPostCode = Request.Form("PostCode").Trim
        End If
        If Not Request.Form("City") Is Nothing Then
            sCity = Request.Form("City").Trim
        End If
        If Not Request.Form("Country") Is Nothing Then
            sCountry = Request.Form("Country").Trim
        End If

        If Not Request.Form("isHtml") Is Nothing Then
            sIsHtml = Request.Form("isHtml").Trim
        End If
        If Not Request.Form("Sex") Is Nothing Then
            sSex = Request.Form("Sex").Trim
        End If
        '1.4 others    
        bIsHtml = True
        ' A missing field or any value other than "0" leaves HTML mail switched on.
        If sIsHtml = "0" Then
            bIsHtml = False
        ElseIf sIsHtml = "1" Then
            bIsHtml = True
        End If
        If sSex <> "" Then
            nSex = CInt(sSex)
        End If
        bIsConfirm = True
        '1.5 group
        sGroupGuid = Request.Form("GroupGuid").Trim
        nGroupId = GetGroupId(sGroupGuid)
        '1.6 confirm? 
        aGroup = New group
        aGroup.GroupId = nGroupId
        aGroup.LoadData()
        bIsUseConfirmText = aGroup.UseConfirmText
        ' The confirm flag follows the group's settings. With no confirm text, the subscriber is
        ' confirmed at once. With confirm text and double opt-in, the subscriber stays unconfirmed
        ' until the emailed link is used. With confirm text but no double opt-in, the subscriber
        ' is confirmed and the mail is only a notice.
        If bIsUseConfirmText = False Then
            bIsConfirm = True
        Else
            If aGroup.DoubleOptin Then
                bIsConfirm = False
            Else
                bIsConfirm = True
            End If
        End If
        '2. add record to email table and group link.
        If sEmail <> "" And IsValidEmail(sEmail) Then
            'start add
            Dim aEmail As Subscriber
            ' The record is added only when the address is non-empty and passes IsValidEmail.
            ' Otherwise fmEmailId stays 0 and the flow still goes on to mail and redirect.
            aEmail = New Subscriber
            aEmail.GroupId = nGroupId
            aEmail.EmailAddress = sEmail
            aEmail.FirstName = sFirstName
            aEmail.LastName = sLastName
            aEmail.Company = sCompany
            aEmail.Address = sAddress
            aEmail.PostCode = sPostCode
            aEmail.City = sCity
            aEmail.Country = sCountry
            aEmail.isHtml = bIsHtml
            aEmail.IsConfirm = bIsConfirm
            aEmail.ReplaceExisting = bisReplace
            aEmail.CategoryId = iCategoryId
            Try
                aEmail.Add()
                fmEmailId = aEmail.EmailId
            Catch ex As Exception
                Dim strErr As String = ex.Message
                qqLog.AddLog(strErr)
                Response.Write(strErr)
                Exit Sub
            End Try
            aEmail = Nothing
        End If
        '3. confirmation email if enalbed. It a double opt in, it is replace Url. 
        'get necessary info. 
        Dim strSqlUser As String = "SELECT " & _
            "FromName, FromEmail, DefaultUrl " & _
            "FROM tblUser WHERE UserId =(SELECT OwnerId FROM tblGroup WHERE GroupId ='" & nGroupId & "')"
        ' The sender name, sender address and default landing page belong to the user who owns the
        ' group. If no row comes back, these strings stay Nothing.
        Dim dsUser As DataSet = ExecuteDataset(strConnect, CommandType.Text, strSqlUser)
        If dsUser.Tables(0).Rows.Count <> 0 Then
            With dsUser.Tables(0).Rows(0)
                sFromName = DeNullString(.Item("FromName"))
                sFromEmail = DeNullString(.Item("FromEmail"))
                sOptinRedirectUrl = DeNullString(.Item("DefaultUrl"))
            End With
        End If
        ' The redirect target is chosen in three steps, each later one overriding the earlier.
        ' First comes the owner's DefaultUrl. Next comes the group's OptinRedirectUrl when it is
        ' non-empty. Last comes DblOptinUrl, but only for double opt-in and only when it is
        ' non-empty. For example, with DefaultUrl "a", OptinRedirectUrl "b" and a non-empty
        ' DblOptinUrl "c" on a double opt-in group, the visitor ends on "c".
        sRedirectUrl = sOptinRedirectUrl
        Dim strSqlSetting As String = "SELECT " & _
            "SmtpServer, Smtpuser, SmtpPass, ApplicationUrl FROM enumSetting"
        Dim dsSetting As DataSet = ExecuteDataset(strConnect, CommandType.Text, strSqlSetting)
        Dim bIsHtmlConfirm As Boolean = False
        If dsSetting.Tables(0).Rows.Count <> 0 Then
            With dsSetting.Tables(0).Rows(0)
                sSmtpServer = DeNullString(.Item("SmtpServer"))
                sSmtpUser = DeNullString(.Item("SmtpUser"))
                sSmtpPass = DeNullString(.Item("SmtpPass"))
                sApplicationUrl = DeNull(.Item("ApplicationUrl"))
            End With
        End If
        If sApplicationUrl.EndsWith("/") Or sApplicationUrl.EndsWith("\") Then
            sApplicationUrl = sApplicationUrl.Substring(0, sApplicationUrl.Length - 1)
        End If
        If aGroup.OptinRedirectUrl <> "" Then
            sRedirectUrl = aGroup.OptinRedirectUrl
        End If
        If aGroup.UseConfirmText Then
            'Send opt-in confirm email.
            Dim sBody As String = aGroup.ConfirmText
            Dim sSubjectConfirm As String = aGroup.ConfirmTextSubject
            If aGroup.DoubleOptin Then
                If aGroup.DblOptinUrl <> "" Then sRedirectUrl = aGroup.DblOptinUrl
                ' Only double opt-in mail gets the confirmation link substituted into the body.
                ' Other confirm texts are sent as written.
                sBody = ReplaceLink(sBody, fmEmailId, nGroupId, sApplicationUrl)
            End If
            Dim aEmail As qqSmtp
            aEmail = New qqSmtp
            aEmail.From = sFromEmail
            aEmail.FromName = sFromName
            aEmail.Subject = sSubjectConfirm
            aEmail.TextBody = sBody
            aEmail.Server = sSmtpServer
            aEmail.To = sEmail
            ' Credentials are set only when both the user and the password are non-empty.
            If sSmtpUser <> "" And sSmtpPass <> "" Then
                aEmail.SmtpUser = sSmtpUser
                aEmail.SmtpPass = sSmtpPass
            End If
            aEmail.strReturn = sFromEmail
            aEmail.SendMail()
            ' A failed send is only logged; the visitor is still redirected.
            If Not aEmail.isOk Then
                Dim aLog As New qqLog
                aLog.AddLog(aEmail.ErrDes.Trim)
            End If
            aEmail = Nothing
        End If
        Response.Redirect(sRedirectUrl)
    End Sub

    Function ReplaceLink(ByVal strContent As String, ByVal fEmailId As Integer, ByVal fGroupId As Integer, ByVal fApplicationUrl As String) As String
        Dim sLinkByDefault As String
        Dim strSearch As String
        Dim strContentReplace As String = strContent
        sLinkByDefault = fApplicationUrl + "/" + "NewsSignUpConfirm.aspx?g=" & fGroupId & "&e=" & Encrypt(fEmailId)
        strSearch = "\#\#\s*ConfirmLink\s*\#\#"
        strContentReplace = Regex.Replace(strContentReplace, strSearch, sLinkByDefault, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return strContentReplace
    End Function

End Class
