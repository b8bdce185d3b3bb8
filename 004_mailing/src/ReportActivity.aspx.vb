Option Strict Off
Option Explicit On
Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.ApplicationBlocks.Data.SqlHelper

''' <summary>
''' Shows one campaign's activity report: click and open counts, send totals and percentages, and a
''' log of each send. The campaign is chosen from a dropdown and carried in the "id" query string.
''' </summary>
Public Class ReportActivity
    Inherits System.Web.UI.Page
    Protected WithEvents HLClick As System.Web.UI.WebControls.HyperLink
    Protected WithEvents HLOpen As System.Web.UI.WebControls.HyperLink
    Protected WithEvents dgSentLog As System.Web.UI.WebControls.DataGrid
    Protected WithEvents DdCampaign As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ViewReport As System.Web.UI.WebControls.Button
    Protected WithEvents TbReport As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents trActivity As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trLog As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents HLClickUnique As System.Web.UI.WebControls.HyperLink
    Protected WithEvents HLOpenUnique As System.Web.UI.WebControls.HyperLink
    Protected WithEvents LbClickPercent As System.Web.UI.WebControls.Label
    Protected WithEvents LbOpenPercent As System.Web.UI.WebControls.Label
    Protected WithEvents LbTotalEmail As System.Web.UI.WebControls.Label
    Protected WithEvents LbSent As System.Web.UI.WebControls.Label
    Protected WithEvents LbSentPercent As System.Web.UI.WebControls.Label
    Protected WithEvents LbBounce As System.Web.UI.WebControls.Label
    Protected WithEvents LbBouncePercent As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' A user with no session goes to Login.aspx, and one without action 10 goes to AuthError.aspx.
    ''' Response.Redirect ends the request, so neither case reaches the binding code below.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ActionId As Integer = 10
        'Security check.
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim intUserId As Integer = Session("UserId")
            If Not isAllowed(intUserId, ActionId) Then Response.Redirect("AuthError.aspx")
        End If
        If Not Page.IsPostBack Then
            BindData()
        End If
        ' The activity and log rows are shown only when a campaign GUID is in the query string.
        If Request.QueryString("id") = Nothing Then
            trActivity.Visible = False
            trLog.Visible = False
        Else
            trActivity.Visible = True
            trLog.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Permission 17 decides whether the dropdown lists every campaign or only the user's own.
    ''' Either way the list is ordered by CamId descending.
    ''' </summary>
    Public Sub BindData()
        Dim UserId As Integer = Session("UserId")
        Dim bIsAdmin As Boolean = True
        Dim strSQL As String = "SELECT CamGuid, CamName FROM tblCampaign "
        If Not isAllowed(UserId, 17) Then
            bIsAdmin = False
            strSQL = strSQL & " WHERE OwnerId='" & UserId & "'"
        End If
        strSQL = strSQL & " Order By CamId DESC"
        Dim ds As DataSet = ExecuteDataset(strConnect, CommandType.Text, strSQL)
        DdCampaign.DataSource = ds
        DdCampaign.DataTextField = "CamName"
        DdCampaign.DataValueField = "CamGuid"
        DdCampaign.DataBind()
        If Request.QueryString("id") <> Nothing Then
            Dim strCamGuid As String = Request.QueryString("id").Trim
            If Not bIsAdmin Then
                ' Non-admins get AuthError.aspx for a campaign GUID they do not own, even if the
                ' GUID exists.
                If GetOneInt("SELECT Count(*) FROM tblCampaign WHERE CamGuid='" & strCamGuid.Replace("'", "''") & "' AND OwnerId='" & UserId & "'") = 0 Then
                    Response.Redirect("AuthError.aspx")
                End If
            End If
            Dim iCampId As Integer = GetOneInt("SELECT CamId FROM tblCampaign WHERE CamGuid='" & strCamGuid.Replace("'", "''") & "'")
            Dim iCampIndex As Integer, sqlIdx As String
            ' The selected index is the number of visible campaigns with a higher CamId, because
            ' the list is sorted descending. For example, with visible ids 9, 7 and 4, selecting 7
            ' counts one higher id, giving index 1. This query must use the same owner filter as
            ' the list query, or the index points at the wrong item.
            If bIsAdmin Then
                sqlIdx = "SELECT Count(*) FROM tblCampaign WHERE CamId>'" & iCampId & "'"
            Else
                sqlIdx = "SELECT Count(*) FROM tblCampaign WHERE OwnerId='" & UserId & "' AND CamId>'" & iCampId & "'"
            End If
            iCampIndex = GetOneInt(sqlIdx)
            DdCampaign.SelectedIndex = iCampIndex
            BindTable(strCamGuid)
            TbReport.Visible = True
        Else
            TbReport.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Fills the report for one campaign GUID. Every count is looked up through the campaign's
    ''' CamId.
    ''' </summary>
    Public Sub BindTable(ByVal sCamGuid As String)
        Dim iCampId As Integer = GetOneInt("SELECT CamId FROM tblCampaign WHERE CamGuid='" & sCamGuid.Replace("'", "''") & "'")
        Dim sSql As String
        Dim iClick As Integer, iUniqueClick As Integer
        Dim iOpen As Integer, iUniqueOpen As Integer
        Dim iTotalEmail As Integer, iSent As Integer, iBounce As Integer
        '1. Click
        sSql = "SELECT Count(ClickId) FROM tblClick WHERE LinkId in (SELECT LinkId FROM tblLink WHERE CamId='" & iCampId & "')"
        iClick = GetOneInt(sSql)
        HLClick.Text = iClick.ToString
        If iClick <> 0 Then
            HLClick.NavigateUrl = "ReportClick.aspx?id=" & sCamGuid
        End If
        '2. unique click
        Dim sUniqueClickSql As String = "SELECT Count(DISTINCT(EmailId)) FROM tblClick WHERE LinkId in (SELECT LinkId FROM tblLink WHERE CamId='" & iCampId & "')"
        iUniqueClick = GetOneInt(sUniqueClickSql)
        HLClickUnique.Text = iUniqueClick.ToString

        ' Opens work like clicks: every open is counted, and the link to the open detail page is
        ' set only when the count is non-zero.
        Dim sOpenSql As String = "SELECT Count(Openid) FROM tblOpen WHERE CamId='" & iCampId & "'"
        iOpen = GetOneInt(sOpenSql)
        HLOpen.Text = iOpen.ToString
        If iOpen <> 0 Then
            HLOpen.NavigateUrl = "ReportOpen.aspx?id=" & sCamGuid
        End If

        Dim sUniqueOpenSql As String = "SELECT Count(DISTINCT(EmailId)) FROM tblOpen WHERE CamId='" & iCampId & "'"
        iUniqueOpen = GetOneInt(sUniqueOpenSql)
        HLOpenUnique.Text = iUniqueOpen.ToString

        Dim sSentSql As String
        ' Grouping by CamId over a single CamId yields at most one row. It sums the successful and
        ' total emails over all send batches of the campaign. With no sends, all three values stay
        ' 0.
        sSentSql = "SELECT dbo.CamBounceNr(CamId) as BounceNr, Sum(NrOfSuccessful) as Succeed, Sum(TotalEmails) as TotalEmail "
        sSentSql = sSentSql & " FROM tblCamSent WHERE CamId='" & iCampId & "' Group by camId"
        iTotalEmail = 0
        iSent = 0
        iBounce = 0
        Dim dsTotal As DataSet = ExecuteDataset(strConnect, CommandType.Text, sSentSql)
        If dsTotal.Tables(0).Rows.Count <> 0 Then
            With dsTotal.Tables(0).Rows(0)
                iTotalEmail = .Item("TotalEmail")
                iSent = .Item("Succeed")
                iBounce = .Item("BounceNr")
            End With
        End If
        LbTotalEmail.Text = iTotalEmail.ToString
        LbSent.Text = iSent.ToString
        ' Integer "/" in VB gives a Double, and "P" formats it as a percentage. For example, 180
        ' sent of 200 displays as 90.00 % in an English culture.
        LbSentPercent.Text = (iSent / iTotalEmail).ToString("P")
        LbBounce.Text = iBounce.ToString
        LbBouncePercent.Text = (iBounce / iTotalEmail).ToString("P")

        ' The click and open rates use unique clickers and openers, not raw counts, each divided
        ' by the total emails sent.
        LbClickPercent.Text = (iUniqueClick / iTotalEmail).ToString("P")
        LbOpenPercent.Text = (iUniqueOpen / iTotalEmail).ToString("P")


        Dim strSqlSent As String
        ' Lists one row per send batch, newest first, with its status and the group and category
        ' filter it used.
        strSqlSent = "SELECT SentTime, NrOfSuccessful, NrOfBadEmail, TotalEmails, dbo.CamStatus(SentId) as StatusName, GroupName, CategoryWhere"
        strSqlSent = strSqlSent & " FROM tblCamSent WHERE CamId='" & iCampId & "'"
        strSqlSent = strSqlSent & " Order By SentTime DESC"
        Dim dsSent As DataSet = ExecuteDataset(strConnect, CommandType.Text, strSqlSent)
        dgSentLog.DataSource = dsSent
        dgSentLog.DataBind()
    End Sub

    ''' <summary>
    ''' Redirects with the chosen GUID instead of binding in place. The next GET then runs BindData
    ''' and the ownership check on the "id" value, and the report URL can be bookmarked.
    ''' </summary>
    Private Sub ViewReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewReport.Click
        Dim sCampGuid As String = DdCampaign.SelectedValue
        Dim sLocation As String = "ReportActivity.aspx?id=" & sCampGuid
        Response.Redirect(sLocation)
    End Sub

End Class
