Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Adds one subscriber to a list. Page_Load checks the session and right 7, and BindList fills the
''' list dropdown. A click on either add button then runs Validation, then SaveData, then redirects
''' to MemberAddDone.aspx.
''' </summary>
Public Class MemberAdd
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ID = "MemberAdd3"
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
        '8. Manage member
        '7. add member
        '6. search member

        Dim funcid As Integer
        funcId = 7

        'get UserId from session
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else 'check it against role
            Dim UserId As Integer
            UserId = CInt(Session("UserId"))
            ' funcId 7 is the add-member right. funcid and funcId are the same variable, because
            ' VB names ignore case.
            If Not(isAllowed(UserId, funcId))
                Response.Redirect("AuthError.aspx")
            End If 'end redirect
        End If
        
        ' The list is filled only on the first request, so a postback does not rebind the dropdown
        ' and reset the chosen list.
        If Not Page.IsPostBack Then
            BindList()
        End If
    End Sub

    Sub BindList()
        Dim dsGroup As DataSet
        Dim strSql, strInput As String
                
        Dim UserId As Integer = CInt(Session("UserId"))

        strSql = "SELECT GroupGUID, GroupName FROM tblGroup WHERE isDel=0 "
        ' Without right 17 (Action.ViewUserGroup) the query keeps only lists whose OwnerId is this
        ' user. With that right, every undeleted list is shown.
        If Not isAllowed(UserId, 17)
            strSql = strSql & " AND OwnerId = '" & CStr(UserId) & "' " 'only admin can access other people's list
        End If

        strSql = strSql & " Order By GroupName"
        
        dsGroup = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSql)
        DdList.DataSource = dsGroup
        DdList.DataTextField = "GroupName"
        DdList.DataValueField = "GroupGUID"
        DdList.DataBind()
        
        ' SelectedValue is "" only when the query returned no lists. Both add buttons are then
        ' disabled, so SaveData never runs without a group.
        strInput = DdList.SelectedValue
        If strInput = "" Then
            ErrDes.text = "you create a list first before you can add memeber to it. You have 0 list now."
            MemberAdd.Enabled =False
            MemberAdd2.Enabled = False
            Exit sub
        End If
    End Sub

    Function Validation() As Boolean
        Dim ErrMsg As String
        Dim bValid As Boolean = True
        Dim strEmail As string
        Dim temp As string

        ' The style is reset first, so a field marked in an earlier postback loses its error look
        ' once it passes.
        TxtEmail.CssClass = "inputz" 'reset this one
        'start verificaiton:
        strEmail = TxtEmail.Text
        if not IsValidEmail(strEmail) then
            TxtEmail.CssClass = "inputzErr"
            ' ErrMsg starts as Nothing, and VB concatenation treats that as "", so the message is
            ' just the text added here.
            ErrMsg = ErrMsg & "not a valid email address"        
            bValid = false
        end if
                
        temp = TxtCategory.Text
        if temp <> "" then
            if not IsRightCategory(temp) then
                bValid =false
                ErrMsg = ErrMsg & "<<br>category must be a number >=1, you may let it blank."
            end if
        end if

        ' The message is written even when the input is valid, which clears one left from an
        ' earlier attempt.
        ErrDes.text = ErrMsg
       
        Validation = bValid
    End Function

    Sub SaveData()
        Dim strGroupid As String  'need to look up groupId from group table
        Dim groupId As Integer
        Dim isHtml As Boolean
        Dim email, fname, lname, city, company, address, postCode, Country, oinfo1, oinfo2 As String
        Dim sex As Integer
        Dim AddMember As Subscriber

        ' The dropdown holds GroupGUID values, and GetGroupId turns the GUID into the integer id
        ' that the Subscriber needs.
        strGroupId = DdList.SelectedValue
        GroupId = GetGroupId(strgroupId)
        'IsHtml
        IsHtml = BolisHtml.Checked

        email = TxtEmail.Text.Trim()
        fname = TxtFirstName.Text.Trim()
        lname = TxtLastName.Text.Trim()
        
        ' If no radio button is checked, sex stays at the Integer default 0, the same value as
        ' female.
        if IsFemale.Checked Then
            sex = 0
        ElseIf IsMale.Checked Then
            sex = 1
        ElseIf isUnknown.Checked Then
            sex = 2
        End If

        
        company = TxtCompany.Text.Trim()
        address = TxtAddress.Text.Trim()
        postCode = TxtPostCode.Text.trim()
        city = TxtCity.Text.Trim()
        Country = TxtCountry.Text.Trim()
        oinfo1= TxtOtherInfo1.Text.trim()
        oinfo2 = TxtOtherInfo2.Text.Trim()
        Dim category As String = TxtCategory.text.Trim()
        
        

        AddMember = new Subscriber()
        AddMember.GroupId = GroupId
        ' Blank optional fields are left unset on the Subscriber instead of being given "".
        if fname <> "" then
            AddMember.FirstName = fname 
        end if
        if lname <> "" then
            AddMember.LastName = lname 
        end if
        AddMember.EmailAddress = email
        AddMember.Sex = sex
        AddMember.IsHtml = IsHtml

        if company <> "" then
            AddMember.Company = company
        end if
        if address <> "" then
            AddMember.address = address 
        end if
        if postCode <> "" then
            AddMember.PostCode = postCode
        end if
                
        if city <> "" then
            AddMember.City = City
        end if
        if Country <> "" then
            AddMember.Country = Country
        end if
        if oinfo1 <> "" then
            AddMember.OtherInfo1 = oinfo1
        end if
        if oinfo2 <> "" then
            AddMember.OtherInfo2 = oinfo2
        end if
        if category <> "" then
            ' CInt is reached only after Validation has accepted this text through
            ' IsRightCategory.
            AddMember.CategoryId = cint(category)
        end if

        AddMember.Add()
    End Sub
 'end of savedata
    Private Sub MemberAdd2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MemberAdd2.Click
         ' When Validation fails, the page is shown again with ErrDes and the marked fields
         ' instead of redirecting.
         If Validation Then
            SaveData()
            Response.Redirect("MemberAddDone.aspx")
        End If
        
        
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MemberAdd.Click
        If Validation Then
            SaveData()
            Response.Redirect("MemberAddDone.aspx")
        End If
    End Sub

    Private Sub MemberAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MemberAdd.Click
        If Validation Then
            SaveData()
            Response.Redirect("MemberAddDone.aspx")
        End If
    End Sub
End Class
