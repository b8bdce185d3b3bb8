' Holds one mail campaign record and moves it to and from the database through SqlHelper. Add and
' Update send every field to the stored procedures Proc_CamAdd and Proc_CamUpdate, and LoadData
' reads a row of tblCampaign by CamId back into the fields. Each call sends whatever the fields
' hold. So CamId must be set before Update or LoadData, and the content fields before Add or
' Update.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class Campaign

    ''' <summary>
    ''' Key used by Update and LoadData; Add neither sends it nor reads a new value back.
    ''' </summary>
    Private m_CamId As Integer
    Private m_GroupId As Integer
    ''' <summary>
    ''' Sent only by Add; LoadData does not read it back.
    ''' </summary>
    Private m_OwnerId As Integer

    Private m_CamName As String
    Private m_Subject As String
    Private m_HtmlBody As String
    Private m_TextBody As String
    ''' <summary>
    ''' Filled by LoadData, but sent by neither Add nor Update.
    ''' </summary>
    Private m_IsLock As Boolean

    Private m_UseHtmlEditor As Boolean
    Private m_IsOk As Boolean = True
    Private m_ErrMsg As String = ""
    

    Public Property IsLock() As Boolean
        Get
            Return m_IsLock
        End Get
        Set(ByVal Value As Boolean)
            m_IsLock = Value
        End Set
    End Property
    Public Property CamId() As Integer
        Get
            Return m_CamId
        End Get
        Set(ByVal Value As Integer)
            m_CamId = Value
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
    Public Property OwnerId() As Integer
        Get
            Return m_OwnerId
        End Get
        Set(ByVal Value As Integer)
            m_OwnerId = Value
        End Set
    End Property

    Public Property CamName() As String
        Get
            Return m_CamName
        End Get
        Set(ByVal Value As String)
            m_CamName = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return m_Subject
        End Get
        Set(ByVal Value As String)
            m_Subject = Value
        End Set
    End Property
    Public Property HtmlBody() As String
        Get
            Return m_HtmlBody
        End Get
        Set(ByVal Value As String)
            m_HtmlBody = Value
        End Set
    End Property
    Public Property TextBody() As String
        Get
            Return m_TextBody
        End Get
        Set(ByVal Value As String)
            m_TextBody = Value
        End Set
    End Property

    Public Property UseHtmlEditor() As Boolean
        Get
            Return m_UseHtmlEditor
        End Get
        Set(ByVal Value As Boolean)
            m_UseHtmlEditor = Value
        End Set
    End Property

 

    Public Sub Add()
        ' Seven parameters at indices 0 to 6; no CamId is sent here.
        Dim parameters(6) As SqlParameter
        parameters(0) = New SqlParameter("@GroupId", m_GroupId)
        parameters(1) = New SqlParameter("@OwnerId", m_OwnerId)
        parameters(2) = New SqlParameter("@CamName", m_CamName)
        ' CamName and Subject are sized to 300 characters, so longer values are cut when sent.
        parameters(2).Size = 300
        parameters(3) = New SqlParameter("@Subject", m_Subject)
        parameters(3).Size = 300

        ' The bodies are typed NText, so their length is not limited by a size inferred from the
        ' value.
        parameters(4) = New SqlParameter("@HtmlBody", SqlDbType.NText)
        parameters(4).Value = m_HtmlBody

        parameters(5) = New SqlParameter("@TextBody", SqlDbType.NText)
        parameters(5).Value = m_TextBody

        parameters(6) = New SqlParameter("@UseHtmlEditor", m_UseHtmlEditor)
        ' strConnect is passed as the connection string; database errors come back as exceptions
        ' from SqlHelper.
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_CamAdd", parameters)

    End Sub

    Public Sub Update()
        Dim parameters(6) As SqlParameter
        ' Update names the row by CamId and sends neither OwnerId nor IsLock.
        parameters(0) = New SqlParameter("@CamId", m_CamId)
        parameters(1) = New SqlParameter("@GroupId", m_GroupId)
        parameters(2) = New SqlParameter("@CamName", m_CamName)
        parameters(2).Size = 300
        parameters(3) = New SqlParameter("@Subject", m_Subject)
        parameters(3).Size = 300

        parameters(4) = New SqlParameter("@HtmlBody", SqlDbType.NText)
        parameters(4).Value = m_HtmlBody

        parameters(5) = New SqlParameter("@TextBody", SqlDbType.NText)
        parameters(5).Value = m_TextBody

        parameters(6) = New SqlParameter("@UseHtmlEditor", m_UseHtmlEditor)
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_CamUpdate", parameters)

    End Sub
    Public Sub LoadData()
        ' CamId goes in as a parameter value rather than being joined into the SQL text.
        Dim strSql As String = "SELECT * FROM tblCampaign WHERE CamId = @CamId"
        Dim objdr As SqlDataReader
        objdr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSql, New SqlParameter("@CamId", m_CamId))
        ' With no matching row the fields keep their current values; with several rows, the last
        ' one read wins.
        While objdr.Read
            ' GroupId, UseHtmlEditor and IsLock are converted directly, without DeNull, so these
            ' columns must not be NULL.
            m_GroupId = objdr.Item("GroupId")
            m_CamName = DeNull(objdr.Item("CamName"))
            m_Subject = DeNull(objdr.Item("Subject"))
            m_HtmlBody = DeNull(objdr.Item("HtmlBody"))
            m_TextBody = DeNull(objdr.Item("TextBody"))
            m_UseHtmlEditor = objdr.Item("UseHtmlEditor")
            m_IsLock = objdr.Item("IsLock")
        End While
        objdr.Close()
    End Sub

   

End Class
