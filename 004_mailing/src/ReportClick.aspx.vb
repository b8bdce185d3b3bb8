Imports mailing.qqCrypt

Public Class ReportClick
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents dgSentLog As System.Web.UI.WebControls.DataGrid
    Protected WithEvents CamName As System.Web.UI.WebControls.Label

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
        Const RightId As Integer = 10
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = CType(Session("UserId"), Integer)
            If isAllowed(UserId, RightId) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        Dim CamGuid As String = Request.QueryString("id").Trim()
        Dim SqlClickStr As String
        SqlClickStr = "SELECT Count(ClickId) AS ClickTimes, LinkId, FullUrl FROM tblClick WHERE LinkId in (SELECT LinkId FROM tblLink WHERE CamId =(SELECT CamId FROM tblCampaign WHERE CamGuid ='" & CamGuid.Replace("'", "''") & "'))"
        SqlClickStr = "SELECT COUNT(ClickId) AS ClickTime, LinkId, LinkGuid, FullUrl FROM vwCamClick WHERE CamGuid='" & CamGuid.Replace("'", "''") & "' Group by LinkId, FullUrl, LinkGuid"
        Dim ds As DataSet
        ds = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(strConnect, CommandType.Text, SqlClickStr)
        dgSentLog.DataSource = ds
        dgSentLog.DataBind()
        Dim SqlStr As String = "SELECT CamName FROM tblCampaign WHERE CamGuid='" & CamGuid.Replace("'", "''") & "'"
        Dim CamName As String
        CamName = GetOneString(SqlStr)
        Me.CamName.Text = CamName
    End Sub

    Function Encrypt(ByVal IntInput As Integer) As String
        Dim StrInput As String = CStr(IntInput)
        Dim Crypt As New qqCrypt
        Dim Cyphered As String
        Cyphered = Crypt.EncryptString(StrInput)
        Cyphered = System.Web.HttpUtility.UrlEncode(Cyphered)
        Return Cyphered
    End Function
End Class
