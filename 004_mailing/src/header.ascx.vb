' Builds the two-level navigation menu for the current user. Page_Load first binds the top menu
' from Proc_MenuGetUserHeader, then the sub menu from Proc_MenuGetUserSub filtered by TagId. The
' two item handlers turn each bound row into a link. TagId and SubTagId decide which links get the
' selected style, so the hosting page must set them before Load.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class header
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents MainMenu As System.Web.UI.WebControls.DataList
    Protected WithEvents SubMenu As System.Web.UI.WebControls.DataList
    Protected WithEvents HlSub As System.Web.UI.WebControls.HyperLink
    Protected WithEvents MainHlLink As System.Web.UI.WebControls.HyperLink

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
    ''' Stays 0 unless the hosting page sets it, in which case the sub menu is queried for tag 0.
    ''' </summary>
    Private m_TagId As Integer
    Private m_SubTagId As Integer

    #Region " Property "
    Public Property TagId() As Integer
        Get
            Return m_TagId
        End Get
        Set(ByVal Value As Integer)
            m_TagId = Value
        End Set
    End Property

    Public Property SubTagId() As Integer
        Get
            Return m_SubTagId
        End Get
        Set(ByVal Value As Integer)
            m_SubTagId = Value
        End Set
    End Property
    #End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        FillInHeader()
        FillInSub()
    End Sub

    Private Sub FillInHeader()
        ' If UserId is missing from the session, CInt converts Nothing to 0, so the query runs for
        ' user 0 instead of failing.
        Dim UserId As Integer = CInt(Session("UserId"))
        ' This SqlHelper overload takes plain values rather than SqlParameter objects and assigns
        ' them to the procedure's parameters in order, so UserId must stay the first argument.
        Dim DsNav As DataSet = SqlHelper.ExecuteDataset(strConnect, "Proc_MenuGetUserHeader", UserId)
        MainMenu.DataSource = DsNav
        MainMenu.DataBind()
    End Sub
    Private Sub FillInSub()
        Dim UserId As Integer = CInt(Session("UserId"))
        ' UserId and m_TagId fill the procedure's parameters by position, so swapping them would
        ' change the query.
        Dim DsNav As DataSet = SqlHelper.ExecuteDataset(strConnect, "Proc_MenuGetUserSub", UserId, m_TagId)
        SubMenu.DataSource = DsNav
        SubMenu.DataBind()
    End Sub

    Public Sub MainItem_Created(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        ' Header, footer and separator items carry no data row, so only data items are formatted.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            Dim hl As HyperLink = e.Item.FindControl("MainHlLink")
            Dim DbRow As DataRowView = e.Item.DataItem
            Dim TagText As String = CType(DbRow("TagName"), String)
            Dim Url As String = CType(DbRow("TagPageName"), String)
            Dim linkTagId As Integer = CType(DbRow("TagId"), Integer)

            hl.Text = TagText
            hl.NavigateUrl = Url
            ' For example, with TagId 3 the row whose TagId is 3 gets MenuTagLinkSel and every
            ' other row gets MenuTagLink.
            If linkTagId = m_TagId Then
                hl.CssClass = "MenuTagLinkSel"
            Else
                hl.CssClass = "MenuTagLink"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the same formatting to the sub menu, comparing each row's SubTagId with the SubTagId
    ''' property.
    ''' </summary>
    Public Sub Item_Created(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim hl As HyperLink = e.Item.FindControl("HlSub")
            Dim DbRow As DataRowView = e.Item.DataItem
            Dim TagText As String = CType(DbRow("SubTagName"), String)
            Dim Url As String = CType(DbRow("SubTagPageName"), String)
            Dim linkTagId As Integer = CType(DbRow("SubTagId"), Integer)

            hl.Text = TagText
            hl.NavigateUrl = Url
            If linkTagId = m_SubTagId Then
                hl.CssClass = "SubMenuTagLinkSel"
            Else
                hl.CssClass = "SubMenuTagLink"
            End If


        End If
    End Sub

End Class
