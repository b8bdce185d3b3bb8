Public Class ReportError
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents dgErrLog As System.Web.UI.WebControls.DataGrid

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
        Const ActionId As Integer = 18
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = CType(Session("UserId"), Integer)
            If isAllowed(UserId, ActionId) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        Dim SqlStr As String
        SqlStr = "SELECT TOP 100 ErrTime, ErrDes FROM tblErrLog Order By ErrTime DESC"
        Dim dr As System.Data.SqlClient.SqlDataReader
        dr = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, _
             CommandType.Text, SqlStr)
        Me.dgErrLog.DataSource = dr
        Me.dgErrLog.DataBind()
        dr.Close()
    End Sub

End Class
