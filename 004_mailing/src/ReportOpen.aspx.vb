Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Shows a paged report of one campaign's rows in tblOpen to signed-in users who pass isAllowed.
''' Page_Load turns the id query value, a campaign guid, into the campaign's numeric id and name. It
''' counts distinct open days to size the pages, binds Proc_ReportOpenPerPage's rows to dgOpen and
''' writes page links into NavLabel. Each link reloads this page with the same id and a new PageNr.
''' </summary>
Public Class ReportOpen
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents dgOpen As System.Web.UI.WebControls.DataGrid
    Protected WithEvents CamName As System.Web.UI.WebControls.Label
    Protected WithEvents NavLabel As System.Web.UI.WebControls.Label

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
        Dim UserId As Integer
        Dim ReqAuthId As Integer = 10 ' _ReportOpen
        Dim strCamGuid As String
        Dim intCamId As Integer
        Dim strSqlCount As String
        Dim strSqlCamName As String
        Dim PageNr As Integer
        Dim PageCount As Integer
        Dim PageSize As Integer
        Dim intDayCount As Integer
        Dim DS As DataSet
        Dim strCamName As String
        Dim strNav As String ' navigation
        Dim strCamGuidUrl As String
        Dim intLower As Integer
        Dim intUPper As Integer
        Dim intIndex As Integer
        Dim paraMeters(1) As SqlClient.SqlParameter


        ' A one-argument Response.Redirect ends the request, so the code below runs only for a
        ' user with a session id who passes isAllowed.
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            UserId = Session("UserId")
            If Not isAllowed(UserId, ReqAuthId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        ' The id value must be present in the query string; doubling its quotes keeps the guid
        ' within the SQL string literal in both lookups.
        strCamGuid = Request.QueryString("id").Trim
        intCamId = GetOneInt("SELECT CamId FROM tblCampaign WHERE CamGuid='" & strCamGuid.Replace("'", "''") & "'")

        strSqlCamName = "SELECT CamName FROM tblCampaign WHERE CamGuid='" & strCamGuid.Replace("'", "''") & "'"
        strCamName = GetOneString(strSqlCamName)
        CamName.Text = strCamName

        If Request.QueryString("PageNr") <> Nothing Then
            PageNr = CInt(Request.QueryString("PageNr"))
        Else
            PageNr = 1
        End If

        ' A non-numeric PageNr fails in CInt; zero or negative values fall back to page 1.
        If PageNr < 1 Then
            PageNr = 1
        End If

        PageSize = 50

        strSqlCount = "SELECT Count(DISTINCT(dbo.DateOnly(OpenTime))) FROM tblOpen WHERE CamId='" & intCamId & "'"
        intDayCount = GetOneInt(strSqlCount)

        ' The / operator yields a Double that Int floors: 120 days give Int(2.4)+1 = 3 pages, and
        ' 0 days give 1. PageSize serves only here; the procedure is not given it.
        PageCount = Int(intDayCount / PageSize) + 1
        If PageNr > PageCount Then PageNr = PageCount

        paraMeters(0) = New SqlClient.SqlParameter("@PageNr", PageNr)
        paraMeters(1) = New SqlClient.SqlParameter("@CamId", intCamId)

        DS = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "Proc_ReportOpenPerPage", paraMeters)

        dgOpen.DataSource = DS
        dgOpen.DataBind()

        ' The link block starts at the tens at or below PageNr: 23 gives links 20 to 30, while 5
        ' gives 0, raised to 1 below, so links 1 to 10.
        intLower = Int(PageNr / 10) * 10
        intUPper = intLower + 10
        strNav = "page: "
        ' UrlEncode escapes the guid for the query string, then HtmlEncode escapes that result for
        ' the quoted href attribute.
        strCamGuidUrl = Server.HtmlEncode(Server.UrlEncode(strCamGuid))

        If intLower >= 10 Then
            strNav = strNav + " <a href=""ReportOpen.aspx?id=" & strCamGuidUrl & "&PageNr=" & PageNr - 1 & """>" & "<< previous</a> "
        End If

        If intLower = 0 Then intLower = 1
        For intIndex = intLower To intUPper
            If intIndex > PageCount Then
                Exit For
            End If
            strNav = strNav & "&nbsp;&nbsp; " & "<a href=""ReportOpen.aspx?id=" & strCamGuidUrl & "&PageNr=" & intIndex & """>" & " " & intIndex & " </a> " & "&nbsp;&nbsp;"
        Next

        ' The next link jumps past the block, while previous steps back one page: with PageNr 23
        ' and 40 pages, previous goes to 22 and next to 31.
        If intUPper < PageCount Then
            strNav = strNav + " <a href=""ReportOpen.aspx?id=" & strCamGuidUrl & "&PageNr=" & intUPper + 1 & """>" & "next >></a> "
        End If

        NavLabel.Text = strNav
    End Sub

End Class
