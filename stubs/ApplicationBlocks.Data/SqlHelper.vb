' Stand-in for the outside library Microsoft.ApplicationBlocks.Data (the data access block), which no
' package registry serves. It holds only the SqlHelper members that 003 and 004 call, each doing the
' work with System.Data.SqlClient on a connection opened from the given connection string.
Imports System.Data.SqlClient

Public NotInheritable Class SqlHelper

    Private Sub New()
    End Sub

    Private Shared Function CreateCommand(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters() As SqlParameter) As SqlCommand
        Dim cmd As New SqlCommand(commandText, connection)
        cmd.CommandType = commandType
        If Not commandParameters Is Nothing Then
            For Each p As SqlParameter In commandParameters
                If Not p Is Nothing Then
                    ' Only Input parameters with no value get DBNull in this stub, whereas the
                    ' public SqlHelper does the same for InputOutput parameters.
                    If p.Direction = ParameterDirection.Input AndAlso p.Value Is Nothing Then p.Value = DBNull.Value
                    cmd.Parameters.Add(p)
                End If
            Next
        End If
        Return cmd
    End Function

    ' Values handed to a stored procedure by position: the procedure's parameters are asked from the
    ' server and the values bound to them in order; a parameter object gives its Value.
    Private Shared Function CreateCommand(ByVal connection As SqlConnection, ByVal spName As String, ByVal parameterValues() As Object) As SqlCommand
        Dim cmd As New SqlCommand(spName, connection)
        cmd.CommandType = CommandType.StoredProcedure
        If parameterValues Is Nothing OrElse parameterValues.Length = 0 Then Return cmd
        ' This stub asks the server for the parameters on every call, whereas the public SqlHelper
        ' caches them per connection string and procedure in SqlHelperParameterCache.
        SqlCommandBuilder.DeriveParameters(cmd)
        Dim i As Integer = 0
        For Each p As SqlParameter In cmd.Parameters
            If p.Direction = ParameterDirection.ReturnValue Then Continue For
            ' Binding stops at the shorter list, so surplus or missing values are ignored here,
            ' whereas the public SqlHelper throws ArgumentException when the two counts differ.
            If i >= parameterValues.Length Then Exit For
            Dim v As Object = parameterValues(i)
            If TypeOf v Is IDbDataParameter Then v = CType(v, IDbDataParameter).Value
            If v Is Nothing Then v = DBNull.Value
            p.Value = v
            i += 1
        Next
        Return cmd
    End Function

    Public Overloads Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Dim cmd As SqlCommand = CreateCommand(cn, commandType, commandText, commandParameters)
            Dim n As Integer = cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            Return n
        End Using
    End Function

    Public Overloads Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal spName As String, ByVal ParamArray parameterValues() As Object) As Integer
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Return CreateCommand(cn, spName, parameterValues).ExecuteNonQuery()
        End Using
    End Function

    Public Overloads Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataSet
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Dim cmd As SqlCommand = CreateCommand(cn, commandType, commandText, commandParameters)
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(cmd)
            da.Fill(ds)
            cmd.Parameters.Clear()
            Return ds
        End Using
    End Function

    Public Overloads Shared Function ExecuteDataset(ByVal connectionString As String, ByVal spName As String, ByVal ParamArray parameterValues() As Object) As DataSet
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(CreateCommand(cn, spName, parameterValues))
            da.Fill(ds)
            Return ds
        End Using
    End Function

    ' The reader owns the connection: closing the reader closes it.
    Public Overloads Shared Function ExecuteReader(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
        Dim cn As New SqlConnection(connectionString)
        Try
            cn.Open()
            Dim cmd As SqlCommand = CreateCommand(cn, commandType, commandText, commandParameters)
            Dim dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ' Output values arrive when the reader closes, so the parameters stay on the command then.
            For Each p As SqlParameter In cmd.Parameters
                If p.Direction <> ParameterDirection.Input Then Return dr
            Next
            cmd.Parameters.Clear()
            Return dr
        Catch
            cn.Close()
            Throw
        End Try
    End Function

    Public Overloads Shared Function ExecuteReader(ByVal connectionString As String, ByVal spName As String, ByVal ParamArray parameterValues() As Object) As SqlDataReader
        Dim cn As New SqlConnection(connectionString)
        Try
            cn.Open()
            Return CreateCommand(cn, spName, parameterValues).ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            cn.Close()
            Throw
        End Try
    End Function

    Public Overloads Shared Function ExecuteScalar(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Object
        Using cn As New SqlConnection(connectionString)
            cn.Open()
            Dim cmd As SqlCommand = CreateCommand(cn, commandType, commandText, commandParameters)
            Dim o As Object = cmd.ExecuteScalar()
            cmd.Parameters.Clear()
            Return o
        End Using
    End Function
End Class
