Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.ApplicationBlocks.Data
''' <summary>
''' Shows the installed license edition and lets an authorized user upgrade it. LoadData reads the
''' key stored in enumSetting and maps its prefix to an edition. ButUpgrade_Click checks a new key
''' locally, then remotely through isValidKey, GrabUrl and DeCode, before writing the key back and
''' reloading.
''' </summary>
Public Class SettingLicense
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set by isValidKey: True when the validation server answered, False when fetching its page
    ''' threw. This lets a False result from isValidKey be reported as either an unreachable server
    ''' or a rejected key. It is only meaningful right after that call.
    ''' </summary>
    Private m_IsAvailable As Boolean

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
    ''' Access needs a session user holding right 19; a missing session goes to the login page and a
    ''' missing right goes to the error page. The labels are filled only on the first request, and
    ''' postbacks keep their values.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sOperation As Integer = 19
        Dim sCurrentUser As Integer
        If Session("UserId") Is Nothing Then
            Response.Redirect("Login.aspx")
        Else
            sCurrentUser = Session("UserId")
            If isAllowed(sCurrentUser, sOperation) = False Then
                Response.Redirect("AuthError.aspx")
            End If
        End If
        If Page.IsPostBack = False Then
            Me.LoadData()
        End If
    End Sub

    Sub LoadData()
        Dim sKey As String
        Dim sCode As String
        ' An empty enumSetting means there is no key row to read or update, so the upgrade button
        ' is disabled and nothing else is shown.
        Dim intCount As Integer = GetOneInt("Select Count(*) FROM enumSetting")
        If intCount = 0 Then
            ErrMsg.Text = "This software is not correctly installed, please contact your system adminstrator"
            ButUpgrade.Enabled = False
            Exit Sub
        End If
        Dim strQuery As String
        strQuery = "SELECT * FROM enumSetting"

        Dim myReader As SqlDataReader
        myReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strQuery)
        sKey = ""
        sCode = ""
        ' When several rows exist, each one overwrites the previous values, so the last row read
        ' wins.
        While myReader.Read()
            sKey = DeNullString(myReader("ProductKey"))
            sCode = DeNullString(myReader("strCode"))
        End While
        myReader.Close()
        LbKey.Text = sKey
        ' An empty or null ProductKey means the free edition. LbKey then holds description text
        ' rather than a key, and ButUpgrade_Click later reads that text as the old key.
        If sKey = "" Then
            LbKey.Text = "free version, no product key needed"
            LbEdition.Text = "free version"
            LbLimitation.Text = "Send to lists of up to 1,000 emails. Max. 2 lists."
            Exit Sub
        End If
        ' Only the first three characters select the edition; for example, "QQ2-..." gives
        ' Professional. Any other prefix leaves the limitation label unchanged.
        If sKey.StartsWith("QQ1") Then
            LbEdition.Text = "Light version"
            LbLimitation.Text = "Send to lists of up to  25,000 emails. Max. 5 listsr"
        ElseIf sKey.StartsWith("QQ2") Then
            LbEdition.Text = "Professional version"
            LbLimitation.Text = "Send to lists of up to 50,000 emails. Max. 25 lists"
        ElseIf sKey.StartsWith("QQ3") Then
            LbEdition.Text = "Enterprise version"
            LbLimitation.Text = "no limitation"
        Else
            LbEdition.Text = "error occurs, can not identify version"
        End If


    End Sub

    Private Sub ButUpgrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButUpgrade.Click
        ErrMsg.Text = ""
        Dim sNewKey As String = TxtKey.Text.Trim
        ' The cheap local checks run first, so the remote lookup happens only for text that starts
        ' with "QQ" and is at least 20 characters long after trimming.
        If sNewKey = "" Then
            ErrMsg.Text = "please enter a valid product key"
            Exit Sub
        End If
        If Not sNewKey.StartsWith("QQ") Or sNewKey.Length < 20 Then
            ErrMsg.Text = "please enter a valid product key"
            Exit Sub
        End If

        ' m_IsAvailable must be read after isValidKey, which resets it on each call.
        If Not isValidKey(sNewKey) Then
            If Not m_IsAvailable Then
                ErrMsg.Text = "product key validation server is temporarily unavailable or there is no internet connection on your server.<br>Please try again later.<br>Contact your software seller if this problem continue happening."
            Else
                ErrMsg.Text = "The product key you entered is invalid"
            End If
            Exit Sub
        End If
        Dim sHashCode As String
        Dim sWindowsKey As String = GetWindowsKey()
        Dim sCalKey As String
        ' The stored code is hashed from the first three key characters plus the value from
        ' GetWindowsKey, for example "QQ3" followed by that value.
        sCalKey = Microsoft.VisualBasic.Left(sNewKey, 3) & sWindowsKey
        sHashCode = ToHashCode(sCalKey)
        Dim sOldKey As String = LbKey.Text.Trim

        ' Captures the single digit after "QQ" when it is followed by a hyphen. An old "QQ1-..."
        ' and a new "QQ3-..." give 1 and 3, so the upgrade proceeds; a new "QQ1-..." over an old
        ' "QQ2-..." is refused. If either key lacks the pattern, such as the free-version text in
        ' LbKey, no comparison is made and the upgrade goes ahead.
        Dim strMatch As String = "QQ(?<sReturn>\d)\-"
        Dim sOldVersion As String = RegexGetvalue(sOldKey, strMatch)
        Dim sNewVersion As String = RegexGetvalue(sNewKey, strMatch)
        Dim intOldVersion, intNewVersion As Integer
        If sOldVersion <> "" And sNewVersion <> "" And IsNumeric(sOldVersion) And IsNumeric(sNewVersion) Then
            intOldVersion = CInt(sOldVersion)
            intNewVersion = CInt(sNewVersion)
            If intOldVersion >= intNewVersion Then
                ErrMsg.Text = "Your current version is higher than or equal to the product key you entered. <br> There is no need to upgrade.<br>Upgrade cancelled."
                Exit Sub
            End If
        End If

        Dim strUpgrade As String
        ' There is no WHERE clause, so every row of enumSetting gets the new key and code; the
        ' values are passed as parameters.
        strUpgrade = "UPDATE enumSetting SET ProductKey=@ProductKey, strCode =@strCode"
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strUpgrade, New SqlParameter("@ProductKey", sNewKey), New SqlParameter("@strCode", sHashCode))
        ErrMsg.Text = "License key upgraded successfully."
        ' Reloads so the labels show the new edition immediately.
        LoadData()
    End Sub

    ''' <summary>
    ''' Downloads the whole response body as one string. Any network or HTTP error is thrown to the
    ''' caller, and isValidKey relies on that.
    ''' </summary>
    Private Function GrabUrl(ByVal strUrl As String) As String
        Dim strContent As String
        Dim objWebClient As New System.Net.WebClient()
        Dim objStream As Stream = objWebClient.OpenRead(strUrl)
        Dim objReader As StreamReader = New StreamReader(objStream)
        strContent = objReader.ReadToEnd()
        objStream.Close()
        objWebClient.Dispose()
        Return strContent
    End Function

    ''' <summary>
    ''' Sends the key as the id query value. Any exception is treated as the server being
    ''' unavailable; otherwise validity depends only on DeCode's reading of the returned page.
    ''' </summary>
    Function isValidKey(ByVal fProductKey As String) As Boolean
        m_IsAvailable = True
        Dim strFullUrl As String
        strFullUrl = "http://licensing.example/mailcheck/productkey.aspx?id=" & fProductKey
        Dim strReturn As String = ""
        Try
            strReturn = GrabUrl(strFullUrl)
        Catch ex As Exception
            m_IsAvailable = False
            Return False
        End Try
        Return DeCode(strReturn)

    End Function


    ''' <summary>
    ''' Expects the page to contain value=[...]. Singleline lets the capture span line breaks, and
    ''' the greedy .* runs to the last closing bracket. An empty page or no match means invalid; a
    ''' decrypted payload containing "nnn" means rejected, and anything else is accepted.
    ''' </summary>
    Private Function DeCode(ByVal strWeb As String) As Boolean
        If strWeb = "" Then
            Return False
        End If
        Dim Op As RegexOptions = RegexOptions.Singleline
        Dim Expression As String = "value=\[(?<sback>.*)\]"
        Dim m As Match = Regex.Match(strWeb, Expression, Op)
        If m.Success Then
            Dim s, sDeCode As String
            s = m.Groups("sback").Value.ToString
            sDeCode = DecryptKey(s)
            If sDeCode.IndexOf("nnn") <> -1 Then
                Return False
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Passes the captured text to qqCrypt.DecryptString and returns its result unchanged.
    ''' </summary>
    Function DecryptKey(ByVal EncryptedStr As String) As String
        Dim oCrypt As New qqCrypt
        Return oCrypt.DecryptString(EncryptedStr)
    End Function

End Class
