Imports System.Web
Imports System.Web.Caching
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

''' <summary>
''' Lists campaigns in a paged DataGrid and limits the rows and action columns according to the
''' user's rights.
''' </summary>
Public Class NewsletterView
    Inherits System.Web.UI.Page

    Protected WithEvents NewsletterList As System.Web.UI.WebControls.DataGrid

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Without a UserId the visitor goes to Login.aspx, and without right 16 to AuthError.aspx; the
    ''' redirect ends the request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim MyRight As Integer = 16
        If Session("UserId") Is Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = Session("UserId")
            If Not isAllowed(UserId, MyRight) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        ' Binds only on the first load; paging postbacks rebind through PageChange.
        If Not Page.IsPostBack Then
            BindData()
        End If
    End Sub

    Public Sub BindData()
        Dim UserId As Integer = Session("UserId")
        Dim StrSql As String
        StrSql = "SELECT * FROM vwCampaign"
        ' Users lacking right 17 see only campaigns whose OwnerId is their own id; the list is
        ' always ordered newest CamId first.
        If Not isAllowed(UserId, 17) Then
            StrSql = StrSql & " WHERE OwnerId ='" & UserId & "' "
        End If
        StrSql = StrSql & " Order By CamId DESC"

        Dim ds As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, StrSql)
        NewsletterList.DataSource = ds
        NewsletterList.DataBind()

        ' Columns are hidden by fixed index, so reordering the grid's columns changes which right
        ' guards which column. Right 10 hides column 6, right 9 (the one NewsletterSend3 demands)
        ' hides column 5, and right 8 hides column 4.
        If Not isAllowed(UserId, 10) Then
            NewsletterList.Columns(6).Visible = False
        End If

        If Not isAllowed(UserId, 9) Then
            NewsletterList.Columns(5).Visible = False
        End If

        If Not isAllowed(UserId, 8) Then
            NewsletterList.Columns(4).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it must be attached to the grid's page-change event elsewhere. It
    ''' sets the new index and then rebinds, because the DataGrid needs its data source again to
    ''' render another page.
    ''' </summary>
    Sub PageChange(ByVal sender As Object, ByVal e As DataGridPageChangedEventArgs)
        NewsletterList.CurrentPageIndex = e.NewPageIndex
        BindData()
    End Sub

    Private Sub NewsletterList_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles NewsletterList.ItemCreated
        ' Puts a "Page nr.:" label in front of the page links in the pager row's first cell.
        If e.Item.ItemType = ListItemType.Pager Then
            Dim Pager As TableCell = CType(e.Item.Controls(0), TableCell)

            Dim txtLabel As String = "<br>Page nr.: "
            Pager.Controls.AddAt(0, New LiteralControl(txtLabel))
        End If
    End Sub

    ''' <summary>
    ''' Builds markup for the grid. It returns an empty string for "no"; otherwise it returns a
    ''' clock icon whose tooltip shows StrSchedule, plus a delete link to NewsletterScheduleDel.aspx
    ''' that carries the campaign GUID behind a confirm dialog. Any exception is swallowed, and the
    ''' function then returns Nothing, which renders as empty text.
    ''' </summary>
    Function ShowSchedule(ByVal StrSchedule As String, ByVal fCamGuid As System.Guid) As String
        Try
            If StrSchedule = "no" Then
                ShowSchedule = ""
            Else
                Dim strReturn As String
                strReturn = "<img src=""img/clock.gif"" width=16 height=16 alt=""sheduled on: " & StrSchedule & """" & " border=0>"
                strReturn = strReturn & "&nbsp;&nbsp;"
                strReturn = strReturn & "<a href=""NewsletterScheduleDel.aspx?id=" & fCamGuid.ToString & """" & " onClick=" & """" & "return confirm('are you sure to delete this schedule?');" & """" & "><img src=""img/Delete.gif"" border=""0"" alt=""remove schedule""></a>"
                strReturn = strReturn & "&nbsp;&nbsp;"
                ShowSchedule = strReturn
            End If
        Catch ex As Exception
        End Try
    End Function

End Class
