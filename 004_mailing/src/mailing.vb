Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Holds one mailing group's settings in private fields that the properties below expose. LoadData
''' fills the fields from tblGroup for the current GroupId. GroupAdd and GroupUpdate write the same
''' set of fields through stored procedures. The IsGroupNameExist overloads check the current
''' GroupName against the owner's other groups. GroupId must be set before LoadData and GroupUpdate,
''' and GroupName before either name check.
''' </summary>
Public Class group
    Private m_GroupId As Integer = 0
    Private m_GroupName As String = Nothing
    Private m_GroupDescription As String = Nothing
    Private m_OwnerId As Integer = 0
    Private m_ReplyToEmail As String = Nothing
    Private m_UseConfirmText As Boolean = False
    Private m_DoubleOptin As Boolean = False
    Private m_ConfirmText As String = Nothing
    Private m_OptoutRedirectUrl As String = Nothing
    Private m_OptinRedirectUrl As String = Nothing
    Private m_UseEmailUnSubscription As Boolean = False
    Private m_PopServer As String = Nothing
    Private m_PopUser As String = Nothing
    Private m_PopPass As String = Nothing
    Private m_EmailResponder As String = Nothing
    Private m_AutoBounced As Boolean = False
    Private m_ConfirmTextSubject As String = Nothing
    ''' <summary>
    ''' Has no initializer, so like the other Integer fields it starts at 0 until LoadData or the
    ''' setter assigns it.
    ''' </summary>
    Private m_EmailFormat As Integer
    Private m_DblOptinUrl As String = Nothing

    ''' <summary>
    ''' Counts rows that are not deleted (isDel=0) for this owner whose name equals m_GroupName
    ''' exactly. A single quote in the name is doubled so that O'Neil becomes O''Neil inside the
    ''' literal. IsExist becomes True only when the count is exactly 1. A count of 0, or of 2 or
    ''' more, leaves it False.
    ''' </summary>
    Public Function IsGroupNameExist(ByVal fOwnerId As Integer) As Boolean
        Dim IsExist As Boolean = False
        Dim strSql As String = "SELECT COUNT(GroupId) FROM tblGroup WHERE isDel=0 and OwnerId='" & fOwnerId & "' and GroupName ='" & Replace(Me.m_GroupName, "'", "''") & "'"
        Dim nCount As Integer = Module1.GetOneInt(strSql)
        If nCount = 0 Then
            IsExist = False
        ElseIf nCount = 1 Then
            IsExist = True
        End If

        Return IsExist
    End Function

    ''' <summary>
    ''' This overload is for renaming an existing group. The GroupId&lt;&gt; filter skips the
    ''' group's own row, so keeping its current name finds no conflict. The count maps to True and
    ''' False the same way as in the other overload.
    ''' </summary>
    Public Function IsGroupNameExist(ByVal fOwnerId As Integer, ByVal fGroupId As Integer) As Boolean
        Dim IsExist As Boolean = False
        Dim strSql As String = "SELECT COUNT(GroupId) FROM tblGroup WHERE isDel=0 and GroupId<>'" & fGroupId & "' and OwnerId='" & fOwnerId & "' and GroupName ='" & Replace(Me.m_GroupName, "'", "''") & "'"
        Dim nCount As Integer = Module1.GetOneInt(strSql)
        If nCount = 0 Then
            IsExist = False
        ElseIf nCount = 1 Then
            IsExist = True
        End If

        Return IsExist
    End Function

    ''' <summary>
    ''' Sends 18 parameters (indices 0 to 17, because VB array bounds are inclusive) to
    ''' Proc_GroupAdd. It passes OwnerId but not GroupId. The new row's id is not read back, so
    ''' m_GroupId keeps whatever value it had before the call.
    ''' </summary>
    Public Sub GroupAdd()
        Dim Params(17) As SqlClient.SqlParameter
        Params(0) = New SqlClient.SqlParameter("@GroupName", Me.m_GroupName)
        ' Size on a string parameter caps how many characters are transmitted. Parameters without
        ' a Size, such as ConfirmText and EmailResponder, take their length from the value.
        Params(0).Size = 300
        Params(1) = New SqlClient.SqlParameter("@GroupDescription", Me.m_GroupDescription)
        Params(1).Size = 2000
        Params(2) = New SqlClient.SqlParameter("@OwnerId", Me.m_OwnerId)
        Params(3) = New SqlClient.SqlParameter("@ReplyToEmail", Me.m_ReplyToEmail)
        Params(3).Size = 120
        Params(4) = New SqlClient.SqlParameter("@UseConfirmText", Me.m_UseConfirmText)
        Params(5) = New SqlClient.SqlParameter("@DoubleOptin", Me.m_DoubleOptin)
        Params(6) = New SqlClient.SqlParameter("@ConfirmText", Me.m_ConfirmText)
        Params(7) = New SqlClient.SqlParameter("@OptinRedirectUrl", Me.m_OptinRedirectUrl)
        Params(7).Size = 300
        Params(8) = New SqlClient.SqlParameter("@OptoutRedirectUrl", Me.m_OptoutRedirectUrl)
        Params(8).Size = 300
        Params(9) = New SqlClient.SqlParameter("@UseEmailUnSubscription", Me.m_UseEmailUnSubscription)
        Params(10) = New SqlClient.SqlParameter("@PopServer", Me.m_PopServer)
        Params(10).Size = 50
        Params(11) = New SqlClient.SqlParameter("@PopUser", Me.m_PopUser)
        Params(11).Size = 50
        Params(12) = New SqlClient.SqlParameter("@PopPass", Me.m_PopPass)
        Params(12).Size = 50
        Params(13) = New SqlClient.SqlParameter("@EmailResponder", Me.m_EmailResponder)
        Params(14) = New SqlClient.SqlParameter("@AutoBounced", Me.m_AutoBounced)
        Params(15) = New SqlClient.SqlParameter("@ConfirmTextSubject", Me.m_ConfirmTextSubject)
        Params(15).Size = 300
        Params(16) = New SqlClient.SqlParameter("@EmailFormat", Me.m_EmailFormat)
        Params(17) = New SqlClient.SqlParameter("@DblOptinUrl", Me.m_DblOptinUrl)
        Params(17).Size = 300

        ' The Application Blocks helper opens and closes its own connection from
        ' Module1.strConnect for this one call.
        SqlHelper.ExecuteNonQuery(Module1.strConnect, CommandType.StoredProcedure, "Proc_GroupAdd", Params)
    End Sub

    ''' <summary>
    ''' Identifies the row by m_GroupId and sends the same settings as GroupAdd with the same sizes.
    ''' It does not pass OwnerId, so ownership is not sent by this call.
    ''' </summary>
    Public Sub GroupUpdate()
        Dim Params(17) As SqlClient.SqlParameter
        Params(0) = New SqlClient.SqlParameter("@GroupId", Me.m_GroupId)
        Params(1) = New SqlClient.SqlParameter("@GroupName", Me.m_GroupName)
        Params(1).Size = 300
        Params(2) = New SqlClient.SqlParameter("@GroupDescription", Me.m_GroupDescription)
        Params(2).Size = 2000
        Params(3) = New SqlClient.SqlParameter("@ReplyToEmail", Me.m_ReplyToEmail)
        Params(3).Size = 120
        Params(4) = New SqlClient.SqlParameter("@UseConfirmText", Me.m_UseConfirmText)
        Params(5) = New SqlClient.SqlParameter("@DoubleOptin", Me.m_DoubleOptin)
        Params(6) = New SqlClient.SqlParameter("@ConfirmText", Me.m_ConfirmText)
        Params(7) = New SqlClient.SqlParameter("@OptinRedirectUrl", Me.m_OptinRedirectUrl)
        Params(7).Size = 300
        Params(8) = New SqlClient.SqlParameter("@OptoutRedirectUrl", Me.m_OptoutRedirectUrl)
        Params(8).Size = 300
        Params(9) = New SqlClient.SqlParameter("@UseEmailUnSubscription", Me.m_UseEmailUnSubscription)
        Params(10) = New SqlClient.SqlParameter("@PopServer", Me.m_PopServer)
        Params(10).Size = 50
        Params(11) = New SqlClient.SqlParameter("@PopUser", Me.m_PopUser)
        Params(11).Size = 50
        Params(12) = New SqlClient.SqlParameter("@PopPass", Me.m_PopPass)
        Params(12).Size = 50
        Params(13) = New SqlClient.SqlParameter("@EmailResponder", Me.m_EmailResponder)
        Params(14) = New SqlClient.SqlParameter("@AutoBounced", Me.m_AutoBounced)
        Params(15) = New SqlClient.SqlParameter("@ConfirmTextSubject", Me.m_ConfirmTextSubject)
        Params(15).Size = 300
        Params(16) = New SqlClient.SqlParameter("@EmailFormat", Me.m_EmailFormat)
        Params(17) = New SqlClient.SqlParameter("@DblOptinUrl", Me.m_DblOptinUrl)
        Params(17).Size = 300

        SqlHelper.ExecuteNonQuery(Module1.strConnect, CommandType.StoredProcedure, "Proc_GroupUpdate", Params)
    End Sub

    ''' <summary>
    ''' Reads the row for m_GroupId without filtering on isDel, so a deleted group still loads. If
    ''' no row matches, the loop never runs and every field keeps its earlier value. If several rows
    ''' matched, the last one read would win. m_OwnerId is never read back here.
    ''' </summary>
    Public Sub LoadData()
        Dim strConnect As String = Module1.strConnect
        Dim myConn As SqlClient.SqlConnection
        myConn = New SqlClient.SqlConnection(strConnect)
        Dim strSql As String = "SELECT * FROM tblGroup WHERE GroupId =" & Me.m_GroupId
        Dim myCommand As New SqlClient.SqlCommand(strSql, myConn)
        myConn.Open()
        Dim dteReader As SqlClient.SqlDataReader
        dteReader = myCommand.ExecuteReader
        While dteReader.Read
            ' GroupName, the Boolean columns and EmailFormat are assigned straight from the
            ' reader, while the nullable text columns pass through Module1.DeNull first.
            Me.m_GroupName = dteReader("GroupName")
            Me.m_GroupDescription = Module1.DeNull(dteReader("GroupDescription"))
            Me.m_ReplyToEmail = Module1.DeNull(dteReader("ReplyToEmail"))
            Me.m_UseConfirmText = dteReader("UseConfirmText")
            Me.m_DoubleOptin = dteReader("DoubleOptin")
            Me.m_ConfirmText = Module1.DeNull(dteReader("ConfirmText"))
            Me.m_OptoutRedirectUrl = Module1.DeNull(dteReader("OptoutRedirectUrl"))
            Me.m_OptinRedirectUrl = Module1.DeNull(dteReader("OptinRedirectUrl"))
            Me.m_UseEmailUnSubscription = dteReader("UseEmailUnSubscription")
            Me.m_PopServer = Module1.DeNull(dteReader("PopServer"))
            Me.m_PopUser = Module1.DeNull(dteReader("PopUser"))
            Me.m_PopPass = Module1.DeNull(dteReader("PopPass"))
            ' The column name differs from the field: EmailUnSubScriptionResponder feeds
            ' m_EmailResponder.
            Me.m_EmailResponder = Module1.DeNull(dteReader("EmailUnSubScriptionResponder"))
            Me.m_AutoBounced = dteReader("AutoBounced")
            Me.m_ConfirmTextSubject = Module1.DeNull(dteReader("ConfirmTextSubject"))
            Me.m_EmailFormat = dteReader("EmailFormat")
            Me.m_DblOptinUrl = Module1.DeNull(dteReader("DblOptinUrl"))
        End While
        ' Disposing the connection ends the reader's underlying session. The reader itself is not
        ' closed separately.
        myConn.Dispose()
        myConn = Nothing
    End Sub

#Region "属性"
    Public Property DblOptinUrl() As String
        Get
            Return (m_DblOptinUrl)
        End Get
        Set(ByVal Value As String)
            m_DblOptinUrl = Value
        End Set
    End Property
    '分组ID
    Public Property GroupId() As Integer
        Get
            Return m_GroupId
        End Get
        Set(ByVal Value As Integer)
            m_GroupId = Value
        End Set
    End Property
    '组名
    Public Property GroupName() As String
        Get
            Return m_GroupName
        End Get
        Set(ByVal Value As String)
            m_GroupName = Value
        End Set
    End Property
    '组介绍
    Public Property GroupDescription() As String
        Get
            Return m_GroupDescription
        End Get
        Set(ByVal Value As String)
            m_GroupDescription = Value
        End Set
    End Property
    '组的所有者ID
    Public Property OwnerId() As Integer
        Get
            Return m_OwnerId
        End Get
        Set(ByVal Value As Integer)
            m_OwnerId = Value
        End Set
    End Property
    Public Property ReplyToEmail() As String
        Get
            Return m_ReplyToEmail
        End Get
        Set(ByVal Value As String)
            m_ReplyToEmail = Value
        End Set
    End Property
    Public Property UseConfirmText() As Boolean
        Get
            Return m_UseConfirmText
        End Get
        Set(ByVal Value As Boolean)
            m_UseConfirmText = Value
        End Set
    End Property
    Public Property DoubleOptin() As Boolean
        Get
            Return m_DoubleOptin
        End Get
        Set(ByVal Value As Boolean)
            m_DoubleOptin = Value
        End Set
    End Property
    Public Property ConfirmText() As String
        Get
            Return m_ConfirmText
        End Get
        Set(ByVal Value As String)
            m_ConfirmText = Value
        End Set
    End Property
    Public Property OptoutRedirectUrl() As String
        Get
            Return m_OptoutRedirectUrl
        End Get
        Set(ByVal Value As String)
            m_OptoutRedirectUrl = Value
        End Set
    End Property
    Public Property OptinRedirectUrl() As String
        Get
            Return m_OptinRedirectUrl
        End Get
        Set(ByVal Value As String)
            m_OptinRedirectUrl = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as Boolean but exposed as String. The getter yields "True" or "False". The setter
    ''' accepts "True" or "False" in any case, or a numeric string such as "1" or "0", where any
    ''' nonzero value means True. Any other text throws InvalidCastException.
    ''' </summary>
    Public Property UseEmailUnSubscription() As String
        Get
            Return CType(m_UseEmailUnSubscription, String)
        End Get
        Set(ByVal Value As String)
            m_UseEmailUnSubscription = CType(Value, Boolean)
        End Set
    End Property
    Public Property PopServer() As String
        Get
            Return m_PopServer
        End Get
        Set(ByVal Value As String)
            m_PopServer = Value
        End Set
    End Property
    Public Property PopUser() As String
        Get
            Return m_PopUser
        End Get
        Set(ByVal Value As String)
            m_PopUser = Value
        End Set
    End Property
    Public Property PopPass() As String
        Get
            Return m_PopPass
        End Get
        Set(ByVal Value As String)
            m_PopPass = Value
        End Set
    End Property
    Public Property EmailResponder() As String
        Get
            Return m_EmailResponder
        End Get
        Set(ByVal Value As String)
            m_EmailResponder = Value
        End Set
    End Property
    Public Property AutoBounced() As Boolean
        Get
            Return m_AutoBounced
        End Get
        Set(ByVal Value As Boolean)
            m_AutoBounced = Value
        End Set
    End Property
    Public Property ConfirmTextSubject() As String
        Get
            Return m_ConfirmTextSubject
        End Get
        Set(ByVal Value As String)
            m_ConfirmTextSubject = Value
        End Set
    End Property
    Public Property EmailFormat() As Integer
        Get
            Return m_EmailFormat
        End Get
        Set(ByVal Value As Integer)
            m_EmailFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Always returns a list whose first entry is the string "all", even when the procedure returns
    ''' no rows. The CategoryId values from the first result table follow in the order the procedure
    ''' returns them.
    ''' </summary>
    Public Shared Function AvailableCategory(ByVal sGroupId As Integer) As ArrayList
        Dim list As New ArrayList
        list.Add("all")
        Dim params(0) As SqlClient.SqlParameter
        params(0) = New SqlClient.SqlParameter("@GroupId", sGroupId)
        Dim ds As DataSet
        ds = SqlHelper.ExecuteDataset(Module1.strConnect, CommandType.StoredProcedure, "Proc_GroupCategory", params)

        Dim dRow As DataRow
        For Each dRow In ds.Tables(0).Rows
            list.Add(dRow("CategoryId"))
        Next

        Return list
    End Function

#End Region
End Class

''' <summary>
''' Shared helpers that take an OLE DB connection string, test whether it connects, and list the
''' tables, views and columns of that external source. Each list method opens its own connection,
''' reads a schema table and disposes the connection. The returned DataTables remain usable after
''' disposal because they are held in memory.
''' </summary>
Public Class ImportAddFunction
    ''' <summary>
    ''' Any exception, whether from a malformed connection string or from the open attempt, is
    ''' caught and turns into False. On success the connection is opened and immediately disposed.
    ''' </summary>
    Public Shared Function CanOpen(ByVal sstrCon As String) As Boolean
        Dim isOpen As Boolean = True
        Dim strCon As String = sstrCon
        Dim myConnection As New System.Data.OleDb.OleDbConnection
        Try
            myConnection.ConnectionString = strCon
            myConnection.Open()
            myConnection.Dispose()
        Catch ex As Exception
            isOpen = False
        End Try
        Return isOpen
    End Function


    ''' <summary>
    ''' Returns table names first, then view names, each in schema-table order. It uses two separate
    ''' connections, one per call.
    ''' </summary>
    Public Shared Function GetListOfObjectMs(ByVal sstrCon As String) As ArrayList
        Dim list As New ArrayList
        Dim data As DataTable = GetTable(sstrCon)
        Dim rows As DataRow
        For Each rows In data.Rows
            list.Add(rows("TABLE_NAME"))
        Next

        Dim views As DataTable = GetViewMs(sstrCon)
        Dim rowsview As DataRow
        For Each rowsview In views.Rows
            list.Add(rowsview("TABLE_NAME"))
        Next

        Return list
    End Function

    ''' <summary>
    ''' The "select..." placeholder is always entry 0, so real column names start at index 1. The
    ''' restriction array is catalog, schema, table, column. Only the table is restricted, so
    ''' same-named tables in different schemas would contribute columns to one list.
    ''' </summary>
    Public Shared Function getListOfColumnsMs(ByVal sstrCon As String, ByVal fTableName As String) As ArrayList
        Dim list As New ArrayList
        list.Add("select...")
        Dim myCon As New System.Data.OleDb.OleDbConnection(sstrCon)
        myCon.Open()
        Dim data As DataTable = myCon.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, fTableName, Nothing})

        Dim rows As DataRow
        For Each rows In data.Rows
            list.Add(rows("COLUMN_NAME"))
        Next
        myCon.Dispose()

        Return list
    End Function

    ''' <summary>
    ''' Has the same body and result shape as getListOfColumnsMs, including the "select..." first
    ''' entry.
    ''' </summary>
    Public Shared Function getListOfColumnsGeneral(ByVal sstrCon As String, ByVal fTableName As String) As ArrayList
        Dim list As New ArrayList
        list.Add("select...")

        Dim myCon As New System.Data.OleDb.OleDbConnection(sstrCon)
        myCon.Open()
        Dim data As DataTable = myCon.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, fTableName, Nothing})
        Dim rows As DataRow
        For Each rows In data.Rows
            list.Add(rows("COLUMN_NAME"))
        Next
        myCon.Dispose()

        Return list
    End Function

    ''' <summary>
    ''' Unlike GetListOfObjectMs, this lists only tables, not views.
    ''' </summary>
    Public Shared Function getListOfObjectGeneral(ByVal sstrCon As String) As ArrayList
        Dim list As New ArrayList
        Dim data As DataTable = GetTable(sstrCon)
        Dim rows As DataRow
        For Each rows In data.Rows
            list.Add(rows("TABLE_NAME"))
        Next

        Return list
    End Function

    Public Shared Function GetTable(ByVal sstrCon As String) As DataTable
        Dim myCon As New System.Data.OleDb.OleDbConnection(sstrCon)
        myCon.Open()
        ' The fourth restriction filters TABLE_TYPE to "TABLE", which excludes views and system
        ' tables.
        Dim data As DataTable = myCon.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        myCon.Dispose()  '释放数据库连接，

        Return data
    End Function

    Private Shared Function GetViewMs(ByVal sstrCon As String) As DataTable
        Dim myCon As New System.Data.OleDb.OleDbConnection(sstrCon)
        myCon.Open()
        ' The same query as GetTable, but TABLE_TYPE is restricted to "VIEW".
        Dim data As DataTable = myCon.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "VIEW"})
        myCon.Dispose()    '释放数据库连接，

        Return data
    End Function

End Class


''' <summary>
''' Encrypt turns a positive Integer into a 16-digit string, and Decrypt reverses it. The layout is
''' the input times 9, padded with random digits to 13 characters, then a 2-digit length of that
''' product, then one check digit. Example for 25: the product is 225, the length is "03" and
''' CheckCode(25) is 7, so the result is "225" plus ten random digits plus "03" plus "7". Decrypt
''' reads back 225, divides it by 9 to get 25 and confirms the check digit 7.
''' </summary>
Public Class Encryption
    Public Shared Function Encrypt(ByVal sInput As Integer) As String

        If sInput < 1 Then
            ' On this String function, returning 0 yields "0". Decrypt rejects that value because
            ' its length is not 16.
            Return 0
        End If

        ' The multiplication is checked Integer arithmetic, so an input of 238609295 or more
        ' throws OverflowException. Smaller inputs give a product of at most 10 digits.
        Dim sCheck As Integer = sInput * 9
        If sCheck.ToString.Length > 13 Then Return 0

        'kolik cisel v zasifrovanem cisle
        Dim cisel As Integer = sCheck.ToString.Length
        Dim NCisel As String
        ' The digit count is at most 10, so it is left-padded to exactly two characters, for
        ' example 3 becomes "03" while 10 stays "10".
        If cisel.ToString.Length = 1 Then
            NCisel = "0" & cisel.ToString
        Else
            NCisel = cisel.ToString
        End If

        ' For any input of 1 or more, CheckCode returns a single digit from 1 to 9, so the check
        ' part is always one character.
        Dim check As String = CheckCode(sInput).ToString
        Dim TvojeCislo As String = sCheck.ToString

        Dim objRandom As New Random
        Dim hodnota As Integer
        Dim Generated As String
        While TvojeCislo.Length <> 13
            ' Next(0, 9) yields 0 to 8, so padding digits are never 9. Decrypt ignores the padding
            ' because it reads only the leading product digits.
            hodnota = objRandom.Next(0, 9)
            TvojeCislo = TvojeCislo + hodnota.ToString
            hodnota = 0
        End While

        Generated = TvojeCislo & NCisel & check

        Return Generated
    End Function

    ''' <summary>
    ''' Creates a fresh Random on each call and returns one value from 0 to 8.
    ''' </summary>
    Shared Function rannr() As Integer
        Dim objRandom As New Random
        Dim hodnota As Integer
        hodnota = objRandom.Next(0, 9)
        Return hodnota
    End Function

    ''' <summary>
    ''' Repeatedly subtracting 9 gives the digital root of a positive number, for example 25 becomes
    ''' 16 and then 7. Values below 10, including 0 and negatives, are returned unchanged.
    ''' </summary>
    Shared Function CheckCode(ByVal sNr As Integer) As Integer
        Dim iNew As Integer = sNr
        Do While iNew >= 10
            iNew = iNew - 9
        Loop
        Return iNew
    End Function

    Public Shared Function Decrypt(ByVal DigitASstring As String) As Integer

        ' Any input whose length is not exactly 16, or that is not numeric, decodes to 0. A
        ' Nothing argument throws at the ToString call.
        If DigitASstring.ToString.Length <> 16 Then Return 0
        If Not IsNumeric(DigitASstring) Then Return 0

        Dim returncislo As Integer = 0
        'variables
        Dim cisloNr As Integer
        Dim delkaCisla As Integer
        Dim checkkod As Integer
        'konec cisla=kontrola
        checkkod = CInt(DigitASstring.Substring(DigitASstring.Length - 1, 1))
        delkaCisla = CInt(DigitASstring.Substring(DigitASstring.Length - 3, 2))
        ' A length field of "00" makes Substring return an empty string, and CInt then throws. A
        ' length longer than 10 digits can overflow Integer.
        cisloNr = CInt(DigitASstring.Substring(0, delkaCisla))
        Dim decoded As Integer
        ' "/" is floating-point division and CInt rounds to the nearest whole number, so a product
        ' that is not a multiple of 9 still decodes. For example 226 gives 25.11, which rounds to
        ' 25, and the check digit comparison then decides whether to accept it.
        decoded = CInt(cisloNr / 9)
        ' A mismatch between the recomputed check digit and the stored one makes the result 0, the
        ' same value returned for malformed input.
        If CheckCode(decoded) = checkkod Then
            returncislo = decoded
        Else
            returncislo = 0
        End If

        Return returncislo
    End Function

End Class
