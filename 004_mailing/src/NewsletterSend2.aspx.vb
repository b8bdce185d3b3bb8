''' <summary>
''' Second step of sending: the user picks immediate delivery or a scheduled date and hour, and that
''' choice goes to NewsletterSend3 in the query string along with the campaign id. Page_Load checks
''' login and right 9 and disables the button when no id is given. On first load it also hides the
''' scheduling rows, defaults the date to tomorrow and fills the hour list. The radio button
''' handlers toggle those rows, and enter_Click builds the redirect URL from the current choice.
''' </summary>
Public Class NewsletterSend2
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Recomputed on every request, postbacks included, as today and twelve months ahead in
    ''' yyyy/MM/dd form.
    ''' </summary>
    Protected strFromDate, strToDate As String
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
    Protected WithEvents enter As System.Web.UI.WebControls.Button
    Protected WithEvents rbImmediately As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rbSchedule As System.Web.UI.WebControls.RadioButton
    Protected WithEvents TxtDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtHour As System.Web.UI.WebControls.TextBox
    Protected WithEvents trHour As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents TrTime As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents RangeValidator1 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents trDate As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents DdHour As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LbTime As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' check rights
        Dim strId As String
        Dim right As Integer = 9       ' This page needs rights 9
        If (Session("UserId") = Nothing) Then
            Response.Redirect("Login.aspx")
        Else
            Dim userId As Integer = CInt(Session("UserId"))
            If Not isAllowed(userId, right) Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        ' If() turns a missing id into an empty string, so Trim does not fail and the page can
        ' show its message instead.
        strId = If(Request.QueryString("id"), "").Trim
        If strId = "" Then
            enter.Enabled = False
            Label1.Text = "No newsletter selected"
        End If

        strFromDate = Now.ToString("yyyy/MM/dd")
        strToDate = Now.AddMonths(12).ToString("yyyy/MM/dd")
        If Not Me.Page.IsPostBack Then
            trDate.Visible = False
            trHour.Visible = False
            TrTime.Visible = False

            rbSchedule.Checked = False

            ' Defaults to tomorrow, in the same yyyy/MM/dd form as strFromDate and strToDate.
            TxtDate.Text = Now.AddDays(1).ToString("yyyy/MM/dd")

            BindHours()


        End If
    End Sub
    ''' <summary>
    ''' Fills the hour list with 0 to 23 and shows the server's current time in LbTime, so the
    ''' chosen hour can be judged against server time.
    ''' </summary>
    Private Sub BindHours()
        Dim myArr As New ArrayList
        Dim i As Integer
        For i = 0 To 23
            myArr.Add(i)
        Next
        DdHour.DataSource = myArr
        DdHour.DataBind()
        Dim strCurrent As String
        strCurrent = Now.ToString("yyyy-MMM-dd HH:mm")
        LbTime.Text = strCurrent
    End Sub


    ''' <summary>
    ''' Shows the date, hour and current-time rows only while scheduled delivery is selected.
    ''' </summary>
    Private Sub rbSchedule_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSchedule.CheckedChanged
        If rbSchedule.Checked Then
            trDate.Visible = True
            trHour.Visible = True
            TrTime.Visible = True
        Else
            trDate.Visible = False
            trHour.Visible = False
            TrTime.Visible = False

        End If
    End Sub

    Private Sub rbImmediately_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbImmediately.CheckedChanged
        If rbImmediately.Checked Then
            trDate.Visible = False
            trHour.Visible = False
        Else
            trDate.Visible = True
            trHour.Visible = True
        End If
    End Sub

    Private Sub enter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles enter.Click
        Dim strId, strUrl As String
        ' strUrl starts as Nothing, and concatenation treats that as empty, so the URL begins with
        ' the page name.
        strUrl += "NewsletterSend3.aspx"
        strId = Request.QueryString("id").Trim
        strUrl += "?id=" + strId

        ' Immediate sends add s=i. Scheduled ones add s=s with the date text and hour, so hour 9
        ' ends the URL with &h=9. With neither option checked, only id is passed.
        If rbImmediately.Checked = True Then
            strUrl += "&s=i"
        ElseIf rbSchedule.Checked = True Then
            Dim strDate, strHour As String
            strDate = TxtDate.Text.Trim
            strHour = DdHour.SelectedValue
            strUrl += "&s=s&d=" + strDate + "&h=" + strHour
        End If


        Response.Redirect(strUrl)
    End Sub
End Class
