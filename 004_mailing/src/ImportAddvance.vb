Imports System.Data.OleDb
Imports System.Threading
Imports System.Text.RegularExpressions

''' <summary>
''' Imports rows from one table of an OLE DB source as subscribers of one group. The caller sets the
''' connection, table, group and the rf* column names, then calls DoImport. An rf* property left
''' empty means that field is never read; only the e-mail column is required.
''' </summary>
Public Class ImportAddvance
    Private m_ReplaceExisting As Boolean
    Private m_CategoryId As Integer
    Private m_GroupId As Integer
    ''' <summary>
    ''' OLE DB connection string for the source. After the import, DoImport also parses its Data
    ''' Source value to find the file to delete.
    ''' </summary>
    Private m_strConnect As String
    Private m_TableName As String
    ''' <summary>
    ''' Each rf* field holds a source column name. The empty default tells DoImport to leave the
    ''' matching subscriber value unset.
    ''' </summary>
    Private m_rfFirstName As String = ""
    Private m_rfLastName As String = ""
    Private m_rfCompany As String = ""
    Private m_rfAddress As String = ""
    Private m_rfPostCode As String = ""
    Private m_rfCity As String = ""
    Private m_rfCountry As String = ""
    Private m_rfOtherInfo1 As String = ""
    Private m_rfOtherInfo2 As String = ""
    Private m_rfIsHtml As String = ""
    Private m_rfSex As String = ""
    Private m_rfEmailAddress As String = ""

    Public Property ReplaceExisting() As Boolean
        Get
            Return m_ReplaceExisting
        End Get
        Set(ByVal Value As Boolean)
            m_ReplaceExisting = Value
        End Set
    End Property

    Public Property CategoryId() As Integer
        Get
            Return m_CategoryId
        End Get
        Set(ByVal Value As Integer)
            m_CategoryId = Value
        End Set
    End Property

    Public Property GroupId() As Integer
        Get
            Return m_GroupId
        End Get
        Set(ByVal Value As Integer)
            m_GroupId = Value
        End Set
    End Property

    Public Property strConnect() As String
        Get
            Return m_strConnect
        End Get
        Set(ByVal Value As String)
            m_strConnect = Value
        End Set
    End Property

    Public Property TableName() As String
        Get
            Return m_TableName
        End Get
        Set(ByVal Value As String)
            m_TableName = Value
        End Set
    End Property

    Public Property rfFirstName() As String
        Get
            Return m_rfFirstName
        End Get
        Set(ByVal Value As String)
            m_rfFirstName = Value
        End Set
    End Property

    Public Property rfLastName() As String
        Get
            Return m_rfLastName
        End Get
        Set(ByVal Value As String)
            m_rfLastName = Value
        End Set
    End Property

    Public Property rfCompany() As String
        Get
            Return m_rfCompany
        End Get
        Set(ByVal Value As String)
            m_rfCompany = Value
        End Set
    End Property

    Public Property rfAddress() As String
        Get
            Return m_rfAddress
        End Get
        Set(ByVal Value As String)
            m_rfAddress = Value
        End Set
    End Property

    Public Property rfPostCode() As String
        Get
            Return m_rfPostCode
        End Get
        Set(ByVal Value As String)
            m_rfPostCode = Value
        End Set
    End Property
    Public Property rfCity() As String
        Get
            Return m_rfCity
        End Get
        Set(ByVal Value As String)
            m_rfCity = Value
        End Set
    End Property

    Public Property rfCountry() As String
        Get
            Return m_rfCountry
        End Get
        Set(ByVal Value As String)
            m_rfCountry = Value
        End Set
    End Property

    Public Property rfOtherInfo1() As String
        Get
            Return m_rfOtherInfo1
        End Get
        Set(ByVal Value As String)
            m_rfOtherInfo1 = Value
        End Set
    End Property

    Public Property rfOtherInfo2() As String
        Get
            Return m_rfOtherInfo2
        End Get
        Set(ByVal Value As String)
            m_rfOtherInfo2 = Value
        End Set
    End Property

    Public Property rfIsHtml() As String
        Get
            Return m_rfIsHtml
        End Get
        Set(ByVal Value As String)
            m_rfIsHtml = Value
        End Set
    End Property

    Public Property rfSex() As String
        Get
            Return m_rfSex
        End Get
        Set(ByVal Value As String)
            m_rfSex = Value
        End Set
    End Property

    Public Property rfEmailAddress() As String
        Get
            Return m_rfEmailAddress
        End Get
        Set(ByVal Value As String)
            m_rfEmailAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns at once, importing nothing, if the group is 0 or the connection string, table name
    ''' or e-mail column is empty. Each row becomes one Subscriber passed to Add. Errors for a row
    ''' are logged and the loop goes on to the next row. A column name the table lacks makes every
    ''' row fail the same way, because the mapping is fixed for the whole run.
    ''' </summary>
    Public Sub DoImport()
        If m_GroupId = 0 Or m_strConnect = "" Or m_TableName = "" Or m_rfEmailAddress = "" Then
            Exit Sub
        End If

        ' Declared outside the row loop. A field with no mapped column is never assigned, so it
        ' stays Nothing for every row, and bolIsHtml stays True when no HTML column is mapped.
        Dim strFirstName As String
        Dim strLastName As String
        Dim strCompany As String
        Dim strAddress As String
        Dim strCity As String
        Dim strPostCode As String
        Dim strCountry As String
        Dim strOtherInfo1 As String
        Dim strOtherInfo2 As String
        Dim strEmailAddress As String
        Dim bolIsHtml As Boolean = True
        Dim intSex As Integer
        ' QuoteTableName returns an empty string for names it rejects, such as ones with inner
        ' brackets.
        Dim strTable As String = QuoteTableName(m_TableName)
        If strTable = "" Then
            Exit Sub
        End If
        Dim conDb As New OleDb.OleDbConnection(m_strConnect)
        Dim cmdDb As OleDb.OleDbCommand
        Dim drDb As OleDbDataReader
        Dim sStrSql As String = "SELECT * FROM " & strTable
        cmdDb = New OleDbCommand(sStrSql, conDb)

        ' Errors opening the connection or running the query are not caught here, so they leave
        ' DoImport before any row is read.
        conDb.Open()
        drDb = cmdDb.ExecuteReader

        While drDb.Read()
            Try
                'Sometimes the field may be not correct, in this stiutation, just
                If m_rfFirstName <> "" Then
                    strFirstName = DeNull(drDb(m_rfFirstName))
                End If
                If m_rfLastName <> "" Then
                    strLastName = DeNull(drDb(m_rfLastName))
                End If
                If m_rfCompany <> "" Then
                    strCompany = DeNull(drDb(m_rfCompany))
                End If
                If m_rfAddress <> "" Then
                    strAddress = DeNull(drDb(m_rfAddress))
                End If
                If m_rfPostCode <> "" Then
                    strPostCode = DeNull(drDb(m_rfPostCode))
                End If
                If m_rfCity <> "" Then
                    strCity = DeNull(drDb(m_rfCity))
                End If
                If m_rfCountry <> "" Then
                    strCountry = DeNull(drDb(m_rfCountry))
                End If
                If m_rfOtherInfo1 <> "" Then
                    strOtherInfo1 = DeNull(drDb(m_rfOtherInfo1))
                End If
                If m_rfOtherInfo2 <> "" Then
                    strOtherInfo2 = DeNull(drDb(m_rfOtherInfo2))
                End If
                ' Read unconditionally because the guard at the top already required an e-mail
                ' column name.
                strEmailAddress = DeNull(drDb(m_rfEmailAddress))
                ' An empty or NULL cell means HTML. Only 'no', 'not' or 'false' in any case, or
                ' exactly '0', turn HTML off. So a boolean False or a number 0 gives False, while
                ' 'N' or 'false ' with a trailing space gives True.
                If m_rfIsHtml <> "" Then
                    If CType(DeNull(drDb(m_rfIsHtml)), String) = "" Then
                        bolIsHtml = True
                    Else
                        Dim fStrIsHtml As String = CType(DeNull(drDb(m_rfIsHtml)), String)
                        If fStrIsHtml.ToLower = "no" Or fStrIsHtml = "0" Or fStrIsHtml.ToLower = "not" Or fStrIsHtml.ToLower = "false" Then
                            bolIsHtml = False
                        Else
                            bolIsHtml = True
                        End If

                    End If

                End If

                ' Sex codes are 1 for text starting with 'm' in any case, 0 for text starting with
                ' 'f', and 2 otherwise, including an empty cell or an unmapped column. For
                ' example, 'Mr' gives 1, 'F' gives 0 and 'unknown' gives 2.
                If m_rfSex <> "" Then
                    If CType(DeNull(drDb(m_rfSex)), String) = "" Then
                        intSex = 2
                    Else
                        Dim fStrSex As String = CType(DeNull(drDb(m_rfSex)), String)
                        If fStrSex.ToLower = "male" Or fStrSex.ToLower.StartsWith("m") Then
                            intSex = 1
                        ElseIf fStrSex.ToLower = "female" Or fStrSex.ToLower.StartsWith("f") Then
                            intSex = 0
                        Else
                            intSex = 2
                        End If

                    End If
                Else
                    intSex = 2
                End If

                ' This separate Try lets a failure inside Add be logged for this row alone.
                Try

                    Dim objSubscriber As New Subscriber
                    objSubscriber.GroupId = GroupId
                    objSubscriber.FirstName = strFirstName
                    objSubscriber.LastName = strLastName
                    objSubscriber.Company = strCompany
                    objSubscriber.Address = strAddress
                    objSubscriber.PostCode = strPostCode
                    objSubscriber.City = strCity
                    objSubscriber.Country = strCountry
                    objSubscriber.OtherInfo1 = strOtherInfo1
                    objSubscriber.OtherInfo2 = strOtherInfo2
                    objSubscriber.EmailAddress = strEmailAddress
                    ' ReplaceExisting and CategoryId are the same for every row. What
                    ' ReplaceExisting does is decided inside Subscriber.Add.
                    objSubscriber.ReplaceExisting = m_ReplaceExisting
                    objSubscriber.CategoryId = m_CategoryId
                    objSubscriber.isHtml = bolIsHtml
                    objSubscriber.Sex = intSex
                    objSubscriber.Add()
                    objSubscriber = Nothing

                Catch ex As Exception
                    qqLog.AddLog(ex.Message)
                End Try

            Catch ex As Exception
                qqLog.AddLog(ex.Message)
            End Try
        End While

        ' The reader, command and connection are released first, so this method no longer holds
        ' the source open when the file deletion below is tried.
        drDb.Close()
        drDb = Nothing
        cmdDb.Dispose()
        cmdDb = Nothing
        conDb.Dispose()
        conDb = Nothing

        ' Waits 100 seconds (the argument is in milliseconds) before trying to delete the source
        ' file.
        System.Threading.Thread.Sleep(100000)
        ' Captures the Data Source value into group 'back', either the text inside double quotes
        ' or the text up to the next semicolon. 'Data Source=C:\qqimport\a.mdb;Mode=Read' yields
        ' 'C:\qqimport\a.mdb'. An unquoted value at the very end with no semicolon does not match,
        ' and then nothing is deleted.
        Dim strRegexPattern As String = "data\s*source\s*\=\s*(\""(?<back>.*?)\""|(?<back>.*?)\;)"

        Dim m As Match = Regex.Match(m_strConnect, strRegexPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        If m.Success Then
            Dim strData As String = m.Groups("back").Value.Trim
            If strData.ToLower.IndexOf("qqimport") <> -1 Then 'safe file
                Dim blOk As Boolean = True
                ' Tries the delete up to 11 times (0 To 10). Each failure is logged and followed
                ' by another 100-second wait, so a file that stays locked holds the caller for
                ' about 18 minutes.
                For i As Integer = 0 To 10
                    blOk = True
                    Try
                        System.IO.File.Delete(strData)
                    Catch ex As Exception
                        blOk = False
                        qqLog.AddLog("delete file failed: " & ex.Message)

                    End Try
                    If blOk Then Exit For
                    System.Threading.Thread.Sleep(100000)
                Next
                ' Takes the folder part before the last backslash, such as 'C:\qqimport' from
                ' 'C:\qqimport\a.mdb'. The folder is removed only if its path also contains
                ' 'qqimport'.
                Dim strpath As String = strData.Substring(0, strData.LastIndexOf("\"))
                If strpath.ToLower.IndexOf("qqimport") <> -1 Then 'safe file
                    Try
                        ' Without the recursive flag this removes only an empty folder. Anything
                        ' left inside makes it throw, and the error is logged.
                        System.IO.Directory.Delete(strpath)
                    Catch ex As Exception
                        qqLog.AddLog("delete file failed: " & ex.Message)
                    End Try
                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' Strips one pair of enclosing brackets, then returns an empty string for an empty name or any
    ''' remaining bracket; otherwise it wraps the name in brackets. 'Sheet1$' gives '[Sheet1$]' and
    ''' '[Orders]' stays '[Orders]', while '[]', '[a' and 'a]b' all give an empty string.
    ''' </summary>
    Private Function QuoteTableName(ByVal fName As String) As String
        Dim strName As String = fName
        If strName.Length >= 2 AndAlso strName.StartsWith("[") AndAlso strName.EndsWith("]") Then
            strName = strName.Substring(1, strName.Length - 2)
        End If
        If strName = "" OrElse strName.IndexOf("[") <> -1 OrElse strName.IndexOf("]") <> -1 Then
            Return ""
        End If
        Return "[" & strName & "]"
    End Function


End Class
