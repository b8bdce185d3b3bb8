Imports System.Data.SqlClient

''' <summary>
''' Installs the database once per test run through 007's own Form1 methods, in the order its
''' install button runs them, against the SQL Server stand-in, and writes the registry value that
''' 003 and 004 read. Tests that need the database call Install first.
''' </summary>
Public Module TestDatabase
    Public Const Server As String = "Data Source=127.0.0.1; User ID=sa; Password=renviDor1"
    Private m_Con As String

    Public Function Install() As String
        If m_Con IsNot Nothing Then Return m_Con
        Dim f As New InstallDatabase.Form1
        Dim db As String = Server & "; Database=renviDor"
        Using cn As New SqlConnection(Server)
            cn.Open()
            Dim cmd As New SqlCommand("SELECT COUNT(*) FROM dbo.sysdatabases WHERE Name = 'renviDor'", cn)
            If CInt(cmd.ExecuteScalar()) > 0 Then
                cmd.CommandText = "DROP DATABASE renviDor"
                cmd.ExecuteNonQuery()
            End If
        End Using
        f.ExecuteOneByOne("CREATE DATABASE renviDor", Server)
        f.ExecuteOneByOne(f.GetSql("Table"), db)
        f.ExecuteOneByOne(f.GetSqlEncrypted("Udf"), db)
        f.ExecuteOneByOne(f.GetSql("View"), db)
        f.ExecuteOneByOne(f.GetSqlEncrypted("Sp"), db)
        f.ExecuteOneByOne(f.GetSql("Data"), db)
        f.ExecuteOneByOne("Exec Proc_Init", db)
        f.WriteToRegistry(db)
        ' Mono writes a registry change to its store about 3 seconds later (or at exit); the site's
        ' process reads the value once, at its first page, so it must be on disk before that.
        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\RenbemexMail").Flush()
        m_Con = db
        Return m_Con
    End Function

    ''' <summary>The first value the SQL returns (a uniqueidentifier as text); @p0, @p1, ... are the args.</summary>
    Public Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
        Using cn As New SqlConnection(Install())
            cn.Open()
            Dim cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Dim v As Object = cmd.ExecuteScalar()
            Return If(TypeOf v Is System.Guid, v.ToString(), v)
        End Using
    End Function

    Public Sub Exec(ByVal sql As String, ByVal ParamArray args() As Object)
        Scalar(sql, args)
    End Sub
End Module
