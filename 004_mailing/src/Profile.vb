Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

'データテーブル"tblUser"の行を表現するプロファイルクラスです。
Public Class Profile
	''' <summary>
	''' Nothing is initialised here, so string fields start as Nothing, flags as False, and RoleId
	''' and UserId as 0 until the properties or LoadData set them.
	''' </summary>
	Public Sub New()

	End Sub

	Public Property UserName() As String
		Get
			Return m_UserName
		End Get
		Set(ByVal Value As String)
			m_UserName = Value
		End Set
	End Property

	Public Property Password() As String
		Get
			Return m_Password
		End Get
		Set(ByVal Value As String)
			m_Password = Value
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

	Public Property Company() As String
		Get
			Return m_Company
		End Get
		Set(ByVal Value As String)
			m_Company = Value
		End Set
	End Property

	Public Property ClickTracking() As Boolean
		Get
			Return m_ClickTracking
		End Get
		Set(ByVal Value As Boolean)
			m_ClickTracking = Value
		End Set
	End Property

	Public Property OpenDetection() As Boolean
		Get
			Return m_OpenDetection
		End Get
		Set(ByVal Value As Boolean)
			m_OpenDetection = Value
		End Set
	End Property

	Public Property FromEmail() As String
		Get
			Return m_FromEmail
		End Get
		Set(ByVal Value As String)
			m_FromEmail = Value
		End Set
	End Property

	Public Property FromName() As String
		Get
			Return m_FromName
		End Get
		Set(ByVal Value As String)
			m_FromName = Value
		End Set
	End Property

	Public Property RoleId() As Integer
		Get
			Return m_RoleId
		End Get
		Set(ByVal Value As Integer)
			m_RoleId = Value
		End Set
	End Property

	Public Property DefaultUrl() As String
		Get
			Return m_DefaultUrl
		End Get
		Set(ByVal Value As String)
			m_DefaultUrl = Value
		End Set
	End Property

	Public Property UserId() As Integer
		Get
			Return m_UserId
		End Get
		Set(ByVal Value As Integer)
			m_UserId = Value
		End Set
	End Property

	''' <summary>
	''' Inserts a user by passing every field except UserId to the stored procedure Proc_UserAdd.
	''' UserId is neither sent nor read back afterwards.
	''' </summary>
	Public Sub Add()
		' The bound of 10 gives eleven slots, 0 to 10, one per parameter, so adding a parameter
		' needs a larger bound and a new index.
		Dim myPara(10) As SqlParameter

		myPara(0) = New SqlParameter("@UserName", m_UserName)
		' Size sets the declared length of a string parameter. UserName, Password, FirstName,
		' LastName, Company and DefaultUrl each get a fixed size, while the other parameters take
		' theirs from the value.
		myPara(0).Size = 120
		myPara(1) = New SqlParameter("@Password", m_Password)
		myPara(1).Size = 50
		myPara(2) = New SqlParameter("@FirstName", m_FirstName)
		myPara(2).Size = 100
		myPara(3) = New SqlParameter("@LastName", m_LastName)
		myPara(3).Size = 100
		myPara(4) = New SqlParameter("@Company", m_Company)
		myPara(4).Size = 300
		myPara(5) = New SqlParameter("@ClickTracking", m_ClickTracking)
		myPara(6) = New SqlParameter("@OpenDetection", m_OpenDetection)
		myPara(7) = New SqlParameter("@FromEmail", m_FromEmail)
		myPara(8) = New SqlParameter("@FromName", m_FromName)
		myPara(9) = New SqlParameter("@RoleId", m_RoleId)
		myPara(10) = New SqlParameter("@DefaultUrl", m_DefaultUrl)
		myPara(10).Size = 300
		SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_UserAdd", myPara)
	End Sub

	'データベースからデータを読み込む
	Public Sub LoadData()
		' Reads the tblUser row whose UserId equals m_UserId, so UserId must be set first. If no
		' row matches, the loop never runs and every field keeps its earlier value.
		Dim dr As SqlDataReader

		Dim strSql As String
		strSql = "SELECT * FROM tblUser WHERE UserId = @UserId"
		dr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql, New SqlParameter("@UserId", m_UserId))
		' Each row read overwrites all fields, so if several rows came back the last one would
		' win.
		While dr.Read()
			' Nullable text columns go through DeNull, while UserName, Password, ClickTracking,
			' OpenDetection and RoleId are assigned directly and so rely on the column holding a
			' value.
			m_FirstName = DeNull(dr("FirstName"))
			m_LastName = DeNull(dr("LastName"))
			m_UserName = dr("UserName")
			m_Password = dr("Password")
			m_Company = DeNull(dr("Company"))
			m_ClickTracking = dr("ClickTracking")
			m_OpenDetection = dr("OpenDetection")
			m_FromEmail = DeNull(dr("FromEmail"))
			m_FromName = DeNull(dr("FromName"))
			m_RoleId = dr("RoleId")
			m_DefaultUrl = DeNull(dr("DefaultUrl"))
		End While
		dr.Close()
	End Sub

	Public Sub update()
		Dim myPara(11) As SqlParameter

		myPara(0) = New SqlParameter("@UserId", m_UserId)
		myPara(1) = New SqlParameter("@UserName", m_UserName)
		myPara(1).Size = 120
		myPara(2) = New SqlParameter("@Password", m_Password)
		myPara(2).Size = 50
		myPara(3) = New SqlParameter("@FirstName", m_FirstName)
		myPara(3).Size = 100
		myPara(4) = New SqlParameter("@LastName", m_LastName)
		myPara(4).Size = 100
		myPara(5) = New SqlParameter("@Company", m_Company)
		myPara(5).Size = 300
		myPara(6) = New SqlParameter("@ClickTracking", m_ClickTracking)
		myPara(7) = New SqlParameter("@OpenDetection", m_OpenDetection)
		myPara(8) = New SqlParameter("@FromEmail", m_FromEmail)
		myPara(9) = New SqlParameter("@FromName", m_FromName)
		myPara(10) = New SqlParameter("@RoleId", m_RoleId)
		myPara(11) = New SqlParameter("@DefaultUrl", m_DefaultUrl)
		myPara(11).Size = 300
		SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_UserUpdate", myPara)
	End Sub

	''' <summary>
	''' These backing fields are shared by the properties, Add, LoadData and update, and m_UserId is
	''' the key that LoadData and update depend on.
	''' </summary>
	Private m_UserName As String
	Private m_Password As String
	Private m_FirstName As String
	Private m_LastName As String
	Private m_Company As String
	Private m_ClickTracking As Boolean
	Private m_OpenDetection As Boolean
	Private m_FromEmail As String
	Private m_FromName As String
	Private m_RoleId As Integer
	Private m_DefaultUrl As String
	Private m_UserId As Integer
End Class
