' Stand-in for the outside setup library CSKSetup, which no package registry serves: only the
' DataBaseServers member that 007's Form1 calls. The servers are listed by the framework's
' SqlDataSourceEnumerator; where the runtime cannot enumerate them (Mono) the call throws.
Imports System.Data.Sql

Public Class DataBaseServers

    ''' <summary>The SQL Server instances on the network, as "server" or "server\instance".</summary>
    Public Shared Function GetDBServers() As ArrayList
        Dim list As New ArrayList
        For Each row As DataRow In SqlDataSourceEnumerator.Instance.GetDataSources().Rows
            Dim name As String = row("ServerName").ToString
            If Not IsDBNull(row("InstanceName")) AndAlso row("InstanceName").ToString <> "" Then name &= "\" & row("InstanceName").ToString
            list.Add(name)
        Next
        Return list
    End Function
End Class
