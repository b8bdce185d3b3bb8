' Holds the parts of one automatic reply: sender, recipient, subject, body and body format. An
' isEmpty flag starts True and has to be cleared by whatever code fills the fields.
Imports System
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports Microsoft.ApplicationBlocks.Data
Imports PraseUrl.PraseUrlLib

Public Class qqAutoResponder
    Private m_from As String
    Private m_subject As String
    Private m_strTo As String
    Private m_body As String
    ''' <summary>
    ''' Its values come from MailInfo.BodyFormatType; until set it holds the enum's default value.
    ''' </summary>
    Private m_EmailFormat As MailInfo.BodyFormatType
    Private m_IsEmpty As Boolean

    Public Property From() As String
        Get
            Return (m_from)
        End Get
        Set(ByVal Value As String)
            m_from = Value
        End Set
    End Property



    Public Property strTo() As String
        Get
            Return (m_strTo)
        End Get
        Set(ByVal Value As String)
            m_strTo = Value
        End Set
    End Property

    Public Property isEmpty() As Boolean
        Get
            Return (m_IsEmpty)
        End Get
        Set(ByVal Value As Boolean)
            m_IsEmpty = Value
        End Set
    End Property

    Public Property Body() As String
        Get
            Return (m_body)
        End Get
        Set(ByVal Value As String)
            m_body = Value
        End Set
    End Property


    Public Property EmailFormat() As MailInfo.BodyFormatType
        Get
            Return (m_EmailFormat)
        End Get
        Set(ByVal Value As MailInfo.BodyFormatType)
            m_EmailFormat = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return (m_subject)
        End Get
        Set(ByVal Value As String)
            m_subject = Value
        End Set
    End Property

    Public Sub New()
        m_IsEmpty = True

    End Sub

End Class
