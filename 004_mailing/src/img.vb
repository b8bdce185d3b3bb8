Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class img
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
    ''' Records one open for campaign "c" and address "e", then always answers with the same GIF so
    ''' the mail client has an image to show.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing "c" or "e" becomes 0 through CInt, while a non-numeric value throws before
        ' anything is recorded.
        Dim CampId As Integer = CInt(Request.QueryString("c"))
        Dim EmailId As Integer = CInt(Request.QueryString("e"))
        Dim url As String

        'Ip Address
        Dim IpAddress As String = Request.ServerVariables("REMOTE_ADDR")


        Dim Params(2) As SqlParameter
        Params(0) = New SqlParameter("@CamId", CampId)
        Params(1) = New SqlParameter("@EmailId", EmailId)
        Params(2) = New SqlParameter("@OpenIP", IpAddress)
        Params(2).Size = 19

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_OpenAdd", Params)



        url = Server.MapPath("img/dot.gif")

        Response.ContentType = "image/gif"
        Response.WriteFile(url)
        ' Response.End stops the page here, so no page markup follows the GIF bytes.
        Response.End()
    End Sub

End Class
