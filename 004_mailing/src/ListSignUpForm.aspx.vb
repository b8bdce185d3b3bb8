Imports System.Web.UI
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Builds HTML signup-form code for a chosen mailing list, which the user can copy from TxtCode.
''' </summary>
Public Class ListSignUpForm
    Inherits System.Web.UI.Page
    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Fields As System.Web.UI.WebControls.ListBox
    Protected WithEvents generate As System.Web.UI.WebControls.Button
    Protected WithEvents LbMsg As System.Web.UI.WebControls.Label
    Protected WithEvents CkReplace As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TxtCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents CkSubCategory As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TxtCategory As System.Web.UI.WebControls.TextBox
    Protected WithEvents TrCategory As System.Web.UI.HtmlControls.HtmlTableRow

#Region "Web Form Designer Generated Code"

    'This call is required by the ASP.NET Web Form Designer.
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
        Dim thisPageId As Integer = 5
        ' CInt runs only after the null check, and each redirect ends the request, so a user who
        ' fails either check never reaches BindData.
        If Session("UserId") Is Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = CInt(Session("UserId"))
            If Not isAllowed(UserId, thisPageId) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        ' Binding only on the first load keeps the user's list and field selections across
        ' postbacks; rebinding would reset them. The category row starts hidden and is shown only
        ' through CkSubCategory_CheckedChanged.
        If Not Page.IsPostBack Then
            Me.BindData()

            Me.TrCategory.Visible = False
        End If
    End Sub

    Sub BindData()

        Dim UserId As Integer = CInt(Session("UserId"))
        Dim strSql As String = "SELECT GroupGUID, GroupName FROM tblGroup WHERE isDel=0 "
        ' Permission 17 shows every non-deleted list; without it only the user's own lists are
        ' returned. The @OwnerId parameter is passed either way, even when the query does not use
        ' it.
        If Not isAllowed(UserId, 17) Then
            strSql &= " AND OwnerId = @OwnerId "
        End If
        strSql &= " Order By GroupName"
        Dim dr As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql, New SqlClient.SqlParameter("@OwnerId", CStr(UserId)))

        Me.DdList.DataSource = dr
        Me.DdList.DataTextField = "GroupName"
        Me.DdList.DataValueField = "GroupGUID"
        Me.DdList.DataBind()

        ' DataBind has already read every row into the drop-down, so the reader can be closed
        ' here.
        dr.Close()

        ' Keys become the input names in the generated form, and values are the text shown in the
        ' list box. A Hashtable does not keep insertion order, so the list box order can differ
        ' from the order of these Add calls.
        Dim myFields As New Collections.Hashtable
        myFields.Add("FirstName", "FirstName")
        myFields.Add("LastName", "LastName")
        myFields.Add("Sex", "Sex")
        myFields.Add("isHtml", "html or text")
        myFields.Add("Company", "Company")
        myFields.Add("Address", "Address")
        myFields.Add("PostCode", "PostCode")
        myFields.Add("City", "City")
        myFields.Add("Country", "Country")

        Me.Fields.DataSource = myFields
        Me.Fields.DataValueField = "Key"
        Me.Fields.DataTextField = "Value"
        Me.Fields.DataBind()

        Dim GroupGuid As String = Me.DdList.SelectedValue
        ' With no list to choose there is no GroupGuid to put in the form, so the generate button
        ' is turned off.
        If GroupGuid = "" Then
            Me.LbMsg.Text = "You need to create a list first before you can generate signup form."
            Me.generate.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The category id is checked only when CkSubCategory is ticked. It must be non-blank, numeric
    ''' and at least 1. For example, "0" fails with "must &gt;= 1" and "3" passes. The first failing
    ''' rule sets the message, and the result is True when nothing failed.
    ''' </summary>
    Private Function Validation() As Boolean
        ' The message is cleared first so a message from an earlier postback does not remain after
        ' valid input.
        Me.LbMsg.Text = ""
        Dim dataValid As Boolean = True
        Dim checked As Boolean = Me.CkSubCategory.Checked
        Dim category As String = Me.TxtCategory.Text.Trim
        If checked Then
            If category = "" Then
                Me.LbMsg.Text = "category id can not be blank."
                dataValid = False
            ElseIf Not IsNumeric(category) Then
                Me.LbMsg.Text = "category id must be a number"
                dataValid = False
            Else
                Dim intCategory As Integer = CInt(category)
                If intCategory < 1 Then
                    Me.LbMsg.Text = "category id must >= 1"
                    dataValid = False
                End If
            End If
        End If
        Return dataValid
    End Function


    Private Sub generate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles generate.Click
        If Not Validation() Then Exit Sub
        Dim GroupGuid As String = Me.DdList.SelectedValue
        Dim Code As String = ""


        Dim baseUrl As String = GetOneString("SELECT ApplicationUrl FROM enumSetting")

        ' Only one trailing slash or backslash is removed. A setting ending in "/mailing/" becomes
        ' "/mailing", so the action ends in "/mailing/newssignup.aspx" with a single slash.
        If baseUrl.EndsWith("/") Or baseUrl.EndsWith("\") Then baseUrl = baseUrl.Substring(0, baseUrl.Length - 1)

        Code &= "<form method=""post"" action=""" & baseUrl & "/newssignup.aspx" & """" & ">" & ControlChars.CrLf
        Code &= "<table>" & ControlChars.CrLf
        Code &= "<tr><td>" & ControlChars.CrLf
        Code &= "email : " & ControlChars.CrLf
        Code &= "</td>" & ControlChars.CrLf
        Code &= "<td>" & ControlChars.CrLf
        ' The email field is always emitted, whatever is selected in Fields.
        Code &= "<input type=""text"" name=""EmailAddress"" size=20>" & ControlChars.CrLf
        Code &= "</td></tr>" & ControlChars.CrLf

        Dim itm As WebControls.ListItem
        Dim value As String


        ' Only selected items are emitted, in list box order. Sex and isHtml become radio pairs
        ' (Sex: 1 male, 0 female; isHtml: 0 text, 1 html). Every other key becomes a text box
        ' named after the key, so selecting "City" produces name="City".
        For Each itm In Me.Fields.Items
            If itm.Selected Then
                value = itm.Value.ToString
                ' The comparison is lowercased, so a key spelled with any casing takes the
                ' radio-button branch.
                If value.ToLower = "sex" Then
                    Code &= "<tr><td>" & ControlChars.CrLf
                    Code &= value & ": " & ControlChars.CrLf
                    Code &= "</td>" & ControlChars.CrLf
                    Code &= "<td>" & ControlChars.CrLf
                    Code &= "<input type=""radio"" name=""Sex"" value=1>male <input type=""radio"" name=""Sex"" value=0>female"
                    Code &= "</td></tr>" & ControlChars.CrLf
                ElseIf value.ToLower = "ishtml" Then
                    Code &= "<tr><td>" & ControlChars.CrLf
                    Code &= "format: " & ControlChars.CrLf
                    Code &= "</td>" & ControlChars.CrLf
                    Code &= "<td>" & ControlChars.CrLf
                    Code &= "<input type=""radio"" name=""isHtml"" value=0>text <input type=""radio"" name=""isHtml"" value=1>html"
                    Code &= "</td></tr>" & ControlChars.CrLf
                Else
                    Code &= "<tr><td>" & ControlChars.CrLf
                    Code &= value & ": " & ControlChars.CrLf
                    Code &= "</td>" & ControlChars.CrLf
                    Code &= "<td>" & ControlChars.CrLf
                    Code &= "<input type=""text"" name=""" & value & """" & " size=20>" & ControlChars.CrLf
                    Code &= "</td></tr>" & ControlChars.CrLf
                End If


            End If
        Next

        Code &= "<tr><td colspan=""2"" align=""center"">" & ControlChars.CrLf
        ' The selected list's GUID is carried as a hidden field, so the generated form posts to
        ' that list.
        Code &= "<input type=""hidden"" name=""GroupGuid"" value=""" & GroupGuid & """" & ">" & ControlChars.CrLf
        Dim strReplace As String
        ' ReplaceExist is sent as "1" when CkReplace is ticked and "0" otherwise.
        If Me.CkReplace.Checked Then
            strReplace = "1"
        Else
            strReplace = "0"
        End If
        Code &= "<input type=""hidden"" name=""ReplaceExist"" value=""" & strReplace & """" & " > " & ControlChars.CrLf

        ' Category is emitted only when the box is ticked. Validation has already checked the same
        ' trimmed text at this point.
        If Me.CkSubCategory.Checked Then
            Code &= "<input type=""hidden"" name=""Category"" value=""" & Me.TxtCategory.Text.Trim & """" & ">" & ControlChars.CrLf
        End If
        Code &= "<input type=""submit"" name=""submit"" value=""submit"">" & ControlChars.CrLf
        Code &= "</td></tr>" & ControlChars.CrLf
        Code &= "</table></form>"

        ' The finished markup goes into TxtCode, and SetFocus moves the cursor there when the page
        ' is rendered.
        Me.TxtCode.Text = Code
        SetFocus(Me.TxtCode)


    End Sub

    Public Function CurrentUrl()
        Dim serverName As String = Request.ServerVariables("Server_Name")
        Dim ApplicationPath As String = Request.ApplicationPath
        Dim result As String = "http://" & serverName & ApplicationPath
        Return result
    End Function

    ''' <summary>
    ''' Focus is set by a startup script that looks the element up by ctrl.ID. It is registered
    ''' under the key "focus", so only one such script is added per request.
    ''' </summary>
    Private Sub SetFocus(ByVal ctrl As System.Web.UI.Control)
        Dim fStr As String = "<SCRIPT language='javascript'>document.getElementById('" + ctrl.ID + "').focus() </SCRIPT>"
        Me.RegisterStartupScript("focus", fStr)
    End Sub


    ''' <summary>
    ''' Keeps the category input row visible exactly while the checkbox is ticked.
    ''' </summary>
    Private Sub CkSubCategory_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CkSubCategory.CheckedChanged
        If Me.CkSubCategory.Checked Then
            Me.TrCategory.Visible = True
        Else
            Me.TrCategory.Visible = False
        End If
    End Sub
End Class
