Public Class ListImportOLE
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

        Dim thisPageId As Integer = 3
        If Session("UserId") Is Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = CInt(Session("UserId"))
            If Not isAllowed(UserId, thisPageId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

    End Sub

End Class
