' A stand-in for SQL Server (part of stubs/TdsServer): one client connection. It answers PRELOGIN and LOGIN7,
' then runs SQL batches and RPC calls: plain statements go to MariaDB translated, stored procedures are kept as
' T-SQL text (table _tds_proc of each database) and run here statement by statement, scalar functions become
' MariaDB functions, tables and views become MariaDB tables and views.
Imports System.Net.Sockets
Imports MySqlConnector

Public Class Frame
    Public Vars As New Dictionary(Of String, VarSlot)(StringComparer.OrdinalIgnoreCase)
    Public Depth As Integer
    Public ReturnStatus As Integer
    Public Cursors As New Dictionary(Of String, CursorState)(StringComparer.OrdinalIgnoreCase)
End Class

Public Class CursorState
    Public Unit As Unit
    Public Query As SelectStatement
    Public Rows As List(Of Object())
    Public Pos As Integer
End Class

Public Class Arg
    Public Name As String
    Public Value As Object
    Public IsOutput As Boolean
    Public Type As TypeInfo
    Public Target As VariableReference
End Class

Public Class ProcDef
    Public Unit As Unit
    Public Body As ProcedureStatementBody
End Class

Public Class ResultSet
    Public Names As New List(Of String)
    Public Types As New List(Of TypeInfo)
    Public Rows As New List(Of Object())
End Class

Public Enum Flow
    Normal
    Break
    [Continue]
    [Return]
End Enum

Public Class Session
    Private Shared ReadOnly ProcCache As New Concurrent.ConcurrentDictionary(Of String, ProcDef)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly _client As TcpClient
    Private _tds As Tds
    Private _db As MySqlConnection
    Private _loginDb As String = "master"
    Public CurrentDb As String = "master"
    Public NoCount As Boolean
    Public Identity As Object = DBNull.Value
    Public RowCount As Integer
    Public FetchStatus As Integer = -1
    Public TranCount As Integer
    Public LastError As String
    Public LastErrorNumber As Integer
    Private _strCols As HashSet(Of String)
    Private _lastSql As String = ""
    Private Shared _count As Integer
    Private ReadOnly _id As Integer = Threading.Interlocked.Increment(_count)
    Private _strFuncs As HashSet(Of String)

    Public Sub New(client As TcpClient)
        _client = client
    End Sub

    Public Sub Run()
        Try
            _tds = New Tds(_client.GetStream())
            Dim type As Byte
            Do
                Dim msg = _tds.ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10
                        If Not Login(msg) Then Exit Do
                    Case &H1, &H3, &HE
                        If (_tds.LastStatus And &H8) <> 0 Then ResetConnection()
                        Try
                            If type = &H1 Then Batch(msg) Else If type = &H3 Then Rpc(msg) Else TransactionRequest(msg)
                        Catch ex As Exception When Not TypeOf ex Is IO.IOException
                            WriteError(ex)
                            _tds.Done(&HFD, Tds.DONE_ERROR, 0, 0)
                        End Try
                        _tds.Flush()
                    ' An attention message is only acknowledged. Requests here run to their end
                    ' before the next message is read, so nothing is cancelled, whereas SQL Server
                    ' stops the running batch.
                    Case &H6
                        _tds.Done(&HFD, Tds.DONE_ATTN, 0, 0)
                        _tds.Flush()
                End Select
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("connection ended: " & ex.Message)
        Finally
            If _db IsNot Nothing Then _db.Dispose()
            _client.Close()
        End Try
    End Sub

    ' ---------------- login ----------------
    Private Sub PreLogin()
        Dim opts As New List(Of Byte())
        opts.Add(New Byte() {11, 0, 7, &HD0, 0, 0}) : opts.Add(New Byte() {2}) : opts.Add(New Byte() {0}) : opts.Add(New Byte() {}) : opts.Add(New Byte() {0})
        Dim off = opts.Count * 5 + 1
        Dim data As New List(Of Byte)
        For i = 0 To opts.Count - 1
            _tds.B(i) : _tds.B((off + data.Count) >> 8) : _tds.B(off + data.Count) : _tds.B(opts(i).Length >> 8) : _tds.B(opts(i).Length)
            data.AddRange(opts(i))
        Next
        _tds.B(&HFF) : _tds.Bytes(data.ToArray())
        _tds.Flush()
    End Sub

    Private Function Login(msg As Byte()) As Boolean
        Dim field = Function(o As Integer) As String
                        Dim ib = BitConverter.ToUInt16(msg, o), cch = BitConverter.ToUInt16(msg, o + 2)
                        Return Encoding.Unicode.GetString(msg, ib, cch * 2)
                    End Function
        Dim user = field(40)
        Dim pwBytes = Encoding.Unicode.GetBytes(field(44))
        For i = 0 To pwBytes.Length - 1
            Dim x = pwBytes(i) Xor &HA5
            pwBytes(i) = CByte(((x And &HF) << 4) Or ((x And &HF0) >> 4))
        Next
        Dim password = Encoding.Unicode.GetString(pwBytes)
        Dim database = field(68)
        Dim integrated = (msg(25) And &H80) <> 0
        If integrated OrElse user = "" Then
            _tds.ErrorToken(18452, 14, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.")
            _tds.Done(&HFD, Tds.DONE_ERROR, 0, 0) : _tds.Flush()
            Return False
        End If
        If Not String.Equals(user, Program.LoginUser, StringComparison.OrdinalIgnoreCase) OrElse password <> Program.LoginPassword Then
            _tds.ErrorToken(18456, 14, "Login failed for user '" & user & "'.")
            _tds.Done(&HFD, Tds.DONE_ERROR, 0, 0) : _tds.Flush()
            Return False
        End If
        _db = New MySqlConnection(Program.MariaDb)
        _db.Open()
        If database <> "" Then
            If Not DatabaseExists(database) Then
                _tds.ErrorToken(4060, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
                _tds.Done(&HFD, Tds.DONE_ERROR, 0, 0) : _tds.Flush()
                Return False
            End If
            _loginDb = database
        End If
        UseDb(_loginDb)
        _tds.EnvChange(1, _loginDb, "master")
        _tds.EnvChangeBytes(7, Tds.DefaultCollation, New Byte() {})
        _tds.EnvChange(4, CStr(Tds.PacketSize), "4096")
        _tds.LoginAck()
        _tds.Done(&HFD, 0, 0, 0)
        _tds.Flush()
        Return True
    End Function

    ''' <summary>
    ''' A reset here only rolls back, returns to the login database and turns NOCOUNT off. SQL
    ''' Server's connection reset also drops the session's temporary tables and restores its other
    ''' SET options.
    ''' </summary>
    Private Sub ResetConnection()
        If TranCount > 0 Then Exec("ROLLBACK", Nothing) : TranCount = 0
        If Not String.Equals(CurrentDb, _loginDb, StringComparison.OrdinalIgnoreCase) AndAlso DatabaseExists(_loginDb) Then UseDb(_loginDb)
        NoCount = False
        _tds.EnvChangeBytes(18, New Byte() {}, New Byte() {})
    End Sub

    Private Function DatabaseExists(name As String) As Boolean
        Dim n = Sql("SELECT COUNT(*) FROM information_schema.SCHEMATA WHERE SCHEMA_NAME = @n", New Dictionary(Of String, Object) From {{"@n", name.ToLowerInvariant()}})
        Return Convert.ToInt32(n.Rows(0)(0)) > 0
    End Function

    Private Sub UseDb(name As String)
        Exec("USE " & Xlat.Q(name), Nothing)
        CurrentDb = name
        _strCols = Nothing
    End Sub

    ' ---------------- requests ----------------
    Private Sub Batch(msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim text = Encoding.Unicode.GetString(msg, r.Pos, msg.Length - r.Pos)
        Dim f As New Frame()
        Try
            RunText(text, f)
            _tds.Done(&HFD, 0, 0, 0)
        Catch ex As SqlError When ex.Number = -1
            _tds.Done(&HFD, 0, 0, 0)
        Catch ex As Exception When Not TypeOf ex Is IO.IOException
            WriteError(ex)
            _tds.Done(&HFD, Tds.DONE_ERROR, 0, 0)
        End Try
    End Sub

    ''' <summary>Parses and runs T-SQL text (a batch, or dynamic SQL) in the given frame.</summary>
    Private Function RunText(text As String, f As Frame) As Flow
        Dim u = Unit.Parse(text)
        For Each b In u.Script.Batches
            Dim fl = RunList(u, b.Statements, f)
            If fl = Flow.Return Then Return fl
        Next
        Return Flow.Normal
    End Function

    Private Sub Rpc(msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim nameLen = r.U16()
        Dim name As String
        If nameLen = &HFFFF Then
            Dim id = r.U16()
            ' Only the sp_executesql id is carried, whereas SQL Server also accepts its other
            ' special procedure ids here, such as sp_prepexec or sp_cursoropen.
            If id <> 10 Then Throw New SqlError(2812, "The stand-in carries no RPC procedure id " & id & ".")
            name = "sp_executesql"
        Else
            name = r.Ucs2(nameLen)
        End If
        r.U16()
        Dim args As New List(Of Arg)
        While Not r.AtEnd AndAlso r.Data(r.Pos) <> &H80 AndAlso r.Data(r.Pos) <> &HFF
            Dim a As New Arg()
            a.Name = r.Ucs2(r.B())
            If a.Name = "" Then a.Name = Nothing
            a.IsOutput = (r.B() And 1) <> 0
            a.Type = r.ReadTypeInfo()
            a.Value = r.ReadValue(a.Type)
            args.Add(a)
        End While
        Dim status = 0
        Dim failed = False
        Try
            status = CallProc(name, args, 1)
        Catch ex As Exception When Not TypeOf ex Is IO.IOException
            WriteError(ex)
            failed = True
        End Try
        _tds.ReturnStatus(status)
        If Not failed Then
            For i = 0 To args.Count - 1
                If args(i).IsOutput Then _tds.ReturnValue(i, args(i).Name, args(i).Type, args(i).Value)
            Next
        End If
        _tds.Done(&HFE, If(failed, Tds.DONE_ERROR, 0), 0, 0)
    End Sub

    Private Sub TransactionRequest(msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim kind = r.U16()
        ' Only begin, commit and rollback requests act, the transaction descriptor is always 1,
        ' and a begin sets TranCount to 1 instead of adding to it. Any other request kind is
        ' answered with DONE alone, where SQL Server carries it out.
        Select Case kind
            Case 5
                Exec("START TRANSACTION", Nothing) : TranCount = 1
                _tds.EnvChangeBytes(8, BitConverter.GetBytes(1L), New Byte() {})
            Case 7
                Exec("COMMIT", Nothing) : TranCount = 0
                _tds.EnvChangeBytes(10, New Byte() {}, BitConverter.GetBytes(1L))
            Case 8
                Exec("ROLLBACK", Nothing) : TranCount = 0
                _tds.EnvChangeBytes(9, New Byte() {}, BitConverter.GetBytes(1L))
        End Select
        _tds.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub WriteError(ex As Exception)
        Console.Error.WriteLine("[" & _id & "] error sent to the client: " & ex.Message & " (last statement to MariaDB: " & _lastSql & ")")
        Dim se = TryCast(ex, SqlError)
        Dim me1 = TryCast(ex, MySqlException)
        If se IsNot Nothing Then
            _tds.ErrorToken(se.Number, se.Severity, se.Message)
        ElseIf me1 IsNot Nothing Then
            Dim m = MapMySqlError(me1)
            ' the names in MariaDB's message are lower case: give them back as the statement spells them
            Dim q = Text.RegularExpressions.Regex.Match(m.Message, "'([^']+)'")
            If q.Success Then
                Dim found = Text.RegularExpressions.Regex.Match(_lastSql, Text.RegularExpressions.Regex.Escape(q.Groups(1).Value), Text.RegularExpressions.RegexOptions.IgnoreCase)
                If found.Success Then m = New SqlError(m.Number, m.Message.Replace("'" & q.Groups(1).Value & "'", "'" & found.Value & "'"), m.Severity)
            End If
            _tds.ErrorToken(m.Number, m.Severity, m.Message)
        Else
            Console.Error.WriteLine(ex.ToString())
            _tds.ErrorToken(50000, 16, ex.Message)
        End If
    End Sub

    Private Shared Function MapMySqlError(ex As MySqlException) As SqlError
        Dim q = Text.RegularExpressions.Regex.Match(ex.Message, "'([^']*)'").Groups(1).Value
        Select Case ex.Number
            Case 1062 : Return New SqlError(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key. (" & ex.Message & ")", 14)
            Case 1146 : Return New SqlError(208, "Invalid object name '" & q.Split("."c).Last() & "'.")
            Case 1054 : Return New SqlError(207, "Invalid column name '" & q & "'.")
            Case 1049 : Return New SqlError(911, "Database '" & q & "' does not exist. Make sure that the name is entered correctly.")
            Case 1050, 1304 : Return New SqlError(2714, "There is already an object named '" & q & "' in the database.")
            Case 1007 : Return New SqlError(1801, "Database '" & q & "' already exists. Choose a different database name.")
            Case 1048 : Return New SqlError(515, "Cannot insert the value NULL into column '" & q & "'; column does not allow nulls. INSERT fails.")
            Case 1305 : Return New SqlError(4121, "Cannot find either column ""dbo"" or the user-defined function or aggregate """ & q & """, or the name is ambiguous.")
            Case 1064 : Return New SqlError(102, "Incorrect syntax: " & ex.Message, 15)
        End Select
        ' MariaDB errors outside this list reach the client as 50000 with MariaDB's text, not
        ' under the number SQL Server would give.
        Return New SqlError(50000, ex.Message)
    End Function

    ' ---------------- MariaDB ----------------
    Private Function Command(sql As String, used As Dictionary(Of String, Object)) As MySqlCommand
        If Program.Trace Then Console.WriteLine("[" & _id & " " & CurrentDb & "] " & sql)
        _lastSql = sql
        Dim cmd As New MySqlCommand(sql, _db)
        If used IsNot Nothing Then
            For Each kv In used
                cmd.Parameters.AddWithValue(kv.Key, DbValue(kv.Value))
            Next
        End If
        Return cmd
    End Function

    Private Shared Function DbValue(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Guid Then Return v.ToString()
        Return v
    End Function

    Private Function Exec(sql As String, used As Dictionary(Of String, Object)) As Integer
        Using cmd = Command(sql, used)
            Dim n = cmd.ExecuteNonQuery()
            ' MariaDB gives the first id of a multi-row insert, SQL Server the last
            If cmd.LastInsertedId > 0 Then Identity = CDec(cmd.LastInsertedId + Math.Max(n, 1) - 1)
            Return n
        End Using
    End Function

    Public Function Sql(text As String, used As Dictionary(Of String, Object)) As ResultSet
        Dim rs As New ResultSet()
        Using cmd = Command(text, used)
            Using rd = cmd.ExecuteReader()
                Dim schema = rd.GetColumnSchema()
                Dim clr As New List(Of Type)
                For i = 0 To rd.FieldCount - 1
                    rs.Names.Add(rd.GetName(i))
                    clr.Add(rd.GetFieldType(i))
                Next
                While rd.Read()
                    Dim vals(rd.FieldCount - 1) As Object
                    For i = 0 To rd.FieldCount - 1
                        Try
                            vals(i) = rd.GetValue(i)
                        Catch ex As Exception When Not TypeOf ex Is MySqlException
                            vals(i) = DBNull.Value
                        End Try
                    Next
                    rs.Rows.Add(vals)
                End While
                For i = 0 To clr.Count - 1
                    Dim t = clr(i)
                    Dim k = i
                    Dim ti = TypeInfo.ForClr(t)
                    ' Long, unsigned and scale-0 decimal columns are sent as int when every
                    ' returned value fits in 32 bits, and the non-decimal ones as bigint
                    ' otherwise. SQL Server types a column by its declared type, so here one
                    ' column can come back as int in one result and bigint in the next.
                    If t Is GetType(Long) OrElse t Is GetType(ULong) OrElse t Is GetType(UInteger) OrElse t Is GetType(Decimal) Then
                        Dim scale = If(schema(i).NumericScale, 0)
                        Dim fits = rs.Rows.All(Function(row) TypeOf row(k) Is DBNull OrElse (Convert.ToDecimal(row(k)) >= Integer.MinValue AndAlso Convert.ToDecimal(row(k)) <= Integer.MaxValue AndAlso Convert.ToDecimal(row(k)) = Decimal.Truncate(Convert.ToDecimal(row(k)))))
                        If t IsNot GetType(Decimal) OrElse scale = 0 Then
                            If fits Then ti = TypeInfo.Make(&H26, 4) Else If t IsNot GetType(Decimal) Then ti = TypeInfo.Make(&H26, 8)
                        End If
                        If ti.Code = &H6A Then ti.Scale = CByte(Math.Min(scale, 28))
                    ElseIf ti.Code = &HE7 OrElse ti.Code = &HA5 Then
                        ' Likewise, a character or binary column becomes a MAX type only when some
                        ' value in this result is over 8000 bytes, not by its declared length as
                        ' in SQL Server.
                        If rs.Rows.Any(Function(row) Not TypeOf row(k) Is DBNull AndAlso If(TypeOf row(k) Is Byte(), DirectCast(row(k), Byte()).Length, Tds.ValueText(row(k)).Length * 2) > 8000) Then ti.MaxLen = &HFFFF
                    End If
                    rs.Types.Add(ti)
                Next
            End Using
            If cmd.LastInsertedId > 0 Then Identity = CDec(cmd.LastInsertedId)
        End Using
        Return rs
    End Function

    Public Function IsStringColumn(name As String) As Boolean
        LoadNames()
        Return _strCols.Contains(name)
    End Function

    Public Function IsStringFunction(name As String) As Boolean
        LoadNames()
        Return _strFuncs.Contains(name)
    End Function

    Private Sub LoadNames()
        If _strCols IsNot Nothing Then Return
        Dim kinds = "('char','varchar','text','mediumtext','longtext','tinytext')"
        _strCols = New HashSet(Of String)(Sql("SELECT DISTINCT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND DATA_TYPE IN " & kinds, Nothing).Rows.Select(Function(x) CStr(x(0))), StringComparer.OrdinalIgnoreCase)
        _strFuncs = New HashSet(Of String)(Sql("SELECT ROUTINE_NAME FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND DATA_TYPE IN " & kinds, Nothing).Rows.Select(Function(x) CStr(x(0))), StringComparer.OrdinalIgnoreCase)
    End Sub

    ' ---------------- results ----------------
    Private Sub SendResult(rs As ResultSet, f As Frame)
        _tds.ColMetadata(rs.Names, rs.Types)
        For Each row In rs.Rows
            _tds.Row(rs.Types, row)
        Next
        RowCount = rs.Rows.Count
        DoneStmt(f, &HC1, rs.Rows.Count)
    End Sub

    Private Sub DoneStmt(f As Frame, curCmd As Integer, count As Integer)
        _tds.Done(If(f.Depth = 0, &HFD, &HFF), Tds.DONE_MORE Or If(NoCount, 0, Tds.DONE_COUNT), curCmd, count)
    End Sub

    ' ---------------- the interpreter ----------------
    Private Function RunList(u As Unit, stmts As IEnumerable(Of TSqlStatement), f As Frame) As Flow
        For Each s In stmts
            Dim fl = RunStmt(u, s, f)
            If fl <> Flow.Normal Then Return fl
        Next
        Return Flow.Normal
    End Function

    Private Function X(u As Unit, f As Frame) As Xlat
        Return New Xlat(u, f.Vars, Me)
    End Function

    Public Function Evaluate(u As Unit, ex As ScalarExpression, f As Frame) As Object
        Dim e = Xlat.Unparen(ex)
        If TypeOf e Is IntegerLiteral Then
            Dim n As Long = Long.Parse(DirectCast(e, IntegerLiteral).Value)
            If n >= Integer.MinValue AndAlso n <= Integer.MaxValue Then Return CInt(n)
            Return n
        End If
        If TypeOf e Is StringLiteral Then Return DirectCast(e, StringLiteral).Value
        If TypeOf e Is NullLiteral Then Return DBNull.Value
        If TypeOf e Is VariableReference Then
            Dim slot As VarSlot = Nothing
            If f.Vars.TryGetValue(DirectCast(e, VariableReference).Name, slot) Then Return slot.Value
        End If
        Dim xl = X(u, f)
        Dim rs = Sql("SELECT " & xl.E(e), xl.Used)
        Return rs.Rows(0)(0)
    End Function

    Private Function Predicate(u As Unit, p As BooleanExpression, f As Frame) As Boolean
        Dim xl = X(u, f)
        Dim rs = Sql("SELECT CASE WHEN " & xl.E(p) & " THEN 1 ELSE 0 END", xl.Used)
        Return Convert.ToInt32(rs.Rows(0)(0)) = 1
    End Function

    Private Shared Function NewSlot(name As String, dt As DataTypeReference) As VarSlot
        Return New VarSlot With {.Name = name, .TypeName = Xlat.TypeName(dt), .Length = Xlat.TypeLength(dt)}
    End Function

    Public Shared Function Coerce(v As Object, slot As VarSlot) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Try
            Select Case slot.TypeName
                Case "int", "smallint", "tinyint", "bigint"
                    Dim d As Decimal
                    ' A string such as '1.5' is parsed as a decimal and truncated to 1. SQL Server
                    ' refuses '1.5' for an integer type with conversion error 245 (both give 0 for
                    ' an empty string).
                    If TypeOf v Is String Then
                        Dim s = CStr(v).Trim()
                        d = If(s = "", 0D, Decimal.Parse(s, Globalization.CultureInfo.InvariantCulture))
                    ElseIf TypeOf v Is Boolean Then
                        d = If(CBool(v), 1D, 0D)
                    Else
                        d = Convert.ToDecimal(v)
                    End If
                    d = Decimal.Truncate(d)
                    If slot.TypeName = "bigint" Then Return CLng(d)
                    ' A value too large for the type throws an OverflowException, which is not
                    ' made a SqlError. It reaches the client as error 50000 and no T-SQL CATCH
                    ' sees it, unlike SQL Server's arithmetic overflow error.
                    Return CInt(d)
                Case "bit" : Return Tds.ToBool(v)
                Case "decimal", "numeric", "money", "smallmoney"
                    ' An empty string becomes 0 here, while SQL Server refuses to convert '' to
                    ' decimal or numeric.
                    If TypeOf v Is String AndAlso CStr(v).Trim() = "" Then Return 0D
                    Return Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture)
                Case "float", "real" : Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
                Case "datetime", "smalldatetime", "datetime2", "date" : Return Tds.ToDate(v)
                Case "uniqueidentifier" : Return Tds.ToGuid(v)
                Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname"
                    Dim s = If(TypeOf v Is Guid, v.ToString().ToUpperInvariant(), Tds.ValueText(v))
                    If slot.Length > 0 AndAlso s.Length > slot.Length Then s = s.Substring(0, slot.Length)
                    Return s
            End Select
        Catch ex As FormatException
            Throw New SqlError(245, "Conversion failed when converting the value '" & Tds.ValueText(v) & "' to data type " & slot.TypeName & ".")
        End Try
        Return v
    End Function

    Private Sub Assign(f As Frame, name As String, value As Object)
        Dim slot As VarSlot = Nothing
        If Not f.Vars.TryGetValue(name, slot) Then Throw New SqlError(137, "Must declare the scalar variable """ & name & """.", 15)
        slot.Value = Coerce(value, slot)
    End Sub

    Private Function RunStmt(u As Unit, s As TSqlStatement, f As Frame) As Flow
        Select Case True
            Case TypeOf s Is DeclareVariableStatement
                For Each d In DirectCast(s, DeclareVariableStatement).Declarations
                    Dim slot = NewSlot(d.VariableName.Value, d.DataType)
                    f.Vars(slot.Name) = slot
                    If d.Value IsNot Nothing Then slot.Value = Coerce(Evaluate(u, d.Value, f), slot)
                Next
            Case TypeOf s Is SetVariableStatement
                Dim sv = DirectCast(s, SetVariableStatement)
                If sv.Variable Is Nothing Then Throw New SqlError(40000, "The stand-in does not carry this SET statement.")
                Dim v = Evaluate(u, sv.Expression, f)
                If sv.AssignmentKind <> AssignmentKind.Equals Then v = Compound(sv.AssignmentKind, f.Vars(sv.Variable.Name).Value, v)
                Assign(f, sv.Variable.Name, v)
                RowCount = 1
            Case TypeOf s Is PredicateSetStatement
                Dim ps = DirectCast(s, PredicateSetStatement)
                If (ps.Options And SetOptions.NoCount) <> 0 Then NoCount = ps.IsOn
            ' SET ROWCOUNT limits no rows and WAITFOR does not wait here, unlike in SQL Server.
            Case TypeOf s Is SetCommandStatement, TypeOf s Is SetTransactionIsolationLevelStatement, TypeOf s Is SetIdentityInsertStatement,
                 TypeOf s Is SetRowCountStatement, TypeOf s Is SetErrorLevelStatement, TypeOf s Is SetTextSizeStatement, TypeOf s Is WaitForStatement,
                 TypeOf s Is AlterDatabaseSetStatement, TypeOf s Is AlterDatabaseStatement, TypeOf s Is CheckpointStatement
                ' settings SQL Server keeps and MariaDB has no use for
            Case TypeOf s Is SelectStatement
                RunSelect(u, DirectCast(s, SelectStatement), f)
            Case TypeOf s Is InsertStatement, TypeOf s Is UpdateStatement, TypeOf s Is DeleteStatement
                Dim xl = X(u, f)
                Dim text = DmlSql(xl, s)
                Dim n = Exec(text, xl.Used)
                RowCount = n
                DoneStmt(f, If(TypeOf s Is InsertStatement, &HC3, If(TypeOf s Is UpdateStatement, &HC5, &HC4)), n)
            Case TypeOf s Is IfStatement
                Dim ifs = DirectCast(s, IfStatement)
                If Predicate(u, ifs.Predicate, f) Then
                    Return RunStmt(u, ifs.ThenStatement, f)
                ElseIf ifs.ElseStatement IsNot Nothing Then
                    Return RunStmt(u, ifs.ElseStatement, f)
                End If
            Case TypeOf s Is WhileStatement
                Dim ws = DirectCast(s, WhileStatement)
                While Predicate(u, ws.Predicate, f)
                    Dim fl = RunStmt(u, ws.Statement, f)
                    If fl = Flow.Break Then Exit While
                    If fl = Flow.Return Then Return fl
                End While
            Case TypeOf s Is BeginEndBlockStatement
                Return RunList(u, DirectCast(s, BeginEndBlockStatement).StatementList.Statements, f)
            Case TypeOf s Is BreakStatement : Return Flow.Break
            Case TypeOf s Is ContinueStatement : Return Flow.Continue
            Case TypeOf s Is ReturnStatement
                Dim rex = DirectCast(s, ReturnStatement).Expression
                If rex IsNot Nothing Then f.ReturnStatus = Convert.ToInt32(Coerce(Evaluate(u, rex, f), New VarSlot With {.TypeName = "int"}))
                If f.Depth = 0 Then Throw New SqlError(-1, "return")
                Return Flow.Return
            Case TypeOf s Is ExecuteStatement
                RunExecute(u, DirectCast(s, ExecuteStatement), f)
            Case TypeOf s Is TryCatchStatement
                Dim tc = DirectCast(s, TryCatchStatement)
                Try
                    Return RunList(u, tc.TryStatements.Statements, f)
                Catch ex As Exception When TypeOf ex Is SqlError OrElse TypeOf ex Is MySqlException
                    Dim se = If(TryCast(ex, SqlError), MapMySqlError(DirectCast(ex, MySqlException)))
                    If se.Number = -1 Then Throw
                    LastError = se.Message : LastErrorNumber = se.Number
                    Return RunList(u, tc.CatchStatements.Statements, f)
                End Try
            Case TypeOf s Is PrintStatement
                Dim m = Tds.ValueText(Evaluate(u, DirectCast(s, PrintStatement).Expression, f))
                _tds.ErrorToken(0, 0, m, token:=&HAB)
            Case TypeOf s Is RaiseErrorStatement
                RunRaiseError(u, DirectCast(s, RaiseErrorStatement), f)
            Case TypeOf s Is BeginTransactionStatement
                ' MariaDB's START TRANSACTION commits any transaction already open. A nested BEGIN
                ' TRAN therefore commits the outer work, and a later ROLLBACK undoes only what
                ' followed it; in SQL Server a nested BEGIN only raises @@TRANCOUNT and ROLLBACK
                ' undoes everything.
                Exec("START TRANSACTION", Nothing) : TranCount += 1
            Case TypeOf s Is CommitTransactionStatement
                ' A COMMIT with no open transaction just sends COMMIT to MariaDB, where SQL Server
                ' raises error 3902.
                If TranCount > 0 Then TranCount -= 1
                If TranCount = 0 Then Exec("COMMIT", Nothing)
            Case TypeOf s Is RollbackTransactionStatement
                Exec("ROLLBACK", Nothing) : TranCount = 0
            Case TypeOf s Is UseStatement
                Dim name = DirectCast(s, UseStatement).DatabaseName.Value
                If Not DatabaseExists(name) Then Throw New SqlError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
                Dim old = CurrentDb
                UseDb(name)
                _tds.EnvChange(1, name, old)
            Case TypeOf s Is DeclareCursorStatement
                Dim dc = DirectCast(s, DeclareCursorStatement)
                ' The cursor's options are not read, and it lives only in this frame. OPEN reads
                ' all its rows at once, so later changes to the tables are not seen, as with a
                ' STATIC cursor in SQL Server.
                f.Cursors(dc.Name.Value) = New CursorState With {.Unit = u, .Query = dc.CursorDefinition.Select}
            Case TypeOf s Is OpenCursorStatement
                Dim c = GetCursor(f, DirectCast(s, OpenCursorStatement).Cursor)
                Dim xl = X(c.Unit, f)
                c.Rows = Sql(xl.Stmt(c.Query), xl.Used).Rows
                c.Pos = 0
            Case TypeOf s Is FetchCursorStatement
                Dim fc = DirectCast(s, FetchCursorStatement)
                ' Every FETCH moves forward one row whatever its orientation (PRIOR, FIRST,
                ' ABSOLUTE). A FETCH on a closed cursor sets the status to -1 instead of raising
                ' SQL Server's error 16917.
                Dim c = GetCursor(f, fc.Cursor)
                If c.Rows IsNot Nothing AndAlso c.Pos < c.Rows.Count Then
                    For i = 0 To fc.IntoVariables.Count - 1
                        Assign(f, fc.IntoVariables(i).Name, c.Rows(c.Pos)(i))
                    Next
                    c.Pos += 1
                    FetchStatus = 0
                Else
                    FetchStatus = -1
                End If
            Case TypeOf s Is CloseCursorStatement
                GetCursor(f, DirectCast(s, CloseCursorStatement).Cursor).Rows = Nothing
            Case TypeOf s Is DeallocateCursorStatement
                f.Cursors.Remove(DirectCast(s, DeallocateCursorStatement).Cursor.Name.Value)
            Case Else
                Return RunDdl(u, s, f)
        End Select
        Return Flow.Normal
    End Function

    Private Shared Function Compound(kind As AssignmentKind, a As Object, b As Object) As Object
        If TypeOf a Is DBNull OrElse TypeOf b Is DBNull Then Return DBNull.Value
        Select Case kind
            Case AssignmentKind.AddEquals
                If TypeOf a Is String Then Return CStr(a) & Tds.ValueText(b)
                Return Convert.ToDecimal(a) + Convert.ToDecimal(b)
            Case AssignmentKind.SubtractEquals : Return Convert.ToDecimal(a) - Convert.ToDecimal(b)
            Case AssignmentKind.MultiplyEquals : Return Convert.ToDecimal(a) * Convert.ToDecimal(b)
        End Select
        Throw New SqlError(40000, "The stand-in does not carry this assignment.")
    End Function

    Private Shared Function GetCursor(f As Frame, id As CursorId) As CursorState
        Dim c As CursorState = Nothing
        If Not f.Cursors.TryGetValue(id.Name.Value, c) Then Throw New SqlError(16916, "A cursor with the name '" & id.Name.Value & "' does not exist.")
        Return c
    End Function

    Private Sub RunRaiseError(u As Unit, re As RaiseErrorStatement, f As Frame)
        Dim first = Evaluate(u, re.FirstParameter, f)
        Dim sev = Convert.ToInt32(Evaluate(u, re.SecondParameter, f))
        Dim msg = Tds.ValueText(first)
        If re.OptionalParameters IsNot Nothing Then
            For Each p In re.OptionalParameters
                Dim m = Text.RegularExpressions.Regex.Match(msg, "%[-+ 0#]*\d*[sdiuxX]")
                If Not m.Success Then Exit For
                msg = msg.Substring(0, m.Index) & Tds.ValueText(Evaluate(u, p, f)) & msg.Substring(m.Index + m.Length)
            Next
        End If
        ' A numeric first argument becomes the error number with its own digits as the text; SQL
        ' Server looks the number up in sys.messages. Only %s, %d and their like are filled, in
        ' order.
        If sev > 10 Then Throw New SqlError(If(TypeOf first Is String, 50000, Convert.ToInt32(first)), msg, sev)
        _tds.ErrorToken(50000, sev, msg, token:=&HAB)
    End Sub

    Private Sub RunSelect(u As Unit, ss As SelectStatement, f As Frame)
        Dim qs = TryCast(ss.QueryExpression, QuerySpecification)
        Dim xl = X(u, f)
        If qs IsNot Nothing AndAlso qs.SelectElements.Any(Function(se) TypeOf se Is SelectSetVariable) Then
            Dim exprs As New List(Of String)
            For Each se In qs.SelectElements
                Dim sv = TryCast(se, SelectSetVariable)
                If sv Is Nothing Then Throw New SqlError(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.", 15)
                exprs.Add(xl.E(sv.Expression))
            Next
            Dim rest = SelectRest(xl, qs)
            Dim rs = Sql("SELECT " & String.Join(", ", exprs) & " " & rest, xl.Used)
            ' Only the last row's values are assigned, and a compound assignment such as @s += col
            ' is applied once, to that row. SQL Server applies it for every row, so @s would
            ' collect all of them.
            If rs.Rows.Count > 0 Then
                Dim last = rs.Rows(rs.Rows.Count - 1)
                For i = 0 To qs.SelectElements.Count - 1
                    Dim sv = DirectCast(qs.SelectElements(i), SelectSetVariable)
                    Dim v = last(i)
                    If sv.AssignmentKind <> AssignmentKind.Equals Then v = Compound(sv.AssignmentKind, f.Vars(sv.Variable.Name).Value, v)
                    Assign(f, sv.Variable.Name, v)
                Next
            End If
            RowCount = rs.Rows.Count
            Return
        End If
        If ss.Into IsNot Nothing Then
            Dim intoKw = ss.Into.FirstTokenIndex - 1
            While u.Script.ScriptTokenStream(intoKw).TokenType <> TSqlTokenType.Into
                intoKw -= 1
            End While
            For k = intoKw To ss.Into.LastTokenIndex
                xl.Skip.Add(k)
            Next
            Dim target = xl.TableName(ss.Into)
            Dim temp = ss.Into.BaseIdentifier.Value.StartsWith("#")
            RowCount = Exec("CREATE " & If(temp, "TEMPORARY ", "") & "TABLE " & target & " AS " & xl.Stmt(ss.QueryExpression), xl.Used)
            _strCols = Nothing
            DoneStmt(f, &HC3, RowCount)
            Return
        End If
        SendResult(Sql(xl.Stmt(ss), xl.Used), f)
    End Sub

    ''' <summary>What follows the select list (FROM ... ORDER BY), with TOP moved to LIMIT.</summary>
    Private Shared Function SelectRest(xl As Xlat, qs As QuerySpecification) As String
        Dim lastEl = qs.SelectElements.Last().LastTokenIndex
        Dim rest = xl.EmitRange(lastEl + 1, qs.LastTokenIndex).Trim().TrimEnd(";"c)
        ' TOP ... PERCENT adds no LIMIT, so every row is returned, not the share SQL Server would
        ' return.
        If qs.TopRowFilter IsNot Nothing AndAlso Not qs.TopRowFilter.Percent Then rest &= " LIMIT " & xl.E(Xlat.Unparen(qs.TopRowFilter.Expression))
        Return rest
    End Function

    Private Function DmlSql(xl As Xlat, s As TSqlStatement) As String
        Dim upd = TryCast(s, UpdateStatement)
        Dim del = TryCast(s, DeleteStatement)
        Dim spec As UpdateDeleteSpecificationBase = If(upd IsNot Nothing, CType(upd.UpdateSpecification, UpdateDeleteSpecificationBase), If(del IsNot Nothing, del.DeleteSpecification, Nothing))
        If spec Is Nothing Then
            Dim ins = DirectCast(s, InsertStatement).InsertSpecification
            If TypeOf ins.InsertSource Is ExecuteInsertSource Then Throw New SqlError(40000, "The stand-in does not carry INSERT ... EXEC.")
            Return xl.Stmt(s)
        End If
        Dim where = If(spec.WhereClause Is Nothing, "", " " & xl.E(spec.WhereClause))
        Dim limit = If(spec.TopRowFilter Is Nothing, "", " LIMIT " & xl.E(Xlat.Unparen(spec.TopRowFilter.Expression)))
        Dim target = xl.E(spec.Target).Trim()
        Dim from = ""
        If spec.FromClause IsNot Nothing Then
            Dim tables = String.Join(", ", spec.FromClause.TableReferences.Select(Function(t) xl.E(t)))
            Dim tname = (TryCast(spec.Target, NamedTableReference))?.SchemaObject.BaseIdentifier.Value
            Dim inFrom = spec.FromClause.TableReferences.Any(Function(t) MentionsName(t, tname))
            ' With a FROM clause the TOP filter is dropped, so UPDATE TOP (n) ... FROM changes
            ' every matching row, unlike in SQL Server.
            from = If(inFrom, tables, target & ", " & tables)
            If upd IsNot Nothing Then
                Dim sets = upd.UpdateSpecification.SetClauses.Select(Function(c) SetClause(xl, c, tname)).ToList()
                Return "UPDATE " & from & " SET " & String.Join(", ", sets) & where
            End If
            Return "DELETE " & Xlat.Q(tname) & " FROM " & from & where
        End If
        If upd IsNot Nothing Then
            Return "UPDATE " & target & " SET " & String.Join(", ", upd.UpdateSpecification.SetClauses.Select(Function(c) SetClause(xl, c, Nothing))) & where & limit
        End If
        Return "DELETE FROM " & target & where & limit
    End Function

    Private Shared Function MentionsName(t As TableReference, name As String) As Boolean
        If name Is Nothing Then Return False
        Dim n = TryCast(t, NamedTableReference)
        If n IsNot Nothing Then Return String.Equals(If(n.Alias?.Value, ""), name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(n.SchemaObject.BaseIdentifier.Value, name, StringComparison.OrdinalIgnoreCase)
        Dim j = TryCast(t, QualifiedJoin)
        If j IsNot Nothing Then Return MentionsName(j.FirstTableReference, name) OrElse MentionsName(j.SecondTableReference, name)
        Return False
    End Function

    Private Shared Function SetClause(xl As Xlat, c As SetClause, qualifier As String) As String
        Dim a = TryCast(c, AssignmentSetClause)
        If a Is Nothing OrElse a.Variable IsNot Nothing Then Throw New SqlError(40000, "The stand-in does not carry this SET clause.")
        Dim col = xl.E(a.Column).Trim()
        If qualifier IsNot Nothing AndAlso a.Column.MultiPartIdentifier.Count = 1 Then col = Xlat.Q(qualifier) & "." & col
        Return col & " = " & xl.E(a.NewValue)
    End Function

    ' ---------------- EXEC and procedures ----------------
    Private Sub RunExecute(u As Unit, es As ExecuteStatement, f As Frame)
        Dim spec = es.ExecuteSpecification
        Dim sl = TryCast(spec.ExecutableEntity, ExecutableStringList)
        If sl IsNot Nothing Then
            Dim text = String.Concat(sl.Strings.Select(Function(x) Tds.ValueText(Evaluate(u, x, f))))
            Dim inner As New Frame With {.Depth = f.Depth + 1}
            RunText(text, inner)
            Return
        End If
        Dim pr = DirectCast(spec.ExecutableEntity, ExecutableProcedureReference)
        Dim name As String
        If pr.ProcedureReference.ProcedureVariable IsNot Nothing Then
            name = Tds.ValueText(Evaluate(u, pr.ProcedureReference.ProcedureVariable, f))
        Else
            Dim son = pr.ProcedureReference.ProcedureReference.Name
            name = If(son.DatabaseIdentifier IsNot Nothing, son.DatabaseIdentifier.Value & "..", "") & son.BaseIdentifier.Value
        End If
        Dim args As New List(Of Arg)
        For Each p In pr.Parameters
            Dim a As New Arg With {.Name = p.Variable?.Name, .IsOutput = p.IsOutput}
            If p.IsOutput Then a.Target = TryCast(p.ParameterValue, VariableReference)
            If TypeOf p.ParameterValue Is DefaultLiteral Then Continue For
            a.Value = Evaluate(u, p.ParameterValue, f)
            args.Add(a)
        Next
        Dim status = CallProc(name, args, f.Depth + 1)
        For Each a In args
            If a.IsOutput AndAlso a.Target IsNot Nothing Then Assign(f, a.Target.Name, a.Value)
        Next
        If spec.Variable IsNot Nothing Then Assign(f, spec.Variable.Name, status)
        _tds.ReturnStatus(status)
        _tds.Done(&HFE, Tds.DONE_MORE, &HE0, 0)
    End Sub

    ''' <summary>Calls a stored procedure (the project's, or one of the few system ones); returns its return status.</summary>
    Public Function CallProc(fullName As String, args As List(Of Arg), depth As Integer) As Integer
        ' A schema part of the name is ignored, and only a three-part name picks a database. So
        ' dbo.p and another schema's p are the same procedure here, which SQL Server keeps apart.
        Dim parts = fullName.Split("."c).Select(Function(p) Xlat.Unquote(p.Trim())).ToArray()
        Dim name = parts.Last()
        Dim db = If(parts.Length >= 3 AndAlso parts(0) <> "", parts(0), CurrentDb)
        Select Case name.ToLowerInvariant()
            Case "sp_executesql"
                Dim f As New Frame With {.Depth = depth}
                If args.Count = 0 Then Throw New SqlError(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.")
                Dim stmt = Tds.ValueText(args(0).Value)
                Dim declared As New List(Of VarSlot)
                If args.Count > 1 AndAlso Not TypeOf args(1).Value Is DBNull AndAlso Tds.ValueText(args(1).Value).Trim() <> "" Then
                    Dim decl = Unit.Parse("DECLARE " & Tds.ValueText(args(1).Value).Replace(" OUTPUT", "").Replace(" output", "").Replace(" OUT", ""))
                    For Each d In DirectCast(decl.Script.Batches(0).Statements(0), DeclareVariableStatement).Declarations
                        Dim slot = NewSlot(d.VariableName.Value, d.DataType)
                        f.Vars(slot.Name) = slot
                        declared.Add(slot)
                    Next
                End If
                Dim given = args.Skip(2).ToList()
                For i = 0 To given.Count - 1
                    Dim slot As VarSlot = Nothing
                    If given(i).Name Is Nothing Then
                        If i >= declared.Count Then Throw New SqlError(8144, "Procedure or function sp_executesql has too many arguments specified.")
                        slot = declared(i)
                        given(i).Name = slot.Name
                    ElseIf Not f.Vars.TryGetValue(given(i).Name, slot) Then
                        Throw New SqlError(8145, given(i).Name & " is not a parameter for procedure sp_executesql.")
                    End If
                    slot.Value = Coerce(given(i).Value, slot)
                Next
                RunText(stmt, f)
                For Each a In given
                    If a.IsOutput Then a.Value = f.Vars(a.Name).Value
                Next
                Return 0
            Case "sp_procedure_params_100_managed", "sp_procedure_params_managed"
                ProcParams(db, args, depth)
                Return 0
        End Select
        Dim pd = LoadProc(db, name)
        If pd Is Nothing Then Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        Dim fr As New Frame With {.Depth = depth}
        Dim ps = pd.Body.Parameters
        Dim positional = 0
        Dim bound As New Dictionary(Of String, Arg)(StringComparer.OrdinalIgnoreCase)
        For Each a In args
            If a.Name Is Nothing Then
                If positional >= ps.Count Then Throw New SqlError(8144, "Procedure or function " & name & " has too many arguments specified.")
                bound(ps(positional).VariableName.Value) = a
                positional += 1
            Else
                If Not ps.Any(Function(p) String.Equals(p.VariableName.Value, a.Name, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New SqlError(8145, a.Name & " is not a parameter for procedure " & name & ".")
                End If
                bound(a.Name) = a
            End If
        Next
        For Each p In ps
            Dim slot = NewSlot(p.VariableName.Value, p.DataType)
            fr.Vars(slot.Name) = slot
            Dim a As Arg = Nothing
            If bound.TryGetValue(slot.Name, a) Then
                slot.Value = Coerce(a.Value, slot)
            ElseIf p.Value IsNot Nothing Then
                slot.Value = Coerce(Evaluate(pd.Unit, p.Value, fr), slot)
            Else
                Throw New SqlError(201, "Procedure or function '" & name & "' expects parameter '" & slot.Name & "', which was not supplied.")
            End If
        Next
        Dim savedNoCount = NoCount
        Dim savedDb = CurrentDb
        Try
            If Not String.Equals(db, CurrentDb, StringComparison.OrdinalIgnoreCase) Then UseDb(db)
            RunList(pd.Unit, pd.Body.StatementList.Statements, fr)
        Finally
            NoCount = savedNoCount
            If Not String.Equals(savedDb, CurrentDb, StringComparison.OrdinalIgnoreCase) Then UseDb(savedDb)
        End Try
        For Each kv In bound
            If kv.Value.IsOutput Then kv.Value.Value = fr.Vars(kv.Key).Value
        Next
        Return fr.ReturnStatus
    End Function

    Private Function LoadProc(db As String, name As String) As ProcDef
        Dim key = db & "|" & name
        Dim pd As ProcDef = Nothing
        If ProcCache.TryGetValue(key, pd) Then Return pd
        Dim rs As ResultSet
        Try
            rs = Sql("SELECT body FROM " & Xlat.Q(db) & ".`_tds_proc` WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}})
        Catch ex As MySqlException
            Return Nothing
        End Try
        If rs.Rows.Count = 0 Then Return Nothing
        Dim u = Unit.Parse(CStr(rs.Rows(0)(0)))
        Dim body = DirectCast(u.Script.Batches(0).Statements(0), ProcedureStatementBody)
        pd = New ProcDef With {.Unit = u, .Body = body}
        ProcCache(key) = pd
        Return pd
    End Function

    ''' <summary>sp_procedure_params_100_managed: the rows that SqlCommandBuilder.DeriveParameters reads.</summary>
    Private Sub ProcParams(db As String, args As List(Of Arg), depth As Integer)
        Dim procName = Tds.ValueText(args.First(Function(a) a.Name Is Nothing OrElse a.Name.Equals("@procedure_name", StringComparison.OrdinalIgnoreCase)).Value)
        Dim rs As New ResultSet()
        Dim cols = {"PROCEDURE_CATALOG", "PROCEDURE_SCHEMA", "PROCEDURE_NAME", "PARAMETER_NAME", "ORDINAL_POSITION", "PARAMETER_TYPE", "DATA_TYPE",
                    "MANAGED_DATA_TYPE", "CHARACTER_MAXIMUM_LENGTH", "NUMERIC_PRECISION", "NUMERIC_SCALE", "TYPE_CATALOG_NAME", "TYPE_SCHEMA_NAME",
                    "TYPE_NAME", "XML_CATALOGNAME", "XML_SCHEMANAME", "XML_SCHEMACOLLECTIONNAME", "UDT_CATALOG", "UDT_SCHEMA", "UDT_NAME", "SS_DATETIME_PRECISION"}
        Dim types = {"s", "s", "s", "s", "h", "h", "h", "h", "i", "h", "h", "s", "s", "s", "s", "s", "s", "s", "s", "s", "i"}
        rs.Names.AddRange(cols)
        For Each t In types
            rs.Types.Add(If(t = "s", TypeInfo.Make(&HE7, 256), TypeInfo.Make(&H26, If(t = "h", 2, 4))))
        Next
        Dim pd = LoadProc(db, procName)
        If pd IsNot Nothing Then
            Dim addRow = Sub(pname As String, pos As Integer, dir As Integer, tn As String, len As Integer)
                             Dim mt = ManagedType(tn)
                             Dim charLen As Object = DBNull.Value
                             If Xlat.IsStringTypeName(tn) OrElse tn.Contains("binary") Then charLen = If(len < 0 OrElse tn = "text" OrElse tn = "ntext", 0, len)
                             ' Precision is 10 for int, 18 for decimal or numeric and 0 otherwise,
                             ' and scale is always 0. A decimal(10,2) parameter is thus described
                             ' as decimal(18,0), where SQL Server reports the declared precision
                             ' and scale.
                             rs.Rows.Add(New Object() {db, "dbo", procName, pname, CShort(pos), CShort(dir), CShort(0), CShort(mt), charLen,
                                                       CShort(If(mt = 8, 10, If(mt = 5, 18, 0))), CShort(0), DBNull.Value, DBNull.Value, tn,
                                                       DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value})
                         End Sub
            addRow("@RETURN_VALUE", 0, 4, "int", 0)
            Dim i = 1
            For Each p In pd.Body.Parameters
                addRow(p.VariableName.Value, i, If(p.Modifier = ParameterModifier.Output, 2, 1), Xlat.TypeName(p.DataType), Xlat.TypeLength(p.DataType))
                i += 1
            Next
        End If
        SendResult(rs, New Frame With {.Depth = depth})
    End Sub

    Private Shared Function ManagedType(tn As String) As Integer
        Select Case tn
            Case "bigint" : Return 0
            Case "binary" : Return 1
            Case "bit" : Return 2
            Case "char" : Return 3
            Case "datetime" : Return 4
            Case "decimal", "numeric" : Return 5
            Case "float" : Return 6
            Case "image" : Return 7
            Case "int" : Return 8
            Case "money" : Return 9
            Case "nchar" : Return 10
            Case "ntext" : Return 11
            Case "nvarchar", "sysname" : Return 12
            Case "real" : Return 13
            Case "uniqueidentifier" : Return 14
            Case "smalldatetime" : Return 15
            Case "smallint" : Return 16
            Case "smallmoney" : Return 17
            Case "text" : Return 18
            Case "tinyint" : Return 20
            Case "varbinary" : Return 21
            Case "varchar" : Return 22
            Case "date" : Return 31
            Case "datetime2" : Return 33
        End Select
        Return 23
    End Function

    ' ---------------- DDL ----------------
    Private Function RunDdl(u As Unit, s As TSqlStatement, f As Frame) As Flow
        Dim xl = X(u, f)
        _strCols = Nothing
        Select Case True
            Case TypeOf s Is CreateDatabaseStatement
                Dim name = DirectCast(s, CreateDatabaseStatement).DatabaseName.Value
                ' Only the name is used. File, size and collation options of CREATE DATABASE are
                ' ignored, and every database gets utf8mb4.
                Exec("CREATE DATABASE " & Xlat.Q(name) & " CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci", Nothing)
                Exec("CREATE TABLE " & Xlat.Q(name) & ".`_tds_proc` (name VARCHAR(128) PRIMARY KEY, body LONGTEXT)", Nothing)
            Case TypeOf s Is DropDatabaseStatement
                Dim dd = DirectCast(s, DropDatabaseStatement)
                For Each d In dd.Databases
                    Exec("DROP DATABASE " & If(dd.IsIfExists, "IF EXISTS ", "") & Xlat.Q(d.Value), Nothing)
                    For Each k In ProcCache.Keys.Where(Function(x) x.StartsWith(d.Value & "|", StringComparison.OrdinalIgnoreCase)).ToList()
                        ProcCache.TryRemove(k, Nothing)
                    Next
                Next
            Case TypeOf s Is CreateTableStatement
                Exec(CreateTableSql(xl, DirectCast(s, CreateTableStatement)), Nothing)
            Case TypeOf s Is CreateViewStatement, TypeOf s Is AlterViewStatement
                Dim cv = DirectCast(s, ViewStatementBody)
                Dim cols = If(cv.Columns IsNot Nothing AndAlso cv.Columns.Count > 0, "(" & String.Join(", ", cv.Columns.Select(Function(c) Xlat.Q(c.Value))) & ")", "")
                Exec("CREATE " & If(TypeOf s Is AlterViewStatement, "OR REPLACE ", "") & "VIEW " & xl.TableName(cv.SchemaObjectName) & cols & " AS " & xl.Stmt(cv.SelectStatement), Nothing)
            Case TypeOf s Is CreateFunctionStatement, TypeOf s Is AlterFunctionStatement
                Dim fs = DirectCast(s, FunctionStatementBody)
                If TypeOf s Is AlterFunctionStatement Then Exec("DROP FUNCTION IF EXISTS " & Xlat.Q(fs.Name.BaseIdentifier.Value), Nothing)
                Exec(CreateFunctionSql(u, fs), Nothing)
            Case TypeOf s Is CreateProcedureStatement, TypeOf s Is AlterProcedureStatement
                Dim ps = DirectCast(s, ProcedureStatementBody)
                Dim name = ps.ProcedureReference.Name.BaseIdentifier.Value
                Dim text = u.Text.Substring(ps.StartOffset, ps.FragmentLength)
                Exec("CREATE TABLE IF NOT EXISTS `_tds_proc` (name VARCHAR(128) PRIMARY KEY, body LONGTEXT)", Nothing)
                Dim p As New Dictionary(Of String, Object) From {{"@n", name}, {"@b", text}}
                If TypeOf s Is CreateProcedureStatement Then
                    If Convert.ToInt32(Sql("SELECT COUNT(*) FROM `_tds_proc` WHERE name = @n", p).Rows(0)(0)) > 0 Then
                        Throw New SqlError(2714, "There is already an object named '" & name & "' in the database.")
                    End If
                End If
                Exec("REPLACE INTO `_tds_proc` (name, body) VALUES (@n, @b)", p)
                ProcCache.TryRemove(CurrentDb & "|" & name, Nothing)
            Case TypeOf s Is DropProcedureStatement
                Dim dp = DirectCast(s, DropProcedureStatement)
                For Each o In dp.Objects
                    Dim p As New Dictionary(Of String, Object) From {{"@n", o.BaseIdentifier.Value}}
                    Dim n = 0
                    Try
                        n = Exec("DELETE FROM `_tds_proc` WHERE name = @n", p)
                    Catch ex As MySqlException
                    End Try
                    If n = 0 AndAlso Not dp.IsIfExists Then Throw New SqlError(3701, "Cannot drop the procedure '" & o.BaseIdentifier.Value & "', because it does not exist or you do not have permission.", 11)
                    ProcCache.TryRemove(CurrentDb & "|" & o.BaseIdentifier.Value, Nothing)
                Next
            Case TypeOf s Is DropTableStatement, TypeOf s Is DropViewStatement, TypeOf s Is DropFunctionStatement
                Dim d = DirectCast(s, DropObjectsStatement)
                Dim kind = If(TypeOf s Is DropTableStatement, "TABLE", If(TypeOf s Is DropViewStatement, "VIEW", "FUNCTION"))
                For Each o In d.Objects
                    Dim temp = kind = "TABLE" AndAlso o.BaseIdentifier.Value.StartsWith("#")
                    Exec("DROP " & If(temp, "TEMPORARY ", "") & kind & If(d.IsIfExists, " IF EXISTS ", " ") & If(kind = "FUNCTION", Xlat.Q(o.BaseIdentifier.Value), xl.TableName(o)), Nothing)
                Next
            Case TypeOf s Is TruncateTableStatement
                Exec("TRUNCATE TABLE " & xl.TableName(DirectCast(s, TruncateTableStatement).TableName), Nothing)
            Case TypeOf s Is CreateIndexStatement
                Dim ci = DirectCast(s, CreateIndexStatement)
                ' Only the name, UNIQUE, the columns and their sort order are carried over;
                ' CLUSTERED, INCLUDE, a WHERE filter and WITH options are dropped.
                Exec("CREATE " & If(ci.Unique, "UNIQUE ", "") & "INDEX " & Xlat.Q(ci.Name.Value) & " ON " & xl.TableName(ci.OnName) & " (" &
                     String.Join(", ", ci.Columns.Select(Function(c) xl.E(c.Column).Trim() & If(c.SortOrder = SortOrder.Descending, " DESC", ""))) & ")", Nothing)
            Case Else
                Throw New SqlError(40000, "The stand-in does not carry " & s.GetType().Name & ".")
        End Select
        Return Flow.Normal
    End Function

    Private Function CreateTableSql(xl As Xlat, ct As CreateTableStatement) As String
        Dim parts As New List(Of String)
        Dim defaults As New Dictionary(Of String, ScalarExpression)(StringComparer.OrdinalIgnoreCase)
        Dim keyed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim tail As New List(Of String)
        Dim autoStart = ""
        ' Only DEFAULT, PRIMARY KEY and UNIQUE table constraints are read. Foreign keys and CHECK
        ' constraints are not created, so MariaDB enforces none of them, where SQL Server would.
        For Each tc In ct.Definition.TableConstraints
            Dim dc = TryCast(tc, DefaultConstraintDefinition)
            If dc IsNot Nothing Then defaults(dc.Column.Value) = dc.Expression
            Dim uc = TryCast(tc, UniqueConstraintDefinition)
            If uc IsNot Nothing Then
                tail.Add(If(uc.IsPrimaryKey, "PRIMARY KEY", "UNIQUE") & " (" & String.Join(", ", uc.Columns.Select(Function(c) xl.E(c.Column).Trim())) & ")")
                If uc.Columns.Count = 1 Then keyed.Add(uc.Columns(0).Column.MultiPartIdentifier.Identifiers.Last().Value)
            End If
        Next
        For Each cd In ct.Definition.ColumnDefinitions
            Dim name = cd.ColumnIdentifier.Value
            If cd.ComputedColumnExpression IsNot Nothing Then
                ' A computed column is always LONGTEXT, whatever type its expression has in SQL
                ' Server.
                parts.Add(Xlat.Q(name) & " LONGTEXT AS (" & xl.E(cd.ComputedColumnExpression) & ") VIRTUAL")
                Continue For
            End If
            Dim sb As New StringBuilder(Xlat.Q(name) & " " & Xlat.DdlType(cd.DataType))
            Dim notNull = False
            For Each c In cd.Constraints
                Dim nc = TryCast(c, NullableConstraintDefinition)
                If nc IsNot Nothing Then notNull = Not nc.Nullable
                Dim uc = TryCast(c, UniqueConstraintDefinition)
                If uc IsNot Nothing Then
                    sb.Append(If(uc.IsPrimaryKey, " PRIMARY KEY", " UNIQUE"))
                    keyed.Add(name)
                    If uc.IsPrimaryKey Then notNull = True
                End If
                Dim dc = TryCast(c, DefaultConstraintDefinition)
                If dc IsNot Nothing Then defaults(name) = dc.Expression
            Next
            If cd.DefaultConstraint IsNot Nothing Then defaults(name) = cd.DefaultConstraint.Expression
            If cd.IdentityOptions IsNot Nothing Then
                sb.Append(" AUTO_INCREMENT")
                notNull = True
                ' Only the identity seed is carried, as the table's AUTO_INCREMENT start. The
                ' increment is ignored, so IDENTITY(1,10) counts by MariaDB's
                ' auto_increment_increment, not by 10.
                If cd.IdentityOptions.IdentitySeed IsNot Nothing Then autoStart = " AUTO_INCREMENT=" & xl.E(cd.IdentityOptions.IdentitySeed).Trim()
                If Not keyed.Contains(name) Then tail.Add("KEY (" & Xlat.Q(name) & ")")
            End If
            If notNull Then sb.Append(" NOT NULL")
            If defaults.ContainsKey(name) Then sb.Append(" DEFAULT (" & xl.E(defaults(name)) & ")")
            parts.Add(sb.ToString())
        Next
        parts.AddRange(tail.Distinct())
        Dim temp = ct.SchemaObjectName.BaseIdentifier.Value.StartsWith("#")
        Return "CREATE " & If(temp, "TEMPORARY ", "") & "TABLE " & xl.TableName(ct.SchemaObjectName) & " (" & String.Join(", ", parts) & ")" & autoStart
    End Function

    ''' <summary>A T-SQL scalar function as a MariaDB function (variables become its local variables).</summary>
    Private Function CreateFunctionSql(u As Unit, fs As FunctionStatementBody) As String
        Dim rt = TryCast(fs.ReturnType, ScalarFunctionReturnType)
        If rt Is Nothing Then Throw New SqlError(40000, "The stand-in carries scalar functions only.")
        Dim vars As New Dictionary(Of String, VarSlot)(StringComparer.OrdinalIgnoreCase)
        For Each p In fs.Parameters
            vars(p.VariableName.Value) = NewSlot(p.VariableName.Value, p.DataType)
        Next
        Dim decls As New StringBuilder()
        Dim xl As New Xlat(u, vars, Me) With {.FunctionMode = True}
        Dim body = FunctionBody(xl, fs.StatementList.Statements, decls, vars)
        Dim ps = String.Join(", ", fs.Parameters.Select(Function(p) "v_" & p.VariableName.Value.Substring(1).ToLowerInvariant() & " " & Xlat.DdlType(p.DataType)))
        Return "CREATE FUNCTION " & Xlat.Q(fs.Name.BaseIdentifier.Value) & "(" & ps & ") RETURNS " & Xlat.DdlType(rt.DataType) &
               " READS SQL DATA BEGIN " & decls.ToString() & "DECLARE CONTINUE HANDLER FOR NOT FOUND BEGIN END; " & body & " END"
    End Function

    Private Function FunctionBody(xl As Xlat, stmts As IEnumerable(Of TSqlStatement), decls As StringBuilder, vars As Dictionary(Of String, VarSlot)) As String
        Dim sb As New StringBuilder()
        For Each s In stmts
            Select Case True
                Case TypeOf s Is DeclareVariableStatement
                    For Each d In DirectCast(s, DeclareVariableStatement).Declarations
                        vars(d.VariableName.Value) = NewSlot(d.VariableName.Value, d.DataType)
                        decls.Append("DECLARE v_" & d.VariableName.Value.Substring(1).ToLowerInvariant() & " " & Xlat.DdlType(d.DataType) & "; ")
                        If d.Value IsNot Nothing Then sb.Append("SET v_" & d.VariableName.Value.Substring(1).ToLowerInvariant() & " = " & xl.E(d.Value) & "; ")
                    Next
                Case TypeOf s Is SetVariableStatement
                    Dim sv = DirectCast(s, SetVariableStatement)
                    sb.Append("SET " & xl.E(sv.Variable).Trim() & " = " & xl.E(sv.Expression) & "; ")
                Case TypeOf s Is SelectStatement
                    Dim qs = TryCast(DirectCast(s, SelectStatement).QueryExpression, QuerySpecification)
                    If qs Is Nothing OrElse Not qs.SelectElements.All(Function(e) TypeOf e Is SelectSetVariable) Then Throw New SqlError(444, "Select statements included within a function cannot return data to a client.")
                    Dim els = qs.SelectElements.Cast(Of SelectSetVariable)().ToList()
                    sb.Append("SELECT " & String.Join(", ", els.Select(Function(e) xl.E(e.Expression))) & " INTO " &
                              String.Join(", ", els.Select(Function(e) xl.E(e.Variable).Trim())) & " " & SelectRest(xl, qs) & "; ")
                Case TypeOf s Is IfStatement
                    Dim ifs = DirectCast(s, IfStatement)
                    sb.Append("IF " & xl.E(ifs.Predicate) & " THEN " & FunctionBody(xl, {ifs.ThenStatement}, decls, vars))
                    If ifs.ElseStatement IsNot Nothing Then sb.Append(" ELSE " & FunctionBody(xl, {ifs.ElseStatement}, decls, vars))
                    sb.Append(" END IF; ")
                Case TypeOf s Is WhileStatement
                    Dim ws = DirectCast(s, WhileStatement)
                    sb.Append("WHILE " & xl.E(ws.Predicate) & " DO " & FunctionBody(xl, {ws.Statement}, decls, vars) & " END WHILE; ")
                Case TypeOf s Is BeginEndBlockStatement
                    sb.Append(FunctionBody(xl, DirectCast(s, BeginEndBlockStatement).StatementList.Statements, decls, vars))
                Case TypeOf s Is ReturnStatement
                    sb.Append("RETURN " & xl.E(DirectCast(s, ReturnStatement).Expression) & "; ")
                Case Else
                    Throw New SqlError(40000, "The stand-in does not carry " & s.GetType().Name & " inside a function.")
            End Select
        Next
        Return sb.ToString()
    End Function
End Class
