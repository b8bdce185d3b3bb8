Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports System.IO

Module Module1
    ''' <summary>
    ''' The connection string is read once, at module load, and every database helper below shares
    ''' it.
    ''' </summary>
    Public strConnect As String = GetConValue()
    Public Xmailer As String = GetXmailer()
    Public DefaultEncoding As String = GetDefaultEncoding()
    Private Function GetXmailer() As String
        Dim xm As String
        xm = ConfigurationSettings.AppSettings("X-mailer")
        ' A missing or empty X-mailer setting falls back to the built-in header text.
        If xm = "" Then
            Return "umail campaign version 3.0"
        Else
            Return xm
        End If
    End Function
    Private Function GetDefaultEncoding() As String
        Dim strEncoding As String
        strEncoding = ConfigurationSettings.AppSettings("DefaultEncoding")
        If strEncoding = "" Then
            Return "UTF-8"
        Else
            Return strEncoding
        End If
    End Function
    Private Function GetConValue() As String
        Dim rKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\RenbemexMail", False)
        ' The default "x" marks an absent registry value, which is then turned into an empty
        ' connection string.
        Dim strCon As String = rKey.GetValue("strCon", "x")
        If strCon = "x" Then
            strCon = ""
        End If
        Return strCon
    End Function

    ''' <summary>
    ''' A user may perform an action only when vwUserAction has at least one row for that user and
    ''' action pair; any nonzero count grants it.
    ''' </summary>
    Public Function isAllowed(ByVal fUserId As Integer, ByVal fActionId As Integer) As Boolean
        isAllowed = False
        If IsNumeric(fUserId) And IsNumeric(fActionId) Then
            Dim Strsql As String = "SELECT Count(UserId) FROM vwUserAction WHERE UserId=" & fUserId & " and ActionId = " & fActionId
            Dim iCount As Integer = GetOneInt(Strsql)
            If iCount = 0 Then
                isAllowed = False
            Else
                isAllowed = True
            End If
            Return isAllowed
        Else
            isAllowed = False
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Passes the decimal text of the number to qqCrypt's EncryptString, then URL-encodes the
    ''' result so it can sit in a query string. EncryptNormal_old does the same without the
    ''' encoding.
    ''' </summary>
    Public Function Encrypt_old(ByVal IntInput As Integer) As String
        Dim strs As String = CType(IntInput, String)
        Dim calroza As New qqCrypt
        Dim result As String = calroza.EncryptString(strs)
        result = System.Web.HttpUtility.UrlEncode(result)
        Return result
    End Function
    Public Function EncryptNormal_old(ByVal IntInput As Integer) As String
        Dim strs As String = CType(IntInput, String)
        Dim calroza As New qqCrypt
        Dim result As String = calroza.EncryptString(strs)
        Return result
    End Function
    Public Function Decrypt_old(ByVal EncryptedStr As String) As Integer
        Dim calroza As New qqCrypt
        Dim str As String = calroza.DecryptString(EncryptedStr)
        ' Empty or non-numeric decrypted text gives 0, so callers can treat 0 as "no valid id".
        If str = "" Or str.Length = 0 Or Not IsNumeric(str) Then
            Decrypt_old = 0
        Else
            Decrypt_old = CType(str, Integer)
        End If
    End Function
    Public Function GetGroupId(ByVal strGUID As String) As Integer
        Dim sSql As String
        sSql = "SELECT GroupId FROM tblGroup WHERE GroupGUID=@GroupGUID"
        ' The GUID goes in as a parameter, and Nothing is sent as an empty string. When no row
        ' matches, ExecuteScalar returns Nothing and CInt turns it into 0.
        GetGroupId = CInt(SqlHelper.ExecuteScalar(strConnect, CommandType.Text, sSql, New SqlClient.SqlParameter("@GroupGUID", IIf(strGUID Is Nothing, "", strGUID))))
    End Function
    Public Function GetCamId(ByVal strGUID As String) As Integer
        Dim sSql As String
        sSql = "SELECT CamId FROM tblCampaign WHERE CamGUID=@CamGUID"
        GetCamId = CInt(SqlHelper.ExecuteScalar(strConnect, CommandType.Text, sSql, New SqlClient.SqlParameter("@CamGUID", IIf(strGUID Is Nothing, "", strGUID))))

    End Function

    Public Function ListIndex(ByVal strGuid As String) As Integer
        Dim grId As Integer = GetGroupId(strGuid)
        ' The group GUID is resolved to its numeric id first, and that id is joined into the
        ' procedure call as text.
        Dim sSql As String = "Exec MyProc_GetListIndex @GroupId=" & grId
        ListIndex = GetOneInt(sSql)
    End Function
    Public Function RoleIndex(ByVal fRoleId As Integer) As Integer
        Dim sSql As String = "Exec Proc_GetRoleIndex @RoleId=" & fRoleId
        RoleIndex = GetOneInt(sSql)
    End Function
    ''' <summary>
    ''' Opens a fresh connection for each call and returns the first column of the first row. Errors
    ''' are rethrown, and the connection is closed in Finally either way.
    ''' </summary>
    Public Function GetOneInt(ByVal fStrSql As String) As Integer
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(strConnect)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(fStrSql, cn)
        Try
            cn.Open()
            GetOneInt = cmd.ExecuteScalar
        Catch ex As System.Exception
            Throw
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
                cn = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Unlike GetOneInt, any exception here is swallowed, so a failed query returns the Decimal
    ''' default of 0.
    ''' </summary>
    Public Function GetOneDec(ByVal fStrSql As String) As Decimal
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(strConnect)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(fStrSql, cn)
        Try
            cn.Open()
            GetOneDec = cmd.ExecuteScalar
        Catch ex As System.Exception

        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
                cn = Nothing
            End If
        End Try
    End Function
    Public Function GetOneString(ByVal fStrSql As String) As String
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(strConnect)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(fStrSql, cn)
        Try
            cn.Open()
            GetOneString = cmd.ExecuteScalar
        Catch ex As System.Exception
            Throw
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
                cn = Nothing
            End If
        End Try
    End Function

    'Check if the given string is valid.
    Public Function IsValidEmail(ByVal strIn As String) As Boolean
        ' Return true if strIn is in valid e-mail format.
        Return Regex.IsMatch(strIn, "^([\w-\.]+)@((\[[0-9]{1,3}" & _
            "\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}" & _
            "|[0-9]{1,3})(\]?)$")
    End Function
    ''' <summary>
    ''' Runs a statement that returns no rows. The command and connection are disposed only after
    ''' the statement succeeds.
    ''' </summary>
    Public Sub ExecuteSql(ByVal sStrSql As String)
        Dim sqlCmd As SqlClient.SqlCommand
        Dim sqlConn As SqlClient.SqlConnection
        Dim strCon As String
        strCon = strConnect
        sqlConn = New SqlClient.SqlConnection(strCon)
        sqlCmd = New SqlClient.SqlCommand(sStrSql, sqlConn)
        Try
            sqlConn.Open()
            sqlCmd.ExecuteNonQuery()
            sqlCmd.Dispose()
            sqlConn.Close()
            sqlConn.Dispose()
        Catch ex As Exception
            ' Throw ex rethrows the same exception object, but the stack trace restarts at this
            ' line.
            Throw ex
        End Try
    End Sub
    Public Function DeNull(ByVal ThisValue As Object) As Object
        ' IIf evaluates both branches. DBNull becomes Nothing, and any other value passes through
        ' unchanged.
        Return IIf(ThisValue Is DBNull.Value, Nothing, ThisValue)
    End Function

    Public Function DeNullString(ByVal ThisValue As Object) As String
        Return IIf(ThisValue Is DBNull.Value, "", ThisValue)
    End Function
    Public Function IsValideUrl(ByVal strUrl As String) As Boolean
        Dim result As Boolean = True
        Try
            ' Validity means a real request succeeds. Malformed URLs, network failures and HTTP
            ' error responses all throw and end up as False.
            Dim wbrq As System.Net.WebRequest = System.Net.WebRequest.Create(strUrl)
            Dim res As System.Net.WebResponse = wbrq.GetResponse()
            res.Close()
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function
    Public Function IsRightUrlFormat(ByVal strUrl As String) As Boolean
        IsRightUrlFormat = True
        If strUrl.ToLower.IndexOf("http://") = -1 And strUrl.ToLower.IndexOf("https://") = -1 Then
            IsRightUrlFormat = False
        End If
    End Function
End Module
