Public Class Member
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
        '8. Manage member
        '7. add member
        '6. search member
        
        'get UserId from session
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        End If
        
        Dim UserId As Integer = CInt(Session("UserId"))
        If isAllowed(UserId, 6) Then
            Response.Redirect("MemberSearch.aspx")
        ElseIf isAllowed(UserId, 7) Then
            Response.Redirect("MemberAdd.aspx")
        else
            Response.Redirect("AuthError.aspx")
        End If
        
    End Sub

End Class
