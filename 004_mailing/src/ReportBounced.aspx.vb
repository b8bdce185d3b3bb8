''' <summary>
''' Lets a signed-in user pick a mailing group, see how many of its addresses are flagged as
''' bounced, and then list those addresses. Page_Load checks the session and permissions on every
''' request, but fills the group drop-down only on the first request. Search_Click turns the
''' selected GUID into a group id through GetGroupId, then shows the group name and puts the bounced
''' count into a link button. Clicking that link reads the count back from the link's text to decide
''' whether BindDetail runs the matching address query.
''' </summary>
Public Class ReportBounced
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Search As System.Web.UI.WebControls.Button
    Protected WithEvents LbListName As System.Web.UI.WebControls.Label
    Protected WithEvents LbInfo As System.Web.UI.WebControls.Label
    Protected WithEvents dgDetail As System.Web.UI.WebControls.DataGrid
    Protected WithEvents trReport As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents LbBounced As System.Web.UI.WebControls.LinkButton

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
        Const ActionId As Integer = 11
        ' This runs on every request, postbacks included, so a session that ends between clicks is
        ' redirected before any click handler runs.
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = CType(Session("UserId"), Integer)
            If isAllowed(UserId, ActionId) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        ' Binding only on the first request keeps the user's drop-down selection across postbacks,
        ' where Search_Click and BindDetail read it.
        If Me.Page.IsPostBack = False Then
            BindList()
            trReport.Visible = False
            dgDetail.Visible = False
            LbInfo.Text = ""
        End If
    End Sub

    Sub BindList()
        Dim UserId As Integer = CType(Session("UserId"), Integer)
        Dim SqlStr As String
        SqlStr = "SELECT GroupGUID, GroupName FROM tblGroup WHERE isDel=0 "
        ' Without permission 17, only groups whose OwnerId equals the user's id are listed; with
        ' it, every group not flagged deleted is listed.
        If isAllowed(UserId, 17) = False Then
            SqlStr = SqlStr & " AND OwnerId = '" & UserId & "' "
        End If
        SqlStr = SqlStr & " Order By GroupName"
        Dim ds As DataSet
        ds = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(strConnect, CommandType.Text, SqlStr)
        DdList.DataSource = ds
        DdList.DataTextField = "GroupName"
        DdList.DataValueField = "GroupGUID"
        DdList.DataBind()
    End Sub

    Private Sub Search_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Search.Click
        Dim GroupGuid As String = DdList.SelectedValue
        ' An empty list gives an empty SelectedValue, so the report row stays as it was.
        If GroupGuid = "" Then Exit Sub
        trReport.Visible = True
        LbInfo.Text = ""
        Dim GroupId As Integer = GetGroupId(GroupGuid)
        Dim GroupName As String
        GroupName = GetOneString("SELECT GroupName FROM tblGroup WHERE GroupId='" & GroupId & "'")
        Dim BouncedNo As Integer
        ' Counts the addresses with ReturnEmail=1 that tblEmailGroupLink ties to this group.
        Dim SqlStr As String = "SELECT COUNT(EmailId) FROM tblEmailAddress WHERE ReturnEmail=1 AND EmailId in (SELECT EmailId FROM tblEmailGroupLink WHERE GroupId='" & GroupId & "')"
        BouncedNo = GetOneInt(SqlStr)
        LbBounced.Text = BouncedNo.ToString
        LbListName.Text = GroupName
        dgDetail.Visible = False
    End Sub

    Private Sub LbBounced_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LbBounced.Click
        dgDetail.Visible = False
        LbInfo.Text = ""

        ' The link's text, kept across postbacks, holds the count from Search_Click, so a count of
        ' "0" shows a message without querying.
        Dim BouncedStr As String = LbBounced.Text.Trim
        If BouncedStr <> "0" Then
            BindDetail()
            LbInfo.Text = "view detail of bounced email"
        Else
            dgDetail.Visible = False
            LbInfo.Text = "no data available"
        End If
    End Sub

    Sub BindDetail()
        ' The group comes from the drop-down's current selection, not from the search that
        ' produced the count.
        Dim GroupGuid As String = DdList.SelectedValue
        Dim GroupId As Integer = GetGroupId(GroupGuid)
        Dim ds As DataSet
        Dim SqlStr As String = "SELECT EmailAddress FROM tblEmailAddress WHERE ReturnEmail=1 AND EmailId in (SELECT EmailId FROM tblEmailGroupLink WHERE GroupId='" & GroupId & "')"
        ds = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(strConnect, CommandType.Text, SqlStr)
        dgDetail.DataSource = ds
        dgDetail.DataBind()
        dgDetail.Visible = True
    End Sub

End Class
