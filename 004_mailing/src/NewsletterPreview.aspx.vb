' Renders a preview of one campaign's newsletter as a browser would see it, personalised with one
' recipient's data. Page_Load first requires a logged-in user holding right 16. It then reads the
' campaign's HTML and text bodies by the CamGuid in the id query parameter and prefers the HTML
' body. Next it fills the ##FIELD## placeholders from the most recent recipient row for that
' campaign. The result goes straight to the response, wrapped in a minimal HTML page when only the
' text body exists.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text.RegularExpressions


Public Class NewsletterPreview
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' check rights
        Dim strCamGuid As String
        Dim strHtml, strText, strBody As String
        Dim myReader As SqlDataReader
        Dim isHtml As Boolean
        isHtml = True

        Dim right As Integer = 16       ' This page needs rights 16
        ' Response.Redirect with only a URL ends the response, so everything below runs only for a
        ' logged-in user who holds right 16.
        If (Session("UserId") = Nothing) Then
            Response.Redirect("Login.aspx")
        Else
            Dim userId As Integer = CInt(Session("UserId"))
            If Not isAllowed(userId, right) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        strCamGuid = Request.QueryString("id").Trim

        Dim strSqlBody As String
        strSqlBody = "SELECT HtmlBody, TextBody FROM tblCampaign WHERE CamGuid = @CamGuid"
        myReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSqlBody, New SqlParameter("@CamGuid", strCamGuid))
        ' If several rows share the CamGuid, the last one read wins. If none match, both strings
        ' stay Nothing, which VB compares equal to an empty string, so the text branch below is
        ' taken.
        While myReader.Read
            strHtml = DeNullString(myReader("HtmlBody"))
            strText = DeNullString(myReader("TextBody"))
        End While
        myReader.Close()

        ' An empty HTML body means the text version is previewed instead, and isHtml later decides
        ' whether the output needs an HTML wrapper.
        If strHtml <> "" Then
            strBody = strHtml
        Else
            strBody = strText
            isHtml = False
        End If

        Dim strSql As String
        ' TOP 1 with EmailId DESC picks the recipient with the highest EmailId as the sample. If
        ' the campaign has no rows in the view, the loop never runs and the placeholders appear in
        ' the output unchanged.
        strSql = "SELECT TOP 1 * FROM vwCamEmailToSend WHERE CamGuid = @CamGuid Order By EmailId DESC"
        myReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql, New SqlParameter("@CamGuid", strCamGuid))
        While myReader.Read
            ' Each pattern allows whitespace inside the markers and ignores case, so "## firstname
            ' ##" and "##FIRSTNAME##" both match. Values are HTML-encoded, so a company named A&B
            ' goes into the markup as A&amp;B.
            strBody = Regex.Replace(strBody, "\#\#\s*EmailAddress\s*\#\#", Server.HtmlEncode(DeNullString(myReader("EmailAddress"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strBody = Regex.Replace(strBody, "\#\#\s*FIRSTNAME\s*\#\#", Server.HtmlEncode(DeNullString(myReader("FirstName"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strBody = Regex.Replace(strBody, "\#\#\s*LASTNAME\s*\#\#", Server.HtmlEncode(DeNullString(myReader("LastName"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strBody = Regex.Replace(strBody, "\#\#\s*COMPANY\s*\#\#", Server.HtmlEncode(DeNullString(myReader("Company"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strBody = Regex.Replace(strBody, "\#\#\s*ADDRESS\s*\#\#", Server.HtmlEncode(DeNullString(myReader("Address"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strBody = Regex.Replace(strBody, "\#\#\s*POSTCODE\s*\#\#", Server.HtmlEncode(DeNullString(myReader("PostCode"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strBody = Regex.Replace(strBody, "\#\#\s*CITY\s*\#\#", Server.HtmlEncode(DeNullString(myReader("City"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strBody = Regex.Replace(strBody, "\#\#\s*COUNTRY\s*\#\#", Server.HtmlEncode(DeNullString(myReader("Country"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strBody = Regex.Replace(strBody, "\#\#\s*OTHERINFO1\s*\#\#", Server.HtmlEncode(DeNullString(myReader("OtherInfo1"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strBody = Regex.Replace(strBody, "\#\#\s*OTHERINFO2\s*\#\#", Server.HtmlEncode(DeNullString(myReader("OtherInfo2"))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' The unsubscribe marker becomes a fixed page name rather than anything built from the
            ' recipient row.
            strBody = Regex.Replace(strBody, "\#\#\s*UNSUBSCRIBE\s*\#\#", "nounsubscribe.html", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End While
        myReader.Close()

        If isHtml Then
            ' display here
            Response.Write(strBody)
        Else
            ' if no html version is here. Generate an html version
            Response.Write("<html><head></head><body>")
            ' The text body sits in a pre block so its line breaks and spacing survive in the
            ' browser; the 800-wide table only bounds the layout.
            Response.Write("<table width=""800"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
            Response.Write("<pre>")
            Response.Write(strBody)
            Response.Write("</pre>")
            Response.Write("</table>")
            Response.Write("</body>")
            Response.Write("</html>")
        End If

    End Sub


End Class
