''' <summary>
''' Tests a single SqlLib against both PostgreSQL and MariaDB through theories: connection
''' validation, commands, data tables and scalars, the exact sequence of ServerQueryExecutionResult
''' events, and how failing queries are reported, as Nothing, False or an exception. The last test
''' counts the server's sessions for the login before and after ten failing calls, to show that
''' failed calls do not leave sessions open.
''' </summary>
Public Class QueryTests
    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub ValidatesOnline(serverType As String)
        Dim sql As SqlLib = Connect(serverType)
        ' Besides returning the status enum, ValidateConnectionStatus stores its text in
        ' LastConnectionStatusString.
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
        ' The second argument becomes the TableName of the returned DataTable.
        Dim dt As DataTable = sql.OpenDataTable("SELECT id, name FROM q_test ORDER BY id", "t")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("two", dt.Rows(1)("name"))
        ' CLng accepts whatever numeric type each server returns for COUNT(*).
        Assert.Equal(2L, CLng(sql.ExecuteCommand_GetSingleResult("SELECT COUNT(*) FROM q_test")))
        Assert.Equal("t", dt.TableName)
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub ReportsEachQueryAndItsFailure(serverType As String)
        Dim sql As SqlLib = Connect(serverType)
        Dim events As New List(Of SqlLib.QueryExecutionResultEnum)
        AddHandler sql.ServerQueryExecutionResult, Sub(result, server, text, extra) events.Add(result)
        Assert.Equal(7, CInt(sql.OpenDataTableAsync("SELECT CAST(7 AS INT) AS seven").Rows(0)(0)))
        ' OpenDataTableAsync must raise exactly two Executing events followed by two OK events, in
        ' that order.
        Assert.Equal({SqlLib.QueryExecutionResultEnum.QueryResultExecuting, SqlLib.QueryExecutionResultEnum.QueryResultExecuting,
                      SqlLib.QueryExecutionResultEnum.QueryResultOK, SqlLib.QueryExecutionResultEnum.QueryResultOK}, events.ToArray())
        events.Clear()
        ' A failing query returns Nothing and raises a Failed event. With ThrowException:=True it
        ' throws instead, and ExecuteCommand reports failure by returning False.
        Assert.Null(sql.OpenDataTable("SELECT * FROM no_such_table"))
        Assert.Contains(SqlLib.QueryExecutionResultEnum.QueryResultFailed, events)
        Assert.ThrowsAny(Of Exception)(Function() sql.OpenDataTable("SELECT * FROM no_such_table", ThrowException:=True))
        Assert.False(sql.ExecuteCommand("DELETE FROM no_such_table"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL", "SELECT COUNT(*) FROM pg_stat_activity WHERE usename = 'galteza'")>
    <InlineData("MySQL", "SELECT COUNT(*) FROM information_schema.processlist WHERE user = 'galteza'")>
    Public Sub FailedCommandsCloseTheirConnections(serverType As String, sessionsQuery As String)
        Dim sql As SqlLib = Connect(serverType)
        ' Counts the server's sessions for the login galteza. The counting query's own session is
        ' included, which is why the final lower bound is 1.
        Dim sessions = Function() CLng(sql.ExecuteCommand_GetSingleResult(sessionsQuery))
        Dim before As Long = sessions()
        For i As Integer = 1 To 5
            Assert.False(sql.ExecuteCommand("SELECT * FROM no_such_table"))
            Assert.Null(sql.ExecuteCommand_GetSingleResult("SELECT * FROM no_such_table"))
        Next
        ' Ten calls that kept their connections would leave ten more sessions. A server ends a
        ' closed session shortly after the client leaves, and other programs' sessions may come
        ' and go meanwhile.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Polls every 100 ms for up to 20 s, allowing a margin of 4 sessions over the starting
        ' count.
        While sessions() > before + 4 And watch.Elapsed.TotalSeconds < 20
            Threading.Thread.Sleep(100)
        End While
        Assert.InRange(sessions(), 1, before + 4)
    End Sub
End Class
