Imports System.Web.UI
Imports System.IO
Imports System.Threading
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
''' <summary>
''' Page that lets a signed-in user pick one of the mailing lists open to them and download its
''' members, filtered by subscription state, as an HTML table stored under an .xls name.
''' </summary>
Public Class ListExport
    Inherits System.Web.UI.Page


    Protected WithEvents DdList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents generate As System.Web.UI.WebControls.Button
    Protected WithEvents NormalUser As System.Web.UI.WebControls.CheckBox
    Protected WithEvents UnSub As System.Web.UI.WebControls.CheckBox

    Protected WithEvents Bounced As System.Web.UI.WebControls.CheckBox
    Protected WithEvents ErrDes As System.Web.UI.WebControls.Label
    Protected WithEvents BadEmail As System.Web.UI.WebControls.CheckBox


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

    ''' <summary>
    ''' Every request, first load or postback, is checked here. With no UserId in the session the
    ''' user goes to Login.aspx, and without the ExportList permission to AuthError.aspx.
    ''' Response.Redirect ends the request, so nothing below runs for them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim nAction As Integer = mailing.Action.ExportList
        Dim userId As Integer
        If Session("UserId") = Nothing Then
            Response.Redirect("Login.aspx")
        Else
            userId = Session("UserId")
            If Not isAllowed(userId, nAction) Then
                Response.Redirect("AuthError.aspx")
            End If

        End If
        ' The list is bound only on the first load; on postback the dropdown keeps its items and
        ' the user's selection from view state, which generate_Click reads.
        If Not Page.IsPostBack Then
            BindList()
        End If
    End Sub

    ''' <summary>
    ''' Fills the list dropdown with groups not marked deleted, ordered by name; a user lacking the
    ''' ViewUserGroup permission sees only groups whose OwnerId is their own id.
    ''' </summary>
    Public Sub BindList()
        Dim userid As Integer = Session("UserId")

        Dim strSql As String = "SELECT GroupGUID, GroupName FROM tblGroup WHERE isDel=0 "
        If Not isAllowed(userid, Action.ViewUserGroup) Then
            strSql += " AND OwnerId = '" & userid & "' "
        End If

        strSql += " Order By GroupName"
        Dim ds As DataSet = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(strconnect, CommandType.Text, strSql)
        DdList.DataSource = ds
        DdList.DataTextField = "GroupName"
        DdList.DataValueField = "GroupGUID"
        DdList.DataBind()

        ' An empty selection right after binding means the query returned no groups, so export is
        ' switched off and a message shown instead.
        Dim SelectedListGuid As String = DdList.SelectedValue
        If SelectedListGuid = "" Then
            ErrDes.Text = "You don't a list to export data"
            generate.Enabled = False
        End If
    End Sub

    Private Sub generate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles generate.Click

        Dim listGuid As String = DdList.SelectedValue
        Dim listId As Integer = GetGroupId(listGuid)
        Dim unSubSelected, bouncedSelected, badEmailSelected, normalSelected As Boolean
        normalSelected = NormalUser.Checked
        unSubSelected = UnSub.Checked
        bouncedSelected = Bounced.Checked
        badEmailSelected = BadEmail.Checked
        ' At least one member type must be ticked; this guarantees that the non-normal branch
        ' below always adds at least one filter term.
        If Not normalSelected And Not unSubSelected And Not bouncedSelected And Not badEmailSelected Then
            ErrDes.Text = "please select at least one type of memeber to export"
            Exit Sub
        End If
        Dim strSql As String = "SELECT FirstName, LastName, EmailAddress,dbo.SexName(sex) as SexName, isHtml, Company, Address, PostCode, City, Country FROM vwEmailGroup " _
               & "WHERE GroupId = '" & listId & "'"

        ' With normal members ticked, each unticked flag excludes members carrying it, joined with
        ' AND. Example: Normal and Bounced ticked, Unsub and BadEmail not, gives "and
        ' (Unsubscribed=0 AND BadEmail =0)". All four ticked adds no filter and exports the whole
        ' list.
        If normalSelected Then
            Dim criteria As ArrayList = New ArrayList
            Dim hasCriteria As Boolean = False
            Dim condition As String
            If Not unSubSelected Then
                hasCriteria = True
                criteria.Add("Unsubscribed=0")
            End If
            If Not bouncedSelected Then
                hasCriteria = True
                criteria.Add("ReturnEmail =0")
            End If
            If Not badEmailSelected Then
                hasCriteria = True
                criteria.Add("BadEmail =0")
            End If
            If hasCriteria Then
                For it As Integer = 0 To criteria.Count - 1
                    ' condition starts as Nothing, which VB string concatenation treats as an
                    ' empty string, so the first term needs no special case.
                    condition = condition + criteria(it)
                    If it < criteria.Count - 1 Then
                        condition = condition + " AND "
                    End If
                Next
                strSql &= " and (" & condition & ")"
            End If
        Else

            ' Without normal members, only members carrying at least one ticked flag are exported,
            ' joined with OR. Example: Unsub and Bounced ticked gives "and (Unsubscribed=1 OR
            ' ReturnEmail =1)".
            Dim criteria As ArrayList = New ArrayList
            Dim hasCriteria As Boolean = False
            Dim condition As String
            If unSubSelected Then
                hasCriteria = True
                criteria.Add("Unsubscribed=1")
            End If

            If bouncedSelected Then
                hasCriteria = True
                criteria.Add("ReturnEmail =1")
            End If
            If badEmailSelected Then
                hasCriteria = True
                criteria.Add("BadEmail =1")
            End If
            If hasCriteria Then
                For it As Integer = 0 To criteria.Count - 1
                    condition = condition + criteria(it)
                    If it < criteria.Count - 1 Then
                        condition = condition + " OR "
                    End If
                Next
                strSql &= " and (" & condition & ")"
            End If
        End If

        Dim userId As Integer = Session("UserId")

        ' Each user gets a folder qqexport\<userId> under the application root, created on their
        ' first export.
        Dim relativeFolder As String = "qqexport\" & userId
        Dim serverFolder As String = Server.MapPath(relativeFolder)
        Dim folder As DirectoryInfo = New DirectoryInfo(serverFolder)
        If Not folder.Exists Then
            folder.Create()
        End If
        ' The stored name is the seconds since midnight. Example: 10:30:15.25 gives 37815.25, so
        ' the file is "37815.25output.xls".
        Dim dtNow As DateTime = Now
        Dim tsNow As TimeSpan = dtNow.TimeOfDay
        Dim dblSeconds As Double = tsNow.TotalSeconds
        Dim outputName As String = dblSeconds.ToString + "output.xls"
        Dim outputFileName As String = Path.Combine(serverFolder, outputName)
        Dim writer As StreamWriter = New StreamWriter(outputFileName)
        writer.WriteLine("<html><body>")
        writer.WriteLine("<table border=""1"">")

        ' The ten header cells match the ten columns of the query, in the same order, so a column
        ' added to one must be added to the other.
        writer.WriteLine("<tr>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left""><b>first name</b></th>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left""><b>last name</b></th>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left""><b>email address</b></th>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left"">sex</th>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left"">receive html</th>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left"">company</th>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left"">address</th>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left""><b>post code</b></th>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left""><b>city</b></th>")
        writer.WriteLine("<th bgcolor=""#FFFFCC"" nowrap align=""left""><b>country</b></th>")

        writer.WriteLine("</tr>")
        ' Rows go from the data reader straight into the file one at a time, so the whole result
        ' is not held in memory.
        Dim reader As SqlClient.SqlDataReader = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql)
        While reader.Read
            writer.WriteLine("<tr>")
            writer.WriteLine("<td>" + DeNull(reader("FirstName")) + "</td>")
            writer.WriteLine("<td>" + DeNull(reader("LastName")) + "</td>")
            writer.WriteLine("<td>" + DeNull(reader("EmailAddress")) + "</td>")
            writer.WriteLine("<td>" + DeNull(reader("SexName")) + "</td>")
            ' isHtml is converted with CType rather than DeNull, so a bit value prints as True or
            ' False and the column is expected never to be null.
            writer.WriteLine("<td>" + CType(reader("isHtml"), String) + "</td>")
            writer.WriteLine("<td>" + DeNull(reader("Company")) + "</td>")
            writer.WriteLine("<td>" + DeNull(reader("Address")) + "</td>")
            writer.WriteLine("<td>" + DeNull(reader("PostCode")) + "</td>")
            writer.WriteLine("<td>" + DeNull(reader("City")) + "</td>")
            writer.WriteLine("<td>" + DeNull(reader("Country")) + "</td>")
            writer.WriteLine("</tr>")
        End While
        ' Reader and writer are closed before the file is measured, so Content-Length below
        ' reflects the complete, flushed file.
        reader.Close()
        writer.WriteLine("</table></body></html>")
        writer.Close()

        Dim fileInfo As FileInfo = New FileInfo(outputFileName)
        ' Buffered page output is cleared so the download holds only the file; the browser always
        ' receives the name outputexcel.xls whatever the stored name is.
        Response.Clear()
        Response.AddHeader("Content-Disposition", "attachment; filename=outputexcel.xls")
        Response.AddHeader("Content-Length", fileInfo.Length.ToString)
        Response.ContentType = "application/octet-stream"
        Response.WriteFile(fileInfo.FullName)

        ' The stored file's path goes to RemoveFile.Remove on its own thread, started before
        ' Response.End, which stops this thread and would skip any code after it.
        Dim remover As RemoveFile = New RemoveFile
        remover.FullFileName = outputFileName
        Dim th As Thread = New Thread(AddressOf remover.Remove)
        th.Priority = ThreadPriority.Normal
        th.Start()

        ' Response.End sends the buffered file and stops the page, so no page markup is appended
        ' to the download.
        Response.End()
    End Sub


End Class
