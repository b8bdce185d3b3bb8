Option Strict Off
Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.ApplicationBlocks.Data.SqlHelper
Public Class Optout
    Inherits System.Web.UI.Page

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim nGroupId As Integer = Request.QueryString("g").Trim
        Dim nCampId As Integer = Request.QueryString("c").Trim
        Dim EncryptEmailId As String = Request.QueryString("e")
        Dim nEmailId As Integer = Encryption.Decrypt(EncryptEmailId)
        Dim paramUnsub(3) As SqlClient.SqlParameter
        paramUnsub(0) = New SqlClient.SqlParameter("@EmailId", nEmailId)
        paramUnsub(1) = New SqlClient.SqlParameter("@CamId", nCampId)
        paramUnsub(2) = New SqlClient.SqlParameter("@GroupId", nGroupId)
        paramUnsub(3) = New SqlClient.SqlParameter("@Url", SqlDbType.VarChar)
        paramUnsub(3).Size = 300
        paramUnsub(3).Direction = ParameterDirection.Output
        ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_UnSubscribe", paramUnsub)
        Dim sUrl As String = paramUnsub(3).Value
        Response.Redirect(sUrl)
    End Sub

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

End Class
