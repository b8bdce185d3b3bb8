Imports System.Web
Imports System.Web.Caching
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

''' <summary>
''' Confirmation step of a newsletter send. Page_Load guards access, InitData fills the summary
''' labels from the query string (id, s, d, h) and the session (CategoryWhere, GroupGuid), and
''' enter_Click queues the send through a stored procedure chosen by s.
''' </summary>
Public Class NewsletterSend3
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' InitData disables this button when the send must not go ahead; it stays enabled when
    ''' CheckNewsletter only warns.
    ''' </summary>
    Protected WithEvents enter As System.Web.UI.WebControls.Button
    Protected WithEvents LbCamName As System.Web.UI.WebControls.Label
    Protected WithEvents LbDateTime As System.Web.UI.WebControls.Label
    Protected WithEvents LbEmailNr As System.Web.UI.WebControls.Label
    Protected WithEvents Cancel As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents LbListName As System.Web.UI.WebControls.Label
    Protected WithEvents LbCategory As System.Web.UI.WebControls.Label

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim MyRight As Integer = 9
        ' A missing UserId sends the visitor to Login.aspx; otherwise right 9 is checked with
        ' isAllowed and a failure redirects to AuthError.aspx. Response.Redirect ends the request,
        ' so the rest of Page_Load does not run after a redirect.
        If Session("UserId") Is Nothing Then
            Response.Redirect("Login.aspx")
        Else
            Dim UserId As Integer = Session("UserId")
            If Not isAllowed(UserId, MyRight) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If

        ' The summary is loaded only on the first request; on postback the labels keep their
        ' values through view state, and enter_Click reads the query string again.
        If Not Page.IsPostBack Then
            InitData()
        End If

    End Sub

    Public Sub InitData()

        ' Single quotes are doubled so the GUID can sit inside the quoted literal of the SQL
        ' strings built below.
        Dim strId As String = Request.QueryString("id").Trim.Replace("'", "''")

        'CamName
        Dim StrSql As String
        StrSql = "SELECT CamName FROM tblCampaign WHERE CamGuid = '" & strId & "'"
        Dim StrCamName As String = GetOneString(StrSql)
        LbCamName.Text = StrCamName


        'schedule info
        Dim strS As String = Request.QueryString("s").Trim
        ' s = "i" means immediate sending and s = "s" a scheduled one; any other value leaves
        ' LbDateTime empty here, and enter_Click then queues nothing.
        If strS = "i" Then
            LbDateTime.Text = "immediately"
        ElseIf strS = "s" Then
            Dim strD As String = Request.QueryString("d").Trim
            ' The label shows "today" when no date is given, while enter_Click uses the current
            ' short date for the same case; d empty and h = 14 give "today  14 hour".
            If strD = "" Then
                strD = "today "
            End If

            Dim strH As String = Request.QueryString("h").Trim
            ' HtmlEncode keeps query-string text from being rendered as markup in the label.
            LbDateTime.Text = Server.HtmlEncode(strD & " " & strH & " hour")
        End If


        'Categories
        LbCategory.Text = Session("CategoryWhere")

        'Email List
        Dim GroupId As Integer
        ' GroupGuid must already be in the session, because ToString fails on Nothing.
        GroupId = GetGroupId(Session("GroupGuid").ToString)
        Dim NrEmail As Integer
        Dim StrTotalNrEmail As String
        ' Counts only addresses whose DateUpdate is not in the future. The category filter is
        ' appended only when CategoryWhere is not "all" and contains "categoryid" in any letter
        ' case, which matches the IsSubCategory rule in enter_Click.
        StrTotalNrEmail = "SELECT COUNT(EmailId) FROM vwGroupEmailToSend WHERE GroupId='" & GroupId.ToString & "' and DateUpdate<=getdate() "
        If Session("CategoryWhere") <> "all" And Session("CategoryWhere").ToString.ToLower.IndexOf("categoryid") <> -1 Then
            StrTotalNrEmail = StrTotalNrEmail & " AND " & Session("CategoryWhere")
        End If
        NrEmail = GetOneInt(StrTotalNrEmail)
        LbEmailNr.Text = NrEmail.ToString

        Dim strListName As String
        StrSql = "SELECT GroupName FROM tblGroup WHERE GroupId ='" & GroupId.ToString & "'"
        strListName = GetOneString(StrSql)
        LbListName.Text = strListName


        ' Label1 is cleared first so that only the message of the branch taken is shown. Each
        ' blocking case below disables enter and returns before CheckNewsletter runs.
        Label1.Text = ""
        If NrEmail = 0 Then
            Label1.Text = "there is no emails to send, sending can not be continued."
            enter.Enabled = False
            Exit Sub
        End If

        '********************check max email nr*************************
        Dim SystemMaxNr As Integer
        SystemMaxNr = VersionControl.MaxEmailNr()
        Dim LicenseEmailNr As Integer
        ' Unlike NrEmail, this count ignores DateUpdate and the category filter, so the whole list
        ' is compared with the limit. With a limit of 500 and a list of 800 of which 300 match the
        ' categories, NrEmail is 300, yet sending is blocked because 800 > 500.
        LicenseEmailNr = GetOneInt("SELECT COUNT(EmailId) FROM vwGroupEmailToSend WHERE GroupId = '" & GroupId.ToString & "'")
        If LicenseEmailNr > SystemMaxNr Then
            Dim Strreturn As String
            Strreturn = "<b>Warning</b> Your current license only allow you to send to a list of max. " & SystemMaxNr.ToString & " emails<br>"
            Strreturn = Strreturn & "you are trying to send newsletter to a list of " & LicenseEmailNr.ToString & " emails<br>"
            Strreturn = Strreturn & "Before you can send out this list, you need to upgrade your license on <a href=""SettingLicense.aspx"">setting\license</a>.<br>"
            Strreturn = Strreturn & "Sending can not be processed.<br>"
            Label1.Text = Strreturn
            enter.Enabled = False
            Exit Sub
        End If

        ' Reached only when the send may proceed; CheckNewsletter may then replace Label1 with a
        ' warning that does not block.
        CheckNewsletter()



    End Sub

    ''' <summary>
    ''' Compares the campaign bodies with the EmailFormat of the campaign's own group and writes
    ''' warnings to Label1 without disabling enter.
    ''' </summary>
    Private Sub CheckNewsletter()
        'check whether the newsletter format is correct
        Dim strid As String
        strid = Request.QueryString("id").Trim.Replace("'", "''")

        Dim strHtmlBody As String = ""
        Dim myReader As SqlClient.SqlDataReader
        Dim MyReturnstr As String
        Dim strTextBody As String = ""
        Dim sSql As Object

        sSql = "SELECT Subject, HtmlBody, TextBody FROM tblCampaign WHERE CamGuid='" & strid & "'"
        myReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sSql)
        ' If several rows match, the last row's bodies are kept; if none match, both bodies stay
        ' empty and count as missing.
        While myReader.Read
            strHtmlBody = DeNullString(myReader("HtmlBody"))
            strTextBody = DeNullString(myReader("TextBody"))
        End While
        myReader.Close()

        Dim sqlGetEmailMimeType As String
        Dim EmailMimeType As Integer
        ' The format comes from the group stored on the campaign, not from the GroupGuid in the
        ' session that the rest of the page uses.
        sqlGetEmailMimeType = "SELECT EmailFormat FROM tblGroup WHERE GroupId = (SELECT GroupId FROM tblCampaign WHERE CamGuid='" & strid & "')"
        EmailMimeType = GetOneInt(sqlGetEmailMimeType)


        MyReturnstr = ""
        If EmailMimeType = 1 Or EmailMimeType = 4 Then
            ' A body shorter than five characters counts as missing. Formats 1 and 4 need both
            ' bodies, 2 needs HTML and 3 needs text; other values produce no warning.
            If strHtmlBody.Length < 5 Then
                MyReturnstr = MyReturnstr & "your list email format requires both html and both text version in one newsletter, you do not have html version of the newsletter<br>"
            End If
            If strTextBody.Length < 5 Then
                MyReturnstr = MyReturnstr & "your list email format requires both html and both text version in one newsletter, you do not have text version of the newsletter<br>"
            End If
        End If

        If EmailMimeType = 2 And strHtmlBody.Length < 5 Then
            MyReturnstr = MyReturnstr & "your list uses pure html format, but you do not have a html version of newsletter<br>"
        End If

        If EmailMimeType = 3 And strTextBody.Length < 5 Then
            MyReturnstr = MyReturnstr & "your list uses pure text format, but you do not have a text version of the newsletter<br>"
        End If

        ' An empty MyReturnstr also clears Label1, so no warning appears when the bodies fit the
        ' format.
        If MyReturnstr <> "" Then
            MyReturnstr = "<b>Warning:</b> " & MyReturnstr & "<br>" & "you can ignore this warning and send it out anyway.<br><br>"
        End If
        Label1.Text = MyReturnstr

    End Sub


    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Response.Redirect("NewsletterView.aspx")
    End Sub

    ''' <summary>
    ''' Recomputes the campaign, group and category flag from the query string and the session
    ''' rather than from the labels, then calls Proc_CamSendAdd for s = "i" or Proc_ScheduleAdd for
    ''' s = "s".
    ''' </summary>
    Private Sub enter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles enter.Click


        Dim strId As String = Request.QueryString("id").Trim.Replace("'", "''")
        Dim CamId As Integer
        Dim StrSql As String
        StrSql = "SELECT CamId FROM tblCampaign WHERE CamGuid = '" & strId & "'"
        CamId = GetOneInt(StrSql)

        'schedule info
        Dim strS As String = Request.QueryString("s").Trim


        'Categories
        Dim IsSubCategory As Boolean
        ' IsSubCategory is True exactly when InitData appended CategoryWhere to its count query,
        ' so the procedure receives the same filter decision.
        If Session("CategoryWhere") = "all" Or Session("CategoryWhere").ToString.ToLower.IndexOf("categoryid") = -1 Then
            IsSubCategory = False
        Else
            IsSubCategory = True
        End If

        'Email List
        Dim GroupId As Integer
        GroupId = GetGroupId(Session("GroupGuid").ToString)

        If strS = "i" Then
            ' para(3) declares four elements, indexes 0 to 3, because VB array bounds are upper
            ' limits.
            Dim para(3) As SqlParameter
            para(0) = New SqlParameter("@CamId", CamId)
            para(1) = New SqlParameter("@GroupId", GroupId)
            para(2) = New SqlParameter("@IsSubCategory", IsSubCategory)
            para(3) = New SqlParameter("@CategoryWhere", Session("CategoryWhere").ToString)
            SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_CamSendAdd", para)
        ElseIf strS = "s" Then
            Dim strD As String = Request.QueryString("d").Trim
            If strD = "" Then
                ' An empty d falls back to today's short date string, which CDate parses back
                ' under the same culture.
                strD = Now.ToShortDateString
            End If
            Dim strH As String = Request.QueryString("h").Trim

            Dim dtScheduleTime As Date
            ' Only the date part of d is used, and h becomes the hour with zero minutes and
            ' seconds, so d empty and h = 14 give today at 14:00:00. CInt fails on a non-numeric
            ' h, and New Date fails on hours outside 0 to 23.
            dtScheduleTime = New Date(CDate(strD).Year, CDate(strD).Month, CDate(strD).Day, CInt(strH), 0, 0)

            Dim para(4) As SqlParameter
            para(0) = New SqlParameter("@CamId", CamId)
            para(1) = New SqlParameter("@SendDate", dtScheduleTime)
            para(2) = New SqlParameter("@GroupId", GroupId)
            para(3) = New SqlParameter("@IsSubCategory", IsSubCategory)
            para(4) = New SqlParameter("@CategoryWhere", Session("CategoryWhere").ToString)
            SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_ScheduleAdd", para)
        End If

        ' Runs after either branch, including when s matched neither and nothing was queued.
        Response.Redirect("NewsletterSendDone.aspx")
    End Sub
End Class
