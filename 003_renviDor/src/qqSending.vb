' Sends one campaign mailing, identified by SentId, to its recipient list and records each outcome
' through stored procedures. SendCampaign drives everything: it calls GetSetting to load server
' settings and the group's sending options, optionally checks the SMTP login, loads the campaign
' bodies, rewrites links for click tracking, adds an open-tracking image and picks one charset and
' transfer encoding. It then fetches the recipients, fills the ## placeholders for each one and
' sends each mail either inline through qqSmtp or on the thread pool through qqSmtpMulti. It waits
' for all queued sends before marking the batch complete. SentId, and isRetry when resending, must
' be set before SendCampaign, because GetSetting and the recipient query read them.
Imports System
Imports System.Web.Mail
Imports System.Data
Imports System.ServiceProcess
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Threading

''' <summary>
''' One instance handles one sending. The fields filled by GetSetting are shared by every later
''' step, and BaseUrl is set by PraseLink for ReplaceLink to read during the same regex replace.
''' </summary>
Public Class qqSending
    ''' <summary>
    ''' Key of the tblCamSent row for this sending. GetSetting looks up the group and campaign with
    ''' it, and every status procedure receives it.
    ''' </summary>
    Public Property SentId() As Int32
        Get
            Return m_SentId
        End Get
        Set(ByVal Value As Int32)
            m_SentId = Value
        End Set
    End Property
    Private m_SentId As Int32

    ''' <summary>
    ''' When True, recipients come from Proc_SendingRetryGetEmail and successes are recorded with
    ''' the retry status procedure. The flag is also handed to each qqSmtpMulti send.
    ''' </summary>
    Public Property isRetry() As Boolean
        Get
            Return m_isRetry
        End Get
        Set(ByVal Value As Boolean)
            m_isRetry = Value
        End Set
    End Property

    Private m_isRetry As Boolean = False

    ''' <summary>
    ''' Per-group options read from vwSentInfoNew. AutoBounced is then forced off unless the global
    ''' setting allows it.
    ''' </summary>
    Private OpenDetection, ClickTracking, AutoBounced As Boolean
    Private FromName, FromEmail As String
    ''' <summary>
    ''' Selects the mail layout in SendCampaign: 1 mime, 2 HTML only, 3 text only, 4 chosen per
    ''' recipient from isHtml. SendCampaign changes it to 3 when the campaign has no HTML body.
    ''' </summary>
    Private EmailFormat As Int32
    Private CamId, GroupId As Int32
    Private ReplyToEmail, ReturnEmail As String

    ''' <summary>
    ''' Global AutoBounced flag from enumSetting; it acts as a master switch over the group's own
    ''' flag.
    ''' </summary>
    Private GlobalAutoBounced As Boolean

    ''' <summary>
    ''' Server settings from the first row of enumSetting. ApplicationUrl is kept without a trailing
    ''' slash because every generated URL adds its own "/".
    ''' </summary>
    Private SmtpServer, SmtpUser, SmtpPass, ApplicationUrl As String
    Private CatchAllDomain As String

    ''' <summary>
    ''' DirectSend skips the SMTP login check and is passed to each mail object as UseDirectSend.
    ''' MultiThread chooses qqSmtpMulti on the thread pool over inline qqSmtp.
    ''' </summary>
    Private DirectSend As Boolean
    Private MultiThread As Boolean

    ''' <summary>
    ''' Base href of the HTML body being rewritten. PraseLink sets it and ReplaceLink reads it for
    ''' each anchor match.
    ''' </summary>
    Private BaseUrl As String
    Private NrOfEmailSent As Int32 = 0
    ''' <summary>
    ''' Stays True unless the SMTP check reports failure. It gates the batch-complete and bad-email
    ''' procedures at the end of SendCampaign.
    ''' </summary>
    Private BatchComplete As Boolean = True

    ''' <summary>
    ''' Loads the server-wide settings and this sending's group options into fields. SendCampaign
    ''' calls it first, so SentId must already be set. If enumSetting or the view returns no row,
    ''' the matching fields keep their previous values.
    ''' </summary>
    Private Sub GetSetting()
        Dim ds As DataSet
        Dim strSql As String
        Dim drRow As DataRow
        ' This local GroupId shadows the field. The field is updated from it only when the group's
        ' view row exists.
        Dim GroupId As Int32

        strSql = "SELECT * FROM enumSetting"
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSql)

        If ds.Tables(0).Rows.Count <> 0 Then

            ' Only the first row of enumSetting is read; any further rows are ignored.
            drRow = ds.Tables(0).Rows(0)

            SmtpServer = DeNullString(drRow.Item("SmtpServer"))
            SmtpUser = DeNullString(drRow.Item("SmtpUser"))
            SmtpPass = DeNullString(drRow.Item("SmtpPass"))
            ApplicationUrl = DeNullString(drRow.Item("ApplicationUrl"))

            CatchAllDomain = DeNullString(drRow.Item("CatchAllDomain"))

            GlobalAutoBounced = CType(drRow.Item("AutoBounced"), Boolean)

            DirectSend = CType(drRow.Item("DirectSend"), Boolean)
            MultiThread = CType(drRow.Item("MultiThread"), Boolean)

        End If

        ' GroupId and CamId both come from the tblCamSent row of this SentId. The group then
        ' selects the row of vwSentInfoNew.
        GroupId = GetOneInt("SELECT GroupId FROM tblCamSent WHERE SentId = '" & m_SentId & "'")

        CamId = GetOneInt("SELECT CamId FROM tblCamSent WHERE SentId = '" & m_SentId & "'")

        strSql = "SELECT * FROM vwSentInfoNew WHERE GroupId ='" & GroupId & "'"
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSql)

        If ds.Tables(0).Rows.Count <> 0 Then

            drRow = ds.Tables(0).Rows(0)

            OpenDetection = CType(drRow.Item("OpenDetection"), Boolean)
            ClickTracking = CType(drRow.Item("ClickTracking"), Boolean)
            AutoBounced = CType(drRow.Item("AutoBounced"), Boolean)

            FromName = DeNullString(drRow.Item("FromName"))

            ' FromEmail is converted with CType rather than DeNullString, so a database null in
            ' this column raises an InvalidCastException here.
            FromEmail = CType(drRow.Item("FromEmail"), String)
            ReplyToEmail = DeNullString(drRow.Item("ReplyToEmail"))

            EmailFormat = CType(drRow.Item("EmailFormat"), Int32)

            Me.GroupId = GroupId

        End If

        ' The group's AutoBounced counts only when the global flag is on. Otherwise every
        ' recipient's return path is FromEmail.
        If Not GlobalAutoBounced Then AutoBounced = False

        ' One trailing slash or backslash is removed, so the "/" added later is not doubled.
        ' Example: a URL ending in "/news/" becomes ".../news", and links become
        ' ".../news/mr.aspx?...".
        If ApplicationUrl.EndsWith("/") Or ApplicationUrl.EndsWith("\") Then
            ApplicationUrl = ApplicationUrl.Substring(0, ApplicationUrl.Length - 1)
        End If

    End Sub

    ''' <summary>
    ''' Returns the charset declared in the first meta tag that has charset=, or "" if there is
    ''' none. The three alternatives take a double-quoted, single-quoted or bare value. Example:
    ''' content="text/html; charset=iso-8859-1" yields iso-8859-1 through the bare branch, which
    ''' stops at the double quote. Without Singleline, "meta" and "charset" must be on one line.
    ''' </summary>
    Private Function getCharSet(ByVal strHtml As String) As String
        Dim CharSet As String = ""

        Dim mMatch As Match

        ' select charset=*"*"
        Dim strRegex As String
        strRegex = "<meta.*?charset\s*=\s*(""(?<CharSet>\S.*?)""|'(?<CharSet>\S.*?)'|(?<CharSet>.*?)[\s\>""])"

        mMatch = Regex.Match(strHtml, strRegex, RegexOptions.IgnoreCase)

        If mMatch.Success Then
            CharSet = mMatch.Groups("CharSet").Value
        End If

        Return CharSet
    End Function

    ''' <summary>
    ''' Rewrites every anchor href in the HTML through ReplaceLink and returns the new body. First
    ''' it records the base href, trimmed of one trailing slash, so ReplaceLink can make relative
    ''' links absolute. Singleline lets a tag span several lines.
    ''' </summary>
    Private Function PraseLink(ByVal strHtmlBody As String) As String
        Dim NewBody As String = strHtmlBody
        Dim outstr As String

        BaseUrl = GetBaseUrl(strHtmlBody)

        If BaseUrl <> "" Then
            If BaseUrl.EndsWith("/") Or BaseUrl.EndsWith("\") Then
                BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
            End If

        End If

        ' select <a href="...">
        Dim strRegex As String
        ' Captures the href value as strUrl, without its quotes if it is quoted; a bare value runs
        ' to the next whitespace or '>'. The match ends at the closing quote, so the rest of the
        ' tag stays outside it.
        strRegex = "<a\s.*?href\s*=\s*(""(?<strUrl>\S.*?)""|'(?<strUrl>\S.*?)'|(?<strUrl>.*?)[\s\>])"

        outstr = Regex.Replace(NewBody, strRegex, AddressOf ReplaceLink, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return outstr

    End Function

    ''' <summary>
    ''' Match evaluator for PraseLink. It stores one tblLink row per anchor through InsertLink and
    ''' swaps the URL for the mr.aspx redirect, which carries the new LinkId and a ##EmailId##
    ''' placeholder that SendCampaign fills per recipient. Each anchor gets its own row, even when
    ''' the same URL repeats.
    ''' </summary>
    Private Function ReplaceLink(ByVal m As Match) As String
        Dim OriLink As String = m.Value
        Dim OriUrl As String = m.Groups("strUrl").Value
        Dim FullUrl As String
        Dim strNewUrl, LinkUrl As String
        Dim LinkId As Int32

        ' mailto links, in-page '#' anchors, javascript links and any href containing the
        ' unsubscribe placeholder are returned unchanged. The placeholder must survive so
        ' SendCampaign can put the per-recipient opt-out URL there.
        If OriUrl.ToLower.StartsWith("mailto") Or OriUrl.ToUpper.StartsWith("#") Or OriUrl.ToUpper.IndexOf("##UNSUBSCRIBE##") <> -1 Or OriUrl.ToLower.StartsWith("javascript") Then Return OriLink

        ' replace strUrl with ApplicationUrl/mr.aspx?l=LinkId&e=##EmailId##
        'add a link to renvidor.tblLink

        If BaseUrl <> "" And OriUrl.ToLower.IndexOf("http://") = -1 And OriUrl.ToLower.IndexOf("https://") = -1 Then
            LinkUrl = OriUrl
            Dim RootUrl As String = BaseUrl
            If LinkUrl.StartsWith("/") Or LinkUrl.StartsWith("\") Then
                LinkUrl = LinkUrl.Substring(1)
                ' A root-relative link starts at the host of the base, not at its folder.
                RootUrl = Regex.Replace(BaseUrl, "^(\w+://[^/\\]*).*$", "$1")
            End If
            ' Relative URLs are joined to the base href. Example: a base ending in "/site/",
            ' trimmed to ".../site", and href "a.html" give ".../site/a.html", href "/a.html" gives
            ' the host's "/a.html". Without a base tag a relative URL is stored unchanged.
            FullUrl = RootUrl + "/" + LinkUrl
        Else
            FullUrl = OriUrl
        End If

        ' Both the href as written and the resolved URL are stored, tied to the current campaign.
        ' The id returned is the one embedded in the redirect.
        LinkId = InsertLink(CamId, OriUrl, FullUrl)

        strNewUrl = ApplicationUrl + "/" + "mr.aspx?l=" & LinkId & "&e=##EmailId##"

        ' CompareMethod.Text replaces every case-insensitive occurrence of the URL, but only
        ' inside the matched text. Example: <a href="a.html"> with LinkId 42 becomes <a
        ' href=".../mr.aspx?l=42&e=##EmailId##">.
        OriLink = Replace(OriLink, OriUrl, strNewUrl, , , CompareMethod.Text)

        Return OriLink

    End Function

    ''' <summary>
    ''' Calls Proc_LinkAdd and returns the LinkId it sets as an output parameter. para(3) declares
    ''' four slots, indexes 0 to 3. Both URLs are trimmed and sent with a size of 500.
    ''' </summary>
    Private Function InsertLink(ByVal sCamId As Int32, ByVal sUrl As String, ByVal sFullUrl As String) As Int32
        Dim para(3) As SqlParameter

        para(0) = New SqlParameter("@CamId", sCamId)
        para(1) = New SqlParameter("@Url", sUrl.Trim)
        para(1).Size = 500
        para(2) = New SqlParameter("@FullUrl", sFullUrl.Trim)
        para(2).Size = 500
        ' This output parameter is read back after the call. CType fails if the procedure leaves
        ' it null.
        para(3) = New SqlParameter("@LinkId", SqlDbType.Int)
        para(3).Direction = ParameterDirection.Output

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_LinkAdd", para)

        Dim LinkId As Int32 = CType(para(3).Value, Int32)
        Return LinkId

    End Function

    ''' <summary>
    ''' Rewrites http and https links in the plain-text body through ReplaceTextlink. The body is
    ''' padded with a space on each side, so a link at the very start or end still has the
    ''' whitespace the pattern needs around it.
    ''' </summary>
    Private Function PraseTextLink(ByVal strTextBody As String) As String
        Dim NewBody As String = " " & strTextBody & " "
        Dim outstr As String

        ' select http:// and https:// links in text
        Dim strRegex As String
        strRegex = "([\s\n](?<strLink>https?\:\/\/.*?\..*?)[\s\r]|(?<strLink>https?\:\/\/.*?\..*?)[\s\r])"

        outstr = Regex.Replace(NewBody, strRegex, AddressOf ReplaceTextlink, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ' Drops the leading pad space. The trailing pad space stays on the returned body.
        outstr = outstr.Substring(1, outstr.Length - 1)

        Return outstr

    End Function

    Private Function ReplaceTextlink(ByVal m As Match) As String
        Dim OriLink As String = m.Value
        Dim strLink As String = m.Groups("strLink").Value
        Dim FullUrl As String
        Dim strNewUrl, LinkUrl As String
        Dim LinkId As Int32

        If strLink.EndsWith(".") Or strLink.EndsWith(";") Or strLink.EndsWith(",") Then
            strLink = strLink.Substring(0, strLink.Length - 1)
        End If

        LinkUrl = strLink

        FullUrl = LinkUrl

        LinkId = InsertLink(CamId, strLink, FullUrl)

        strNewUrl = ApplicationUrl + "/" + "mr.aspx?l=" & LinkId & "&e=##EmailId##"

        OriLink = Replace(OriLink, strLink, strNewUrl, , , CompareMethod.Text)

        Return OriLink

    End Function

    ''' <summary>
    ''' Returns the href of the first base tag, quoted or bare, or "" when there is none, which
    ''' turns off relative-link resolution in ReplaceLink. Only an href that directly follows
    ''' "&lt;base" and optional whitespace is recognised.
    ''' </summary>
    Private Function GetBaseUrl(ByVal strHtml As String) As String
        Dim BaseUrl As String = ""

        Dim mMatch As Match

        ' select <base href="...">
        Dim strRegex As String
        strRegex = "<base\s*href\s*=\s*(""(?<strUrl>\S.*?)""|'(?<strUrl>\S.*?)'|(?<strUrl>.*?)[\s\>])"

        mMatch = Regex.Match(strHtml, strRegex, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        If mMatch.Success Then
            BaseUrl = mMatch.Groups("strUrl").Value
        End If

        Return BaseUrl

    End Function

    ''' <summary>
    ''' Round-trips the text through ASCII. Characters outside ASCII come back as '?', so any such
    ''' character makes the strings differ. Example: "café" comes back as "caf?", so the result is
    ''' False.
    ''' </summary>
    Private Function isAscii(ByVal strText As String) As Boolean
        Dim ascEncoding As Encoding = Encoding.ASCII
        Dim orginalBytes() As Byte
        Dim outputString As String

        'get ASCII encoded bytes
        orginalBytes = ascEncoding.GetBytes(strText)
        outputString = ascEncoding.GetString(orginalBytes)

        If outputString = strText Then Return True

        Return False

    End Function

    ''' <summary>
    ''' True when the named encoding carries the text unchanged, tested by encoding, decoding and
    ''' comparing. An empty name counts as valid. A name the runtime does not know makes GetEncoding
    ''' throw, and the result is then False.
    ''' </summary>
    Public Function IsValidCharSet(ByVal fCharSet As String, ByVal sRowData As String) As Boolean
        If fCharSet = "" Then Return True

        Dim isSafe As Boolean = True
        Dim EncBytes() As Byte
        Dim OutPutString As String

        Try
            Dim MyEncoding As Encoding = Encoding.GetEncoding(fCharSet)
            EncBytes = MyEncoding.GetBytes(sRowData)
            OutPutString = MyEncoding.GetString(EncBytes)
            If OutPutString = sRowData Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            isSafe = False
        End Try

        Return isSafe
    End Function

    ''' <summary>
    ''' Picks the first charset that round-trips the text: a non-empty DefaultEncoding, then the
    ''' system default code page, then the list below in order. If none fits it falls back to
    ''' "UTF-8". Order decides the result, since several sets may fit. Example: for "café", when
    ''' neither earlier check fits, us-ascii fails and iso-8859-1 is returned.
    ''' </summary>
    Public Function DetectEncoding(ByVal fRowData As String) As String

        If DefaultEncoding <> "" Then
            If IsValidCharSet(DefaultEncoding, fRowData) Then
                Return DefaultEncoding
            End If
        End If

        Dim DefaultCharSet As String = System.Text.Encoding.Default.HeaderName.ToString
        If IsValidCharSet(DefaultCharSet, fRowData) Then
            Return DefaultCharSet
        End If

        ' Candidates are tried in insertion order. The ISO-8859 sets come first, and utf-8 is
        ' reached only after every set ahead of it has failed.
        Dim charsetArray As New ArrayList

        charsetArray.Add("us-ascii")

        charsetArray.Add("iso-8859-1")

        charsetArray.Add("iso-8859-2")

        charsetArray.Add("iso-8859-3")

        charsetArray.Add("iso-8859-4")

        charsetArray.Add("iso-8859-5")

        charsetArray.Add("iso-8859-6")

        charsetArray.Add("iso-8859-7")

        charsetArray.Add("iso-8859-8")

        charsetArray.Add("iso-8859-9")

        charsetArray.Add("iso-8859-13")

        charsetArray.Add("iso-8859-15")

        charsetArray.Add("gb2312")

        charsetArray.Add("iso-2022-jp")

        charsetArray.Add("ks_c_5601-1987")

        charsetArray.Add("big5")

        charsetArray.Add("iso-8859-8-i")

        charsetArray.Add("csISO2022JP")

        charsetArray.Add("iso-2022-jp")

        charsetArray.Add("iso-2022-kr")

        charsetArray.Add("x-cp50227")

        charsetArray.Add("euc-jp")

        charsetArray.Add("EUC-CN")

        charsetArray.Add("euc-kr")

        charsetArray.Add("hz-gb-2312")

        charsetArray.Add("GB18030")

        charsetArray.Add("cp875")

        charsetArray.Add("shift_jis")

        charsetArray.Add("EUC-JP")

        charsetArray.Add("x-cp20936")

        charsetArray.Add("x-cp20949")

        charsetArray.Add("cp1025")

        charsetArray.Add("koi8-u")

        charsetArray.Add("x-Europa")

        charsetArray.Add("utf-8")

        charsetArray.Add("windows-1250")

        charsetArray.Add("windows-1251")

        charsetArray.Add("Windows-1252")

        charsetArray.Add("windows-1253")

        charsetArray.Add("windows-1254")

        charsetArray.Add("windows-1255")

        charsetArray.Add("windows-1256")

        charsetArray.Add("windows-1257")

        charsetArray.Add("windows-1258")

        charsetArray.Add("IBM037")

        charsetArray.Add("IBM437")

        charsetArray.Add("IBM500")

        charsetArray.Add("ASMO-708")

        charsetArray.Add("DOS-720")

        charsetArray.Add("ibm737")

        charsetArray.Add("ibm775")

        charsetArray.Add("ibm850")

        charsetArray.Add("ibm852")

        charsetArray.Add("IBM855")

        charsetArray.Add("ibm857")

        charsetArray.Add("IBM00858")

        charsetArray.Add("IBM860")

        charsetArray.Add("ibm861")

        charsetArray.Add("DOS-862")

        charsetArray.Add("IBM863")

        charsetArray.Add("IBM864")

        charsetArray.Add("IBM865")

        charsetArray.Add("cp866")

        charsetArray.Add("ibm869")

        charsetArray.Add("IBM870")

        charsetArray.Add("windows-874")

        charsetArray.Add("IBM1026")

        charsetArray.Add("IBM01047")

        charsetArray.Add("IBM01140")

        charsetArray.Add("IBM01141")

        charsetArray.Add("IBM01142")

        charsetArray.Add("IBM01143")

        charsetArray.Add("IBM01144")

        charsetArray.Add("IBM01145")

        charsetArray.Add("IBM01146")

        charsetArray.Add("IBM01147")

        charsetArray.Add("IBM01148")

        charsetArray.Add("IBM01149")

        charsetArray.Add("utf-16")

        charsetArray.Add("unicodeFFFE")

        charsetArray.Add("Johab")

        charsetArray.Add("macintosh")

        charsetArray.Add("x-mac-japanese")

        charsetArray.Add("x-mac-chinesetrad")

        charsetArray.Add("x-mac-korean")

        charsetArray.Add("x-mac-arabic")

        charsetArray.Add("x-mac-hebrew")

        charsetArray.Add("x-mac-greek")

        charsetArray.Add("x-mac-cyrillic")

        charsetArray.Add("x-mac-chinesesimp")

        charsetArray.Add("x-mac-romanian")

        charsetArray.Add("x-mac-ukrainian")

        charsetArray.Add("x-mac-thai")

        charsetArray.Add("x-mac-ce")

        charsetArray.Add("x-mac-icelandic")

        charsetArray.Add("x-mac-turkish")

        charsetArray.Add("x-mac-croatian")

        charsetArray.Add("x-Chinese-CNS")

        charsetArray.Add("x-cp20001")

        charsetArray.Add("x-Chinese-Eten")

        charsetArray.Add("x-cp20003")

        charsetArray.Add("x-cp20004")

        charsetArray.Add("x-cp20005")

        charsetArray.Add("x-IA5")

        charsetArray.Add("x-IA5-German")

        charsetArray.Add("x-IA5-Swedish")

        charsetArray.Add("x-IA5-Norwegian")

        charsetArray.Add("x-cp20261")

        charsetArray.Add("x-cp20269")

        charsetArray.Add("IBM273")

        charsetArray.Add("IBM277")

        charsetArray.Add("IBM278")

        charsetArray.Add("IBM280")

        charsetArray.Add("IBM284")

        charsetArray.Add("IBM285")

        charsetArray.Add("IBM290")

        charsetArray.Add("IBM297")

        charsetArray.Add("IBM420")

        charsetArray.Add("IBM423")

        charsetArray.Add("IBM424")

        charsetArray.Add("x-EBCDIC-KoreanExtended")

        charsetArray.Add("IBM-Thai")

        charsetArray.Add("koi8-r")

        charsetArray.Add("IBM871")

        charsetArray.Add("IBM880")

        charsetArray.Add("IBM905")

        charsetArray.Add("IBM00924")

        charsetArray.Add("x-iscii-de")

        charsetArray.Add("x-iscii-be")

        charsetArray.Add("x-iscii-ta")

        charsetArray.Add("x-iscii-te")

        charsetArray.Add("x-iscii-as")

        charsetArray.Add("x-iscii-or")

        charsetArray.Add("x-iscii-ka")

        charsetArray.Add("x-iscii-ma")

        charsetArray.Add("x-iscii-gu")

        charsetArray.Add("x-iscii-pa")

        charsetArray.Add("utf-7")

        charsetArray.Add("utf-32")

        charsetArray.Add("utf-32BE")

        Dim strCharSet As String
        ' Returned only when no candidate in the list round-trips the text.
        Dim DetectCharSet As String = "UTF-8"

        Dim i As Int32

        For i = 0 To charsetArray.Count - 1
            strCharSet = CType(charsetArray.Item(i), String)
            If IsValidCharSet(strCharSet, fRowData) Then
                DetectCharSet = strCharSet
                Exit For
            End If
        Next

        Return DetectCharSet
    End Function

    ''' <summary>
    ''' Runs Proc_SendingRollBack for the sending. SendCampaign calls it when the SMTP login check
    ''' fails or throws, before any recipient is processed.
    ''' </summary>
    Private Sub SmtpErrorRollBack(ByVal sSentId As Int32)
        Dim para(0) As SqlParameter

        para(0) = New SqlParameter("@SentId", sSentId)

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SendingRollBack", para)
    End Sub

    ''' <summary>
    ''' True when no line of fText is longer than fMaxLen characters. Text shorter than fMaxLen in
    ''' total passes without splitting, and a line of exactly fMaxLen still passes. Example: with
    ''' 1000, as SendCampaign uses it, a 1001-character line returns False.
    ''' </summary>
    Public Function LineNotLongerThan(ByVal fText As String, ByVal fMaxLen As Int32) As Boolean
        Dim strArr() As String
        Dim Row As String
        Dim isSafe As Boolean = True

        If fText = "" Then Return True

        If fText.Length < fMaxLen Then Return True

        Dim srcText As String = fText
        strArr = srcText.Split(vbNewLine)

        'check each line
        For Each Row In strArr
            If Row.Length > fMaxLen Then isSafe = False
        Next

        Return isSafe
    End Function

    ''' <summary>
    ''' Sends the whole batch for SentId. The order matters: settings first, then the SMTP check,
    ''' then body preparation (tracking links, then the open image), then one charset decision for
    ''' all mails. Only after that comes the per-recipient loop, which fills the placeholders the
    ''' earlier steps inserted.
    ''' </summary>
    Public Sub SendCampaign()
        GetSetting()

        Dim para(0) As SqlParameter

        Dim strSql As String
        Dim ds As DataSet
        Dim drRow As DataRow
        Dim CharSet As String
        Dim ContentTransferEncoding As qqSmtp.EnumContentEncoding
        Dim strSubject As String
        Dim strHtml, strText As String
        Dim EmailId As Int32
        Dim strTo As String
        Dim isHtml As Boolean

        ' The login check runs only when mail goes through the configured server; with DirectSend
        ' it is skipped.
        If Not DirectSend Then

            Dim CheckSmtp As New CheckSmtp
            CheckSmtp.Server = SmtpServer
            CheckSmtp.SmtpUser = SmtpUser
            CheckSmtp.SmtpPass = SmtpPass

            Try
                ' CheckLogin tries the configured credentials with FromEmail as the sender, and
                ' isOk reports the outcome.
                CheckSmtp.CheckLogin(FromEmail)

                If CheckSmtp.isOk = False Then
                    SmtpErrorRollBack(m_SentId)
                    ' Clearing BatchComplete keeps this sending from being marked complete.
                    BatchComplete = False
                    qqLog.AddLog("SMTP server validation failure, check your SMTP setting and wait for resume. -- qqSending.vb check smtp")
                    Exit Sub
                End If
            Catch ex As Exception
                ' An exception during the check, such as an unreachable server, rolls the sending
                ' back as above.
                SmtpErrorRollBack(m_SentId)
                qqLog.AddLog("SMTP server validation failure, check your SMTP setting and wait for resume.qqSending.vb check smtp 2<br>" & ex.Message)
                Exit Sub
            End Try

        End If

        Dim rHtmlBody, rTextBody As String

        Dim haveCustomRow As Boolean = False

        rHtmlBody = ""
        rTextBody = ""
        Dim strSql1 As String

        ' Subject and bodies come from the campaign row. If no row exists, both bodies stay empty.
        strSql1 = "SELECT Subject, HtmlBody, TextBody FROM tblCampaign WHERE CamId='" & CamId & "'"
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSql1)

        If ds.Tables(0).Rows.Count <> 0 Then
            drRow = ds.Tables(0).Rows(0)

            strSubject = DeNullString(drRow.Item("Subject"))

            rHtmlBody = DeNullString(drRow.Item("HtmlBody"))
            rTextBody = DeNullString(drRow.Item("TextBody"))

            'check if have custome row

            If strSubject.IndexOf("##") <> -1 Then haveCustomRow = True

        End If

        ' A missing text part is generated from the HTML through RemoveTag, unless the format is
        ' HTML only (2).
        If EmailFormat <> 2 And rTextBody = "" Then
            Dim myFilter As RemoveTag

            myFilter = New RemoveTag

            myFilter.HtmlBody = rHtmlBody

            rTextBody = myFilter.ReturnText

            myFilter = Nothing
        End If

        'Check if have Html format
        If rHtmlBody = "" Then EmailFormat = 3

        'validate reply to email
        If ReplyToEmail = "" Or IsValidEmail(ReplyToEmail) = False Then ReplyToEmail = FromEmail

        'Branding and Praselink
        If ClickTracking Then
            ' Tracking runs once on the campaign bodies, not per recipient. Each link therefore
            ' gets one tblLink row per sending, and recipients are told apart only by the
            ' ##EmailId## filled in later. The text body is skipped for the HTML-only format.
            If rHtmlBody <> "" Then
                rHtmlBody = PraseLink(rHtmlBody)
            End If

            If EmailFormat <> 2 Then
                rTextBody = PraseTextLink(rTextBody)
            End If

        End If

        Dim OpenCode As String

        If OpenDetection Then

            ' The open-tracking image calls img.aspx with the campaign id and the ##EmailId##
            ' placeholder, which is filled per recipient.
            OpenCode = "<img src=""" & ApplicationUrl & "/" & "img.aspx?c=" & CamId & "&e=##EmailId##" & """" & ">"

            Dim lngEndBody As Int32

            ' LastIndexOf only tests whether a closing body tag exists. The Replace below inserts
            ' the image before every case-insensitive "</body>"; without such a tag, the image is
            ' appended at the end.
            lngEndBody = rHtmlBody.ToLower.LastIndexOf("</body>")
            If lngEndBody = -1 Then
                rHtmlBody = rHtmlBody + OpenCode
            Else
                rHtmlBody = Replace(rHtmlBody, "</body>", OpenCode & "</body>", , , CompareMethod.Text)
            End If

        End If

        ' Charset and transfer encoding are chosen once for the whole campaign, from subject and
        ' bodies after tracking links and the open image are added. Recipient field values are
        ' substituted later; a recipient whose merged mail is not ASCII gets utf-8 in the loop.
        strText = strSubject & rHtmlBody & rTextBody

        ' An explicit meta charset in the content wins. The content is tested only when there is
        ' no such charset.
        CharSet = getCharSet(strText)

        ' Example: plain English content gives us-ascii with ASCII transfer encoding, while
        ' content containing "é" goes through DetectEncoding and is sent quoted-printable.
        If CharSet = "" Then
            If isAscii(strText) Then
                CharSet = "us-ascii"
                ContentTransferEncoding = qqSmtp.EnumContentEncoding.ASCII
            Else
                CharSet = DetectEncoding(strText)
                ContentTransferEncoding = qqSmtp.EnumContentEncoding.QuotedPrintable
            End If
        Else
            If CharSet.ToLower = "us-ascii" Then
                ContentTransferEncoding = qqSmtp.EnumContentEncoding.ASCII
            Else
                ContentTransferEncoding = qqSmtp.EnumContentEncoding.QuotedPrintable
            End If

        End If

        ' A line over 1000 characters forces quoted-printable, which wraps lines, even when the
        ' content is ASCII.
        If LineNotLongerThan(strText, 1000) = False Then
            ContentTransferEncoding = qqSmtp.EnumContentEncoding.QuotedPrintable
        End If

        ' Recipients for this SentId; a retry reads them from a separate procedure. The rows must
        ' carry EmailId, EmailAddress, isHtml and every merge field read below.
        para(0) = New SqlParameter("@SentId", m_SentId)
        If m_isRetry = True Then
            strSql = "Proc_SendingRetryGetEmail"
        Else
            strSql = "Proc_SendingGetEmail"
        End If
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, strSql, para)

        ' The signals of the sends queued on the thread pool, waited for before the batch closes.
        Dim Signals As New ArrayList

        For Each drRow In ds.Tables(0).Rows

            EmailId = CType(drRow.Item("EmailId"), Int32)
            strTo = DeNullString(drRow.Item("EmailAddress"))
            isHtml = CType(drRow.Item("isHtml"), Boolean)

            ' An address that fails IsValidEmail is recorded through Proc_BadEmail and is never
            ' sent.
            If IsValidEmail(strTo) = False Then
                UpdateBadEmail(EmailId, m_SentId)
            Else

                'Return Path (Bounce address)

                Dim ReturnEmail As String

                ' With auto-bounce on, the return path encodes campaign, group and email id.
                ' Example: CamId 5, GroupId 2 and EmailId 77 give "news-c5-g2e-77" followed by
                ' CatchAllDomain exactly as stored. If that fails IsValidEmail, FromEmail is used.
                If AutoBounced = False Then
                    ReturnEmail = FromEmail
                Else
                    ReturnEmail = "news-c" & CamId & "-" & "g" & GroupId & "e-" & EmailId & CatchAllDomain

                    If Not IsValidEmail(ReturnEmail) Then ReturnEmail = FromEmail

                End If

                Dim tHtmlBody As String = rHtmlBody

                Dim UnsubscribeUrl As String

                ' The opt-out URL carries the group and campaign as they are and the email id
                ' through Encryption.Encrypt. It replaces ##UNSUBSCRIBE##, which ReplaceLink left
                ' untouched.
                UnsubscribeUrl = ApplicationUrl & "/" & "Optout.aspx?g=" & GroupId & "&c=" & CamId & "&e=" & Encryption.Encrypt(drRow.Item("EmailId"))

                ' Each tag allows any case and whitespace inside the ## markers, so "## firstname
                ' ##" is filled too. ##EmailId## completes the tracking links and the open image
                ' inserted earlier.
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*EmailId\s*\#\#", CType(drRow.Item("EmailId"), String), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*EMAILADDRESS\s*\#\#", DeNullString(drRow.Item("EmailAddress")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*FIRSTNAME\s*\#\#", DeNullString(drRow.Item("FirstName")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*LASTNAME\s*\#\#", DeNullString(drRow.Item("LastName")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*COMPANY\s*\#\#", DeNullString(drRow.Item("Company")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*ADDRESS\s*\#\#", DeNullString(drRow.Item("Address")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*POSTCODE\s*\#\#", DeNullString(drRow.Item("PostCode")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*CITY\s*\#\#", DeNullString(drRow.Item("City")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*COUNTRY\s*\#\#", DeNullString(drRow.Item("Country")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*OTHERINFO1\s*\#\#", DeNullString(drRow.Item("OtherInfo1")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*OTHERINFO2\s*\#\#", DeNullString(drRow.Item("OtherInfo2")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tHtmlBody = Regex.Replace(tHtmlBody, "\#\#\s*UNSUBSCRIBE\s*\#\#", UnsubscribeUrl, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

                ' The text body gets the same twelve replacements as the HTML body.
                Dim tTextBody As String = rTextBody

                tTextBody = Regex.Replace(tTextBody, "\#\#\s*EmailId\s*\#\#", CType(drRow.Item("EmailId"), String), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*EMAILADDRESS\s*\#\#", DeNullString(drRow.Item("EmailAddress")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*FIRSTNAME\s*\#\#", DeNullString(drRow.Item("FirstName")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*LASTNAME\s*\#\#", DeNullString(drRow.Item("LastName")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*COMPANY\s*\#\#", DeNullString(drRow.Item("Company")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*ADDRESS\s*\#\#", DeNullString(drRow.Item("Address")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*POSTCODE\s*\#\#", DeNullString(drRow.Item("PostCode")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*CITY\s*\#\#", DeNullString(drRow.Item("City")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*COUNTRY\s*\#\#", DeNullString(drRow.Item("Country")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*OTHERINFO1\s*\#\#", DeNullString(drRow.Item("OtherInfo1")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*OTHERINFO2\s*\#\#", DeNullString(drRow.Item("OtherInfo2")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                tTextBody = Regex.Replace(tTextBody, "\#\#\s*UNSUBSCRIBE\s*\#\#", UnsubscribeUrl, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

                ' The subject is changed only when it contained "##", and only nine fields are
                ' filled there. ##EmailId##, ##EMAILADDRESS## and ##UNSUBSCRIBE## stay as written
                ' in the subject.
                Dim tSubject As String = strSubject
                If haveCustomRow = True Then
                    tSubject = Regex.Replace(tSubject, "\#\#\s*FIRSTNAME\s*\#\#", DeNullString(drRow.Item("FirstName")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    tSubject = Regex.Replace(tSubject, "\#\#\s*LASTNAME\s*\#\#", DeNullString(drRow.Item("LastName")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    tSubject = Regex.Replace(tSubject, "\#\#\s*COMPANY\s*\#\#", DeNullString(drRow.Item("Company")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    tSubject = Regex.Replace(tSubject, "\#\#\s*ADDRESS\s*\#\#", DeNullString(drRow.Item("Address")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    tSubject = Regex.Replace(tSubject, "\#\#\s*POSTCODE\s*\#\#", DeNullString(drRow.Item("PostCode")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    tSubject = Regex.Replace(tSubject, "\#\#\s*CITY\s*\#\#", DeNullString(drRow.Item("City")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    tSubject = Regex.Replace(tSubject, "\#\#\s*COUNTRY\s*\#\#", DeNullString(drRow.Item("Country")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    tSubject = Regex.Replace(tSubject, "\#\#\s*OTHERINFO1\s*\#\#", DeNullString(drRow.Item("OtherInfo1")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    tSubject = Regex.Replace(tSubject, "\#\#\s*OTHERINFO2\s*\#\#", DeNullString(drRow.Item("OtherInfo2")), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                End If

                ' A merged field or sender name outside ASCII in an otherwise ASCII mail is sent as utf-8.
                Dim tCharSet As String = CharSet
                Dim tEncoding As qqSmtp.EnumContentEncoding = ContentTransferEncoding
                ' Only a us-ascii campaign is rechecked here. Any other charset chosen above is
                ' kept for every recipient.
                If CharSet.ToLower = "us-ascii" And Not isAscii(tSubject & FromName & tHtmlBody & tTextBody) Then
                    tCharSet = "utf-8"
                    tEncoding = qqSmtp.EnumContentEncoding.QuotedPrintable
                End If

                'Sending one by one

                If MultiThread = False Then

                    ' Inline path: each mail is sent and its result recorded before the loop moves
                    ' on to the next recipient.
                    Dim Email As New qqSmtp

                    Email.CharSet = tCharSet
                    Email.ContentTransferEncoding = tEncoding
                    Email.From = FromEmail
                    Email.FromName = FromName
                    Email.ReturnAddress = ReturnEmail
                    Email.Subject = tSubject
                    Email.To = strTo
                    Email.ReplyTo = ReplyToEmail
                    Email.UseDirectSend = DirectSend

                    ' In format 4 each recipient's isHtml decides: mime when a text body exists,
                    ' otherwise HTML only. Recipients whose isHtml is False get text.
                    Select Case EmailFormat
                        Case 1
                            Email.MailFormat = qqSmtp.EnumMailFormat.mime
                        Case 2
                            Email.MailFormat = qqSmtp.EnumMailFormat.html
                        Case 3
                            Email.MailFormat = qqSmtp.EnumMailFormat.text
                        Case 4
                            If isHtml = True Then
                                If rTextBody <> "" Then Email.MailFormat = qqSmtp.EnumMailFormat.mime
                                If rTextBody = "" Then Email.MailFormat = qqSmtp.EnumMailFormat.html
                            Else
                                Email.MailFormat = qqSmtp.EnumMailFormat.text
                            End If
                    End Select

                    Email.HtmlBody = tHtmlBody
                    Email.TextBody = tTextBody

                    Email.SmtpServer = SmtpServer

                    ' Credentials are set only when both the user and the password are non-empty.
                    If SmtpUser <> "" And SmtpPass <> "" Then
                        Email.SmtpUser = SmtpUser
                        Email.SmtpPass = SmtpPass
                    End If

                    Try
                        Email.SendMail()

                        ' On success the email is marked sent, through the retry procedure when
                        ' isRetry is set. A failure flagged as a bad address, or whose error text
                        ' contains "invalid address", goes to Proc_HandleReturn. Any other failure
                        ' or exception goes to InsertErrLog.
                        If Email.isOk Then
                            StatusUpdate(EmailId, m_SentId, m_isRetry)
                        Else
                            qqLog.AddLog("email sending error - qqSending.vb SendMail. " & Email.ErrDes)

                            If (Email.isBadEmail = True) Or (Not Email.ErrDes.ToLower.IndexOf("invalid address") = -1) Then
                                ProcessReturn(EmailId, CamId)
                            Else
                                'keep it at sent and set error message
                                InsertErrLog(EmailId, m_SentId)
                            End If
                        End If

                    Catch ex As Exception
                        qqLog.AddLog("Email sending try catch error qqSending.vb SendMail. " & ex.Message)
                        InsertErrLog(EmailId, m_SentId)
                    End Try

                    Email.Init()
                    Email = Nothing

                Else
                    'Sending With Multi Thread
                    Dim Email As New qqSmtpMulti

                    Email.CharSet = tCharSet
                    Email.ContentTransferEncoding = tEncoding
                    Email.From = FromEmail
                    Email.FromName = FromName
                    Email.ReturnAddress = ReturnEmail
                    Email.Subject = tSubject
                    Email.To = strTo
                    Email.ReplyTo = ReplyToEmail
                    Email.UseDirectSend = DirectSend

                    Select Case EmailFormat
                        Case 1
                            Email.MailFormat = qqSmtpMulti.EnumMailFormat.mime
                        Case 2
                            Email.MailFormat = qqSmtpMulti.EnumMailFormat.html
                        Case 3
                            Email.MailFormat = qqSmtpMulti.EnumMailFormat.text
                        Case 4
                            If isHtml = True Then
                                If rTextBody <> "" Then Email.MailFormat = qqSmtpMulti.EnumMailFormat.mime
                                If rTextBody = "" Then Email.MailFormat = qqSmtpMulti.EnumMailFormat.html
                            Else
                                Email.MailFormat = qqSmtpMulti.EnumMailFormat.text
                            End If
                    End Select

                    Email.HtmlBody = tHtmlBody
                    Email.TextBody = tTextBody

                    Email.SmtpServer = SmtpServer

                    If SmtpUser <> "" And SmtpPass <> "" Then
                        Email.SmtpUser = SmtpUser
                        Email.SmtpPass = SmtpPass
                    End If

                    'Below be needed
                    Email.CamId = CamId
                    ' These ids and the retry flag travel with the mail into the thread-pool
                    ' callback.
                    Email.SendId = m_SentId
                    Email.EmailId = EmailId
                    Email.isRetry = m_isRetry

                    Dim signal As New AutoResetEvent(False)
                    ' The loop moves on at once; signal is waited for after the loop, so the
                    ' batch-complete step below runs once every queued send has recorded its status.
                    Signals.Add(signal)
                    ' The signal is passed as the callback's state object, so SendMail receives it
                    ' on the pool thread.
                    ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Email.SendMail), signal)

                End If

                EmailId = 0
                strTo = ""

            End If
        Next

        ' Each WaitOne blocks until that send's signal is set. The order of waiting does not
        ' matter, because all must be set before the batch is closed. With inline sending the list
        ' is empty and nothing waits.
        For Each Sent As AutoResetEvent In Signals
            Sent.WaitOne()
        Next

        'Batch Complete
        If BatchComplete = True Then
            Dim para2(0) As SqlParameter

            ' Marks the batch complete through Proc_SendingBatchComplete using the SentId
            ' property, then runs the bad-email step for the same sending.
            para2(0) = New SqlParameter("@SendId", SentId)
            SqlHelper.ExecuteNonQuery(strConnect, "Proc_SendingBatchComplete", para2)

            ' ***************
            ' * Bad email done
            ' ***************

            SentDoneUpdateBadEmail(SentId)

        End If

    End Sub

    ''' <summary>
    ''' Runs Proc_BadEmailDone for a sending. SendCampaign calls it right after the batch is marked
    ''' complete.
    ''' </summary>
    Public Sub SentDoneUpdateBadEmail(ByVal SentId As Int32)
        Dim para(0) As SqlParameter

        para(0) = New SqlParameter("@SentId", SentId)
        SqlHelper.ExecuteNonQuery(strConnect, "Proc_BadEmailDone", para)

    End Sub

    ''' <summary>
    ''' Records a recipient whose address failed IsValidEmail, through Proc_BadEmail, before any
    ''' send is tried.
    ''' </summary>
    Public Sub UpdateBadEmail(ByVal sEmailId As Int32, ByVal sSentId As Int32)
        'tblSentErr and tblSent

        Dim para(1) As SqlParameter

        para(0) = New SqlParameter("@EmailId", sEmailId)
        para(1) = New SqlParameter("@SentId", sSentId)

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_BadEmail", para)
    End Sub

    ''' <summary>
    ''' Marks one recipient of a sending as sent. When sIsRetry is True it uses the retry procedure,
    ''' matching how SendCampaign fetched the recipients.
    ''' </summary>
    Public Sub StatusUpdate(ByVal sEmailId As Int32, ByVal sSentId As Int32, ByVal sIsRetry As Boolean)
        'tblSent
        Dim para(1) As SqlParameter
        Dim strSql As String

        If sIsRetry Then
            strSql = "Proc_SendingRetryStatusUpdate"
        Else
            strSql = "Proc_SendingStatusUpdate"
        End If
        para(0) = New SqlParameter("@SentId", sSentId)
        para(1) = New SqlParameter("@EmailId", sEmailId)

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, strSql, para)

    End Sub

    ''' <summary>
    ''' Adds an error row for a recipient whose send threw or failed for a reason other than a bad
    ''' address.
    ''' </summary>
    Public Sub InsertErrLog(ByVal sEmailId As Int32, ByVal sSentId As Int32)
        'tblSentErr
        Dim para(1) As SqlParameter

        para(0) = New SqlParameter("@SentId", sSentId)
        para(1) = New SqlParameter("@EmailId", sEmailId)

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_SentErrAdd", para)
    End Sub

    ''' <summary>
    ''' Passes a rejected address to Proc_HandleReturn, keyed by email and campaign rather than by
    ''' sending.
    ''' </summary>
    Public Sub ProcessReturn(ByVal sEmailId As Int32, ByVal sCamId As Int32)
        'tblSentErr and tblSent
        Dim para(1) As SqlParameter

        para(0) = New SqlParameter("@EmailId", sEmailId)
        para(1) = New SqlParameter("@CamId", sCamId)

        SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, "Proc_HandleReturn", para)

    End Sub

End Class
