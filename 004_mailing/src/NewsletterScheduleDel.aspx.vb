Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient


''' <summary>
''' Cancels pending schedules for the campaign in the "id" query value, then returns to
''' NewsletterView.aspx. It never renders output of its own.
''' </summary>
Public Class NewsletterScheduleDel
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
        ' check rights
        Dim right As Integer = 9       ' This page needs rights 9
        If (Session("UserId") = Nothing) Then
            Response.Redirect("Login.aspx")
        Else
            Dim userId As Integer = CInt(Session("UserId"))
            If Not isAllowed(userId, right) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        Dim strCamGuid As String
        Dim CamId As Integer
        Dim strSql As String

        strCamGuid = Request.QueryString("id").Trim
        ' Quotes in the guid are doubled to keep it inside the SQL literal.
        CamId = GetOneInt("SELECT CamId FROM tblCampaign WHERE CamGuid='" + strCamGuid.Replace("'", "''") + "'")

        ' Only schedules with isDone = 0 are removed; completed ones stay as a record.
        strSql = "DELETE FROM tblSchedule WHERE isDone =0 AND CamId='" + CStr(CamId) + "'"
        ExecuteSql(strSql)

        Response.Redirect("NewsletterView.aspx")

    End Sub

End Class
