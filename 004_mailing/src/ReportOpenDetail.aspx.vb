Imports Microsoft.ApplicationBlocks.Data

Public Class ReportOpenDetail
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents dgOpen As System.Web.UI.WebControls.DataGrid
    Protected WithEvents ErrMsg As System.Web.UI.WebControls.Label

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
        Dim strOpenDate As String
        Dim intCamId As Integer
        Dim intCount As Integer

        Dim DS As DataSet
        Dim strSql As String


        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            UserId = Session("UserId")
            If Not isAllowed(UserId, ReqAuthId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        strCamGuid = Request.QueryString("Id").Trim
        strOpenDate = Request.QueryString("OpenDate").Trim
        intCamId = GetOneInt("SELECT CamId FROM tblCampaign WHERE CamGuid='" & strCamGuid.Replace("'", "''") & "'")

        strSql = "SELECT Count(OpenId) FROM tblOpen WHERE CamId='" & intCamId & "' AND dbo.DateOnly(OpenTime)='" & strOpenDate.Replace("'", "''") & "'"
        intCount = GetOneInt(strSql)

        If intCount > 5000 Then
            ErrMsg.Text = "too many records, only show top 5000"
        End If

        strSql = "SELECT TOP 5000 EmailAddress, OpenTime, OpenIp FROM vwOpenView WHERE CamId='" & intCamId & "' AND dbo.DateOnly(OpenTime) = '" & strOpenDate.Replace("'", "''") & "'"

        DS = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSql)

        dgOpen.DataSource = DS
        dgOpen.DataBind()

    End Sub

End Class
