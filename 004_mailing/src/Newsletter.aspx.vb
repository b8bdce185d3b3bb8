''' <summary>
''' Entry page that sends the user to the first page their rights allow.
''' </summary>
Public Class Newsletter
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
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        End If
        Dim userid As Integer = CType(Session("UserId"), Integer)
        ' Order matters: right 16 (view) wins over 8 (add), which wins over 9 (send). Users with
        ' none of these rights get the error page.
        If isAllowed(userid, 16) Then
            Response.Redirect("NewsletterView.aspx")
            Exit Sub
        End If
        If isAllowed(userid, 8) Then
            Response.Redirect("NewsletterAdd.aspx")
            Exit Sub
        End If
        If isAllowed(userid, 9) Then
            Response.Redirect("NewsletterSend.aspx")
            Exit Sub
        End If
        Response.Redirect("AuthError.aspx")
    End Sub

End Class
