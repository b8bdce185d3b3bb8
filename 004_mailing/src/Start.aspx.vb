Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class start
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
        Dim userId As Integer

        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        End If
        userId = Session("UserId")

        If isAllowed(userId, 1) Then
            Response.Redirect("ListView.aspx")
            Exit Sub
        ElseIf isAllowed(userId, 16) Then
            Response.Redirect("NewsletterView.aspx")
            Exit Sub
        ElseIf isAllowed(userId, 6) Then
            Response.Redirect("MemberSearch.aspx")
            Exit Sub
        ElseIf isAllowed(userId, 10) Then
            Response.Redirect("ReportActivity.aspx")
            Exit Sub

        ElseIf isAllowed(userId, 13) Then
            Response.Redirect("Setting.aspx")
            Exit Sub
        Else
            Response.Redirect("AuthError.aspx")
            Exit Sub
        End If


    End Sub

End Class
