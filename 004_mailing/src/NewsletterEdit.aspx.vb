Imports Microsoft.ApplicationBlocks.Data

Public Class NewsletterEdit
    Inherits System.Web.UI.Page
    Protected WithEvents ErrDes As System.Web.UI.WebControls.Label
    Protected WithEvents LbWarning As System.Web.UI.WebControls.Label
    Protected WithEvents TxtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TxtSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtHtmlBody As System.Web.UI.WebControls.TextBox
    Protected WithEvents TrConfirmTextSubject As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents CampaignUpdate As System.Web.UI.WebControls.Button
    Protected WithEvents CampaignUpdate2 As System.Web.UI.WebControls.Button
    Protected WithEvents TxtTextBody As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' UEditor1 and TxtHtmlBody both edit the same HTML body. CkUseEditor chooses which one is
    ''' current, and Validation, SaveData and butGetText_Click all read whichever control it
    ''' selects.
    ''' </summary>
    Protected WithEvents UEditor1 As ZENTEFEN.Controls.Web.uEditor
    Protected WithEvents CkUseEditor As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' trHtmlBody and trEditor are table rows that are toggled together so that only one of the two
    ''' body editors is visible at a time.
    ''' </summary>
    Protected WithEvents trHtmlBody As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents butGetText As System.Web.UI.WebControls.Button
    Protected WithEvents trEditor As System.Web.UI.HtmlControls.HtmlTableRow

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request, postbacks included. Without a UserId in session it redirects to
    ''' Login.aspx, and a user who fails isAllowed for function 8 is sent to AuthError.aspx before
    ''' any form data is loaded.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim FuncId As Integer = 8
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = Session("UserId")
            If isAllowed(UserId, FuncId) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        ' Only the first request fills the form from the database and shows the plain textbox. On
        ' postback the controls keep what the user typed; reloading here would overwrite those
        ' edits before the click handlers read them.
        If Page.IsPostBack = False Then
            LoadData()
            trHtmlBody.Visible = True
            trEditor.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Finds the campaign from the id query string, converted by GetCamId, and copies its fields
    ''' into the form. It then sets a warning if the campaign is locked and fills the group list
    ''' with that campaign's group preselected.
    ''' </summary>
    Sub LoadData()

        ' The page needs an id query parameter: without one, QueryString returns Nothing and
        ' calling Trim on it raises a NullReferenceException.
        Dim tGuid As String = Request.QueryString("id").Trim
        Dim camid As Integer = GetCamId(tGuid)
        Dim curCampaign As Campaign
        Dim GroupId As Integer
        curCampaign = New Campaign
        curCampaign.CamId = camid
        curCampaign.LoadData()
        TxtName.Text = curCampaign.CamName
        TxtSubject.Text = curCampaign.Subject
        TxtHtmlBody.Text = curCampaign.HtmlBody
        TxtTextBody.Text = curCampaign.TextBody
        GroupId = curCampaign.GroupId
        ' A locked campaign can still be edited and saved; the lock only adds a warning to
        ' LbWarning.
        If curCampaign.IsLock = True Then
            LbWarning.Text = "<b>Warning:</b> this campaign is currently locked for sending, change the content during sending may cause unexpected problem. "
        End If
        curCampaign = Nothing
        BindList(GroupId)
    End Sub

    ''' <summary>
    ''' Lists groups not marked deleted, ordered by name. A user without permission 17 sees only
    ''' groups they own. Each item's value is the group GUID, which SaveData turns back into a
    ''' numeric id through GetGroupId.
    ''' </summary>
    Sub BindList(ByVal sGroupId As Integer)
        If sGroupId = 0 Then
            sGroupId = 0
        End If
        Dim ds As DataSet
        Dim sSQL As String
        Dim userId As Integer = Session("UserId")
        sSQL = "SELECT GroupGuid, GroupName FROM tblGroup WHERE isDel =0 "

        If isAllowed(userId, 17) = False Then 'only allowed to select from own email list
            sSQL = sSQL & " AND OwnerId='" & userId & "'"
        End If

        sSQL = sSQL & " Order By GroupName"
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, sSQL)
        DdList.DataSource = ds
        DdList.DataValueField = "GroupGuid"
        DdList.DataTextField = "GroupName"
        ' GetListIndex gets the user and the campaign's group id so it can pick the position
        ' within this same filtered, name-ordered list. The index is assigned before DataBind
        ' runs.
        DdList.SelectedIndex = GetListIndex(userId, sGroupId)
        DdList.DataBind()
    End Sub

    ''' <summary>
    ''' Runs every check instead of stopping at the first failure and appends one HTML line per
    ''' problem. It shows the combined text in ErrDes and returns True only when no check failed.
    ''' The body checked comes from whichever editor CkUseEditor selects.
    ''' </summary>
    Function Validation() As Boolean
        Dim tMessage, strBody As String
        Dim IsPassed As Boolean = True
        Dim strName, strSubject As String
        Dim charset As String

        strName = Me.TxtName.Text
        strSubject = Me.TxtSubject.Text

        If CkUseEditor.Checked Then
            strBody = Me.UEditor1.Text
        Else
            strBody = Me.TxtHtmlBody.Text
        End If
        If hasDoubleBodyTag(strBody) Then
            IsPassed = False
            tMessage = tMessage & "you have two &lt;/body&gt; in your html body <br>"
        End If
        If hasDoubleHtmlTag(strBody) Then
            IsPassed = False
            tMessage = tMessage & "you have two &lt;/html&gt; in your html body <br>"
        End If
        ' The charset is read from the body itself, and a rejected value is echoed back in the
        ' message so the user can see what was found.
        charset = getCharSet(strBody)
        If IsValidCharSet(charset) = False Then
            IsPassed = False
            tMessage = tMessage & "invalid charset: " & charset & " <br>"
        End If
        If strName = "" Then
            IsPassed = False
            tMessage = tMessage & "newsletter name can not be blank. <br>"
        End If
        If strSubject = "" Then
            IsPassed = False
            tMessage = tMessage & "email subject can not be blank. <br>"
        End If
        ' Collects the body's URLs from PraseUrl.GetUrlList.FullPathUrl. Each URL rejected by
        ' IsRightUrlFormat adds its own line, so a body with three bad links gives three messages.
        Dim UrlList As New PraseUrl.GetUrlList
        Dim tUrl As String
        Dim i As Integer
        UrlList.HtmlBody = strBody
        Dim UrlFullPath As New ArrayList
        UrlFullPath = UrlList.FullPathUrl
        For i = 0 To UrlFullPath.Count - 1
            tUrl = UrlFullPath(i)
            If IsRightUrlFormat(tUrl) = False Then
                IsPassed = False
                tMessage = tMessage & "invalid url: " & tUrl & "missing http:// or base href tag<br>"
            End If
        Next
        UrlList = Nothing
        ' When every check passes, tMessage is still Nothing, so this clears any errors shown on
        ' an earlier postback.
        ErrDes.Text = tMessage
        Return IsPassed
    End Function

    ''' <summary>
    ''' Both update buttons share one flow: validate, save, then go to NewsletterView.aspx. If
    ''' validation fails, the page stays put with ErrDes filled.
    ''' </summary>
    Private Sub CampaignUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CampaignUpdate.Click
        If Validation() = True Then
            SaveData()
            Response.Redirect("NewsletterView.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Builds a new Campaign from the form fields and calls Update on it. Name, subject and text
    ''' body are trimmed, while the HTML body is saved exactly as typed.
    ''' </summary>
    Private Sub SaveData()
        Dim tGuid As String = Request.QueryString("id").Trim
        Dim camid As Integer = GetCamId(tGuid)
        Dim CampaignName As String = Me.TxtName.Text.Trim
        Dim GroupId As Integer = GetGroupId(Me.DdList.SelectedValue)
        Dim subject As String = Me.TxtSubject.Text.Trim
        Dim HtmlBody, TextBody As String
        If CkUseEditor.Checked Then
            HtmlBody = Me.UEditor1.Text
        Else
            HtmlBody = Me.TxtHtmlBody.Text
        End If
        TextBody = Me.TxtTextBody.Text.Trim
        Dim curCampaign As Campaign
        curCampaign = New Campaign
        curCampaign.CamId = camid
        curCampaign.CamName = CampaignName
        curCampaign.Subject = subject
        curCampaign.GroupId = GroupId
        curCampaign.HtmlBody = HtmlBody
        curCampaign.TextBody = TextBody
        ' UseHtmlEditor is stored as False regardless of CkUseEditor's state.
        curCampaign.UseHtmlEditor = False
        curCampaign.Update()
        curCampaign = Nothing
    End Sub

    Private Sub CampaignUpdate2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CampaignUpdate2.Click
        If Validation() = True Then
            SaveData()
            Response.Redirect("NewsletterView.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Copies the body into the editor being switched to, so the text survives toggling in either
    ''' direction.
    ''' </summary>
    Private Sub CkUseEditor_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CkUseEditor.CheckedChanged
        If CkUseEditor.Checked = True Then
            trHtmlBody.Visible = False
            trEditor.Visible = True
            Dim HtmlBody As String = TxtHtmlBody.Text
            UEditor1.Text = HtmlBody
        Else
            trHtmlBody.Visible = True
            trEditor.Visible = False
            Dim HtmlBody As String = UEditor1.Text
            TxtHtmlBody.Text = HtmlBody
        End If
    End Sub

    ''' <summary>
    ''' Builds the plain-text body from the current HTML body through RemoveTag.ReturnText. It
    ''' overwrites whatever TxtTextBody held, then moves focus there.
    ''' </summary>
    Private Sub butGetText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butGetText.Click
        Dim HtmlBody As String
        If CkUseEditor.Checked = True Then
            HtmlBody = UEditor1.Text
        Else
            HtmlBody = TxtHtmlBody.Text
        End If
        Dim objRemoveTag As New RemoveTag

        objRemoveTag.HtmlBody = HtmlBody
        TxtTextBody.Text = objRemoveTag.ReturnText
        SetFocus(Me.TxtTextBody)
    End Sub

    ''' <summary>
    ''' Emits a script that focuses the control by its ID. Because the script is registered under
    ''' the fixed key "focus", only the first registration in a request takes effect.
    ''' </summary>
    Private Sub SetFocus(ByVal ctrl As System.Web.UI.Control)

        Dim sScript As String = "<SCRIPT language='javascript'>document.getElementById('" & ctrl.ID & "').focus() </SCRIPT>"
        RegisterStartupScript("focus", sScript)

    End Sub

End Class
