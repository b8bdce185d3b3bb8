Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Xunit

Public Class DatabaseInstallTests

    Const ServerCon As String = "Data Source=127.0.0.1; User ID=sa; Password=renviDor1"

    ' 007: the scripts that ship with it, run by Form1's own steps in btInstall_Click's order on a
    ' database of their own, give every table, view, function and procedure, the seed rows and
    ' the administrator that Proc_Init makes.
    <Fact>
    Public Sub ScriptsInstallObjectsSeedAndAdministrator()
        Const Name As String = "renviDorTest"
        Dim dbCon As String = ServerCon & "; Database=" & Name
        ' GetSql reads ProgramFiles\RenbemexMail\db\script, which is relative here: the build
        ' copies the scripts there beside the program.
        Environment.CurrentDirectory = Path.GetDirectoryName(GetType(InstallDatabase.Form1).Assembly.Location)
        ' Built without its constructor, which needs an X display; these methods use no control.
        Dim f As InstallDatabase.Form1 = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(InstallDatabase.Form1)), InstallDatabase.Form1)

        If CBool(Priv(f, "isDbExists", Name, ServerCon)) Then
            Priv(f, "ExecuteSql", Priv(f, "ReplaceUser", f.GetSql("Del"), Name), ServerCon)
        End If
        Priv(f, "ExecuteSql", "CREATE DATABASE " & Name, ServerCon)
        Priv(f, "ExecuteSql", f.GetSql("Table"), dbCon)
        f.ExecuteOneByOne(f.GetSqlEncrypted("Udf"), dbCon)
        f.ExecuteOneByOne(f.GetSql("View"), dbCon)
        f.ExecuteOneByOne(f.GetSqlEncrypted("Sp"), dbCon)
        Priv(f, "ExecuteSql", f.GetSql("Data"), dbCon)
        Priv(f, "ExecuteSql", "Exec Proc_Init", dbCon)

        Dim all As String = f.GetSql("Table") & f.GetSql("Udf") & f.GetSql("View") & f.GetSql("Sp")
        Dim counts As New Dictionary(Of String, Integer)
        Using cn As New SqlConnection(dbCon)
            cn.Open()
            For Each m As Match In Regex.Matches(all, "CREATE (TABLE|FUNCTION|VIEW|PROCEDURE) (?:dbo\.)?(\w+)")
                Dim kind As String = m.Groups(1).Value
                Dim obj As String = m.Groups(2).Value
                counts(kind) = If(counts.ContainsKey(kind), counts(kind), 0) + 1
                If kind = "PROCEDURE" Then
                    Dim cmd As New SqlCommand(obj, cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    SqlCommandBuilder.DeriveParameters(cmd)
                ElseIf kind = "FUNCTION" Then
                    Scalar(cn, "SELECT dbo." & obj & "(NULL)")
                Else
                    Scalar(cn, "SELECT COUNT(*) FROM " & obj)
                End If
            Next
            Assert.Equal(New Integer() {22, 5, 13, 49}, New Integer() {counts("TABLE"), counts("FUNCTION"), counts("VIEW"), counts("PROCEDURE")})

            Assert.Equal(19, CInt(Scalar(cn, "SELECT COUNT(*) FROM tblAction")))
            Assert.Equal(5, CInt(Scalar(cn, "SELECT COUNT(*) FROM tblMenuHead")))
            Assert.Equal(19, CInt(Scalar(cn, "SELECT COUNT(*) FROM tblMenuSub")))
            Assert.Equal(3, CInt(Scalar(cn, "SELECT COUNT(*) FROM enumSex")))
            Assert.Equal(4, CInt(Scalar(cn, "SELECT COUNT(*) FROM enumEmailFormat")))
            ' The administrator that signs in first holds every action.
            Assert.Equal(19, CInt(Scalar(cn, "SELECT COUNT(*) FROM vwUserAction WHERE UserId = " &
                "(SELECT UserId FROM tblUser WHERE UserName = 'admin' AND Password = 'admin' AND FromEmail = 'admin@example.com')")))
        End Using
    End Sub

    ' 007: a login that the server refuses leaves the form with its own message and installs nothing.
    <Fact>
    Public Sub WrongLoginIsRefusedWithTheFormsMessage()
        Using f As New InstallDatabase.Form1
            f.Controls("cbSqlServer").Text = "127.0.0.1"
            f.Controls("TxtPass").Text = "wrong"
            Priv(f, "btInstall_Click", f, EventArgs.Empty)
            Assert.Equal("login failed, please try again.", f.Controls("LbMsg").Text)
            Assert.False(f.Controls("PB1").Visible)
        End Using
    End Sub

    Private Shared Function Priv(ByVal target As Object, ByVal method As String, ByVal ParamArray args() As Object) As Object
        Try
            Return target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Private Shared Function Scalar(ByVal cn As SqlConnection, ByVal sql As String) As Object
        Return New SqlCommand(sql, cn).ExecuteScalar()
    End Function
End Class
