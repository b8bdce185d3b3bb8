' Stand-in for the outside DnsMx helper that 003's direct sending calls (qqSmtp, qqSmtpMulti), which no
' package registry serves. The MX lookup is handed on to the DnsClient package. The name server is the
' appSetting "DnsMxServer" (host or host:port) of the running program; without it the system's.
Imports System.Net
Imports DnsClient

Public Class DnsMx

    ''' <summary>The MX host names of the domain, the most preferred first.</summary>
    Public Shared Function GetMXRecords(ByVal domain As String) As String()
        Dim client As LookupClient
        Dim server As String = System.Configuration.ConfigurationManager.AppSettings("DnsMxServer")
        If server Is Nothing OrElse server.Trim = "" Then
            client = New LookupClient()
        Else
            Dim parts() As String = server.Trim.Split(":"c)
            Dim port As Integer = 53
            If parts.Length > 1 Then port = CInt(parts(1))
            client = New LookupClient(New IPEndPoint(IPAddress.Parse(parts(0)), port))
        End If
        Dim records As New List(Of DnsClient.Protocol.MxRecord)
        For Each r As Object In client.Query(domain, QueryType.MX).Answers
            If TypeOf r Is DnsClient.Protocol.MxRecord Then records.Add(r)
        Next
        If records.Count = 0 Then Throw New Exception("no MX record for " & domain)
        records.Sort(Function(a, b) a.Preference.CompareTo(b.Preference))
        Return records.ConvertAll(Function(r) r.Exchange.Value.TrimEnd("."c)).ToArray()
    End Function
End Class
