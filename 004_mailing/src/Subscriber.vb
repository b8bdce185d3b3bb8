' Holds one subscriber's contact details in memory and moves them to and from the database through
' stored procedures and one parameterized query. Callers fill the properties, then call Add for a
' full record or ImportCsv for an address-only record, and ReplaceExisting picks which procedure
' each of those runs. Add stores the id the procedure returns in EmailId. LoadData and Update use
' EmailId as their key, so it must be set, by Add or by the caller, before either of them runs.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Public Class Subscriber

    #Region " Contact Property "
    Private m_GroupId As Integer = 0
    Private m_EmailAddress As String = Nothing


    Private m_FirstName As String
    Private m_LastName As String
    ''' <summary>
    ''' When Sex is never set, an insert sends the default 2; LoadData overwrites it from the row.
    ''' </summary>
    Private m_Sex As Integer = 2
    Private m_Company As String
    Private m_Address As String
    Private m_PostCode As String
    Private m_City As String
    Private m_Country As String
    Private m_OtherInfo1 As String
    Private m_OtherInfo2 As String
    ''' <summary>
    ''' Both flags default to True and only the two Add paths send them; the CSV paths and Update
    ''' never do.
    ''' </summary>
    Private m_IsHtml As Boolean = True
    Private m_IsConfirm As Boolean = True
    Private m_Unsubscribed As Boolean
    ''' <summary>
    ''' Filled from the output parameter after Add and used as the key by LoadData and Update, so on
    ''' a fresh object it is 0 until Add runs or the caller sets it.
    ''' </summary>
    Private m_EmailId As Integer

    Private m_IsReturn As Boolean
    Private m_CategoryId As Integer = 0
    ''' <summary>
    ''' Chooses the procedure that Add and ImportCsv run; it is False by default, so a plain Add
    ''' calls Proc_SubscriberAdd.
    ''' </summary>
    Private m_ReplaceExisting As Boolean = False

    #End Region
    #Region " Properties "

    Public Property CategoryId() As Integer
        Get
            Return m_CategoryId
        End Get
        Set(ByVal Value As Integer)
            m_CategoryId = Value
        End Set
    End Property


    Public Property ReplaceExisting() As Boolean
        Get
            Return m_ReplaceExisting
        End Get
        Set(ByVal Value As Boolean)
            m_ReplaceExisting = Value
        End Set
    End Property


    Public Property IsConfirm() As Boolean
        Get
            Return m_IsConfirm
        End Get
        Set(ByVal Value As Boolean)
            m_IsConfirm = Value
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

    Public Property EmailAddress() As String
        Get
            Return m_EmailAddress
        End Get
        Set(ByVal Value As String)
            m_EmailAddress = Value
        End Set
    End Property

    Public Property FirstName() As String
        Get
            Return m_FirstName
        End Get
        Set(ByVal Value As String)
            m_FirstName = Value
        End Set
    End Property

    Public Property LastName() As String
        Get
            Return m_LastName
        End Get
        Set(ByVal Value As String)
            m_LastName = Value
        End Set
    End Property

    Public Property Sex() As Integer
        Get
            Return m_Sex
        End Get
        Set(ByVal Value As Integer)
            m_Sex = Value
        End Set
    End Property

    Public Property Company() As String
        Get
            Return m_Company
        End Get
        Set(ByVal Value As String)
            m_Company = Value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return m_Address
        End Get
        Set(ByVal Value As String)
            m_Address = Value
        End Set
    End Property

    Public Property PostCode() As String
        Get
            Return m_PostCode
        End Get
        Set(ByVal Value As String)
            m_PostCode = Value
        End Set
    End Property

    Public Property City() As String
        Get
            Return m_City
        End Get
        Set(ByVal Value As String)
            m_City = Value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return m_Country
        End Get
        Set(ByVal Value As String)
            m_Country = Value
        End Set
    End Property

    Public Property OtherInfo1() As String
        Get
            Return m_OtherInfo1
        End Get
        Set(ByVal Value As String)
            m_OtherInfo1 = Value
        End Set
    End Property

    Public Property OtherInfo2() As String
        Get
            Return m_OtherInfo2
        End Get
        Set(ByVal Value As String)
            m_OtherInfo2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this by hand lets LoadData or Update work on an existing row without calling Add
    ''' first.
    ''' </summary>
    Public Property EmailId() As Integer
        Get
            Return m_EmailId
        End Get
        Set(ByVal Value As Integer)
            m_EmailId = Value
        End Set
    End Property

    Public Property isHtml() As Boolean
        Get
            Return m_IsHtml
        End Get
        Set(ByVal Value As Boolean)
            m_IsHtml = Value
        End Set
    End Property
    #End Region


    #Region " Method Add "
    ''' <summary>
    ''' Runs one insert for the full contact record, using Proc_SubscriberAddUpdate when
    ''' ReplaceExisting is True and Proc_SubscriberAdd otherwise. Either way, EmailId afterwards
    ''' holds the id the procedure returned.
    ''' </summary>
    Public Sub Add()
        If m_ReplaceExisting = True Then
            AddAndUpdate()
        Else
            AddNotUpdate()
        End If
     End Sub

    ''' <summary>
    ''' Address-only variant of Add. Only GroupId, EmailAddress and CategoryId reach the database,
    ''' and EmailId is left unchanged because the CSV procedures have no output parameter.
    ''' </summary>
    Public Sub ImportCsv()
        If m_ReplaceExisting = True Then
            CSVAddUpdate()
        Else
            CSVAdd()
        End If
    End Sub

    Private Sub AddAndUpdate()
        ' VB sizes arrays by upper bound, so Params(15) holds sixteen parameters: fifteen inputs
        ' and the returned id.
        Dim Params(15) As SqlParameter
        Params(0) = New SqlParameter("@GroupId", m_GroupId)
        Params(1) = New SqlParameter("@isHtml", m_isHtml)
        Params(2) = New SqlParameter("@isConfirm", m_IsConfirm)
        Params(3) = New SqlParameter("@EmailAddress", m_EmailAddress)
        ' Size sets the most characters SqlClient transmits for a text value, so an email address
        ' longer than 120 characters is cut to 120.
        Params(3).Size = 120
        Params(4) = New SqlParameter("@FirstName", m_FirstName)
        Params(4).Size = 100
        Params(5) = New SqlParameter("@LastName", m_LastName)
        Params(5).Size = 200
        ' The same mapping is repeated in AddNotUpdate, CSVAdd and CSVAddUpdate, so all four
        ' insert paths treat category 0 the same way.
        If m_CategoryId = 0 Then
            Params(6) = New SqlParameter("@CategoryId", -1)
        Else
            Params(6) = New SqlParameter("@CategoryId", m_CategoryId)
        End If

        Params(7) = New SqlParameter("@Sex", m_Sex)
        Params(8) = New SqlParameter("@Company", m_Company)
        Params(8).Size = 300
        Params(9) = New SqlParameter("@Address", m_Address)
        Params(9).Size = 200
        Params(10) = New SqlParameter("@PostCode", m_PostCode)
        Params(10).Size = 10
        Params(11) = New SqlParameter("@City", m_City)
        Params(11).Size = 100
        Params(12) = New SqlParameter("@Country", m_Country)
        Params(12).Size = 100
        Params(13) = New SqlParameter("@OtherInfo1", m_OtherInfo1)
        Params(13).Size = 1000
        Params(14) = New SqlParameter("@OtherInfo2", m_OtherInfo2)
        Params(14).Size = 1000

        ' Typed as Int with no value because the procedure fills it; its Value can only be read
        ' after ExecuteNonQuery returns.
        Params(15) = New SqlParameter("@rEmailId", SqlDbType.Int)
        Params(15).Direction = ParameterDirection.Output


        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SubscriberAddUpdate", Params)

        ' Copies the id the procedure wrote back into the object, so a later LoadData or Update
        ' targets that row.
        m_EmailId = CInt(Params(15).Value)

    End Sub

    ''' <summary>
    ''' Builds the same sixteen parameters as AddAndUpdate and differs only in the procedure it
    ''' calls, so any change to one parameter list must be made in both.
    ''' </summary>
    Private Sub AddNotUpdate()
        Dim Params(15) As SqlParameter
        Params(0) = New SqlParameter("@GroupId", m_GroupId)
        Params(1) = New SqlParameter("@isHtml", m_isHtml)
        Params(2) = New SqlParameter("@isConfirm", m_IsConfirm)
        Params(3) = New SqlParameter("@EmailAddress", m_EmailAddress)
        Params(3).Size = 120
        Params(4) = New SqlParameter("@FirstName", m_FirstName)
        Params(4).Size = 100
        Params(5) = New SqlParameter("@LastName", m_LastName)
        Params(5).Size = 200

        If m_CategoryId = 0 Then
            Params(6) = New SqlParameter("@CategoryId", -1)
        Else
            Params(6) = New SqlParameter("@CategoryId", m_CategoryId)
        End If

        Params(7) = New SqlParameter("@Sex", m_Sex)
        Params(8) = New SqlParameter("@Company", m_Company)
        Params(8).Size = 300
        Params(9) = New SqlParameter("@Address", m_Address)
        Params(9).Size = 200
        Params(10) = New SqlParameter("@PostCode", m_PostCode)
        Params(10).Size = 10
        Params(11) = New SqlParameter("@City", m_City)
        Params(11).Size = 100
        Params(12) = New SqlParameter("@Country", m_Country)
        Params(12).Size = 100
        Params(13) = New SqlParameter("@OtherInfo1", m_OtherInfo1)
        Params(13).Size = 1000
        Params(14) = New SqlParameter("@OtherInfo2", m_OtherInfo2)
        Params(14).Size = 1000

        Params(15) = New SqlParameter("@rEmailId", SqlDbType.Int)
        Params(15).Direction = ParameterDirection.Output


        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SubscriberAdd", Params)

        m_EmailId = CInt(Params(15).Value)
    End Sub
    #End Region
    #Region " Others "

    Public Sub LoadData()
        ' The id is bound as @EmailId rather than spliced into the SQL text.
        Dim SqlText As String = "SELECT * FROM tblEmailAddress WHERE EmailId = @EmailId"


        Dim cmd As SqlCommand
        Dim ConnectionString As String = strConnect
        Dim cn As New SqlConnection(ConnectionString)

        cmd = New SqlCommand(SqlText, cn)
        cmd.Parameters.Add(New SqlParameter("@EmailId", m_EmailId))

        cn.Open()
        Dim datareader As SqlDataReader = cmd.ExecuteReader()
        ' Each row read overwrites the fields. If no row matches m_EmailId, the loop never runs
        ' and the object keeps its earlier values.
        While datareader.Read

            ' Only these contact fields are refreshed; GroupId, CategoryId, isHtml and IsConfirm
            ' keep whatever the object held before.
            m_FirstName = CType(DeNull(datareader("FirstName")), String)
            m_LastName = CType(DeNull(datareader("LastName")), String)
            m_EmailAddress = CType(DeNull(datareader("EmailAddress")), String)
            m_Sex = CInt(datareader("Sex"))
            m_Company = CType(DeNull(datareader("Company")), String)
            m_Address = CType(DeNull(datareader("Address")), String)
            m_PostCode = CType(DeNull(datareader("PostCode")), String)
            m_City = CType(DeNull(datareader("City")), String)
            m_Country = CType(DeNull(datareader("Country")), String)
            m_OtherInfo1 = CType(DeNull(datareader("OtherInfo1")), String)
            m_OtherInfo2 = CType(DeNull(datareader("OtherInfo2")), String)
        End While

        cn.Dispose()
        cn = Nothing

    End Sub

    ''' <summary>
    ''' Writes the eleven contact fields back to the row keyed by EmailId. Group, category, html and
    ''' confirm are not sent, so they cannot be changed here. Every sent field comes from this
    ''' object, so run LoadData first when only some fields are being changed.
    ''' </summary>
    Public Sub Update()
        ' Twelve slots: the key plus eleven contact fields.
        Dim Params(11) As SqlParameter
        Params(0) = New SqlParameter("@EmailId", m_EmailId)

        Params(1) = New SqlParameter("@EmailAddress", m_EmailAddress)
        Params(1).Size = 120
        Params(2) = New SqlParameter("@FirstName", m_FirstName)
        Params(2).Size = 100
        Params(3) = New SqlParameter("@LastName", m_LastName)
        Params(3).Size = 200
        Params(4) = New SqlParameter("@Sex", m_Sex)
        Params(5) = New SqlParameter("@Company", m_Company)
        Params(5).Size = 300
        Params(6) = New SqlParameter("@Address", m_Address)
        Params(6).Size = 200
        Params(7) = New SqlParameter("@PostCode", m_PostCode)
        Params(7).Size = 10
        Params(8) = New SqlParameter("@City", m_City)
        Params(8).Size = 100
        Params(9) = New SqlParameter("@Country", m_Country)
        Params(9).Size = 100
        Params(10) = New SqlParameter("@OtherInfo1", m_OtherInfo1)
        Params(10).Size = 1000
        Params(11) = New SqlParameter("@OtherInfo2", m_OtherInfo2)
        Params(11).Size = 1000


        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SubscriberUpdate", Params)
    End Sub

    ''' <summary>
    ''' Used when ReplaceExisting is False. It sends no contact details, only the address with its
    ''' group and category.
    ''' </summary>
    Private Sub CSVAdd()
        Dim Params(2) As SqlParameter
        Params(0) = New SqlParameter("@GroupId", m_GroupId)
        Params(1) = New SqlParameter("@EmailAddress", m_EmailAddress)
        If m_CategoryId = 0 Then
            Params(2) = New SqlParameter("@CategoryId", -1)
        Else
            Params(2) = New SqlParameter("@CategoryId", m_CategoryId)
        End If

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SubscriberCSVAdd", Params)
    End Sub

    ''' <summary>
    ''' Used when ReplaceExisting is True; it sends the same three parameters as CSVAdd to
    ''' Proc_SubscriberCSVAddUpdate.
    ''' </summary>
    Private Sub CSVAddUpdate()
        Dim Params(2) As SqlParameter
        Params(0) = New SqlParameter("@GroupId", m_GroupId)
        Params(1) = New SqlParameter("@EmailAddress", m_EmailAddress)
        If m_CategoryId = 0 Then
            Params(2) = New SqlParameter("@CategoryId", -1)
        Else
            Params(2) = New SqlParameter("@CategoryId", m_CategoryId)
        End If

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SubscriberCSVAddUpdate", Params)
    End Sub
    #End Region

End Class
