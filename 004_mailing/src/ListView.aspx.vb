Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Shows the non-deleted mailing lists in a sortable, paged DataGrid, with some columns hidden
''' according to the user's permissions.
''' </summary>
Public Class ListView
    Inherits System.Web.UI.Page
    Protected WithEvents TableList As System.Web.UI.WebControls.DataGrid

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

        Dim thisPageId As Integer = 1
        If Session("UserId") Is Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = CInt(Session("UserId"))
            If Not isAllowed(UserId, thisPageId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        ' The sort column is kept in ViewState and defaults to GroupName, so paging keeps the last
        ' chosen sort.
        If Me.ViewState("SortingKeyword") = "" Then
            Me.ViewState("SortingKeyword") = "GroupName"
        End If

        ' Postbacks rebind through SortOrder and PageChange instead, each using the stored sort.
        If Not Page.IsPostBack Then
            Me.BindList(Me.ViewState("SortingKeyword"))
        End If


    End Sub

    Sub BindList(ByVal strSort As String)
        Dim UserId As Integer = CInt(Session("UserId"))
        ' EmailNr is computed for each list by the database function dbo.GroupEmailNr.
        Dim sSql As String = "SELECT GroupId, GroupGUID, GroupName, GroupDescription, OwnerName, DoubleOptin, dbo.GroupEmailNr(GroupId) as EmailNr FROM vwGroup WHERE  isDel =0  "
        If Not isAllowed(UserId, 17) Then
            sSql &= " AND OwnerId = @OwnerId "
        End If
        ' ORDER BY cannot take a parameter, so the sort text is appended directly. It is accepted
        ' only if it contains word characters, spaces, commas, dots and square brackets; anything
        ' else becomes GroupName. For example, "GroupName DESC" is kept, while "GroupName;--" is
        ' replaced.
        If strSort Is Nothing OrElse Not Regex.IsMatch(strSort, "^[\w\s,\.\[\]]+$") Then
            strSort = "GroupName"
        End If
        sSql &= " Order By " & strSort

        Dim ds As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, sSql, New SqlClient.SqlParameter("@OwnerId", CStr(UserId)))
        Me.TableList.DataSource = ds
        Me.TableList.DataBind()

        ' The numbers are positions in TableList.Columns. Without permission 2, columns 6 and 7
        ' are hidden; without permission 6, column 5 is hidden. Reordering the grid's columns
        ' changes which ones these lines hide.
        If Not isAllowed(UserId, 2) Then
            Me.TableList.Columns(6).Visible = False
            Me.TableList.Columns(7).Visible = False
        End If
        If Not isAllowed(UserId, 6) Then
            Me.TableList.Columns(5).Visible = False
        End If


        ' The grid items were built during DataBind, and every later postback queries again, so
        ' the data set is not kept.
        ds.Clear()
        ds = Nothing

    End Sub

    Sub SortOrder(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs)
        ' The new sort is stored before rebinding so later page changes reuse it; the current page
        ' index is left as it is.
        Me.ViewState("SortingKeyword") = e.SortExpression.ToString()
        Me.BindList(Me.ViewState("SortingKeyword"))
    End Sub

    Sub PageChange(ByVal sender As Object, ByVal e As DataGridPageChangedEventArgs)
        ' The page index must be set before BindList, because DataBind renders the page that is
        ' current at that moment.
        Me.TableList.CurrentPageIndex = e.NewPageIndex
        Me.BindList(Me.ViewState("SortingKeyword"))
    End Sub

    Private Sub TableList_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles TableList.ItemCreated

        ' A "Page nr.:" label is inserted at position 0 of the pager cell, so it appears before
        ' the page links.
        If (e.Item.ItemType = ListItemType.Pager) Then

            Dim cellText As String
            Dim cell As TableCell = e.Item.Controls(0)
            cellText = "<br>Page nr.: "

            cell.Controls.AddAt(0, (New LiteralControl(cellText)))
        End If


    End Sub

    ''' <summary>
    ''' The number is turned into text, encrypted with qqCrypt, then URL-encoded so the result can
    ''' be placed in a query string.
    ''' </summary>
    Function Encrypt(ByVal IntInput As Integer) As String
        Dim strInput As String = CStr(IntInput)
        Dim q As New qqCrypt
        Encrypt = q.EncryptString(strInput)
        Encrypt = HttpUtility.UrlEncode(Encrypt)
    End Function

    Function Decrypt(ByVal EncryptedStr As String) As Integer

        Dim q As New qqCrypt
        Dim strPass As String = q.DecryptString(EncryptedStr)
        ' Returns 0 whenever the decrypted text is empty or not numeric; otherwise the number is
        ' converted with CInt.
        If strPass = "" Or strPass.Length = 0 Or Not IsNumeric(strPass) Then
            Return 0
        Else
            Return CInt(strPass)
        End If
    End Function
End Class
