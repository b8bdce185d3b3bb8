Imports System.IO
Imports System.Threading
Public Class ListImportCsv
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Full server path of the saved upload. It is set only in upload_ServerClick, just before the
    ''' file is written and passed to the import object.
    ''' </summary>
    Public FileSave As String
    Protected WithEvents upload As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents LbGroupName As System.Web.UI.WebControls.Label
    Protected WithEvents CkSubCategory As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TrReplace As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents TxtCategory As System.Web.UI.WebControls.TextBox
    Protected WithEvents TrCategory As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents File1 As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents CkReplace As System.Web.UI.WebControls.CheckBox
    Protected WithEvents LbMsg As System.Web.UI.WebControls.Label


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
    ''' This runs on every request, postbacks included, so the login, permission and ownership
    ''' checks repeat before any click handler runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim AuthId As Integer = 3
        If Session("UserId") Is Nothing Then
            ' Response.Redirect with only a URL ends the request, so nothing below runs for a
            ' visitor without a session.
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = CInt(Session("UserId"))
            If isAllowed(UserId, AuthId) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        ' The "id" query string identifies the group. The click handler reads and trims the same
        ' value again.
        Dim GroupGuid As String = Request.QueryString("id").Trim()
        Dim GroupId As Integer = mailing.Module1.GetGroupId(GroupGuid)
        ' Unless isAllowed passes for id 17, the signed-in user must own the group. The
        ' parameterised count of tblGroup rows matching both GroupId and OwnerId must be non-zero,
        ' or the request goes to AuthError.aspx.
        If Not isAllowed(CInt(Session("UserId")), 17) AndAlso CInt(Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteScalar(strConnect, CommandType.Text, "SELECT COUNT(*) FROM tblGroup WHERE GroupId = @GroupId AND OwnerId = @OwnerId", New SqlClient.SqlParameter("@GroupId", GroupId), New SqlClient.SqlParameter("@OwnerId", CInt(Session("UserId"))))) = 0 Then
            Response.Redirect("AuthError.aspx")
        End If
        ' Single quotes in the guid are doubled before it goes inside the quoted literal, so a'b
        ' becomes a''b.
        Dim strSql = "SELECT GroupName FROM tblGroup WHERE GroupGuid='" + GroupGuid.Replace("'", "''") + "'"
        LbGroupName.Text = mailing.Module1.GetOneString(strSql)
        ' Both option rows start hidden on the first load. After that,
        ' CkSubCategory_CheckedChanged alone sets their visibility.
        If Page.IsPostBack = False Then
            TrReplace.Visible = False
            TrCategory.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Validates the group, the category and the file, saves the file in a new folder, then starts
    ''' the import on its own thread and redirects without waiting.
    ''' </summary>
    Private Sub upload_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upload.ServerClick
        Dim UserId As Integer = CInt(Session("UserId"))
        Dim GroupGuid As String = Request.QueryString("id").Trim()
        Dim GroupId As Integer = mailing.Module1.GetGroupId(GroupGuid)
        ' A GetGroupId result of 0 is treated as no matching group.
        If GroupId = 0 Then
            LbMsg.Text = "not such a group exists in the database"
            Exit Sub
        End If
        Dim Replace As Boolean = CkReplace.Checked
        Dim StrCategoryId As String = TxtCategory.Text.Trim()
        ' When the sub-category box is unchecked, the importer receives -1 rather than a real id.
        Dim CategoryId As Integer = -1
        If CkSubCategory.Checked = True Then
            ' Blank or non-numeric text is rejected. IsNumeric accepts decimals and CInt rounds
            ' them, so "1.5" becomes 2, while "0" or "-3" fails the check below.
            If StrCategoryId = "" Or IsNumeric(StrCategoryId) = False Then
                LbMsg.Text = "category id can not be blank and must be a number."
                Exit Sub
            Else
                CategoryId = CInt(StrCategoryId)
                If CategoryId < 1 Then
                    LbMsg.Text = "category id must >=1."
                    Exit Sub
                End If
            End If
        End If
        ' GetFileName drops any client path, so "C:\lists\a.csv" is saved as "a.csv". An empty
        ' name means no file was chosen.
        Dim PostFileName As String = System.IO.Path.GetFileName(File1.PostedFile.FileName)
        Dim PostFileEx As String = System.IO.Path.GetExtension(File1.PostedFile.FileName)
        If PostFileName = "" Then
            LbMsg.Text = "please select a file"
            Exit Sub
        End If
        ' The extension is lowercased first, so ".CSV" and ".Txt" pass and any other extension
        ' stops here.
        If PostFileEx.ToLower() <> ".csv" And PostFileEx.ToLower() <> ".txt" Then
            LbMsg.Text = "please select a csv or txt file"
            Exit Sub
        End If
        ' Uploads are stored in qqimport\<user id>\<NewUnique value> under the application root,
        ' and the folder is created if it does not exist.
        Dim SubPath As String = "qqimport\" + CStr(UserId) + "\" + mailing.Module1.NewUnique()
        Dim FileDirectory As String = Server.MapPath(SubPath)
        Dim objD As New DirectoryInfo(FileDirectory)
        If objD.Exists = False Then
            objD.Create()
        End If
        FileSave = FileDirectory + "\" + PostFileName
        File1.PostedFile.SaveAs(FileSave)
        ' Every property is set before Start because ImportData runs on the new thread and reads
        ' them there.
        Dim objImport As New ProcessImport
        objImport.GroupId = GroupId
        objImport.CategoryId = CategoryId
        objImport.ReplaceExisting = Replace
        objImport.FullFileName = FileSave
        objImport.Format = CStr(ProcessImport.FileFormat.csv)
        Dim t As Thread = New Thread(AddressOf objImport.ImportData)
        t.Priority = System.Threading.ThreadPriority.Normal
        t.Start()
        ' The redirect ends this request while the started thread keeps importing, so the done
        ' page does not wait for the import.
        Response.Redirect("ListImportDone.aspx")
    End Sub

    ''' <summary>
    ''' Shows the replace row and the category row only while the sub-category box is checked.
    ''' </summary>
    Private Sub CkSubCategory_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CkSubCategory.CheckedChanged
        TrReplace.Visible = CkSubCategory.Checked
        TrCategory.Visible = CkSubCategory.Checked
    End Sub
End Class
