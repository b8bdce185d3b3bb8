' Installs the application's SQL Server database from a single window. The user picks a server and
' an authentication mode, then clicking install tests the login, settles a clash with an existing
' database, creates the database and runs script files read from a folder under Program Files.
' Every statement goes through ExecuteSql, which opens a fresh connection per call, and
' ExecuteOneByOne feeds it one batch at a time. The server-level connection string serves
' existence checks, creating, dropping and user grants, while the same string with a Database
' clause serves tables, code objects and data. After every step succeeds, that database connection
' string is stored under HKEY_LOCAL_MACHINE.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Windows.Forms.DialogResult
Imports System.Security.Permissions
Imports System.IO
Imports CSKSetup

Public Class Form1

    ''' <summary>
    ''' Windows Forms expects the single-threaded apartment on its UI thread, so the entry point is
    ''' marked STAThread before the form's message loop starts.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1())
    End Sub

    ''' <summary>
    ''' InitPage must run after InitializeComponent because it sets properties on controls that
    ''' InitializeComponent creates.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        InitPage()
    End Sub

    Public Sub InitPage()
        ' A failure while listing servers is swallowed, so the list simply stays unfilled with no
        ' message; the install handler reads only the combo's Text.
        Try

            Dim oDbs As New DataBaseServers
            'Load SQL Server combo
            cbSqlServer.DataSource = DataBaseServers.GetDBServers
        Catch ex As Exception
        End Try
        ' Done stays disabled until an install attempt ends, and the progress bar stays hidden
        ' until install starts.
        btDone.Enabled = False
        LbMsg.Text = "click ""install"" to install database on your server"
        PB1.Visible = False
    End Sub

    ''' <summary>
    ''' CheckedChanged fires both when rbSqlAuth is checked and when it is unchecked, so choosing
    ''' the other radio button also lands here with Checked False.
    ''' </summary>
    Private Sub rbSqlAuth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSqlAuth.CheckedChanged
        LbMsg.Text = ""
        If rbSqlAuth.Checked Then
            TxtPass.ReadOnly = False
            txtUser.ReadOnly = False
            txtUser.Enabled = True
            TxtPass.Enabled = True
        Else
            TxtPass.ReadOnly = True
            txtUser.ReadOnly = True
            txtUser.Enabled = False
            TxtPass.Enabled = False
            'check right
            Const sMsg As String = "If you use Windows authentication, ASPNET account needs to have access right to the database." & vbCrLf & _
                "This installation will grant windows account ASPNET to the database. " & vbCrLf & _
                "If your IIS is using a different account, you need to configurate this manually." & vbCrLf & _
                "Are you sure you want to use Windows authentication?"
            ' DefaultButton2 makes No the default. Setting rbSqlAuth back to checked raises this handler
            ' again with rbSqlAuth checked, which re-enables the login fields.
            Dim rsltUseWinAuth As MsgBoxResult = _
                MsgBox(sMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Do you want to coninue?")
            ' Any answer but Yes switches the choice back to Sql Server authentication.
            If rsltUseWinAuth <> vbYes Then
                rbSqlAuth.Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole install in sequence on the UI thread: login test, handling of an existing
    ''' database, CREATE DATABASE, the object and data scripts, then Proc_Init and the registry
    ''' write. Each failing stage shows the error, hides the progress bar and enables both buttons
    ''' so the user can retry or quit.
    ''' </summary>
    Private Sub btInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btInstall.Click
        LbMsg.Text = "installing database..."
        ' The handler blocks the UI thread until it returns, so Update repaints the label now
        ' instead of after the work.
        LbMsg.Update()
        PB1.Value = 5
        PB1.Visible = True

        Dim sSource, sUser, sPassword As String
        Dim bUseSqlAuth As Boolean
        ' Trim applies to the password too, so its outer spaces are never sent.
        sSource = cbSqlServer.Text.Trim
        sUser = txtUser.Text.Trim
        sPassword = TxtPass.Text.Trim
        If rbWinAuth.Checked Then
            bUseSqlAuth = False
        Else
            bUseSqlAuth = True
        End If

        'build final connection string
        Dim sFinalCon As String = "Data Source=" & sSource & "; "
        ' bUseSqlAuth is True when rbSqlAuth (Sql Server authentication) is checked, so that branch puts
        ' the login name and password into the connection string; rbWinAuth (Windows authentication)
        ' gets Integrated Security.
        If bUseSqlAuth Then
            sFinalCon += "User ID=" & sUser & "; Password=" & sPassword
        Else
            sFinalCon += "Integrated Security=true"
        End If
        '******try to catch exception when can not open************
        If Not CanOpen(sFinalCon) Then
            LbMsg.Text = "login failed, please try again."
            PB1.Value = 0
            PB1.Visible = False
            Return
        End If

        ' These three hold the default name and change only if the user chooses to keep an
        ' existing database; sDbCon is the server string plus a Database clause.
        Dim sstrCreateDb As String = "CREATE DATABASE renviDor"
        Dim sDbCon As String = sFinalCon & "; Database=renviDor"
        Dim sDatabaseName As String = "renviDor"
        Dim bProblemOccured As Boolean = False
        'check if database exists
        If isDbExists("renviDor", sFinalCon) Then
            Const sMsg As String = "Database renviDor already exists on the server. " & vbCrLf & _
                "Continue installation will erase all data on existing renviDor database " & vbCrLf & _
                "Click ""yes"" to continue installation and replace old data." & vbCrLf & _
                "Click ""no"" to create a new database and keep current renviDor database unchanged."

            ' Yes drops and recreates, No picks a new numbered name, Cancel stops; No is the
            ' default, so pressing Enter keeps existing data.
            Dim r As MsgBoxResult = MsgBox(sMsg, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Do you want to coninue?")
            If r = vbYes Then
                'drop database
                Try
                    ' The drop script receives the name through @DatabaseName@ and runs on the
                    ' server-level string, since SQL Server refuses to drop a database that the
                    ' dropping connection is using.
                    ExecuteSql(ReplaceUser(GetSql("Del"), sDatabaseName), sFinalCon)
                Catch ex As Exception
                    bProblemOccured = True
                    Dim sProblem As String = ex.Message
                    LbMsg.Text = "dropping database failed, you can install database manually"
                    btInstall.Enabled = True
                    btDone.Enabled = True
                    PB1.Value = 0
                    PB1.Visible = False
                    MsgBox(sProblem, MsgBoxStyle.Critical, "error")
                    Exit Sub
                End Try
            ElseIf r = vbNo Then
                'create new DB
                Try
                    ' On return, sstrCreateDb, sDbCon and sDatabaseName all name the first free
                    ' renviDorN. For example, if renviDor2 exists and renviDor3 does not, all
                    ' three use renviDor3.
                    GetNewDataBaseName(sstrCreateDb, sDbCon, sDatabaseName, sFinalCon)
                Catch ex As Exception
                    bProblemOccured = True
                    Dim sProblem As String = ex.Message
                    LbMsg.Text = "creating database failed, you can install database manually"
                    btInstall.Enabled = True
                    btDone.Enabled = True
                    PB1.Value = 0
                    PB1.Visible = False
                    MsgBox(sProblem, MsgBoxStyle.Critical, "error")
                    Exit Sub
                End Try
            ElseIf r = vbCancel Then
                PB1.Value = 0
                PB1.Visible = False
                LbMsg.Text = "Installation cancelled, you can click ""install"" to reinstall it."
                Exit Sub
            End If
        End If
        PB1.Visible = True
        PB1.Value = 20
        'create database
        Try
            ' Creation runs on the server-level string because sDbCon names a database that does
            ' not exist yet.
            ExecuteSql(sstrCreateDb, sFinalCon)
        Catch ex As Exception
            bProblemOccured = True
            LbMsg.Text = "creating database failed, you can install database manually" & vbCrLf
            Dim sProblem As String = ex.Message
            MsgBox(sProblem, MsgBoxStyle.Critical, "error")
            btInstall.Enabled = True
            btDone.Enabled = True
            PB1.Value = 0
            PB1.Visible = False
            Exit Sub
        End Try

        PB1.Value = 30
        'create table
        'create function
        'create view
        'create procedure
        'add User
        Try
            ' Scripts run in a fixed order, objects before data, and the first exception skips the
            ' rest; the function and procedure scripts go through ExecuteOneByOne so one file can
            ' hold several batches, while the table and data scripts are each sent as one command.
            ExecuteSql(GetSql("Table"), sDbCon)
            PB1.Value = 40
            ' GetSqlEncrypted returns the file text unchanged, so these files are read as plain
            ' SQL.
            ExecuteOneByOne(GetSqlEncrypted("Udf"), sDbCon)
            PB1.Value = 50
            ExecuteOneByOne(GetSql("View"), sDbCon)
            PB1.Value = 60
            ExecuteOneByOne(GetSqlEncrypted("Sp"), sDbCon)
            ' This runs only when rbWinAuth (Windows authentication) is checked. The script runs on the
            ' server-level connection, so it must name the database itself through the
            ' @DatabaseName@ placeholder.
            If Not bUseSqlAuth Then
                ExecuteSql(ReplaceUser(GetSql("User"), sDatabaseName), sFinalCon)
            End If
            PB1.Value = 70
            ExecuteSql(GetSql("Data"), sDbCon)
            ' Proc_Init is called through sDbCon, so it is resolved inside the newly created
            ' database after the data load.
            ExecuteSql("Exec Proc_Init", sDbCon)
            PB1.Value = 80
        Catch ex As Exception
            bProblemOccured = True
            LbMsg.Text = "installing failed, you can install database manually"
            Dim sProblem As String = ex.Message
            MsgBox(sProblem, MsgBoxStyle.Critical, "error")
            btInstall.Enabled = True
            btDone.Enabled = True
            PB1.Value = 0
            PB1.Visible = False
            Exit Sub
        End Try

        ' The stored string is sDbCon, which includes the login name and password when Sql Server
        ' authentication was chosen.
        WriteToRegistry(sDbCon)

        LbMsg.Text = "database has been installed on your machine"
        PB1.Visible = False
        ' Install is disabled after success so the same database is not built twice from this
        ' window.
        btInstall.Enabled = False
        btDone.Enabled = True
    End Sub

    ''' <summary>
    ''' Opens a new connection for each call and sends the whole text as one command; the row count
    ''' from ExecuteNonQuery is kept in rsltCreate and never returned, and any exception reaches the
    ''' caller's catch block.
    ''' </summary>
    Private Sub ExecuteSql(ByVal sStrSql As String, ByVal sstrCon As String)
        Dim sqlCmd As SqlCommand
        Dim sqlCon As SqlConnection
        Dim sDatabase As String = sstrCon
        sqlCon = New SqlConnection(sDatabase)
        sqlCmd = New SqlCommand(sStrSql, sqlCon)
        Dim rsltCreate As Integer
        Try
            sqlCon.Open()
            rsltCreate = sqlCmd.ExecuteNonQuery()
            sqlCmd.Dispose()
            sqlCon.Close()
            sqlCon.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub ExecuteOneByOne(ByVal sstrSql As String, ByVal sstrCon As String)
        Dim aStr() As String
        ' Splits on the marker --qqOne--, matched case-insensitively, because SQL Server requires
        ' statements such as CREATE FUNCTION and CREATE PROCEDURE to start their own batch. For
        ' example "A--qqOne--B" runs A then B, each on its own connection; empty pieces, such as
        ' text after a trailing marker, are still passed to ExecuteSql.
        aStr = Regex.Split(sstrSql, "\-\-qqOne\-\-", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        For Each s As String In aStr
            ExecuteSql(s, sstrCon)
        Next
    End Sub

    ''' <summary>
    ''' Returns False for any open failure, whether a wrong server name, a refused login or a
    ''' timeout, so the caller shows one login message for all of them.
    ''' </summary>
    Private Function CanOpen(ByVal sstrCon As String) As Boolean
        Dim bOpen As Boolean = True
        Dim sqlCon As SqlConnection
        Dim sDatabase As String = sstrCon
        sqlCon = New SqlConnection(sDatabase)
        Try
            sqlCon.Open()
        Catch ex As Exception
            bOpen = False
        Finally
            If sqlCon.State = ConnectionState.Open Then sqlCon.Close()
        End Try
        Return bOpen
    End Function

    ''' <summary>
    ''' A missing script file throws out of GetSql; inside the install handler's try blocks it is
    ''' reported like a SQL failure. For a 32-bit process on 64-bit Windows, the Program Files path
    ''' is the x86 folder.
    ''' </summary>
    Public Function GetSql(ByVal strObject As String) As String
        Dim strProgramFiles As String
        strProgramFiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim strRenviDorDir As String = Path.Combine(strProgramFiles, "RenbemexMail\db\script")
        ' For example, GetSql("Udf") reads Program Files\RenbemexMail\db\script\CreateUdf.Sql.
        Dim strSqlPath As String = Path.Combine(strRenviDorDir, "Create" & strObject & ".Sql")
        Dim srSql As StreamReader = File.OpenText(strSqlPath)
        Dim sSql As String = srSql.ReadToEnd
        Return sSql
    End Function

    Public Function GetSqlEncrypted(ByVal strObject As String) As String
        Dim sSql As String = GetSql(strObject)
        Return sSql
    End Function

    Private Function DecryptString(ByVal sEncrypted As String) As String
        Dim crpt As New qqCrypt
        crpt.PassPhrase = "YOUR_PASSPHRASE_HERE"
        Dim sTest As String = crpt.DecryptString(sEncrypted)
        Return sTest
    End Function

    ''' <summary>
    ''' Needs write access to HKEY_LOCAL_MACHINE, normally administrator rights. CreateSubKey
    ''' succeeds when the key already exists, and both values are overwritten on each install;
    ''' registry paths are case-insensitive, so the reopened path matches the created key.
    ''' </summary>
    Public Sub WriteToRegistry(ByVal sstrCon As String)
        'create key
        Dim regSoftware As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
        regSoftware.CreateSubKey("RenbemexMail")
        regSoftware.Close()
        Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\RenbemexMail", True)
        regKey.SetValue("strCon", sstrCon)
        regKey.SetValue("machine", Environment.MachineName)
    End Sub

    ''' <summary>
    ''' Requires the key written by WriteToRegistry, because OpenSubKey returns Nothing when the key
    ''' is absent; a missing value yields a fixed placeholder text.
    ''' </summary>
    Public Function GetValue() As String
        Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\RenbemexMail", False)
        Dim sValue As String = CStr(regKey.GetValue("strCon", "x"))
        If sValue = "x" Then
            sValue = "that is shit"
        End If
        Return sValue
    End Function

    Private Sub btDone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btDone.Click
        Me.Close()
    End Sub

    Private Function ReplaceUser(ByVal sStrSql As String, ByVal sDatabase As String)
        ' CompareMethod.Text makes placeholder matching case-insensitive. For example, with
        ' database renviDor3 on machine PC1, "@DatabaseName@ on @MachineName@" becomes "renviDor3
        ' on PC1".
        Dim sSql As String = Replace(sStrSql, "@DatabaseName@", sDatabase, , , CompareMethod.Text)
        sSql = Replace(sSql, "@MachineName@", Environment.MachineName, , , CompareMethod.Text)
        Return sSql
    End Function

    Private Function isDbExists(ByVal strDatabase As String, ByVal fstrCon As String) As Boolean
        ' Doubling single quotes keeps the name inside the SQL literal; any nonzero count means
        ' the database exists.
        Dim sSql As String = "SELECT COUNT(*) FROM dbo.sysdatabases WHERE Name = '" & _
           Replace(strDatabase, "'", "''") & "'"
        Dim iRslt As Integer = GetOneInt(sSql, fstrCon)
        If iRslt = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The bare Throw passes the original exception on, and Finally closes the connection on both
    ''' the success and the failure path.
    ''' </summary>
    Private Function GetOneInt(ByVal fStrSql As String, ByVal fstrConnect As String) As Integer
        Dim cNet As New SqlConnection(fstrConnect)
        Dim cmdGetId As New SqlCommand(fStrSql, cNet)
        Dim iRslt As Integer
        Try
            cNet.Open()
            iRslt = CInt(cmdGetId.ExecuteScalar())
            Return iRslt
        Catch
            Throw
        Finally
            If cNet.State = ConnectionState.Open Then
                cNet.Close()
                cNet = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Tries suffixes from 2 upward, setting all three ByRef outputs before each check so the
    ''' caller's create statement, connection string and name always agree; each try costs one query
    ''' on the server-level connection.
    ''' </summary>
    Private Sub GetNewDataBaseName(ByRef sstrCreateDb As String, ByRef sDbCon As String, ByRef sDatabaseName As String, ByVal sstrCon As String)
        Dim i As Integer
        ' If every name from renviDor2 to renviDor99 exists, the loop ends with renviDor99
        ' still set, and the later CREATE DATABASE fails on it.
        For i = 2 To 99
            sstrCreateDb = "CREATE DATABASE renviDor" & i.ToString
            sDbCon = sstrCon & "; Database=" & "renviDor" & i.ToString
            sDatabaseName = "renviDor" & i.ToString
            If isDbExists(sDatabaseName, sstrCon) = False Then
                Exit Sub
            End If
        Next
    End Sub
End Class
