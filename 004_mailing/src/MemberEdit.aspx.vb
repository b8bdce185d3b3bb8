Imports System.Web
Imports System.Web.UI
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports qqMail.Public.Mailing

''' <summary>
''' Code-behind for the page that edits one mailing-list member, chosen by the encrypted "id"
''' query-string value, and manages which of the owner's groups that member belongs to.
''' </summary>
Public Class MemberEdit
    Inherits System.Web.UI.Page

    Protected WithEvents MemberUpdate As System.Web.UI.WebControls.Button
    Protected WithEvents ErrDes As System.Web.UI.WebControls.Label
    Protected WithEvents TxtFirstName As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtLastName As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents IsFemale As System.Web.UI.WebControls.RadioButton
    Protected WithEvents IsMale As System.Web.UI.WebControls.RadioButton
    Protected WithEvents isUnknown As System.Web.UI.WebControls.RadioButton
    Protected WithEvents TxtCompany As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtPostCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtCity As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtCountry As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtOtherInfo1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtOtherInfo2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents DgExists As System.Web.UI.WebControls.DataGrid
    Protected WithEvents DdAvailable As System.Web.UI.WebControls.DropDownList
    Protected WithEvents BolisHtml As System.Web.UI.WebControls.CheckBox
    Protected WithEvents AddNew As System.Web.UI.WebControls.Button
    Protected WithEvents MemberUpdate2 As System.Web.UI.WebControls.Button
    Protected WithEvents TxtCategory As System.Web.UI.WebControls.TextBox
    Protected WithEvents LbErr As System.Web.UI.WebControls.Label
    Protected WithEvents Datagrid1 As System.Web.UI.WebControls.DataGrid

    ''' <summary>
    ''' Holds the member id after a decrypt and re-encrypt round trip, so the value is URL-safe; it
    ''' is protected so the page markup can read it.
    ''' </summary>
    Protected EncryptEmailId As String

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request. The session and permission check comes first, so a request without a
    ''' UserId is redirected before the query string is read.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim thisPageId As Integer = 7
        ' A missing UserId sends the user to the login page; otherwise the user must hold the
        ' right for this page, whose id is 7 in the isAllowed check.
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim iUserId As Integer = CType(Session("UserId"), Int32)
            If isAllowed(iUserId, thisPageId) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        ' Reading the id here means every request, postback or not, needs an "id" value in the
        ' query string.
        Dim cryptvalue As String = Request.QueryString("id").Trim()
        Dim EmailId As Integer = Decrypt(cryptvalue)
        EncryptEmailId = Encrypt(EmailId)

        ' The grid, drop-down and text boxes are bound only on the first request. On postback the
        ' controls keep their state, so the user's edits are not overwritten before the click
        ' handlers read them.
        If Not Page.IsPostBack Then
            BindGroup()
            BindData()
        End If
    End Sub

    ''' <summary>
    ''' Fills the form from a Subscriber loaded by the decrypted id, and locks the email box because
    ''' SaveData sends that address back unchanged.
    ''' </summary>
    Public Sub BindData()
        ' Input: EmailId
        ' Comment: Request the member information from server and display it on UI
        Dim cryptvalue As String
        cryptvalue = Request.QueryString("id").Trim()

        Dim thisSub As Subscriber = New Subscriber

        thisSub.EmailId = Decrypt(cryptvalue)

        thisSub.LoadData()
        TxtFirstName.Text = thisSub.FirstName
        TxtLastName.Text = thisSub.LastName
        TxtEmail.Text = thisSub.EmailAddress
        TxtEmail.Enabled = False
        TxtEmail.ReadOnly = True

        ' Sex is stored as 0 for female and 1 for male; any other value shows as unknown, which
        ' SaveData then writes back as 2.
        If thisSub.Sex = 0 Then
            IsFemale.Checked = True
        ElseIf thisSub.Sex = 1 Then
            IsMale.Checked = True
        Else
            isUnknown.Checked = True
        End If

        TxtCompany.Text = thisSub.Company
        TxtAddress.Text = thisSub.Address
        TxtPostCode.Text = thisSub.PostCode
        TxtCity.Text = thisSub.City
        TxtCountry.Text = thisSub.Country
        TxtOtherInfo1.Text = thisSub.OtherInfo1
        TxtOtherInfo2.Text = thisSub.OtherInfo2
    End Sub

    ''' <summary>
    ''' Runs two queries keyed on the decrypted id. The first lists the groups the member is already
    ''' in (for DgExists). The second lists the non-deleted groups of the same owner that the member
    ''' has not joined yet (for DdAvailable).
    ''' </summary>
    Public Sub BindGroup()
        Dim thisOwnerId As Integer = CType(Session("UserId"), Int32)
        Dim cryptvalue As String = Request.QueryString("id").Trim()
        Dim EmailId As Integer = Decrypt(cryptvalue)

        Dim strSql As String
        strSql = "SELECT GroupGuid, GroupName, isHtml, CategoryId FROM vwEmailIdGroup WHERE EmailId='" & EmailId & "'"

        Dim dsExists As DataSet
        dsExists = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSql)
        DgExists.DataSource = dsExists
        DgExists.DataBind()


        Dim dsAvailable As DataSet
        Dim strCommand As String
        ' The owner comes from the email address row, not from the session, so the offered groups
        ' are those of the member's owner.
        strCommand = "SELECT GroupGuid, GroupName FROM tblGroup WHERE isDel=0 AND OwnerId=(SELECT OwnerId FROM tblEmailAddress WHERE EmailId='" & EmailId & _
            "') AND GroupId not in (SELECT GroupId FROM vwEmailIdGroup WHERE EmailId='" & EmailId & "')"
        dsAvailable = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strCommand)

        DdAvailable.DataSource = dsAvailable
        DdAvailable.DataTextField = "GroupName"
        ' The drop-down value is the group GUID, not the numeric id; AddNew_Click maps it back
        ' with GetGroupId.
        DdAvailable.DataValueField = "GroupGuid"
        DdAvailable.DataBind()
    End Sub

    ''' <summary>
    ''' Turns an integer id into query-string form: the number as text, encrypted by qqCrypt, then
    ''' URL-encoded so characters such as "+" or "/" survive in a link.
    ''' </summary>
    Function Encrypt(ByVal IntInput As Integer) As String
        Dim IntegerString As String = CStr(IntInput)
        Dim oqqCrypt As qqCrypt = New qqCrypt()
        Dim strEncrypt As String
        strEncrypt = oqqCrypt.EncryptString(IntegerString)
        strEncrypt = HttpUtility.UrlEncode(strEncrypt)
        Return (strEncrypt)
    End Function

    ''' <summary>
    ''' Adds the member to the group selected in DdAvailable, with the HTML flag and category taken
    ''' from the form.
    ''' </summary>
    Private Sub AddNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddNew.Click
        Dim thisGuid As String = DdAvailable.SelectedValue
        ' An empty drop-down gives an empty SelectedValue, and then nothing is inserted.
        If thisGuid <> "" Then
            Dim thisGroupId As Integer = GetGroupId(thisGuid)
            Dim cryptvalue As String = Request.QueryString("id").Trim()
            Dim EmailId As Integer = Decrypt(cryptvalue)

            Dim bisHtml As Boolean = BolisHtml.Checked

            Dim iCategoryId As Integer
            Dim strCategoryId As String
            strCategoryId = TxtCategory.Text.Trim
            ' A blank category means -1. A non-blank value that fails IsRightCategory shows a
            ' message and returns before any insert. For example, "3" becomes 3 and "" becomes -1.
            If strCategoryId <> "" Then
                If IsRightCategory(strCategoryId) Then
                    iCategoryId = CType(strCategoryId, Int32)
                Else
                    LbErr.Text = "Category id must be a number >=1, you may let it blank, default is -1"
                    Exit Sub
                End If
            Else
                iCategoryId = -1
            End If

            ' In VB the bound 3 gives four slots, indices 0 to 3, one for each stored-procedure
            ' parameter.
            Dim InsertParams(3) As SqlParameter
            InsertParams(0) = New SqlParameter("@GroupId", thisGroupId)
            InsertParams(1) = New SqlParameter("@isHtml", bisHtml)
            InsertParams(2) = New SqlParameter("@EmailId", EmailId)
            InsertParams(3) = New SqlParameter("@CategoryId", iCategoryId)
            SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SubscriberToGroup", InsertParams)
            ' Rebinding moves the new group from the drop-down to the grid, because BindGroup's
            ' second query excludes groups the member already has.
            BindGroup()
            SetFocus(TxtCategory)
        End If
    End Sub

    ''' <summary>
    ''' Both update buttons run the same Validation then SaveData sequence.
    ''' </summary>
    Private Sub MemberUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MemberUpdate.Click
        If Validation() = True Then
            SaveData()
        End If
    End Sub

    Private Sub MemberUpdate2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MemberUpdate2.Click
        If Validation() = True Then
            SaveData()
        End If
    End Sub
    ''' <summary>
    ''' Copies the form into a new Subscriber with the decrypted id and calls Update. A blank text
    ''' box leaves its property at whatever the new Subscriber holds, rather than setting it to an
    ''' empty string.
    ''' </summary>
    Public Sub SaveData()
        ' Comment: Save the information to server, then Response.Redirect to confirmation windows
        Dim Address, City, Company, Country, EmailAddress, FirstName, LastName, OtherInfo1, OtherInfo2, PostCode As String
        Dim SexSelected As Integer
        Dim cryptvalue As String = Request.QueryString("id").Trim()
        Dim EmailId As Integer = Decrypt(cryptvalue)

        FirstName = TxtFirstName.Text
        LastName = TxtLastName.Text
        EmailAddress = TxtEmail.Text

        ' The radio buttons map to the same 0, 1 and 2 codes that BindData reads.
        If IsFemale.Checked = True Then
            SexSelected = 0
        ElseIf IsMale.Checked = True Then
            SexSelected = 1
        Else
            SexSelected = 2
        End If

        Company = TxtCompany.Text
        Address = TxtAddress.Text
        PostCode = TxtPostCode.Text
        City = TxtCity.Text
        Country = TxtCountry.Text
        OtherInfo1 = TxtOtherInfo1.Text
        OtherInfo2 = TxtOtherInfo2.Text

        Dim thisSub As Subscriber

        thisSub = New Subscriber

        thisSub.EmailId = EmailId

        If FirstName <> "" Then
            thisSub.FirstName = FirstName
        End If

        If LastName <> "" Then
            thisSub.LastName = LastName
        End If

        thisSub.EmailAddress = EmailAddress

        thisSub.Sex = SexSelected

        If Company <> "" Then
            thisSub.Company = Company
        End If

        If Address <> "" Then
            thisSub.Address = Address
        End If

        If PostCode <> "" Then
            thisSub.PostCode = PostCode
        End If

        If City <> "" Then
            thisSub.City = City
        End If

        If Country <> "" Then
            thisSub.Country = Country
        End If

        If OtherInfo1 <> "" Then
            thisSub.OtherInfo1 = OtherInfo1
        End If

        If OtherInfo2 <> "" Then
            thisSub.OtherInfo2 = OtherInfo2
        End If

        thisSub.Update()
        thisSub = Nothing

        ' Response.Redirect with a URL alone ends the current response, so no code runs after this
        ' line.
        Response.Redirect("MemberEditDone.aspx")
    End Sub

    Public Function Validation() As Boolean
        ' Input: None
        ' Output: Boolean (whether the information the user input is acceptable and saveable)

        Return True
    End Function

    ''' <summary>
    ''' Emits a startup script that focuses the control in the browser. It relies on the rendered
    ''' element id matching ctrl.ID. The fixed key "focus" means a second registration on the same
    ''' request is ignored.
    ''' </summary>
    Private Sub SetFocus(ByVal ctrl As Control)
        Dim focusScript As String = "<SCRIPT language='javascript'>document.getElementById('" _
        + ctrl.ID + "').focus() </SCRIPT>"

        ' Add the javascript at the startup
        RegisterStartupScript("focus", focusScript)

    End Sub
End Class
