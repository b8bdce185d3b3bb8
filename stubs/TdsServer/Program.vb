' A stand-in for SQL Server: a small TDS server on 127.0.0.1 that hands the T-SQL of this project's code and
' database scripts on to a MariaDB server (see scripts/db.sh). It is not a general SQL Server: it carries what
' this project sends. SQL logins are checked against its own setting (App.config); Integrated Security is refused.
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MySqlConnector

Module Program
    Public LoginUser As String
    Public LoginPassword As String
    Public MariaDb As String
    Public Trace As Boolean = Environment.GetEnvironmentVariable("TDS_TRACE") = "1"

    Sub Main()
        Dim cfg = ConfigurationManager.AppSettings
        LoginUser = cfg("LoginUser")
        LoginPassword = cfg("LoginPassword")
        MariaDb = cfg("MariaDb")
        Dim port = CInt(If(cfg("Port"), "1433"))
        Prepare()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim t As New Thread(AddressOf New Session(client).Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ''' <summary>The database 'master' with the catalog views that the project's SQL asks for.</summary>
    Private Sub Prepare()
        Using c As New MySqlConnection(New MySqlConnectionStringBuilder(MariaDb) With {.Database = ""}.ConnectionString)
            c.Open()
            For Each stmt In {
                "CREATE DATABASE IF NOT EXISTS master CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci",
                "CREATE OR REPLACE VIEW master.sysdatabases AS SELECT CAST(SCHEMA_NAME AS CHAR(128)) COLLATE utf8mb4_general_ci AS name, 0 AS dbid FROM information_schema.SCHEMATA WHERE SCHEMA_NAME NOT IN ('mysql', 'performance_schema', 'information_schema', 'sys')",
                "CREATE OR REPLACE VIEW master.sysobjects AS SELECT CAST(TABLE_SCHEMA AS CHAR(128)) COLLATE utf8mb4_general_ci AS db, CAST(TABLE_NAME AS CHAR(128)) COLLATE utf8mb4_general_ci AS name, IF(TABLE_TYPE = 'VIEW', 'V', 'U') AS xtype FROM information_schema.TABLES UNION ALL SELECT CAST(ROUTINE_SCHEMA AS CHAR(128)) COLLATE utf8mb4_general_ci, CAST(ROUTINE_NAME AS CHAR(128)) COLLATE utf8mb4_general_ci, 'FN' FROM information_schema.ROUTINES",
                "CREATE TABLE IF NOT EXISTS master.`_tds_proc` (name VARCHAR(128) PRIMARY KEY, body LONGTEXT)"}
                Using cmd As New MySqlCommand(stmt, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Module
