Imports System.Data.SqlClient
Imports Xunit

''' <summary>
''' The SQL Server stand-in (stubs/TdsServer) through System.Data.SqlClient, as 003, 004 and 007 reach it.
''' Needs the database up: bash scripts/db.sh start.
''' </summary>
Public Class SqlServerStandInTests
    Private Const Server As String = "Data Source=127.0.0.1;User ID=sa;Password=renviDor1"

    Private Shared Function Exec(cn As SqlConnection, sql As String) As Integer
        Using cmd As New SqlCommand(sql, cn)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Dim ex = Assert.Throws(Of SqlException)(Sub()
                                                    Using cn As New SqlConnection("Data Source=127.0.0.1;User ID=sa;Password=wrong;Pooling=false")
                                                        cn.Open()
                                                    End Using
                                                End Sub)
        Assert.Equal(18456, ex.Number)
        Assert.Contains("Login failed for user 'sa'.", ex.Message)
    End Sub

    <Fact>
    Public Sub DatabaseTableViewFunctionAndProcedureWork()
        Using cn As New SqlConnection(Server)
            cn.Open()
            Exec(cn, "IF EXISTS (SELECT * FROM dbo.sysdatabases WHERE name = 'StandInTest') DROP DATABASE StandInTest")
            Exec(cn, "CREATE DATABASE StandInTest")
            Exec(cn, "USE StandInTest")
            Assert.Equal("StandInTest", cn.Database)
            Exec(cn, "CREATE TABLE tblItem (ItemId int IDENTITY(1,1) NOT NULL PRIMARY KEY, ItemGuid uniqueidentifier NOT NULL DEFAULT NEWID(), " &
                     "Name nvarchar(50) NOT NULL, Price money NULL, isDel bit NOT NULL DEFAULT 0)")
            Exec(cn, "CREATE VIEW vwItem AS SELECT ItemId, ItemGuid, Name, Price, isDel FROM tblItem WHERE isDel = 0")
            Exec(cn, "CREATE FUNCTION dbo.ItemLabel(@ItemId int) RETURNS nvarchar(80) AS BEGIN " &
                     "DECLARE @n nvarchar(50) SELECT @n = Name FROM tblItem WHERE ItemId = @ItemId RETURN 'item ' + ISNULL(@n, '?') END")
            Exec(cn, "CREATE PROCEDURE Proc_ItemAdd @Name nvarchar(50), @Price money = NULL, @NewId int OUTPUT AS" & vbLf &
                     "SET NOCOUNT ON" & vbLf &
                     "INSERT INTO tblItem (Name, Price) VALUES (@Name, @Price)" & vbLf &
                     "SET @NewId = SCOPE_IDENTITY()" & vbLf &
                     "IF @Price IS NULL RETURN 1" & vbLf &
                     "RETURN 2")
            Assert.Equal(1, Exec(cn, "INSERT INTO tblItem (Name, isDel) VALUES ('hidden', 1)"))

            ' the procedure by name, as CommandType.StoredProcedure sends it: output value and return value
            Using cmd As New SqlCommand("Proc_ItemAdd", cn) With {.CommandType = CommandType.StoredProcedure}
                cmd.Parameters.AddWithValue("@Name", "pen")
                cmd.Parameters.AddWithValue("@Price", 2.5D)
                Dim newId = cmd.Parameters.Add("@NewId", SqlDbType.Int)
                newId.Direction = ParameterDirection.Output
                Dim ret = cmd.Parameters.Add("@RETURN_VALUE", SqlDbType.Int)
                ret.Direction = ParameterDirection.ReturnValue
                cmd.ExecuteNonQuery()
                Assert.Equal(2, CInt(newId.Value))
                Assert.Equal(2, CInt(ret.Value))
            End Using
            ' by position after parameter discovery, as SqlHelper does it
            Using cmd As New SqlCommand("Proc_ItemAdd", cn) With {.CommandType = CommandType.StoredProcedure}
                SqlCommandBuilder.DeriveParameters(cmd)
                Dim names As New List(Of String)
                For Each p As SqlParameter In cmd.Parameters
                    names.Add(p.ParameterName)
                Next
                Assert.Equal({"@RETURN_VALUE", "@Name", "@Price", "@NewId"}, names.ToArray())
                cmd.Parameters(1).Value = "ink"
                cmd.Parameters(2).Value = DBNull.Value
                cmd.ExecuteNonQuery()
                Assert.Equal(3, CInt(cmd.Parameters(3).Value))
                Assert.Equal(1, CInt(cmd.Parameters(0).Value))
            End Using

            ' rows back through the view, the function and a parameterised text command (sp_executesql)
            Using cmd As New SqlCommand("SELECT ItemId, ItemGuid, dbo.ItemLabel(ItemId) AS Label, Price, isDel FROM vwItem WHERE ItemId >= @From ORDER BY ItemId", cn)
                cmd.Parameters.AddWithValue("@From", "2")
                Using rd = cmd.ExecuteReader()
                    Assert.True(rd.Read())
                    Assert.Equal(2, rd.GetInt32(0))
                    Assert.NotEqual(Guid.Empty, rd.GetGuid(1))
                    Assert.Equal("item pen", rd("label"))
                    Assert.Equal(2.5D, rd.GetDecimal(3))
                    Assert.False(rd.GetBoolean(4))
                    Assert.True(rd.Read())
                    Assert.Equal("item ink", rd.GetString(2))
                    Assert.True(rd.IsDBNull(3))
                    Assert.False(rd.Read())
                End Using
            End Using
            Exec(cn, "USE master")
            Exec(cn, "DROP DATABASE StandInTest")
        End Using
    End Sub

    <Fact>
    Public Sub ErrorsReachTheCallerAsSqlException()
        Using cn As New SqlConnection(Server)
            cn.Open()
            Dim ex = Assert.Throws(Of SqlException)(Sub() Exec(cn, "SELECT * FROM tblNoSuchTable"))
            Assert.Equal(208, ex.Number)
            Assert.Contains("tblNoSuchTable", ex.Message)
        End Using
    End Sub
End Class
