' ASP.NET page where a signed-in user creates a mailing list. Page_Load checks the session and
' permission, then on the first request compares the count of non-deleted lists with
' VersionControl.MaxList and calls InitForm. The three CheckedChanged handlers show or hide groups
' of optional table rows. Either add button runs FormValidation, which collects every error into
' ErrDes and can test the POP login live. Only when it passes does Savedata copy the form into a
' group object and call GroupAdd, after which the user is redirected to ListView.aspx.
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Public Class ListAdd
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	''' <summary>
	''' GroupAdd and GroupAdd2 are two buttons with identical handlers, so both must be disabled
	''' together when the list limit is reached.
	''' </summary>
	Protected WithEvents GroupAdd As System.Web.UI.WebControls.Button
	Protected WithEvents TxtName As System.Web.UI.WebControls.TextBox
	Protected WithEvents ErrName As System.Web.UI.WebControls.Label
	Protected WithEvents TxtDes As System.Web.UI.WebControls.TextBox
	Protected WithEvents TxtReplyTo As System.Web.UI.WebControls.TextBox
	Protected WithEvents Label1 As System.Web.UI.WebControls.Label
	Protected WithEvents TxtInUrl As System.Web.UI.WebControls.TextBox
	Protected WithEvents TxtOutUrl As System.Web.UI.WebControls.TextBox
	Protected WithEvents TxtDblOptinUrl As System.Web.UI.WebControls.TextBox
	Protected WithEvents UseConfirmText As System.Web.UI.WebControls.CheckBox
	''' <summary>
	''' These rows start hidden in InitForm and are revealed only by the checkbox handlers.
	''' </summary>
	Protected WithEvents TrDblOptin As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents trDblOptinUrl As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents TrConfirmText As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents TrConfirmTextSubject As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents TrResponder As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents TrPopServer As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents TrPopUser As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents TrPopPass As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents DoubleOptin As System.Web.UI.WebControls.CheckBox
	Protected WithEvents DblOptinText As System.Web.UI.WebControls.Label
	Protected WithEvents TxtConfirmText As System.Web.UI.WebControls.TextBox
	Protected WithEvents UseEmail As System.Web.UI.WebControls.CheckBox
	Protected WithEvents TxtResponder As System.Web.UI.WebControls.TextBox
	Protected WithEvents TxtPopServer As System.Web.UI.WebControls.TextBox
	Protected WithEvents TxtPopUser As System.Web.UI.WebControls.TextBox
	Protected WithEvents TxtPopPass As System.Web.UI.WebControls.TextBox
	Protected WithEvents GroupAdd2 As System.Web.UI.WebControls.Button
	Protected WithEvents ErrDes As System.Web.UI.WebControls.Label
	Protected WithEvents AutoBounced As System.Web.UI.WebControls.CheckBox
	Protected WithEvents TxtConfirmTextSubject As System.Web.UI.WebControls.TextBox
	Protected WithEvents DdEmailFormat As System.Web.UI.WebControls.DropDownList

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
		' The permission check for this page passes the fixed menu id 2 to isAllowed together with
		' the session user.
		Dim intMenuId As Integer = 2

		' Response.Redirect with a single argument ends the response, so a missing session or a
		' failed permission check stops the rest of Page_Load.
		If Session("UserId") = Nothing Then
			Response.Redirect("Login.aspx")
		Else
			Dim intUserId As Integer = Session("UserId")
			If Not isAllowed(intUserId, intMenuId) Then
				Response.Redirect("AuthError.aspx")
			End If
		End If


		' Put user code to initialize the page here
		If Not Page.IsPostBack Then

			Dim UserId As Integer = Session("UserId")

			Dim intCount As Integer
			Dim strCount As String
			Dim intMaxListCount As Integer
			strCount = "SELECT COUNT(*) FROM tblGroup WHERE isDel=0"
			' The count covers every non-deleted row in tblGroup, not only the current user's
			' lists.
			intCount = getOneInt("SELECT COUNT(*) FROM tblGroup WHERE isDel=0")

			intMaxListCount = VersionControl.MaxList()
			' The limit is inclusive. For example, with MaxList 5 and 5 existing lists, both
			' buttons are disabled and the message is shown.
			If intCount >= intMaxListCount Then
				ErrDes.Text = "you have reached the max. lists allowed in your license<br>" & _
				"Please contact your system administrator to upgrade your license."
				GroupAdd.Enabled = False
				GroupAdd2.Enabled = False
			End If

			InitForm()
		End If
	End Sub
	''' <summary>
	''' Hides every optional row so that the page matches the unchecked checkboxes, then fills the
	''' email format drop-down.
	''' </summary>
	Public Sub InitForm()

		TrDblOptin.Visible = False
		TrConfirmText.Visible = False
		TrConfirmTextSubject.Visible = False
		TrResponder.Visible = False
		TrPopServer.Visible = False
		TrPopUser.Visible = False
		TrPopPass.Visible = False
		trDblOptinUrl.Visible = False

		'show emailformat
		Dim strSql As String
		Dim ds As DataSet
		strSql = "SELECT FormatId, FormatName FROM enumEmailFormat Order By FormatId"
		' FormatId becomes each item's value and is read back as an integer in Savedata, so the
		' list order follows FormatId.
		ds = SqlHelper.ExecuteDataset(strconnect, CommandType.Text, strsql)
		DdEmailFormat.DataSource = ds
		DdEmailFormat.DataTextField = "FormatName"
		DdEmailFormat.DataValueField = "FormatId"
		DdEmailFormat.DataBind()
	End Sub

	''' <summary>
	''' Shows or hides the double opt-in, confirm text and subject rows together.
	''' </summary>
	Private Sub UseConfirmText_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UseConfirmText.CheckedChanged
		If UseConfirmText.Checked Then
			TrDblOptin.Visible = True
			TrConfirmText.Visible = True
			TrConfirmTextSubject.Visible = True
		Else
			TrDblOptin.Visible = False
			TrConfirmText.Visible = False
			TrConfirmTextSubject.Visible = False
		End If
	End Sub

	Private Sub DoubleOptin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DoubleOptin.CheckedChanged
		If DoubleOptin.Checked Then
			' Tells the user which placeholder FormValidation requires in the confirm text when
			' double opt-in is on.
			DblOptinText.Text = "Please INSERT ##ConfirmLink## in your confirm text. "
			trDblOptinUrl.Visible = True
		Else
			trDblOptinUrl.Visible = False
			DblOptinText.Text = ""
		End If
	End Sub

	Private Sub UseEmail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UseEmail.CheckedChanged
		If UseEmail.Checked Then
			TrResponder.Visible = True
			TrPopServer.Visible = True
			TrPopUser.Visible = True
			TrPopPass.Visible = True
		Else
			TrResponder.Visible = False
			TrPopServer.Visible = False
			TrPopUser.Visible = False
			TrPopPass.Visible = False
		End If
	End Sub

	''' <summary>
	''' The redirect happens only after a successful save. On failure, the page re-renders with the
	''' messages FormValidation put in ErrDes.
	''' </summary>
	Private Sub GroupAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupAdd.Click

		Dim blnOk As Boolean = FormValidation()
		If blnOk Then

			Savedata()

			Response.Redirect("ListView.aspx")

		End If

	End Sub
	Private Sub GroupAdd2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupAdd2.Click
		Dim blnOk As Boolean = FormValidation()
		If blnOk Then
			Savedata()

			Response.Redirect("ListView.aspx")
		End If
	End Sub

	''' <summary>
	''' Copies the form into a new group object and hands it to GroupAdd. It assumes FormValidation
	''' has already passed.
	''' </summary>
	Private Sub Savedata()
		Dim UserId As Integer = Session("UserId")

		Dim strGroupName As String
		Dim strGroupDescription As String = ""
		Dim strReplyToEmail As String = ""
		Dim strOptinRedirectUrl As String = ""
		Dim strOptoutRedirectUrl As String = ""
		Dim blnUseConfirm As Boolean = False
		Dim blnDblConfirm As Boolean = False
		Dim strConfirmText As String = ""
		Dim strConfirmSubject As String = ""
		Dim blnUseEmail As Boolean = False
		Dim strEmailResponder As String = ""
		Dim strPopServer As String = ""
		Dim strPopUser As String = ""
		Dim strPopPass As String = ""
		Dim blnAutoBounced As Boolean = False
		Dim intEmailFormat As Integer = 0
		Dim strDblOptinUrl As String = ""

		Dim objGroup As group


		strGroupName = TxtName.Text
		strGroupDescription = TxtDes.Text
		strReplyToEmail = TxtReplyTo.Text
		' A reply-to address shorter than 4 characters is stored as empty.
		If strReplyToEmail.Length < 4 Then
			strReplyToEmail = ""
		End If

		' SelectedValue is a string and is converted implicitly to Integer here.
		intEmailFormat = DdEmailFormat.selectedvalue
		strOptinRedirectUrl = Me.TxtInUrl.Text.Trim
		If strOptinRedirectUrl.Length < 9 Then
			strOptinRedirectUrl = ""
		End If
		strOptoutRedirectUrl = Me.TxtOutUrl.Text.Trim
		If strOptoutRedirectUrl.Length < 9 Then
			strOptoutRedirectUrl = ""
		End If

		' The double opt-in URL is saved whatever the state of the DoubleOptin checkbox.
		strDblOptinUrl = Me.TxtDblOptinUrl.Text.Trim
		If strDblOptinUrl.Length < 9 Then
			strDblOptinUrl = ""
		End If

		blnUseConfirm = UseConfirmText.Checked
		' Confirm settings are read only when the feature is checked. Otherwise the defaults
		' (False and "") are stored, so text typed in the hidden rows is discarded.
		If blnUseConfirm Then
			blnDblConfirm = DoubleOptin.Checked
			strConfirmText = Me.TxtConfirmText.Text
			strConfirmSubject = Me.TxtConfirmTextSubject.Text
		End If

		blnUseEmail = UseEmail.Checked
		' The POP fields are likewise read only when email unsubscription is checked.
		If blnUseEmail Then
			strEmailResponder = TxtResponder.Text
			strPopServer = TxtPopServer.Text
			strPopUser = TxtPopUser.Text
			strPopPass = TxtPopPass.Text
		End If

		blnAutoBounced = AutoBounced.Checked

		objGroup = New group()
		objGroup.GroupName = strGroupName
		objGroup.OwnerId = UserId
		objGroup.GroupDescription = strGroupDescription
		objGroup.ReplyToEmail = strReplyToEmail
		objGroup.OptinRedirectUrl = strOptinRedirectUrl
		objGroup.OptoutRedirectUrl = strOptoutRedirectUrl
		objGroup.UseConfirmText = blnUseConfirm
		objGroup.DoubleOptin = blnDblConfirm
		objGroup.ConfirmText = strConfirmText
		objGroup.UseEmailUnSubscription = blnUseEmail
		objGroup.AutoBounced = blnAutoBounced
		objGroup.EmailResponder = strEmailResponder
		objGroup.ConfirmTextSubject = strConfirmSubject
		objGroup.PopServer = strPopServer
		objGroup.PopUser = strPopUser
		objGroup.PopPass = strPopPass
		objGroup.EmailFormat = intEmailFormat
		objGroup.DblOptinUrl = strDblOptinUrl
		objGroup.GroupAdd()
		objGroup = Nothing

	End Sub
	''' <summary>
	''' Runs every check instead of stopping at the first failure. It gives each failing control an
	''' error CSS class, appends a line to strErrDes, and returns False if any check failed.
	''' </summary>
	Public Function FormValidation() As Boolean
		Dim UserId As Integer = Session("UserId")

		Dim blnOk As Boolean = True
		Dim strErrDes As String = ""

		Dim strGroupName As String
		Dim objGroup As group
		Dim strReplyTo As String
		'check if group name is empty
		'check if groupname is alreay existed
		'check if validate the destination email address

		strGroupName = TxtName.Text


		' The name is not trimmed, so a name made only of spaces passes this check.
		If strGroupName = "" Then
			blnOk = False
			TxtName.CssClass = "InputzErr"
			strErrDes = strErrDes & "list name can not be blank<br>"
		End If

		objGroup = New group
		objGroup.GroupName = strGroupName
		' The existence check is scoped by the current UserId and runs even when the name is
		' blank.
		If objGroup.IsGroupNameExist(UserId) = True Then
			blnOk = False
			TxtName.CssClass = "InputzErr"
			strErrDes = strErrDes & "list name already exists<br>"
		End If

		'check if using confirmtext then the format is required
		If Me.UseConfirmText.Checked = True Then
			Dim strConfirmText As String = Me.TxtConfirmText.Text.Trim
			Dim strConfirmTextSubject As String = Me.TxtConfirmTextSubject.Text.Trim
			If strConfirmText = "" Then
				blnOk = False
				TxtConfirmText.CssClass = "DesErr"
				strErrDes = strErrDes & "When using confirm optin, confirm text can not be empty<br>"
			End If
			If strConfirmTextSubject = "" Then
				blnOk = False
				TxtConfirmTextSubject.CssClass = "DesErr"
				strErrDes = strErrDes & "When using confirm optin, email subject can not be empty<br>"

			End If

			If Me.DoubleOptin.Checked Then
				Dim strRegExp As String
				Dim objMatch As Match
				' The pattern allows whitespace inside the markers and is case-insensitive. For
				' example, "## confirmlink ##" matches.
				strRegExp = "\#\#\s*ConfirmLink\s*\#\#"
				objMatch = Regex.Match(strConfirmText, strRegExp, (RegexOptions.IgnoreCase))
				If Not objMatch.Success Then
					blnOk = False
					TxtConfirmText.CssClass = "DesErr"
					strErrDes = strErrDes & "When using double optin, ##ConfirmLink## needs to be placed within confirm text<br>"
				End If
			End If

		End If


		strReplyTo = TxtReplyTo.Text.Trim

		' Only addresses longer than 4 characters are validated. Savedata clears those shorter
		' than 4, so an address of exactly 4 characters is saved without validation.
		If strReplyTo.Length > 4 Then
			If Not IsValidEmail(strReplyTo) Then
				blnOk = False
				TxtReplyTo.CssClass = "inputzErr"
				strErrDes = strErrDes & "Reply to email address is not correct. <br>"
			End If
		End If

		'check popaccount 
		If UseEmail.Checked Then

			Dim strPopServer As String = TxtPopServer.Text
			Dim strPopUser As String = TxtPopUser.Text
			Dim strPopPass As String = TxtPopPass.Text

			' Each POP field must be non-empty, and the server must have at least 4 characters and
			' contain a dot. For example, "mail" fails and "a.bc" passes.
			If strPopServer = "" Or strPopUser = "" Or strPopPass = "" Or strPopServer.Length < 4 Or strPopServer.IndexOf(".") = -1 Then
				blnOk = False
				TxtPopServer.CssClass = "inputzErr"
				TxtPopUser.CssClass = "inputzErr"
				TxtPopPass.CssClass = "inputzErr"
				strErrDes = strErrDes & "pop account setting is not correct<br>"
			Else

				' The duplicate check comes before the live login, so no connection is made for an
				' account another list already uses.
				If isPopAccountExists(strPopServer, strPopUser) Then
					blnOk = False
					TxtPopServer.CssClass = "inputzErr"
					TxtPopUser.CssClass = "inputzErr"
					TxtPopPass.CssClass = "inputzErr"
					strErrDes = strErrDes & "pop account already in use. <br>"

				Else

					' Logs in to the POP server with the entered credentials to prove they work
					' before the list is saved.
					Dim objPop As qqMail.qqPop
					objPop = New qqMail.qqPop

					objPop.PopServer = strPopServer
					objPop.PopUser = strPopUser
					objPop.PopPass = strPopPass
					Try
						objPop.Login()

						If objPop.isOk = False Then
							blnOk = False
							TxtPopServer.CssClass = "inputzErr"
							TxtPopUser.CssClass = "inputzErr"
							TxtPopPass.CssClass = "inputzErr"
							strErrDes = strErrDes & "pop account setting is not correct, please wait a few seconds before you try again<br>"
							strErrDes = strErrDes & objPop.ErrMsg & "<br>"
						End If
						' Logout runs after the isOk check whether or not the login succeeded.
						objPop.logout()
						objPop = Nothing
					Catch ex As Exception
						blnOk = False
						strErrDes = strErrDes & "pop account setting is not correct<br>"
					End Try

				End If

			End If

		End If

		If blnOk = False Then

			' The header is prepended only when at least one check failed, and ErrDes is left
			' unchanged on success.
			strErrDes = "<b>The following errors occur, </b><br>" & strErrDes
			ErrDes.Text = strErrDes
		End If
		Return blnOk
	End Function

	''' <summary>
	''' Counts non-deleted lists of any owner that use the same POP server and user, using a
	''' parameterized query.
	''' </summary>
	Private Function isPopAccountExists(ByVal StrServer As String, ByVal strUser As String) As Boolean
		Dim blnOk As Boolean = False
		Dim intNumRecord As Integer
		Dim strSql As String

		strSql = "SELECT COUNT(GroupId) FROM tblGroup WHERE isDel=0 and PopServer=@PopServer And PopUser = @PopUser"
		intNumRecord = CInt(SqlHelper.ExecuteScalar(strConnect, CommandType.Text, strSql, New SqlParameter("@PopServer", StrServer), New SqlParameter("@PopUser", strUser)))
		If intNumRecord = 0 Then
			blnOk = False
		Else
			' The result is True only when the count is exactly 1. A count of 0, or of more than
			' 1, leaves it False.
			If intNumRecord = 1 Then
				blnOk = True
			End If
		End If

		Return blnOk

	End Function

End Class
