Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class ListImportAdd
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents enter As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents CkStrConnect As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TxtConnect As System.Web.UI.WebControls.TextBox
    Protected WithEvents TrConnection As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents TrNext As System.Web.UI.HtmlControls.HtmlTableRow

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        'authication and authorization
        Dim FeatureId As Integer = 3 'featureId=3 is "send mailing"

        'authoriaztion begin ******************************************
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = Session("UserId")
            If Not isAllowed(UserId, FeatureId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        'authorization end *************************************
        If Not Me.Page.IsPostBack Then
            TrConnection.Visible = False
            TrNext.Visible = False
        End If
    End Sub

    Private Sub CkStrConnect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CkStrConnect.CheckedChanged
        TrConnection.Visible = CkStrConnect.Checked 'strconnect controll
        TrNext.Visible = CkStrConnect.Checked ' next button control
        If TxtConnect.Text.Trim = "" Then
            TxtConnect.Text = "your connection string here."
        End If
    End Sub

    Private Sub enter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles enter.Click
        'test if can make ole connection to the string and if can get list of tables
        Dim strConnect As String = TxtConnect.Text.Trim()

        Dim TestCon As New TestConnection
        TestCon.ConnectionString = strConnect
        TestCon.TestOle()
        If Not TestCon.IsOk Then
            Label1.Text = "invalid connection string <br><br>" & TestCon.ErrMsg
            Exit Sub
        End If
        Session("strOrgCon") = strConnect
        Response.Redirect("ListImportAddPre.aspx")

    End Sub
End Class
