''' <summary>
''' Collects the SQL Server name, login, password and database for a list import, checks that none
''' of them is blank, and builds an OLE DB connection string from them. The string is tried through
''' TestConnection: TestOle runs first, then IsOk and ErrMsg are read. On failure the error is shown
''' on the page. On success the string is stored in Session("strOrgCon") and the browser goes on to
''' ListImportAddPre.aspx. Page_Load sends users with no session to the login page and users without
''' the ImportList permission to the error page.
''' </summary>
Public Class ListImportSql
    Inherits System.Web.UI.Page
    Protected WithEvents TxtPass As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents LbMsg As System.Web.UI.WebControls.Label
    Protected WithEvents TxtUserId As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtDatabase As System.Web.UI.WebControls.TextBox
    Protected WithEvents upload As System.Web.UI.HtmlControls.HtmlInputButton

#Region "Web Form Designer Generated Code"

    'This call is required by the ASP.NET Web Form Designer.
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
        Dim nAction As Integer = mailing.Action.ImportList
        If Session("UserId") = Nothing Then
            ' The session check comes first so that isAllowed is only reached with a logged-in
            ' user; Response.Redirect ends the request, so no later code runs after either
            ' redirect.
            Response.Redirect("Login.aspx")
        ElseIf Not isAllowed(Session("UserId"), nAction) Then
            Response.Redirect("AuthError.aspx")
        End If
    End Sub

    Private Sub upload_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upload.ServerClick
        ' Every field is reset to the normal style before validating, so a field marked in red on
        ' an earlier postback is cleared once it is corrected.
        Me.TxtServer.CssClass = "inputz"
        Me.TxtUserId.CssClass = "inputz"
        Me.TxtPass.CssClass = "inputz"
        Me.TxtDatabase.CssClass = "inputz"
        Dim ServerName As String = Me.TxtServer.Text.Trim
        Dim loginName As String = Me.TxtUserId.Text.Trim
        Dim loginPass As String = Me.TxtPass.Text.Trim
        Dim DbName As String = Me.TxtDatabase.Text.Trim

        ' The checks run in a fixed order (server, login, password, database) and each exits on
        ' failure, so only the first blank field is marked and reported.
        If ServerName = "" Then
            Me.TxtServer.CssClass = "inputzErr"
            Me.LbMsg.Text = "Sql Server name can not be blank<br>"
            Exit Sub
        End If

        If loginName = "" Then
            Me.TxtUserId.CssClass = "inputzErr"
            Me.LbMsg.Text = "login name can not be blank<br>"
            Exit Sub
        End If

        If loginPass = "" Then
            Me.TxtPass.CssClass = "inputzErr"
            Me.LbMsg.Text = "Password can not be blank<br>"
            Exit Sub
        End If

        If DbName = "" Then
            Me.TxtDatabase.CssClass = "inputzErr"
            Me.LbMsg.Text = "Database name can not be blank<br>"
            Exit Sub
        End If


        ' the builder quotes each value, so a typed value cannot add keywords of its own
        Dim csb As New System.Data.Common.DbConnectionStringBuilder
        ' The SQLOLEDB provider makes this an OLE DB connection string, which matches the TestOle
        ' check made on it below.
        csb("Provider") = "SQLOLEDB"
        csb("Data Source") = ServerName
        csb("Initial Catalog") = DbName
        csb("User Id") = loginName
        csb("Password") = loginPass
        Dim strOrgCon As String = csb.ConnectionString

        Dim tsOle As New TestConnection
        tsOle.ConnectionString = strOrgCon
        tsOle.TestOle()
        If Not tsOle.IsOk Then
            Me.LbMsg.Text = "sorry, there is an error.<br>" & tsOle.ErrMsg
            Exit Sub
        End If

        ' The connection string is handed to the next page through the session; nothing is stored
        ' there unless the test connection succeeded.
        Session("strOrgCon") = strOrgCon
        Response.Redirect("ListImportAddPre.aspx")


    End Sub

End Class
