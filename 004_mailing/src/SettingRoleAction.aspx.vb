' Edits which actions a role holds, for the role whose RoleId comes from the "id" query string.
' BindInfo fills two lists from the role-to-action links: Assigned gets the actions linked to the
' role and Available gets all the others, so each action shows in one of the two lists. Button1
' deletes the links for the selected Assigned items and Button2 inserts links for the selected
' Available items. Both then call BindInfo, so the changed actions move to the other list. Access
' is checked through the session UserId and isAllowed with id 15.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data
Public Class SettingRoleAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the name of the role for the current id and is reloaded on every request, postbacks
    ''' included. It is Protected so the page class that derives from this one can read it.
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

        '绑定
        If (Not Page.IsPostBack) Then
            ' The lists are bound on the first load only, and the button handlers rebind them
            ' after changing links because those handlers run after Page_Load.
            Call BindInfo()
        End If

        ' The If operator turns a missing "id" into an empty string instead of Nothing, so this
        ' lookup runs without failing.
        Dim RoleId As String = If(Request.QueryString.Item("id"), "")
        Dim strSql As String = "SELECT RoleName FROM tblRole WHERE RoleId=@RoleId"
        strRoleName = Convert.ToString(SqlHelper.ExecuteScalar(strConnect, CommandType.Text, strSql, New SqlParameter("@RoleId", RoleId)))

    End Sub

    Sub BindInfo()

        Dim reader1, reader2 As SqlDataReader
        Dim RoleId As String = If(Request.QueryString.Item("id"), "")

        Dim strSql As String = "SELECT ActionId, ActionName FROM tblAction WHERE ActionId in (SELECT ActionId FROM tblRoleAction WHERE RoleId = @RoleId) Order By ActionName"
        reader1 = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql, New SqlParameter("@RoleId", RoleId))
        Assigned.DataSource = reader1
        ' DataTextField shows the action name, while DataValueField keeps the ActionId in each
        ' ListItem.Value, where the button handlers read it back.
        Assigned.DataTextField = "ActionName"
        Assigned.DataValueField = "ActionId"
        Assigned.DataBind()
        reader1.Close()

        ' The NOT IN form of the same subquery returns the complement of the Assigned list, and
        ' both lists are sorted by ActionName.
        strSql = "SELECT ActionId, ActionName FROM tblAction WHERE ActionId not in (SELECT ActionId FROM tblRoleAction WHERE RoleId = @RoleId) Order By ActionName"
        reader2 = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql, New SqlParameter("@RoleId", RoleId))

        Available.DataSource = reader2
        Available.DataTextField = "ActionName"
        Available.DataValueField = "ActionId"
        Available.DataBind()
        reader2.Close()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim action As String
        Dim item As ListItem
        Dim RoleId As String = Request.QueryString.Item("id").Trim
        Dim strSql As String

        ' Each selected Assigned item removes one tblRoleAction row for this role; for example,
        ' selecting two actions runs two separate DELETE statements.
        For Each item In Assigned.Items
            If item.Selected() Then
                action = item.Value
                strSql = "DELETE FROM tblRoleAction WHERE RoleId=@RoleId and ActionId=@ActionId"
                SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSql, New SqlParameter("@RoleId", RoleId), New SqlParameter("@ActionId", action))
            End If
        Next

        Call Me.BindInfo()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim action As String
        Dim item As ListItem
        Dim RoleId As String = Request.QueryString.Item("id").Trim
        Dim strSql As String

        ' Inserts one link for each selected Available item. That list holds only actions not yet
        ' linked to the role when BindInfo last ran.
        For Each item In Available.Items
            If item.Selected() Then
                action = item.Value
                strSql = "Insert into tblRoleAction(RoleId, ActionId) VALUES(@RoleId, @ActionId)"
                SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSql, New SqlParameter("@RoleId", RoleId), New SqlParameter("@ActionId", action))
            End If
        Next

        ' Rebinding moves the newly inserted actions from Available to Assigned.
        Call Me.BindInfo()
    End Sub
End Class
