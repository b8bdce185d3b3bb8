Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web.mail


''' <summary>
''' Login page that, on its first load, checks that the database can be opened and seeds a default
''' settings row, then on Button1 checks the entered user name and password against stored users.
''' CanOpen keeps the connection error in m_Msg, and InitPage shows it in Label1 and disables
''' Button1 so no login can be tried. A match stores the user id in Session("UserId") and redirects
''' to start.aspx. RemoveTemp and DelImportFolder delete folders together with their contents.
''' </summary>
Public Class login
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
    ''' Set only by CanOpen when opening fails, and shown by InitPage after the fixed error text.
    ''' </summary>
    Dim m_Msg As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Checking and seeding run only on the first request, not on postbacks from Button1.
        If Not Page.IsPostBack Then
          InitPage()
        End If
    End Sub

    'check whether there is one
    Sub InitPage()
        'check the database
        if not CanOpen(strConnect)
          Label1.Text = "Database for this application is not correctly installed,<br> please contact your system administrator<br>" & m_msg
          Button1.Enabled = False
          exit sub
        end if

        Dim count As Integer

        ' The settings table is seeded only when it has no rows, so an existing row is never
        ' changed.
        count = GetOneInt("Select Count(*) FROM enumSetting")
        If count = 0 Then
          Dim strSql As String
          ' Replace doubles single quotes so the URL stays inside the SQL literal, e.g. o'x
          ' becomes o''x.
          strSql = "INSERT INTO enumSetting(SmtpServer, ApplicationUrl) values('127.0.0.1', '" + Replace(CStr(CurrentUrl()), "'", "''") + "')"
          ExecuteSql(strSql)
        End If
    End Sub

    Sub RemoveTemp()
        Dim strTempFolder As String
        Dim strOut As String

        strTempFolder = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        strOut = path.combine(strTempFolder, "RenbemexMail\db\script")
        If Directory.Exists(strOut) = True Then
          ' True deletes the folder with all its files and subfolders.
          Directory.Delete(strOut, True)
        End If

    end sub

    Private Function CanOpen(strCon As String) As Boolean
      Dim con As SqlConnection
      Dim bRet As Boolean
                        
      ' Starts as True; any exception from Open turns it False and keeps the message for InitPage.
      bRet = True
      con = new SqlConnection(strCon)
      Try
          con.Open
          con.dispose()
      Catch ex As Exception
          m_Msg = ex.Message 
          bRet = false
      Finally
      End Try
      CanOpen = bRet
    End Function

    Function CurrentUrl
        Dim ServerName As String
        Dim appPath As String 
        Dim ret As String 
        ServerName = Request.ServerVariables("Server_Name")
        appPath = request.ApplicationPath

        ret = "http://" & servername & appPath
        currentUrl = ret
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim strUser,strPass As String
        Dim found As Boolean
        Dim reader As SqlDataReader
        Dim strSql As String
        Dim userid As Integer
        strUser = txtUser.Text
        strPass = txtPass.Text

        found = False

        strSql = "SELECT UserId, UserName, Password FROM tblUser"
        reader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql)
        ' Every user row is read; if several rows match, the UserId of the last match is kept.
        while reader.read
            if reader("UserName") = strUser AND reader("Password") = strPass then
                found = True
                UserId = cint(reader("UserId"))
            End if
        end while
        reader.close()

        'open a new session for the user.
        if found then
            Session("UserId") = userid
            Response.Redirect("start.aspx")
        else
            Label1.Text = "User name or password invalide"
        end if
    End Sub


    'this should be done after the import is done.
    Sub DelImportFolder(sUserId As Integer)
        Dim userFolder As String
        Dim pathToImportFolder As string

        ' MapPath resolves the relative folder, for user 5 "qqimport\5", and any error while
        ' deleting it is ignored.
        userFolder = "qqimport\" & cstr(sUserid)
        pathToImportFolder = server.MapPath(userFolder)
        If Directory.Exists(pathToImportFolder) = True Then
          try
            Directory.Delete(pathToImportFolder, True)
          catch msgEx as exception
          end try
        End If
    end sub
End Class
