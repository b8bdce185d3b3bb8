Public Class NewsSignUpConfirm
    Inherits System.Web.UI.Page

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim sGroupId As String = Request.QueryString("g").Trim
        Dim sEmailId As String = Request.QueryString("e").Trim
        Dim iGroupId As Integer = CInt(sGroupId)
        Dim iEmailId As Integer = Decrypt(sEmailId)
        Dim sqlUpdate As String = "UPDATE tblEmailGroupLink Set Unsubscribed=0, isConfirm=1 WHERE GroupId = '" & iGroupId & "' AND EmailId = '" & iEmailId & "'"
        ExecuteSql(sqlUpdate)
        Dim aGroup As New group
        aGroup.GroupId = iGroupId
        aGroup.LoadData()
        Dim sUrl As String
        If aGroup.OptinRedirectUrl <> "" Then
            sUrl = aGroup.OptinRedirectUrl
        ElseIf GetDefaultUrl(iGroupId) <> "" Then
            sUrl = GetDefaultUrl(iGroupId)
        Else
            sUrl = "default.aspx"
        End If
        Response.Redirect(sUrl)
    End Sub

    Function GetDefaultUrl(ByVal fGroupId As Integer) As String
        Dim sSql As String = "SELECT DefaultUrl FROM tblUser WHERE UserId = " & _
        "(SELECT OwnerId FROM tblGroup WHERE GroupId='" & fGroupId & "')"
        GetDefaultUrl = GetOneString(sSql)
    End Function

End Class
