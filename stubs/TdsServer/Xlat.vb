' A stand-in for SQL Server (part of stubs/TdsServer): turns the T-SQL that ScriptDom parsed into MariaDB SQL.
' Statements are written out token by token; the nodes whose form differs (string +, TOP, the T-SQL functions,
' CONVERT/CAST, table names and hints, column aliases) are written anew. T-SQL variables become bound
' parameters of the MariaDB command (or local variables inside a MariaDB function).

''' <summary>A T-SQL variable: declared type and current value.</summary>
Public Class VarSlot
    Public Name As String
    Public TypeName As String
    Public Length As Integer
    Public Value As Object = DBNull.Value

    Public ReadOnly Property IsString As Boolean
        Get
            Return Xlat.IsStringTypeName(TypeName)
        End Get
    End Property
End Class

''' <summary>A parsed piece of T-SQL with its tokens and the nodes that the translator writes anew.</summary>
Public Class Unit
    Public Text As String
    Public Script As TSqlScript
    Public Index As New Dictionary(Of Integer, List(Of TSqlFragment))

    Private Shared ReadOnly Rewritten As Type() = {GetType(BinaryExpression), GetType(FunctionCall), GetType(ConvertCall), GetType(CastCall),
        GetType(QuerySpecification), GetType(NamedTableReference), GetType(SelectScalarExpression), GetType(IIfCall), GetType(ExistsPredicate)}

    Public Shared Function Parse(text As String) As Unit
        Dim parser As New TSql160Parser(True)
        Dim errors As IList(Of ParseError) = Nothing
        Dim script = TryCast(parser.Parse(New IO.StringReader(text), errors), TSqlScript)
        If errors IsNot Nothing AndAlso errors.Count > 0 Then
            Throw New SqlError(102, "Incorrect syntax (line " & errors(0).Line & "): " & errors(0).Message, 15)
        End If
        Dim u As New Unit With {.Text = text, .Script = script}
        script.Accept(New Collector(u))
        For Each l In u.Index.Values
            l.Sort(Function(a, b) b.LastTokenIndex.CompareTo(a.LastTokenIndex))
        Next
        Return u
    End Function

    Private Class Collector
        Inherits TSqlFragmentVisitor
        Private ReadOnly _u As Unit
        Public Sub New(u As Unit)
            _u = u
        End Sub
        Public Overrides Sub Visit(node As TSqlFragment)
            If Array.IndexOf(Rewritten, node.GetType()) >= 0 Then
                Dim l As List(Of TSqlFragment) = Nothing
                If Not _u.Index.TryGetValue(node.FirstTokenIndex, l) Then
                    l = New List(Of TSqlFragment)
                    _u.Index(node.FirstTokenIndex) = l
                End If
                l.Add(node)
            End If
        End Sub
    End Class
End Class

Public Class Xlat
    Public ReadOnly U As Unit
    Public ReadOnly Vars As Dictionary(Of String, VarSlot)
    Public ReadOnly Sess As Session
    Public FunctionMode As Boolean
    Public Used As New Dictionary(Of String, Object)
    Public Skip As New HashSet(Of Integer)
    Private ReadOnly _active As New HashSet(Of TSqlFragment)

    Private Shared ReadOnly Reserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "ACCESSIBLE", "CHANGE", "CONDITION", "DATABASES", "DELAYED", "DIV", "DUAL", "ENCLOSED", "ESCAPED", "EXIT", "FORCE", "GENERATED",
        "IGNORE", "INOUT", "INTERVAL", "ITERATE", "KEYS", "LEAVE", "LIMIT", "LINEAR", "LINES", "LOAD", "LOCALTIME", "LOCK", "LONG", "LOOP",
        "MOD", "OPTIMIZE", "OUTFILE", "PURGE", "RANGE", "READ", "RELEASE", "RENAME", "REPEAT", "REQUIRE", "RESIGNAL", "RETURNING", "RLIKE",
        "REGEXP", "SCHEMAS", "SEPARATOR", "SHOW", "SIGNAL", "SPATIAL", "SQL", "SQLSTATE", "SSL", "STARTING", "TERMINATED", "UNDO", "UNLOCK",
        "UNSIGNED", "USAGE", "WRITE", "XOR", "ZEROFILL", "RECURSIVE", "ROWS", "SLOW", "DATABASE"}

    Public Sub New(u As Unit, vars As Dictionary(Of String, VarSlot), sess As Session)
        Me.U = u : Me.Vars = vars : Me.Sess = sess
    End Sub

    Public Function E(f As TSqlFragment) As String
        If f Is Nothing Then Return ""
        ' ScriptDom starts an EXISTS predicate after its keyword
        If TypeOf f Is ExistsPredicate Then Return "EXISTS " & EmitRange(f.FirstTokenIndex, f.LastTokenIndex)
        Return EmitRange(f.FirstTokenIndex, f.LastTokenIndex)
    End Function

    ''' <summary>The statement as MariaDB SQL, without a trailing semicolon.</summary>
    Public Function Stmt(f As TSqlFragment) As String
        Return E(f).Trim().TrimEnd(";"c).Trim()
    End Function

    Public Function EmitRange(a As Integer, b As Integer) As String
        Dim sb As New StringBuilder()
        Dim i = a
        While i <= b
            If Skip.Contains(i) Then i += 1 : Continue While
            Dim done = False
            Dim l As List(Of TSqlFragment) = Nothing
            If U.Index.TryGetValue(i, l) Then
                For Each n In l
                    If n.LastTokenIndex <= b AndAlso Not _active.Contains(n) Then
                        _active.Add(n)
                        Dim s As String
                        Try
                            s = Rewrite(n)
                        Finally
                            _active.Remove(n)
                        End Try
                        If s IsNot Nothing Then
                            sb.Append(" ").Append(s).Append(" ")
                            i = n.LastTokenIndex + 1
                            done = True
                            Exit For
                        End If
                    End If
                Next
            End If
            If Not done Then sb.Append(Tok(i)) : i += 1
        End While
        Return sb.ToString()
    End Function

    Private Function Tok(i As Integer) As String
        Dim t = U.Script.ScriptTokenStream(i)
        Dim s = t.Text
        Select Case t.TokenType
            Case TSqlTokenType.QuotedIdentifier
                Return Q(Unquote(s))
            Case TSqlTokenType.Identifier
                If s.StartsWith("#") Then Return Q(s)
                If Reserved.Contains(s) Then Return Q(s)
                Return s
            Case TSqlTokenType.AsciiStringLiteral, TSqlTokenType.UnicodeStringLiteral
                If s.StartsWith("N") OrElse s.StartsWith("n") Then s = s.Substring(1)
                Return s.Replace("\", "\\")
            Case TSqlTokenType.Variable
                Return VarToken(s)
            Case TSqlTokenType.SingleLineComment, TSqlTokenType.MultilineComment
                Return " "
        End Select
        Return s
    End Function

    Public Shared Function Unquote(s As String) As String
        If s.StartsWith("[") AndAlso s.EndsWith("]") Then Return s.Substring(1, s.Length - 2).Replace("]]", "]")
        If s.StartsWith("""") AndAlso s.EndsWith("""") Then Return s.Substring(1, s.Length - 2).Replace("""""", """")
        Return s
    End Function

    Public Shared Function Q(name As String) As String
        Return "`" & name.Replace("`", "``") & "`"
    End Function

    Public Function Bind(name As String, value As Object) As String
        Used(name) = value
        Return name
    End Function

    Private Function VarToken(s As String) As String
        If s.StartsWith("@@") Then
            Select Case s.Substring(2).ToUpperInvariant()
                Case "IDENTITY" : Return IdentityExpr()
                Case "ROWCOUNT" : Return If(FunctionMode, "ROW_COUNT()", Bind("@__rowcount", Sess.RowCount))
                ' @@ERROR is always 0 here, whereas SQL Server gives the number of the error
                ' raised by the previous statement, and 0 only when that statement succeeded.
                Case "ERROR" : Return "0"
                Case "FETCH_STATUS" : Return Bind("@__fetch", Sess.FetchStatus)
                Case "TRANCOUNT" : Return Bind("@__trancount", Sess.TranCount)
                Case "VERSION" : Return "'Microsoft SQL Server stand-in (TDS to MariaDB)'"
                ' @@SPID is fixed at 1, whereas SQL Server returns the current session's own ID.
                Case "SPID" : Return "1"
                Case "SERVERNAME" : Return "'TDSSTANDIN'"
            End Select
            Throw New SqlError(40000, "The stand-in does not know " & s & ".")
        End If
        If FunctionMode Then Return "v_" & s.Substring(1).ToLowerInvariant()
        Dim slot As VarSlot = Nothing
        If Vars Is Nothing OrElse Not Vars.TryGetValue(s, slot) Then
            Throw New SqlError(137, "Must declare the scalar variable """ & s & """.", 15)
        End If
        Return Bind("@" & s.Substring(1).ToLowerInvariant(), slot.Value)
    End Function

    Private Function IdentityExpr() As String
        If FunctionMode Then Return "LAST_INSERT_ID()"
        Return Bind("@__identity", Sess.Identity)
    End Function

    ' ---- nodes written anew ----
    Private Function Rewrite(n As TSqlFragment) As String
        Select Case True
            Case TypeOf n Is BinaryExpression
                Dim be = DirectCast(n, BinaryExpression)
                If be.BinaryExpressionType = BinaryExpressionType.Add AndAlso (IsStr(be.FirstExpression) OrElse IsStr(be.SecondExpression)) Then
                    Return "CONCAT(" & E(be.FirstExpression) & ", " & E(be.SecondExpression) & ")"
                End If
            Case TypeOf n Is FunctionCall
                Return RewriteCall(DirectCast(n, FunctionCall))
            Case TypeOf n Is ConvertCall
                Dim c = DirectCast(n, ConvertCall)
                Return ConvertExpr(c.DataType, c.Parameter, c.Style)
            Case TypeOf n Is CastCall
                Dim c = DirectCast(n, CastCall)
                Return ConvertExpr(c.DataType, c.Parameter, Nothing)
            Case TypeOf n Is QuerySpecification
                Dim qs = DirectCast(n, QuerySpecification)
                If qs.TopRowFilter Is Nothing Then Return Nothing
                For k = qs.TopRowFilter.FirstTokenIndex To qs.TopRowFilter.LastTokenIndex
                    Skip.Add(k)
                Next
                Dim s = EmitRange(qs.FirstTokenIndex, qs.LastTokenIndex)
                For k = qs.TopRowFilter.FirstTokenIndex To qs.TopRowFilter.LastTokenIndex
                    Skip.Remove(k)
                Next
                ' TOP n PERCENT gets no LIMIT, so every row comes back, whereas SQL Server returns
                ' only that percentage of the rows.
                If qs.TopRowFilter.Percent Then Return s
                Return s & " LIMIT " & E(Unparen(qs.TopRowFilter.Expression))
            Case TypeOf n Is NamedTableReference
                Dim t = DirectCast(n, NamedTableReference)
                Return TableName(t.SchemaObject) & If(t.Alias IsNot Nothing, " AS " & Q(t.Alias.Value), "")
            Case TypeOf n Is SelectScalarExpression
                Dim se = DirectCast(n, SelectScalarExpression)
                If se.ColumnName Is Nothing Then Return Nothing
                Return E(se.Expression) & " AS " & Q(se.ColumnName.Value)
            Case TypeOf n Is ExistsPredicate
                Return "(" & E(DirectCast(n, ExistsPredicate).Subquery.QueryExpression) & ")"
            Case TypeOf n Is IIfCall
                Dim c = DirectCast(n, IIfCall)
                Return "IF(" & E(c.Predicate) & ", " & E(c.ThenExpression) & ", " & E(c.ElseExpression) & ")"
        End Select
        Return Nothing
    End Function

    Public Shared Function Unparen(e As ScalarExpression) As ScalarExpression
        While TypeOf e Is ParenthesisExpression
            e = DirectCast(e, ParenthesisExpression).Expression
        End While
        Return e
    End Function

    Private Function Args(f As FunctionCall) As List(Of String)
        Return f.Parameters.Select(Function(p) E(p)).ToList()
    End Function

    Private Function RewriteCall(f As FunctionCall) As String
        Dim name = f.FunctionName.Value
        If f.CallTarget IsNot Nothing Then
            Return Q(name) & "(" & String.Join(", ", Args(f)) & ")"
        End If
        Dim a = Args(f)
        Select Case name.ToUpperInvariant()
            Case "GETDATE", "SYSDATETIME" : Return "NOW(3)"
            Case "GETUTCDATE" : Return "UTC_TIMESTAMP(3)"
            Case "ISNULL" : Return "IFNULL(" & a(0) & ", " & a(1) & ")"
            Case "NEWID" : Return "UUID()"
            Case "LEN" : Return "CHAR_LENGTH(RTRIM(" & a(0) & "))"
            Case "DATALENGTH" : Return "LENGTH(" & a(0) & ")"
            Case "CHARINDEX" : Return "LOCATE(" & String.Join(", ", a) & ")"
            ' IDENT_CURRENT's table argument is ignored here, whereas SQL Server returns the last
            ' identity made for that table in any session.
            Case "SCOPE_IDENTITY", "IDENT_CURRENT" : Return IdentityExpr()
            Case "REPLICATE" : Return "REPEAT(" & a(0) & ", " & a(1) & ")"
            Case "STUFF" : Return "INSERT(" & String.Join(", ", a) & ")"
            ' STR's length and decimal arguments are dropped here, whereas SQL Server rounds the
            ' number and right-aligns it in a field that is 10 characters wide by default.
            Case "STR" : Return "CAST(" & a(0) & " AS CHAR)"
            Case "DB_NAME" : Return "DATABASE()"
            ' These always give 'dbo', whereas SQL Server returns the login or database user name
            ' of the caller.
            Case "SUSER_SNAME", "USER_NAME", "SYSTEM_USER" : Return "'dbo'"
            Case "DB_ID" : Return "(SELECT 1 FROM master.sysdatabases WHERE name = " & a(0) & ")"
            ' OBJECT_ID gives 1 rather than SQL Server's object ID number, and it matches only the
            ' name after the last dot, so schema and database qualifiers are ignored.
            Case "OBJECT_ID"
                Return "(SELECT 1 FROM master.sysobjects WHERE db = DATABASE() AND name = SUBSTRING_INDEX(REPLACE(REPLACE(" & a(0) & ", '[', ''), ']', ''), '.', -1) LIMIT 1)"
            ' Outside a CATCH block SQL Server's ERROR_MESSAGE is NULL, whereas here it gives the
            ' session's last error text, or an empty string when there is none.
            Case "ERROR_MESSAGE" : Return Bind("@__errmsg", If(Sess.LastError, ""))
            Case "ERROR_NUMBER" : Return Bind("@__errnum", Sess.LastErrorNumber)
            Case "DATEADD"
                Return "DATE_ADD(" & a(2) & ", INTERVAL (" & a(1) & ") " & DateUnit(f.Parameters(0)) & ")"
            Case "DATEDIFF"
                Dim unitName = DateUnit(f.Parameters(0))
                If unitName = "DAY" Then Return "DATEDIFF(" & a(2) & ", " & a(1) & ")"
                ' TIMESTAMPDIFF counts whole units elapsed, whereas SQL Server's DATEDIFF counts
                ' unit boundaries crossed, so one minute spanning midnight at a year's end gives 1
                ' year in SQL Server and 0 here.
                Return "TIMESTAMPDIFF(" & unitName & ", " & a(1) & ", " & a(2) & ")"
            Case "DATEPART"
                Return "EXTRACT(" & DateUnit(f.Parameters(0)) & " FROM " & a(1) & ")"
        End Select
        Return Nothing
    End Function

    Private Function DateUnit(p As ScalarExpression) As String
        Dim s = EmitRange(p.FirstTokenIndex, p.LastTokenIndex).Trim().Trim("`"c).ToLowerInvariant()
        Select Case s
            Case "year", "yy", "yyyy" : Return "YEAR"
            Case "quarter", "qq", "q" : Return "QUARTER"
            Case "month", "mm", "m" : Return "MONTH"
            Case "week", "wk", "ww" : Return "WEEK"
            Case "hour", "hh" : Return "HOUR"
            Case "minute", "mi", "n" : Return "MINUTE"
            Case "second", "ss", "s" : Return "SECOND"
            ' millisecond maps to MariaDB's MICROSECOND, so DATEADD(ms, 5, d) adds 5 microseconds
            ' and DATEPART(ms, d) yields microseconds, whereas SQL Server works in milliseconds.
            Case "millisecond", "ms" : Return "MICROSECOND"
            Case Else : Return "DAY"
        End Select
    End Function

    Private Function ConvertExpr(dt As DataTypeReference, p As ScalarExpression, style As ScalarExpression) As String
        Dim tn = TypeName(dt)
        Dim len = TypeLength(dt)
        Dim inner = E(p)
        If IsStringTypeName(tn) Then
            If style IsNot Nothing Then
                Dim fmt As String = Nothing
                Select Case E(style).Trim()
                    Case "120", "20" : fmt = "%Y-%m-%d %H:%i:%s"
                    ' Styles 121 and 126 here give six fractional digits, since MariaDB's %f is
                    ' microseconds, and put a space before the time, whereas SQL Server writes
                    ' three digits for datetime and uses a T separator in style 126.
                    Case "121", "21", "126" : fmt = "%Y-%m-%d %H:%i:%s.%f"
                    Case "112" : fmt = "%Y%m%d"
                    Case "101" : fmt = "%m/%d/%Y"
                    Case "103" : fmt = "%d/%m/%Y"
                    Case "104" : fmt = "%d.%m.%Y"
                    Case "102" : fmt = "%Y.%m.%d"
                    Case "111" : fmt = "%Y/%m/%d"
                    Case "108" : fmt = "%H:%i:%s"
                    Case "23" : fmt = "%Y-%m-%d"
                End Select
                If fmt IsNot Nothing Then
                    Dim s = "DATE_FORMAT(" & inner & ", '" & fmt & "')"
                    Return If(len > 0, "LEFT(" & s & ", " & len & ")", s)
                End If
            End If
            ' With no length given, the result here is unbounded, whereas SQL Server's CAST and
            ' CONVERT to a character type default to 30 characters and cut longer text.
            Return "CAST(" & inner & " AS CHAR" & If(len > 0, "(" & len & ")", "") & ")"
        End If
        Select Case tn
            ' No range check is made here, so converting 300 to tinyint gives 300, whereas SQL
            ' Server raises an arithmetic overflow error.
            Case "int", "smallint", "tinyint", "bigint" : Return "CAST(" & inner & " AS SIGNED)"
            Case "bit" : Return "(" & inner & " <> 0)"
            Case "float", "real" : Return "CAST(" & inner & " AS DOUBLE)"
            Case "money", "smallmoney" : Return "CAST(" & inner & " AS DECIMAL(19,4))"
            Case "decimal", "numeric"
                Dim sd = TryCast(dt, SqlDataTypeReference)
                Dim ps = If(sd IsNot Nothing AndAlso sd.Parameters.Count > 0, String.Join(",", sd.Parameters.Select(Function(x) x.Value)), "18,0")
                Return "CAST(" & inner & " AS DECIMAL(" & ps & "))"
            Case "datetime", "smalldatetime", "datetime2" : Return "CAST(" & inner & " AS DATETIME(3))"
            Case "date" : Return "CAST(" & inner & " AS DATE)"
            Case "uniqueidentifier" : Return "CAST(" & inner & " AS CHAR(36))"
            Case "varbinary", "binary", "image" : Return "CAST(" & inner & " AS BINARY)"
        End Select
        Return inner
    End Function

    ''' <summary>A table or view name as MariaDB knows it (schema dropped; the system catalogs mapped).</summary>
    Public Function TableName(son As SchemaObjectName) As String
        Dim baseName = son.BaseIdentifier.Value
        Select Case baseName.ToLowerInvariant()
            Case "sysdatabases" : Return "master.sysdatabases"
            Case "databases" : If son.SchemaIdentifier IsNot Nothing AndAlso son.SchemaIdentifier.Value.ToLowerInvariant() = "sys" Then Return "master.sysdatabases"
            Case "sysobjects" : Return "(SELECT * FROM master.sysobjects WHERE db = DATABASE())"
        End Select
        ' The schema part is never used, so dbo.T and other.T name one MariaDB table, whereas in
        ' SQL Server each schema holds its own objects.
        If son.DatabaseIdentifier IsNot Nothing AndAlso son.DatabaseIdentifier.Value <> "" Then
            Return Q(son.DatabaseIdentifier.Value) & "." & Q(baseName)
        End If
        Return Q(baseName)
    End Function

    ' ---- types ----
    Public Shared Function IsStringTypeName(tn As String) As Boolean
        Select Case tn
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname"
                Return True
        End Select
        Return False
    End Function

    Public Shared Function TypeName(dt As DataTypeReference) As String
        Dim sd = TryCast(dt, SqlDataTypeReference)
        If sd IsNot Nothing Then Return sd.SqlDataTypeOption.ToString().ToLowerInvariant()
        Return dt.Name.BaseIdentifier.Value.ToLowerInvariant()
    End Function

    ''' <summary>The declared length (characters); -1 for MAX; 0 when none is given.</summary>
    Public Shared Function TypeLength(dt As DataTypeReference) As Integer
        Dim sd = TryCast(dt, SqlDataTypeReference)
        If sd Is Nothing OrElse sd.Parameters.Count = 0 Then
            If TypeName(dt) = "sysname" Then Return 128
            Return 0
        End If
        If TypeOf sd.Parameters(0) Is MaxLiteral Then Return -1
        Dim n As Integer
        Integer.TryParse(sd.Parameters(0).Value, n)
        Return n
    End Function

    ''' <summary>The MariaDB column type for a T-SQL type.</summary>
    Public Shared Function DdlType(dt As DataTypeReference) As String
        Dim tn = TypeName(dt)
        Dim len = TypeLength(dt)
        Select Case tn
            Case "int", "integer" : Return "INT"
            Case "bigint" : Return "BIGINT"
            Case "smallint" : Return "SMALLINT"
            Case "tinyint" : Return "TINYINT UNSIGNED"
            Case "bit" : Return "TINYINT(1)"
            Case "decimal", "numeric"
                Dim sd = DirectCast(dt, SqlDataTypeReference)
                Return "DECIMAL(" & If(sd.Parameters.Count > 0, String.Join(",", sd.Parameters.Select(Function(x) x.Value)), "18,0") & ")"
            Case "money" : Return "DECIMAL(19,4)"
            Case "smallmoney" : Return "DECIMAL(10,4)"
            Case "float" : Return "DOUBLE"
            Case "real" : Return "FLOAT"
            Case "datetime", "smalldatetime", "datetime2" : Return "DATETIME(3)"
            Case "date" : Return "DATE"
            Case "time" : Return "TIME(3)"
            Case "uniqueidentifier" : Return "CHAR(36)"
            Case "char", "nchar"
                If len = 36 Then Return "VARCHAR(36)"
                Return "CHAR(" & Math.Max(len, 1) & ")"
            Case "varchar", "nvarchar"
                If len < 0 OrElse len > 2000 Then Return "LONGTEXT"
                Return "VARCHAR(" & Math.Max(len, 1) & ")"
            Case "sysname" : Return "VARCHAR(128)"
            Case "text", "ntext", "xml" : Return "LONGTEXT"
            Case "binary" : Return "BINARY(" & Math.Max(len, 1) & ")"
            Case "varbinary"
                If len < 0 OrElse len > 8000 Then Return "LONGBLOB"
                Return "VARBINARY(" & Math.Max(len, 1) & ")"
            Case "image" : Return "LONGBLOB"
            ' rowversion becomes a plain BIGINT here, whereas in SQL Server the server itself sets
            ' it anew on every insert and update of the row.
            Case "timestamp", "rowversion" : Return "BIGINT"
        End Select
        Throw New SqlError(2715, "Column, parameter, or variable: cannot find data type " & tn & ".")
    End Function

    ''' <summary>Whether an expression is of a character type (so that + joins strings).</summary>
    Public Function IsStr(ex As ScalarExpression) As Boolean
        Select Case True
            Case TypeOf ex Is StringLiteral : Return True
            Case TypeOf ex Is VariableReference
                Dim slot As VarSlot = Nothing
                Return Vars IsNot Nothing AndAlso Vars.TryGetValue(DirectCast(ex, VariableReference).Name, slot) AndAlso slot.IsString
            Case TypeOf ex Is ColumnReferenceExpression
                Dim mp = DirectCast(ex, ColumnReferenceExpression).MultiPartIdentifier
                Return mp IsNot Nothing AndAlso Sess.IsStringColumn(mp.Identifiers.Last().Value)
            Case TypeOf ex Is ParenthesisExpression : Return IsStr(DirectCast(ex, ParenthesisExpression).Expression)
            Case TypeOf ex Is BinaryExpression
                Dim be = DirectCast(ex, BinaryExpression)
                Return be.BinaryExpressionType = BinaryExpressionType.Add AndAlso (IsStr(be.FirstExpression) OrElse IsStr(be.SecondExpression))
            Case TypeOf ex Is LeftFunctionCall, TypeOf ex Is RightFunctionCall : Return True
            Case TypeOf ex Is ConvertCall : Return IsStringTypeName(TypeName(DirectCast(ex, ConvertCall).DataType))
            Case TypeOf ex Is CastCall : Return IsStringTypeName(TypeName(DirectCast(ex, CastCall).DataType))
            Case TypeOf ex Is CoalesceExpression : Return IsStr(DirectCast(ex, CoalesceExpression).Expressions(0))
            Case TypeOf ex Is SearchedCaseExpression
                Dim c = DirectCast(ex, SearchedCaseExpression)
                Return c.WhenClauses.Any(Function(w) IsStr(w.ThenExpression)) OrElse (c.ElseExpression IsNot Nothing AndAlso IsStr(c.ElseExpression))
            Case TypeOf ex Is SimpleCaseExpression
                Dim c = DirectCast(ex, SimpleCaseExpression)
                Return c.WhenClauses.Any(Function(w) IsStr(w.ThenExpression)) OrElse (c.ElseExpression IsNot Nothing AndAlso IsStr(c.ElseExpression))
            Case TypeOf ex Is ScalarSubquery
                Dim qs = TryCast(DirectCast(ex, ScalarSubquery).QueryExpression, QuerySpecification)
                Dim se = If(qs Is Nothing, Nothing, TryCast(qs.SelectElements(0), SelectScalarExpression))
                Return se IsNot Nothing AndAlso IsStr(se.Expression)
            Case TypeOf ex Is FunctionCall
                Dim f = DirectCast(ex, FunctionCall)
                If f.CallTarget IsNot Nothing Then Return Sess.IsStringFunction(f.FunctionName.Value)
                Select Case f.FunctionName.Value.ToUpperInvariant()
                    Case "SUBSTRING", "UPPER", "LOWER", "LTRIM", "RTRIM", "REPLACE", "STR", "CHAR", "NCHAR", "SPACE", "REPLICATE",
                         "DB_NAME", "ERROR_MESSAGE", "QUOTENAME", "REVERSE", "STUFF"
                        Return True
                    Case "ISNULL", "COALESCE"
                        Return f.Parameters.Count > 0 AndAlso IsStr(f.Parameters(0))
                End Select
        End Select
        Return False
    End Function
End Class
