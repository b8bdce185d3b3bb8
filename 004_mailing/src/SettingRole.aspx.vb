' Lists the roles in a bound table and lets a permitted user add a new role whose name is neither
' blank nor already used. Every request first requires a UserId in session and passes it to
' isAllowed with macro id 15, redirecting to the login or authorization-error page otherwise. The
' table is bound from tblRole on the first load only, and after a successful insert the click
' handler rebinds it so the new row shows.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Public Class SettingRole
    Inherits System.Web.UI.Page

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

        ' The session check runs before anything else, and Response.Redirect ends the request, so
        ' nothing below runs for a user who is not logged in.
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = Session("UserId")
            If isAllowed(UserId, MACRO_ID) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        ' On postbacks nothing is reloaded here, because the click handlers run after Page_Load
        ' and call BindData themselves once they have changed data.
        If (Not Page.IsPostBack) Then
            BindData()
        End If
    End Sub

    Sub BindData()
        Dim reader As SqlDataReader

        Dim strSql As String = "SELECT RoleId, RoleName FROM tblRole Order By RoleName"
        ' DataBind reads the reader forward once, so it is closed right after binding.
        reader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql)
        RoleTable.DataSource = reader
        RoleTable.DataBind()
        reader.Close()
    End Sub

    Private Sub AddNewRole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddNewRole.Click
        Dim strSql As String
        Dim strRoleName As String

        ' When Validation fails, the text box carries the error style and the page is redisplayed
        ' without an insert.
        If (Validation() = True) Then
            strRoleName = TxtNew.Text.Trim
            strSql = "INSERT INTO tblRole(RoleName) VALUES (@RoleName)"
            SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSql, New SqlParameter("@RoleName", strRoleName))
            BindData()
        End If
    End Sub

    Function Validation() As Boolean
        Dim bFlag As Boolean = True
        Dim strRoleName As String

        ' This trim matches the one in AddNewRole_Click, so "  Sales " is both checked and stored
        ' as "Sales".
        strRoleName = TxtNew.Text.Trim
        If strRoleName = "" Then
            TxtNew.CssClass = "inputzErr"
            ErrMsg.Text = "new role name can not be blank."
            bFlag = False
        Else
            If IsRoleNameExist(strRoleName) Then
                TxtNew.CssClass = "inputzErr"
                bFlag = False
            End If
        End If

        Return bFlag
    End Function

    Private Function IsRoleNameExist(ByVal fRoleName As String) As Boolean
        Dim bFound As Boolean
        bFound = False

        Dim strSql As String
        Dim Result As Integer
        strSql = "SELECT COUNT(RoleId) FROM tblRole WHERE RoleName = @RoleName"
        ' Counts the rows that have the same name: a count of 0 gives False and a count of 1 gives
        ' True.
        Result = Convert.ToInt32(SqlHelper.ExecuteScalar(strConnect, CommandType.Text, strSql, New SqlParameter("@RoleName", fRoleName)))

        If Result = 0 Then
            bFound = False
        ElseIf Result = 1 Then
            bFound = True
        End If

        Return bFound
    End Function
End Class
