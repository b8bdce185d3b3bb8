Public Class List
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

    ''' <summary>
    ''' Sends the user to the first list page they may use, in the order view, add, import, sign-up
    ''' form, export. With none allowed, it goes to AuthError.aspx.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If Session("UserId") = Nothing Then
            ' Redirect ends the request, so the code below never runs without a session user.
            Response.Redirect("Login.aspx")
        End If

        Dim UserId As Integer = CInt(Session("UserId"))

        ' The order matters. A user with several rights always lands on the earliest page in this
        ' chain.
        If isAllowed(UserId, AuthFunctionEnum.Manage_Recipient_list) Then
            Response.Redirect("ListView.aspx")
        ElseIf isAllowed(UserId, AuthFunctionEnum.Add_Email_Address) Then
            Response.Redirect("ListAdd.aspx")
        ElseIf isAllowed(UserId, AuthFunctionEnum.Import_Email_Address) Then
            Response.Redirect("ListImport.aspx")
        ElseIf isAllowed(UserId, AuthFunctionEnum.Website_Sign_up_form_generate) Then
            Response.Redirect("ListSignUpForm.aspx")
        ElseIf isAllowed(UserId, AuthFunctionEnum.Export_Email_Address) Then
            Response.Redirect("ListExport.aspx")
        Else
            Response.Redirect("AuthError.aspx")
        End If

    End Sub

End Class
