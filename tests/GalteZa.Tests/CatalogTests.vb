''' <summary>
''' Exercises SqlLib's catalogue features against live PostgreSQL and MySQL servers, and each theory
''' runs once per server type with the expected names passed in. Most tests start from WithItems,
''' which rebuilds the table cat_items with ids 1 to 3 so that counts and searches have fixed
''' answers. Results come back as DataTables, are mostly read through Column0, and are compared
''' against the connected database, which the assertions expect to be named galteza.
''' </summary>
Public Class CatalogTests
    ''' <summary>A fresh table cat_items with three rows on the given server.</summary>
    Private Shared Function WithItems(serverType As String) As SqlLib
        Dim sql As SqlLib = Connect(serverType)
        ' Dropping the table first means every test starts from exactly three rows, whatever an
        ' earlier run or test left behind.
        sql.ExecuteCommand("DROP TABLE IF EXISTS cat_items")
        sql.ExecuteCommand("CREATE TABLE cat_items (id INT, name VARCHAR(20))")
        sql.ExecuteCommand("INSERT INTO cat_items VALUES (1, 'a'), (2, 'b'), (3, 'c')")
        Return sql
    End Function

    Private Shared Function Column0(dt As DataTable) As List(Of String)
        ' Reads the first column of every row as a string, so lists of names can be compared
        ' directly.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList()
    End Function

    <Theory>
    <InlineData("PostgreSQL", "postgres")>
    <InlineData("MySQL", "mysql")>
    Public Sub ListsDatabasesSortedAndCached(serverType As String, systemDatabase As String)
        Dim sql As SqlLib = Connect(serverType)
        ' The system database passed in must appear, so this call includes system databases, and
        ' the ordinal sort check shows that the list already comes back ordered.
        Dim names As List(Of String) = Column0(sql.GetDatabasesList(True, True))
        Assert.Contains("galteza", names)
        Assert.Contains(systemDatabase, names)
        Assert.Equal(names.OrderBy(Function(n) n, StringComparer.Ordinal).ToList(), names)
        Assert.Contains("galteza", Column0(sql.GetDatabasesList(False)))
        ' The cache keeps the list in a DBName column and hands back the very same DataTable on a
        ' second call, which Assert.Same checks.
        Dim cached As DataTable = sql.Cache.DatabasesList(False, True)
        Assert.Contains("galteza", cached.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DBName"))))
        Assert.Same(cached, sql.Cache.DatabasesList(False, True))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub ListsTablesAndFindsObjects(serverType As String)
        Dim sql As SqlLib = WithItems(serverType)
        ' Both argument values still list the new table under table_name.
        Assert.Contains("cat_items", sql.GetTables(False).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("table_name"))))
        Assert.Contains("cat_items", sql.GetTables(True).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("table_name"))))
        Assert.True(sql.ObjectExists("cat_items"))
        Assert.False(sql.ObjectExists("cat_missing"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub CountsRowsOfATableAndOfAQuery(serverType As String)
        Dim sql As SqlLib = WithItems(serverType)
        ' A bare table name counts its rows, giving 3, while a SELECT is counted as a query, so
        ' ids 2 and 3 give 2.
        Assert.Equal(3L, sql.GetRowCountOf("cat_items"))
        Assert.Equal(2L, sql.GetRowCountOf("SELECT * FROM cat_items WHERE id > 1"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub SearchesObjectsByEachWildcard(serverType As String)
        Dim sql As SqlLib = WithItems(serverType)
        ' Builds search parameters limited to the one database and returns the names of the
        ' objects found.
        Dim search = Function(text As String, switch As SqlLib.EnumSearchWildCardSwitch, types As Long) As List(Of String)
                         Dim p As New SqlLib.StructObjectSearchParameters With {.SearchString = text, .SearchWildCardSwitch = switch, .ObjectType = types, .ListOfDatabases = New List(Of String) From {"galteza"}}
                         Return Column0(sql.ObjectSearch(p))
                     End Function
        Dim userTables As Long = SqlLib.EnumDatabaseObjectInternalType.USER_TABLE
        ' An ObjectType of 0 does not narrow the search by type, so an exact name finds the table.
        Assert.Equal({"cat_items"}, search("cat_items", SqlLib.EnumSearchWildCardSwitch.ExactMatch, 0))
        Assert.Equal({"cat_items"}, search("cat_it", SqlLib.EnumSearchWildCardSwitch.BeginsWith, userTables))
        Assert.Equal({"cat_items"}, search("t_items", SqlLib.EnumSearchWildCardSwitch.EndsWith, userTables))
        Assert.Equal({"cat_items"}, search("at_ite", SqlLib.EnumSearchWildCardSwitch.Contains, userTables))
        ' An exact match needs the whole name, so the prefix alone finds nothing, and a
        ' stored-procedure type filter hides the table.
        Assert.Empty(search("cat_it", SqlLib.EnumSearchWildCardSwitch.ExactMatch, 0))
        Assert.Empty(search("cat_items", SqlLib.EnumSearchWildCardSwitch.ExactMatch, SqlLib.EnumDatabaseObjectInternalType.SQL_STORED_PROCEDURE))
        ' The searchable-object list maps the name USER_TABLE to the code U.
        Assert.Equal("U", sql.GetListOfSearchableObjects().Select("ObjectName='USER_TABLE'")(0)("ObjectCode"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL", "current_database()")>
    <InlineData("MySQL", "DATABASE()")>
    Public Sub RunsOnEveryDatabase(serverType As String, currentDatabase As String)
        Dim sql As SqlLib = WithItems(serverType)
        ' A per-database run without UNION puts the connected database back.
        sql.getFileStats(Nothing, True)
        Assert.Equal("galteza", sql.Settings.Database)
        Dim perDb As DataTable = sql.OpenDataTableOnAllDatabases("SELECT COUNT(*) AS n FROM information_schema.tables")
        ' One result row comes back for each database that GetDatabasesList(False) reports.
        Assert.Equal(Column0(sql.GetDatabasesList(False)).Count, perDb.Rows.Count)
        Dim databases As List(Of String) = Column0(sql.Cache.DatabasesList(False, True))
        ' The keys follow the cached database list in order, and only the database that holds
        ' cat_items runs the query without an error.
        Dim results As Dictionary(Of String, Boolean) = sql.ExecuteCommandOnAllDatabases("SELECT * FROM cat_items")
        Assert.Equal(databases, results.Keys.ToList())
        Assert.Equal({"galteza"}, results.Where(Function(r) r.Value).Select(Function(r) r.Key))
        ' The subquery returns two rows, an error, unless {db_name} names the connected database.
        results = sql.ExecuteCommandOnAllDatabases("SELECT (SELECT 1 UNION ALL SELECT 2 FROM (SELECT 1 AS x) d WHERE " & currentDatabase & " <> '{db_name}')")
        Assert.Equal(databases, results.Keys.ToList())
        ' Every run succeeds, which shows that {db_name} is replaced by the name of the database
        ' the command is connected to, so the WHERE clause filters out the second row.
        Assert.All(results.Values, Sub(ok) Assert.True(ok))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub DetectsObjectChangesSinceTheLastRead(serverType As String)
        Dim sql As SqlLib = WithItems(serverType)
        sql.ExecuteCommand("DROP TABLE IF EXISTS cat_changed")
        ' The first check reports a change and a repeat with nothing altered reports none;
        ' creating cat_changed then flips the result back to a change exactly once.
        Assert.True(sql.IsDatabaseObjectsChangeSinceLastRead("galteza"))
        Assert.False(sql.IsDatabaseObjectsChangeSinceLastRead("galteza"))
        sql.ExecuteCommand("CREATE TABLE cat_changed (id INT)")
        Assert.True(sql.IsDatabaseObjectsChangeSinceLastRead("galteza"))
        Assert.False(sql.IsDatabaseObjectsChangeSinceLastRead("galteza"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub ListsTheObjectsOfTheConnectedDatabase(serverType As String)
        Dim rows As List(Of DataRow) = WithItems(serverType).GetObjects(False).Rows.Cast(Of DataRow).ToList()
        ' The table appears once, and every row names the connected database in database_name.
        Assert.Single(rows, Function(r) CStr(r("object_name")) = "cat_items")
        Assert.All(rows, Sub(r) Assert.Equal("galteza", CStr(r("database_name"))))
    End Sub

    <Theory>
    <InlineData("PostgreSQL", "PostgreSQL")>
    <InlineData("MySQL", "MySQL")>
    Public Sub ReportsTheServerVersion(serverType As String, expected As String)
        Dim sql As SqlLib = Connect(serverType)
        ' Neither server type gets a specific version or edition value, only the unknown one for
        ' its type, while the version string starts with the server's name.
        Assert.Equal(If(serverType = "MySQL", SqlLib.SQLServerVersion_Enum.Version_MYSQL_Unknown, SqlLib.SQLServerVersion_Enum.Version_PostgreSQL_Unknown), sql.SQLServerVersion)
        Assert.StartsWith(expected, sql.SQLServerVersionString)
        Assert.Equal(SqlLib.SQLServerEdition_Enum.Edition_Unknown, sql.SQLServerEdition)
    End Sub

    <Fact>
    Public Sub ReadsServerTimeAndOffsetOnPostgreSql()
        Dim sql As SqlLib = Connect("PostgreSQL")
        ' Assumes that the server's clock and time zone match those of the machine running the
        ' tests.
        Assert.InRange(sql.GetServerTime(), Now.AddMinutes(-5), Now.AddMinutes(5))
        Dim hours As Integer = CInt(Math.Round(TimeZoneInfo.Local.GetUtcOffset(Now).TotalHours))
        ' The rounded local offset is shown with a plus for zero or more, so 2.0 hours gives GMT
        ' +2, 0 gives GMT +0 and -5 gives GMT -5.
        Assert.Equal("GMT " & If(hours >= 0, "+", "") & hours, sql.GetServerGMT())
    End Sub
End Class
