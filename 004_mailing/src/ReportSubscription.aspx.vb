Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Reports subscription activity for one mailing group over a date range. The first load fills
''' default dates and the group dropdown. Search_Click calls a stored procedure for subscribe,
''' unsubscribe and bounce counts, shows them as link-button text and derives a signed net gain.
''' Clicking a count runs a detail procedure for the current group and dates into the shared
''' dgDetail grid, while a count of "0" skips the query. Between postbacks the counts are held only
''' in the link buttons' Text.
''' </summary>
Public Class ReportSubscription
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdSearchBy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TxtKeyword As System.Web.UI.WebControls.TextBox
    Protected WithEvents Search As System.Web.UI.WebControls.Button
    Protected WithEvents LbListName As System.Web.UI.WebControls.Label
    Protected WithEvents TxtFromDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtToDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents LbutSub As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LbutUnSub As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LbInfo As System.Web.UI.WebControls.Label
    Protected WithEvents LbNote As System.Web.UI.WebControls.Label
    Protected WithEvents trReport As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents LbBounced As System.Web.UI.WebControls.Label
    Protected WithEvents dgDetail As System.Web.UI.WebControls.DataGrid
    Protected WithEvents LbutBounce As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LbNetGain As System.Web.UI.WebControls.Label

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
    ''' These are recomputed on every request, before the postback check, as 24 and 12 months back
    ''' to today. They are Protected so the page markup, which inherits this class, can reference
    ''' them. In a custom format "/" becomes the current culture's date separator.
    ''' </summary>
    Protected strFromDate As String
    Protected strToDate As String
    Protected strFromDate2 As String
    Protected strToDate2 As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim UserId As Integer
        Dim ReqAuthId As Integer = 12 'ReportSubscription

        ' A one-argument Response.Redirect ends the request, so the rest of the page runs only for
        ' a signed-in user who passes isAllowed.
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            UserId = Session("UserId")
            If Not isAllowed(UserId, ReqAuthId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        strFromDate = Now.AddMonths(-24).ToString("yyyy/MM/dd")
        strToDate = Now.ToString("yyyy/MM/dd")
        strFromDate2 = Now.AddMonths(-12).ToString("yyyy/MM/dd")
        strToDate2 = Now.ToString("yyyy/MM/dd")

        ' This runs on first load only, so postbacks keep the user's edited dates and dropdown
        ' choice; the report row stays hidden until a search.
        If Not Page.IsPostBack Then
            FillinDate()
            BindList()
            trReport.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Writes defaults from two months ago to today as year/month/day without zero padding, which
    ''' Search_Click and the detail binders read back with CDate under the server culture. AddMonths
    ''' clamps the day to the target month's length, so on the 31st, with a 30-day month two months
    ''' back, the start day is 30.
    ''' </summary>
    Sub FillinDate()
        Dim strCurYear, strCurMonth, strCurDay, strCurDate As String
        Dim strFromYear, strFromMonth, strFromDay, strFromDate As String
        strCurYear = Now.Year.ToString
        strCurMonth = Now.Month.ToString
        strCurDay = Now.Day.ToString
        strCurDate = strCurYear & "/" & strCurMonth & "/" & strCurDay
        TxtToDate.Text = strCurDate


        strFromYear = (Now.AddMonths(-2).Year.ToString)
        strFromMonth = (Now.AddMonths(-2).Month.ToString)
        strFromDay = (Now.AddMonths(-2).Day.ToString)
        strFromDate = strFromYear & "/" & strFromMonth & "/" & strFromDay
        TxtFromDate.Text = strFromDate
    End Sub

    ''' <summary>
    ''' Lists groups with isDel=0 for the dropdown, with the GUID as value and the name as text.
    ''' Users failing the isAllowed check for id 17 see only groups whose OwnerId is their own.
    ''' </summary>
    Sub BindList()

        Dim dsListName As DataSet
        Dim strSql As String
        Dim UserId As Integer
        UserId = Session("UserId")

        strSql = "SELECT GroupGUID, GroupName FROM tblGroup WHERE isDel=0 "
        If Not isAllowed(UserId, 17) Then
            strSql = strSql & " AND OwnerId = '" & UserId & "' "
        End If
        strSql = strSql & " Order By GroupName"

        dsListName = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSql)

        DdList.DataSource = dsListName
        DdList.DataTextField = "GroupName"
        DdList.DataValueField = "GroupGUID"
        DdList.DataBind()
    End Sub


    Private Sub Search_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Search.Click
        Dim strGroupGuid As String
        Dim strGroupName As String
        Dim intGroupId As Integer
        Dim strNetGain As String

        Dim dtFromDate As Date
        Dim dttoDate As Date

        Dim intSub As Integer
        Dim intUnSub As Integer
        Dim intBounce As Integer
        Dim intNetGain As Integer

        Dim paraMeters(5) As SqlClient.SqlParameter

        strGroupGuid = DdList.SelectedValue

        ' With no selected value, as with an empty dropdown, the page is left unchanged.
        If strGroupGuid = "" Then Exit Sub

        ' Clearing the labels and hiding dgDetail keeps a detail view from an earlier search from
        ' showing beside new counts.
        LbNote.Text = ""
        trReport.Visible = True
        dgDetail.Visible = False

        LbInfo.Text = ""

        ' CDate parses with the server culture and throws on text it cannot read. The group id is
        ' looked up from the GUID, then used to fetch the name.
        dtFromDate = CDate(TxtFromDate.Text)
        dttoDate = CDate(TxtToDate.Text)
        intGroupId = GetGroupId(strGroupGuid)


        strGroupName = GetOneString("SELECT GroupName FROM tblGroup WHERE GroupId='" & intGroupId & "'")

        paraMeters(0) = New SqlClient.SqlParameter("@GroupId", intGroupId)
        paraMeters(1) = New SqlClient.SqlParameter("@FromDate", dtFromDate)
        paraMeters(2) = New SqlClient.SqlParameter("@ToDate", dttoDate)

        ' The three Int output parameters carry the counts back from Proc_GroupSubscription;
        ' ExecuteNonQuery returns no rows, so their Value is read after the call.
        paraMeters(3) = New SqlClient.SqlParameter("@Subscriber", SqlDbType.Int)
        paraMeters(3).Direction = ParameterDirection.Output

        paraMeters(4) = New SqlClient.SqlParameter("@UnSuber", SqlDbType.Int)
        paraMeters(4).Direction = ParameterDirection.Output

        paraMeters(5) = New SqlClient.SqlParameter("@Returned", SqlDbType.Int)
        paraMeters(5).Direction = ParameterDirection.Output

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_GroupSubscription", paraMeters)

        intSub = paraMeters(3).Value
        intUnSub = paraMeters(4).Value
        intBounce = paraMeters(5).Value


        ' These Text values are the state that the count click handlers compare with "0" on a
        ' later postback.
        LbutSub.Text = intSub.ToString
        LbutUnSub.Text = intUnSub.ToString
        LbutBounce.Text = intBounce.ToString
        LbListName.Text = strGroupName

        ' For example, 120 subscribers, 15 unsubscribers and 5 bounces give 100, shown as "+ 100";
        ' a result of -7 shows as "- 7", and zero as plain "0".
        intNetGain = intSub - intUnSub - intBounce

        If intNetGain > 0 Then
            strNetGain = "+ " & intNetGain.ToString
        ElseIf intNetGain = 0 Then
            strNetGain = intNetGain.ToString
        Else
            strNetGain = "- " & Math.Abs(intNetGain).ToString
        End If

        LbNetGain.Text = strNetGain
    End Sub


    Private Sub LbutSub_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LbutSub.Click
        LbInfo.Text = ""
        LbNote.Text = ""

        Dim strCount As String

        strCount = LbutSub.Text.Trim
        ' The check uses the count from the last search, but BindDetail reads the dropdown and
        ' date boxes as they are now.
        If strCount <> "0" Then
            LbInfo.Text = "view detail of subscribers"
            LbNote.Text = " <br> note: only show top 2000, for complete list, please use list/export function"
            BindDetail(False)
        Else
            dgDetail.Visible = False
            LbInfo.Text = "no data available"
        End If
    End Sub

    Private Sub LbutUnSub_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LbutUnSub.Click
        dgDetail.Visible = False
        LbInfo.Text = ""
        LbNote.Text = ""

        Dim strCount As String
        strCount = LbutUnSub.Text.Trim

        If strCount <> "0" Then
            BindDetail(True)
            LbInfo.Text = "view detail of UNsubscribers"
            LbNote.Text = " <br> note: only show top 2000, for complete list, please use list/export function"
        Else
            dgDetail.Visible = False
            LbInfo.Text = "no data available"
        End If

    End Sub

    Sub BindDetail(ByVal isUnSub As Boolean)
        Dim paraMeters(3) As SqlClient.SqlParameter

        Dim strGroupGuid As String
        Dim intGroupId As Integer

        Dim dtFromDate As Date
        Dim dttoDate As Date

        Dim DrSub As SqlClient.SqlDataReader

        strGroupGuid = DdList.SelectedValue
        dtFromDate = CDate(TxtFromDate.Text)
        dttoDate = CDate(TxtToDate.Text)
        intGroupId = GetGroupId(strGroupGuid)

        paraMeters(0) = New SqlClient.SqlParameter("@GroupId", intGroupId)
        paraMeters(1) = New SqlClient.SqlParameter("@FromDate", dtFromDate)
        paraMeters(2) = New SqlClient.SqlParameter("@ToDate", dttoDate)

        paraMeters(3) = New SqlClient.SqlParameter("@isUnSub", isUnSub)


        DrSub = SqlHelper.ExecuteReader(strConnect, CommandType.StoredProcedure, "Proc_SubscriptionDetail", paraMeters)
        dgDetail.DataSource = DrSub
        dgDetail.DataBind()
        DrSub.Close()
        dgDetail.Visible = True
    End Sub

    ''' <summary>
    ''' Takes the same steps as BindDetail for bounced addresses, calling Proc_ReturnDetail without
    ''' a flag.
    ''' </summary>
    Sub BindDetailReturn()
        Dim paraMeters(3) As SqlClient.SqlParameter

        Dim strGroupGuid As String
        Dim intGroupId As Integer

        Dim dtFromDate As Date
        Dim dttoDate As Date

        Dim DrSub As SqlClient.SqlDataReader

        strGroupGuid = DdList.SelectedValue
        dtFromDate = CDate(TxtFromDate.Text)
        dttoDate = CDate(TxtToDate.Text)
        intGroupId = GetGroupId(strGroupGuid)

        paraMeters(0) = New SqlClient.SqlParameter("@GroupId", intGroupId)
        paraMeters(1) = New SqlClient.SqlParameter("@FromDate", dtFromDate)
        paraMeters(2) = New SqlClient.SqlParameter("@ToDate", dttoDate)


        DrSub = SqlHelper.ExecuteReader(strConnect, CommandType.StoredProcedure, "Proc_ReturnDetail", paraMeters)
        dgDetail.DataSource = DrSub
        dgDetail.DataBind()
        DrSub.Close()
        dgDetail.Visible = True
    End Sub


    Private Sub LbutBounce_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LbutBounce.Click
        LbInfo.Text = ""
        LbNote.Text = ""
        Dim strCount As String
        strCount = LbutBounce.Text.Trim

        ' A count of "0" from the last search shows the message instead of querying.
        If strCount <> "0" Then
            LbInfo.Text = "view detail of bounced email"
            LbNote.Text = " <br> note: only show top 2000, for complete list, please use list/export function"
            BindDetailReturn()
        Else
            dgDetail.Visible = False
            LbInfo.Text = "no data available"
        End If

    End Sub

End Class
