Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class SettingUserDel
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
        Dim sqlPam() As SqlParameter
        Dim userId As Integer
        Dim intAuthId As Integer = 15

        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            userId = Session("UserId")
            If Not isAllowed(userId, intAuthId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        Dim delId As Integer = Request.QueryString("uid")

        ReDim sqlPam(0)
        sqlPam(0) = New SqlParameter("@UserId", delId)

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_UserDel", sqlPam)

        Response.Redirect("SettingUserView.aspx")

    End Sub

End Class
