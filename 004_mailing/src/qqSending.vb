' Sends one mailing run, identified by SentId, to every recipient the database returns for it.
' SendCampaign first calls GetSetting, which loads the global SMTP and application settings and
' this run's campaign options into fields. It then loads the campaign's subject and bodies once
' and, when enabled, rewrites links into redirect URLs (PraseLink and PraseTextLink, each link
' registered through InsertLink) and adds an open-tracking image. For each recipient row it merges
' the ##FIELD## placeholders, sends through a new qqSmtp object and records success, a bad address
' or an error. SentId and isRetry must be set before SendCampaign, because every query and stored
' procedure here keys on them.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions

Public Class qqSending
    ''' <summary>
    ''' Key of the mailing run. It is passed to every stored procedure in this class and selects the
    ''' vwSentInfo row in GetSetting.
    ''' </summary>
    Private m_SentId As Integer
    ''' <summary>
    ''' When True, the retry stored procedures are used both to pick recipients and to record
    ''' successful sends.
    ''' </summary>
    Private m_isRetry As Boolean = False
    Private OpenDetection As Boolean
    Private ClickTracking As Boolean
    Private AutoBounced As Boolean
    Private FromName As String
    Private FromEmail As String
    ''' <summary>
    ''' Read by the Select Case in SendCampaign: 1 multipart, 2 HTML only, 3 text only, 4 chosen per
    ''' recipient from its isHtml flag. Value 2 also skips building and tracking a text body.
    ''' </summary>
    Private EmailFormat As Integer
    Private CamId As Integer
    Private GroupId As Integer
    Private ReplyToEmail As String
    Private ReturnEmail As String
    ''' <summary>
    ''' Master switch from enumSetting. When it is off, GetSetting clears the per-run AutoBounced.
    ''' </summary>
    Private GlobalAutoBounced As Boolean
    Private SmtpServer As String
    Private SmtpUser As String
    Private SmtpPass As String
    Private ApplicationUrl As String
    ''' <summary>
    ''' Appended directly after the email id in the bounce address, with no separator added, so the
    ''' setting itself must supply whatever follows the id.
    ''' </summary>
    Private CatchAllDomain As String
    ''' <summary>
    ''' Set by PraseLink before its Regex.Replace and read by ReplaceLink during that replace. It is
    ''' empty when the HTML has no base tag.
    ''' </summary>
    Private BaseUrl As String
    Private NrOfEmailSent As Integer = 0
    Property SentId() As Integer
        Get
            Return m_SentId
        End Get
        Set(ByVal Value As Integer)
            Me.m_SentId = Value
        End Set
    End Property
    Property isRetry() As Boolean
        Get
            Return m_isRetry
        End Get
        Set(ByVal Value As Boolean)
            Me.m_isRetry = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts True and is cleared only when an SMTP-level failure aborts the loop. It decides
    ''' whether the run is marked complete at the end of SendCampaign.
    ''' </summary>
    Dim BatchComplete As Boolean = True
    ''' <summary>
    ''' Fills the setting and run fields from two queries. Each While loop overwrites the fields per
    ''' row, so the last row wins. If vwSentInfo returns no row for m_SentId, CamId, GroupId and
    ''' EmailFormat stay 0.
    ''' </summary>
    Private Sub GetSetting()
        Dim sSqlCmd As String
        Dim reader1 As SqlDataReader
        Dim reader2 As SqlDataReader
        sSqlCmd = "SELECT * FROM enumSetting"
        reader1 = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sSqlCmd)
        While reader1.Read
            SmtpServer = DeNullString(reader1("SmtpServer"))
            SmtpUser = DeNullString(reader1("SmtpUser"))
            SmtpPass = DeNullString(reader1("SmtpPass"))
            ApplicationUrl = DeNullString(reader1("ApplicationUrl"))
            CatchAllDomain = DeNullString(reader1("CatchAllDomain"))
            GlobalAutoBounced = CBool(reader1("AutoBounced"))
        End While
        reader1.Close()
        sSqlCmd = "SELECT * FROM vwSentInfo WHERE SentId ='" & m_SentId & "'"
        reader2 = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sSqlCmd)
        While reader2.Read
            OpenDetection = CBool(reader2("OpenDetection"))
            ClickTracking = CBool(reader2("ClickTracking"))
            AutoBounced = CBool(reader2("AutoBounced"))
            FromName = DeNullString(reader2("FromName"))
            FromEmail = CStr(reader2("FromEmail"))
            ReplyToEmail = DeNullString(reader2("ReplyToEmail"))
            EmailFormat = CInt(reader2("EmailFormat"))
            CamId = CInt(reader2("CamId"))
            GroupId = CInt(reader2("GroupId"))
        End While
        reader2.Close()
        ' Bounce addresses are used only when both the global setting and this run enable them.
        If GlobalAutoBounced = False Then
            AutoBounced = False
        End If
        ' Drops one trailing slash or backslash so later code can join ApplicationUrl and a path
        ' with "/" without doubling it.
        If (ApplicationUrl.EndsWith("/")) Or (ApplicationUrl.EndsWith("\")) Then
            ApplicationUrl = ApplicationUrl.Substring(0, ApplicationUrl.Length - 1)
        End If
    End Sub
    ''' <summary>
    ''' Rewrites every anchor href in the HTML to a tracked redirect. It first takes the base URL,
    ''' with one trailing slash removed, so ReplaceLink can resolve relative links. It then calls
    ''' ReplaceLink once per anchor match.
    ''' </summary>
    Private Function PraseLink(ByVal strHtmlBody As String) As String
        PraseLink = strHtmlBody
        BaseUrl = Me.GetBaseUrl(strHtmlBody)
        If BaseUrl <> "" Then
            If (BaseUrl.EndsWith("/")) Or (BaseUrl.EndsWith("\")) Then
                BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
            End If
        End If
        ' Matches from "<a" to the href value. The value may be in double quotes, in single
        ' quotes, or unquoted up to whitespace or ">", and the three alternatives share the group
        ' name strUrl.
        Dim patLink As String = "<a\s.*?href\s*=\s*(""(?<strUrl>\S.*?)""|'(?<strUrl>\S.*?)'|(?<strUrl>.*?)[\s\>])"
        PraseLink = Regex.Replace(PraseLink, patLink, New MatchEvaluator(AddressOf ReplaceLink), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function
    ''' <summary>
    ''' Returns the anchor text with its URL swapped for the redirect address. Targets starting with
    ''' mailto or javascript, and any target containing the unsubscribe placeholder, are returned
    ''' unchanged. That leaves the placeholder intact for the per-recipient merge.
    ''' </summary>
    Private Function ReplaceLink(ByVal m As Match) As String
        ReplaceLink = m.Value
        Dim sTarget As String = m.Groups("strUrl").Value
        If sTarget.ToLower.StartsWith("mailto") Or sTarget.ToUpper.IndexOf("##UNSUBSCRIBE##") <> -1 Or sTarget.ToLower.StartsWith("javascript") Then Return ReplaceLink
        Dim sReplace As String
        Dim strFullUrl As String
        If (BaseUrl <> "") And (sTarget.ToLower.IndexOf("http://") = -1) And (sTarget.ToLower.IndexOf("https://") = -1) Then
            Dim sRe As String = sTarget
            Dim sRoot As String = BaseUrl
            If (sRe.StartsWith("/")) Or (sRe.StartsWith("\")) Then
                sRe = sRe.Substring(1)
                ' A root-relative link starts at the host of the base, not at its folder.
                sRoot = Regex.Replace(BaseUrl, "^(\w+://[^/\\]*).*$", "$1")
            End If
            strFullUrl = sRoot & "/" & sRe
        Else
            strFullUrl = sTarget
        End If
        Dim lLinkId As Integer
        ' Each matched link is stored, both the raw target and the resolved URL, and the returned
        ' id is placed in the redirect. Because this runs on the template, a link is stored once
        ' per run, not once per recipient.
        lLinkId = InsertLink(CamId, sTarget, strFullUrl)
        ' ##EmailId## stays a placeholder here. SendCampaign replaces it per recipient, so the
        ' redirect can tell which recipient clicked.
        sReplace = ApplicationUrl & "/" & "mr.aspx?l=" & lLinkId & "&e=##EmailId##"
        ' Replaces every case-insensitive occurrence of the target inside this match only, leaving
        ' the rest of the tag as it was.
        ReplaceLink = Replace(ReplaceLink, sTarget, sReplace, 1, -1, CompareMethod.Text)
    End Function
    Private Function InsertLink(ByVal sCamId As Integer, ByVal sUrl As String, ByVal sFullUrl As String) As Integer
        Dim params(3) As SqlParameter
        params(0) = New SqlParameter("@CamId", sCamId)
        params(1) = New SqlParameter("@Url", sUrl)
        params(1).Size = 500
        params(2) = New SqlParameter("@FullUrl", sFullUrl)
        params(2).Size = 500
        params(3) = New SqlParameter("@LinkId", SqlDbType.Int)
        params(3).Direction = ParameterDirection.Output
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_LinkAdd", params)
        InsertLink = params(3).Value
    End Function
    ''' <summary>
    ''' Pads the text with a space on each side so a link at the very start or end still has the
    ''' whitespace the pattern requires around it.
    ''' </summary>
    Private Function PraseTextLink(ByVal strTextBody As String) As String
        PraseTextLink = " " & strTextBody & " "
        Dim patLink As String = "([\s\n](?<strLink>http\:\/\/.*?\..*?)[\s\r]|(?<strLink>http\:\/\/.*?\..*?)[\s\r])"
        PraseTextLink = Regex.Replace(PraseTextLink, patLink, New MatchEvaluator(AddressOf ReplaceTextlink), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' Removes the leading pad space added above.
        PraseTextLink = PraseTextLink.Substring(1, PraseTextLink.Length - 1)
    End Function
    ''' <summary>
    ''' Text counterpart of ReplaceLink. The URL is stored as both raw and full URL, since
    ''' plain-text links are not resolved against a base.
    ''' </summary>
    Private Function ReplaceTextlink(ByVal m As Match) As String
        ReplaceTextlink = m.Value
        Dim sTarget As String = m.Groups("strLink").Value
        If sTarget.EndsWith(".") Or sTarget.EndsWith(";") Or sTarget.EndsWith(",") Then
            sTarget = sTarget.Substring(0, sTarget.Length - 1)
        End If
        Dim strFullUrl As String
        strFullUrl = sTarget
        Dim lLinkId As Integer
        lLinkId = InsertLink(CamId, sTarget, strFullUrl)
        Dim sReplace As String
        sReplace = ApplicationUrl & "/" & "mr.aspx?l=" & lLinkId & "&e=##EmailId##"
        ReplaceTextlink = Replace(ReplaceTextlink, sTarget, sReplace, 1, -1, CompareMethod.Text)
    End Function
    ''' <summary>
    ''' Returns the href of the first base tag, with the same three quoting forms as the anchor
    ''' pattern, or "" when there is none.
    ''' </summary>
    Private Function GetBaseUrl(ByVal strHtml As String) As String
        GetBaseUrl = ""
        Dim patBase As String = "<base\s*href\s*=\s*(""(?<strUrl>\S.*?)""|'(?<strUrl>\S.*?)'|(?<strUrl>.*?)[\s\>])"
        Dim mtch As Match = Regex.Match(strHtml, patBase, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If mtch.Success Then
            GetBaseUrl = mtch.Groups("strUrl").Value
        End If
    End Function
    ''' <summary>
    ''' ASCIIEncoding turns each non-ASCII character into "?" on encoding. The round-tripped string
    ''' therefore equals the input only when every character is ASCII.
    ''' </summary>
    Private Function isAscii(ByVal strText As String) As Boolean
        Dim myEncoder As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding
        Dim myASCIIBytes As Byte() = myEncoder.GetBytes(strText)
        Dim strAscii As String = myEncoder.GetString(myASCIIBytes)
        If (strAscii = strText) Then
            isAscii = True
        Else
            isAscii = False
        End If
    End Function
    ''' <summary>
    ''' Marks the recipient as having an invalid address for this run. SendCampaign sends nothing to
    ''' such a recipient.
    ''' </summary>
    Private Sub UpdateBadEmail(ByVal sEmailId As Integer)
        Dim params(1) As SqlParameter
        params(0) = New SqlParameter("@EmailId", sEmailId)
        params(1) = New SqlParameter("@SentId", Me.m_SentId)
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_BadEmail", params)
    End Sub
    ''' <summary>
    ''' Records a successful send. The retry flag picks which of the two status procedures runs.
    ''' </summary>
    Private Sub StatusUpdate(ByVal sEmailId As Integer, ByVal sSentId As Integer, ByVal sIsRetry As Boolean)
        Dim sStoredProc As String
        If sIsRetry Then
            sStoredProc = "Proc_SendingRetryStatusUpdate"
        Else
            sStoredProc = "Proc_SendingStatusUpdate"
        End If
        Dim params(1) As SqlParameter
        params(0) = New SqlParameter("@SentId", sSentId)
        params(1) = New SqlParameter("@EmailId", sEmailId)
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, sStoredProc, params)
    End Sub
    ''' <summary>
    ''' Records a failure for one recipient. Unlike SmtpErrorRollBack, it lets the loop continue
    ''' with the next recipient.
    ''' </summary>
    Private Sub InsertErrLog(ByVal sEmailId As Integer, ByVal sSentId As Integer)
        Dim params(1) As SqlParameter
        params(0) = New SqlParameter("@SentId", sSentId)
        params(1) = New SqlParameter("@EmailId", sEmailId)
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SentErrAdd", params)
    End Sub
    ''' <summary>
    ''' Called when the SMTP server itself fails, just before the loop is abandoned.
    ''' </summary>
    Private Sub SmtpErrorRollBack(ByVal sSentId As Integer)
        Dim params(0) As SqlParameter
        params(0) = New SqlParameter("@SentId", sSentId)
        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SendingRollBack", params)
    End Sub
    ''' <summary>
    ''' Sends the whole run. Template work, meaning text generation, link rewriting and the tracking
    ''' image, happens once before the recipient loop. Placeholder merging happens per recipient
    ''' inside it, and that order is required because the earlier steps insert ##EmailId##
    ''' placeholders that the merge fills in.
    ''' </summary>
    Public Sub SendCampaign()
        ' Must run first: CamId in the campaign query and all of the option flags below come from
        ' it.
        GetSetting()
        Dim strHtmlBody, strTextBody, sStoredProc As String
        Dim sCharSet As String
        Dim sCTE As qqSmtp.ContentEncoding
        Dim strBase As String
        Dim sHtml
        strHtmlBody = ""
        strTextBody = ""
        Dim sSqlCmd
        Dim reader1, reader2 As SqlDataReader
        Dim iEmailId As Integer
        Dim sEmailAddress, sReturnEmail As String
        Dim bisHtml As Boolean
        Dim params(0) As SqlParameter
        Dim SentBody As String
        Dim sSubject As String = ""
        Dim sUnsubscribeUrl As String
        'By InitTag
        sSqlCmd = "SELECT Subject, HtmlBody, TextBody FROM tblCampaign WHERE CamId='" & CamId & "'"
        reader1 = SqlHelper.ExecuteReader(strConnect, CommandType.Text, sSqlCmd)
        While reader1.Read
            sSubject = DeNullString(reader1("Subject"))
            strHtmlBody = DeNullString(reader1("HtmlBody"))
            strTextBody = DeNullString(reader1("TextBody"))
        End While
        reader1.Close()
        ' Builds a text body from the HTML with RemoveTag whenever the format can use text and the
        ' campaign has none. HTML-only runs (format 2) skip this.
        If (Me.EmailFormat <> 2) And (strTextBody = "") Then
            Dim rmTg As RemoveTag = New RemoveTag
            rmTg.HtmlBody = strHtmlBody
            strTextBody = rmTg.ReturnText
            rmTg = Nothing
        End If
        'End by

        If (Me.ReplyToEmail = "") Or (Not IsValidEmail(Me.ReplyToEmail)) Then
            Me.ReplyToEmail = Me.FromEmail
        End If

        'By PraseLink//
        If Me.ClickTracking = True Then
            If strHtmlBody <> "" Then
                strHtmlBody = PraseLink(strHtmlBody)
            End If
            ' Text links are tracked for every format except HTML-only, matching the condition
            ' under which a text body exists.
            If Me.EmailFormat <> 2 Then
                strTextBody = PraseTextLink(strTextBody)
            End If
        End If

        'By TrackingImage//
        If Me.OpenDetection = True Then
            Dim patImgEnd As String
            ' The image URL carries the campaign id and an ##EmailId## placeholder, so each
            ' recipient's open can be told apart after the merge.
            patImgEnd = "<img src=""" & Me.ApplicationUrl & "/img.aspx?c=" & Me.CamId & "&e=##EmailId##" & """" & ">"
            Dim iBodyEnd As Integer
            iBodyEnd = strHtmlBody.ToLower.LastIndexOf("</body>")
            ' With no closing body tag the image is appended at the end. Otherwise it is inserted
            ' before every case-insensitive "</body>"; LastIndexOf is used only to test whether
            ' one exists.
            If iBodyEnd = -1 Then
                strHtmlBody = strHtmlBody & patImgEnd
            Else
                strHtmlBody = Replace(strHtmlBody, "</body>", patImgEnd & "</body>", 1, -1, CompareMethod.Text)
            End If
        End If

        ' Charset is chosen from the template before personalisation and raised to utf-8 per
        ' recipient below when a merged field, the subject or the sender name is not ASCII. Both
        ' branches use quoted-printable.
        SentBody = strHtmlBody & strTextBody
        If isAscii(SentBody) Then
            sCharSet = "us-ascii"
            sCTE = qqSmtp.ContentEncoding.QuotedPrintable
        Else
            sCharSet = "utf-8"
            sCTE = qqSmtp.ContentEncoding.QuotedPrintable
        End If
        params(0) = New SqlParameter("@SentId", Me.m_SentId)
        ' Retry runs fetch their recipients through a different procedure. The reader stays open
        ' for the whole send loop.
        If Me.m_isRetry = True Then
            sStoredProc = "Proc_SendingRetryGetEmail"
        Else
            sStoredProc = "Proc_SendingGetEmail"
        End If
        reader2 = SqlHelper.ExecuteReader(strConnect, sStoredProc, params)
        While reader2.Read
            iEmailId = CInt(reader2("EmailId"))
            sEmailAddress = DeNullString(reader2("EmailAddress"))
            bisHtml = CBool(reader2("isHtml"))
            ' Invalid addresses are flagged and skipped through the nextOne label, without logging
            ' an error.
            If Not IsValidEmail(sEmailAddress) Then
                UpdateBadEmail(iEmailId)
                GoTo nextOne
            End If
            If Not Me.AutoBounced Then
                sReturnEmail = Me.FromEmail
            Else
                ' The bounce address encodes group and recipient: GroupId 7 and EmailId 42 give
                ' news-g7e-42 followed by the CatchAllDomain text. If that result fails
                ' validation, the sender address is used instead.
                sReturnEmail = "news-g" & Me.GroupId & "e-" & iEmailId & Me.CatchAllDomain
                If Not IsValidEmail(sReturnEmail) Then
                    sReturnEmail = Me.FromEmail
                End If
            End If
            Dim oSmtp As qqSmtp
            ' A new qqSmtp is created for every recipient, so no header, body or charset set for
            ' one message carries over to the next.
            oSmtp = New qqSmtp
            oSmtp.CharSet = sCharSet
            oSmtp.ContentTransferEncoding = sCTE
            oSmtp.From = Me.FromEmail
            oSmtp.FromName = Me.FromName
            oSmtp.strReturn = sReturnEmail
            oSmtp.Subject = sSubject
            oSmtp.To = sEmailAddress
            oSmtp.ReplyTo = Me.ReplyToEmail
            Select Case Me.EmailFormat
                Case 1
                    oSmtp.EmailFormat = qqSmtp.MailFormat.mime
                Case 2
                    oSmtp.EmailFormat = qqSmtp.MailFormat.html
                Case 3
                    oSmtp.EmailFormat = qqSmtp.MailFormat.text
                ' Format 4 decides per recipient. HTML readers get multipart when a text body
                ' exists and HTML only otherwise, while the rest get text. Any EmailFormat outside
                ' 1 to 4 leaves qqSmtp's own default.
                Case 4
                    If bisHtml Then
                        If strTextBody <> "" Then
                            oSmtp.EmailFormat = qqSmtp.MailFormat.mime
                        Else
                            oSmtp.EmailFormat = qqSmtp.MailFormat.html
                        End If
                    Else
                        oSmtp.EmailFormat = qqSmtp.MailFormat.text
                    End If
            End Select
            'By InitUnsubscribeUrl//
            sHtml = strHtmlBody
            ' Built per recipient because it carries the encrypted email id. It replaces
            ' ##UNSUBSCRIBE## below, which ReplaceLink deliberately left untracked.
            sUnsubscribeUrl = Me.ApplicationUrl & "/Optout.aspx?g=" & Me.GroupId & "&c=" & Me.CamId & "&e=" & Encrypt(reader2("EmailId"))
            'Initial Text//
            Dim sText As String

            'Initial Text//

            'By InitBodyText//
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*EmailId\s*\#\#", CType(reader2("EmailId"), String), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*EMAILADDRESS\s*\#\#", DeNullString(reader2("EmailAddress")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*FIRSTNAME\s*\#\#", DeNullString(reader2("FirstName")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*LASTNAME\s*\#\#", DeNullString(reader2("LastName")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*COMPANY\s*\#\#", DeNullString(reader2("Company")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*ADDRESS\s*\#\#", DeNullString(reader2("Address")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*POSTCODE\s*\#\#", DeNullString(reader2("PostCode")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*CITY\s*\#\#", DeNullString(reader2("City")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*COUNTRY\s*\#\#", DeNullString(reader2("Country")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*OTHERINFO1\s*\#\#", DeNullString(reader2("OtherInfo1")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*OTHERINFO2\s*\#\#", DeNullString(reader2("OtherInfo2")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sHtml = System.Text.RegularExpressions.Regex.Replace(sHtml, "\#\#\s*UNSUBSCRIBE\s*\#\#", sUnsubscribeUrl, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)

            ' The text body gets the same placeholder replacements as the HTML body, in the same
            ' order.
            sText = strTextBody
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*EmailId\s*\#\#", CType(reader2("EmailId"), String), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*EMAILADDRESS\s*\#\#", DeNullString(reader2("EmailAddress")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*FIRSTNAME\s*\#\#", DeNullString(reader2("FirstName")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*LASTNAME\s*\#\#", DeNullString(reader2("LastName")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*COMPANY\s*\#\#", DeNullString(reader2("Company")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*ADDRESS\s*\#\#", DeNullString(reader2("Address")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*POSTCODE\s*\#\#", DeNullString(reader2("PostCode")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*CITY\s*\#\#", DeNullString(reader2("City")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*COUNTRY\s*\#\#", DeNullString(reader2("Country")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*OTHERINFO1\s*\#\#", DeNullString(reader2("OtherInfo1")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*OTHERINFO2\s*\#\#", DeNullString(reader2("OtherInfo2")), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            sText = System.Text.RegularExpressions.Regex.Replace(sText, "\#\#\s*UNSUBSCRIBE\s*\#\#", sUnsubscribeUrl, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            oSmtp.HtmlBody = sHtml
            oSmtp.TextBody = sText
            ' Raises the charset to utf-8 when this recipient's merged content, the subject or the
            ' sender name contains non-ASCII characters.
            If Not isAscii(sSubject & Me.FromName & sHtml & sText) Then oSmtp.CharSet = "utf-8"
            oSmtp.Server = Me.SmtpServer
            ' SMTP credentials are set only when both user and password are non-empty. Otherwise
            ' the send goes out without them.
            If Not (Me.SmtpUser = "") And Not (Me.SmtpPass = "") Then
                oSmtp.SmtpUser = Me.SmtpUser
                oSmtp.SmtpPass = Me.SmtpPass
            End If
            Try
                oSmtp.SendMail()
                ' Only a successful send updates the recipient's status. A recipient-level failure
                ' is logged and recorded, and the loop moves on.
                If oSmtp.isOk Then
                    StatusUpdate(iEmailId, Me.m_SentId, Me.m_isRetry)
                Else
                    qqLog.AddLog(oSmtp.ErrDes)
                    ' A server-level failure rolls back the run and leaves the loop, so no later
                    ' recipient is tried and the run is not marked complete.
                    If oSmtp.isSmtpProblem Then
                        SmtpErrorRollBack(Me.m_SentId)
                        BatchComplete = False
                        Exit While
                    Else
                        InsertErrLog(iEmailId, Me.m_SentId)
                    End If
                End If
            Catch ex As Exception
                qqLog.AddLog(ex.Message)
                InsertErrLog(iEmailId, Me.m_SentId)
            Finally
                oSmtp = Nothing
            End Try
' Jump target for skipped invalid addresses, which moves on to the next reader row.
nextOne:
        End While
        reader2.Close()
        ' The run is marked complete only when the loop ended without an SMTP-level failure.
        If BatchComplete Then
            Dim param(0) As SqlParameter
            param(0) = New SqlParameter("@SendId", SentId)
            SqlHelper.ExecuteNonQuery(strConnect, "Proc_SendingBatchComplete", param)
        End If
    End Sub
End Class
