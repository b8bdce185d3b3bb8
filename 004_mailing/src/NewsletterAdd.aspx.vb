' Collects a newsletter's name, target group, subject, HTML body and plain-text body, checks them
' and stores them as a new Campaign. Page_Load checks the session user and a right before anything
' else, then on first load fills the group list and shows the plain textbox row. The HTML body
' lives in either TxtHtmlBody or UEditor1, and CkUseEditor decides which one Validation, SaveData
' and butGetText_Click read. Both add buttons run Validation before SaveData and redirect only
' when every check passes.
Imports Microsoft.ApplicationBlocks.Data
Public Class NewsletterAdd
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents CampaignAdd As System.Web.UI.WebControls.Button
    Protected WithEvents ErrDes As System.Web.UI.WebControls.Label
    Protected WithEvents TxtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents CampaignAdd2 As System.Web.UI.WebControls.Button
    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TxtSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtHtmlBody As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtTextBody As System.Web.UI.WebControls.TextBox
    Protected WithEvents TrConfirmTextSubject As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents CheckBox1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CkUseEditor As System.Web.UI.WebControls.CheckBox
    Protected WithEvents trHtmlBody As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trEditor As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents butGetText As System.Web.UI.WebControls.Button
    Protected WithEvents UEditor1 As ZENTEFEN.Controls.Web.uEditor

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
        'Put user code to initialize the page here
        Dim reqRight As Integer = 8
        ' Response.Redirect ends the request here, so a visitor without a session user never
        ' reaches the right check or the binding below.
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim userid As Integer = Session("UserId")
            If Not isAllowed(userid, reqRight) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        ' Binding only on the first request keeps the user's group choice across postbacks;
        ' binding again would reset DdList to its first item.
        If Page.IsPostBack = False Then
            BindList()
            trHtmlBody.Visible = True
            trEditor.Visible = False
        End If
    End Sub

    Sub BindList()

        Dim ds As DataSet
        Dim strSql As String
        Dim userId As Integer = Session("UserId")

        strSql = "SELECT GroupGuid, GroupName FROM tblGroup WHERE isDel =0 "
        ' When isAllowed(userId, 17) is False, only groups whose OwnerId matches the current user
        ' are listed; otherwise every group with isDel = 0 is listed.
        If isAllowed(userId, 17) = False Then
            strSql = strSql & " AND OwnerId='" & userId & "'"
        End If
        strSql = strSql & " Order By GroupName"

        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSql)
        DdList.DataSource = ds
        DdList.DataValueField = "GroupGuid"
        DdList.DataTextField = "GroupName"
        DdList.DataBind()
    End Sub
    ''' <summary>
    ''' Runs every check instead of stopping at the first failure, so the user sees all problems at
    ''' once. Each failure sets Result to False and appends a line ending in &lt;br&gt;. For
    ''' example, a blank name and a blank subject give two lines in ErrDes.
    ''' </summary>
    Function Validation() As Boolean
        Dim Result As Boolean = True
        Dim ErrMessage As String
        Dim Name As String = TxtName.Text
        Dim Subject As String = TxtSubject.Text
        Dim HtmlBody As String
        ' Reads the body from the same input that SaveData reads, so the text that is checked is
        ' the text that is saved.
        If CkUseEditor.Checked Then
            HtmlBody = UEditor1.Text
        Else
            HtmlBody = TxtHtmlBody.Text
        End If

        If hasDoubleBodyTag(HtmlBody) Then
            Result = False
            ErrMessage = ErrMessage & "you have two &lt;/body&gt; in your html body <br>"
        End If


        If hasDoubleHtmlTag(HtmlBody) Then
            Result = False
            ErrMessage = ErrMessage & "you have two &lt;/html&gt; in your html body <br>"
        End If

        Dim cs As String = getCharSet(HtmlBody)
        If IsValidCharSet(cs) = False Then
            Result = False
            ErrMessage = ErrMessage & "invalid charset: " & cs & " <br>"
        End If

        If Name = "" Then
            Result = False
            ErrMessage = ErrMessage & "newsletter name can not be blank. <br>"
        End If

        If Subject = "" Then
            Result = False
            ErrMessage = ErrMessage & "email subject can not be blank. <br>"
        End If

        ' Each URL in FullPathUrl goes through IsRightUrlFormat, and each URL that fails adds its
        ' own message.
        Dim links As PraseUrl.GetUrlList = New PraseUrl.GetUrlList()
        links.HtmlBody = HtmlBody
        Dim urls As ArrayList = New ArrayList
        urls = links.FullPathUrl
        Dim i As Integer
        For i = 0 To urls.Count - 1
            Dim url As String = urls(i)
            If IsRightUrlFormat(url) = False Then
                Result = False
                ErrMessage = ErrMessage & "invalid url: " & url & "missing http:// or base href tag<br>"
            End If
        Next

        links = Nothing


        ' Assigned even when all checks pass; ErrMessage is then never set, so ErrDes ends up
        ' empty and an earlier error text is cleared.
        ErrDes.Text = ErrMessage
        Return Result
    End Function
    Private Sub SaveData()
        Dim Name As String = TxtName.Text.Trim
        ' DdList's value field is GroupGuid, so the selected guid is turned into the numeric group
        ' id that Campaign expects.
        Dim gId As Integer = GetGroupId(DdList.SelectedValue)
        Dim ownerId As String = CInt(Session("UserId"))
        Dim Subject As String = TxtSubject.Text.Trim
        Dim HtmlBody As String
        If CkUseEditor.Checked Then
            HtmlBody = UEditor1.Text
        Else
            HtmlBody = TxtHtmlBody.Text
        End If

        Dim TextBody As String = TxtTextBody.Text.Trim
        Dim C As Campaign = New Campaign
        C.CamName = Name
        C.Subject = Subject
        C.GroupId = gId
        C.OwnerId = CType(ownerId, Integer)
        C.HtmlBody = HtmlBody
        C.TextBody = TextBody
        C.UseHtmlEditor = False
        C.Add()
        C = Nothing
    End Sub
    ''' <summary>
    ''' Shares its path with CampaignAdd2_Click, so both buttons validate, save and redirect in the
    ''' same way.
    ''' </summary>
    Private Sub CampaignAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CampaignAdd.Click
        If Validation() = True Then
            SaveData()
            Response.Redirect("NewsletterView.aspx")
        End If
    End Sub

    Private Sub CampaignAdd2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CampaignAdd2.Click
        If Validation() = True Then
            SaveData()
            Response.Redirect("NewsletterView.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Copies the text from the input being hidden into the one being shown, so switching modes
    ''' carries the current body across.
    ''' </summary>
    Private Sub CkUseEditor_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CkUseEditor.CheckedChanged
        If CkUseEditor.Checked Then
            trHtmlBody.Visible = False
            trEditor.Visible = True
            Dim HtmlBody As String = TxtHtmlBody.Text
            UEditor1.Text = HtmlBody
        Else
            trHtmlBody.Visible = True
            trEditor.Visible = False
            Dim EdHtmlBody As String = UEditor1.Text
            TxtHtmlBody.Text = EdHtmlBody
        End If
    End Sub

    Private Sub butGetText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butGetText.Click
        Dim HtmlBody As String
        If CkUseEditor.Checked Then
            HtmlBody = UEditor1.Text
        Else
            HtmlBody = TxtHtmlBody.Text
        End If

        ' RemoveTag turns the current HTML body into the plain-text body, which replaces whatever
        ' TxtTextBody held before.
        Dim rt As RemoveTag = New RemoveTag()
        rt.HtmlBody = HtmlBody
        TxtTextBody.Text = rt.ReturnText
        SetFocus(TxtTextBody)
    End Sub
    ''' <summary>
    ''' Adds a client script that focuses the control by its ID once the page loads. The script is
    ''' registered under the key "focus", so only the first registration with that key in a request
    ''' is emitted.
    ''' </summary>
    Private Sub SetFocus(ByVal ctrl As System.Web.UI.Control)
        Dim s As String = "<SCRIPT language='javascript'>" & _
            "document.getElementById('" & ctrl.ID & "').focus() " & _
            "</SCRIPT>"

        RegisterStartupScript("focus", s)
    End Sub

End Class
