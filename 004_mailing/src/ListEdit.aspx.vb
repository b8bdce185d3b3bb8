Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.ApplicationBlocks.Data

Public Class ListEdit
    Inherits System.Web.UI.Page


    Protected WithEvents TxtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents ErrName As System.Web.UI.WebControls.Label
    Protected WithEvents TxtDes As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtReplyTo As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents TxtInUrl As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtOutUrl As System.Web.UI.WebControls.TextBox
    Protected WithEvents UseConfirmText As System.Web.UI.WebControls.CheckBox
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
    Protected WithEvents ErrDes As System.Web.UI.WebControls.Label
    Protected WithEvents GroupUpdate As System.Web.UI.WebControls.Button
    Protected WithEvents GroupUpudate2 As System.Web.UI.WebControls.Button
    Protected WithEvents AutoBounced As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TxtConfirmTextSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents DdEmailFormat As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TxtDblOptinUrl As System.Web.UI.WebControls.TextBox

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Every request, postbacks included, must have a UserId in session and pass isAllowed for
    ''' module 2 before any form work happens. Response.Redirect ends the response by default, so
    ''' nothing after a redirect runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim iModuleId As Integer = 2
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim iUserId As Integer = Session("UserId")
            If Not isAllowed(iUserId, iModuleId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        ' On postback the controls keep the user's entries through view state. Reloading the group
        ' here would overwrite those entries before the click handlers read them, so InitForm runs
        ' only on the first request.
        If Page.IsPostBack = True Then Exit Sub

        InitForm()
    End Sub
    ''' <summary>
    ''' Fills the format dropdown from enumEmailFormat in FormatId order. Because the items follow
    ''' that order, InitForm can pick the stored format by list position.
    ''' </summary>
    Public Sub BindEmailFormat()
        Dim strSql As String
        Dim ds As DataSet
        strSql = "SELECT FormatId, FormatName FROM enumEmailFormat Order By FormatId"
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSql)
        DdEmailFormat.DataSource = ds
        DdEmailFormat.DataTextField = "FormatName"
        DdEmailFormat.DataValueField = "FormatId"
        DdEmailFormat.DataBind()


    End Sub


    ''' <summary>
    ''' Builds a group from the id in the query string, loads it, and copies its values into the
    ''' controls. It then shows or hides the optional confirm and POP rows to match the stored
    ''' flags.
    ''' </summary>
    Public Sub InitForm()
        Dim iGroupId As Integer

        BindEmailFormat()

        ' The opt-in URL row starts hidden. It is shown again below only when both the confirm
        ' text and double opt-in flags are stored as True.
        trDblOptinUrl.Visible = False

        ' The page needs an id query parameter. Without one, Trim is called on Nothing and throws
        ' before any data is loaded.
        iGroupId = GetGroupId(Request.QueryString("id").Trim)

        Dim group As New group
        group.GroupId = iGroupId
        group.LoadData()

        TxtName.Text = group.GroupName
        TxtDes.Text = group.GroupDescription
        TxtReplyTo.Text = group.ReplyToEmail
        TxtInUrl.Text = group.OptinRedirectUrl
        TxtOutUrl.Text = group.OptoutRedirectUrl

        UseConfirmText.Checked = group.UseConfirmText


        ' The format is chosen by position, not by value. For example, EmailFormat 2 gives index
        ' 1, the second item. That is FormatId 2 only while the ids run 1, 2, 3 without gaps.
        DdEmailFormat.SelectedIndex = group.EmailFormat - 1

        ' The double opt-in checkbox and the confirm text fields are filled only when confirm text
        ' is enabled. Otherwise those rows are hidden and their controls stay empty.
        If group.UseConfirmText = True Then

            TrDblOptin.Visible = True
            TrConfirmText.Visible = True

            DoubleOptin.Checked = group.DoubleOptin

            If group.DoubleOptin = True Then
                ' This hint names the same placeholder that FormValidation searches for when
                ' double opt-in is checked.
                DblOptinText.Text = "Please INSERT ##ConfirmLink## in your confirm text. "
                TxtDblOptinUrl.Text = group.DblOptinUrl
                trDblOptinUrl.Visible = True
            Else
                trDblOptinUrl.Visible = False
            End If

            TxtConfirmText.Text = group.ConfirmText
            TxtConfirmTextSubject.Text = group.ConfirmTextSubject
        Else
            TrDblOptin.Visible = False
            TrConfirmText.Visible = False
            TrConfirmTextSubject.Visible = False
        End If

        AutoBounced.Checked = group.AutoBounced

        UseEmail.Checked = group.UseEmailUnSubscription

        ' The responder and POP credentials are copied into the text boxes only when email
        ' unsubscription is on. When it is off, those boxes stay blank along with their hidden
        ' rows.
        If group.UseEmailUnSubscription = True Then
            TrResponder.Visible = True
            TrPopServer.Visible = True
            TrPopUser.Visible = True
            TrPopPass.Visible = True
            TxtResponder.Text = group.EmailResponder
            TxtPopServer.Text = group.PopServer
            TxtPopUser.Text = group.PopUser
            TxtPopPass.Text = group.PopPass
        Else
            TrResponder.Visible = False
            TrPopServer.Visible = False
            TrPopUser.Visible = False
            TrPopPass.Visible = False
        End If


    End Sub

    ''' <summary>
    ''' Raised during a postback in which the checkbox changed state. It only toggles row
    ''' visibility; nothing is saved until one of the update buttons runs SaveData.
    ''' </summary>
    Private Sub UseConfirmText_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UseConfirmText.CheckedChanged

        If UseConfirmText.Checked = True Then

            TrDblOptin.Visible = True
            TrConfirmText.Visible = True
            TrConfirmTextSubject.Visible = True
        Else

            TrDblOptin.Visible = False
            TrConfirmText.Visible = False
            TrConfirmTextSubject.Visible = False

        End If
    End Sub

    ''' <summary>
    ''' Shows or clears the placeholder hint and toggles the URL row together, so the hint appears
    ''' only while double opt-in is checked.
    ''' </summary>
    Private Sub DoubleOptin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DoubleOptin.CheckedChanged
        If DoubleOptin.Checked = True Then
            DblOptinText.Text = "Please INSERT ##ConfirmLink## in your confirm text. "
            trDblOptinUrl.Visible = True
        Else
            DblOptinText.Text = ""
            trDblOptinUrl.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Shows the responder and POP rows only while email unsubscription is checked, mirroring what
    ''' InitForm does with the stored flag.
    ''' </summary>
    Private Sub UseEmail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UseEmail.CheckedChanged

        If UseEmail.Checked = True Then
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
    ''' Reads every control into locals, normalises short values to empty, and copies the result
    ''' into a fresh group object before calling GroupUpdate. Fields in a disabled section keep
    ''' their defaults of "" or False. Turning a section off therefore replaces its stored text with
    ''' blanks on save.
    ''' </summary>
    Private Sub SaveData()
        Dim iGroupId As Integer
        Dim strName, strDes, strReplyTo As String
        strDes = ""
        strReplyTo = ""
        Dim strRedirect As String = ""
        Dim strOutUrl As String = ""
        Dim bUseConfirFlag As Boolean = False
        Dim bDoubleOptin As Boolean = False
        Dim strConfirmText As String = ""
        Dim strConfirmSubject As String = ""
        Dim bUseUnSubScription As Boolean = False
        Dim strRespondEmail As String = ""
        Dim strPopServer As String = ""
        Dim strPopUser As String = ""
        Dim strPopPass As String = ""
        Dim bAutoBounced As Boolean = False
        Dim iEmailFormatId As Integer = 0
        Dim strDblOptinUrl As String = ""

        ' Uses the same query-string id as InitForm, so the saved record is the one that was
        ' loaded.
        iGroupId = GetGroupId(Request.QueryString("id").Trim)

        strName = TxtName.Text
        strDes = TxtDes.Text

        strReplyTo = TxtReplyTo.Text
        ' A reply-to shorter than 4 characters is stored as blank. For example, "a@b" has length 3
        ' and becomes "".
        If strReplyTo.Length < 4 Then strReplyTo = ""

        ' SelectedValue is a string holding the FormatId. It is converted implicitly to Integer
        ' here.
        iEmailFormatId = DdEmailFormat.SelectedValue

        strRedirect = TxtInUrl.Text.Trim
        If strRedirect.Length < 9 Then strRedirect = ""

        strOutUrl = TxtOutUrl.Text.Trim
        If strOutUrl.Length < 9 Then strOutUrl = ""

        strDblOptinUrl = TxtDblOptinUrl.Text.Trim
        ' The opt-in URL is read whether or not double opt-in is checked, so a hidden row can
        ' still carry a saved value.
        If strDblOptinUrl.Length < 9 Then strDblOptinUrl = ""

        bUseConfirFlag = UseConfirmText.Checked
        ' DoubleOptin and the confirm text are only taken when confirm text is enabled. With it
        ' off, double opt-in is stored as False even if its box was left checked.
        If bUseConfirFlag = True Then
            bDoubleOptin = DoubleOptin.Checked
            strConfirmText = TxtConfirmText.Text
            strConfirmSubject = TxtConfirmTextSubject.Text
        End If


        bUseUnSubScription = UseEmail.Checked
        If bUseUnSubScription = True Then
            strRespondEmail = TxtResponder.Text
            strPopServer = TxtPopServer.Text
            strPopUser = TxtPopUser.Text
            strPopPass = TxtPopPass.Text
        End If
        ' AutoBounced sits outside both optional sections and is always saved from its checkbox.
        bAutoBounced = AutoBounced.Checked

        Dim group As New group
        group.GroupId = iGroupId
        group.GroupName = strName
        group.GroupDescription = strDes
        group.ReplyToEmail = strReplyTo
        group.EmailFormat = iEmailFormatId
        group.OptinRedirectUrl = strRedirect
        group.OptoutRedirectUrl = strOutUrl

        group.UseConfirmText = bUseConfirFlag
        group.DoubleOptin = bDoubleOptin
        group.ConfirmText = strConfirmText
        group.ConfirmTextSubject = strConfirmSubject

        group.UseEmailUnSubscription = bUseUnSubScription
        group.AutoBounced = bAutoBounced

        group.EmailResponder = strRespondEmail
        group.PopServer = strPopServer
        group.PopUser = strPopUser
        group.PopPass = strPopPass

        group.DblOptinUrl = strDblOptinUrl

        'save
        group.GroupUpdate()
        group = Nothing


    End Sub

    ''' <summary>
    ''' Runs every check rather than stopping at the first failure. Each failed check clears the
    ''' result, marks the offending input with an error CSS class, and appends an HTML line to
    ''' strErr. Only when something failed is the combined message written to ErrDes.
    ''' </summary>
    Public Function FormValidation() As Boolean
        Dim iGroupId, iUserId As Integer
        Dim strErr, strName, strReplyStr As String

        iGroupId = GetGroupId(Request.QueryString("id").Trim)

        iUserId = CInt(Session("UserId"))

        FormValidation = True
        '== initialize error message =================
        strErr = ""

        strName = TxtName.Text
        '====================initialize group object and verify name exists =============
        Dim group As New group
        group.GroupName = strName
        ' The name check receives the current user and group id along with the name. Its result
        ' alone decides whether this error is raised.
        If group.IsGroupNameExist(iUserId, iGroupId) = True Then
            FormValidation = False
            TxtName.CssClass = "InputzErr"
            strErr = strErr & "list name already exists<br>"
        End If


        If UseConfirmText.Checked = True Then
            Dim strConfirmText, strSubject As String
            strConfirmText = TxtConfirmText.Text.Trim
            strSubject = TxtConfirmTextSubject.Text.Trim
            ' Both values are trimmed first, so text made only of whitespace counts as empty.
            If strConfirmText = "" Then

                FormValidation = False
                TxtConfirmText.CssClass = "DesErr"
                strErr = strErr & "When using confirm optin, confirm text can not be empty<br>"
            End If
            If strSubject = "" Then
                FormValidation = False
                TxtConfirmTextSubject.CssClass = "inputzErr"
                strErr = strErr & "When using confirm optin, email subject can not be empty<br>"
            End If

            If DoubleOptin.Checked = True Then
                ' Matches ##, optional whitespace, ConfirmLink, optional whitespace, then ##
                ' again, ignoring case. For example, "## confirmlink ##" passes. The search runs
                ' on the trimmed confirm text.
                Dim strPattern As String = "\#\#\s*ConfirmLink\s*\#\#"
                Dim objMatch As Match = Regex.Match(strConfirmText, strPattern, RegexOptions.IgnoreCase)
                If Not objMatch.Success Then
                    FormValidation = False
                    TxtConfirmText.CssClass = "DesErr"
                    strErr = strErr & "When using double optin, ##ConfirmLink## needs to be placed within confirm text<br>"
                End If
            End If
        End If

        strReplyStr = TxtReplyTo.Text.Trim
        ' Only reply-to values longer than 4 characters are checked as email addresses. Shorter
        ' ones are treated as "no reply-to", matching the blanking in SaveData.
        If strReplyStr.Length > 4 Then
            If IsValidEmail(strReplyStr) = False Then
                FormValidation = False
                TxtReplyTo.CssClass = "inputzErr"
                strErr = strErr & "Reply to email address is not correct. <br>"
            End If
        End If

        If UseEmail.Checked = True Then
            Dim strServer, strUser, strPass As String

            strServer = TxtPopServer.Text
            strUser = TxtPopUser.Text
            strPass = TxtPopPass.Text

            ' The server name must have at least 4 characters and contain a dot. For example,
            ' "mail" fails for lack of a dot, "a.b" fails at 3 characters, and "a.bc" passes.
            ' These fields are not trimmed.
            If strServer = "" Or strUser = "" Or strPass = "" Or strServer.Length < 4 Or strServer.IndexOf(".") = -1 Then
                FormValidation = False
                TxtPopServer.CssClass = "inputzErr"
                TxtPopUser.CssClass = "inputzErr"
                TxtPopPass.CssClass = "inputzErr"
                strErr = strErr & "pop account setting is not correct<br>"
            Else
                '=========== verify pop account exists in list or not=============
                If isPopAccountExists(strServer, strUser) = True Then
                    FormValidation = False
                    TxtPopServer.CssClass = "inputzErr"
                    TxtPopUser.CssClass = "inputzErr"
                    TxtPopPass.CssClass = "inputzErr"
                    strErr = strErr & "pop account already in use. <br>"
                Else
                    '======== verify the pop account is crrect or not======================
                    Dim qpop As New qqMail.qqPop
                    qpop.PopServer = strServer
                    qpop.PopUser = strUser
                    qpop.PopPass = strPass
                    Try
                        qpop.Login()

                        If qpop.IsOk = False Then
                            FormValidation = False
                            TxtPopServer.CssClass = "inputzErr"
                            TxtPopUser.CssClass = "inputzErr"
                            TxtPopPass.CssClass = "inputzErr"
                            strErr = strErr & "pop account setting is not correct, please wait a few seconds before you try again<br>"
                            strErr = strErr & qpop.ErrMsg & "<br>"
                        End If
                        qpop.logout()
                        qpop = Nothing
                    Catch ex As Exception
                        FormValidation = False
                        strErr = strErr & "pop account setting is not correct<br>"
                    End Try
                End If
            End If
        End If

        ' The bold header is prepended only when at least one check failed, so ErrDes is left
        ' untouched on success.
        If FormValidation = False Then
            strErr = "<b>The following errors occur, </b><br>" & strErr
            ErrDes.Text = strErr
        End If

    End Function

    ''' <summary>
    ''' Counts groups that are not deleted, other than the one being edited, that share this POP
    ''' server and user. The values go in as SQL parameters rather than being joined into the query
    ''' text.
    ''' </summary>
    Private Function isPopAccountExists(ByVal StrServer As String, ByVal strUser As String) As Boolean
        Dim strSql As String
        Dim iCount As Integer
        Dim iGroupId As Integer

        iGroupId = GetGroupId(Request.QueryString("id").Trim)

        isPopAccountExists = False

        strSql = "SELECT COUNT(GroupId) FROM tblGroup WHERE isDel=0 AND GroupId<>@GroupId and PopServer=@PopServer And PopUser = @PopUser"

        iCount = CInt(SqlHelper.ExecuteScalar(strConnect, CommandType.Text, strSql, _
            New SqlParameter("@GroupId", iGroupId), _
            New SqlParameter("@PopServer", StrServer), _
            New SqlParameter("@PopUser", strUser)))

        ' A count of 0 gives False and a count of 1 gives True.
        If iCount = 0 Then
            isPopAccountExists = False
        ElseIf iCount = 1 Then
            isPopAccountExists = True
        End If
    End Function

    ''' <summary>
    ''' Validates, saves, then leaves for ListView.aspx. On failure the page re-renders with the
    ''' error list and the user's entries still in place.
    ''' </summary>
    Private Sub GroupUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupUpdate.Click
        Dim bValid As Boolean
        '=====================verify form input and save to database============================
        bValid = FormValidation()
        If bValid = True Then
            SaveData()
            Response.Redirect("ListView.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Follows exactly the same validate, save and redirect path as GroupUpdate_Click.
    ''' </summary>
    Private Sub GroupUpudate2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupUpudate2.Click
        Dim bValid As Boolean
        bValid = FormValidation()
        If bValid = True Then
            SaveData()
            Response.Redirect("ListView.aspx")
        End If
    End Sub
End Class
