''' <summary>
''' Integration tests for SQLLibMultiplier, which runs one request against every SqlLib in its
''' SQLLibCollection and merges the results into one DataTable, with a ServerName column when asked.
''' Both() supplies a PostgreSQL connection on localhost and a MariaDB one on 127.0.0.1. It can add
''' a third PostgreSQL connection with a wrong password, which always fails, so success and failure
''' paths run in the same call. The tests check the merged tables, per-server and summary events,
''' row-by-row copies between the two servers, per-database runs, connection status and version
''' tables, object search, and two cancellation paths: RequestCancel and CancelAllThreads.
''' </summary>
Public Class MultiplierTests
    ''' <summary>PostgreSQL (localhost) and MariaDB (127.0.0.1), and optionally a refused login.</summary>
    Private Shared Function Both(Optional withRefusedLogin As Boolean = False) As SQLLibMultiplier
        Dim multi As New SQLLibMultiplier(New DLLogger(DLLogger.LogDataType_Enum.LogNULL))
        multi.SQLLibCollection.Add(Connect("PostgreSQL"))
        multi.SQLLibCollection.Add(Connect("MySQL"))
        If withRefusedLogin Then
            Dim refused As SqlLib = Connect("PostgreSQL")
            refused.Settings.Server_Address = "127.0.0.1"
            refused.Settings.Password = "wrong"
            multi.SQLLibCollection.Add(refused)
        End If
        Return multi
    End Function

    Private Shared Function ServersOf(dt As DataTable) As List(Of String)
        ' The names are sorted but duplicates are kept, so a server returning two rows appears
        ' twice.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ServerName"))).OrderBy(Function(s) s).ToList()
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub OpensADataTableOnEveryServer(threaded As Boolean)
        Dim multi As SQLLibMultiplier = Both(True)
        Dim ok As New List(Of String), failed As New List(Of String), total As Integer = 0
        ' n in the OK event is the number of servers tried, 3 here, including the failed one.
        AddHandler multi.LastQueryExecutionOK, Sub(servers, n)
                                                   ok.AddRange(servers.Select(Function(s) s.Server_Address))
                                                   total = n
                                               End Sub
        AddHandler multi.LastQueryExecutionFailed, Sub(servers, n) failed.AddRange(servers.Select(Function(s) s.Server_Address))
        ' Sequential and threaded runs must give the same merged table: one row from each server
        ' that answered, and nothing from the refused login.
        Dim dt As DataTable = multi.OpenDataTable("SELECT CAST(42 AS INT) AS answer", "answers", Async:=threaded, IncludeServerNameInResults:=True)
        Assert.Equal("answers", dt.TableName)
        Assert.Equal({"127.0.0.1", "localhost"}, ServersOf(dt))
        Assert.All(dt.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(42, CInt(r("answer"))))
        Assert.Equal({"127.0.0.1", "localhost"}, ok.OrderBy(Function(s) s))
        Assert.Equal({"127.0.0.1"}, failed)
        Assert.Equal(3, total)
    End Sub

    <Fact>
    Public Sub RaisesEachServerEventOncePerCall()
        Dim multi As SQLLibMultiplier = Both(True)
        Dim events As Integer = 0
        ' Interlocked is used because threaded runs can raise this event from worker threads.
        AddHandler multi.ServerQueryExecutionResult, Sub(result, server, text, extra) Threading.Interlocked.Increment(events)
        multi.OpenDataTable("SELECT CAST(1 AS INT) AS one")
        Dim first As Integer = events
        ' At least one event per server is expected.
        Assert.InRange(first, 3, 100)
        events = 0
        multi.OpenDataTable("SELECT CAST(1 AS INT) AS one")
        ' A second identical call must raise exactly as many events as the first, so the count may
        ' not grow from call to call.
        Assert.Equal(first, events)
    End Sub

    <Fact>
    Public Sub CopiesATableBetweenServersThroughTwoDataTables()
        Dim multi As SQLLibMultiplier = Both()
        Dim pg As SqlLib = multi.SQLLibCollection(0), maria As SqlLib = multi.SQLLibCollection(1)
        pg.ExecuteCommand("DROP TABLE IF EXISTS copy_src")
        pg.ExecuteCommand("DROP TABLE IF EXISTS copy_back")
        maria.ExecuteCommand("DROP TABLE IF EXISTS copy_mid")
        pg.ExecuteCommand("CREATE TABLE copy_src (id INT, name VARCHAR(20), born DATE)")
        ' The rows hold a doubled quote, NULLs and an empty string, so the round trip PostgreSQL →
        ' MariaDB → PostgreSQL checks that each survives both directions.
        pg.ExecuteCommand("INSERT INTO copy_src VALUES (1, 'O''Brien', '2020-02-03'), (2, NULL, NULL), (3, '', '1999-12-31')")
        Dim copy = Function(source As Integer, destination As Integer, fromName As String, toName As String, policy As SQLLibMultiplier.EnumCopyOverwritePolicy) _
            multi.CopyObjectBetweenServers(New SQLLibMultiplier.StructCopyObjectParameters With {
                .ObjectType = SqlLib.EnumDatabaseObjectInternalType.USER_TABLE, .SourceServerCollectionIndex = source, .DestinationServerCollectionIndex = destination,
                .SourceObjectNameOrQuery = fromName, .DestinationObjectName = toName, .CopyOverwritePolicy = policy})
        Dim progress As New List(Of String)
        AddHandler multi.BulkCopyProgressChanged, Sub(table, copied, total) progress.Add(table & " " & copied & "/" & total)
        For Each stats In {copy(0, 1, "copy_src", "copy_mid", SQLLibMultiplier.EnumCopyOverwritePolicy.Skip), copy(1, 0, "copy_mid", "copy_back", SQLLibMultiplier.EnumCopyOverwritePolicy.Skip)}
            Assert.True(stats.CopyOk)
            Assert.Equal(3L, stats.RowsCopied)
        Next
        ' Progress is reported per row under the destination table name, as copied/total.
        Assert.Equal({"copy_mid 1/3", "copy_mid 2/3", "copy_mid 3/3", "copy_back 1/3", "copy_back 2/3", "copy_back 3/3"}, progress)
        Dim rows = Function(sql As SqlLib, table As String) sql.OpenDataTable("SELECT id, name, born FROM " & table & " ORDER BY id").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(IsDBNull(v), "NULL", v.ToString)))).ToList()
        Assert.Equal(rows(pg, "copy_src"), rows(pg, "copy_back"))
        ' The DATE comes back as a DateTime, so its expected text is the culture's ToString of
        ' midnight on that day.
        Assert.Equal("1|O'Brien|" & New DateTime(2020, 2, 3).ToString, rows(pg, "copy_back")(0))
        Assert.Equal("2|NULL|NULL", rows(pg, "copy_back")(1))

        ' The destination now exists with 2 rows. Skip must then refuse the copy, leaving CopyOk
        ' false, 0 rows copied and the 2 rows untouched. DropReCreate replaces the table so it
        ' matches the source again.
        maria.ExecuteCommand("DELETE FROM copy_mid WHERE id = 3")
        Dim skipped As SQLLibMultiplier.StructCopyStats = copy(0, 1, "copy_src", "copy_mid", SQLLibMultiplier.EnumCopyOverwritePolicy.Skip)
        Assert.False(skipped.CopyOk)
        Assert.Equal(0L, skipped.RowsCopied)
        Assert.Equal(2, rows(maria, "copy_mid").Count)
        Assert.True(copy(0, 1, "copy_src", "copy_mid", SQLLibMultiplier.EnumCopyOverwritePolicy.DropReCreate).CopyOk)
        Assert.Equal(rows(pg, "copy_src"), rows(maria, "copy_mid"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL", "SELECT CAST(current_database() AS VARCHAR(64)) AS db")>
    <InlineData("MySQL", "SELECT DATABASE() AS db")>
    Public Sub OpensADataTableOnEveryDatabase(serverType As String, currentDatabase As String)
        Dim multi As New SQLLibMultiplier(New DLLogger(DLLogger.LogDataType_Enum.LogNULL))
        multi.SQLLibCollection.Add(Connect(serverType))
        ' RunOnAllDatabases runs the query once in each database, so the names returned must equal
        ' the server's database list from GetDatabasesList(False).
        Dim dt As DataTable = multi.OpenDataTable(currentDatabase, RunOnAllDatabases:=True)
        Dim expected = multi.SQLLibCollection(0).GetDatabasesList(False).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).OrderBy(Function(n) n)
        Assert.Equal(expected, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("db"))).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub ValidatesAndOpensEveryConnection()
        Dim multi As SQLLibMultiplier = Both(True)
        Dim dt As DataTable = multi.ValidateConnectionStatus()
        ' DataTable.Select filters take text, so the enum is turned into its integer for the
        ' expression.
        Dim online As Integer = SqlLib.Connection_Status_Enum.Connection_Status_Online
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal(2, dt.Select("StatusEnum=" & online & " AND Status='Online'").Length)
        Assert.Equal(online, CInt(dt.Select("ServerName='localhost'")(0)("StatusEnum")))

        ' A fresh multiplier makes OpenMultipleConnections start from unopened connections. Index
        ' 2 is the refused login and must not come online.
        Dim fresh As SQLLibMultiplier = Both(True)
        fresh.OpenMultipleConnections()
        Assert.Equal(SqlLib.Connection_Status_Enum.Connection_Status_Online, fresh.SQLLibCollection(0).CurrentConnectionStatus)
        Assert.Equal(SqlLib.Connection_Status_Enum.Connection_Status_Online, fresh.SQLLibCollection(1).CurrentConnectionStatus)
        Assert.NotEqual(SqlLib.Connection_Status_Enum.Connection_Status_Online, fresh.SQLLibCollection(2).CurrentConnectionStatus)
    End Sub

    <Fact>
    Public Sub OpensManyConnectionsAtOnce()
        For run = 1 To 10
            Dim multi As New SQLLibMultiplier(New DLLogger(DLLogger.LogDataType_Enum.LogNULL))
            For i = 0 To 15
                ' Even indexes take PostgreSQL and odd ones MariaDB, giving 8 of each. All 16 must
                ' come online in every one of the 10 runs.
                multi.SQLLibCollection.Add(Connect(If(i Mod 2 = 0, "PostgreSQL", "MySQL")))
            Next
            multi.OpenMultipleConnections()
            Assert.All(multi.SQLLibCollection.Cast(Of SqlLib), Sub(s) Assert.Equal(SqlLib.Connection_Status_Enum.Connection_Status_Online, s.CurrentConnectionStatus))
        Next
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ReadsEveryServerVersion(threaded As Boolean)
        ' The argument switches threading. Either way there is one row per server, with
        ' VersionString starting with the product name.
        Dim dt As DataTable = Both().getSQLServerVersion(threaded)
        Assert.Equal(2, dt.Rows.Count)
        Assert.StartsWith("PostgreSQL", CStr(dt.Select("ServerName='localhost'")(0)("VersionString")))
        Assert.StartsWith("MySQL", CStr(dt.Select("ServerName='127.0.0.1'")(0)("VersionString")))
    End Sub

    <Fact>
    Public Sub RaisesConnectionStatusAndVersionWhenReady()
        Dim multi As SQLLibMultiplier = Both(True)
        Dim ready As DataTable = Nothing
        AddHandler multi.ServerConnectionStatusAndVersionReady, Sub(dt) ready = dt
        ' The test reads ready right after the call, so the event must have fired before
        ' GetConnectionStatusAndVersion_EventBased returned.
        multi.GetConnectionStatusAndVersion_EventBased()
        Assert.Equal(3, ready.Rows.Count)
        Dim pg As DataRow = ready.Select("ServerName='localhost'")(0)
        Assert.Equal("Online", pg("Status"))
        ' VersionEnum holds the enum's name as text, not its number.
        Assert.Equal(SqlLib.SQLServerVersion_Enum.Version_PostgreSQL_Unknown.ToString, pg("VersionEnum"))
        Assert.StartsWith("PostgreSQL", CStr(pg("VersionString")))
        ' The refused login gives the one row that is not Online and has no version string.
        Assert.Equal(1, ready.Select("Status <> 'Online' AND VersionString IS NULL").Length)
        ready = Nothing
        multi.GetConnectionStatusAndVersion_EventBased()
        ' Repeating the call again yields 3 rows, so earlier results are not added on.
        Assert.Equal(3, ready.Rows.Count)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SearchesObjectsOnEveryServer(withTasks As Boolean)
        Dim multi As SQLLibMultiplier = Both()
        For Each sql As SqlLib In multi.SQLLibCollection
            sql.ExecuteCommand("DROP TABLE IF EXISTS multi_search_me")
            sql.ExecuteCommand("CREATE TABLE multi_search_me (id INT)")
        Next
        ' Both servers get a table named multi_search_me, which a BeginsWith search for
        ' "multi_search" must find on each of them.
        Dim p As New SqlLib.StructObjectSearchParameters With {.SearchString = "multi_search", .SearchWildCardSwitch = SqlLib.EnumSearchWildCardSwitch.BeginsWith}
        Dim dt As DataTable = multi.ObjectSearch(p, withTasks)
        Assert.Equal({"127.0.0.1", "localhost"}, ServersOf(dt))
        Assert.All(dt.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("multi_search_me", r("object_name")))
    End Sub

    <Fact>
    Public Sub RequestCancelSkipsTheServersNotYetStarted()
        Dim multi As SQLLibMultiplier = Both()
        multi.MaximumThreads = 1
        ' The first result event sets RequestCancel. With one thread and no tasks, only the first
        ' server, localhost, runs; Distinct folds its several rows into one name.
        AddHandler multi.ServerQueryExecutionResult, Sub(result, server, text, extra) multi.RequestCancel = True
        Dim p As New SqlLib.StructObjectSearchParameters With {.SearchString = "%", .SearchWildCardSwitch = SqlLib.EnumSearchWildCardSwitch.ExactMatch}
        Assert.Equal({"localhost"}, ServersOf(multi.ObjectSearch(p, False)).Distinct())
        ' With tasks, a server not yet launched is skipped, and the servers that ran keep their rows.
        For run = 1 To 6
            ' With tasks, the test only requires that some server ran and that no foreign server
            ' name appears.
            Dim servers As List(Of String) = ServersOf(multi.ObjectSearch(p, True))
            Assert.NotEmpty(servers)
            Assert.All(servers, Sub(s) Assert.Contains(s, {"127.0.0.1", "localhost"}))
        Next
    End Sub

    <Theory>
    <InlineData("PostgreSQL", "SELECT CAST(1 AS INT) AS one FROM pg_sleep(30)")>
    <InlineData("MySQL", "SELECT SLEEP(30) AS one")>
    Public Sub CancelAllThreadsEndsAThreadedQuery(serverType As String, slowQuery As String)
        Dim multi As New SQLLibMultiplier(New DLLogger(DLLogger.LogDataType_Enum.LogNULL))
        multi.SQLLibCollection.Add(Connect(serverType))
        ' The canceller waits 1 s and then calls CancelAllThreads. The query sleeps for 30 s, so
        ' an elapsed time of 1–20 s shows the query was ended early.
        Dim canceller As New Threading.Thread(Sub()
                                                  Threading.Thread.Sleep(1000)
                                                  multi.CancelAllThreads()
                                              End Sub)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        canceller.Start()
        multi.OpenDataTable(slowQuery, Async:=True)
        Assert.InRange(watch.Elapsed.TotalSeconds, 1, 20)
    End Sub

    <Fact>
    Public Sub CanSourceSeeDestinationAnswersFalseWhereOpenRowsetIsUnknown()
        ' For this PostgreSQL → MariaDB pair the answer must be False.
        Assert.False(Both().CanSourceSeeDestination(0, 1))
    End Sub
End Class
