Namespace PraseUrlLib

    ''' <summary>
    ''' Describes a mail; BodyFormatType names the body formats, as the senders' MailFormat does.
    ''' </summary>
    Public Class MailInfo
        Public Enum BodyFormatType
            Initial
            text
            html
            mime
        End Enum
    End Class
End Namespace
