' Runs SQL text against the server described by Settings and returns the results as DataTables,
' single values or success flags. OpenDataTable and OpenDataTableAsync run SQL Server and LocalDb
' queries through SqlCommand and pass MySQL and PostgreSQL to OpenDataTableODBC; OpenDataTable
' also passes Oracle to OpenDataTableOleDb. The table methods rebuild the shared _ConnectionString
' when it is Nothing or Settings.IsDirty, raise ServerQueryExecutionResult as Executing and then
' OK or Failed, and route errors to ReportError, returning Nothing unless ThrowException asks for
' a rethrow. OpenDataTableArrayAsync runs several statements on separate connections and waits on
' them together. ExecuteBatchCommands splits a script on a separator and sends each piece to
' ExecuteCommand, raising progress events.
Imports GalteZa.DLLogger
Imports System.Threading
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient

Partial Public Class SqlLib

    ''' <summary>
    ''' Raises Executing unless SuppressEvents is set, may switch Settings.Database, rewrites the
    ''' text for Azure, resolves the timeout, opens a connection and then dispatches on
    ''' Settings.Server_Type. The result is Nothing when the connection cannot be had, when an
    ''' exception is swallowed, or when Server_Type matches none of the branches; in that last case
    ''' QueryResultOK is still raised.
    ''' </summary>
    Public Function OpenDataTable(SQLText As String, Optional ReturnTableName As String = "", Optional QueryTimeOut As Integer = -1, Optional ThrowException As Boolean = False, Optional ForceDatabaseName As String = Nothing, Optional SuppressEvents As Boolean = False) As DataTable
        Const CurrentFunctionName As String = "OpenDataTable"

        ' Declared without a type, so it is Object and its State, Open and Close calls bind late.
        ' It stays Nothing until OpenConnectionAsync returns, and the Finally block relies on that
        ' to skip Close.
        Dim mycon
        Dim objSqlCommand As SqlCommand
        Dim mydatatable As New DataTable

        'Prevents crash when drawing layer with not valid table
        If Not SuppressEvents Then
            ' This fires before ForceDatabaseName and the Azure rewrite are applied, so the
            ' Executing event carries the caller's original text while the OK or Failed event
            ' carries the rewritten one.
            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultExecuting, Settings, SQLText, "")
        End If

        ' The new database is written into the shared Settings and is never restored, so later
        ' calls that pass no ForceDatabaseName keep using it.
        If ForceDatabaseName IsNot Nothing Then
            Settings.Database = ForceDatabaseName
        End If

        ' The rewrite happens only when the filter flag is on and the detected edition is Azure;
        ' in every other case the text is sent unchanged.
        If EnableSmartAzureSyntaxFilter Then
            If SQLServerEdition = SQLServerEdition_Enum.Edition_Azure Then
                SQLText = FixAzureSyntax(SQLText)
            End If
        End If

        'Forz custom timeout can be modified before each command execution
        If QueryTimeOut = -1 Then
            ' -1 is the "use the default" sentinel. For example, -1 with Settings.QueryTimeout =
            ' 30 gives a 30 second timeout. Any other value, including 0, is passed through
            ' unchanged.
            QueryTimeOut = Settings.QueryTimeout
        End If


        ' Presetting the return value means every early Return and every swallowed exception
        ' yields Nothing.
        OpenDataTable = Nothing
        Try

            'Backward compatibility
            If _ConnectionString Is Nothing Or Settings.IsDirty Then
                ' The SQL Server paths pass True as the first argument here, while the OleDb and
                ' ODBC methods pass False.
                _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
            End If

            mycon = OpenConnectionAsync()

            If mycon Is Nothing Then
                ' This path returns without entering Catch. The Finally block still runs but finds
                ' mycon Nothing, so it closes nothing.
                WriteToLog("OpenDataTable failed due to connection error: " & ConnectionString, LogSeverity_Enum.LogSeverity_Warning, "")
                If Not SuppressEvents Then
                    RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultFailed, Settings, SQLText, "Connection Error")
                End If
                Return Nothing
            End If

            ' Opens only when closed; a connection returned already open is used as is.
            If mycon.State = ConnectionState.Closed Then mycon.Open()

            ' Only SQL Server and LocalDb use mycon. The delegated branches open their own
            ' connection and raise their own Executing and OK/Failed events regardless of
            ' SuppressEvents, so listeners can see two event pairs for one call.
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                objSqlCommand = New SqlCommand(SQLText, mycon)
                ' CommandTimeout is in seconds; the same value also bounds the polling loop below.
                objSqlCommand.CommandTimeout = QueryTimeOut

                Dim reader As SqlDataReader = Nothing

                ' In synchronous mode ExecuteReader blocks the calling thread. In async mode the
                ' query is started and then polled while the message loop keeps running.
                If Settings.AsyncConnection = False Then
                    reader = objSqlCommand.ExecuteReader
                Else
                    WriteDebug("Opening Async DataTable: " & Left(SQLText, 50) & "...", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, CurrentFunctionName)
                    Dim asyncResult As IAsyncResult = objSqlCommand.BeginExecuteReader()

                    'keeps querying the asyncResult.IsCompleted property
                    Dim stopWatch As New Stopwatch
                    stopWatch.Start()

                    ' The wait ends when the command completes or when just over CommandTimeout +
                    ' 1 seconds have passed. For example, a timeout of 30 gives up after about 31
                    ' seconds plus one 50 ms step. A timeout of 0, which SqlCommand treats as
                    ' unlimited, gives up after about 1 second here.
                    While asyncResult.IsCompleted = False And stopWatch.Elapsed.TotalSeconds <= objSqlCommand.CommandTimeout + 1
                        ' DoEvents keeps the Windows Forms message loop running during the wait.
                        ' As a result, event handlers can run, and can call back into this class,
                        ' while the query is still pending.
                        Application.DoEvents()
                        Thread.Sleep(50)
                    End While

                    If asyncResult.IsCompleted Then
                        WriteDebug("Opening Async DataTable - Done", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, CurrentFunctionName)
                        reader = objSqlCommand.EndExecuteReader(asyncResult)
                    Else
                        ' The command is not cancelled before this throw. Catch then reports the
                        ' error, raises Failed and rethrows only if ThrowException is set, and
                        ' Finally closes the connection.
                        Throw New Exception("Query Timeout Expired (Internal check " & QueryTimeOut.ToString & ")")
                    End If
                End If

                ' DataTable.Load fills the table from the first result set of the reader.
                mydatatable.Load(reader)

                If ReturnTableName <> "" Then
                    mydatatable.TableName = ReturnTableName
                End If

                OpenDataTable = mydatatable
                ' The reader is closed only on success. If Load throws, the connection is still
                ' closed in Finally.
                reader.Close()
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                'Prefer odbc for mysql
                OpenDataTable = OpenDataTableODBC(SQLText, ReturnTableName, QueryTimeOut, ThrowException)
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                OpenDataTable = OpenDataTableODBC(SQLText, ReturnTableName, QueryTimeOut, ThrowException)
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                OpenDataTable = OpenDataTableOleDb(SQLText, ReturnTableName, QueryTimeOut, ThrowException)
            End If

            If Not SuppressEvents Then
                RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultOK, Settings, SQLText, "")
            End If
        Catch ex As Exception
            ' The log context joins the server address with the full SQL text.
            ReportError(ex, Settings.Server_Address & ".OpenDataTable: " & SQLText, LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            If Not SuppressEvents Then
                RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultFailed, Settings, SQLText, ex.Message)
            End If

            ' ToLower makes this test case-insensitive, unlike OpenDataTableAsync and
            ' OpenDataTableODBC, which look for the exact lowercase text.
            If ex.Message.ToLower.Contains("login failed") Then
                RaiseEvent PermissionWarning()
            End If

            ' A bare Throw rethrows the caught exception with its stack trace, after the error has
            ' been reported and the Failed event raised.
            If ThrowException Then Throw
        Finally
            If mycon IsNot Nothing Then
                Try
                    ' Close has its own Try, so a failure while closing is only reported; it never
                    ' replaces the original exception or the value already chosen for return.
                    mycon.Close()
                Catch ex As Exception
                    ReportError(ex, "", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Follows OpenDataTable but has no ForceDatabaseName or SuppressEvents, applies the Azure
    ''' rewrite before the Executing event, has no Oracle branch, and closes the reader in Finally.
    ''' It returns only after the query has finished; in async mode it pumps messages while it
    ''' waits.
    ''' </summary>
    Public Function OpenDataTableAsync(SQLText As String, Optional ReturnTableName As String = "", Optional QueryTimeOut As Integer = -1, Optional ThrowException As Boolean = False) As DataTable
        ' The constant matches OpenDataTable's, so debug entries from both methods carry the same
        ' function name.
        Const CurrentFunctionName As String = "OpenDataTable"
        Dim mycon
        Dim myreader As SqlDataReader
        Dim objSqlCommand As SqlCommand
        Dim mydatatable As New DataTable

        If QueryTimeOut = -1 Then
            QueryTimeOut = Settings.QueryTimeout
        End If


        If EnableSmartAzureSyntaxFilter Then
            If SQLServerEdition = SQLServerEdition_Enum.Edition_Azure Then
                SQLText = FixAzureSyntax(SQLText)
            End If
        End If

        OpenDataTableAsync = Nothing

        myreader = Nothing

        Try
            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultExecuting, Settings, SQLText, "")

            'Backward compatibility
            If _ConnectionString Is Nothing Or Settings.IsDirty Then
                _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
            End If

            ' No State check follows; the connection is used exactly as OpenConnectionAsync
            ' returns it.
            mycon = OpenConnectionAsync()

            If mycon Is Nothing Then
                WriteToLog("OpenDataTable failed due to connection error: " & ConnectionString, LogSeverity_Enum.LogSeverity_Warning, "")
                ' Unlike OpenDataTable, this path raises no Failed event after the Executing event
                ' raised above. Finally still runs, and mycon is Nothing there.
                Return Nothing
            End If

            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                objSqlCommand = New SqlCommand(SQLText, mycon)
                objSqlCommand.CommandTimeout = QueryTimeOut

                If Settings.AsyncConnection = False Then
                    myreader = objSqlCommand.ExecuteReader
                Else
                    ' The preview length comes from SQLStatementPreviewSizeBytes, where
                    ' OpenDataTable uses a fixed 50. Left counts characters.
                    WriteDebug("Opening Async DataTable: " & Left(SQLText, SQLStatementPreviewSizeBytes) & "...", LogSeverity_Enum.LogSeverity_Verbose, CurrentFunctionName)
                    Dim asyncResult As IAsyncResult = objSqlCommand.BeginExecuteReader()

                    ' keeps querying the asyncResult.IsCompleted property
                    Dim stopWatch As New Stopwatch
                    stopWatch.Start()

                    ' Uses the same wall-clock bound as OpenDataTable: the command timeout plus
                    ' one second, checked in 50 ms steps.
                    While asyncResult.IsCompleted = False And stopWatch.Elapsed.TotalSeconds <= objSqlCommand.CommandTimeout + 1
                        Application.DoEvents()
                        Thread.Sleep(50)
                    End While

                    If asyncResult.IsCompleted Then
                        WriteDebug("Opening Async DataTable - Done", LogSeverity_Enum.LogSeverity_Verbose, CurrentFunctionName)
                        myreader = objSqlCommand.EndExecuteReader(asyncResult)
                    Else
                        Throw New Exception("Query Timeout Expired (Internal check, " & QueryTimeOut.ToString & ")")
                    End If
                End If

                mydatatable.Load(myreader)

                If ReturnTableName <> "" Then
                    mydatatable.TableName = ReturnTableName
                End If

                OpenDataTableAsync = mydatatable
                myreader.Close()
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                'Prefer odbc for mysql
                OpenDataTableAsync = OpenDataTableODBC(SQLText, ReturnTableName, QueryTimeOut, ThrowException)
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                OpenDataTableAsync = OpenDataTableODBC(SQLText, ReturnTableName, QueryTimeOut, ThrowException)
            End If

            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultOK, Settings, SQLText, "")

        Catch ex As Exception
            ReportError(ex, Settings.Server_Address & ".OpenDataTable: " & SQLText, LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            ' This test is case-sensitive, so a message that spells it "Login failed" raises no
            ' PermissionWarning here.
            If ex.Message.Contains("login failed") Then
                RaiseEvent PermissionWarning()
            End If

            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultFailed, Settings, SQLText, ex.Message)
            If ThrowException Then Throw

        Finally
            ' Closing the reader here covers the case where Load or the table naming throws after
            ' the reader was opened.
            If myreader IsNot Nothing Then
                If Not myreader.IsClosed Then myreader.Close()
            End If

            If mycon IsNot Nothing Then
                mycon.Close()
                mycon = Nothing
            End If
        End Try

        ' Only the local variable is cleared. The function's return value still refers to the same
        ' table, so the caller's result is unaffected.
        mydatatable = Nothing
    End Function

    ''' <summary>
    ''' Open a System.Data.DataTable using SQLText parameter SQL string
    ''' </summary>
    ''' <param name="SQLText"></param>
    ''' <param name="ReturnTableName">Optionally specify a name of a table</param>
    ''' <param name="QueryTimeOut">Specify a command timeout. If not specified set timeout using  Settings property</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenDataTableOleDb(SQLText As String, Optional ReturnTableName As String = "", Optional QueryTimeOut As Integer = -1, Optional ThrowException As Boolean = False) As DataTable
        ' Untyped like the other connection variables. Unlike the SQL Server paths, this one comes
        ' from OpenConnection(True) and is passed straight to the OleDbCommand.
        Dim mycon
        Dim myreader As OleDb.OleDbDataReader
        Dim mydatatable As New DataTable
        Dim objOleDbCommand As OleDb.OleDbCommand

        myreader = Nothing

        'Forz custom timeout can be modified before each command execution
        If QueryTimeOut = -1 Then
            QueryTimeOut = Settings.QueryTimeout
        End If

        OpenDataTableOleDb = Nothing

        Try
            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultExecuting, Settings, SQLText, "")

            'Backward compatibility
            If _ConnectionString Is Nothing Or Settings.IsDirty Then
                ' Passes False to BuildConnectionString, where the SQL Server paths pass True.
                _ConnectionString = BuildConnectionString(False, EnumSQLServerConnectionStringProvider.ProviderDotNet)
            End If

            mycon = OpenConnection(True)

            objOleDbCommand = New OleDb.OleDbCommand(SQLText, mycon)
            objOleDbCommand.CommandTimeout = QueryTimeOut

            ' CloseConnection ties the connection to the reader, so the reader Close below also
            ' closes the connection; Finally then closes it again.
            myreader = objOleDbCommand.ExecuteReader(CommandBehavior.CloseConnection)

            ' The table is filled from the first result set before the reader is closed.
            mydatatable.Load(myreader)

            If ReturnTableName <> "" Then
                mydatatable.TableName = ReturnTableName
            End If

            OpenDataTableOleDb = mydatatable

            myreader.Close()

            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultOK, Settings, SQLText, "")
        Catch ex As Exception
            ' The log context is only the method name, not the SQL text. There is no login-failed
            ' check on this path.
            ReportError(ex, "OpenDataTableOleDb", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultFailed, Settings, SQLText, ex.Message)

            If ThrowException Then Throw
        Finally
            If mycon IsNot Nothing Then
                mycon.Close()
                mycon = Nothing
            End If
            myreader = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Open a System.Data.DataTable using SQLText parameter SQL string
    ''' </summary>
    ''' <param name="SQLText"></param>
    ''' <param name="ReturnTableName">Optionally specify a name of a table</param>
    ''' <param name="QueryTimeOut">Specify a command timeout. If not specified set timeout using  Settings property</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenDataTableODBC(SQLText As String, Optional ReturnTableName As String = "", Optional QueryTimeOut As Integer = -1, Optional ThrowException As Boolean = False) As DataTable
        ' The connection is used as a factory for the adapter's SelectCommand, and assigning that
        ' command to an OdbcDataAdapter means the object returned by OpenConnection(True) must
        ' produce OdbcCommand objects.
        Dim mycon
        Dim mydatatable As New DataTable

        'Forz custom timeout can be modified before each command execution
        If QueryTimeOut = -1 Then
            QueryTimeOut = Settings.QueryTimeout
        End If

        OpenDataTableODBC = Nothing
        Try
            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultExecuting, Settings, SQLText, "")

            'Backward compatibility
            If _ConnectionString Is Nothing Or Settings.IsDirty Then
                _ConnectionString = BuildConnectionString(False, EnumSQLServerConnectionStringProvider.ProviderDotNet)
            End If

            mycon = OpenConnection(True)


            ' Using disposes only the adapter; the connection it used is closed in Finally.
            Using dataAdapter As New Odbc.OdbcDataAdapter
                dataAdapter.SelectCommand = mycon.CreateCommand()

                dataAdapter.SelectCommand.CommandText = SQLText
                dataAdapter.SelectCommand.CommandTimeout = QueryTimeOut
                ' Fill reads every row of the first result set into the table and opens the
                ' connection itself if it is closed.
                dataAdapter.Fill(mydatatable)
            End Using


            If ReturnTableName <> "" Then
                mydatatable.TableName = ReturnTableName
            End If

            OpenDataTableODBC = mydatatable

            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultOK, Settings, SQLText, "")
        Catch ex As Exception
            ReportError(ex, "OpenDataTableODBC", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            ' This test is case-sensitive, as in OpenDataTableAsync.
            If ex.Message.Contains("login failed") Then
                RaiseEvent PermissionWarning()
            End If

            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultFailed, Settings, SQLText, ex.Message)
            If ThrowException Then Throw
        Finally
            If mycon IsNot Nothing Then
                mycon.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns one entry per input statement, each holding its text, its table and its status. Only
    ''' SQL Server and LocalDb are handled; for any other server type the array is never allocated
    ''' and Nothing is returned. Each statement gets its own connection, so in async mode all the
    ''' commands are started before any of them is awaited.
    ''' </summary>
    Friend Function OpenDataTableArrayAsync(SQLText As String(), Optional forceDatabaseName As String = "") As StructOpenDataTableArrayResult()
        ''Create new connections
        Dim currConnection As SqlConnection()
        Dim currCmd As SqlCommand()
        Dim i As Integer
        Dim myreader As SqlDataReader
        Dim asyncResults As IAsyncResult()
        Dim arrayResult As StructOpenDataTableArrayResult()

        Dim addedTables As Integer = 0

        currConnection = Nothing
        myreader = Nothing

        Try
            'Manage only SQLServer for array
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                ' The arrays are sized from the upper bound of the input. For example, three
                ' statements give UBound 2 and indices 0 to 2, matching SQLText index for index.
                ReDim arrayResult(UBound(SQLText))
                ReDim asyncResults(UBound(SQLText))

                ReDim currConnection(UBound(SQLText))
                ReDim currCmd(UBound(SQLText))

                ' A non-empty forceDatabaseName becomes Settings.Database, as in OpenDataTable,
                ' which marks Settings dirty when it changes. And binds tighter than Or, so the
                ' string is rebuilt when none exists or when Settings is dirty.
                If forceDatabaseName <> "" Then Settings.Database = forceDatabaseName
                If _ConnectionString Is Nothing Or forceDatabaseName <> "" And forceDatabaseName <> Settings.Database Or Settings.IsDirty Then
                    _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
                End If

                'Start querying
                For i = 0 To UBound(SQLText)
                    RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultExecuting, Settings, SQLText(i), "Array")

                    ' Every statement opens a separate connection, so several readers can be in
                    ' flight at once without sharing a connection.
                    currConnection(i) = OpenConnectionAsync()

                    WriteToLog("Executing: " & SQLText(i), LogSeverity_Enum.LogSeverity_Verbose, "")

                    currCmd(i) = New SqlCommand(SQLText(i), currConnection(i))
                    ' Every statement in the array gets Settings.QueryTimeout; there is no
                    ' per-call override.
                    currCmd(i).CommandTimeout = Settings.QueryTimeout

                    Try
                        arrayResult(i).sqlText = SQLText(i)
                        If Not Settings.AsyncConnection Then
                            ' In synchronous mode each statement runs to completion, and its table
                            ' is loaded, before the next connection is opened.
                            myreader = currCmd(i).ExecuteReader
                            arrayResult(i).dt = New DataTable
                            arrayResult(i).dt.Load(myreader)
                        Else
                            ' In async mode only the start happens here; dt stays Nothing until
                            ' the polling loop below loads it.
                            asyncResults(i) = currCmd(i).BeginExecuteReader
                        End If
                        ' In async mode the entry is marked OK as soon as the command is
                        ' submitted; a later failure in EndExecuteReader marks it Failed.
                        arrayResult(i).queryResult = QueryExecutionResultEnum.QueryResultOK
                    Catch ex As Exception
                        ReportError(ex, "OpenDataTableArrayAsync", LogSeverity_Enum.LogSeverity_Warning, False, Nothing)
                        arrayResult(i).queryResult = QueryExecutionResultEnum.QueryResultFailed
                    End Try
                Next i

                If Settings.AsyncConnection Then
                    ' keeps querying the asyncResult.IsCompleted property
                    Dim sysCompleted As Boolean = False
                    Dim stopWatch As New Stopwatch
                    stopWatch.Start()
                    ' Each pass assumes completion and then clears sysCompleted if any started,
                    ' unloaded command is still running. For example, with three commands where
                    ' only #1 has finished, pass one loads #1 and sees #0 and #2 pending; later
                    ' passes skip #1.
                    While Not sysCompleted
                        sysCompleted = True
                        For i = 0 To UBound(asyncResults)
                            ' A statement whose begin call failed, or whose table is already
                            ' loaded, is skipped.
                            If asyncResults(i) Is Nothing OrElse arrayResult(i).dt IsNot Nothing Then
                            ElseIf Not asyncResults(i).IsCompleted Then
                                sysCompleted = False
                            Else
                                WriteToLog("Done: " & SQLText(i), LogSeverity_Enum.LogSeverity_Verbose, "")
                                ' dt is assigned before EndExecuteReader, so even a failing entry
                                ' ends up with a non-Nothing (empty) table. The skip test above
                                ' then stops it being retried, and the failure is recorded in
                                ' queryResult.
                                arrayResult(i).dt = New DataTable
                                Try
                                    myreader = currCmd(i).EndExecuteReader(asyncResults(i))
                                    arrayResult(i).dt.Load(myreader)
                                Catch ex As Exception
                                    ReportError(ex, "OpenDataTableArrayAsync", LogSeverity_Enum.LogSeverity_Warning, False, Nothing)
                                    arrayResult(i).queryResult = QueryExecutionResultEnum.QueryResultFailed
                                End Try
                                myreader = Nothing
                            End If

                            ' The pause runs once per entry per pass, so a pass over n entries
                            ' takes at least n × 20 ms. For example, five statements mean at least
                            ' 100 ms per pass.
                            Application.DoEvents()
                            Thread.Sleep(20)
                        Next
                    End While
                End If

                ' OK is raised for every statement here, including entries whose queryResult is
                ' Failed, so the per-statement status lives only in the returned array.
                For i = 0 To UBound(SQLText)
                    currConnection(i).Close()
                    currCmd(i) = Nothing
                    currConnection(i) = Nothing
                    RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultOK, Settings, SQLText(i), "")
                Next
            End If
        Catch ex As Exception
            ' Exceptions that escape the per-entry handlers end up here; whatever the array holds
            ' at that point is still returned below.
            ReportError(ex, Settings.Server_Address & ".OpenDataTable: " & SQLText(i), LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            RaiseEvent ServerQueryExecutionResult(QueryExecutionResultEnum.QueryResultFailed, Settings, SQLText(i), ex.Message)
            If ex.Message.Contains("login failed") Then
                RaiseEvent PermissionWarning()
            End If
        End Try

        OpenDataTableArrayAsync = arrayResult
    End Function

    ''' <summary>
    ''' Execute a sql command expecting a single value as result
    ''' </summary>
    ''' <param name="SQLText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteCommand_GetSingleResult(SQLText As String) As Object
        ' Opens a fresh SqlConnection from ConnectionString instead of going through
        ' OpenConnectionAsync. It keeps the first column of the last row read. For example, rows
        ' 5, 7 and 9 return 9; no rows return Nothing; a NULL returns DBNull.Value. Errors are
        ' only reported, so the value read before the failure, or Nothing, is returned.
        Dim ReturnValue As Object = Nothing

        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
            Dim mycon As SqlConnection
            Try
                'Backward compatibility
                If _ConnectionString Is Nothing Or Settings.IsDirty Then
                    _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
                End If

                mycon = New SqlConnection(ConnectionString)
                mycon.Open()

                Dim myreader As SqlDataReader

                Dim objSqlCommand As SqlCommand = New SqlCommand(SQLText, mycon)
                objSqlCommand.CommandTimeout = Settings.QueryTimeout

                myreader = objSqlCommand.ExecuteReader

                While myreader.Read()
                    ' Each row overwrites the previous value, so only the last row survives.
                    ReturnValue = myreader(0)
                End While

                myreader.Close()
                mycon.Close()

            Catch ex As Exception
                ReportError(ex, SQLText, LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            Finally
                If mycon IsNot Nothing Then mycon.Close()
                mycon = Nothing
            End Try

            Return ReturnValue
        End If

        ' Oracle goes to the OleDb variant; every other type, MySQL and PostgreSQL included, goes
        ' to the ODBC variant.
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
            Return ExecuteCommand_GetSingleResult_OleDb(SQLText)
        Else
            ReturnValue = ExecuteCommand_GetSingleResult_odbc(SQLText)
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' The caller supplies the SqlCommand with its procedure name and parameters. This method
    ''' overrides its timeout, command type and connection. ConnectionString is used without the
    ''' rebuild check the other methods make. Errors are only logged, so the caller gets a table
    ''' that may be empty, and for non-SQL Server types it is always empty.
    ''' </summary>
    Public Function ExecuteCommandWithParametersReturnDataTable(mycmd As SqlCommand, Optional returnTableName As String = "") As DataTable
        Dim mycon As SqlConnection
        Dim myreader As SqlDataReader = Nothing
        Dim mydatatable As New DataTable

        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
            Try
                mycon = New SqlConnection(ConnectionString)
                mycon.Open()

                mycmd.CommandTimeout = Settings.QueryTimeout
                ' Forcing StoredProcedure means CommandText must name a procedure; ad-hoc SQL text
                ' is not accepted as a batch here.
                mycmd.CommandType = CommandType.StoredProcedure
                mycmd.Connection = mycon

                myreader = mycmd.ExecuteReader
                mydatatable.Load(myreader)

                mycon.Close()
            Catch ex As Exception
                WriteToLog(ex.Message, LogSeverity_Enum.LogSeverity_Error, "")
            Finally
                If mycon IsNot Nothing Then mycon.Close()
                mycon = Nothing
            End Try
        End If

        ' The name is applied on every path, including failures and other server types.
        If returnTableName <> "" Then
            mydatatable.TableName = returnTableName
        End If

        Return mydatatable
    End Function

    ''' <summary>
    ''' The Boolean reports only success: the scalar returned by ExecuteScalar is discarded, and for
    ''' other server types nothing runs and True is returned.
    ''' </summary>
    Public Function ExecuteCommandWithParametersReturnScalar(mycmd As SqlCommand) As Boolean
        Dim mycon As SqlConnection

        ' True is the default; only the Catch block sets False.
        ExecuteCommandWithParametersReturnScalar = True

        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
            Try
                mycon = New SqlConnection(ConnectionString)
                mycon.Open()

                mycmd.CommandTimeout = Settings.QueryTimeout
                mycmd.CommandType = CommandType.StoredProcedure
                mycmd.Connection = mycon

                mycmd.ExecuteScalar()

                mycon.Close()
            Catch ex As Exception
                WriteToLog(ex.Message, LogSeverity_Enum.LogSeverity_Error, "")
                ExecuteCommandWithParametersReturnScalar = False
            Finally
                If mycon IsNot Nothing Then mycon.Close()
                mycon = Nothing
            End Try
        End If

    End Function

    ''' <summary>
    ''' Execute a single or multiple sql commands from a file synchronously
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="StreamSeparator">Separator used to split commands from sql file</param>
    ''' <param name="ignoreErrors">If true a command error will be ignored and execution will proceed</param>
    ''' <param name="ignoreSpecificKeywords">Specify a particular string to be replaced from the input file string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteCommandFromFile(fileName As String, Optional StreamSeparator As String = vbCrLf & "GO" & vbCrLf, Optional ignoreErrors As Boolean = False, Optional ignoreSpecificKeywords As String() = Nothing) As Boolean
        Dim inputFileString As String
        ' ReadAllText loads the whole file at once; a missing or unreadable file throws to the
        ' caller, since nothing here catches it.
        inputFileString = IO.File.ReadAllText(fileName)

        Return ExecuteBatchCommands(inputFileString, StreamSeparator, ignoreErrors, ignoreSpecificKeywords)
    End Function

    ''' <summary>
    ''' Execute a single or multiple sql commands from a file stream synchronously
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="StreamSeparator">Separator used to split commands from sql file</param>
    ''' <param name="ignoreErrors">If true a command error will be ignored and execution will proceed</param>
    ''' <param name="ignoreSpecificKeywords">Specifies a particular string to be replaced from the input filestream</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteCommandFromFile(fileName As IO.FileStream, Optional StreamSeparator As String = vbCrLf & "GO" & vbCrLf, Optional ignoreErrors As Boolean = False, Optional ignoreSpecificKeywords As String() = Nothing) As Boolean
        Dim inputFileString As String
        ' Reads from the stream's current position to its end, so a stream already partly read
        ' yields only the remainder.
        inputFileString = New System.IO.StreamReader(fileName).ReadToEnd

        Return ExecuteBatchCommands(inputFileString, StreamSeparator, ignoreErrors, ignoreSpecificKeywords)
    End Function

    ''' <summary>
    ''' Execute one or more sql commands from sql string and stream separator
    ''' </summary>
    ''' <param name="SQLText">The sql text command</param>
    ''' <param name="StreamSeparator">The stream separator to split single commands</param>
    ''' <param name="ignoreErrors">Specifies if the function must continue in case of sql errors</param>
    ''' <param name="ignoreSpecificKeywords">Specifies if we want to ignore specific keywords</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteBatchCommands(SQLText As String, Optional StreamSeparator As String = vbCrLf & "GO" & vbCrLf, Optional ignoreErrors As Boolean = False, Optional ignoreSpecificKeywords As String() = Nothing) As Boolean
        ' With no separator the whole text runs as one command, and ignoreErrors is passed as
        ' False whatever the caller asked for.
        If StreamSeparator IsNot Nothing Then
            'Check if we need to execute batches
            Dim CompositeReturnValue = True
            ' The split is case-sensitive and exact, so with the default separator GO must stand
            ' alone between CRLF pairs. For example, "A" CRLF "GO" CRLF "B" gives ["A","B"], while
            ' "go" or LF-only line ends leave one piece.
            Dim splittedCommands As String() = SQLText.Split({StreamSeparator}, StringSplitOptions.RemoveEmptyEntries)
            Dim singleCommand As String

            Dim currCommand As Integer = 1
            ' The total counts every piece, including those the blank test below skips, which
            ' raise no progress event. With three non-blank pieces the progress values are
            ' CInt(33.3) = 33, CInt(66.7) = 67 and 100.
            Dim TotalCommands As Integer = splittedCommands.GetLength(0)

            For Each singleCommand In splittedCommands
                ' After line feeds are removed, Trim strips only spaces, so a piece is skipped
                ' only when it consists of spaces and line feeds.
                If Trim(Replace(singleCommand, vbLf, "")) <> "" Then
                    singleCommand = singleCommand.Replace(StreamSeparator, "")
                    If ignoreSpecificKeywords IsNot Nothing Then
                        For Each i In ignoreSpecificKeywords
                            ' Each keyword is removed wherever it appears in the piece, as an
                            ' exact case-sensitive match, before the piece is executed.
                            singleCommand = singleCommand.Replace(i, "")
                        Next
                    End If

                    ' And evaluates both operands, so every remaining piece is still executed
                    ' after an earlier one returned False. The overall result is True only if
                    ' every call returned True.
                    CompositeReturnValue = CompositeReturnValue And ExecuteCommand(singleCommand, ignoreErrors)
                    RaiseEvent SQLExecutionProgress(currCommand, TotalCommands, CInt(currCommand * 100 / TotalCommands))
                    currCommand += 1
                End If
            Next

            Return CompositeReturnValue
        Else
            'Expecting a single command
            Return ExecuteCommand(SQLText, False)
        End If
    End Function


End Class
