Public Class MemberRemove
    Inherits System.Web.UI.Page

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        'Check Login
        Dim IntFunId As Integer = 7
        If Session("UserId") Is Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim IntLoginId As Integer = Session("UserId")
            If isAllowed(IntLoginId, IntFunId) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        'Remove user from group
        Dim StrEmailId As String = Request.QueryString("id").Trim
        Dim IntEmailId As Integer = Decrypt(StrEmailId)
        Dim StrGroupGUID As String = Request.QueryString("g").Trim
        Dim IntGroupId As Integer = GetGroupId(StrGroupGUID)
        If Not isAllowed(CInt(Session("UserId")), 17) AndAlso CInt(Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteScalar(strConnect, CommandType.Text, "SELECT COUNT(*) FROM tblGroup WHERE GroupId = @GroupId AND OwnerId = @OwnerId", New SqlClient.SqlParameter("@GroupId", IntGroupId), New SqlClient.SqlParameter("@OwnerId", CInt(Session("UserId"))))) = 0 Then
            Response.Redirect("AuthError.aspx")
        End If

        ' Back Querystring information
        Dim SearchBy As String = Request.QueryString("s").Trim
        Dim Keyword As String = Request.QueryString("k").Trim
        Dim PageNr As String = Request.QueryString("p").Trim

        Dim StrCategory As String = Request.QueryString("c").Trim

        Dim Sql As String = "DELETE FROM tblEmailGroupLink WHERE EmailId='" & IntEmailId & "' AND GroupId='" & IntGroupId & "'"
        ExecuteSql(Sql)

        ' Back to search page
        Dim StrUrl As String = "MemberSearch.aspx?c=" & Web.HttpUtility.UrlEncode(StrCategory) & "&g=" & Web.HttpUtility.UrlEncode(StrGroupGUID) & "&k=" & Web.HttpUtility.UrlEncode(Keyword) & _
                "&s=" & Web.HttpUtility.UrlEncode(SearchBy) & _
                "&p=" & PageNr
        Response.Redirect(StrUrl)

    End Sub
End Class
