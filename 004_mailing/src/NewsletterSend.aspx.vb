' Lets a user with right 9 choose a campaign, a recipient group and an optional category filter
' before sending, then hands off to NewsletterSend2. On first load BindCampaign fills the campaign
' list, then uses the chosen campaign's GroupId to have BindList fill and preselect the group
' list. Choosing another campaign reloads the page with that campaign's CamGuid in the id query
' parameter, so binding always starts from the query string. The Send button validates the filter
' and stores the group GUID and a category clause in Session as GroupGuid and CategoryWhere. It
' then redirects with the campaign id.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web.UI.WebControls

Public Class NewsletterSend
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
    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents enter As System.Web.UI.WebControls.Button
    Protected WithEvents DdCampaign As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DdWhere As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TrCategory As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents CkCategory As System.Web.UI.WebControls.CheckBox
    Protected WithEvents LbErr As System.Web.UI.WebControls.Label
    Protected WithEvents TxtCategory As System.Web.UI.WebControls.TextBox

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' check rights
        Dim right As Integer = 9       ' This page needs rights 9
        If (Session("UserId") = Nothing) Then
            Response.Redirect("Login.aspx")
        Else
            Dim userId As Integer = CInt(Session("UserId"))
            If Not isAllowed(userId, right) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If


        ' Lists are bound only on first load. On postback they keep their items from view state,
        ' so the user's selections survive to enter_Click.
        If Not Me.Page.IsPostBack Then
            BindCampaign()
            TrCategory.Visible = False

            ' These operators are later inserted verbatim between CategoryId and the number, so
            ' each must be a valid SQL comparison.
            Dim myArr As New ArrayList
                myArr.Add(">")
                myArr.Add("=")
                myArr.Add("<")
                myArr.Add("<>")
            DdWhere.DataSource = myArr
            DdWhere.DataBind()

        End If
    End Sub
    ''' <summary>
    ''' The id query parameter, when present, is the campaign to preselect. Right 17 lifts the owner
    ''' filter so every campaign in the view is listed.
    ''' </summary>
    Sub BindCampaign()
        Dim strCurrentGuid As String
        If Request.QueryString("id") <> Nothing Then
            strCurrentGuid = Request.QueryString("id")
        End If
        Dim camDb As SqlDataReader
        Dim strSql As String
        Dim userId As Integer = CInt(Session("UserId"))

        strSql = "SELECT CamGuid, CamName FROM vwCampaign"
        If Not isAllowed(userId, 17) Then
            ' if not administrator, display only own campaigns
            strSql += " WHERE OwnerId ='" + CStr(userId) + "' "
        End If
        strSql += " Order By CamId DESC"
        camDb = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql)
        DdCampaign.DataSource = camDb
        DdCampaign.DataValueField = "CamGuid"
        DdCampaign.DataTextField = "CamName"
        ' SelectedIndex is set before DataBind, using the index GetCampaignIndex derives from the
        ' user and the requested GUID.
        DdCampaign.SelectedIndex = GetCampaignIndex(userId, strCurrentGuid)
        DdCampaign.DataBind()
        camDb.Close()

        ' With no id, the selection left after binding decides the group. An empty SelectedValue
        ' means the list has no items, so sending is disabled.
        If strCurrentGuid = "" Then

            Dim strCamGuid As String = DdCampaign.SelectedValue
            If strCamGuid = "" Then
                enter.Enabled = False
            Else
                Dim GroupId As Integer = GetOneInt("SELECT GroupId FROM tblCampaign WHERE CamGuid='" + strCamGuid + "'")
                BindList(GroupId)
            End If
        Else
            ' Quotes are doubled because the GUID from the query string is concatenated into the
            ' SQL text.
            Dim GroupId As Integer = GetOneInt("SELECT GroupId FROM tblCampaign WHERE CamGuid='" + strCurrentGuid.Replace("'", "''") + "'")
            BindList(GroupId)
        End If
    End Sub
    ''' <summary>
    ''' sGroupId does not filter the query. It only feeds GetListIndex to preselect the campaign's
    ''' own group among all visible non-deleted groups.
    ''' </summary>
    Sub BindList(ByVal sGroupId As Integer)
        If sGroupId = 0 Then sGroupId = 0
        Dim listDb As SqlDataReader
        Dim strSql As String
        Dim userId As Integer = CInt(Session("UserId"))
        strSql = "SELECT GroupGuid, GroupName FROM tblGroup WHERE isDel =0 "
        If Not isAllowed(userId, 17) Then
            ' if not administrator, display only own groups
            strSql += " AND OwnerId='" + CStr(userId) + "'"
        End If
        strSql += " Order By GroupName"

        listDb = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql)
        DdList.DataSource = listDb
        DdList.DataValueField = "GroupGuid"
        DdList.DataTextField = "GroupName"
        DdList.SelectedIndex = GetListIndex(userId, sGroupId)
        DdList.DataBind()
        listDb.Close()
    End Sub
    ''' <summary>
    ''' Applies only while the category filter is ticked. It returns False and sets LbErr for a
    ''' blank or non-numeric id, and the CDec attempt catches any conversion failure that IsNumeric
    ''' let through.
    ''' </summary>
    Private Function Validation() As Boolean
        Dim strNumber As String
        Dim blResult As Boolean = True
        If CkCategory.Checked Then
            strNumber = TxtCategory.Text.Trim

            If strNumber = "" Then
                LbErr.Text = "<br>category id can not be blank"
                blResult = False
            Else
                If Not IsNumeric(strNumber) Then
                    blResult = False
                    LbErr.Text = "<br>category id must be a number"
                Else
                    Try
                        Dim decNumber As Decimal = CDec(strNumber)
                    Catch ex As Exception
                        blResult = False
                        LbErr.Text = "<br>category id must be a number"
                    End Try
                End If
            End If
        End If
        Return blResult
    End Function

    Private Sub enter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles enter.Click
        Dim strGroupGuid, strWhere As String
        ' On failure the page re-renders with the LbErr message, and CategoryWhere is reset so a
        ' filter from an earlier attempt does not stay in Session.
        If Validation() = False Then
            Session("CategoryWhere") = "all"
            Exit Sub
        End If
        strGroupGuid = DdList.SelectedValue
        Session("GroupGuid") = strGroupGuid

        If CkCategory.Checked Then

            ' Builds the filter clause from the chosen operator and the number; with "<>" and 12
            ' the value is "CategoryId <> 12". Invariant formatting keeps a dot as the decimal
            ' separator whatever the server culture.
            strWhere = "CategoryId " + DdWhere.SelectedValue + " " + CDec(TxtCategory.Text.Trim).ToString(CultureInfo.InvariantCulture)
            Session("CategoryWhere") = strWhere
        Else
            ' "all" is the value stored when no category filter applies, matching what a failed
            ' validation leaves.
            Session("CategoryWhere") = "all"
        End If

        Dim strCurrentId, strUrl As String
        strCurrentId = DdCampaign.SelectedValue.ToString
        strUrl = "NewsletterSend2.aspx?id=" + strCurrentId
        Response.Redirect(strUrl)
    End Sub

    ''' <summary>
    ''' The category input row is shown only while the box is ticked.
    ''' </summary>
    Private Sub CkCategory_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CkCategory.CheckedChanged
        TrCategory.Visible = CkCategory.Checked
    End Sub

    ''' <summary>
    ''' Redirecting instead of rebinding puts the new campaign in the id parameter, so BindCampaign
    ''' reruns on a fresh load and preselects that campaign's group.
    ''' </summary>
    Private Sub DdCampaign_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DdCampaign.SelectedIndexChanged
        Dim strId, strUrl As String
        strId = Me.DdCampaign.SelectedValue
        strUrl = "NewsletterSend.aspx?id=" + strId
        Response.Redirect(strUrl)
    End Sub
End Class
