' Helpers for the partial SqlLib class. They turn stored enum state (server version, edition and
' the other version parts) into display text. They build SQL text: column definition fragments,
' object search queries, and rewrites for the Azure SQL service. They also set up in-memory
' DataTables and keys, cache connections, stop worker threads, and run index and sort-column
' queries through OpenDataTable and ExecuteCommand_GetSingleResult. Shared state matters here:
' SearchConvertTypeToString reads DTObjectTypes by column position, so Populate_DT_ObjectTypes
' must run before any search string is built. Most failures are passed to ReportError and not
' rethrown, so callers get a fallback value.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json

Partial Public Class SqlLib

#Region "  PRIVATE METHODS"

    ''' <summary>
    ''' Maps _SQLServerEdition to a short label. Any value not listed leaves the empty string, and
    ''' convertVersionInfoEnumToString takes that as the signal to leave out the edition part
    ''' entirely.
    ''' </summary>
    Private Function ConvertEnumToServerEdition() As String
        Dim vOut As String = ""
        Select Case _SQLServerEdition
            Case SQLServerEdition_Enum.Edition_Beta
                vOut = "Beta"
            Case SQLServerEdition_Enum.Edition_Community
                vOut = "Community"
            Case SQLServerEdition_Enum.Edition_CE
                vOut = "CE"
            Case SQLServerEdition_Enum.Edition_Developer
                vOut = "Developer"
            Case SQLServerEdition_Enum.Edition_Enterprise
                vOut = "Enterprise"
            Case SQLServerEdition_Enum.Edition_Azure
                vOut = "Azure"
            Case SQLServerEdition_Enum.Edition_Express
                vOut = "Express"
            Case SQLServerEdition_Enum.Edition_MSDE
                vOut = "MSDE"
            Case SQLServerEdition_Enum.Edition_Personal
                vOut = "Personal"
            Case SQLServerEdition_Enum.Edition_Standard
                vOut = "Standard"
            Case SQLServerEdition_Enum.Edition_Web
                vOut = "Web"
            Case SQLServerEdition_Enum.Edition_WorkGroup
                vOut = "Workgroup"
        End Select
        Return vOut
    End Function

    ''' <summary>
    ''' Maps _SQLServerVersion to a product label covering SQL Server, MySQL, PostgreSQL and
    ''' Firebird values; any unlisted value falls to Case Else and yields "Unchecked". vout starts
    ''' empty, so each concatenation acts as a plain assignment.
    ''' </summary>
    Private Function ConvertEnumToServerVersion() As String
        Dim vout As String = ""
        Select Case _SQLServerVersion
            Case SQLServerVersion_Enum.Version_SQL_Server_6_5
                vout = vout & "SQL Server 6.5"
            Case SQLServerVersion_Enum.Version_SQL_Server_7
                vout = vout & "SQL Server 7.0"
            Case SQLServerVersion_Enum.Version_SQL_Server_2000
                vout = vout & "SQL Server 2000"
            Case SQLServerVersion_Enum.Version_SQL_Server_2005
                vout = vout & "SQL Server 2005"
            Case SQLServerVersion_Enum.Version_SQL_Server_2008
                vout = vout & "SQL Server 2008"
            Case SQLServerVersion_Enum.Version_SQL_Server_2008_R2
                vout = vout & "SQL Server 2008 R2"
            Case SQLServerVersion_Enum.Version_SQL_Server_2012
                vout = vout & "SQL Server 2012"
            Case SQLServerVersion_Enum.Version_SQL_Server_2012_LocalDb
                vout = vout & "SQL Server 2012 (LocalDb)"
            Case SQLServerVersion_Enum.Version_SQL_Server_2014
                vout = vout & "SQL Server 2014"
            Case SQLServerVersion_Enum.Version_SQL_Server_2014_LocalDb
                vout = vout & "SQL Server 2014 (LocalDb)"
            Case SQLServerVersion_Enum.Version_SQL_Server_2016
                vout = vout & "SQL Server 2016"
            Case SQLServerVersion_Enum.Version_SQL_Server_2017
                vout = vout & "SQL Server 2017"
            Case SQLServerVersion_Enum.Version_SQL_Server_2019
                vout = vout & "SQL Server 2019"
            Case SQLServerVersion_Enum.Version_SQL_Server_2021
                vout = vout & "SQL Server 2021"
            Case SQLServerVersion_Enum.Version_SQL_Server_Unknown
                vout = vout & "SQL Server Unknown"
            Case SQLServerVersion_Enum.Version_MYSQL_3
                vout = vout & "MySQL 3"
            Case SQLServerVersion_Enum.Version_MYSQL_4
                vout = vout & "MySQL 4"
            Case SQLServerVersion_Enum.Version_MYSQL_5
                vout = vout & "MySQL 5"
            Case SQLServerVersion_Enum.Version_MYSQL_5_1
                vout = vout & "MySQL 5.1"
            Case SQLServerVersion_Enum.Version_MYSQL_6
                vout = vout & "MySQL 6"
            Case SQLServerVersion_Enum.Version_MYSQL_7
                vout = vout & "MySQL 7"
            Case SQLServerVersion_Enum.Version_MYSQL_Unknown
                vout = vout & "MySQL"
            Case SQLServerVersion_Enum.Version_PostgreSQL_Unknown
                vout = vout & "PostgreSQL"
            Case SQLServerVersion_Enum.Version_PostgreSQL_7
                vout = vout & "PostgreSQL 7"
            Case SQLServerVersion_Enum.Version_PostgreSQL_8
                vout = vout & "PostgreSQL 8"
            Case SQLServerVersion_Enum.Version_PostgreSQL_9
                vout = vout & "PostgreSQL 9"
            Case SQLServerVersion_Enum.Version_PostgreSQL_10
                vout = vout & "PostgreSQL 10"
            Case SQLServerVersion_Enum.Version_Firebird_Unknown
                vout = vout & "Firebird"
            Case Else
                vout = vout & "Unchecked"
        End Select
        Return vout
    End Function

    ''' <summary>
    ''' Turns a major.minor Windows version held as a Double into a name with the number appended in
    ''' parentheses, e.g. 6.1 gives "Windows 7/Server 2008 R2 (6.1)". Select Case compares the
    ''' Double for exact equality, so a value such as 6.4 falls to Case Else and gives "Windows
    ''' 6.4".
    ''' </summary>
    Private Shared Function WindowsVersionToString(v As Double, Optional build As Integer = 0) As String
        Dim vOut As String = ""
        Select Case v
            Case 5.0
                vOut = "Windows 2000 (" & v.ToString & ")"
            Case 5.1
                vOut = "Windows XP (" & v.ToString & ")"
            Case 5.2
                vOut = "Windows Server 2003/R2 (" & v.ToString & ")"
            Case 6.0
                vOut = "Windows Vista/Server 2008 (" & v.ToString & ")"
            Case 6.1
                vOut = "Windows 7/Server 2008 R2 (" & v.ToString & ")"
            Case 6.2
                vOut = "Windows 8/Server 8 (" & v.ToString & ")"
            Case 6.3
                vOut = "Windows 8.1/Server 2012 R2 (" & v.ToString & ")"
            Case 10.0
                vOut = "Windows 10 (" & v.ToString & ")"
            Case Else
                vOut = "Windows " & v.ToString
        End Select
        Return vOut
    End Function

    ''' <summary>
    ''' Builds one column's type fragment for a CREATE TABLE statement. ConvertDataTableTypeToSQL
    ''' supplies the base type from the .NET type name and MaxLength. A Unique column then gets
    ''' PRIMARY KEY, and an auto-increment column gets a suffix chosen by Settings.Server_Type.
    ''' </summary>
    Private Function ConvertDataColumnToSQL(dc As DataColumn, Optional IncludeIdentity As Boolean = True) As String
        Dim vOut As String = ""
        vOut = ConvertDataTableTypeToSQL(dc.DataType.ToString, dc.MaxLength)

        If dc.Unique = True Then
            vOut = vOut & " PRIMARY KEY"
        End If

        ' Identity text is added only when the column auto-increments and the caller has not
        ' turned IncludeIdentity off. For SQL Server, a seed of 1 and a step of 1 gives " IDENTITY
        ' (1,1)". A server type not matched below gets no identity text at all.
        If dc.AutoIncrement = True And IncludeIdentity = True Then
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                vOut = vOut & " IDENTITY (" & dc.AutoIncrementSeed.ToString & "," & dc.AutoIncrementStep.ToString & ")"
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                vOut = vOut & " AUTO_INCREMENT"
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                ' For PostgreSQL, SERIAL is a type rather than a suffix. A key column whose
                ' fragment contains "INT PRIMARY KEY" has that text rewritten to "SERIAL PRIMARY
                ' KEY " (trailing space included). A non-key column just gets " SERIAL" appended
                ' after its base type.
                If dc.Unique = True And vOut.Contains("PRIMARY KEY") = True Then
                    vOut = vOut.Replace("INT PRIMARY KEY", "SERIAL PRIMARY KEY ")
                Else
                    vOut = vOut & " SERIAL"
                End If
            End If
        End If

        Return vOut
    End Function

    ''' <summary>
    ''' Clears ReadOnly on every column of the given table in place and returns the same instance,
    ''' so the call can wrap an expression that produces the table.
    ''' </summary>
    Private Function makeDatatableWritable(dt As DataTable) As DataTable
        For Each dc In dt.Columns
            dc.ReadOnly = False
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Composes the full version line. Each optional part is prefixed with a space and passed
    ''' through RTrim, so an empty part leaves no trailing blank. For example, with the edition
    ''' "Express", the text " Express Edition" is appended after version, service pack and
    ''' architecture.
    ''' </summary>
    Private Function convertVersionInfoEnumToString() As String
        Dim vOut As String = ""

        vOut = vOut & ConvertEnumToServerVersion()
        vOut = vOut & RTrim(" " & convertEnumToServicePack())
        vOut = vOut & RTrim(" " & convertEnumToArchitecture())
        If ConvertEnumToServerEdition() <> "" Then vOut = vOut & RTrim(" " & ConvertEnumToServerEdition() & " Edition")
        ' The raw version is wrapped in parentheses before RTrim, so when _SQLServerRawVersion is
        ' empty the result still ends in " ()".
        vOut = vOut & RTrim(" (" & _SQLServerRawVersion & ")")

        Return vOut
    End Function

    ''' <summary>
    ''' Walks ThreadCollection by index and calls Abort on each thread whose state equals Running.
    ''' DoEvents on both sides lets the UI message loop keep pumping while threads are torn down.
    ''' </summary>
    Private Sub _StopAllThreads()
        Try
            'Found that stopping a thread can be difficult (ie: stop button doesn't work).
            'Here we force the thread to stop by aborting each thread.
            For tc As Integer = 0 To ThreadCollection.Count - 1
                ' ThreadState is a flags value compared here for equality, so a thread whose state
                ' carries other flags, such as Background or WaitSleepJoin, does not match and is
                ' left alone.
                If ThreadCollection(tc).ThreadState = ThreadState.Running Then
                    Application.DoEvents()
                    ThreadCollection(tc).Abort()
                    Application.DoEvents()
                End If
            Next

        Catch ex As Exception
            ' An exception ends the loop, and any threads after the failing one are not visited;
            ' the error is logged without being rethrown.
            ReportError(ex, "_StopAllThreads", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the object search query for one database. It takes the template that matches
    ''' Settings.Server_Type from Config, then fills the placeholders {db_name}, {search_string} and
    ''' {object_type_filter}. Predicate edits to the template happen only in the SQL Server branch.
    ''' </summary>
    Private Function _SearchBuildStringForDatabase(sDatabase As String, searchString As String,
                                                   searchWildCardSwitch As EnumSearchWildCardSwitch,
                                                   objectTypesBitwise As Int64) As String

        Dim sOut As String = ""

        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
            sOut = Config.sql_SearchString_Template_Basic_MySQL
        ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
            sOut = Config.sql_SearchString_Template_Basic_PostgreSQL
        Else
            sOut = Config.sql_SearchString_Template_Basic_SQLServer

            ' A mask of exactly CODE_SCRIPT turns name matching off by replacing that predicate
            ' with "0=1".
            If objectTypesBitwise = EnumDatabaseObjectInternalType.CODE_SCRIPT Then
                sOut = Replace(sOut, "so.name like '{search_string}'", "0=1")
            End If
            ' Definitions are searched when the mask asks for code.
            If objectTypesBitwise And EnumDatabaseObjectInternalType.CODE_SCRIPT Then
                sOut = Replace(sOut, "1=0", "sm.definition LIKE '{search_string}'")
            End If
        End If
        sOut = Replace(sOut, "{db_name}", sDatabase)

        ' Wildcards are added before quoting: "cust" with Contains becomes "%cust%", with
        ' BeginsWith "cust%". Any other switch value leaves the text as given, so the caller's own
        ' % or _ characters pass through.
        Select Case searchWildCardSwitch
            Case EnumSearchWildCardSwitch.BeginsWith
                searchString = searchString & "%"
            Case EnumSearchWildCardSwitch.EndsWith
                searchString = "%" & searchString
            Case EnumSearchWildCardSwitch.Contains
                searchString = "%" & searchString & "%"
        End Select
        ' Single quotes are doubled so the value stays inside its SQL string literal, e.g. O'Brien
        ' becomes O''Brien. This happens after wildcard wrapping so the added % signs are
        ' unaffected.
        searchString = Replace(searchString, "'", "''")
        sOut = Replace(sOut, "{search_string}", searchString)

        Dim objectTypeFilterClause As String = SearchConvertTypeToString(objectTypesBitwise)
        ' An empty filter becomes "1=1", which keeps the WHERE clause valid and matches every
        ' object type.
        If objectTypeFilterClause = "" Then objectTypeFilterClause = "1=1"
        sOut = Replace(sOut, "{object_type_filter}", objectTypeFilterClause)

        Return sOut

    End Function

    ''' <summary>
    ''' Builds a TYPE IN list from DTObjectTypes. Item(2) is the ObjectEnum flag and Item(0) the
    ''' ObjectCode, so that column order must not change. Rows whose bit is in the mask are listed
    ''' in table order: a mask holding USER_TABLE and SQL_STORED_PROCEDURE gives " TYPE IN ('U'
    ''' ,'P') ". A mask that matches no row returns "".
    ''' </summary>
    Private Function SearchConvertTypeToString(CombinedBitwiseTypes As Int64) As String
        Dim vOut As String = ""

        Dim r As DataRow
        Dim bw As Int64
        For Each r In DTObjectTypes.Rows
            bw = r.Item(2)
            If (CombinedBitwiseTypes And bw) > 0 Then
                If vOut = "" Then
                    vOut += " TYPE IN ('" & r.Item(0) & "'"
                Else
                    vOut += " ,'" & r.Item(0) & "'"
                End If
            End If
        Next
        If vOut <> "" Then vOut = vOut & ") "

        Return vOut
    End Function

    ''' <summary>
    ''' Makes every column part of the primary key, so the DataTable rejects any later row that
    ''' repeats an existing one in full. Setting the key throws if current rows already repeat or
    ''' hold nulls, and there is no catch here. The same instance is returned.
    ''' </summary>
    Private Function MakeDataTableUnique(inDT As DataTable) As DataTable
        Dim pk(inDT.Columns.Count - 1) As DataColumn
        For i = 0 To inDT.Columns.Count - 1
            pk(i) = inDT.Columns(i)
        Next
        inDT.PrimaryKey = pk
        Return inDT
    End Function

    ''' <summary>
    ''' Sets the primary key from column names, in the order given. Any exception, such as from
    ''' duplicate or null key values, is logged, and the table is still returned.
    ''' </summary>
    Private Function setDatatablePrimarykey(inDT As DataTable, columnNames() As String) As DataTable
        Try
            Dim pk(columnNames.Count - 1) As DataColumn
            For i = 0 To columnNames.Count - 1
                pk(i) = inDT.Columns(columnNames(i))
            Next
            inDT.PrimaryKey = pk
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return inDT
    End Function

    ''' <summary>
    ''' Builds the object type lookup once; the early return makes later calls do nothing. Each row
    ''' pairs a type code with the internal enum name, its Int64 flag value and a display name.
    ''' SearchConvertTypeToString reads the code and flag by position, and the flag value drives the
    ''' bit test there.
    ''' </summary>
    Private Sub Populate_DT_ObjectTypes()
        If DTObjectTypes IsNot Nothing Then Return
        DTObjectTypes = New DataTable("ObjectTypes")

        Dim ObjectCode As New DataColumn("ObjectCode", Type.GetType("System.String"))
        Dim ObjectName As New DataColumn("ObjectName", Type.GetType("System.String"))
        Dim ObjectEnum As New DataColumn("ObjectEnum", Type.GetType("System.Int64"))
        Dim FriendlyName As New DataColumn("FriendlyName", Type.GetType("System.String"))

        With DTObjectTypes
            .Columns.Add(ObjectCode)
            .Columns.Add(ObjectName)
            .Columns.Add(ObjectEnum)
            .Columns.Add(FriendlyName)

            Dim r As DataRow
            r = .NewRow
            r.Item("ObjectCode") = "AF"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.AGGREGATE_FUNCTION.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.AGGREGATE_FUNCTION
            r.Item("FriendlyName") = "Aggregate function (CLR)"
            .Rows.Add(r)
            r = .NewRow
            r.Item("ObjectCode") = "C"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.CHECK_CONSTRAINT.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.CHECK_CONSTRAINT
            r.Item("FriendlyName") = "CHECK constraint"
            .Rows.Add(r)
            r = .NewRow
            r.Item("ObjectCode") = "D"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.DEFAULT_CONSTRAINT.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.DEFAULT_CONSTRAINT
            r.Item("FriendlyName") = "DEFAULT (constraint or stand-alone)"
            .Rows.Add(r)
            r = .NewRow
            r.Item("ObjectCode") = "TR"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.SQL_TRIGGER.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.SQL_TRIGGER
            r.Item("FriendlyName") = "SQL DML Trigger"
            .Rows.Add(r)
            r = .NewRow
            r.Item("ObjectCode") = "S"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.SYSTEM_TABLE.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.SYSTEM_TABLE
            r.Item("FriendlyName") = "Table (system)"
            .Rows.Add(r)
            r = .NewRow
            r.Item("ObjectCode") = "U"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.USER_TABLE.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.USER_TABLE
            r.Item("FriendlyName") = "Table (user)"
            .Rows.Add(r)
            r = .NewRow
            r.Item("ObjectCode") = "P"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.SQL_STORED_PROCEDURE.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.SQL_STORED_PROCEDURE
            r.Item("FriendlyName") = "SQL Stored Procedure"
            .Rows.Add(r)
            r = .NewRow
            r.Item("ObjectCode") = "TF"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.SQL_TABLE_VALUED_FUNCTION.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.SQL_TABLE_VALUED_FUNCTION
            r.Item("FriendlyName") = "Function (Table-valued)"
            .Rows.Add(r)

            r = .NewRow
            ' The _DB and _JB rows carry databases and jobs in the same lookup. If their bits are
            ' set in a search mask, their codes also go into the TYPE IN list.
            r.Item("ObjectCode") = "_DB"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.DATABASE.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.DATABASE
            r.Item("FriendlyName") = "Database"
            .Rows.Add(r)

            r = .NewRow
            r.Item("ObjectCode") = "_JB"
            r.Item("ObjectName") = EnumDatabaseObjectInternalType.SERVER_JOB.ToString
            r.Item("ObjectEnum") = EnumDatabaseObjectInternalType.SERVER_JOB
            r.Item("FriendlyName") = "Job"
            .Rows.Add(r)
        End With

    End Sub

    ''' <summary>
    ''' Caches connections keyed by connection string, creating the dictionary on first use. The
    ''' first connection stored for a given string stays; later connections with an identical string
    ''' are not added.
    ''' </summary>
    Private Sub CacheAddSqlConnection(MyConn As SqlConnection)
        If _CacheConnectionList Is Nothing Then _CacheConnectionList = New Dictionary(Of String, SqlConnection)
        If _CacheConnectionList.ContainsKey(MyConn.ConnectionString) = False Then
            _CacheConnectionList.Add(MyConn.ConnectionString, MyConn)
        End If
    End Sub

    Private Sub CacheClearAll()
        If _CacheConnectionList IsNot Nothing Then
            For Each cc As KeyValuePair(Of String, SqlConnection) In _CacheConnectionList

            Next
        End If
    End Sub

    'when querying Azure to pickup DMV data.
    Private Function FixAzureSyntax(sqlText As String) As String
        ' Rewrites SQL text written for an on-premises server so it can run against Azure. Hints
        ' and database prefixes are stripped, and some system views and procedures are replaced
        ' with inline SELECTs. All matches are exact and case-sensitive, so a spelling like "With
        ' (NoLock)" is left as written.
        Dim vOut As String = sqlText

        Try
            Dim textsToRemove As New List(Of String)
            textsToRemove.Add("with (nolock)")
            textsToRemove.Add("(nolock)")
            textsToRemove.Add("WITH (NOLOCK)")
            textsToRemove.Add("(NOLOCK)")
            'on-prem uses full db names (to allow querying against remote databases via their names).
            'In azure the linked server concept was removed so we fix the syntax up.
            textsToRemove.Add("master..")
            ' Order matters: "master.." is removed before "master.", so "master..sysprocesses"
            ' becomes "sysprocesses" rather than ".sysprocesses". Likewise "with (nolock)" goes
            ' before "(nolock)" so no stray "with" is left behind.
            textsToRemove.Add("master.")
            textsToRemove.Add("tempdb..")
            textsToRemove.Add("msdb..")
            For Each s As String In textsToRemove
                vOut = vOut.Replace(s, "")
            Next

            'sys.destination_data_spaces is - for whatever reason - NOT reporting tables in sys.tables.
            vOut = vOut.Replace("sys.destination_data_spaces", "(select null as partition_scheme_id, null as destination_id, null as data_space_id)")
            'sys.sysfiles includes each of the active files (and their mdf paths).
            vOut = vOut.Replace("sysfiles AS", "(select 1 as fileid, 1 as groupid, 0 as size, -1 as maxsize, 10 as growth, 1048578 as status, 0 as perf, DB_NAME() as name, 'Cloud' AS filename) AS")
            vOut = vOut.Replace("sysfiles", "(select 1 as fileid, 1 as groupid, 0 as size, -1 as maxsize, 10 as growth, 1048578 as status, 0 as perf, DB_NAME() as name, 'Cloud' AS filename) AS sysfiles")
            'sys.dm_io_virtual_file_stats(null,null) contains file stats including the full windows path.
            'Substituting for something simpler.
            vOut = vOut.Replace("sys.dm_io_virtual_file_stats(NULL, NULL)", "(select 1 as [file_id] , db_id() as [database_id], 0 as" & vbTab & "size_on_disk_bytes,0 as num_of_writes, 0 as num_of_bytes_written, 0 as io_stall_write_ms, 0 as num_of_reads, 0 as num_of_bytes_read, 0 as io_stall_read_ms,0 as io_stall) tmpvs ")
            'sys.data_spaces is returning values. Disable it for the moment
            vOut = vOut.Replace("sys.data_spaces", "(select 'N/A' as name, 1 as data_space_id, 'FG' as type, 'Cloud' AS type_desc, 1 as is_default, 0 as is_system)")

            ' The drive-space call becomes a one-row SELECT that returns the same column names,
            ' drive and [MB free].
            vOut = vOut.Replace("exec xp_fixeddrives", "SELECT '@' AS drive, '0' AS [MB free]")

        Catch ex As Exception
            ' On error, the text is returned with whatever replacements were done before the
            ' failure.
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try

        Return vOut
    End Function

#End Region

#Region "  PUBLIC METHODS"

    ''' <summary>
    ''' Runs the missing-index query from Config. When specificTable is given, it keeps only rows
    ''' whose table_name matches; Nothing means no filter, while "" keeps only rows with an empty
    ''' name. Quotes are doubled for the DataTable filter expression. Clone copies only the schema,
    ''' and ImportRow adds the matching rows to it. If the query fails the result is Nothing; if the
    ''' filter fails it is the unfiltered table.
    ''' </summary>
    Public Function GetMissingIndexes(Optional specificTable As String = Nothing) As DataTable
        Dim tsql As String = Config.SQL_GetMissingIndexes
        Dim dt As DataTable = Nothing
        Try
            dt = OpenDataTable(tsql, "", -1, False, Nothing, False)
            If specificTable IsNot Nothing Then
                Dim filteredRows() As DataRow = dt.Select("table_name='" & specificTable.Replace("'", "''") & "'")
                'CLONE RESULTS TO A NEW DATASET
                dt = dt.Clone()
                For Each row As DataRow In filteredRows
                    dt.ImportRow(row)
                Next
            End If
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same query-then-filter pattern as GetMissingIndexes, using the unused-index query from
    ''' Config, with the same results on failure.
    ''' </summary>
    Public Function GetUnusedIndexList(Optional specificTable As String = Nothing) As DataTable
        Dim tsql As String = Config.sql_GetUnusedIndexes
        Dim dt As DataTable = Nothing
        Try
            dt = OpenDataTable(tsql, "", -1, False, Nothing, False)
            If specificTable IsNot Nothing Then
                Dim filteredRows() As DataRow = dt.Select("table_name='" & specificTable.Replace("'", "''") & "'")
                'CLONE RESULTS TO A NEW DATASET
                dt = dt.Clone()
                For Each row As DataRow In filteredRows
                    dt.ImportRow(row)
                Next
            End If
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return dt
    End Function

    Public Function GetBestSortableColumnName(ByVal TableName As String) As String
        Dim strOut As String = "1"
        Try
            Dim c As String = Config.sql_BestSortableColumn.Replace("/*SET @tablename = '%1';*/", "SET @tablename = '%1';")
            c = c.Replace("%1", Replace(TableName, "'", "''"))
            strOut = ExecuteCommand_GetSingleResult(c).ToString
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            strOut = "1"
        End Try
        Return strOut
    End Function

#End Region

End Class
