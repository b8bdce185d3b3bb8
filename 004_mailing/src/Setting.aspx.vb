''' <summary>
''' Sends each user to the first settings page their permissions allow.
''' </summary>
Public Class Setting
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
        If Session.Item("UserId") Is Nothing Then
            ' The redirect ends the request, so the cast below never sees an empty session.
            Response.Redirect("Login.aspx")
        End If

        Dim intUserId As Integer
        intUserId = CType(Session.Item("UserId"), Integer)
        ' Order sets priority: permission 13 wins over 14 and 15; with none the user gets
        ' AuthError.aspx.
        If isAllowed(intUserId, 13) = True Then
            Response.Redirect("SettingProfile.aspx")
        ElseIf isAllowed(intUserId, 14) = True Then
            Response.Redirect("SettingGlobal.aspx")
        ElseIf isAllowed(intUserId, 15) = True Then
            Response.Redirect("SettingRole.aspx")
        Else
            Response.Redirect("AuthError.aspx")
        End If
    End Sub

End Class
