Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

''' <summary>
''' Lets a signed-in user pick a target list and import options before the schema-mapping step.
''' Page_Load turns away visitors with no UserId in session or who fail isAllowed for feature 3,
''' then fills the dropdown on first load through BindGroup. ButNext_Click resolves the chosen
''' GroupGUID to a numeric id and optionally validates a category id typed by the user. It then
''' stores GroupId, Replace and Category in session, where ListImportAddSchema.aspx picks them up.
''' The category input row is shown or hidden by CkSubCategory_CheckedChanged.
''' </summary>
Public Class ListImportAddPre
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents CkReplace As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CkSubCategory As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TxtCategory As System.Web.UI.WebControls.TextBox
    Protected WithEvents TrCategory As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ButNext As System.Web.UI.WebControls.Button

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Protected WithEvents LbMsg As System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        'authication and authorization
        Dim FeatureId As Integer = 3 'featureId=3 is "send mailing"

        'authoriaztion begin ******************************************
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = Session("UserId")
            If Not isAllowed(UserId, FeatureId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        'authorization end *************************************

        If Not Me.Page.IsPostBack Then
            TrCategory.Visible = False
            CkSubCategory.Checked = False
            BindGroup()
        End If

    End Sub
    'get groups for displaying in drop down list
    Sub BindGroup()
        Dim UserId As Integer = Session("UserId")
        Dim strSql As String = "SELECT GroupGUID, GroupName FROM tblGroup WHERE isDel=0 "
        'If authorized to bind all groups, show all. Otherwise only owned
        If Not isAllowed(UserId, 17) Then
            strSql = strSql & " AND OwnerId = @OwnerId "
        End If

        strSql = strSql & " Order By GroupName"

        ' The @OwnerId parameter is supplied in both cases, and the query just ignores it when no
        ' owner filter was appended. The reader must stay open while DataBind reads its rows, so
        ' it is closed only afterwards.
        Dim dsReader As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql, New SqlParameter("@OwnerId", CStr(UserId)))
        DdList.DataSource = dsReader
        DdList.DataTextField = "GroupName"
        DdList.DataValueField = "GroupGUID"
        DdList.DataBind()
        dsReader.Close()
    End Sub

    Private Sub ButNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButNext.Click
        ' Cleared first so a category stored on an earlier click does not carry over when the box
        ' is now unchecked or validation below fails.
        Session("Category") = Nothing
        Dim GroupGuid As String = DdList.SelectedValue
        Dim GroupId As Integer = GetGroupId(GroupGuid)

        ' GetGroupId yields 0 for a GUID it cannot resolve, and the user stays on this page with
        ' the message.
        If GroupId = 0 Then
            LbMsg.Text = "there is an error with the list your select, please try again"
            Exit Sub
        End If

        If CkSubCategory.Checked Then
            Dim UserCategoryId As Integer
            Dim strCategory As String = TxtCategory.Text.Trim()
            ' IsNumeric accepts values such as "2.5", which CInt then rounds to 2. Values such as
            ' "0" or "-4" pass this test and are caught by the range check below.
            If strCategory = "" Or Not IsNumeric(strCategory) Then
                LbMsg.Text = "category id can not blank and must be a number."
                Exit Sub
            Else
                UserCategoryId = CInt(strCategory)
            End If

            If UserCategoryId < 1 Then
                LbMsg.Text = "category id must >=1"
                Exit Sub
            End If

            Session("Category") = UserCategoryId
        End If

        ' These three session values are the hand-off the schema page reads when it builds the
        ' import job.
        Session("GroupId") = GroupId
        Session("Replace") = CkReplace.Checked
        Response.Redirect("ListImportAddSchema.aspx")
    End Sub

    Private Sub CkSubCategory_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CkSubCategory.CheckedChanged
        ' Shows the category input row only while the box is checked, and clears any earlier
        ' validation message.
        TrCategory.Visible = CkSubCategory.Checked
        LbMsg.Text = ""
    End Sub
End Class
