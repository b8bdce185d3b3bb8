' A stand-in for SQL Server (part of stubs/TdsServer): the TDS 7.4 wire format that Mono's SqlClient speaks -
' packets, the LOGIN7 record, parameter values of RPC calls, and the tokens of the answer.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics

''' <summary>One column's or parameter's TDS type: type byte, length, precision/scale, collation.</summary>
Public Class TypeInfo
    Public Code As Byte
    Public MaxLen As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte() = Tds.DefaultCollation

    Public ReadOnly Property IsPlp As Boolean
        Get
            Return (Code = &HE7 OrElse Code = &HA7 OrElse Code = &HA5 OrElse Code = &HEF OrElse Code = &HAF OrElse Code = &HAD) AndAlso MaxLen = &HFFFF
        End Get
    End Property

    Public Shared Function Make(code As Byte, maxLen As Integer) As TypeInfo
        Return New TypeInfo With {.Code = code, .MaxLen = maxLen}
    End Function

    ''' <summary>The TDS type that carries values of a .NET type (as read back from MariaDB).</summary>
    Public Shared Function ForClr(t As Type) As TypeInfo
        If t Is GetType(Boolean) Then Return Make(&H68, 1)
        If t Is GetType(Byte) Then Return Make(&H26, 1)
        If t Is GetType(Short) OrElse t Is GetType(SByte) Then Return Make(&H26, 2)
        If t Is GetType(Integer) OrElse t Is GetType(UShort) Then Return Make(&H26, 4)
        If t Is GetType(Long) OrElse t Is GetType(UInteger) OrElse t Is GetType(ULong) Then Return Make(&H26, 8)
        If t Is GetType(Decimal) Then Return New TypeInfo With {.Code = &H6A, .MaxLen = 17, .Precision = 38, .Scale = 4}
        If t Is GetType(Double) Then Return Make(&H6D, 8)
        If t Is GetType(Single) Then Return Make(&H6D, 4)
        If t Is GetType(DateTime) Then Return Make(&H6F, 8)
        If t Is GetType(Guid) Then Return Make(&H24, 16)
        If t Is GetType(Byte()) Then Return Make(&HA5, 8000)
        Return Make(&HE7, 8000)
    End Function
End Class

''' <summary>Packets in and out, and the token writer of one answer.</summary>
Public Class Tds
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS
    Public Const PacketSize As Integer = 4096

    Private ReadOnly _stream As NetworkStream
    Public Out As New MemoryStream()
    Public LastStatus As Byte

    Public Sub New(stream As NetworkStream)
        _stream = stream
    End Sub

    ''' <summary>Reads one message (all packets up to end-of-message); Nothing when the client closed.</summary>
    Public Function ReadMessage(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Do
            Dim hdr = ReadExact(8)
            If hdr Is Nothing Then Return Nothing
            type = hdr(0)
            Dim status = hdr(1)
            If body.Length = 0 Then LastStatus = status
            Dim len = hdr(2) * 256 + hdr(3)
            Dim data = ReadExact(len - 8)
            If data Is Nothing Then Return Nothing
            body.Write(data, 0, data.Length)
            If (status And 1) <> 0 Then Exit Do
        Loop
        Return body.ToArray()
    End Function

    Private Function ReadExact(n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim r = _stream.Read(buf, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return buf
    End Function

    ''' <summary>Sends what was written to Out as one message of the given type, in packets.</summary>
    Public Sub Flush(Optional type As Byte = 4)
        Dim data = Out.ToArray()
        Out = New MemoryStream()
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos)
            Dim last = (pos + n >= data.Length)
            ' The SPID and window bytes are always zero here. SQL Server puts the session's SPID
            ' into the header of each packet it sends.
            Dim hdr As Byte() = {type, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}
            _stream.Write(hdr, 0, 8)
            _stream.Write(data, pos, n)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        _stream.Flush()
    End Sub

    ' ---- primitive writers ----
    Public Sub B(v As Integer)
        Out.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Out.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub
    Public Sub I64(v As Long)
        Out.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Public Sub Bytes(b() As Byte)
        Out.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarchar(s As String)
        s = If(s, "")
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarchar(s As String)
        s = If(s, "")
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' ---- tokens ----
    Public Sub EnvChange(kind As Integer, newValue As String, oldValue As String)
        Dim body As New MemoryStream()
        Dim w = Sub(s As String)
                    body.WriteByte(CByte(s.Length))
                    Dim bb = Encoding.Unicode.GetBytes(s)
                    body.Write(bb, 0, bb.Length)
                End Sub
        body.WriteByte(CByte(kind)) : w(newValue) : w(oldValue)
        B(&HE3) : U16(CInt(body.Length)) : Bytes(body.ToArray())
    End Sub

    Public Sub EnvChangeBytes(kind As Integer, newValue As Byte(), oldValue As Byte())
        B(&HE3) : U16(3 + newValue.Length + oldValue.Length) : B(kind)
        B(newValue.Length) : Bytes(newValue) : B(oldValue.Length) : Bytes(oldValue)
    End Sub

    Public Sub LoginAck()
        Dim prog = "Microsoft SQL Server"
        B(&HAD) : U16(1 + 4 + 1 + prog.Length * 2 + 4)
        B(1) : Bytes(New Byte() {&H74, 0, 0, 4}) : BVarchar(prog) : Bytes(New Byte() {11, 0, 7, &HD0})
    End Sub

    Public Sub ErrorToken(number As Integer, cls As Integer, message As String, Optional state As Integer = 1, Optional proc As String = "", Optional token As Integer = &HAA)
        Const server As String = "TDSSTANDIN"
        Dim len = 4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + If(proc, "").Length * 2 + 4
        ' The server name is a fixed string and the line number is always 1. SQL Server sends its
        ' own name and the line on which the error arose.
        B(token) : U16(len) : I32(number) : B(state) : B(cls) : UsVarchar(message) : BVarchar(server) : BVarchar(proc) : I32(1)
    End Sub

    Public Const DONE_MORE As Integer = 1, DONE_ERROR As Integer = 2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Public Sub ReturnStatus(v As Integer)
        B(&H79) : I32(v)
    End Sub

    Public Sub ReturnValue(ordinal As Integer, name As String, ti As TypeInfo, value As Object)
        B(&HAC) : U16(ordinal) : BVarchar(name) : B(1) : I32(0) : U16(1)
        TypeInfoOut(ti) : ValueOut(ti, value)
    End Sub

    Public Sub ColMetadata(names As IList(Of String), types As IList(Of TypeInfo))
        B(&H81) : U16(names.Count)
        For i = 0 To names.Count - 1
            I32(0) : U16(&H9)   ' nullable, updatable-unknown
            TypeInfoOut(types(i)) : BVarchar(names(i))
        Next
    End Sub

    Public Sub Row(types As IList(Of TypeInfo), values As Object())
        B(&HD1)
        For i = 0 To types.Count - 1
            ValueOut(types(i), values(i))
        Next
    End Sub

    Public Sub TypeInfoOut(ti As TypeInfo)
        B(ti.Code)
        Select Case ti.Code
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                B(ti.MaxLen)
            Case &H6A, &H6C
                B(ti.MaxLen) : B(ti.Precision) : B(ti.Scale)
            Case &HE7, &HEF, &HA7, &HAF
                U16(ti.MaxLen) : Bytes(ti.Collation)
            Case &HA5, &HAD
                U16(ti.MaxLen)
            Case &H63, &H23
                I32(ti.MaxLen) : Bytes(ti.Collation)
            Case &H22
                I32(ti.MaxLen)
        End Select
    End Sub

    ''' <summary>Writes a value in the format of its TDS type (Nothing/DBNull as the type's NULL).</summary>
    Public Sub ValueOut(ti As TypeInfo, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case ti.Code
            Case &H26
                If isNull Then B(0) : Return
                B(ti.MaxLen)
                Dim n = Convert.ToInt64(v)
                Select Case ti.MaxLen
                    Case 1 : B(CInt(n))
                    Case 2 : U16(CInt(n))
                    Case 4 : I32(CInt(n))
                    Case Else : I64(n)
                End Select
            Case &H68
                If isNull Then B(0) : Return
                B(1) : B(If(ToBool(v), 1, 0))
            Case &H6D
                If isNull Then B(0) : Return
                If ti.MaxLen = 4 Then B(4) : Bytes(BitConverter.GetBytes(CSng(v))) Else B(8) : Bytes(BitConverter.GetBytes(CDbl(v)))
            Case &H6E
                If isNull Then B(0) : Return
                Dim m = CLng(Decimal.Round(CDec(v), 4) * 10000D)
                If ti.MaxLen = 4 Then B(4) : I32(CInt(m)) Else B(8) : I32(CInt(m >> 32)) : I32(CInt(m And &HFFFFFFFFL))
            Case &H6F
                If isNull Then B(0) : Return
                Dim d = ToDate(v)
                If ti.MaxLen = 4 Then
                    B(4) : U16(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)) : U16(CInt(d.TimeOfDay.TotalMinutes))
                Else
                    B(8) : I32(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)) : I32(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                End If
            Case &H6A, &H6C
                If isNull Then B(0) : Return
                Dim dv = Convert.ToDecimal(v)
                Dim scaled = BigInteger.Abs(New BigInteger(Decimal.Truncate(dv * CDec(Math.Pow(10, Math.Min(ti.Scale, 28))))))
                Dim mag = scaled.ToByteArray()
                Dim size = If(ti.Precision <= 9, 4, If(ti.Precision <= 19, 8, If(ti.Precision <= 28, 12, 16)))
                B(size + 1) : B(If(dv < 0, 0, 1))
                For i = 0 To size - 1
                    B(If(i < mag.Length, mag(i), 0))
                Next
            Case &H24
                If isNull Then B(0) : Return
                B(16) : Bytes(ToGuid(v).ToByteArray())
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim data As Byte() = Nothing
                If Not isNull Then
                    If ti.Code = &HA5 OrElse ti.Code = &HAD Then
                        data = If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.UTF8.GetBytes(CStr(v)))
                    ElseIf ti.Code = &HE7 OrElse ti.Code = &HEF Then
                        data = Encoding.Unicode.GetBytes(ValueText(v))
                    Else
                        ' Single-byte text is encoded as code page 28591 whatever collation the
                        ' TypeInfo carries. SQL Server encodes such text in the code page of the
                        ' column's collation.
                        data = Encoding.GetEncoding(28591).GetBytes(ValueText(v))
                    End If
                End If
                If ti.IsPlp Then
                    If isNull Then I64(-1) : Return
                    I64(data.Length)
                    If data.Length > 0 Then I32(data.Length) : Bytes(data)
                    I32(0)
                Else
                    If isNull Then U16(&HFFFF) : Return
                    If data.Length > ti.MaxLen Then ReDim Preserve data(ti.MaxLen - 1)
                    U16(data.Length) : Bytes(data)
                End If
            Case &H63, &H23, &H22
                If isNull Then I32(-1) : Return
                Dim data = If(ti.Code = &H63, Encoding.Unicode.GetBytes(ValueText(v)), If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.GetEncoding(28591).GetBytes(ValueText(v))))
                I32(data.Length) : Bytes(data)
        End Select
    End Sub

    Public Shared Function ValueText(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff")
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Byte() Then Return BitConverter.ToString(DirectCast(v, Byte())).Replace("-", "")
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToBool(v As Object) As Boolean
        If TypeOf v Is Boolean Then Return CBool(v)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) OrElse s = "" Then Return False
            Return CDec(s) <> 0
        End If
        Return Convert.ToDecimal(v) <> 0
    End Function

    Public Shared Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        Return DateTime.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToGuid(v As Object) As Guid
        If TypeOf v Is Guid Then Return DirectCast(v, Guid)
        If TypeOf v Is Byte() Then Return New Guid(DirectCast(v, Byte()))
        Dim g As Guid
        If Guid.TryParse(CStr(v).Trim(), g) Then Return g
        Throw New SqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.")
    End Function
End Class

''' <summary>Reads the parts of a request message.</summary>
Public Class TdsReader
    Public Data As Byte()
    Public Pos As Integer

    Public Sub New(d As Byte())
        Data = d
    End Sub

    Public Function B() As Integer
        Pos += 1 : Return Data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return Data(Pos - 2) Or (CInt(Data(Pos - 1)) << 8)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8 : Return BitConverter.ToInt64(Data, Pos - 8)
    End Function
    Public Function Take(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(Data, Pos, r, 0, n) : Pos += n
        Return r
    End Function
    Public Function Ucs2(chars As Integer) As String
        Dim s = Encoding.Unicode.GetString(Data, Pos, chars * 2)
        Pos += chars * 2
        Return s
    End Function
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property

    ''' <summary>Skips ALL_HEADERS (TDS 7.2+) at the start of a batch or RPC message.</summary>
    Public Sub SkipAllHeaders()
        ' The headers are skipped without being read, so a transaction descriptor sent by the
        ' client has no effect here. SQL Server binds the request to the transaction that the
        ' descriptor names.
        If Data.Length >= 4 Then
            Dim total = BitConverter.ToInt32(Data, 0)
            If total >= 4 AndAlso total <= Data.Length Then Pos = total
        End If
    End Sub

    Public Function ReadTypeInfo() As TypeInfo
        Dim ti As New TypeInfo With {.Code = CByte(B())}
        Select Case ti.Code
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24, &H28
                If ti.Code <> &H28 Then ti.MaxLen = B()
            ' For codes 0x29 and 0x2B only the scale is read here, and ReadValue has no case for
            ' them, so such parameters fail there with error 8009. SQL Server accepts the time and
            ' datetimeoffset types that these codes denote.
            Case &H29, &H2A, &H2B
                ti.Scale = CByte(B())
            Case &H6A, &H6C
                ti.MaxLen = B() : ti.Precision = CByte(B()) : ti.Scale = CByte(B())
            Case &HE7, &HEF, &HA7, &HAF
                ti.MaxLen = U16() : ti.Collation = Take(5)
            Case &HA5, &HAD
                ti.MaxLen = U16()
            Case &H63, &H23
                ti.MaxLen = I32() : ti.Collation = Take(5)
            Case &H22
                ti.MaxLen = I32()
            Case &H30 : ti.MaxLen = 1
            Case &H32 : ti.MaxLen = 1
            Case &H34 : ti.MaxLen = 2
            Case &H38, &H3B, &H3A, &H7A : ti.MaxLen = 4
            Case &H7F, &H3E, &H3D, &H3C : ti.MaxLen = 8
            Case Else
                ' Any type code not listed above is refused here with error 8009. SQL Server
                ' itself accepts further parameter types, such as xml and sql_variant.
                Throw New SqlError(8009, "The stand-in does not carry parameters of TDS type 0x" & ti.Code.ToString("X2") & ".")
        End Select
        Return ti
    End Function

    ''' <summary>Reads a parameter value of the given type (DBNull for NULL).</summary>
    Public Function ReadValue(ti As TypeInfo) As Object
        Select Case ti.Code
            Case &H30 : Return CByte(B())
            Case &H32 : Return B() <> 0
            Case &H34 : Return CShort(U16() - If(Data(Pos - 1) >= 128, 65536, 0))
            Case &H38 : Return I32()
            Case &H7F : Return I64()
            Case &H3B : Pos += 4 : Return BitConverter.ToSingle(Data, Pos - 4)
            Case &H3E : Pos += 8 : Return BitConverter.ToDouble(Data, Pos - 8)
            Case &H3D : Return DateTime8()
            Case &H3C : Return Money8()
            Case &H26
                Dim n = B()
                Select Case n
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CByte(B())
                    Case 2 : Return BitConverter.ToInt16(Take(2), 0)
                    Case 4 : Return I32()
                    Case Else : Return I64()
                End Select
            Case &H68
                If B() = 0 Then Return DBNull.Value
                Return B() <> 0
            Case &H6D
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                If n = 4 Then Pos += 4 : Return CDbl(BitConverter.ToSingle(Data, Pos - 4))
                Pos += 8 : Return BitConverter.ToDouble(Data, Pos - 8)
            Case &H6E
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                If n = 4 Then Return I32() / 10000D
                Return Money8()
            Case &H6F
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                If n = 4 Then
                    Dim days = U16(), mins = U16()
                    Return New DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins)
                End If
                Return DateTime8()
            Case &H28
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Return New DateTime(1, 1, 1).AddDays(Date3())
            Case &H2A
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim tb = Take(n - 3)
                Dim ticks As Long = 0
                For i = tb.Length - 1 To 0 Step -1
                    ticks = ticks * 256 + tb(i)
                Next
                ticks = CLng(ticks * Math.Pow(10, 7 - ti.Scale))
                Return New DateTime(1, 1, 1).AddDays(Date3()).AddTicks(ticks)
            Case &H6A, &H6C
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Dim sign = B()
                Dim mag = Take(n - 1)
                Dim bi = New BigInteger(mag.Concat(New Byte() {0}).ToArray())
                Dim d = CDec(bi.ToString()) / CDec(Math.Pow(10, ti.Scale))
                Return If(sign = 0, -d, d)
            Case &H24
                Dim n = B()
                If n = 0 Then Return DBNull.Value
                Return New Guid(Take(16))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim raw As Byte()
                If ti.MaxLen = &HFFFF Then
                    Dim total = I64()
                    If total = -1 Then Return DBNull.Value
                    Dim ms As New MemoryStream()
                    Do
                        Dim chunk = I32()
                        If chunk = 0 Then Exit Do
                        ms.Write(Data, Pos, chunk) : Pos += chunk
                    Loop
                    raw = ms.ToArray()
                Else
                    Dim n = U16()
                    If n = &HFFFF Then Return DBNull.Value
                    raw = Take(n)
                End If
                If ti.Code = &HA5 OrElse ti.Code = &HAD Then Return raw
                If ti.Code = &HE7 OrElse ti.Code = &HEF Then Return Encoding.Unicode.GetString(raw)
                ' Single-byte text is decoded as code page 28591 whatever collation the parameter
                ' declared. SQL Server decodes it with the code page of that collation.
                Return Encoding.GetEncoding(28591).GetString(raw)
            Case &H63, &H23, &H22
                Dim n = I32()
                If n = -1 Then Return DBNull.Value
                Dim raw = Take(n)
                If ti.Code = &H63 Then Return Encoding.Unicode.GetString(raw)
                If ti.Code = &H23 Then Return Encoding.GetEncoding(28591).GetString(raw)
                Return raw
        End Select
        Throw New SqlError(8009, "Unsupported parameter type.")
    End Function

    Private Function Date3() As Integer
        Return B() Or (B() << 8) Or (B() << 16)
    End Function

    Private Function DateTime8() As DateTime
        Dim days = I32()
        Dim ticks = CUInt(I32() And &HFFFFFFFFL)
        Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks / 0.3))
    End Function

    Private Function Money8() As Decimal
        Dim hi = CLng(I32()), lo = CLng(I32()) And &HFFFFFFFFL
        Return ((hi << 32) Or lo) / 10000D
    End Function
End Class

''' <summary>An error to hand back as a SQL Server error token.</summary>
Public Class SqlError
    Inherits Exception
    Public Number As Integer
    Public Severity As Integer

    Public Sub New(number As Integer, message As String, Optional severity As Integer = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class
