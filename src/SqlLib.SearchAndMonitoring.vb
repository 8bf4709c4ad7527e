Option Explicit On
Option Infer Off
Option Strict Off
Imports System.Management ' remember to include reference to System.Management dll in the project
Imports System.Text.RegularExpressions 'need to add namespace System.Text.RegularExpressions to the project properties - imports
Imports System.Reflection.BindingFlags
Imports System.Reflection
Imports System.Net.NetworkInformation
Imports System.IO


Partial Public Class SqlLib

#Region "Search"
    ''' <summary>
    ''' Searches for objects matching a string across a list of databases, building one query per
    ''' database with _SearchBuildStringForDatabase. It runs them either as one UNION ALL statement,
    ''' one after another, or as a batch through OpenDataTableArrayAsync. Any server type other than
    ''' SQL Server is forced into the one-after-another mode. Errors are reported, not thrown, so
    ''' the caller gets whatever rows were gathered before the failure.
    ''' </summary>
    Public Function ObjectSearch(ObjectSearchParameters As StructObjectSearchParameters, Optional bRunAsync As Boolean = True, Optional bUseUNION As Boolean = True) As DataTable
        Dim dtReturnDataTable As DataTable = Nothing 'holds the datatable to be returned
        Const CurrentMethodName As String = "ObjectSearch"
        Try
            ' Created first inside the Try, so even a failure in the first step returns an empty
            ' table rather than Nothing.
            dtReturnDataTable = New DataTable()

            'check that we have the list of searchable objects:
            Populate_DT_ObjectTypes()
            Dim intCountIndex As Integer = 0
            Dim sSql As String = "" 'will contain the sql string for all searched databases
            Dim astrSqls() As String = Nothing 'will contain the sql strings for each database if we run async            

            Dim dt As DataTable = Nothing 'holds result of sql on one database

            ' Normally runs once and leaves by Exit Do. The only Continue Do is the collation
            ' retry, which sets bUseUNION to False first, so a second pass always takes the
            ' non-UNION branch and cannot loop again.
            Do 'repeated only when a search with UNION has to be retried without UNION
                'just do only if we want the results for all. This is costly, 
                If ObjectSearchParameters.ListOfDatabases Is Nothing Then
                    ' When no list is supplied, the database list is fetched once and stored in
                    ' the parameters, so a retry pass reuses it instead of querying again.
                    Dim dtSearchDatabases As DataTable = GetDatabasesList(True, False, 0)
                    ObjectSearchParameters.ListOfDatabases = DataTableToListOfString(dtSearchDatabases)
                End If

                ' Every type but SQL Server, including LocalDb, falls to Case Else and is run
                ' sequentially without UNION.
                Select Case Settings.Server_Type
                    Case SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer
                        'no compatibility issues, run as normal sql server
                    Case Else
                        bRunAsync = False
                        bUseUNION = False
                End Select

                ' Raised at the start of each pass, so a collation retry sends a second Executing
                ' event after the Failed one.
                RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultExecuting, Settings, "", "")


                If bUseUNION = False Then
                    If bRunAsync = False Then
                        For intCountIndex = 0 To ObjectSearchParameters.ListOfDatabases.Count - 1
                            WriteDebug("Searching in " + ObjectSearchParameters.ListOfDatabases(intCountIndex).ToString, DLLogger.LogSeverity_Enum.LogSeverity_Verbose, CurrentMethodName)

                            sSql = _SearchBuildStringForDatabase(ObjectSearchParameters.ListOfDatabases(intCountIndex).ToString, ObjectSearchParameters.SearchString, ObjectSearchParameters.SearchWildCardSwitch, ObjectSearchParameters.ObjectType)

                            'run the queries one after the other. 
                            dt = New DataTable()
                            ' The first database is opened with bAppend False and every later one
                            ' with True; the flag is handed to OpenDataTable as its last argument.
                            Dim bAppend As Boolean
                            If intCountIndex = 0 Then
                                bAppend = False
                            Else
                                bAppend = True
                            End If
                            dt = OpenDataTable(sSql, "search", -1, False, Nothing, bAppend)

                            'merge each datatable result
                            If dt IsNot Nothing Then
                                'if we have a prev column definition in a different order raised an error here. Added Missing SchemaAction.AddWithKey to deal with this.
                                Try
                                    ' AddWithKey adds any column or key missing from the
                                    ' accumulated table. If schemas clash, the catch merges again
                                    ' with Ignore, which drops columns the result does not already
                                    ' have, and logs only a warning.
                                    dtReturnDataTable.Merge(dt, True, MissingSchemaAction.AddWithKey)
                                Catch ex As Exception
                                    'this error happens only when we have cross database. on first run we get error here
                                    dtReturnDataTable.Merge(dt, True, MissingSchemaAction.Ignore)
                                    'it is not a problem as the  search results have the same columns, so just report as we will have no issue with order of columns
                                    ReportError(ex, CurrentMethodName, DLLogger.LogSeverity_Enum.LogSeverity_Warning, False, Nothing)
                                End Try
                                ' The Counter column is added once, after the first database's
                                ' rows are merged. If the first database returned Nothing, this
                                ' block is skipped and no Counter column is added in this mode.
                                If intCountIndex = 0 Then
                                    'after first iteration, set the auto numbering column
                                    Dim colCounter As New DataColumn("Counter", System.Type.GetType("System.Int32")) 'add column for counter
                                    colCounter.AutoIncrement = True
                                    colCounter.AutoIncrementSeed = 1
                                    colCounter.AutoIncrementStep = 1
                                    colCounter.AllowDBNull = False
                                    dtReturnDataTable.Columns.Add(colCounter)
                                    ' Columns(0) is the first column that came from the first
                                    ' merged result, because Counter is appended after it.
                                    dtReturnDataTable.Columns(0).MaxLength = 1000
                                End If
                                dt = Nothing
                            End If 'if dt nothing
                        Next 'against each database
                    Else
                        ' One query per database, stored at the same index as its database in
                        ' ListOfDatabases.
                        ReDim astrSqls(ObjectSearchParameters.ListOfDatabases.Count - 1) 'set to same number of databases
                        For intCountIndex = 0 To ObjectSearchParameters.ListOfDatabases.Count - 1
                            WriteDebug("Searching in " + ObjectSearchParameters.ListOfDatabases(intCountIndex).ToString, DLLogger.LogSeverity_Enum.LogSeverity_Verbose, CurrentMethodName)
                            astrSqls(intCountIndex) = _SearchBuildStringForDatabase(ObjectSearchParameters.ListOfDatabases(intCountIndex).ToString, ObjectSearchParameters.SearchString, ObjectSearchParameters.SearchWildCardSwitch, ObjectSearchParameters.ObjectType)
                        Next 'against each database

                        'do OpenDataTableArrayAsync
                        Dim asrstrucDrArray() As StructOpenDataTableArrayResult
                        ReDim asrstrucDrArray(ObjectSearchParameters.ListOfDatabases.Count - 1)
                        ' The returned array is read by the same index as astrSqls, so entry i
                        ' holds the result for database i.
                        asrstrucDrArray = OpenDataTableArrayAsync(astrSqls, "")

                        'Add each result to the final result datatable
                        For intCountIndex = 0 To ObjectSearchParameters.ListOfDatabases.Count - 1
                            'now add the data to the datatable
                            If asrstrucDrArray(intCountIndex).dt IsNot Nothing Then
                                ' Unlike the sequential path, there is no fallback merge here. A
                                ' schema clash goes to the outer catch, which skips the OK event
                                ' and returns the rows merged so far.
                                dtReturnDataTable.Merge(asrstrucDrArray(intCountIndex).dt, True, MissingSchemaAction.AddWithKey)
                            End If
                            ' Here Counter is added after index 0 even when the first result was
                            ' Nothing; in that case Columns(0) is Counter itself.
                            If intCountIndex = 0 Then 'after first iteration, set the auto numbering column
                                Dim colCounter As New DataColumn("Counter", System.Type.GetType("System.Int32")) 'add column for counter
                                colCounter.AutoIncrement = True
                                colCounter.AutoIncrementSeed = 1
                                colCounter.AutoIncrementStep = 1
                                dtReturnDataTable.Columns.Add(colCounter)
                                dtReturnDataTable.Columns(0).MaxLength = 1000
                            End If
                        Next
                    End If
                    Exit Do
                Else 'run with UNION
                    ' Joins each database's query with UNION ALL. For databases A, B and C, the
                    ' text becomes qA, UNION ALL, qB, UNION ALL, qC, with line breaks around each
                    ' UNION ALL. sSql starts empty, so no UNION comes before the first query.
                    For intCountIndex = 0 To ObjectSearchParameters.ListOfDatabases.Count - 1
                        'one at a time, add the sql to the string and then run an Open datatable
                        If sSql <> "" Then
                            sSql += vbCrLf & " UNION ALL " & vbCrLf
                        End If
                        'append sql to search each database
                        sSql += _SearchBuildStringForDatabase(ObjectSearchParameters.ListOfDatabases(intCountIndex).ToString, ObjectSearchParameters.SearchString, ObjectSearchParameters.SearchWildCardSwitch, ObjectSearchParameters.ObjectType)
                    Next
                    Try
                        WriteDebug(sSql, DLLogger.LogSeverity_Enum.LogSeverity_Verbose, CurrentMethodName)
                        ' True is passed as the exception flag so a failure reaches the catch
                        ' below, where the collation check can decide on a retry.
                        dtReturnDataTable = OpenDataTable(sSql, "", -1, True, Nothing, False)
                        Exit Do
                    Catch ex As Exception
                        'assuming error because of collation side by side conversion
                        RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultFailed, Settings, "", "")
                        ' The retry depends on matching this exact server message text. Any other
                        ' failure is rethrown to the outer handler after the Failed event.
                        If ex.Message.Contains("Cannot resolve collation conflict for column") Then
                            WriteDebug("Retrying with no UNION.", DLLogger.LogSeverity_Enum.LogSeverity_Warning, CurrentMethodName)
                            bUseUNION = False
                            Continue Do
                        End If 'check the error returned is same as the one required to trigger a new call
                        ' Any other error is reported below, without the OK event.
                        Throw
                    End Try 'try opendatatable
                End If ' run with UNION
            Loop

            ' Reached only through Exit Do, so OK is raised once per successful search and never
            ' after an error.
            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultOK, Settings, "", "")

        Catch ex As Exception
            ' Swallowing the error here means the caller cannot tell a failed search from one with
            ' no matches, except through the Failed event or the log.
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return dtReturnDataTable
    End Function

    ''' <summary>
    ''' Makes sure DTObjectTypes is filled, then returns that field's DataTable reference itself, so
    ''' changes the caller makes to it affect the shared list.
    ''' </summary>
    Public Function GetListOfSearchableObjects() As DataTable
        'check that we have the list of searchable objects:
        Populate_DT_ObjectTypes()
        Return DTObjectTypes
    End Function


#End Region 'Search

#Region "Utility routines"

    ''' <summary>
    ''' Runs the same SQL on every database. Without UNION, each database is opened by name through
    ''' OpenDataTable's database argument, and the results are merged. With UUseUnion set, the work
    ''' goes to OpenDataTableOnAllDatabasesUnion, and ReturnTableName, QueryTimeOut and
    ''' ExcludeSystemDatabases are not passed on. Errors are logged and whatever was merged is
    ''' returned.
    ''' </summary>
    Public Function OpenDataTableOnAllDatabases(SQLText As String, Optional ReturnTableName As String = "", Optional QueryTimeOut As Integer = -1, Optional ThrowException As Boolean = False, Optional ExcludeSystemDatabases As Boolean = True, Optional UseUnion As Boolean = False) As DataTable
        Dim dtSingleDatabase As DataTable = Nothing
        Dim dtResult As DataTable = Nothing
        Try
            If UseUnion = False Then
                ' ExcludeSystemDatabases is inverted because GetDatabasesList takes an include
                ' flag as its first argument.
                Dim lstDatabases As List(Of String) = DataTableToListOfString(GetDatabasesList(Not ExcludeSystemDatabases, False, 0))
                For Each sDatabase As String In lstDatabases
                    dtSingleDatabase = OpenDataTable(SQLText, ReturnTableName, QueryTimeOut, ThrowException, sDatabase, False)
                    Try
                        ' Created only once the first database has been reached, so an empty
                        ' database list returns Nothing rather than an empty table.
                        If dtResult Is Nothing Then
                            dtResult = New DataTable()
                        End If
                        If dtSingleDatabase IsNot Nothing Then
                            dtResult.Merge(dtSingleDatabase, True, MissingSchemaAction.AddWithKey)
                        Else
                            WriteDebug("Could not merge results from database: " + sDatabase, DLLogger.LogSeverity_Enum.LogSeverity_Warning, "")
                        End If
                    Catch ex As Exception
                        ' Fallback after a schema clash. Ignore keeps only the columns the result
                        ' already has, so extra columns from this database are lost, and a warning
                        ' is logged.
                        dtResult.Merge(dtSingleDatabase, True, MissingSchemaAction.Ignore)
                        ReportError(ex, "OpenDataTableOnAllDatabases", DLLogger.LogSeverity_Enum.LogSeverity_Warning, False, Nothing)
                    End Try
                Next
            Else
                ' In this mode SQLText must contain the {db_name} placeholder, because the helper
                ' builds one copy of the query per database from it.
                dtResult = OpenDataTableOnAllDatabasesUnion(SQLText, True, ThrowException)
            End If
        Catch ex As Exception
            ReportError(ex, "OpenDataTableOnAllDatabases", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return dtResult
    End Function

    ''' <summary>
    ''' Runs InSql once per database listed by Cache.DatabasesList(False, True). With bUseUNION,
    ''' {db_name} is replaced by each DBName and the copies are joined with UNION ALL. For example,
    ''' SELECT '{db_name}' AS d over X and Y becomes SELECT 'X' AS d UNION ALL SELECT 'Y' AS d, run
    ''' once. Without it, the instance's own connection is pointed at each database in turn and the
    ''' query is run unchanged.
    ''' </summary>
    Private Function OpenDataTableOnAllDatabasesUnion(InSql As String, Optional bUseUNION As Boolean = True, Optional ThrowException As Boolean = False) As DataTable
        Dim sSql As String = ""
        Dim dtResult As DataTable = Nothing
        ' Captured before any switching so the Finally block can reconnect to the caller's
        ' database.
        Dim currentDatabase As String = Settings.Database
        Try
            If bUseUNION Then
                For intIndex As Integer = 0 To Cache.DatabasesList(False, True).Rows.Count - 1
                    If sSql <> "" Then
                        sSql += vbCrLf & " UNION ALL " & vbCrLf
                    End If
                    sSql += Replace(InSql, "{db_name}", CStr(Cache.DatabasesList(False, True).Rows(intIndex)("DBName")))
                Next
                ' The UNION path always passes False as the exception flag, whatever
                ' ThrowException says.
                dtResult = OpenDataTable(sSql, "", -1, False, Nothing, False)
            Else
                sSql = InSql
                Dim dtSingleDatabase As DataTable = Nothing
                For intIndex As Integer = 0 To Cache.DatabasesList(False, True).Rows.Count - 1
                    ' The database must be set before BuildConnectionString so the rebuilt
                    ' _ConnectionString names it. The following OpenDataTable call passes Nothing
                    ' for the database and relies on that connection.
                    Settings.Database = CStr(Cache.DatabasesList(False, True).Rows(intIndex)("DBName"))
                    _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
                    dtSingleDatabase = Nothing
                    dtSingleDatabase = OpenDataTable(sSql, "", -1, ThrowException, Nothing, False)
                    If dtSingleDatabase IsNot Nothing Then
                        If dtResult IsNot Nothing Then
                            ' The first non-empty result becomes dtResult itself, and later ones
                            ' are merged into it with the default schema handling.
                            dtResult.Merge(dtSingleDatabase)
                        Else
                            dtResult = dtSingleDatabase
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            ' The error is rethrown only on request, and the Finally block still restores the
            ' database either way.
            If ThrowException Then
                Throw
            End If
        Finally
            ' The per-database runs switch Settings.Database, so the connected database is put back.
            If Settings.Database <> currentDatabase Then
                Settings.Database = currentDatabase
                _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
            End If
        End Try
        Return dtResult
    End Function

    ''' <summary>
    ''' Refreshes the cached checksum for WhichDatabase and compares it with the single
    ''' _DatabaseObjectsChecksumLast field. A stored value of 0 counts as "never read" and returns
    ''' True. For example, checksums 5, 5 and 7 on three calls give True, False and True. Because
    ''' there is one field for all databases, alternating between databases compares each against
    ''' the other's last checksum.
    ''' </summary>
    Public Function IsDatabaseObjectsChangeSinceLastRead(WhichDatabase As String) As Boolean
        Dim bChanged As Boolean = True
        Cache.DatabaseObjectsChecksumSet(WhichDatabase)
        Dim lngChecksum As Long = Cache.DatabaseObjectsChecksum(WhichDatabase)
        If _DatabaseObjectsChecksumLast = 0 Then
            bChanged = True
            _DatabaseObjectsChecksumLast = Cache.DatabaseObjectsChecksum(WhichDatabase)
        ElseIf _DatabaseObjectsChecksumLast = lngChecksum Then
            bChanged = False
        Else
            bChanged = True
            _DatabaseObjectsChecksumLast = lngChecksum
        End If
        Return bChanged
    End Function

#End Region  'Utility routines

#Region "Resource Usage"

    ''' <summary>
    ''' Picks the memory script that matches the server version. Below 2008 it uses the 2005 text,
    ''' from 2008 up to but not including 2012 the 2008 text, and 2012 or later the 2012 text. It
    ''' returns Nothing for server types other than SQL Server and LocalDb.
    ''' </summary>
    Public Function GetMemoryInfo() As DataTable
        Dim memoryInfoSql As String = ""
        Dim dt As DataTable
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
            ' The version is queried only while it is still NotChecked, so it is fetched at most
            ' once per instance until that field is reset.
            If _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_NotChecked Then
                GetSQLServerVersion(-1)
            End If
            If SQLServerVersion < SQLServerVersion_Enum.Version_SQL_Server_2008 Then
                memoryInfoSql = Config.sql_memoryinfo_SQLServer_2005
            ElseIf SQLServerVersion < SQLServerVersion_Enum.Version_SQL_Server_2012 Then
                memoryInfoSql = Config.sql_memoryinfo_SQLServer_2008
            Else
                memoryInfoSql = Config.sql_memoryinfo_SQLServer_2012
            End If

            dt = OpenDataTable(memoryInfoSql, "MemoryInfo", -1, False, Nothing, False)
        Else
            WriteDebug("GetMemoryInfo not supported for " + Settings.Server_Type.ToString, DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "")
            dt = Nothing
        End If
        Return dt
    End Function

    Public Function GetRowCountOf(TableOrQuery As String) As Long
        Dim sSql As String = ""
        ' Any argument containing "select" in any case is treated as a query, so a table name such
        ' as SelectedItems also takes the query script.
        Dim bIsQuery As Boolean = LCase(TableOrQuery).Contains("select")
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
            If _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_NotChecked Then
                GetSQLServerVersion(-1)
            End If
            If Not bIsQuery Then
                ' Only versions after 2000 get the quick table count; 2000 itself uses the regular
                ' script.
                If SQLServerVersion > SQLServerVersion_Enum.Version_SQL_Server_2000 Then
                    sSql = Config.sql_rowcount_table_quick_SQLServer
                Else
                    sSql = Config.sql_rowcount_table_regular_SQLServer
                End If
            Else
                sSql = Config.sql_rowcount_tablequery_SQLServer
            End If
        Else
            ' Other server types also use the SQL Server script texts, chosen only by whether the
            ' argument looks like a query.
            sSql = If(bIsQuery, Config.sql_rowcount_tablequery_SQLServer, Config.sql_rowcount_table_regular_SQLServer).ToString
        End If
        ' The table name or query is placed into the script as raw text, without quoting.
        sSql = Replace(sSql, "{object_name}", TableOrQuery)
        Return CLng(ExecuteCommand_GetSingleResult(sSql))
    End Function

    Public Shared Sub Cache_SetServerObjectsChecksum()
        Config.sql_ObjectsChecksum_SqlServer.ToString()
    End Sub

#End Region   'Resource Usage

#Region "Server State"

    Public Function GetCpuUsage() As Double
        Dim qrystr As String = Config.sql_cpu_SQLServer
        ' The script's single result is capped at 100, so a reading of 104.2 is returned as 100.
        Dim dblCpuUsageResult As Double = CDbl(ExecuteCommand_GetSingleResult(qrystr))
        If dblCpuUsageResult > 100 Then dblCpuUsageResult = 100
        Return dblCpuUsageResult
    End Function

    Public Function GetServerTime() As Date
        Dim sSql As String = "SELECT GETDATE()"
        ' Only PostgreSQL gets CURRENT_TIMESTAMP; every other server type runs GETDATE().
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
            sSql = "SELECT CURRENT_TIMESTAMP"
        End If
        Return CDate(ExecuteCommand_GetSingleResult(sSql))
    End Function

    ''' <summary>
    ''' Builds a label from the server's whole-hour UTC offset. An offset of 2 gives "GMT +2", 0
    ''' gives "GMT +0" and -5 gives "GMT -5". Fractional-hour offsets are reduced to whole hours by
    ''' the server expression.
    ''' </summary>
    Public Function GetServerGMT() As String
        Dim sSql As String = "SELECT DATEDIFF(hour,GETUTCDATE(),GETDATE())"
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
            sSql = "select date_part('hour' ,now() - now() at time zone 'utc')"
        End If
        Dim intHoursOffset As Integer = CInt(ExecuteCommand_GetSingleResult(sSql))
        Dim sResult As String = "GMT "
        ' Only zero and positive values need an explicit sign, because negative numbers already
        ' format with "-".
        If intHoursOffset >= 0 Then
            sResult += "+"
        End If
        sResult += intHoursOffset.ToString
        Return sResult
    End Function

    ''' <summary>
    ''' Returns file and filegroup statistics for the current database, or for every database by
    ''' switching the connection per database without UNION. Errors are logged, then either rethrown
    ''' or turned into Nothing, depending on ThrowEx.
    ''' </summary>
    Public Function GetDatabaseFileStats(Optional bRunOnAllDatabases As Boolean = False, Optional ThrowEx As Boolean = False) As DataTable
        Try
            Dim sSql As String = Config.sql_Database_File_FileGroup_Stats_SQLServer
            Dim dt As DataTable
            If Not bRunOnAllDatabases Then
                dt = OpenDataTable(sSql, "", -1, ThrowEx, Nothing, False)
            Else
                dt = OpenDataTableOnAllDatabasesUnion(sSql, False, ThrowEx)
            End If
            Return dt
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            If ThrowEx Then
                Throw
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads file I/O counters and, when a snapshot from an earlier call exists in dtLastFileStats,
    ''' fills in per-file deltas and per-second rates. For example, 5,000,000 bytes read now against
    ''' 3,000,000 before, over sample_ms 12,000 against 10,000, gives 2,000,000 bytes since the last
    ''' call. The factor is 1000/2000 = 0.5, so the rate is 1,000,000 bytes per second.
    ''' </summary>
    Public Function getFileStats(Optional LogicalFileName As String = Nothing, Optional openOnAllDatabases As Boolean = False, Optional onlyShowFilesWithActivity As Boolean = False) As DataTable
        Dim dtFileStats As DataTable = Nothing
        Try
            Dim sSql As String = Config.sql_getFileStats
            Dim drCurrent As DataRow = Nothing
            ' Without a file name, the {LogicalFileName} placeholder is left in the script text as
            ' it is.
            If LogicalFileName IsNot Nothing Then
                sSql = sSql.Replace("{LogicalFileName}", LogicalFileName)
            End If
            If Not openOnAllDatabases Then
                dtFileStats = OpenDataTable(sSql, "", -1, False, Nothing, False)
            Else
                dtFileStats = OpenDataTableOnAllDatabasesUnion(sSql, False, False)
            End If
            Dim astrPrimaryKey() As String = {"database_name", "file_id"}
            ' The key on database_name and file_id lets a later Merge into the snapshot match
            ' files. Making the table writable is what allows the since-last-call and per-second
            ' columns to be filled below.
            dtFileStats = setDatatablePrimarykey(dtFileStats, astrPrimaryKey)
            dtFileStats = makeDatatableWritable(dtFileStats)
            If dtLastFileStats IsNot Nothing Then
                Dim drLast As DataRow = Nothing
                If dtLastFileStats.Rows.Count > 0 Then
                    For intIndex As Integer = 0 To dtFileStats.Rows.Count - 1
                        If intIndex = dtFileStats.Rows.Count Then
                            Exit For
                        End If
                        drCurrent = dtFileStats.Rows(intIndex)
                        Try
                            ' Quotes in the physical name are doubled for the Select filter. When
                            ' no earlier row matches, indexing the empty array throws, the catch
                            ' sets drLast to Nothing, and that row gets no deltas.
                            drLast = dtLastFileStats.Select("physical_name='" + drCurrent("physical_name").ToString.Replace("'", "''") + "'")(0)
                        Catch ex As Exception
                            drLast = Nothing
                            LoggerObject.WriteDebug("Could not locate " + drCurrent("physical_name").ToString + " on filestats snapshot. Ignoring and creating a new copy", "", DLLogger.LogSeverity_Enum.LogSeverity_Warning)
                        End Try
                        If drLast IsNot Nothing Then
                            drCurrent = dtFileStats.Rows(intIndex)
                            drCurrent.BeginEdit()
                            drCurrent("num_of_bytes_read_since_last_call") = dtFileStats.Rows(intIndex)("num_of_bytes_read") - drLast("num_of_bytes_read")
                            drCurrent("num_of_bytes_write_since_last_call") = dtFileStats.Rows(intIndex)("num_of_bytes_written") - drLast("num_of_bytes_written")
                            Dim lngElapsedMs As Long = CLng(dtFileStats.Rows(intIndex)("sample_ms") - drLast("sample_ms"))
                            Dim dblPerSecondFactor As Double = 1
                            ' A zero or negative elapsed time leaves the factor at 1, so the rate
                            ' then equals the raw byte delta.
                            If lngElapsedMs > 0 Then
                                dblPerSecondFactor = 1000 / lngElapsedMs
                            End If
                            drCurrent("avg_bytes_read_per_second") = dtFileStats.Rows(intIndex)("num_of_bytes_read_since_last_call") * dblPerSecondFactor
                            drCurrent("avg_bytes_write_per_second") = dtFileStats.Rows(intIndex)("num_of_bytes_write_since_last_call") * dblPerSecondFactor
                            ' Committing the row keeps these computed values from showing as
                            ' pending edits.
                            drCurrent.AcceptChanges()
                        End If
                    Next
                End If
            End If
            ' The snapshot is copied before inactive rows are deleted, so the next call can still
            ' find every file. Rows where both deltas are zero are then deleted, and AcceptChanges
            ' commits the deletions.
            If onlyShowFilesWithActivity Then
                dtLastFileStats = dtFileStats.Copy()
                drCurrent = Nothing
                For Each drCurrent In dtFileStats.Rows
                    If drCurrent("num_of_bytes_read_since_last_call") = 0 And drCurrent("num_of_bytes_write_since_last_call") = 0 Then
                        drCurrent.Delete()
                    End If
                Next
                dtFileStats.AcceptChanges()
            ElseIf dtLastFileStats Is Nothing Then
                dtLastFileStats = dtFileStats
            Else
                dtLastFileStats.Merge(dtFileStats)
            End If
        Catch ex As Exception
            ReportError(ex, "sqlLib.getFileStats", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return dtFileStats
    End Function

    Public Function GetTableListForFileGroup(sFileGroup As String) As DataTable
        ' The file group name is placed into the script as raw text.
        Dim sSql As String = Replace(Config.sql_ListTables_PerFileGroup_SQLServer, "{filegroup}", sFileGroup)
        ' For 2014 and later, lines marked "-- {sql2014}" are uncommented and the "N/A" cross join
        ' is commented out, switching the script to its 2014 form.
        If SQLServerVersion >= SQLServerVersion_Enum.Version_SQL_Server_2014 Then
            sSql = sSql.Replace("-- {sql2014}", "")
            sSql = sSql.Replace("CROSS JOIN (SELECT 'N/A'", "-- CROSS JOIN (SELECT 'N/A'")
        End If
        Return OpenDataTable(sSql, "", -1, False, Nothing, False)
    End Function

    Public Function GetCpuUsage(WaitForDelayOverrideString As String) As Double
        ' Replaces only the exact literal '0:00:01.000' in the script. If that text is absent, the
        ' script runs with its own delay.
        Dim qrystr As String = Replace(Config.sql_cpu_SQLServer, "'0:00:01.000'", "'" + WaitForDelayOverrideString + "'") 'increase latency from time to time based on current server load. see SQL file for more info
        Dim dblCpuUsageResult As Double = CDbl(ExecuteCommand_GetSingleResult(qrystr))
        If dblCpuUsageResult > 100 Then dblCpuUsageResult = 100
        Return dblCpuUsageResult
    End Function

#End Region 'Server State

#Region "Transactions and Workload"

    ''' <summary>
    ''' Like the other single-script functions below, this runs a fixed Config script on the current
    ''' connection and returns OpenDataTable's result as it is.
    ''' </summary>
    Public Function GetOrphanTablesList() As DataTable
        Dim sql As String = Config.sql_GetOrphanTablesList
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function

    Public Function GetMasterBlockerInfo() As DataTable
        Dim sql As String = Config.sql_GetMasterBlockersInfo
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function

    Public Function GetActiveSQLCommands() As DataTable
        Dim sql As String = Config.sql_GetActiveSQLCommands_SQLServer
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function


    Public Function GetActiveOpenTransactions() As DataTable
        Dim sql As String = Config.sql_GetActiveOpenTransactions_SQLServer
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function

#End Region 'Transactions and Workload

#Region "Job scheduling"

    Public Function GetJobsOutlook() As DataTable
        Dim sql As String = Config.sql_GetJobsOutlook_SqlServer
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function

    Public Function GetJobsCurrentlyRunning() As DataTable
        Dim sql As String = Config.sql_GetJobsCurrentlyRunning_SqlServer
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function

#End Region 'Job scheduling

#Region "Execution Statistics"

    Public Function GeLiveExecutionStatsCount(Optional sampleSeconds As Integer = 1) As DataTable
        Dim sql As String = Config.sql_GetLiveExecutionStatsCount
        ' Only 2 through 9 seconds are applied, by rewriting '0:00:01' as '0:00:0N'; for example,
        ' 5 becomes '0:00:05'. A value of 1, 10 or more, or zero or less keeps the 1-second
        ' sample.
        If sampleSeconds > 1 And sampleSeconds < 10 Then
            sql = sql.Replace("'0:00:01'", "'0:00:0" + sampleSeconds.ToString + "'")
        End If
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function

#End Region 'Execution Statistics

#Region "Long Running Jobs"

    Public Function GetJobsLongRunning() As DataTable
        Dim sql As String = Config.sql_GetJobsLongRunning_SqlServer
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function

#End Region

#Region "Resources"

    Public Function GetIOActivity() As DataTable
        Dim sql As String = Config.sql_GetIOActivity
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function

    Public Function GetIOActivityHighLevel() As DataTable
        Dim sql As String = Config.sql_GetIOActivityHighLevel
        Return OpenDataTable(sql, "", -1, False, Nothing, False)
    End Function

    Public Function GetIPAddress() As String
        Dim sql As String = Config.sql_getIPAddress
        Dim sResult As String = ""
        sResult = CStr(ExecuteCommand_GetSingleResult(sql))
        ' An empty first result falls back to the second script, whose result is returned even if
        ' it is also empty.
        If sResult = "" Then
            sql = Config.sql_getIPAddress2
            sResult = CStr(ExecuteCommand_GetSingleResult(sql))
        End If
        Return sResult
    End Function

    Public Function getMachineName() As String
        Dim sql As String = Config.sql_getMachineName
        Dim sResult As String = ""
        sResult = CStr(ExecuteCommand_GetSingleResult(sql))
        ' Same fallback as GetIPAddress: an empty first result triggers the second script.
        If sResult = "" Then
            sql = Config.sql_getMachineName2
            sResult = CStr(ExecuteCommand_GetSingleResult(sql))
        End If
        Return sResult
    End Function

    Public Function getCurrentDatabaseSizeMB(Optional specificDriveLetter As Char = Nothing) As Double
        Dim sql As String = ""
        Try
            ' The default Char is Chr(0), which compares equal to Nothing, so the whole-database
            ' script is used. Otherwise the drive letter replaces {%1}, for example 'D' becomes
            ' "D".
            If specificDriveLetter = Nothing Then
                sql = Config.sql_getCurrentDatabaseSize
            Else
                sql = Replace(Config.sql_getCurrentDatabaseSize_SpecificDrive, "{%1}", CStr(specificDriveLetter))
            End If
            Dim dt As DataTable = OpenDataTable(sql, "", -1, False, Nothing, False)
            ' Reads only the first row. A DBNull size returns 0, and a missing row or table throws
            ' into the catch, which also returns 0.
            If Not IsDBNull(dt.Rows(0)("size_mb")) Then
                Return CDbl(dt.Rows(0)("size_mb"))
            End If
            Return 0
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            Return 0
        End Try
    End Function

    Public Function getCurrentDatabaseSizeDetailed(Optional includeSystemObjects As Boolean = False) As Object
        Dim sql As String = Config.sql_getCurrentDatabaseSize_Detailed
        ' Excluding system objects works by turning the block-comment markers around the <sys>
        ' section into line comments, which makes the SQL between them active.
        If Not includeSystemObjects Then
            sql = sql.Replace("/*--<sys> ", "--<sys> ")
            sql = sql.Replace("--<sys>*/", "--<sys>")
        End If
        Dim dt As DataTable = Nothing
        Try
            dt = OpenDataTable(sql, "", -1, False, Nothing, False)
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return dt
    End Function

    Public Function GetAvailbleSQLServers() As DataTable
        Try
            ' Asks the network for visible SQL Server instances through the .NET enumerator.
            ' Errors are logged and Nothing is returned.
            Return System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources()
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a text such as a Windows version name followed by "32bit" or "64bit" from xp_msver
    ''' rows. It returns "N/A" only when the query fails or returns no table.
    ''' </summary>
    Public Function GetOsInfo() As String
        Dim sql As String = "exec xp_msver"
        Dim sResult As String = "N/A"
        Dim sPlatform As String = ""
        Dim sWindowsVersion As String = ""
        Dim dt As DataTable
        Try
            dt = OpenDataTable(sql, "", -1, False, Nothing, False)
            If dt IsNot Nothing Then
                For Each dr As Object In dt.Rows
                    If dr.item("Name") = "Platform" Then
                        ' "86" is checked before "64", and a Platform value containing neither
                        ' leaves the platform part empty.
                        If InStr(dr.item("Character_Value"), "86") > 0 Then
                            sPlatform = "32bit"
                        ElseIf InStr(dr.item("Character_Value"), "64") > 0 Then
                            sPlatform = "64bit"
                        Else
                            sPlatform = ""
                        End If
                    End If
                    If dr.item("Name") = "WindowsVersion" Then
                        ' Only the first three characters are parsed as the version number, so
                        ' "6.1 (7601)" is read as 6.1 before being passed to
                        ' WindowsVersionToString.
                        sWindowsVersion = WindowsVersionToString(CDbl(Left(dr.item("Character_Value"), 3)), 0)
                    End If
                Next
                sResult = sWindowsVersion + " " + sPlatform
            End If
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return sResult
    End Function

#End Region 'Resources

End Class
