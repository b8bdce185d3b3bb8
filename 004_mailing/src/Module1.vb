Option Explicit On 

Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Net
Imports System.Web
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.ApplicationBlocks.Data


''' <summary>
''' Shared helpers: a registry-based SQL Server connection string and single-value query helpers
''' built on it, integer id encryption for URLs, permission and list-position lookups, and
''' validation of e-mail, URL and charset text.
''' </summary>
Module Module1

    Public CookieDomain As String = System.Configuration.ConfigurationSettings.AppSettings("CookieDomain")
    ''' <summary>
    ''' Set once from the registry when the module is first used. The query helpers and list-index
    ''' functions all connect with it.
    ''' </summary>
    Public strConnect As String = GetConValue()

    ''' <summary>
    ''' The default 'x' marks a missing value and becomes an empty string, so a stored value of
    ''' exactly 'x' is treated as missing too.
    ''' </summary>
    Private Function GetConValue() As String
        Dim regKey As RegistryKey
        regKey = Registry.LocalMachine.OpenSubKey("Software\RenbemexMail", False)
        Dim strCon As String = regKey.GetValue("strCon", "x")
        If strCon = "x" Then strCon = ""
        Return strCon
    End Function

    Private Function ConvertStringToByteArray(ByVal s As String) As Byte()
        ' Convert the string into a byte array.
        Return New UnicodeEncoding().GetBytes(s)
    End Function

    ''' <summary>
    ''' Hashes the UTF-16 little-endian bytes of the input with MD5. The 16-byte digest is formatted
    ''' as upper-case hex pairs joined by hyphens, 47 characters in all (32 digits plus 15 hyphens).
    ''' </summary>
    Public Function ToHashCode(ByVal strInput As String) As String
        Dim result As Byte()
        Dim Hashcode As String
        result = ConvertStringToByteArray(strInput)
        Dim hash As HashAlgorithm = CryptoConfig.CreateFromName("MD5")
        result = hash.ComputeHash(result)
        Hashcode = BitConverter.ToString(result)

        Return Hashcode

    End Function

    ''' <summary>
    ''' Compares the supplied hash with ToHashCode of three fixed prefixes, each joined to this
    ''' machine's Windows ProductId. It returns 1, 2 or 3 for the matching prefix and 0 for none.
    ''' The comparison is exact and case-sensitive, and a hash made with a different ProductId
    ''' returns 0.
    ''' </summary>
    Public Function GetVersion(ByVal fHashCode As String) As Integer
        Dim strHashCode1, strHashCode2, strHashCode3 As String
        GetVersion = 0
        strHashCode1 = ToHashCode("QQ1" & GetWindowsKey())
        strHashCode2 = ToHashCode("QQ2" & GetWindowsKey())
        strHashCode3 = ToHashCode("QQ3" & GetWindowsKey())


        If fHashCode = strHashCode1 Then
            GetVersion = 1
        ElseIf fHashCode = strHashCode2 Then
            GetVersion = 2
        ElseIf fHashCode = strHashCode3 Then
            GetVersion = 3
        End If


    End Function

    Public Function GetWindowsKey() As String
        Dim regKey As RegistryKey
        regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion", False)
        Dim strProductId As String = regKey.GetValue("ProductId", "x")
        If strProductId = "x" Then strProductId = ""
        Return strProductId

    End Function

    ''' <summary>
    ''' True when vwUserAction has at least one row for the user and action pair. Query errors from
    ''' GetOneInt propagate to the caller.
    ''' </summary>
    Public Function isAllowed(ByVal fUserId As Integer, ByVal fActionId As Integer) As Boolean
        isAllowed = False

        If IsNumeric(fUserId) And IsNumeric(fActionId) Then
            Dim strSQL As String
            strSQL = "SELECT Count(UserId) FROM vwUserAction WHERE UserId=" & fUserId & " and ActionId = " & fActionId
            Dim fcount As Integer = GetOneInt(strSQL)
            If fcount = 0 Then
                isAllowed = False
            Else
                isAllowed = True
            End If

        Else
            isAllowed = False
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Returns group 'sReturn' from the first case-insensitive match, or an empty string if nothing
    ''' matches or the pattern lacks that group. Pattern 'id=(?&lt;sReturn&gt;\d+)' on 'page?ID=42'
    ''' gives '42'.
    ''' </summary>
    Public Function RegexGetvalue(ByVal fstrInput As String, ByVal fstrPattern As String) As String
        RegexGetvalue = ""
        Dim m As Match
        m = Regex.Match(fstrInput, fstrPattern, RegexOptions.IgnoreCase)
        If m.Success Then
            RegexGetvalue = m.Groups.Item("sReturn").Value.ToString
        End If
    End Function

    ''' <summary>
    ''' Encrypts the decimal text of the number with qqCrypt, then URL-encodes the result for use in
    ''' a query string. Text that is still URL-encoded goes back through DecryptUrl.
    ''' </summary>
    Public Function Encrypt(ByVal IntInput As Integer) As String
        Dim strEncryptingStr As String = CStr(IntInput)
        Dim qqc As New qqCrypt
        Dim strEncrypted As String = qqc.EncryptString(strEncryptingStr)
        'url object only accept "+.+" in querystring. "-" or "_" is not accpeted,otherwise "-"or"_" will be ignored.
        strEncrypted = HttpUtility.UrlEncode(strEncrypted)
        Return strEncrypted
    End Function

    'for some case, don't compose querystring,for such case, don't use urlencoding in encrypt, for decrypt, alway use decrypt function, 
    Public Function EncryptNormal(ByVal IntInput As Integer) As String
        Dim strEncryptingStr As String = CStr(IntInput)
        Dim qqc As New qqCrypt
        Dim strEncrypted As String = qqc.EncryptString(strEncryptingStr)
        Return strEncrypted
    End Function

    ''' <summary>
    ''' Returns 0 for empty or non-numeric plaintext, so a bad token cannot be told apart from an
    ''' encrypted 0. CInt rounds '1.5' to 2 and throws OverflowException for '3000000000'.
    ''' </summary>
    Public Function Decrypt(ByVal EncryptedStr As String) As Integer

        Dim qqc As New qqCrypt
        Dim strdecrpted As String = qqc.DecryptString(EncryptedStr)
        If strdecrpted = "" Or strdecrpted.Length = 0 Or Not IsNumeric(strdecrpted) Then
            Return 0
        End If
        Return CInt(strdecrpted)
    End Function

    ''' <summary>
    ''' URL-decodes first, turning '+' into a space and %xx escapes into characters, then applies
    ''' the same rules as Decrypt.
    ''' </summary>
    Public Function DecryptUrl(ByVal EncryptedStr As String) As Integer
        Dim strUrlEncrypted As String = HttpUtility.UrlDecode(EncryptedStr)
        Dim qqc As New qqCrypt
        Dim strdecrpted As String = qqc.DecryptString(strUrlEncrypted)
        If strdecrpted = "" Or strdecrpted.Length = 0 Or Not IsNumeric(strdecrpted) Then
            Return 0
        End If
        Return CInt(strdecrpted)
    End Function

    ''' <summary>
    ''' Doubling single quotes keeps the GUID inside one SQL string literal. ExecuteScalar yields
    ''' Nothing when no group matches, and Nothing converts to Integer 0, so an unknown GUID returns
    ''' 0.
    ''' </summary>
    Public Function GetGroupId(ByVal strGUID As String) As Integer
        Dim strSQL As String
        strSQL = "SELECT GroupId FROM tblGroup WHERE GroupGUID=" & "'" & Replace(strGUID, "'", "''") & "'"
        Return GetOneInt(strSQL)
    End Function

    Public Function GetCamId(ByVal strGUID As String) As Integer
        Dim strSQL As String
        strSQL = "SELECT CamId FROM tblCampaign WHERE CamGUID=" & "'" & Replace(strGUID, "'", "''") & "'"
        Return GetOneInt(strSQL)
    End Function

    'RoledIndex= 0 root
    Public Function RoleIndex(ByVal fRoleId As Integer) As Integer
        Dim strSQL As String
        strSQL = "Exec Proc_GetRoleIndex @RoleId=" & fRoleId
        Return GetOneInt(strSQL)

    End Function

    ''' <summary>
    ''' Opens a new connection per call and returns the first column of the first row. No row gives
    ''' 0, and a NULL value makes the conversion throw. Errors are rethrown after Finally closes an
    ''' open connection.
    ''' </summary>
    Public Function GetOneInt(ByVal fStrSql As String) As Integer
        Dim conDb As New SqlConnection(strConnect)
        Dim cmdDb As New SqlCommand(fStrSql, conDb)
        Try
            conDb.Open()
            Return CType(cmdDb.ExecuteScalar(), Integer)
        Catch ex As Exception
            Throw
        Finally
            If conDb.State = ConnectionState.Open Then
                conDb.Close()
                conDb = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Unlike GetOneInt, errors are swallowed and the default Decimal 0 is returned, so a failed
    ''' query and a real zero look alike.
    ''' </summary>
    Public Function GetOneDec(ByVal fStrSql As String) As Decimal
        Dim conDb As New SqlConnection(strConnect)
        Dim cmdDb As New SqlCommand(fStrSql, conDb)
        Try
            conDb.Open()
            Return CType(cmdDb.ExecuteScalar(), Decimal)
        Catch ex As Exception
            'return nothing if error
        Finally
            If conDb.State = ConnectionState.Open Then
                conDb.Close()
                conDb = Nothing
            End If
        End Try
    End Function

    Public Function GetOneString(ByVal fStrSql As String) As String

        Dim conDb As New SqlConnection(strConnect)
        Dim cmdDb As New SqlCommand(fStrSql, conDb)

        Try
            conDb.Open()
            Return CType(cmdDb.ExecuteScalar(), String)
        Catch ex As Exception
            Throw
        Finally
            If conDb.State = ConnectionState.Open Then
                conDb.Close()
                conDb = Nothing
            End If

        End Try
    End Function

    Public Function IsValidEmail(ByVal strIn As String) As Boolean

        If strIn = "" Then Return False
        ' Return true if strIn is in valid e-mail format.
        Return Regex.IsMatch(strIn, _
               "^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$")

    End Function

    Public Sub ExecuteSql(ByVal sStrSql As String)

        Dim sCon As String = strConnect
        Dim objConn As New SqlConnection(sCon)
        Dim objCmd As New SqlCommand(sStrSql, objConn)
        Try
            objConn.Open()
            objCmd.ExecuteNonQuery()
            objCmd.Dispose()
            objConn.Close()
            objConn.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
        
    End Sub

    ''' <summary>
    ''' Maps DBNull to Nothing and returns other values unchanged. DoImport relies on this so that a
    ''' NULL cell compares equal to an empty string.
    ''' </summary>
    Public Function DeNull(ByVal ThisValue As Object) As Object
        ' NAME: DeNull
        ' DESC: Traps for the DBNull Value, returns "empty" instead
        DeNull = IIf(ThisValue Is DBNull.Value, Nothing, ThisValue)
    End Function

    Public Function DeNullString(ByVal ThisValue As Object) As String
        DeNullString = CType(IIf(ThisValue Is DBNull.Value, "", ThisValue), String)
    End Function

    ''' <summary>
    ''' Checks a URL by actually requesting it, so the call blocks for the network round trip. Any
    ''' exception, such as a malformed address, a failed name lookup or an HTTP error status, gives
    ''' False.
    ''' </summary>
    Public Function IsValideUrl(ByVal strUrl As String) As Boolean
        Dim blResult As Boolean = True
        Try
            Dim request As WebRequest = WebRequest.Create(strUrl)
            Dim response As WebResponse = request.GetResponse()
            response.Close()
        Catch ex As Exception
            blResult = False
        End Try
        Return blResult
    End Function

    Public Function IsRightUrlFormat(ByVal strUrl As String) As Boolean
        Dim blResult As Boolean = True
        If strUrl.ToUpper().IndexOf("#") <> -1 Or strUrl.ToLower.IndexOf("mailto") <> -1 Or strUrl.ToLower.IndexOf("javascript") <> -1 Then
            blResult = True
            Return blResult
        End If
        If strUrl.ToLower().IndexOf("http://") = -1 And strUrl.ToLower().IndexOf("https://") = -1 Then
            blResult = False
        End If
        Return blResult
    End Function

    ''' <summary>
    ''' Counts exact closing body tags in any case, so '&lt;/body &gt;' with a space is not counted.
    ''' The same rule applies to hasDoubleHtmlTag.
    ''' </summary>
    Public Function hasDoubleBodyTag(ByVal strHtmlInput As String) As Boolean
        'Return false if just one body tag exists
        Dim strPattern As String = "\<\/body\>"
        Dim RegMc As MatchCollection = Regex.Matches(strHtmlInput, strPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim nCount As Integer = RegMc.Count()
        If nCount > 1 Then Return True
        Return False

    End Function

    Public Function hasDoubleHtmlTag(ByVal strHtmlInput As String) As Boolean
        'Return false if just one html tag exists
        Dim strPattern As String = "\<\/html\>"
        Dim RegMc As MatchCollection = Regex.Matches(strHtmlInput, strPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim nCount As Integer = RegMc.Count()
        If nCount > 1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns the zero-based position of fGroupId among undeleted groups ordered by name. Without
    ''' the ViewUserGroup permission, only the user's own groups are listed. A group not found also
    ''' returns 0, the same as the first entry.
    ''' </summary>
    Public Function GetListIndex(ByVal fUserId As Integer, ByVal fGroupId As Integer) As Integer
        'for example, if groupid is 70, and the index is 5, that's mean the 70 is the 6th list in options.

        Dim bolAll As Boolean = False
        Dim drGroup As SqlDataReader
        Dim iReturn As Integer
        Dim sStrSql As String
        Dim DbGroupId As Integer
        Dim start As Integer = 0
        iReturn = 0

        sStrSql = "SELECT GroupId, GroupName FROM tblGroup WHERE isDel=0 "
        If Not isAllowed(fUserId, Action.ViewUserGroup) Then
            sStrSql = sStrSql & " AND OwnerId = '" & fUserId & "' "
        End If
        sStrSql = sStrSql & " Order By GroupName"

        drGroup = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sStrSql)
        Do While drGroup.Read()
            DbGroupId = CType(drGroup.Item("GroupId"), Integer)

            If fGroupId = DbGroupId Then
                iReturn = start
                Exit Do
            End If
            start = start + 1
        Loop
        drGroup.Close()
        Return iReturn

    End Function

    ''' <summary>
    ''' The same search over campaigns, newest first. GUIDs are compared in Guid.ToString form
    ''' (lower-case, hyphens, no braces), so an upper-case or braced fCamGuid never matches and 0 is
    ''' returned.
    ''' </summary>
    Public Function GetCampaignIndex(ByVal fUserId As Integer, ByVal fCamGuid As String) As Integer
        'for example, if groupid is 70, and the index is 5, that's mean the 70 is the 6th list in options.

        Dim bolAll As Boolean = False
        Dim drCampaign As SqlDataReader
        Dim iReturn As Integer
        Dim sStrSql As String
        Dim DbCampaignGuid As Guid
        Dim start As Integer = 0
        iReturn = 0

        sStrSql = "SELECT CamName, CamGuid FROM tblCampaign "
        If Not isAllowed(fUserId, Action.ViewUserGroup) Then
            sStrSql = sStrSql & " WHERE OwnerId = '" & fUserId & "' "
        End If
        sStrSql = sStrSql & " Order By DateAdd desc"

        drCampaign = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sStrSql)
        Do While drCampaign.Read()
            DbCampaignGuid = DeNull(drCampaign.Item("CamGuid"))

            If fCamGuid = DbCampaignGuid.ToString() Then
                iReturn = start
                Exit Do
            End If
            start = start + 1
        Loop
        If Not drCampaign.IsClosed Then drCampaign.Close()
        Return iReturn

    End Function

    ''' <summary>
    ''' Accepts numeric text whose CInt-rounded value is at least 1. '5' and '0.6' pass, while '0',
    ''' '-3', 'abc' and an empty string fail.
    ''' </summary>
    Public Function IsRightCategory(ByVal fStrCategory As String) As Boolean

        If fStrCategory = "" Then
            Return False
        End If

        If Not IsNumeric(fStrCategory) Then
            Return False
        End If

        Dim fCategoryId As Integer
        fCategoryId = CInt(fStrCategory)
        If fCategoryId < 1 Then
            'corresponding to proc_CategoryInsert @StrParentCategory
            Return False
        End If
        IsRightCategory = True
    End Function

    ''' <summary>
    ''' Keeps the first 16 characters of a new GUID's text, which are 14 hex digits and two hyphens.
    ''' </summary>
    Public Function NewUnique() As String
        Dim fGuid As Guid
        fGuid = Guid.NewGuid()
        Dim fStrGuid As String = Left(fGuid.ToString, 16)
        Return fStrGuid
    End Function

    ''' <summary>
    ''' When the name is taken, a counter is prefixed. With 'report.txt' and '1report.txt' both
    ''' present, the path for '2report.txt' is returned. If all 9999 prefixed names exist, the path
    ''' for '9999report.txt' is returned anyway.
    ''' </summary>
    Public Function getFullFileName(ByVal fFolder As String, ByVal fFileName As String) As String
        Dim fPath As String = Path.Combine(fFolder, fFileName)
        If File.Exists(fPath) Then

            For i As Integer = 1 To 9999
                Dim strNew As String = i.ToString() & fFileName
                fPath = Path.Combine(fFolder, strNew)
                If Not File.Exists(fPath) Then
                    Return fPath
                End If
            Next
        End If

        Return fPath

    End Function

    ''' <summary>
    ''' Matches only when 'meta' and 'charset' are on the same line. The value is taken from quotes
    ''' or runs up to whitespace, '&gt;' or a double quote, so 'content="text/html; charset=utf-8"'
    ''' gives 'utf-8'. No match gives an empty string.
    ''' </summary>
    Public Function getCharSet(ByVal strHtml As String) As String
        Dim strCharSet As String = ""
        Dim m As Match
        Dim strPatternMeta As String = "<meta.*?charset\s*=\s*(""(?<CharSet>\S.*?)""|'(?<CharSet>\S.*?)'|(?<CharSet>.*?)[\s\>""])"
        m = Regex.Match(strHtml, strPatternMeta, RegexOptions.IgnoreCase)
        If m.Success Then
            strCharSet = m.Groups.Item("CharSet").Value.ToString
        End If
        Return strCharSet

    End Function

    ''' <summary>
    ''' An empty name counts as valid. Otherwise Encoding.GetEncoding must recognise the name, so
    ''' 'utf-8' passes and an unknown name fails.
    ''' </summary>
    Public Function IsValidCharSet(ByVal fCharSet As String) As Boolean
        Dim isValid As Boolean = True

        If fCharSet = "" Then Return True

        Try
            Dim enc As Encoding = Encoding.GetEncoding(fCharSet)
        Catch ex As Exception
            isValid = False
        End Try

        Return isValid

    End Function

    ''' <summary>
    ''' Blank HTML and HTML with no charset declaration both count as valid. Only a declared but
    ''' unrecognised charset gives False.
    ''' </summary>
    Public Function HasValidCharSet(ByVal fHtml As String) As Boolean
        If fHtml.Trim = "" Then Return True
        Dim fCharSet As String = getCharSet(fHtml)
        Return IsValidCharSet(fCharSet)
    End Function

End Module
