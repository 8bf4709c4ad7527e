Public Class QueryTests
    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub ValidatesOnline(serverType As String)
        Dim sql As SqlLib = Connect(serverType)
        Assert.Equal(SqlLib.Connection_Status_Enum.Connection_Status_Online, sql.ValidateConnectionStatus())
        Assert.Equal("Online", sql.LastConnectionStatusString)
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub QueriesCommandsAndScalars(serverType As String)
        Dim sql As SqlLib = Connect(serverType)
        Assert.True(sql.ExecuteCommand("DROP TABLE IF EXISTS q_test"))
        Assert.True(sql.ExecuteCommand("CREATE TABLE q_test (id INT, name VARCHAR(20))"))
        Assert.True(sql.ExecuteCommand("INSERT INTO q_test VALUES (1, 'one'), (2, 'two')"))
        Dim dt As DataTable = sql.OpenDataTable("SELECT id, name FROM q_test ORDER BY id", "t")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("two", dt.Rows(1)("name"))
        Assert.Equal(2L, CLng(sql.ExecuteCommand_GetSingleResult("SELECT COUNT(*) FROM q_test")))
        Assert.Equal("t", dt.TableName)
    End Sub
End Class
