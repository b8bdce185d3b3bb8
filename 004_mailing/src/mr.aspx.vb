Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
''' <summary>
''' Click-tracking redirect for newsletter links.
''' </summary>
Public Class mr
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

    ''' <summary>
    ''' Query string "l" is the link id and "e" is the email id. Proc_ClickAdd records the click and
    ''' returns the target URL, up to 500 characters, through its output parameter.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim linkId, campaignId, emailId As Integer
        Dim params() As SqlParameter
        linkId = Request.QueryString("l")
        emailId = Request.QueryString("e")
        ReDim params(2)
        params(0) = New SqlParameter("@EmailId", emailId)
        params(1) = New SqlParameter("@LinkId", linkId)
        params(2) = New SqlParameter("@Url", SqlDbType.VarChar)
        params(2).Size = 500
        params(2).Direction = ParameterDirection.Output
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_ClickAdd", params)
        Dim Url As String = params(2).Value

        ' get campaignId 
        campaignId = GetOneInt("SELECT CamId FROM tblLink WHERE LinkId='" & linkId & "'")

        ' For example, campaign 42 gives the cookie value "Newsletter.42". The cookie lasts seven
        ' days and is scoped to CookieDomain.
        Dim cookievalue As String = "Newsletter." & campaignId

        Response.Cookies("ComeFrom").Value = cookievalue
        Response.Cookies("ComeFrom").Expires = DateTime.Now.AddDays(7)
        Response.Cookies("ComeFrom").Domain = CookieDomain

        ' Must come last: the cookie has to be set before Redirect ends the response.
        Response.Redirect(Url)
    End Sub

End Class
