Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO

'リストへのインポート処理クラスです。
Public Class ProcessImport
	'ファイル形式の列挙
	Enum FileFormat
		''' <summary>
		''' Format stores these values as integers, and ImportData picks the Excel path for 1 and
		''' the CSV path for 2.
		''' </summary>
		excel = 1
		csv = 2
	End Enum

#Region "Property"

	'重複データを上書きしますか？
	Public Property ReplaceExisting() As Boolean
		Get
			Return m_ReplaceExisting
		End Get
		Set(ByVal Value As Boolean)
			m_ReplaceExisting = Value
		End Set
	End Property

	'カテゴリ
	Public Property CategoryId() As Integer
		Get
			Return m_CategoryId
		End Get
		Set(ByVal Value As Integer)
			m_CategoryId = Value
		End Set
	End Property

	'グループID
	Public Property GroupId() As Integer
		Get
			Return m_GroupId
		End Get
		Set(ByVal Value As Integer)
			m_GroupId = Value
		End Set
	End Property

	'インポートしようとしてデータ所蔵するファイル名
	Public Property FullFileName() As String
		Get
			Return m_FullFileName
		End Get
		Set(ByVal Value As String)
			m_FullFileName = Value
		End Set
	End Property

	'ファイル形式
	Public Property Format() As String
		Get
			Return m_Format
		End Get
		Set(ByVal Value As String)
			' The incoming string is converted through FileFormat to its number, so "2" stores 2
			' and selects CSV. The getter returns the number as text, and a non-numeric string
			' fails here.
			m_Format = CType(Value, FileFormat)
		End Set
	End Property
#End Region

#Region "Method"

	''データインポート
	Sub ImportData()
		' Any other value, including the default 0, makes ImportData do nothing.
		If m_Format = FileFormat.excel Then
			ImportExcel()
		ElseIf m_Format = FileFormat.csv Then
			ImportCsv()
		End If
	End Sub

	''' <summary>
	''' Adds each row of Sheet1 as a Subscriber, then deletes the file and possibly its folder.
	''' </summary>
	Private Sub ImportExcel()
		Dim strConn As String
		Dim strSql As String
		Dim objCmd As OleDbCommand
		Dim objConn As OleDbConnection
		Dim objDr As OleDbDataReader

		Dim strFirstName As String
		Dim strLastName As String
		Dim strCompany As String
		Dim strAddress As String
		Dim strCity As String
		Dim strCountry As String
		Dim strEmailAddress As String
		Dim strOtherInfo1 As String
		Dim strOtherInfo2 As String
		Dim strPostCode As String
		Dim blnIsHtml As Boolean = True
		Dim strReceiveHtml As String
		Dim strSex As String

		' Jet 4.0 with Excel 8.0 reads the sheet as a table whose column names come from the first
		' row, which must hold every name read below.
		strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_FullFileName & ";Extended Properties=Excel 8.0;"

		Try
			strSql = "Select * from [Sheet1$]"
			objConn = New OleDbConnection(strConn)
			objCmd = New OleDbCommand(strSql, objConn)
			objConn.Open()

			objDr = objCmd.ExecuteReader()

			' A missing column throws here, outside the per-row Try, so the outer Catch logs it
			' and the whole import ends.
			While objDr.Read
				strFirstName = DeNull(objDr("FirstName"))
				strLastName = DeNull(objDr("LastName"))
				strCompany = DeNull(objDr("Company"))
				strAddress = DeNull(objDr("Address"))
				strPostCode = DeNull(objDr("PostCode"))
				strCity = DeNull(objDr("City"))
				strCountry = DeNull(objDr("Country"))
				strOtherInfo1 = DeNull(objDr("OtherInfo1"))
				strOtherInfo2 = DeNull(objDr("OtherInfo2"))
				strEmailAddress = DeNull(objDr("EmailAddress"))

				' A blank ReceiveHtml means HTML, and no, not or false in any case, or exactly 0,
				' mean plain text. Any other value, such as yes, means HTML.
				If DeNull(objDr("ReceiveHtml")) = "" Then
					blnIsHtml = True
				Else
					strReceiveHtml = DeNull(objDr("ReceiveHtml"))
					If strReceiveHtml.ToLower = "no" Or strReceiveHtml = "0" Or strReceiveHtml.ToLower = "not" Or strReceiveHtml.ToLower = "false" Then
						blnIsHtml = False
					Else
						blnIsHtml = True
					End If
				End If

				' Sex becomes a number kept as text: blank gives 3, a value starting with m gives
				' 1, then one starting with f gives 0, and anything else gives 2. So Female gives
				' 0 and Unknown gives 2.
				If DeNull(objDr("Sex")) = "" Then
					strSex = 3
				Else
					strSex = DeNull(objDr("Sex"))
					If strSex.ToLower = "male" Or strSex.ToLower.StartsWith("m") Then
						strSex = 1
					Else
						If strSex.ToLower = "female" Or strSex.ToLower.StartsWith("f") Then
							strSex = 0
						Else
							strSex = 2
						End If
					End If
				End If

				' An error from one subscriber is logged, and the loop moves on to the next row.
				Try
					Dim p As New Subscriber

					p.GroupId = GroupId
					p.FirstName = strFirstName
					p.LastName = strLastName
					p.Company = strCompany
					p.Address = strAddress
					p.PostCode = strPostCode
					p.City = strCity
					p.Country = strCountry
					p.OtherInfo1 = strOtherInfo1
					p.OtherInfo2 = strOtherInfo2
					p.EmailAddress = strEmailAddress
					p.ReplaceExisting = m_ReplaceExisting
					p.CategoryId = m_CategoryId
					p.isHtml = blnIsHtml
					p.Sex = CType(strSex, Integer)
					p.Add()
					p = Nothing
				Catch exp As Exception
					qqLog.AddLog(exp.Message)
				End Try
			End While

			objDr.Close()
			objConn.Dispose()
			objConn = Nothing
		Catch exp As System.Exception
			qqLog.AddLog(exp.Message())
		End Try
		' This pause and the deletions below sit outside the Try, so they run whether or not the
		' import succeeded.
		System.Threading.Thread.Sleep(10000)

		Try
			File.Delete(m_FullFileName)
		Catch exp As Exception
			qqLog.AddLog("delete file failed: " & exp.Message)
		End Try

		Dim str As String
		' Left keeps the characters before the last backslash, so C:\data\qqImport1\list.xls gives
		' C:\data\qqImport1.
		str = Left(m_FullFileName, m_FullFileName.LastIndexOf("\"))
		' The match is case-insensitive over the whole folder path, and a match deletes that
		' folder with all its contents.
		If str.ToLower.IndexOf("qqimport") <> -1 Then
			Try
				Directory.Delete(str, True)
			Catch exp As Exception
				qqLog.AddLog("delete file failed: " & exp.Message)
			End Try
		End If
	End Sub

	'Csvファイルのインポート
	Private Sub ImportCsv()
		' Treats each whole line as one address. Lines passing IsValidEmail go to InsertEmail, and
		' the file and folder are then removed as in ImportExcel.
		Dim objStreamReader As StreamReader
		Dim strFolderPath As String
		Dim strResult As String = "initial content"

		' read each line and import the valid email addresses

		objStreamReader = File.OpenText(m_FullFileName)

		Do
			strResult = objStreamReader.ReadLine
			If IsValidEmail(strResult) Then
				InsertEmail(strResult)
			End If
		Loop While strResult IsNot Nothing

		objStreamReader.Close()
		objStreamReader = Nothing
		System.Threading.Thread.Sleep(10000)
		Try
			File.Delete(m_FullFileName)
		Catch exp As Exception
			qqLog.AddLog(exp.Message)
		End Try

		'delete qqImport folder
		strFolderPath = Left(m_FullFileName, m_FullFileName.LastIndexOf("\"))
		If strFolderPath.ToLower.IndexOf("qqimport") <> -1 Then
			Try
				Directory.Delete(strFolderPath, True)
			Catch exp As Exception
				qqLog.AddLog("delete file failed: " & exp.Message)
			End Try
		End If
	End Sub

	'Csvからのインポートは最も簡単な場合であり、メールなリストのみインポートします。
	Public Sub InsertEmail(ByVal strInput As String)
		'appendEmail
		Dim objSubscriber As Subscriber
		' Only group, address, replace flag and category are set before Subscriber.ImportCsv runs.
		objSubscriber = New Subscriber
		objSubscriber.GroupId = GroupId
		objSubscriber.EmailAddress = strInput
		objSubscriber.ReplaceExisting = m_ReplaceExisting
		objSubscriber.CategoryId = m_CategoryId
		objSubscriber.ImportCsv()
		objSubscriber = Nothing
	End Sub
#End Region


	Private m_GroupId As Integer = 0			'グループID
	Private m_FullFileName As String = Nothing	'インポートしようとしてファイル名
	Private m_Format As Integer = 0		'ファイル形式
	Private m_ReplaceExisting As Boolean
	Private m_CategoryId As Integer = 0	'カテゴリID
End Class
