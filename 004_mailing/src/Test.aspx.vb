Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' An ASP.NET test page whose main button reads every row of five lookup tables and writes each row
''' back to the browser as an HTML-encoded INSERT statement. The result is a text script that could
''' rebuild those rows. Each dump method opens its own reader on strConnect, builds one statement
''' per row, and closes the reader before the next method runs. Two other buttons are small checks:
''' one passes TextBox2 to IsValidCharSet and shows the result, and the other shows the display name
''' of the UTF-7 encoding.
''' </summary>
Public Class test
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Button3 As System.Web.UI.WebControls.Button
    Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button4 As System.Web.UI.WebControls.Button
    Protected WithEvents Button5 As System.Web.UI.WebControls.Button
    Protected WithEvents Button6 As System.Web.UI.WebControls.Button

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

    End Sub

    ''' <summary>
    ''' The order is fixed, so tblMenuHead and tblAction rows appear in the output before the
    ''' tblMenuSub rows that carry ParentTagId and ActionId values, followed by the two enum tables.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        MenuHead()
        tblAction()
        tblMenuSub()
        enumSex()
        enumEmailFormat()

    End Sub

    ''' <summary>
    ''' Every value is written as a quoted string literal whatever its column type. TagName and
    ''' TagPageName pass through DeNullString, while TagId is concatenated as read.
    ''' </summary>
    Public Sub MenuHead()
        Dim sql As String

        sql = "SELECT * FROM tblMenuHead"
        ' The reader stays open for the whole loop. Closing it after the last row releases it
        ' before the caller moves on to the next table.
        Dim dtr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sql)
        While dtr.Read()
            Dim sqlIns As String

            sqlIns = "INSERT INTO tblMenuHead(TagId, TagName, TagPageName)" & vbCrLf
            sqlIns = sqlIns & " VALUES" & vbCrLf
            sqlIns = sqlIns & "('" & dtr("TagId") & "', '" & DeNullString(dtr("TagName")) & "', '" & DeNullString(dtr("TagPageName")) & "')" & vbCrLf

            ' The vbCrLf breaks inside each statement collapse to spaces when HTML is rendered, so
            ' the <br> is what puts each statement on its own line. HtmlEncode makes the quotes
            ' and parentheses show as text.
            Response.Write("<br>")
            Response.Write(Server.HtmlEncode(sqlIns))

        End While
        dtr.Close()
    End Sub

    Public Sub tblAction()
        Dim sql As String

        sql = "SELECT * FROM tblAction"
        Dim dtr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sql)
        While dtr.Read()
            Dim sqlIns As String

            sqlIns = "INSERT INTO tblAction(ActionId, ActionName)" & vbCrLf
            sqlIns = sqlIns & " VALUES" & vbCrLf
            ' Only ActionName goes through DeNullString here. ActionId is written as read, inside
            ' quotes.
            sqlIns = sqlIns & "('" & dtr("ActionId") & "', '" & DeNullString(dtr("ActionName")) & "')" & vbCrLf

            Response.Write("<br>")
            Response.Write(Server.HtmlEncode(sqlIns))

        End While
        dtr.Close()
    End Sub

    Public Sub tblMenuSub()
        Dim sql As String

        sql = "SELECT * FROM tblMenuSub"
        Dim dtr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sql)
        While dtr.Read()
            Dim sqlIns As String

            sqlIns = "INSERT INTO tblMenuSub(SubTagId, ParentTagId, SubTagName, OrderBy, SubTagPageName, ActionId)" & vbCrLf
            sqlIns = sqlIns & " VALUES" & vbCrLf
            ' This statement is built in three pieces and, unlike the other tables, ends without a
            ' vbCrLf. OrderBy and ActionId are converted with CStr before being joined.
            sqlIns = sqlIns & "('" & dtr("SubTagId") & "', '" & dtr("ParentTagId") & "', "
            sqlIns += " '" + dtr("SubTagName") + "', '" + CStr(dtr("OrderBy")) + "', "
            sqlIns += " '" + dtr("SubTagPageName") + "', '" + CStr(dtr("ActionId")) + "')"

            Response.Write("<br>")
            Response.Write(Server.HtmlEncode(sqlIns))

        End While
        dtr.Close()
    End Sub

    Public Sub enumSex()
        Dim sql As String

        sql = "SELECT * FROM enumSex"
        Dim dtr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sql)
        While dtr.Read()
            Dim sqlIns As String

            sqlIns = "INSERT INTO enumSex(SexId, SexName, SexDescription)" & vbCrLf
            sqlIns = sqlIns & " VALUES" & vbCrLf
            ' With Option Strict Off, + joins these as strings because the other operand is a
            ' String. For example, a row with SexId 1, SexName "M" and SexDescription "Male"
            ' yields ('1', 'M', 'Male') after the VALUES line.
            sqlIns += "('" + CStr(dtr("SexId")) + "', '" + dtr("SexName") + "', '" + dtr("SexDescription") + "')" + vbCrLf

            Response.Write("<br>")
            Response.Write(Server.HtmlEncode(sqlIns))

        End While
        dtr.Close()
    End Sub

    Public Sub enumEmailFormat()
        Dim sql As String

        sql = "SELECT * FROM enumEmailFormat"
        Dim dtr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sql)
        While dtr.Read()
            Dim sqlIns As String

            sqlIns = "INSERT INTO enumEmailFormat(FormatId, FormatName, FormatDes)" & vbCrLf
            sqlIns = sqlIns & " VALUES" & vbCrLf
            sqlIns += "('" + CStr(dtr("FormatId")) + "', '" + dtr("FormatName") + "', '" + dtr("FormatDes") + "')" + vbCrLf

            Response.Write("<br>")
            Response.Write(Server.HtmlEncode(sqlIns))

        End While
        dtr.Close()
    End Sub

    ''' <summary>
    ''' Label2 is cleared first, then set to "True" or "False" from IsValidCharSet applied to the
    ''' raw TextBox2 text.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Dim b As Boolean
        Dim chaset As String
        Label2.Text = ""
        chaset = TextBox2.Text
        b = IsValidCharSet(chaset)
        Label2.Text = b.ToString

    End Sub

    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Button7 As System.Web.UI.WebControls.Button
    Protected WithEvents TextBox2 As System.Web.UI.WebControls.TextBox

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        Dim encoding As System.Text.Encoding
        ' GetEncoding resolves the encoding by its name. An unrecognised name would throw an
        ' ArgumentException instead of returning a value, so LbEncoding shows a name only when the
        ' lookup succeeds.
        encoding = System.Text.Encoding.GetEncoding("utf-7")
        LbEncoding.Text = encoding.EncodingName
    End Sub

    Protected WithEvents LbEncoding As System.Web.UI.WebControls.Label

End Class
