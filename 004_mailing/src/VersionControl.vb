' Maps the installed version id, read from the enumSetting table, to list and email limits. Each
' limit function calls GetVersionId, so every call runs one database query.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Web
Public Class VersionControl
    Public Const PerUser As Boolean = False 'True if charge per recipient instead of per email sent

    ''' <summary>
    ''' Ids 0 to 3 give 2, 5, 25 and 999999999 lists. Any other id reaches End Function, which
    ''' returns Integer's default of 0.
    ''' </summary>
    Public Shared Function MaxList() As Integer
        Dim vid As Integer = GetVersionId()
        If vid = 0 Then
            Return 2
        ElseIf vid = 1 Then
            Return 5
        ElseIf vid = 2 Then
            Return 25
        ElseIf vid = 3 Then
            Return 999999999
        End If


    End Function
    ''' <summary>
    ''' Same as MaxList, except that id 2 allows 10 rather than 25.
    ''' </summary>
    Public Shared Function MaxList_Me() As Integer
        Dim vid As Integer = GetVersionId()
        If vid = 0 Then
            Return 2
        ElseIf vid = 1 Then
            Return 5
        ElseIf vid = 2 Then
            Return 10
        ElseIf vid = 3 Then
            Return 999999999
        End If


    End Function
    Public Shared Function MaxEmailNr() As Integer
        Dim vid As Integer = GetVersionId()
        If vid = 0 Then
            Return 1000
        ElseIf vid = 1 Then
            Return 25000
        ElseIf vid = 2 Then
            Return 50000
        ElseIf vid = 3 Then
            Return 999999999
        End If


    End Function
    ''' <summary>
    ''' Same as MaxEmailNr, except that id 2 allows 100000 rather than 50000.
    ''' </summary>
    Public Shared Function MaxEmailNr_Me() As Integer
        Dim vid As Integer = GetVersionId()
        If vid = 0 Then
            Return 1000
        ElseIf vid = 1 Then
            Return 25000
        ElseIf vid = 2 Then
            Return 100000
        ElseIf vid = 3 Then
            Return 999999999
        End If


    End Function
    Public Shared Function GetVersionId() As Integer
        Dim ds As DataSet
        Dim Code As String = ""

        Dim sql As String = "SELECT * FROM enumSetting"
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, sql)


        ' Only the first row's strCode is used; an empty table leaves Code as an empty string when
        ' it is passed to GetVersion.
        If ds.Tables(0).Rows.Count <> 0 Then
            Dim row As DataRow = ds.Tables(0).Rows(0)
            Code = DeNullString(row("strCode"))
        End If


        Dim VN As Integer = GetVersion(Code)
        Return VN
    End Function

End Class
