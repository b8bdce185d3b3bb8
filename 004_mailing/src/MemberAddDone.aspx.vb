Public Class MemberAddDone
    Inherits System.Web.UI.Page

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim thisPageId As Integer = 7
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim iUserId As Integer = CType(Session("UserId"), Int32)
            If isAllowed(iUserId, thisPageId) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
    End Sub


End Class
