Public Class Report
    Inherits System.Web.UI.Page

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        End If
        Dim intUserId As Integer = Session("UserId")
        If isAllowed(intUserId, 10) Then
            Response.Redirect("ReportActivity.aspx")
        ElseIf isAllowed(intUserId, 12) Then
            Response.Redirect("ReportSubscription.aspx")
        ElseIf isAllowed(intUserId, 11) Then
            Response.Redirect("ReportBounced.aspx")
        Else
            Response.Redirect("AuthError.aspx")
        End If

    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

End Class
