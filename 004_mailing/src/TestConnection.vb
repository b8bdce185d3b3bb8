' Checks whether an OLE DB connection string can be opened: set ConnectionString, call TestOle,
' then read IsOk and ErrMsg.
Imports System.Data.OleDb

Public Class TestConnection

    #Region " Property "
    ''' <summary>
    ''' Starts True and TestOle only ever sets it False, so an instance reused after a failure keeps
    ''' reporting the failure.
    ''' </summary>
    Private m_IsOk As Boolean = True
    Public Property IsOk() As Boolean
        Get
            Return m_IsOk
        End Get
        Set(ByVal Value As Boolean)
            m_IsOk = Value
        End Set
    End Property

    Private m_ErrMsg As String = ""
    Public Property ErrMsg() As String
        Get
            Return m_ErrMsg
        End Get
        Set(ByVal Value As String)
            m_ErrMsg = Value
        End Set
    End Property

    Private m_ConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal Value As String)
            m_ConnectionString = Value
        End Set
    End Property
    #End Region


    Public Sub TestOle()
        Dim cn As New OleDbConnection
        Try
            cn.ConnectionString = m_ConnectionString
            ' Any exception from Open is caught, and its message is kept in ErrMsg instead of
            ' propagating.
            cn.Open()
            cn.Dispose()
        Catch ex As Exception
            m_IsOk = False
            m_ErrMsg = ex.Message
        End Try
    End Sub
End Class
