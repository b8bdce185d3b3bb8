' Creates a user account from a form after checking that the user name is filled in and unused and
' that the sender email is valid. Access is checked through the session UserId and isAllowed with
' id 15, and on the first load the role dropdown is filled from tblRole. Either of the two add
' buttons runs Validation. Only when it passes does the handler call SaveData, which copies the
' trimmed fields into a Profile and calls its Add, and then redirect to the user list.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Public Class SettingUserAdd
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

        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = Session("UserId")
            If isAllowed(UserId, MACRO_ID) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        If (Not Page.IsPostBack) Then
            InitPage()
        End If

    End Sub

    ''' <summary>
    ''' Fills the role dropdown sorted by name, with RoleId as each item's value so SaveData can
    ''' read it back.
    ''' </summary>
    Public Sub InitPage()
        '还是绑定下拉框 Role
        Dim reader As SqlDataReader

        Dim strSql As String = "SELECT RoleId, RoleName FROM tblRole order by RoleName"
        reader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql)
        DdRole.DataSource = reader
        DdRole.DataValueField = "RoleId"
        DdRole.DataTextField = "RoleName"
        DdRole.DataBind()
        reader.Close()
    End Sub

    ''' <summary>
    ''' Styles and messages are reset first, because the error state set on an earlier postback
    ''' would otherwise still show after the input is corrected.
    ''' </summary>
    Function Validation() As Boolean
        '内存验证
        TxtUserName.CssClass = "inputz"
        TxtFromEmail.CssClass = "inputz"
        ErrName.Text = ""
        ErrEmail.Text = ""

        Dim bFlag As Boolean = True
        Dim strUserName, strFromEmail As String

        strUserName = TxtUserName.Text.Trim
        strFromEmail = TxtFromEmail.Text.Trim
        ' The name and the email are checked independently, so one submit can flag both. For
        ' example, a taken name "bob" plus an empty email sets both error messages and returns
        ' False.
        If strUserName = "" Then
            TxtUserName.CssClass = "inputzErr"
            ErrName.Text = "user name can not be blank"
            bFlag = False
        Else
            '用户名已存在
            If isUserExists(strUserName) Then
                TxtUserName.CssClass = "inputzErr"
                ErrName.Text = "user name already exists"
                bFlag = False
            End If
        End If

        '验证邮箱的有效性
        If (strFromEmail = "") Or (IsValidEmail(strFromEmail) = False) Then
            ' Reached when the email is blank or IsValidEmail rejects it. VB's Or evaluates both
            ' sides, so IsValidEmail also runs on a blank value.
            TxtFromEmail.CssClass = "inputzErr"
            ErrEmail.Text = "fill in a right email address"
            bFlag = False
        End If
        Return bFlag
    End Function

    Function isUserExists(ByVal strInput As String) As Boolean
        Dim bFlag As Boolean = False
        Dim strSql As String = "SELECT COUNT(UserId) FROM tblUser WHERE UserName = @UserName"
        Dim Result As Integer
        ' Any nonzero count means the name exists: a count of 1 returns True and a count of 0
        ' returns False.
        Result = Convert.ToInt32(SqlHelper.ExecuteScalar(strConnect, CommandType.Text, strSql, New SqlParameter("@UserName", strInput)))
        If Result = 0 Then
            bFlag = False
        Else
            bFlag = True
        End If

        Return bFlag
    End Function

    ''' <summary>
    ''' Takes the same path as UserAdd_Click. The redirect comes only after SaveData, so a failed
    ''' validation redisplays the form with its error marks.
    ''' </summary>
    Private Sub UserAdd2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UserAdd2.Click
        If (Validation() = True) Then
            SaveData()
            Response.Redirect("SettingUserView.aspx")
        End If
    End Sub

    Private Sub UserAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UserAdd.Click
        If (Validation() = True) Then
            SaveData()
            Response.Redirect("SettingUserView.aspx")
        End If
    End Sub

    Sub SaveData()
        '数据获得
        Dim strUserName, strFirstName, strLastName, strCompany, strFromName, strFromEmail, strDefaultUrl As String
        Dim strPassword As String
        Dim ClickTracking As Boolean
        Dim OpenDetection As Boolean
        Dim RoleId As Integer

        strUserName = TxtUserName.Text.Trim
        ' The password is trimmed like every other text field, so leading or trailing spaces are
        ' dropped before the value reaches Profile.
        strPassword = TxtPassword.Text.Trim
        strFirstName = TxtFirstName.Text.Trim
        strLastName = TxtLastName.Text.Trim
        strCompany = TxtCompany.Text.Trim
        strFromName = TxtFromName.Text.Trim
        strFromEmail = TxtFromEmail.Text.Trim
        strDefaultUrl = TxtDefaultUrl.Text.Trim
        ClickTracking = CkClickTracking.Checked
        OpenDetection = CkOpenDetection.Checked

        ' CInt converts the selected RoleId and needs the dropdown bound by InitPage to have a
        ' selected item.
        RoleId = CInt(Me.DdRole.SelectedValue)

        '用户数据保存
        Dim pUser As New Profile
        With pUser
            .UserName = strUserName
            .Password = strPassword
            .FirstName = strFirstName
            .LastName = strLastName
            .Company = strCompany
            .FromName = strFromName
            .FromEmail = strFromEmail
            .DefaultUrl = strDefaultUrl
            .ClickTracking = ClickTracking
            .OpenDetection = OpenDetection
            .RoleId = RoleId
            ' Add is called only after every property is set, so it sees the complete record; the
            ' Profile reference is released afterwards.
            .Add()
        End With

        pUser = Nothing
    End Sub

End Class
