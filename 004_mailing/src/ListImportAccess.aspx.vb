Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.IO
''' <summary>
''' Page that accepts an Access .mdb file, either uploaded or named by a typed server path, checks
''' that it opens, and passes its connection string on through the session.
''' </summary>
Public Class ListImportAccess
    Inherits System.Web.UI.Page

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
    Protected WithEvents LbMsg As System.Web.UI.WebControls.Label
    Protected WithEvents File1 As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents upload As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TxtPath As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtPass As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' Only redirects users without a session or without ImportList; nothing is bound on load.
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
    End Sub

    Private Sub upload_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles upload.ServerClick
        Dim userId As Integer = Session("UserId")


        ' A typed path shorter than four characters is treated as no path at all.
        Dim filepath As String = TxtPath.Text.Trim
        If filepath <> "" AndAlso filepath.Length < 4 Then filepath = ""

        Dim filename As String
        Dim fileExt As String
        filename = System.IO.Path.GetFileName(File1.PostedFile.FileName)
        fileExt = System.IO.Path.GetExtension(File1.PostedFile.FileName)

        ' Exactly one source is required: neither, or both a typed path and an upload, is
        ' rejected. An upload must end in .mdb, compared case-insensitively, while a typed path
        ' gets no extension check.
        If filename = "" And filepath = "" Then
            LbMsg.Text = "please enter a file or select a file to upload"
            Exit Sub
        ElseIf (filename <> "" And filepath <> "") Then
            LbMsg.Text = "You can either enter a file name or upload a file, <br>please choose one of them, you can't use them both."
            Exit Sub
        ElseIf filename <> "" And fileExt.ToLower() <> ".mdb" Then
            LbMsg.Text = "please upload an Access database file (.mdb)"
            Exit Sub
        End If
        Dim strOrgCon As String
        Dim orgFileName As String
        If filepath = "" Then
            Dim subDir As String
            Dim newGuid As Guid
            ' Each upload gets its own folder qqimport\<userId>\<first 16 characters of a new
            ' GUID>, such as 8 hex digits, a dash, 4 hex, a dash and 2 hex. Uploads with the same
            ' file name therefore do not overwrite each other.
            newGuid = Guid.NewGuid()
            subDir = Left(newGuid.ToString, 16)

            Dim relativeFolder As String = "qqimport\" & userId & "\" & subDir
            Dim serverFolder As String = Server.MapPath(relativeFolder)
            Dim folder As DirectoryInfo = New DirectoryInfo(serverFolder)
            If Not folder.Exists Then
                folder.Create()
            End If

            orgFileName = getFullFileName(serverFolder, filename)
            ' The saved server copy, not the client's file name, becomes the data source below.
            File1.PostedFile.SaveAs(orgFileName)
        Else
            orgFileName = filepath
        End If

        ' the builder quotes the path, so it stays one value of the connection string
        Dim csb As New System.Data.Common.DbConnectionStringBuilder
        csb("Provider") = "Microsoft.Jet.OLEDB.4.0"
        csb("Data Source") = orgFileName
        csb("User Id") = "admin"
        csb("Password") = ""
        strOrgCon = csb.ConnectionString
        ' The Jet OLE DB connection is tried before moving on. On failure the message from
        ' TestConnection is appended and the user stays on this page.
        Dim testCon As TestConnection = New TestConnection
        testCon.ConnectionString = strOrgCon
        testCon.TestOle()
        If Not testCon.IsOk Then
            LbMsg.Text = "sorry, there is an error of the file you uploaded or entered." + testCon.ErrMsg
            Exit Sub
        End If

        ' The tested connection string is the only thing carried forward; the next page reads it
        ' from the session key strOrgCon.
        Session("strOrgCon") = strOrgCon
        'redirect to selec a list and...
        Response.Redirect("ListImportAddPre.aspx")

    End Sub
End Class
