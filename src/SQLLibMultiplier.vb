' Runs one operation against every server in a list of SqlLib connections and combines the
' per-server results into one DataTable; it also copies a table from one server in the list to
' another. Each multi-server entry point sizes DTArray to the collection and fills _RequestQueue
' with the indices 0 to Count-1. Each worker thread or task then takes one index under a lock and
' writes only that DTArray slot, so no two workers write the same slot. The caller waits on the
' workers through DLT, then merges the filled slots, often adding a ServerName column. Each entry
' point resets DTArray, the queue and the OK and failed lists, so an operation relies on no other
' operation running on the same instance at the same time.
Imports System.Data.SqlClient
Imports System.Threading
Imports GalteZa.Common

Public Class SQLLibMultiplier
    ''' <summary>
    ''' Leaves ProjectWrapper as Nothing and keeps the DLLogger made by the MyLogger field
    ''' initialiser; DLT gets that logger later, in _WaitForAllThreads, if it has none.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The logger is pushed into DLT and ProjectWrapper here, so thread waits and error reports log
    ''' to the same place.
    ''' </summary>
    Public Sub New(ByVal LoggerObject As DLLogger)
        MyLogger = LoggerObject

        ' Field initialisers have already run by this point, so DLT exists here, while
        ' ProjectWrapper has no initialiser and is still Nothing in a new instance.
        If DLT IsNot Nothing Then
            DLT.MyLogger = LoggerObject
        End If

        If ProjectWrapper Is Nothing Then
            ProjectWrapper = New DLProjectWrapper(LoggerObject)
        Else
            ProjectWrapper.myLogger = LoggerObject
        End If

    End Sub

#Region "   Properties  "

    ''' <summary>
    ''' Supplies the sql_openrowset_test text that CanSourceSeeDestination fills in and runs.
    ''' </summary>
    Private Config As SQLLibMultiplierConfig = SQLLibMultiplierConfig.Default

    ''' <summary>
    ''' _InitNewQueue replaces these lists with new ones rather than clearing them, so a list handed
    ''' to an earlier LastQueryExecutionOK or LastQueryExecutionFailed handler keeps that run's
    ''' entries.
    ''' </summary>
    Private _LastQueryExecutionOK As New List(Of SQLLibConnectionSettings)
    Private _LastQueryExecutionFailed As New List(Of SQLLibConnectionSettings)

    ''' <summary>
    ''' Waits on the worker threads for every threaded operation, receives the status threads
    ''' through ActiveThreads, and is the target of CancelAllThreads.
    ''' </summary>
    Public WithEvents DLT As New DLThreading

    Private WithEvents ProjectWrapper As DLProjectWrapper

    Private _LastException As Exception

    ''' <summary>
    ''' Set for the length of one GetConnectionStatusAndVersion_EventBased run; a call made while it
    ''' is True returns without doing anything.
    ''' </summary>
    Private IsRunning_GetConnectionStatusAndVersion_EventBased As Boolean = False
    Private _TableName As String = ""

    ''' <summary>
    ''' CopyObjectBetweenServers resets this to zero, the chosen copy method sets it, and it then
    ''' becomes RowsCopied; OnSqlRowsCopied also reports it as the total.
    ''' </summary>
    Private _BulkCopyTotalRows As Long = 0

#End Region
#Region "   Enumerations    "

    ''' <summary>
    ''' CopyObjectBetweenServers replaces NotSet with BulkCopy or TwoDataTables and dispatches only
    ''' on those two values.
    ''' </summary>
    Public Enum EnumCopyMethod As Integer
        NotSet = 0
        BulkCopy = 1
        DirectConnectionSelectInto = 2
        TwoDataTables = 4
    End Enum

    ''' <summary>
    ''' The copy methods here test only for Skip, RaiseError, Truncate and DropReCreate; in
    ''' _copyObjectTableBulkCopy any other value copies into the destination table as it stands.
    ''' </summary>
    Public Enum EnumCopyOverwritePolicy As Integer
        Truncate = 0
        DropReCreate = 1
        Append = 2
        RenameOriginalTable = 3
        RenameNewTable = 4
        Skip = 5
        RaiseError = 6
        MergeInsertUpdate = 7
        MergeInsertUpdateDelete = 8
    End Enum

    Public Enum EnumSearchWildCardSwitch As Integer
        ExactMatch = 0
        Contains = 1
        BeginsWith = 2
        EndsWith = 3
    End Enum

    ''' <summary>
    ''' The two indices point into SQLLibCollection. The struct is passed ByVal, so changes made
    ''' inside the copy methods (the resolved CopyMethod, the wrapped destination name) never reach
    ''' the caller's copy.
    ''' </summary>
    Public Structure StructCopyObjectParameters
        Public ObjectType As SqlLib.EnumDatabaseObjectInternalType
        Public SourceServerCollectionIndex As Integer
        Public DestinationServerCollectionIndex As Integer
        Public SourceObjectNameOrQuery As String
        Public DestinationObjectName As String
        Public CopyOverwritePolicy As EnumCopyOverwritePolicy
        Public CopyMethod As EnumCopyMethod
    End Structure

    ''' <summary>
    ''' A copy method that returns Nothing yields the default struct, so CopyOk is False; the caller
    ''' still fills in Duration and RowsCopied afterwards.
    ''' </summary>
    Public Structure StructCopyStats
        Public CopyOk As Boolean
        Public Duration As TimeSpan
        Public BytesCopied As Long
        Public RowsCopied As Long
    End Structure

#End Region


    ''' <summary>
    ''' A server's position in this list is the index used by the queue, by DTArray and by the copy
    ''' parameters; DTArray and the queue are sized from Count when an operation starts.
    ''' </summary>
    Private WithEvents _SQLLibCollection As New List(Of SqlLib)

    ''' <summary>
    ''' Also serves as the lock object in _RecordQueryExecution, so taking an index and recording a
    ''' result share one lock.
    ''' </summary>
    Private ReadOnly _RequestQueue As New Queue(Of Integer)

    Public Property SQLLibCollection As List(Of SqlLib)
        Get
            Return _SQLLibCollection
        End Get
        Set(value As List(Of SqlLib))
            _SQLLibCollection = value
        End Set
    End Property

    Public ReadOnly Property LastException As Exception
        Get
            Return _LastException
        End Get
    End Property

    Public Property LoggerObject As DLLogger
        Get
            Return MyLogger
        End Get
        Set(value As DLLogger)
            ' Kept in step with the constructor, so a logger set after construction also reaches
            ' DLT and creates ProjectWrapper if it is missing.
            MyLogger = value
            If DLT IsNot Nothing Then
                DLT.MyLogger = value
            End If
            If ProjectWrapper Is Nothing Then
                ProjectWrapper = New DLProjectWrapper(value)
            Else
                ProjectWrapper.myLogger = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The launch loops and workers check this flag only before starting a server, so a query
    ''' already running is not interrupted. Most entry points set it back to False when they start.
    ''' </summary>
    Public Property RequestCancel As Boolean
        Get
            Return _RequestCancel
        End Get
        Set(value As Boolean)
            _RequestCancel = value
            If value Then
                WriteDebug("*** Requesting Cancel", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Threads started with AddressOf a parameterless Sub cannot take arguments, so the query text
    ''' and the union and system-database switches reach the workers through these fields.
    ''' </summary>
    Private _SqlText As String
    Private _useUnion As Boolean
    Private _excludeSystemDatabases As Boolean

    ''' <summary>
    ''' Holds one slot per server; Nothing means that server produced no table, and the merge steps
    ''' skip such slots.
    ''' </summary>
    Private DTArray() As DataTable = Nothing

    Private MyLogger As New DLLogger

    ''' <summary>
    ''' ObjectSearch uses this as a cap on running tasks. The thread-based launchers use it only to
    ''' wait up to five seconds on an earlier thread once the index passes it.
    ''' </summary>
    Public Property MaximumThreads As Integer = 30

    Private _RequestCancel As Boolean = False


    Public Event ServerConnectionStatusAndVersionReady(ByVal dtConnectionStatusAndVersion As DataTable)

    ''' <summary>
    ''' Relayed from each SqlLib by ServerQueryExecutionResultRaised, so on the threaded paths the
    ''' handlers run on the worker threads.
    ''' </summary>
    Public Event ServerQueryExecutionResult(ByVal QueryExecutionResult As SqlLib.QueryExecutionResultEnum, ByVal ServerDetails As SQLLibConnectionSettings, ByVal QueryText As String, ByVal ExtraInfo As String)

    ''' <summary>
    ''' Raised only at the end of OpenDataTable; TotalNumber is the OK count plus the failed count.
    ''' </summary>
    Public Event LastQueryExecutionOK(ByVal ServerDetails As List(Of SQLLibConnectionSettings), ByVal TotalNumber As Integer)
    Public Event LastQueryExecutionFailed(ByVal ServerDetails As List(Of SQLLibConnectionSettings), ByVal TotalNumber As Integer)

    ''' <summary>
    ''' Raised by OnSqlRowsCopied for bulk copies and by the lambda in _copyObjectTableTwoDataTables
    ''' for DataTable exports.
    ''' </summary>
    Public Event BulkCopyProgressChanged(ByVal TableName As String, ByVal RowsCopied As Long, ByVal TotalRows As Long)

    ''' <summary>
    ''' While ProjectWrapper is Nothing, as after the parameterless constructor, errors are silently
    ''' dropped.
    ''' </summary>
    Private Sub ReportError(ex As Exception, Optional ByVal sName As String = "", Optional overrideDefaultSeverity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Error, Optional includeMsgBox As Boolean = False, Optional extraInfo As String = Nothing)
        If ProjectWrapper IsNot Nothing Then
            ProjectWrapper.ReportError(ex, sName, overrideDefaultSeverity, includeMsgBox, extraInfo, False)
        End If
    End Sub

    ''' <summary>
    ''' SqlBulkCopy raises SqlRowsCopied every NotifyAfter rows. RowsCopied counts rows sent so far,
    ''' and the total is the source row count taken before the copy.
    ''' </summary>
    Private Sub OnSqlRowsCopied(sender As Object, args As System.Data.SqlClient.SqlRowsCopiedEventArgs)
        RaiseEvent BulkCopyProgressChanged(_TableName, args.RowsCopied, _BulkCopyTotalRows)
        MyLogger.WriteToLog(_TableName & " - " & args.RowsCopied.ToString & " Row/s Copied", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "")
    End Sub


    Private Sub OpenDataTableThread()
        Dim I As Integer
        Try
            ' Each thread takes whichever index is next in the queue, so thread number and server
            ' index need not match.
            I = _DequeueRequest()
            DTArray(I) = New DataTable
            ' Removing the handler before adding it keeps it attached only once, even when the
            ' same SqlLib runs several queries in a row.
            RemoveHandler _SQLLibCollection(I).ServerQueryExecutionResult, AddressOf ServerQueryExecutionResultRaised
            AddHandler _SQLLibCollection(I).ServerQueryExecutionResult, AddressOf ServerQueryExecutionResultRaised
            ' Each server's own Settings.QueryTimeout applies here; the QueryTimeOut and
            ' ThrowException arguments of OpenDataTable reach only its synchronous path.
            DTArray(I) = _SQLLibCollection(I).OpenDataTable(_SqlText, "", _SQLLibCollection(I).Settings.QueryTimeout, False, Nothing, False)

            _RecordQueryExecution(I)
            Console.WriteLine("ThreadInfo: DTArray(" & I.ToString & ") ready")
        Catch ex As Exception
            ' If OpenDataTable throws, _RecordQueryExecution is skipped, so that server appears in
            ' neither the OK list nor the failed list.
            ReportError(ex, , DLLogger.LogSeverity_Enum.LogSeverity_Error)
        End Try
    End Sub
    ''' <summary>
    ''' Adds server I to the OK or the failed list by whether its DTArray slot holds a table.
    ''' Workers call this at the same time, so the lists are changed under one lock.
    ''' </summary>
    Private Sub _RecordQueryExecution(ByVal I As Integer)
        SyncLock _RequestQueue
            If DTArray(I) IsNot Nothing Then
                _LastQueryExecutionOK.Add(_SQLLibCollection(I).Settings)
            Else
                _LastQueryExecutionFailed.Add(_SQLLibCollection(I).Settings)
            End If
        End SyncLock
    End Sub
    Private Sub ServerQueryExecutionResultRaised(ByVal QueryExecutionResult As SqlLib.QueryExecutionResultEnum, ByVal ServerDetails As SQLLibConnectionSettings, ByVal QueryText As String, ByVal ExtraInfo As String)
        RaiseEvent ServerQueryExecutionResult(QueryExecutionResult, ServerDetails, QueryText, ExtraInfo)
    End Sub
    Private Sub OpenDataTableOnAllDatabasesThread()
        Dim I As Integer
        I = _DequeueRequest()
        DTArray(I) = New DataTable
        RemoveHandler _SQLLibCollection(I).ServerQueryExecutionResult, AddressOf ServerQueryExecutionResultRaised
        AddHandler _SQLLibCollection(I).ServerQueryExecutionResult, AddressOf ServerQueryExecutionResultRaised
        ' A timeout of -1 and the shared _excludeSystemDatabases and _useUnion flags are used for
        ' every server.
        DTArray(I) = _SQLLibCollection(I).OpenDataTableOnAllDatabases(_SqlText, "", -1, False, _excludeSystemDatabases, _useUnion)
        _RecordQueryExecution(I)
        Console.WriteLine("ThreadInfo: DTArray(" & I.ToString & ") ready")
    End Sub
    Private Sub _GetMemoryInfoThread()
        Dim I As Integer
        I = _DequeueRequest()
        ' This changes the server's shared Settings, so AsyncConnection stays False after this
        ' call.
        _SQLLibCollection(I).Settings.AsyncConnection = False
        DTArray(I) = New DataTable
        DTArray(I) = _SQLLibCollection(I).GetMemoryInfo()
    End Sub

    Private Sub _GetDatabasePropertiesThread()
        Dim I As Integer
        I = _DequeueRequest()
        _SQLLibCollection(I).Settings.AsyncConnection = False
        DTArray(I) = New DataTable
        ' Reads the exclude flag that GetAllDatabasesProperties stored before starting the
        ' threads.
        DTArray(I) = _SQLLibCollection(I).GetAllDatabasesProperties(_excludeSystemDatabases)
    End Sub

    Private Sub _openConnectionThreadQueue()
        Dim I As Integer
        I = _DequeueRequest()
        ' Writes nothing to DTArray; each SqlLib keeps its own connection status.
        _SQLLibCollection(I).ValidateConnectionStatus()
    End Sub

    ''' <summary>
    ''' Starts one thread per server with no MaximumThreads wait and no cancel check, then blocks
    ''' until DLT reports them done.
    ''' </summary>
    Public Sub OpenMultipleConnections()
        Dim MyThreads() As Threading.Thread
        With _SQLLibCollection
            ReDim MyThreads(.Count - 1)
            _InitNewQueue()
            For I = 0 To .Count - 1
                MyThreads(I) = New Threading.Thread(AddressOf _openConnectionThreadQueue)
                MyThreads(I).Start()
                WriteDebug("[OpenMultipleConnectionsThread]: Starting Thread #" & I, DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            Next
            ' Pauses 50 ms after launching, as the other launchers do, before the wait on DLT
            ' begins.
            Thread.Sleep(50)
            _WaitForAllThreads(MyThreads)

            For I = 0 To MyThreads.Count - 1
                MyThreads(I) = Nothing
            Next
        End With
    End Sub
    ''' <summary>
    ''' Must run before any worker starts, because each worker dequeues exactly one index. Starting
    ''' more workers than Count would hit an empty queue, and Dequeue throws
    ''' InvalidOperationException then. Indices left behind by cancelled launches are cleared on the
    ''' next call.
    ''' </summary>
    Private Sub _InitNewQueue()

        With _RequestQueue
            .Clear()
            For I = 0 To _SQLLibCollection.Count - 1
                .Enqueue(I)
            Next
        End With

        _LastQueryExecutionOK = New List(Of SQLLibConnectionSettings)
        _LastQueryExecutionFailed = New List(Of SQLLibConnectionSettings)

    End Sub
    ''' <summary>
    ''' Workers take their index here: Queue(Of T) is not safe for two threads at once.
    ''' </summary>
    Private Function _DequeueRequest() As Integer
        SyncLock _RequestQueue
            Return _RequestQueue.Dequeue
        End SyncLock
    End Function
    Private Sub _InitDTArray()
        ' ReDim without Preserve gives a fresh array with every slot Nothing, which drops the
        ' previous run's tables.
        ReDim DTArray(_SQLLibCollection.Count - 1)
    End Sub

    ''' <summary>
    ''' getSQLServerVersionASync passes the Columns of a new DataTable, which has no columns, so the
    ''' array ends up sized with every slot Nothing, the same as with the parameterless overload.
    ''' </summary>
    Private Sub _InitDTArray(ByVal dataCols As DataColumnCollection)
        ReDim DTArray(_SQLLibCollection.Count - 1)
        For Each dt In DTArray
            If dt Is Nothing Then
                dt = New DataTable
            End If
            For Each col In dataCols
                dt.Columns.Add(col)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Hands MyLogger to DLT if it has none, and returns the loop count that DLT reports, or 0 if
    ''' the wait throws. The callers in this class ignore that value.
    ''' </summary>
    Private Function _WaitForAllThreads(ByVal Threads() As Threading.Thread, Optional ByVal TerminateDoneThreads As Boolean = False, Optional ByVal ForceTerminationAfterMaxLoops As Integer = 5000000) As Long
        Dim NumberLoops As Long = 0
        Try
            If DLT.MyLogger Is Nothing Then
                DLT.MyLogger = MyLogger
            End If
            NumberLoops = DLT.WaitForAllThreads(Threads, TerminateDoneThreads, ForceTerminationAfterMaxLoops, True)
        Catch ex As Exception
            ReportError(ex, , DLLogger.LogSeverity_Enum.LogSeverity_Error)
        End Try
        Return NumberLoops
    End Function

    Private Function _GetNextAvailableThread(ByVal Threads() As Thread, Optional ByVal ReturnNegativeIfNoneFree As Boolean = True, Optional ByVal preferNewOverReuse As Boolean = True) As Integer
        Return DLT.GetNextAvailableThread(Threads, ReturnNegativeIfNoneFree, preferNewOverReuse)
    End Function


    Private Sub WriteDebug(ByVal sText As String, Optional ByVal Sev As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
        ' Every multiplier message carries this prefix, so it can be told apart from SqlLib's own
        ' log lines.
        MyLogger.WriteToLog("[Multiplier] > " & sText, Sev, "")
    End Sub

    ''' <summary>
    ''' The test is a case-insensitive substring check. "Orders" becomes "SELECT * FROM Orders",
    ''' while any text containing "select" anywhere, in any case, is passed through unchanged.
    ''' </summary>
    Private Function _MakeSureValidSelect(tsql As String) As String
        If Not LCase(tsql).Contains("select") Then
            _MakeSureValidSelect = "SELECT * FROM " & tsql
        Else
            _MakeSureValidSelect = tsql
        End If
    End Function

    ''' <summary>
    ''' Picks the quote pair for the server type: backticks for MySQL, double quotes for PostgreSQL,
    ''' empty for Oracle, and square brackets otherwise. Only the part after the last period is
    ''' quoted, so "Orders" becomes "[Orders]" and "dbo.Orders" becomes "dbo.[Orders]".
    ''' </summary>
    Private Function _wrapTableName(ByVal tname As String, serverIndex As Integer) As String
        Dim wrappedTname As String = tname

        Dim openhint As String = "["
        Dim closehint As String = "]"

        Select Case _SQLLibCollection(serverIndex).Settings.Server_Type
            Case SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL
                openhint = "`"
                closehint = "`"
            Case SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL
                openhint = """"
                closehint = """"
            Case SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle
                openhint = ""
                closehint = ""
            Case Else
        End Select

        ' A name that already contains either quote character is returned unchanged, which makes a
        ' second call harmless. String.Contains("") is True, so Oracle names always come back
        ' unchanged.
        If Not tname.Contains(openhint) And Not tname.Contains(closehint) Then
            If Not wrappedTname.Contains(".") Then
                wrappedTname = openhint & tname & closehint
            Else
                ' For "db.dbo.Orders" (length 13) the last period is at 6, so Left(…, 7) gives
                ' "db.dbo.", Right(…, 6) gives "Orders", and the result is "db.dbo.[Orders]".
                Dim lastPeriod As Integer = wrappedTname.LastIndexOf(".")
                wrappedTname = Microsoft.VisualBasic.Left(tname, lastPeriod + 1)
                wrappedTname = wrappedTname & openhint
                wrappedTname = wrappedTname & Microsoft.VisualBasic.Right(tname, Len(tname) - lastPeriod - 1)
                wrappedTname = wrappedTname & closehint
            End If
        End If

        Return wrappedTname

    End Function

    ''' <summary>
    ''' Copies through two DataTables with the servers' own methods, so any pair of server types
    ''' works: the source server's OpenDataTable, then the destination server's
    ''' ExportMemoryDataTableToServer, which drops, truncates or creates the table as the policy
    ''' asks. RowsCopied becomes the number of rows exported.
    ''' </summary>
    Private Function _copyObjectTableTwoDataTables(CopyObjectParameters As StructCopyObjectParameters) As StructCopyStats

        If CopyObjectParameters.ObjectType = SqlLib.EnumDatabaseObjectInternalType.USER_TABLE Then
            Dim destination As SqlLib = _SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex)

            'check if destination table exists? DB Dependant?
            Dim destinationTableExists As Boolean = destination.ObjectExists(_wrapTableName(CopyObjectParameters.DestinationObjectName, CopyObjectParameters.DestinationServerCollectionIndex))

            'check CopyOverwritePolicy
            If destinationTableExists And
                (CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.Skip Or CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.RaiseError) Then
                WriteDebug("Desination already exists: " & CopyObjectParameters.DestinationObjectName, DLLogger.LogSeverity_Enum.LogSeverity_Warning)
                If CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.RaiseError Then
                    Throw New Exception("Table Already Exists")
                End If
                ' Returning Nothing gives a default StructCopyStats with CopyOk False;
                ' CopyObjectBetweenServers still fills in Duration.
                Return Nothing
            End If

            ' The source rows are read fully into memory, and the table is named after the
            ' destination so the export targets that name.
            Dim dt As DataTable = _SQLLibCollection(CopyObjectParameters.SourceServerCollectionIndex).OpenDataTable(_MakeSureValidSelect(CopyObjectParameters.SourceObjectNameOrQuery), CopyObjectParameters.DestinationObjectName, -1, True, Nothing, False)
            ' OnSqlRowsCopied reads _TableName, so it is set before any progress can be reported.
            _TableName = CopyObjectParameters.DestinationObjectName
            ' The destination's export progress is handed on as this multiplier's own event.
            Dim progress As SqlLib.BulkCopyProgressChangedEventHandler = Sub(name, copied, total) RaiseEvent BulkCopyProgressChanged(name, copied, total)
            AddHandler destination.BulkCopyProgressChanged, progress
            Try
                _BulkCopyTotalRows = destination.ExportMemoryDataTableToServer(dt, CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.Truncate, True, CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.DropReCreate)
            Catch ex As Exception
                WriteDebug(ex.Message, DLLogger.LogSeverity_Enum.LogSeverity_Error)
                Return Nothing
            Finally
                ' Removing the lambda in Finally stops this copy's handler from firing on later
                ' exports by the same destination SqlLib, whether or not the export threw.
                RemoveHandler destination.BulkCopyProgressChanged, progress
            End Try
            Return New StructCopyStats With {.CopyOk = True}
        End If

        Return Nothing

    End Function

    Private Function _copyObjectTableBulkCopy(CopyObjectParameters As StructCopyObjectParameters) As StructCopyStats

        'get the one datareader ..
        Dim sqlstring As String = ""
        Dim copyWatch As Stopwatch = New Stopwatch()

        If CopyObjectParameters.ObjectType = SqlLib.EnumDatabaseObjectInternalType.USER_TABLE Then
            ' Quotes the name once here. Later _wrapTableName calls see the quote character and
            ' leave it as it is, so "dbo.Orders" stays "dbo.[Orders]" in the DROP, TRUNCATE and
            ' CREATE text.
            CopyObjectParameters.DestinationObjectName = _wrapTableName(CopyObjectParameters.DestinationObjectName, CopyObjectParameters.DestinationServerCollectionIndex)

            'check if destination table exists? DB Dependant?
            Dim destinationTableExists As Boolean = SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex).ObjectExists(CopyObjectParameters.DestinationObjectName)
            Dim BulkCopyOptions = SqlBulkCopyOptions.Default
            ' The source reader is opened before the overwrite policy is checked, so the Skip and
            ' RaiseError branch has to close the reader and the connection itself.
            Dim sourceSQLConnection = _SQLLibCollection(CopyObjectParameters.SourceServerCollectionIndex).OpenSqlConnection(True)
            Dim cmd = New SqlCommand(_MakeSureValidSelect(CopyObjectParameters.SourceObjectNameOrQuery), sourceSQLConnection)
            ' The same reader is passed to ShowCreateTableFromDataReader to build the destination
            ' table and then streamed by WriteToServer.
            Dim reader = cmd.ExecuteReader()
            Dim destConnString = _SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex).ConnectionString

            ' Built from a connection string, SqlBulkCopy opens its own connection to the
            ' destination and releases it on Close.
            Dim copier = New SqlBulkCopy(destConnString, BulkCopyOptions)

            'check CopyOverwritePolicy
            If destinationTableExists And
                (CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.Skip Or CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.RaiseError) Then
                WriteDebug("Desination already exists: " & CopyObjectParameters.DestinationObjectName, DLLogger.LogSeverity_Enum.LogSeverity_Warning)
                copier = Nothing
                reader.Close()
                sourceSQLConnection.Close()
                sourceSQLConnection = Nothing
                If CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.RaiseError Then
                    Throw New Exception("Table Already Exists")
                End If
                Return Nothing
            End If

            ' The drop runs before the truncate test, and clearing destinationTableExists makes
            ' the create step below rebuild the table from the source reader's schema.
            If CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.DropReCreate And destinationTableExists Then
                WriteDebug("Dropping table " & _wrapTableName(CopyObjectParameters.DestinationObjectName, CopyObjectParameters.DestinationServerCollectionIndex), DLLogger.LogSeverity_Enum.LogSeverity_Warning)
                sqlstring = "DROP TABLE " & _wrapTableName(CopyObjectParameters.DestinationObjectName, CopyObjectParameters.DestinationServerCollectionIndex)
                _SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex).ExecuteCommand(sqlstring, False)
                destinationTableExists = False
            End If

            If CopyObjectParameters.CopyOverwritePolicy = EnumCopyOverwritePolicy.Truncate And destinationTableExists Then
                WriteDebug("Truncating table " & _wrapTableName(CopyObjectParameters.DestinationObjectName, CopyObjectParameters.DestinationServerCollectionIndex), DLLogger.LogSeverity_Enum.LogSeverity_Warning)
                sqlstring = "TRUNCATE TABLE " & _wrapTableName(CopyObjectParameters.DestinationObjectName, CopyObjectParameters.DestinationServerCollectionIndex)
                _SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex).ExecuteCommand(sqlstring, False)
            End If

            ' Reached for a new destination and after DropReCreate; the CREATE text comes from the
            ' source server's SqlLib, applied to the quoted destination name.
            If Not destinationTableExists Then
                'create on destination
                Dim sCreateTable = _SQLLibCollection(CopyObjectParameters.SourceServerCollectionIndex).ShowCreateTableFromDataReader(reader, CopyObjectParameters.DestinationObjectName)
                WriteDebug("Creating table " & _wrapTableName(CopyObjectParameters.DestinationObjectName, CopyObjectParameters.DestinationServerCollectionIndex), DLLogger.LogSeverity_Enum.LogSeverity_Information)
                _SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex).ExecuteCommand(sCreateTable, False)
            End If

            copier.DestinationTableName = CopyObjectParameters.DestinationObjectName
            _TableName = CopyObjectParameters.DestinationObjectName
            ' Check if updates are being sent and add a handler to show updates
            AddHandler copier.SqlRowsCopied, AddressOf OnSqlRowsCopied
            ' The count is taken from the raw SourceObjectNameOrQuery, not from the SELECT text
            ' that _MakeSureValidSelect built for the reader.
            _BulkCopyTotalRows = _SQLLibCollection(CopyObjectParameters.SourceServerCollectionIndex).GetRowCountOf(CopyObjectParameters.SourceObjectNameOrQuery)

            'calculate batchsize

            Const maxBatchSize As Integer = 65536
            Dim batchSize As Integer = 0

            ' The batch is the row count capped at 65536: 200000 rows give 65536 and 1000 rows
            ' give 1000, while a count of 0 falls back to 65536 below.
            If _BulkCopyTotalRows > maxBatchSize Then
                batchSize = maxBatchSize
            Else
                batchSize = _BulkCopyTotalRows
            End If

            If _BulkCopyTotalRows = 0 Then
                copier.BatchSize = maxBatchSize
            Else
                copier.BatchSize = batchSize
            End If

            ' Integer division is not used here; the Double result is rounded to an Integer, so
            ' 65536 gives 655.36, which becomes 655, and 1000 gives 10.
            copier.NotifyAfter = copier.BatchSize / 100
            WriteDebug("Copying from " & _SQLLibCollection(CopyObjectParameters.SourceServerCollectionIndex).Settings.Server_Address & "." & _SQLLibCollection(CopyObjectParameters.SourceServerCollectionIndex).Settings.Database & "." & CopyObjectParameters.SourceObjectNameOrQuery &
                   " to: " & _SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex).Settings.Server_Address & "." & _SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex).Settings.Database & "." & CopyObjectParameters.DestinationObjectName, DLLogger.LogSeverity_Enum.LogSeverity_Information)
            copyWatch.Start()
            Try
                ' On failure the method returns Nothing, but Finally still closes the copier, the
                ' reader and the source connection first.
                copier.WriteToServer(reader)
            Catch ex As Exception
                WriteDebug(ex.Message, DLLogger.LogSeverity_Enum.LogSeverity_Error)
                Return Nothing
            Finally
                copier.Close()
                reader.Close()
                reader = Nothing
                sourceSQLConnection.Close()
                sourceSQLConnection = Nothing
            End Try
            Return New StructCopyStats With {.CopyOk = True}
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Resets the cancel flag and the row total, resolves the copy method, refuses a copy onto
    ''' itself, runs the chosen table copy, and times the whole call.
    ''' </summary>
    Public Function CopyObjectBetweenServers(CopyObjectParameters As StructCopyObjectParameters) As StructCopyStats

        Dim copyWatch As Stopwatch = New Stopwatch()
        copyWatch.Start()

        _RequestCancel = False
        _BulkCopyTotalRows = 0
        Dim copyStats As New StructCopyStats
        copyStats.CopyOk = False

        ' Resolves NotSet: when both servers are SQL Server it uses BulkCopy, since SqlCommand and
        ' SqlBulkCopy are SQL Server client classes; any other pair of server types uses
        ' TwoDataTables.
        If CopyObjectParameters.CopyMethod = EnumCopyMethod.NotSet Then
            If _SQLLibCollection(CopyObjectParameters.SourceServerCollectionIndex).Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer And _
                _SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex).Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Then
                CopyObjectParameters.CopyMethod = EnumCopyMethod.BulkCopy
            Else
                CopyObjectParameters.CopyMethod = EnumCopyMethod.TwoDataTables
            End If
        End If

        ' The names are compared as raw strings, so copying "Orders" to "Orders" in the same
        ' database of the same server is refused, but "Orders" to "dbo.Orders" passes this test.
        If CopyObjectParameters.DestinationServerCollectionIndex = CopyObjectParameters.SourceServerCollectionIndex And
            CopyObjectParameters.ObjectType = SqlLib.EnumDatabaseObjectInternalType.USER_TABLE And
            CopyObjectParameters.SourceObjectNameOrQuery = CopyObjectParameters.DestinationObjectName And
            _SQLLibCollection(CopyObjectParameters.SourceServerCollectionIndex).Settings.Database = _SQLLibCollection(CopyObjectParameters.DestinationServerCollectionIndex).Settings.Database Then
            WriteDebug("Source and Destination match. Operation is cancelled.", DLLogger.LogSeverity_Enum.LogSeverity_Warning)
            Return copyStats
        End If

        ' Object types other than USER_TABLE match neither branch, so copyStats keeps CopyOk
        ' False.
        If CopyObjectParameters.ObjectType = SqlLib.EnumDatabaseObjectInternalType.USER_TABLE And CopyObjectParameters.CopyMethod = EnumCopyMethod.BulkCopy Then
            copyStats = _copyObjectTableBulkCopy(CopyObjectParameters)
        End If

        If CopyObjectParameters.ObjectType = SqlLib.EnumDatabaseObjectInternalType.USER_TABLE And CopyObjectParameters.CopyMethod = EnumCopyMethod.TwoDataTables Then
            copyStats = _copyObjectTableTwoDataTables(CopyObjectParameters)
        End If

        ' RowsCopied is what the copy method left: the bulk copy's source row count taken before the
        ' copy, not a count of rows confirmed written, or the rows the two-table copy exported.
        copyStats.RowsCopied = _BulkCopyTotalRows
        copyWatch.Stop()
        copyStats.Duration = copyWatch.Elapsed
        copyWatch = Nothing

        Return copyStats


    End Function


    ''' <summary>
    ''' Returns True only if the test query, run on the source server with a 10-second timeout,
    ''' opens without throwing. The template's {ConnectionString} and {Provider} placeholders are
    ''' filled from the destination's connection string and from a provider picked by the source's
    ''' SQL Server version.
    ''' </summary>
    Public Function CanSourceSeeDestination(SourceServerCollectionIndex As Integer, DestinationServerCollectionIndex As Integer) As Boolean
        Dim SQLText As String = Config.sql_openrowset_test
        Dim sqlversion = _SQLLibCollection(SourceServerCollectionIndex).SQLServerVersion
        Dim ConnectionStringType As SqlLib.EnumSQLServerConnectionStringProvider
        Dim ProviderString As String = ""

        'determine which provider string to use based on server versions
        If sqlversion >= SqlLib.SQLServerVersion_Enum.Version_SQL_Server_2008 Then
            ' SQL Server 2008 and later use SQLNCLI10, 2005 uses SQLNCLI, and anything older uses
            ' SQLOLEDB.
            ConnectionStringType = SqlLib.EnumSQLServerConnectionStringProvider.ProviderNativeClient10
            ProviderString = "SQLNCLI10"
        ElseIf sqlversion >= SqlLib.SQLServerVersion_Enum.Version_SQL_Server_2005 Then
            ConnectionStringType = SqlLib.EnumSQLServerConnectionStringProvider.ProviderNativeClient9
            ProviderString = "SQLNCLI"
        Else
            ConnectionStringType = SqlLib.EnumSQLServerConnectionStringProvider.ProviderOleDb
            ProviderString = "SQLOLEDB"
        End If

        'Build sourceprovider connection string
        Dim SourceConnectionString = _SQLLibCollection(DestinationServerCollectionIndex).BuildConnectionString(False, ConnectionStringType)
        SQLText = Replace(SQLText, "{ConnectionString}", SourceConnectionString)
        SQLText = Replace(SQLText, "{Provider}", ProviderString)
        ' After the replacements, a semicolon at the start of a line is joined onto the line
        ' before.
        SQLText = Replace(SQLText, vbCrLf & ";", ";")

        Try
            ' This changes the source server's shared Settings, so AsyncConnection stays False
            ' after the test.
            _SQLLibCollection(SourceServerCollectionIndex).Settings.AsyncConnection = False
            _SQLLibCollection(SourceServerCollectionIndex).OpenDataTable(SQLText, "", 10, True, Nothing, False)

        Catch ex As Exception
            'failed to open datatable
            Return False
        End Try

        Return True

    End Function

    Private Sub _ObjectSearchThread(ObjectSearchParameters As SqlLib.StructObjectSearchParameters, Optional bRunAsync As Boolean = True, Optional bUseUNION As Boolean = True)
        Try
            ' The index is dequeued before the cancel check, so a cancelled run still uses up one
            ' index per call and the synchronous loop in ObjectSearch, which runs until the queue
            ' is empty, still ends.
            Dim i = _DequeueRequest()

            If Not _RequestCancel Then

                _SQLLibCollection(i).Settings.AsyncConnection = False
                RemoveHandler _SQLLibCollection(i).ServerQueryExecutionResult, AddressOf ServerQueryExecutionResultRaised
                AddHandler _SQLLibCollection(i).ServerQueryExecutionResult, AddressOf ServerQueryExecutionResultRaised
                DTArray(i) = _SQLLibCollection(i).ObjectSearch(ObjectSearchParameters, False, bUseUNION)
            Else
                WriteDebug("RequestCancel: Skipping Queue(" & i.ToString & ")", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            End If


        Catch ex As Exception
            ReportError(ex, , DLLogger.LogSeverity_Enum.LogSeverity_Error)
        End Try

    End Sub

    ''' <summary>
    ''' Counts only tasks whose status is Running, so tasks still waiting to start are not counted.
    ''' A Nothing entry throws inside the loop and the count so far is returned.
    ''' </summary>
    Private Function _runningTasks(Tasks As Task()) As Integer
        Dim count As Integer = 0

        Try
            For Each t As Task In Tasks
                If t.Status = TaskStatus.Running Then
                    count += 1
                End If
            Next

        Catch ex As Exception
            'Do Nothing
        End Try

        Return count

    End Function

    ''' <summary>
    ''' The synchronous path calls the worker on the calling thread until the queue is empty. The
    ''' asynchronous path starts one task per server and, whenever MaximumThreads is no more than
    ''' the running count, waits for any started task. Results are merged with a ServerName column.
    ''' </summary>
    Public Function ObjectSearch(ObjectSearchParameters As SqlLib.StructObjectSearchParameters, Optional bRunAsync As Boolean = True, Optional bUseUNION As Boolean = True) As DataTable
        _RequestCancel = False
        Dim dt As DataTable = Nothing

        Try
            dt = New DataTable
            _useUnion = bUseUNION
            _InitDTArray()
            _InitNewQueue()

            If Not bRunAsync Then
                While _RequestQueue.Count > 0
                    _ObjectSearchThread(ObjectSearchParameters, bRunAsync, bUseUNION)
                End While
            Else
                Dim runningCount As Integer = 0
                Dim tasks(_SQLLibCollection.Count - 1) As Task

                For i = 0 To _SQLLibCollection.Count - 1
                    If Not _RequestCancel Then
                        ' The lambda does not pass i; each task takes its server index from the
                        ' queue, so task i may serve a different server.
                        tasks(i) = Task.Factory.StartNew(Sub() _ObjectSearchThread(ObjectSearchParameters, bRunAsync, bUseUNION))
                        runningCount = _runningTasks(tasks)

                        If MaximumThreads <= runningCount Then
                            'wait for one to finish
                            Task.WaitAny(tasks.Where(Function(startedTask) startedTask IsNot Nothing).ToArray())
                        End If
                    Else
                        WriteDebug("RequestCancel: ObjectSearch skipping launch of thread", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                    End If
                Next

                ' Tasks skipped because of a cancel leave Nothing entries, which are filtered out
                ' before WaitAll.
                Task.WaitAll(tasks.Where(Function(startedTask) startedTask IsNot Nothing).ToArray())
                WriteDebug("All Tasks(/Threads) are done", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            End If

            WriteDebug("** Merging Search Results", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            dt = mergeDataTableArrayToDataTable(DTArray)

        Catch ex As Exception
            ReportError(ex)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' An existing column with that name is returned as it is, whatever its type.
    ''' </summary>
    Public Function AddDataColumnIfNotExists(ByRef dataTable As DataTable, ByVal columnName As String, ByVal columnType As Type) As DataColumn
        If Not dataTable.Columns.Contains(columnName) Then
            Return dataTable.Columns.Add(columnName, columnType)
        Else
            Return dataTable.Columns(columnName)
        End If
    End Function

    ''' <summary>
    ''' The synchronous path runs each server in order, passing QueryTimeOut and ThrowException;
    ''' RunOnAllDatabases is read only on the threaded path. Both paths merge the filled slots into
    ''' one table named ReturnTableName, then raise the OK and failed events.
    ''' </summary>
    Public Function OpenDataTable(ByVal SQLText As String, Optional ByVal ReturnTableName As String = "", Optional ByVal QueryTimeOut As Integer = -1, Optional ByVal ThrowException As Boolean = False, Optional ByVal Async As Boolean = True, Optional ByVal IncludeServerNameInResults As Boolean = False, Optional ByVal RunOnAllDatabases As Boolean = False, Optional ByVal ExcludeSystemDatabases As Boolean = True, Optional ByVal UseUnion As Boolean = False) As DataTable

        Dim resultsDataTable As DataTable = Nothing

        _useUnion = UseUnion
        _excludeSystemDatabases = ExcludeSystemDatabases

        'reset cancel request
        _RequestCancel = False

        With _SQLLibCollection
            _InitDTArray()
            _InitNewQueue()
            WriteDebug("OpenDataTable: Collection of " & .Count.ToString & " Server/s", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            If Not Async Then
                For It = 0 To .Count - 1
                    If Not _RequestCancel Then
                        DTArray(It) = .Item(It).OpenDataTable(SQLText, ReturnTableName, QueryTimeOut, ThrowException, Nothing, False)
                        _RecordQueryExecution(It)
                    Else
                        WriteDebug("RequestCancel: Skipping OpenDataTable(" & It.ToString & ")", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                    End If
                Next
            Else
                ' Only the threaded workers read _SqlText; the synchronous loop uses SQLText
                ' directly.
                _SqlText = SQLText
                ' One thread per server, with no MaximumThreads wait on this path.
                Dim MyThreads(.Count - 1) As Thread
                For I = 0 To .Count - 1
                    If Not _RequestCancel Then
                        If Not RunOnAllDatabases Then
                            WriteDebug("[OpenDataTable]: Starting Thread #" & I & " For " & .Item(I).Settings.Server_Address & "." & .Item(I).Settings.Database, DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                            MyThreads(I) = New Thread(AddressOf OpenDataTableThread)
                            MyThreads(I).Name = "OpenDataTable." & I
                            MyThreads(I).Start()
                        Else
                            WriteDebug("[OpenDataTable]: Starting Thread #" & I & " For *ALL* Databases", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                            MyThreads(I) = New Thread(AddressOf OpenDataTableOnAllDatabasesThread)
                            MyThreads(I).Name = "OpenDataTableOnAllDatabasesThread." & I
                            MyThreads(I).Start()
                        End If
                    Else
                        WriteDebug("RequestCancel: Skipping OpenDataTable[Thread](" & I.ToString & ")", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                    End If
                Next
                Thread.Sleep(50)
                _WaitForAllThreads(MyThreads)

                For I = 0 To MyThreads.Count - 1
                    MyThreads(I) = Nothing
                Next
            End If

            'Server Side code
            For I = 0 To .Count - 1
                If DTArray(I) IsNot Nothing Then
                    If IncludeServerNameInResults Then
                        'Add ColumnName=ServerColumnName to the datatable
                        Dim dc As DataColumn = AddDataColumnIfNotExists(DTArray(I), "ServerName", Type.GetType("System.String"))
                        dc.AllowDBNull = True
                        dc.DefaultValue = _SQLLibCollection(I).Settings.Server_Address
                        DTArray(I).Columns("ServerName").SetOrdinal(0)
                        For L = 0 To DTArray(I).Rows.Count - 1
                            DTArray(I).Rows(L)("ServerName") = SQLLibCollection(I).Settings.Server_Address
                        Next
                    End If
                    Try
                        If resultsDataTable Is Nothing Then
                            ' The result is created only when at least one slot holds a table, so
                            ' Nothing is returned when no server produced one.
                            resultsDataTable = New DataTable(ReturnTableName)
                        End If
                        ' AddWithKey brings in missing columns and the primary key. If that merge
                        ' throws, the retry with Ignore keeps only the columns the result already
                        ' has for that server's rows.
                        resultsDataTable.Merge(DTArray(I), True, MissingSchemaAction.AddWithKey)
                    Catch ex As Exception
                        resultsDataTable.Merge(DTArray(I), True, MissingSchemaAction.Ignore)
                        'in case table structures do not match, continue with minimal columns
                        ReportError(ex, "Multi.OpenDataTable", DLLogger.LogSeverity_Enum.LogSeverity_Warning, , SQLLibCollection(I).Settings.Server_Address)
                    End Try
                    ' Releasing each slot after the merge leaves DTArray empty for the next
                    ' operation.
                    DTArray(I) = Nothing
                End If
            Next
        End With

        Try
            ' A server whose worker threw is in neither list, so TotalNumber can be less than the
            ' number of servers.
            RaiseEvent LastQueryExecutionOK(_LastQueryExecutionOK, _LastQueryExecutionOK.Count + _LastQueryExecutionFailed.Count)
            RaiseEvent LastQueryExecutionFailed(_LastQueryExecutionFailed, _LastQueryExecutionOK.Count + _LastQueryExecutionFailed.Count)
        Catch ex As Exception
            ReportError(ex, , DLLogger.LogSeverity_Enum.LogSeverity_Warning)
        End Try

        Return resultsDataTable
    End Function

    ''' <summary>
    ''' Every caller passes DTArray itself, so DTArray(I) and dtArr(I) are the same table here.
    ''' Unlike OpenDataTable, this returns an empty table rather than Nothing when every slot is
    ''' empty.
    ''' </summary>
    Private Function mergeDataTableArrayToDataTable(ByVal dtArr() As DataTable, Optional AddServerName As Boolean = True) As DataTable

        Dim resultsDataTable As DataTable = New DataTable

        'Server Side code
        For I = 0 To dtArr.Count - 1
            If dtArr(I) IsNot Nothing Then
                Try
                    If AddServerName Then
                        Try
                            'Add ColumnName=ServerColumnName to the datatable
                            Dim dc As DataColumn = AddDataColumnIfNotExists(DTArray(I), "ServerName", Type.GetType("System.String"))
                            dc.AllowDBNull = True
                            dc.DefaultValue = _SQLLibCollection(I).Settings.Server_Address
                            dtArr(I).Columns("ServerName").SetOrdinal(0)
                            For L = 0 To DTArray(I).Rows.Count - 1
                                dtArr(I).Rows(L)("ServerName") = SQLLibCollection(I).Settings.Server_Address
                            Next
                        Catch ex2 As Exception
                            ' A failure while adding ServerName is logged as a warning, and the
                            ' table is still merged without it.
                            ReportError(ex2, "mergeDataTableArrayToDataTable-->AddServerName", DLLogger.LogSeverity_Enum.LogSeverity_Warning)
                        End Try
                    End If

                    resultsDataTable.Merge(dtArr(I), True, MissingSchemaAction.AddWithKey)
                Catch ex As Exception
                    ReportError(ex, "mergeDataTableArrayToDataTable", DLLogger.LogSeverity_Enum.LogSeverity_Warning)
                    resultsDataTable.Merge(dtArr(I), True, MissingSchemaAction.Ignore)
                    'in case table structures do not match, continue with minimal columns
                End Try
                dtArr(I) = Nothing
            End If
        Next

        Return resultsDataTable
    End Function

    ''' <summary>
    ''' With the default -1 it builds a row for every server; a worker passes its own index to get a
    ''' one-row table for that server alone. For example, an index of 3 gives a table holding only
    ''' server 3's row.
    ''' </summary>
    Private Function getSQLServerVersionSync(Optional specificCollectionId As Integer = -1) As DataTable
        Dim ServerVersionDataTable = New DataTable
        ' The worker threads of the async query pass their index and leave a cancel request set.
        If specificCollectionId = -1 Then _RequestCancel = False ' reset cancel request
        Dim ColumnVersionEnum = New DataColumn
        ColumnVersionEnum.ColumnName = "VersionEnum"
        ColumnVersionEnum.DataType = Type.GetType("System.String")
        ColumnVersionEnum.AllowDBNull = True
        Dim ColumnVersionString = New DataColumn
        ColumnVersionString.ColumnName = "VersionString"
        ColumnVersionString.DataType = Type.GetType("System.String")
        ColumnVersionString.AllowDBNull = True
        Dim ColumnServerName = New DataColumn
        ColumnServerName.ColumnName = "ServerName"
        ColumnServerName.DataType = Type.GetType("System.String")
        ColumnServerName.AllowDBNull = True
        ServerVersionDataTable.Columns.Add(ColumnServerName)
        ServerVersionDataTable.Columns.Add(ColumnVersionEnum)
        ServerVersionDataTable.Columns.Add(ColumnVersionString)

        For O = 0 To _SQLLibCollection.Count - 1
            If Not _RequestCancel Then
                If specificCollectionId = -1 Or O = specificCollectionId Then
                    Dim ServerVersionRow = ServerVersionDataTable.NewRow
                    ServerVersionRow("ServerName") = _SQLLibCollection(O).Settings.Server_Address
                    ' This changes the shared Settings, so the 10-second QueryTimeout stays in
                    ' place for later queries on that server.
                    SQLLibCollection(O).Settings.QueryTimeout = 10
                    ServerVersionRow("VersionEnum") = _SQLLibCollection(O).SQLServerVersion
                    ServerVersionRow("VersionString") = _SQLLibCollection(O).SQLServerVersionString
                    ServerVersionDataTable.Rows.Add(ServerVersionRow)
                End If
            Else
                WriteDebug("RequestCancel: Skipping getSQLServerVersionSync(" & O.ToString & ")", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            End If
        Next

        Return ServerVersionDataTable

    End Function

    ''' <summary>
    ''' Each thread stores a one-row table built by getSQLServerVersionSync, and the merge then
    ''' gives one row per server. ServerName already exists and is already first, so the merge only
    ''' refills it.
    ''' </summary>
    Private Function getSQLServerVersionASync() As DataTable
        Dim dt As DataTable = Nothing

        _RequestCancel = False     ' reset cancel request

        Try
            dt = New DataTable
            Dim dc = dt.Columns

            _InitDTArray(dc)
            Dim MyThreads(_SQLLibCollection.Count - 1) As Thread
            _InitNewQueue()

            For I = 0 To _SQLLibCollection.Count - 1
                If Not _RequestCancel Then
                    WriteDebug("[getSQLServerVersionASync]: Starting Thread #" & I & " For " & _SQLLibCollection(I).Settings.Server_Address & "." & _SQLLibCollection(I).Settings.Database, DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                    MyThreads(I) = New Thread(AddressOf getSQLServerVersionThread)
                    MyThreads(I).Name = "getSQLServerVersionThread." & I
                    MyThreads(I).Start()
                    ' With MaximumThreads at 30, starting thread 31 waits up to 5000 ms on thread
                    ' 1, thread 32 on thread 2, and so on. After five seconds the loop continues
                    ' whether or not that thread has finished.
                    If I > MaximumThreads Then
                        MyThreads(I - MaximumThreads).Join(5000)
                    End If
                Else
                    WriteDebug("RequestCancel: Skipping getSQLServerVersionASync(" & I.ToString & ")", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                End If
            Next

            _WaitForAllThreads(MyThreads)

            For I = 0 To MyThreads.Count - 1
                MyThreads(I) = Nothing
            Next

            dt = mergeDataTableArrayToDataTable(DTArray)
        Catch ex As Exception
            ReportError(ex)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns DLT's result. In this class only ValidateConnectionStatus hands its threads to
    ''' DLT.ActiveThreads.
    ''' </summary>
    Public Function CancelAllThreads() As Boolean
        If DLT IsNot Nothing Then
            Return DLT.KillAllActiveThreads()
        End If

        Return True
    End Function

    Public Function getSQLServerVersion(Optional DoAsync As Boolean = False) As DataTable
        If DoAsync Then
            Return getSQLServerVersionASync()
        Else
            Return getSQLServerVersionSync()
        End If

    End Function

    Private Sub getSQLServerVersionThread()

        ' The worker passes its own index, so getSQLServerVersionSync neither resets the cancel
        ' flag nor builds rows for the other servers.
        Dim index = _DequeueRequest()
        DTArray(index) = getSQLServerVersionSync(index)
        Console.WriteLine("ThreadInfo: DTArray(" & index.ToString & ") ready")

    End Sub

    Private dtConnectionStatus As DataTable = Nothing

    ''' <summary>
    ''' Builds one status row per server on parallel threads and returns dtConnectionStatus, which
    ''' initServerStatusDataTable replaces on every call.
    ''' </summary>
    Public Function ValidateConnectionStatus() As DataTable

        'reset cancel request
        _RequestCancel = False

        Try

            initServerStatusDataTable()

            _InitNewQueue()
            Dim MyThreads(_SQLLibCollection.Count - 1) As Thread

            For I = 0 To _SQLLibCollection.Count - 1
                If Not _RequestCancel Then
                    WriteDebug("[ValidateConnectionStatus]: Starting Thread #" & I & " For " & _SQLLibCollection(I).Settings.Server_Address & "." & _SQLLibCollection(I).Settings.Database, DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                    MyThreads(I) = New Thread(AddressOf ValidateConnectionStatusThread)
                    MyThreads(I).Name = "ValidateConnectionStatusThread." & I
                    ' Unlike the other launchers, this waits up to 5000 ms on thread
                    ' I-MaximumThreads before starting thread I.
                    If I > MaximumThreads Then
                        MyThreads(I - MaximumThreads).Join(5000)
                    End If
                    MyThreads(I).Start()

                Else
                    WriteDebug("RequestCancel: Skipping ValidateConnectionStatus(" & I.ToString & ")", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                End If
            Next

            DLT.ActiveThreads = MyThreads

            ' When a cancel came in during the launch, the method returns without waiting, and
            ' threads still running may go on adding rows to the returned table.
            If Not _RequestCancel Then
                'wait forever.. whether it connects or not
                _WaitForAllThreads(MyThreads)
            Else
                'cancel requested, lets get out without forcing fully connected
                WriteDebug("Canelling threads, termination requested", DLLogger.LogSeverity_Enum.LogSeverity_Information)
            End If

            For I = 0 To MyThreads.Count - 1
                MyThreads(I) = Nothing
            Next
        Catch ex As Exception
            ReportError(ex, "Multiplier.ValidateConnectionStatus")
        End Try

        Return dtConnectionStatus

    End Function

    Private Sub initConnectionStatusAndVersion()
        dtConnectionStatusAndVersion = New DataTable
        With dtConnectionStatusAndVersion.Columns
            .Add("ServerName", Type.GetType("System.String"))
            .Add("StatusEnum", Type.GetType("System.Int32"))
            .Add("Status", Type.GetType("System.String"))
            .Add("VersionEnum", Type.GetType("System.String"))
            .Add("VersionString", Type.GetType("System.String"))
        End With
    End Sub


    Private Sub initServerStatusDataTable()
        dtConnectionStatus = New DataTable
        With dtConnectionStatus.Columns
            .Add("ServerName", Type.GetType("System.String"))
            .Add("StatusEnum", Type.GetType("System.Int32"))
            .Add("Status", Type.GetType("System.String"))
        End With
    End Sub


    Private Sub ValidateConnectionStatusThread()

        Dim index As Integer = _DequeueRequest()
        Dim dr As DataRow
        ' DataTable is not safe for concurrent writes, so both NewRow and Rows.Add happen under a
        ' lock on the shared table; filling the row's fields needs no lock.
        SyncLock dtConnectionStatus
            dr = dtConnectionStatus.NewRow
        End SyncLock

        With _SQLLibCollection(index)

            ' This changes the shared Settings, so the 10-second ConnectionTimeout stays in place
            ' after this check.
            .Settings.ConnectionTimeout = 10
            dr("ServerName") = .Settings.Server_Address
            dr("StatusEnum") = .ValidateConnectionStatusAsync()
            dr("Status") = .LastConnectionStatusString

        End With
        SyncLock dtConnectionStatus
            dtConnectionStatus.Rows.Add(dr)
        End SyncLock

        Console.WriteLine("ThreadInfo: DTArray(" & index.ToString & ") ready")

    End Sub

    Private dtConnectionStatusAndVersion As DataTable = Nothing


    ''' <summary>
    ''' Blocks the calling thread until every status thread finishes, then raises
    ''' ServerConnectionStatusAndVersionReady on that thread. This launcher has no MaximumThreads
    ''' wait and no cancel check.
    ''' </summary>
    Public Sub GetConnectionStatusAndVersion_EventBased()

        If Not IsRunning_GetConnectionStatusAndVersion_EventBased Then
            IsRunning_GetConnectionStatusAndVersion_EventBased = True
            initConnectionStatusAndVersion()

            _InitNewQueue()
            Dim MyThreads(_SQLLibCollection.Count - 1) As Thread
            For I = 0 To _SQLLibCollection.Count - 1
                MyThreads(I) = New Thread(AddressOf ConnectionStatusAndVersionThread)
                MyThreads(I).Name = "ConnectionStatusAndVersionThread." & I
                MyThreads(I).Start()
            Next
            _WaitForAllThreads(MyThreads)
            RaiseEvent ServerConnectionStatusAndVersionReady(dtConnectionStatusAndVersion)
            IsRunning_GetConnectionStatusAndVersion_EventBased = False
        End If
    End Sub

    ''' <summary>
    ''' One row per server: its connection status and, when it is online, its version.
    ''' </summary>
    Private Sub ConnectionStatusAndVersionThread()
        Dim index As Integer = _DequeueRequest()
        Dim dr As DataRow
        SyncLock dtConnectionStatusAndVersion
            dr = dtConnectionStatusAndVersion.NewRow
        End SyncLock
        With _SQLLibCollection(index)
            dr("ServerName") = .Settings.Server_Address
            ' Uses the synchronous ValidateConnectionStatus, unlike
            ' ValidateConnectionStatusThread, so CurrentConnectionStatus is already set when it is
            ' tested below.
            dr("StatusEnum") = .ValidateConnectionStatus()
            dr("Status") = .LastConnectionStatusString
            ' For servers that are not online, VersionEnum and VersionString stay DBNull.
            If .CurrentConnectionStatus = SqlLib.Connection_Status_Enum.Connection_Status_Online Then
                dr("VersionEnum") = .SQLServerVersion
                dr("VersionString") = .SQLServerVersionString
            End If
        End With
        SyncLock dtConnectionStatusAndVersion
            dtConnectionStatusAndVersion.Rows.Add(dr)
        End SyncLock
    End Sub


    Public Function GetMemoryInfo() As DataTable

        'reset cancel request
        _RequestCancel = False
        _InitDTArray()
        Dim dtMemoryInfo As New DataTable

        _InitNewQueue()
        Dim MyThreads(_SQLLibCollection.Count - 1) As Thread
        For I = 0 To _SQLLibCollection.Count - 1
            If Not _RequestCancel Then
                MyThreads(I) = New Thread(AddressOf _GetMemoryInfoThread)
                MyThreads(I).Start()
                ' The same throttle as getSQLServerVersionASync: past MaximumThreads, each launch
                ' waits up to 5000 ms on the thread MaximumThreads places earlier.
                If I > MaximumThreads Then
                    MyThreads(I - MaximumThreads).Join(5000)
                End If

                ' The 50 ms pause per launch adds up, so with 100 servers the launch loop alone
                ' takes at least five seconds.
                Thread.Sleep(50)
                WriteDebug("[GetMemoryInfo]: Starting Thread #" & I, DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            Else
                WriteDebug("GetMemoryInfo: Skipping OpenDataTable(" & I.ToString & ")", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            End If
        Next
        Thread.Sleep(50)
        _WaitForAllThreads(MyThreads)

        For I = 0 To MyThreads.Count - 1
            MyThreads(I) = Nothing
        Next

        'Server Side code
        With _SQLLibCollection
            For I = 0 To .Count - 1
                If DTArray(I) IsNot Nothing Then
                    'Add ColumnName=ServerName to the datatable
                    Dim dc As DataColumn = AddDataColumnIfNotExists(DTArray(I), "ServerName", Type.GetType("System.String"))
                    dc.AllowDBNull = True
                    dc.DefaultValue = _SQLLibCollection(I).Settings.Server_Address
                    DTArray(I).Columns("ServerName").SetOrdinal(0)
                    'add ServerName value to each row
                    For L = 0 To DTArray(I).Rows.Count - 1
                        DTArray(I).Rows(L)("ServerName") = SQLLibCollection(I).Settings.Server_Address
                    Next
                    ' Each slot is merged with AddWithKey, and the slot is released straight
                    ' after.
                    dtMemoryInfo.Merge(DTArray(I), True, MissingSchemaAction.AddWithKey)
                    DTArray(I) = Nothing
                End If
            Next
        End With

        Return dtMemoryInfo

    End Function

    Public Function GetAllDatabasesProperties(Optional ByVal excludeSystemDatabases As Boolean = True) As DataTable

        'reset cancel request
        _RequestCancel = False
        ' Stored in the shared field because _GetDatabasePropertiesThread takes no arguments.
        _excludeSystemDatabases = excludeSystemDatabases

        _InitDTArray()
        Dim dtAllDatabasesProperties As New DataTable

        _InitNewQueue()
        Dim MyThreads(_SQLLibCollection.Count - 1) As Thread
        With _SQLLibCollection
            For I = 0 To .Count - 1
                If Not _RequestCancel Then
                    MyThreads(I) = New Thread(AddressOf _GetDatabasePropertiesThread)
                    MyThreads(I).Start()
                    Thread.Sleep(50)
                    WriteDebug("[GetAllDatabasesProperties]: Starting Thread #" & I, DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                    If I > MaximumThreads Then
                        MyThreads(I - MaximumThreads).Join(5000)
                    End If
                Else
                    WriteDebug("RequestCancel: Skipping GetAllDatabasesProperties(" & I.ToString & ")", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                End If
            Next
            Thread.Sleep(50)
            _WaitForAllThreads(MyThreads)

            For I = 0 To MyThreads.Count - 1
                MyThreads(I) = Nothing
            Next

            'Server Side code
            For I = 0 To .Count - 1
                If DTArray(I) IsNot Nothing Then
                    'Add ColumnName=ServerName to the datatable
                    Dim dc As DataColumn = AddDataColumnIfNotExists(DTArray(I), "ServerName", Type.GetType("System.String"))
                    dc.AllowDBNull = True
                    dc.DefaultValue = _SQLLibCollection(I).Settings.Server_Address
                    For L = 0 To DTArray(I).Rows.Count - 1
                        DTArray(I).Rows(L)("ServerName") = SQLLibCollection(I).Settings.Server_Address
                    Next
                    dtAllDatabasesProperties.Merge(DTArray(I), True, MissingSchemaAction.AddWithKey)
                    DTArray(I) = Nothing
                End If
            Next
        End With

        Return dtAllDatabasesProperties

    End Function
End Class
