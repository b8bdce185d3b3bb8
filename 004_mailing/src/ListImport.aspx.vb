Imports System.Web.UI
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
''' <summary>
''' Page where a user picks a target list and an import format, then is sent to the page that
''' handles that format.
''' </summary>
Public Class ListImport
    Inherits System.Web.UI.Page


    Protected WithEvents enter As System.Web.UI.WebControls.Button
    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdFormat As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法位于代码编辑器中，且只能使用
        '代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents HlAdd As System.Web.UI.WebControls.HyperLink

    ''' <summary>
    ''' Applies the same session and ImportList permission checks as the other import pages.
    ''' Controls are bound only on the first load, so postbacks keep the user's choices.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim nAction As Integer = mailing.Action.ImportList
        Dim userId As Integer
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            userId = Session("UserId")
            If Not isAllowed(userId, nAction) Then
                Response.Redirect("AuthError.aspx")
            End If

        End If
        If Not Page.IsPostBack Then
            BindData()
        End If
    End Sub

    ''' <summary>
    ''' Lists are filtered as on the export page: undeleted groups, limited to the user's own unless
    ''' they hold ViewUserGroup.
    ''' </summary>
    Sub BindData()

        Dim userid As Integer = Session("UserId")

        Dim strSql As String = "SELECT GroupGUID, GroupName FROM tblGroup WHERE isDel=0 "
        If Not isAllowed(userid, Action.ViewUserGroup) Then
            strSql += " AND OwnerId = '" & userid & "' "
        End If

        strSql += " Order By GroupName"

        Dim ds As DataSet = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(strconnect, CommandType.Text, strSql)
        DdList.DataSource = ds
        DdList.DataTextField = "GroupName"
        DdList.DataValueField = "GroupGUID"
        DdList.DataBind()

        ' The keys "csv" and "excel" are the values enter_Click tests, while the values are
        ' display text only. Which entry sits at SelectedIndex 1 follows the Hashtable's
        ' enumeration order, not the order of the Add calls.
        Dim hash As New Hashtable
        hash.Add("csv", "csv/txt format")
        hash.Add("excel", "Ms Excel 97-2002")
        DdFormat.DataSource = hash
        DdFormat.DataValueField = "Key"
        DdFormat.DataTextField = "Value"
        DdFormat.SelectedIndex = 1
        DdFormat.DataBind()
        Dim selectedValue As String
        selectedValue = DdList.SelectedValue
        ' With no lists, the button and link are disabled, so no import can start without a target
        ' list.
        If selectedValue = "" Then
            Label1.Text = "You need to create a list first before you can import data."
            enter.Enabled = False
            HlAdd.Enabled = False
        End If

    End Sub

    Private Sub enter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles enter.Click
        Dim listGuid As String
        listGuid = DdList.SelectedValue
        ' The empty check is repeated on click to cover a post made while no list exists.
        If listGuid = "" Then
            Label1.Text = "Error: no list is selected, you may need to create a list first."
        Else
            Dim tempFormat As String = DdFormat.SelectedValue
            ' The list GUID travels in the query string to the chosen page. Any other format value
            ' leaves the user on this page with no message.
            If tempFormat = "excel" Then
                Response.Redirect("ListImportExcel.aspx?id=" & listGuid)
            ElseIf tempFormat = "csv" Then
                Response.Redirect("ListImportCsv.aspx?id=" & listGuid)
            End If
        End If

    End Sub
End Class
