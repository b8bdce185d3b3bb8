Public Class ReportClickDetail
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents dgClick As System.Web.UI.WebControls.DataGrid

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
        Const ActionId As Integer = 10
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = CType(Session("UserId"), Integer)
            If isAllowed(UserId, ActionId) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        Dim LinkGuid As String = Request.QueryString("id").Trim()
        Dim LinkId As Integer = GetOneInt("SELECT LinkId FROM tblLink WHERE LinkGuid='" & LinkGuid.Replace("'", "''") & "'")
        Dim SqlStr As String = "SELECT EmailAddress, ClickTime FROM vwClickView WHERE LinkId='" & LinkId & "'"
        Dim ds As DataSet
        ds = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(strConnect, CommandType.Text, SqlStr)
        dgClick.DataSource = ds
        dgClick.DataBind()
    End Sub

End Class
