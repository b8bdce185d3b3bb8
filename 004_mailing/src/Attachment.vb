' Stores one mail attachment as either Base64 text or uuencoded text, and writes it to disk.
' SaveAs picks the path. Uuencoded content goes through the stream overload of Decode, which takes
' the file name from the begin line, decodes each data line with UUDecode and stops at end. Base64
' content is decoded in one step. Both paths resolve the output file through GetPathInFolder,
' which throws for any name that resolves outside the target folder.
Imports System.Text
Imports System.IO
Imports System.Web
Public Class Attachment

    Private m_Filestring As String
    Private m_FileName As String
    Private m_IsUUencode As Boolean
    Private m_UUString As String
    ''' <summary>
    ''' Buffer size in characters for the reader and writer in Decode; SaveAs replaces it with the
    ''' uuencoded text's length before decoding.
    ''' </summary>
    Private BufferSize As Integer


    Public Property FileString() As String
        Get
            Return m_Filestring
        End Get
        Set(ByVal Value As String)
            m_Filestring = Value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            m_FileName = Value
        End Set
    End Property

    Public Property IsUUencode() As Boolean
        Get
            Return m_IsUUencode
        End Get
        Set(ByVal Value As Boolean)
            m_IsUUencode = Value
        End Set
    End Property
    Public Property UUString() As String
        Get
            Return m_UUString
        End Get
        Set(ByVal Value As String)
            m_UUString = Value
        End Set
    End Property

    Public Sub New()
        m_IsUUencode = False
        m_Filestring = ""
        m_FileName = ""
        m_UUString = ""
        BufferSize = 1048567

    End Sub

    Public Sub SaveAs(ByVal strPath As String)

        Dim bBuffer() As Byte
        Dim sFileName As String

        ' The uuencoded branch runs only when the flag is set and UUString has content; otherwise
        ' FileString is taken as Base64, even when the flag is set.
        If m_IsUUencode = True And m_UUString <> "" Then
            Dim s As String
            Dim buffer As Byte()
            Dim ms As System.IO.Stream


            s = m_UUString

            BufferSize = s.Length
            buffer = Encoding.ASCII.GetBytes(s.ToCharArray())
            ms = New MemoryStream(buffer)

            Decode(ms, strPath)
        Else
            ' Throws FormatException when FileString is not valid Base64; an empty FileString
            ' gives an empty file.
            bBuffer = Convert.FromBase64String(m_Filestring)

            '文件名称
            If m_FileName = "" Then
                ' The default name is stored back in FileName, so it stays visible after the call.
                m_FileName = "test.doc"
            End If
            sFileName = GetPathInFolder(strPath, m_FileName)

            ' FileMode.Create replaces any existing file of the same name.
            Dim objStream As FileStream = New FileStream(sFileName, FileMode.Create, FileAccess.Write)
            objStream.Write(bBuffer, 0, bBuffer.Length)
            If (Not (objStream Is Nothing)) Then
                objStream.Close()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns the full path of name inside baseFolder, or throws ArgumentException. GetFullPath
    ''' resolves .. segments, and a rooted name replaces the base in Path.Combine. So with base
    ''' C:\out, the name a.txt gives C:\out\a.txt and passes, while ..\a.txt gives C:\a.txt and
    ''' fails.
    ''' </summary>
    Private Function GetPathInFolder(ByVal baseFolder As String, ByVal name As String) As String
        Dim baseFull As String
        If baseFolder = "" Then
            baseFull = Directory.GetCurrentDirectory()
        Else
            baseFull = Path.GetFullPath(baseFolder)
        End If
        ' The trailing separator stops the prefix test from accepting a sibling folder such as
        ' C:\outside for base C:\out.
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseFull = baseFull & Path.DirectorySeparatorChar
        End If

        Dim fullName As String = Path.GetFullPath(Path.Combine(baseFull, name))
        ' A result no longer than the base is the folder itself, as with an empty name; the prefix
        ' comparison ignores case.
        If fullName.Length <= baseFull.Length OrElse String.Compare(fullName, 0, baseFull, 0, baseFull.Length, True) <> 0 Then
            Throw New ArgumentException("Invalid attachment file name: " & name)
        End If

        Return fullName
    End Function

    ''' <summary>
    ''' Turns each group of four characters into three bytes, each returned as one Char, and stops
    ''' at numBytes. Each character minus 32 is a 6-bit value, and a backtick (96) counts as space,
    ''' that is zero. Chars.Length must be a multiple of 4, because each pass reads j to j+3.
    ''' Example: !!!! gives the values 1,1,1,1 and the bytes 4, 16, 65.
    ''' </summary>
    Private Function UUDecode(ByVal Chars() As Char, ByVal numBytes As Integer) As String
        Dim numChars As Integer
        Dim j As Integer
        Dim baChars() As Byte
        Dim baBytes() As Byte
        Dim builder As New System.Text.StringBuilder

        baChars = New Byte(3) {}
        baBytes = New Byte(2) {}
       
        numChars = 0
        For j = 0 To Chars.Length - 1 Step 4
            baChars(0) = CType(Asc(Chars(j)), Byte)
            baChars(1) = CType(Asc(Chars(j + 1)), Byte)
            baChars(2) = CType(Asc(Chars(j + 2)), Byte)
            baChars(3) = CType(Asc(Chars(j + 3)), Byte)

            If baChars(0) = 96 Then baChars(0) = 32
            If baChars(1) = 96 Then baChars(1) = 32
            If baChars(2) = 96 Then baChars(2) = 32
            If baChars(3) = 96 Then baChars(3) = 32

            baBytes(0) = CType((baChars(0) - 32) * 4 + (baChars(1) - 32) \ 16, Byte)
            ' Mod 16 and Mod 4 are applied without subtracting 32 first; 32 is a multiple of both,
            ' so the result is the same.
            baBytes(1) = CType((baChars(1) Mod 16) * 16 + (baChars(2) - 32) \ 4, Byte)
            baBytes(2) = CType((baChars(2) Mod 4) * 64 + (baChars(3) - 32), Byte)

            ' The last group is cut to the bytes still owed. With numBytes 4, the second group
            ' appends one byte, and later groups append none because the loop bound goes negative.
            If builder.Length + 3 > numBytes Then
                For i As Integer = 0 To numBytes - builder.Length - 1
                    builder.Append(Chr(baBytes(i)))
                Next
            Else
                builder.Append(Chr(baBytes(0)))
                builder.Append(Chr(baBytes(1)))
                builder.Append(Chr(baBytes(2)))
            End If
        Next j

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Converts the characters to bytes with the system default code page and returns what the
    ''' stream overload returns.
    ''' </summary>
    Public Function Decode(ByVal CharsToDecode() As Char, ByVal OutputPath As String) As String
        Dim membuff As New MemoryStream(System.Text.Encoding.Default.GetBytes(CharsToDecode))
        Dim retval As String = Decode(membuff, OutputPath)
        membuff.Close()

        Return retval
    End Function

    ''' <summary>
    ''' Decodes until a line "end". The output name is the text after the second space of the
    ''' "begin" line, e.g. "begin 644 a.txt" gives a.txt. Lines before the "begin" line are skipped.
    ''' </summary>
    Public Function Decode(ByVal StreamToDecode As System.IO.Stream, ByVal OutputPath As String) As String
        ' The reader uses a byte-order mark when one is present, and the system default code page
        ' otherwise.
        Dim reader As New StreamReader(StreamToDecode, System.Text.Encoding.Default, True, BufferSize)
        Dim outputfilename As String = ""
        Dim line As String = reader.ReadLine
        Dim writer As StreamWriter

        Do While Not line Is Nothing
            If line.StartsWith("begin ") Then
                Dim idx As Integer = line.IndexOf(" ")
                ' Without a second space IndexOf returns -1, so the whole begin line becomes the
                ' file name.
                idx = line.IndexOf(" ", idx + 1)

                outputfilename = GetPathInFolder(OutputPath, line.Substring(idx + 1).Trim)
                writer = New StreamWriter(New FileStream(outputfilename, FileMode.Create, FileAccess.Write), System.Text.Encoding.Default, BufferSize)
                ' FileName keeps the name as written on the begin line; outputfilename holds the
                ' resolved full path.
                m_FileName = line.Substring(idx + 1).Trim
            ElseIf Not IsNothing(writer) Then
                If line = "end" Then
                    Exit Do
                Else
                    ' The first character holds the line's byte count as its code minus 32, so M
                    ' (77) means 45 bytes; a backtick marks a line with no data, which is skipped.
                    Dim nlen As Integer = Asc(line.Substring(0, 1))
                    If nlen <> 96 Then
                        writer.Write(UUDecode(line.Substring(1, line.Length - 1).ToCharArray(), nlen - 32))
                    End If

                End If
            End If

            line = reader.ReadLine
        Loop

        ' With no "begin" line there is no writer and nothing is written.
        If Not IsNothing(writer) Then writer.Close()

        ' The full path of the written file, or an empty string when no begin line was found.
        Return outputfilename
    End Function

    ''' <summary>
    ''' Opens the file for reading, decodes it through the stream overload, then closes it.
    ''' </summary>
    Public Function Decode(ByVal FilenameToDecode As String, ByVal OutputPath As String) As String
        Dim sin As New FileStream(FilenameToDecode, FileMode.Open, FileAccess.Read)
        Dim sOut As String = Decode(sin, OutputPath)
        sin.Close()

        Return sOut
    End Function

End Class
