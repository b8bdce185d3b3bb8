Imports Microsoft.ApplicationBlocks.Data

Public Class MemberSearch
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TxtKeyword As System.Web.UI.WebControls.TextBox
    Protected WithEvents Search As System.Web.UI.WebControls.Button
    Protected WithEvents TableList As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Pager As System.Web.UI.WebControls.Label
    Protected WithEvents DdSearchBy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdCategory As System.Web.UI.WebControls.DropDownList

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public QueryString As String = ""

    ''' <summary>
    ''' Any request without a session UserId is sent to the login page, and a user who fails the
    ''' isAllowed check for function 6 is sent to AuthError.aspx; Response.Redirect ends the
    ''' response, so the code below runs only for permitted users.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim IntFunId, IntLoginId As Integer
        IntFunId = 6
        If Session("UserId") Is Nothing Then
            Response.Redirect("Login.aspx")
        Else
            IntLoginId = Session("UserId")
            If isAllowed(IntLoginId, IntFunId) = False Then Response.Redirect("AuthError.aspx")
        End If

        'Put user code to initialize the page here
        If Me.Page.IsPostBack = False Then
            BindData()
        End If

        ' In VB, comparing a string to Nothing with = also matches an empty string, so a missing
        ' or blank g, s or p skips the results grid. Results are produced only by the GET request
        ' that Search_Click redirects to.
        If Request.QueryString("g") = Nothing Or _
        Request.QueryString("s") = Nothing Or _
        Request.QueryString("p") = Nothing Then
            Return
        End If

        GetPagingData()

    End Sub

    ''' <summary>
    ''' Fills the group, search-by and category dropdowns and preselects them from the query string
    ''' so a results page shows the search that produced it.
    ''' </summary>
    Public Sub BindData()
        Dim Rs As DataSet
        Dim IntLoginId As Integer = Session("UserId")
        Dim SqlGroup As String = "SELECT GroupGUID, GroupName FROM tblGroup WHERE isDel=0 "
        ' Users without function 17 only see groups whose OwnerId is their own id.
        If isAllowed(IntLoginId, 17) = False Then
            SqlGroup = SqlGroup & " AND OwnerId = '" & IntLoginId & "' "
        End If
        SqlGroup = SqlGroup & " Order By GroupName"

        Rs = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, SqlGroup)
        DdList.DataSource = Rs
        DdList.DataTextField = "GroupName"
        DdList.DataValueField = "GroupGUID"
        DdList.DataBind()

        ' Fill SearchBy options
        Dim List As New SortedList
        List.Add("EmailAddress", "Email address")
        List.Add("FirstName", "First Name")
        List.Add("LastName", "Last Name")
        DdSearchBy.DataSource = List
        DdSearchBy.DataTextField = "Value"
        DdSearchBy.DataValueField = "Key"
        DdSearchBy.DataBind()

        ' Check Group querystring.
        If Request.QueryString("g") <> Nothing Then
            Dim StrGroupGUID As String = Request.QueryString("g").Trim
            Dim IntGroupId As Integer = GetGroupId(StrGroupGUID)
            DdList.SelectedIndex = GetListIndex(IntLoginId, IntGroupId)
        End If

        ' Check searchby querystring
        If Request.QueryString("s") <> Nothing Then
            Dim SearchBy As String = Request.QueryString("s").Trim
            Dim Index As Integer
            ' Any value other than the first two keys falls through to index 2, LastName.
            If SearchBy = "EmailAddress" Then
                Index = 0
            ElseIf SearchBy = "FirstName" Then
                Index = 1
            Else
                Index = 2
            End If
            DdSearchBy.SelectedIndex = Index
        End If

        ' Bind Category
        BindCategory()

    End Sub

    ''' <summary>
    ''' Loads the categories of the group selected in DdList and then selects the category whose
    ''' number matches the c query value. It returns early when no group is selected or the group id
    ''' resolves to 0.
    ''' </summary>
    Public Sub BindCategory()
        Dim StrGroupGUID As String = DdList.SelectedValue
        If StrGroupGUID = "" Then Return
        Dim IntGroupId As Integer = GetGroupId(StrGroupGUID)
        If IntGroupId = 0 Then Return

        Dim List As New ArrayList
        List = AvailableCategory(IntGroupId)
        DdCategory.DataSource = List
        DdCategory.DataBind()

        ' Bind selected index
        If Request.QueryString("c") = Nothing Then Return 'nothing select
        Dim ObjTemp As Object = Request.QueryString("c").Trim
        If IsNumeric(ObjTemp) = False Then Return

        Dim IntQuery As Integer = CType(ObjTemp, Integer)
        Dim StrTemp As String
        Dim IntSelected As Integer = 0
        Dim I As Integer
        ' Non-numeric entries are skipped. If nothing matches, IntSelected stays 0 and the first
        ' category is shown. For example, with c=7 and list {"3","7"}, index 1 is selected.
        For I = 0 To List.Count - 1
            StrTemp = List(I)
            If IsNumeric(StrTemp) = False Then Continue For
            If IntQuery = CType(StrTemp, Integer) Then
                IntSelected = I
                Exit For
            End If
        Next

        DdCategory.SelectedIndex = IntSelected
    End Sub

    ''' <summary>
    ''' Counts the matches, clamps the requested page, binds that page from Proc_SearchPerPage and
    ''' builds the pager links. All inputs come from the query string.
    ''' </summary>
    Public Sub GetPagingData()
        Dim PerPage As Integer = 25
        Dim Sql As String
        Dim StrGroupGUID As String = Request.QueryString("g").Trim
        Dim IntGroupId As Integer = GetGroupId(StrGroupGUID)
        ' Without function 17, the group must be owned by the current user, or the request is
        ' redirected to AuthError.aspx.
        If Not isAllowed(CInt(Session("UserId")), 17) AndAlso CInt(SqlHelper.ExecuteScalar(strConnect, CommandType.Text, "SELECT COUNT(*) FROM tblGroup WHERE GroupId = @GroupId AND OwnerId = @OwnerId", New SqlClient.SqlParameter("@GroupId", IntGroupId), New SqlClient.SqlParameter("@OwnerId", CInt(Session("UserId"))))) = 0 Then
            Response.Redirect("AuthError.aspx")
        End If
        Dim Keyword As String = Request.QueryString("k").Trim
        Dim SearchBy As String = Request.QueryString("s").Trim
        ' Only known columns may be searched
        If SearchBy <> "EmailAddress" And SearchBy <> "FirstName" And SearchBy <> "LastName" Then SearchBy = "EmailAddress"
        Dim PageNr As Integer = Request.QueryString("p").Trim

        Dim StrCategory As String = Request.QueryString("c").Trim
        QueryString = "&c=" & Web.HttpUtility.UrlEncode(StrCategory) & "&g=" & Web.HttpUtility.UrlEncode(StrGroupGUID) & "&p=" & PageNr & _
            "&k=" & Web.HttpUtility.UrlEncode(Keyword) & _
            "&s=" & SearchBy

        ' Calculate total page of both data and paging links
        Sql = "SELECT COUNT(EmailId) FROM vwEmailGroup WHERE BadEmail=0 AND ReturnEmail=0 AND isBlock=0 AND GroupId = '" & IntGroupId & "' and " & SearchBy & " like '%" & Keyword.Replace("'", "''") & "%'"
        ' The category filter is added only when c is numeric, matching the DBNull choice for
        ' @CategoryId below.
        If StrCategory <> "" And IsNumeric(StrCategory) = True Then
            Sql = Sql & " and CategoryId=" & StrCategory
        End If

        Dim IntTotal As Integer = GetOneInt(Sql)
        ' For example, 60 matches give Int(2.4)+1 = 3 pages. PageNr is then forced into
        ' 1..PageTotal before the procedure is called.
        Dim PageTotal As Integer = Int(IntTotal / PerPage) + 1
        If PageNr < 1 Then PageNr = 1
        If PageNr > PageTotal Then PageNr = PageTotal

        ' Select data in Current page
        Dim Params(4) As SqlClient.SqlParameter ' Defines parameters array
        Params(0) = New SqlClient.SqlParameter("@GroupId", IntGroupId)
        Params(1) = New SqlClient.SqlParameter("@PageNr", PageNr)
        Params(2) = New SqlClient.SqlParameter("@SearchBy", SearchBy)
        Params(2).Size = 50
        Params(3) = New SqlClient.SqlParameter("@Keyword", Keyword)
        Params(3).Size = 300
        If IsNumeric(StrCategory) Then
            Params(4) = New SqlClient.SqlParameter("@CategoryId", CType(StrCategory, Integer))
        Else
            Params(4) = New SqlClient.SqlParameter("@CategoryId", DBNull.Value)
        End If

        Dim Dr As SqlClient.SqlDataReader
        Dr = SqlHelper.ExecuteReader(strConnect, CommandType.StoredProcedure, "Proc_SearchPerPage", Params)
        TableList.DataSource = Dr
        TableList.DataBind()

        ' Check delete permission
        Dim IntLoginId As Integer = Session("UserId")
        ' Columns 3 and 4 are the delete-related columns. They are hidden for users lacking
        ' function 7.
        If isAllowed(IntLoginId, 7) = False Then
            TableList.Columns(3).Visible = False
            TableList.Columns(4).Visible = False
        End If

        ' The grid has already read all rows during DataBind, so the reader can be closed here.
        Dr.Close()

        ' Paging Links
        Dim Point As Integer = Int(PageNr / 10) * 10
        Dim Finish As Integer = Point + 10

        Dim LinkQuery As String = "c=" & Web.HttpUtility.UrlEncode(StrCategory) & "&g=" & Web.HttpUtility.UrlEncode(StrGroupGUID) & "&s=" & SearchBy & "&k=" & Web.HttpUtility.UrlEncode(Keyword)
        Dim StrPage As String = "page nr.: "
        If Point >= 10 Then StrPage = StrPage & " <a href=""MemberSearch.aspx?" & LinkQuery & "&p=" & (Point - 1) & """><< previous</a> "
        ' Point is moved from 0 to 1 only after the previous-link test, so the first block has no
        ' "previous" link and lists pages 1 to 10.
        If Point = 0 Then Point = 1
        For i As Integer = Point To Finish
            If i > PageTotal Then Exit For
            StrPage = StrPage & "&nbsp;&nbsp; <a href=""MemberSearch.aspx?" & LinkQuery & "&p=" & i & """> " & i & " </a> &nbsp;&nbsp;"
        Next
        If Finish < PageTotal Then StrPage = StrPage & " <a href=""MemberSearch.aspx?" & LinkQuery & "&p=" & (Finish + 1) & """>next >></a> "
        StrPage = StrPage & "<br><br><b>&nbsp;&nbsp;&nbsp;" & IntTotal & " records found</b>"
        Pager.Text = StrPage

    End Sub

    ''' <summary>
    ''' Turns the form's selections into a GET request, always starting at page 1, so the results
    ''' URL can be bookmarked or paged. Only the keyword is URL-encoded here.
    ''' </summary>
    Private Sub Search_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Search.Click
        Dim StrGroupGUID As String = DdList.SelectedValue
        Dim Keyword As String = TxtKeyword.Text.Trim
        Dim SearchBy As String = DdSearchBy.SelectedValue
        Dim StrCategory As String = DdCategory.SelectedValue
        Dim StrUrl As String = "MemberSearch.aspx?g=" & StrGroupGUID & "&c=" & StrCategory & _
            "&k=" & Web.HttpUtility.UrlEncode(Keyword) & _
            "&s=" & SearchBy & "&p=1"
        Response.Redirect(StrUrl)
    End Sub

    ''' <summary>
    ''' Turns the integer into a string, encrypts it with qqCrypt, and URL-encodes the result so it
    ''' can be placed in a link's query string.
    ''' </summary>
    Public Function Encrypt(ByVal IntInput As Integer) As String
        Dim StrTemp As String = IntInput
        Dim C As New qqCrypt
        Dim StrEncrypted As String = C.EncryptString(StrTemp)
        StrEncrypted = Web.HttpUtility.UrlEncode(StrEncrypted)
        Return StrEncrypted
    End Function

    ''' <summary>
    ''' Rebinds the categories for the newly selected group. Category selection from c is then
    ''' reapplied from the current query string.
    ''' </summary>
    Private Sub DdList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DdList.SelectedIndexChanged
        BindCategory()
    End Sub
End Class
