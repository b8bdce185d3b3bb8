Imports System.Web.Mail
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
''' <summary>
''' Lets a user edit a profile: their own by default, or another user's when the uid query value is
''' given. Rights decide who may open the page (13), edit others (17), and change the user name and
''' role (15). InitPage and BindData fill the form from a Profile object, and SaveData validates the
''' input and writes it back through Profile.update.
''' </summary>
Public Class SettingProfile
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
    ''' Requires a session user with right 13. The form is filled only on the first request, so
    ''' postbacks keep what the user typed.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sOperation As Integer = 13
        Dim sCurrentUser As Integer
        If Session("UserId") Is Nothing Then
            Response.Redirect("Login.aspx")
        Else
            sCurrentUser = Session("UserId")
            If isAllowed(sCurrentUser, sOperation) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        If Page.IsPostBack = False Then
            Me.InitPage()
        End If
    End Sub

    Sub InitPage()
        Dim intUid As Integer
        Dim intCurrentUser As Integer = Session("UserId")
        ' A non-empty uid targets another user and needs right 17; CInt throws on a non-numeric
        ' value.
        If Request.QueryString("uid") <> "" Then
            intUid = CInt(Request.QueryString("uid"))
            If Not isAllowed(intCurrentUser, 17) Then
                Response.Redirect("AuthError.aspx")
            End If
        Else
            intUid = intCurrentUser
        End If
        Me.BindData(intUid)
        ' Without right 15 the role and user name controls are shown but disabled; SaveData
        ' applies the same rule when saving.
        If isAllowed(intCurrentUser, 15) Then
            DdRole.Enabled = True
            TxtUserName.Enabled = True
        Else
            DdRole.Enabled = False
            TxtUserName.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Repeats InitPage's choice of target user on each postback, including the right-17 check,
    ''' because the target is not kept between requests. Response.Redirect ends the request, so the
    ''' value is returned only when access is allowed.
    ''' </summary>
    Function CurrentUserId()
        Dim intUid As Integer
        If Request.QueryString("uid") <> "" Then
            intUid = CInt(Request.QueryString("uid"))
            Dim intCurrentUser As Integer = Session("UserId")
            If Not isAllowed(intCurrentUser, 17) Then
                Response.Redirect("AuthError.aspx")
            End If
        Else
            intUid = Session("UserId")
        End If
        Return intUid
    End Function

    ''' <summary>
    ''' Loads the Profile for the given id and copies each field into its control, including the
    ''' password into its text box, then selects the stored role.
    ''' </summary>
    Sub BindData(ByVal sUserId As Integer)
        Dim objProfile As Profile
        objProfile = New Profile
        objProfile.UserId = sUserId
        objProfile.LoadData()
        TxtUserName.Text = objProfile.UserName
        TxtPassword.Text = objProfile.Password
        TxtFirstName.Text = objProfile.FirstName
        TxtLastName.Text = objProfile.LastName
        TxtCompany.Text = objProfile.Company
        TxtFromName.Text = objProfile.FromName
        TxtFromEmail.Text = objProfile.FromEmail
        TxtDefaultUrl.Text = objProfile.DefaultUrl
        CkClickTracking.Checked = objProfile.ClickTracking
        CkOpenDetection.Checked = objProfile.OpenDetection
        Me.BindRole(objProfile.RoleId)
    End Sub

    Sub BindRole(ByVal sRoleId As Integer)
        Dim strQuery As String
        strQuery = "SELECT RoleId, RoleName FROM tblRole order by RoleName"
        Dim myReader As SqlDataReader
        ' The reader is closed right after DataBind, which has already copied the rows into the
        ' list items.
        myReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strQuery)
        DdRole.DataSource = myReader
        DdRole.DataValueField = "RoleId"
        DdRole.DataTextField = "RoleName"
        DdRole.DataBind()
        myReader.Close()
        ' Uses the index RoleIndex returns for the stored role id, so the list must be bound
        ' before this line.
        DdRole.SelectedIndex = RoleIndex(sRoleId)

    End Sub

    ''' <summary>
    ''' Both update buttons run the same SaveData.
    ''' </summary>
    Private Sub Update1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Update1.Click
        Me.SaveData()

    End Sub

    Private Sub update2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles update2.Click
        Me.SaveData()
    End Sub

    Sub SaveData()
        UpdateStatus.Text = ""
        ErrDes.Text = ""

        Dim sUserName As String = TxtUserName.Text.Trim
        Dim sPassword As String = TxtPassword.Text.Trim
        Dim sFirstName As String = TxtFirstName.Text.Trim
        Dim sLastName As String = TxtLastName.Text.Trim
        Dim sCompany As String = TxtCompany.Text.Trim
        Dim sFromName As String = TxtFromName.Text.Trim
        Dim sFromEmail As String = TxtFromEmail.Text.Trim
        Dim sDefaultUrl As String = TxtDefaultUrl.Text.Trim
        Dim sClickTracking As Boolean = CkClickTracking.Checked
        Dim sOpenDetection As Boolean = CkOpenDetection.Checked
        ' CInt throws if the role list has no selected value.
        Dim sRoleId As Integer = CInt(DdRole.SelectedValue)
        ' Posted values for the disabled fields are replaced by the target user's stored user name
        ' and role, so they take effect only with right 15.
        If Not isAllowed(Session("UserId"), 15) Then
            ' role and user name are changed only with right 15, as the page shows them
            Dim objStored As New Profile
            ' Uses the same target user as the save below, so the stored values come from the
            ' profile being edited.
            objStored.UserId = CurrentUserId()
            objStored.LoadData()
            sUserName = objStored.UserName
            sRoleId = objStored.RoleId
        End If
        If Not IsValidEmail(sFromEmail) Then
            ErrDes.Text = "FromEmail needs to be a valid email address"
            Exit Sub
        End If
        If sDefaultUrl <> "" AndAlso sDefaultUrl.ToLower.IndexOf("http") = -1 Then
            ErrDes.Text = "DefaultUrl needs to start with http://"
            Exit Sub
        End If

        ' Every field is set from the form, or from the stored values for user name and role,
        ' before update is called.
        Dim objProfile As Profile
        objProfile = New Profile
        objProfile.UserId = CurrentUserId()
        objProfile.UserName = sUserName
        objProfile.Password = sPassword
        objProfile.FirstName = sFirstName
        objProfile.LastName = sLastName
        objProfile.Company = sCompany
        objProfile.FromName = sFromName
        objProfile.FromEmail = sFromEmail
        objProfile.DefaultUrl = sDefaultUrl
        objProfile.ClickTracking = sClickTracking
        objProfile.OpenDetection = sOpenDetection
        objProfile.RoleId = sRoleId
        objProfile.update()
        ' Shows the save time converted to UTC in the server's default date format.
        UpdateStatus.Text = "<b>record has been updated on: " & Now.ToUniversalTime() & "</b>"
    End Sub


End Class
