' Removes the role named by the "id" query string after the user picks another role to move it to.
' Page_Load checks the session and isAllowed, loads the role's name on every request, and on the
' first load fills the dropdown with every other role. RemoveRole_Click passes both ids to the
' stored procedure Proc_RoleDel and sends the user back to the role list.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class SettingRoleDel
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the name of the role being removed and is set on every request. It is Protected so the
    ''' page class that derives from this one can read it.
    ''' </summary>
    Protected strRoleName As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 此方法调用是 Web 窗体设计器所必需的
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '页面验证
        Const MACRO_ID As Integer = 15

        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = Session("UserId")
            If isAllowed(UserId, MACRO_ID) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        Dim strId As String
        strId = Request.QueryString.Item("id").Trim
        strRoleName = Convert.ToString(SqlHelper.ExecuteScalar(strConnect, CommandType.Text, "SELECT RoleName FROM tblRole WHERE RoleId = @RoleId", New SqlParameter("@RoleId", strId)))

        If (Not Page.IsPostBack) Then
            BindData()
        End If
    End Sub

    Sub BindData()
        Dim reader As SqlDataReader

        Dim strId As String
        strId = Request.QueryString.Item("id").Trim

        ' The role being removed is excluded, so it cannot be picked as its own target.
        Dim strSql As String = "SELECT RoleId, RoleName FROM tblRole WHERE RoleId <> @RoleId"
        reader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql, New SqlParameter("@RoleId", strId))
        DdRole.DataSource = reader
        DdRole.DataValueField = "RoleId"
        DdRole.DataTextField = "RoleName"
        DdRole.DataBind()
        reader.Close()
    End Sub

    Private Sub RemoveRole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveRole.Click
        Dim old, moveto As Integer
        Dim old_str As String = Request.QueryString.Item("id").Trim

        ' Both ids are converted to integers before they are passed as parameters.
        old = CInt(old_str)
        moveto = CInt(DdRole.SelectedValue.Trim)

        Dim parameters(1) As SqlParameter
        parameters(0) = New SqlParameter("@RoleId", old)
        parameters(1) = New SqlParameter("@MoveToId", moveto)

        ' The SqlParameter array becomes the argument list of the stored procedure call, supplying
        ' @RoleId and @MoveToId.
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_RoleDel", parameters)

        ' The redirect goes back to the list page, which reloads the roles on that new request.
        Response.Redirect("SettingRole.aspx")
    End Sub


End Class
