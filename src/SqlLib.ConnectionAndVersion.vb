' Opens database connections for several server types, runs single statements over OLE DB or ODBC,
' and reads the server's version, service pack, architecture and edition into cached fields.
' OpenConnection chooses SqlConnection, OdbcConnection or OleDbConnection by Settings.Server_Type
' and stores each opened connection in one of the _async_cache fields. OpenConnectionAsync clears
' those fields, runs OpenConnection on a worker thread, and then reads its result back from them.
' GetSQLServerVersion runs once per SqlLib instance, while _SQLServerVersion is still NotChecked,
' and fills the version fields that the convert helpers turn back into text.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports System.Threading

Partial Public Class SqlLib

#Region "PrivateMethods"
    ''' <summary>
    ''' Updates the status and raises ConnectionStatusChanged only when the value differs, so
    ''' setting the same status twice raises one event. The text field is written before the event,
    ''' so handlers that read it see the new text.
    ''' </summary>
    Private Sub _setConnectionStatus(cs As Connection_Status_Enum)
        If Not _CurrentConnectionStatus = cs Then
            'connection status has changed                
            _CurrentConnectionStatus = cs
            Select Case cs
                Case Connection_Status_Enum.Connection_Status_Online
                    _LastConnectionStatusString = "Online"
                Case Connection_Status_Enum.Connection_Status_Offline
                    _LastConnectionStatusString = "Offline"
                Case Connection_Status_Enum.Connection_Status_Unknown
                    _LastConnectionStatusString = "Unknown Error"
                Case Connection_Status_Enum.Connection_Status_Timeout
                    _LastConnectionStatusString = "Timeout Expired"
                Case Connection_Status_Enum.Connection_Status_AuthenticationFailed_MachineNotTrusted
                    _LastConnectionStatusString = "Client machine not trusted by server"
                ' The three authentication cases and any value not listed leave
                ' _LastConnectionStatusString holding its previous text, although the status and
                ' the event still change.
                Case Connection_Status_Enum.Connection_Status_AuthenticationFailed_InvalidUsernamePassword
                Case Connection_Status_Enum.Connection_Status_AuthenticationFailed_TrustedLoginFailed
                Case Connection_Status_Enum.Connection_Status_AuthenticationFailed_MixedModeDisabled
            End Select
            RaiseEvent ConnectionStatusChanged(cs)
        End If
    End Sub

    ''' <summary>
    ''' Builds a configuration key from the prefix and the server type, then returns the value
    ''' Config holds under that key. For example, prefix "sql_GetVersion" on a MySQL server gives
    ''' the key "sql_GetVersion_MySQL". Both SQL Server types share the "_SQLServer" suffix, and an
    ''' unrecognised type uses the bare prefix.
    ''' </summary>
    Private Function GetSQLStatementByType(stPrefix As String) As String
        Dim sql As String = ""
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
            sql = stPrefix & "_SQLServer"
        ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
            sql = stPrefix & "_MySQL"
        ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
            sql = stPrefix & "_PostgreSQL"
        ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
            sql = stPrefix & "_Oracle"
        ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
            sql = stPrefix & "_Firebird"
        Else
            sql = stPrefix
        End If

        Return Config(sql)
    End Function

    ''' <summary>
    ''' Called on each progress notification from SqlBulkCopy. A pending cancel request is
    ''' acknowledged and cleared here, so one request raises CancelRequestAccepted once, and the
    ''' copy is aborted; ExportMemoryDataTableToServer then returns the rows copied so far.
    ''' </summary>
    Private Sub OnSqlRowsCopied(ByVal sender As Object, ByVal args As SqlRowsCopiedEventArgs)
        ' Progress is reported against _BulkCopyTotalRows, so a handler can compute a fraction of
        ' the whole table.
        RaiseEvent BulkCopyProgressChanged(_TableName, args.RowsCopied, _BulkCopyTotalRows)
        WriteToLog(_TableName & " - " & args.RowsCopied.ToString & " Row/s Copied", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "")

        If CancelRequested = True Then
            WriteDebug("Cancel Request Accepted - ExportMemoryDataTableToServer", DLLogger.LogSeverity_Enum.LogSeverity_Warning, "ExportMemoryDataTableToServer")
            ' The flag is cleared before the event is raised. A handler that sets CancelRequested
            ' again therefore makes a new request, which is handled at the next progress
            ' notification.
            CancelRequested = False
            RaiseEvent CancelRequestAccepted("BulkCopyProgressChanged", "Export has been cancelled after " & args.RowsCopied.ToString & " Row/s")
            ' Keeps the copied count from this notification, because the copy stops right after it
            ' and the export reports this number.
            _BulkCopyRowsCopied = args.RowsCopied
            args.Abort = True
        End If
    End Sub

    ''' <summary>
    ''' Opens its own OLE DB connection for each call and returns column 0 of the last row read,
    ''' since each Read overwrites retVal. A database null comes back as DBNull.Value, which is not
    ''' Nothing, so it is returned as is.
    ''' </summary>
    Private Function ExecuteCommand_GetSingleResult_OleDb(SQLText As String) As Object
        Dim retVal As Object = Nothing
        Dim OLEDBCon As OleDbConnection = Nothing
        Try
            OLEDBCon = New OleDbConnection(ConnectionString)
            OLEDBCon.Open()

            Dim SQLCmd As OleDbCommand
            SQLCmd = New OleDbCommand(SQLText, OLEDBCon)
            SQLCmd.CommandTimeout = Settings.QueryTimeout
            Dim DR As OleDbDataReader = SQLCmd.ExecuteReader()
            Do While DR.Read()
                retVal = DR.Item(0)
            Loop
            ' With no rows, the reader's RecordsAffected is returned instead. This is a row count
            ' for INSERT, UPDATE or DELETE, and -1 for a plain SELECT under ADO.NET.
            If (retVal Is Nothing) Then retVal = DR.RecordsAffected  'let's return number of records affected instead of null                
            DR.Close()
            OLEDBCon.Close()

        Catch ex As Exception
            ' Errors are logged and not rethrown. The caller gets Nothing, or any value read
            ' before the failure.
            WriteToLog(ex.Message, DLLogger.LogSeverity_Enum.LogSeverity_Error, "")
        Finally
            If OLEDBCon IsNot Nothing Then OLEDBCon.Close()
            OLEDBCon = Nothing
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Same flow as the OLE DB variant over ODBC: the last row's first column is returned, else
    ''' RecordsAffected, and errors are logged and swallowed.
    ''' </summary>
    Private Function ExecuteCommand_GetSingleResult_odbc(SQLText As String) As Object
        Dim retVal As Object = Nothing
        Dim odbcCon As OdbcConnection = Nothing
        Try
            odbcCon = New OdbcConnection(ConnectionString)
            odbcCon.Open()

            Dim SQLCmd As OdbcCommand
            SQLCmd = New OdbcCommand(SQLText, odbcCon)
            SQLCmd.CommandTimeout = Settings.QueryTimeout
            Dim DR As OdbcDataReader = SQLCmd.ExecuteReader()
            Do While DR.Read()
                retVal = DR.Item(0)
            Loop
            If (retVal Is Nothing) Then retVal = DR.RecordsAffected  'let's return number of records affected instead of null                
            DR.Close()
            odbcCon.Close()

        Catch ex As Exception
            WriteToLog(ex.Message, DLLogger.LogSeverity_Enum.LogSeverity_Error, "")
        Finally
            If odbcCon IsNot Nothing Then odbcCon.Close()
            odbcCon = Nothing
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Runs the statement through ExecuteReader without reading any rows. Closing the connection
    ''' disposes the open reader.
    ''' </summary>
    Private Function ExecuteCommand_OleDb(SQLText As String) As Boolean
        Dim RetVal As Boolean = False
        Dim OLEDBCon As OleDbConnection = Nothing
        Try
            OLEDBCon = New OleDbConnection(ConnectionString)
            OLEDBCon.Open()

            Dim SQLCmd As OleDbCommand
            SQLCmd = New OleDbCommand(SQLText, OLEDBCon)
            SQLCmd.CommandTimeout = Settings.QueryTimeout
            SQLCmd.ExecuteReader()

            OLEDBCon.Close()
            RetVal = True
        Catch ex As Exception
            WriteToLog(ex.Message, DLLogger.LogSeverity_Enum.LogSeverity_Error, "")
            RetVal = False
            ' After logging, the exception is rethrown, so the caller never gets False from this
            ' path. The Finally block still closes the connection before the exception leaves the
            ' method.
            Throw

        Finally
            If OLEDBCon IsNot Nothing Then OLEDBCon.Close()
            OLEDBCon = Nothing
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Unlike the OLE DB variant, a failure here is logged and reported only as False; no exception
    ''' reaches the caller.
    ''' </summary>
    Private Function ExecuteCommand_odbc(SQLText As String) As Boolean
        Dim RetVal As Boolean = False
        Dim odbcCon As OdbcConnection = Nothing
        Try
            odbcCon = New OdbcConnection(ConnectionString)
            odbcCon.Open()

            Dim SQLCmd As OdbcCommand
            SQLCmd = New OdbcCommand(SQLText, odbcCon)
            SQLCmd.CommandTimeout = Settings.QueryTimeout
            SQLCmd.ExecuteReader()

            odbcCon.Close()
            RetVal = True
        Catch ex As Exception
            WriteToLog(ex.Message, DLLogger.LogSeverity_Enum.LogSeverity_Error, "")
            RetVal = False

        Finally
            If odbcCon IsNot Nothing Then odbcCon.Close()
            odbcCon = Nothing
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns an open connection as Object: SqlConnection for both SQL Server types,
    ''' OleDbConnection for Oracle, OdbcConnection for MySQL, PostgreSQL and Firebird. An unknown
    ''' type returns Nothing.
    ''' </summary>
    Private Function OpenConnection(Optional hardEnforceConnectionTimeout As Boolean = True) As Object
        Dim sw As New Stopwatch()
        sw.Start()                'start op stopwatch, once we use all the time alloted to connection, we'll stop the connection attempt
        Dim connectionTimeout As Integer = Settings.ConnectionTimeout
        ' With the hard limit off, the 30-second cutoff replaces Settings.ConnectionTimeout for
        ' the check below.
        If hardEnforceConnectionTimeout = False Then
            connectionTimeout = 30
        End If

        Dim retVal As Object = Nothing
        Try
            ' Every branch ends in Exit Do, and a failing Open throws into the Catch, so the body
            ' runs at most once. The loop is never a retry. If the timeout is 0 or less, the body
            ' is skipped and the check below returns Nothing.
            Do While sw.ElapsedMilliseconds < connectionTimeout * 1000
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                    'SQL Server
                    Dim sqlCon As New SqlConnection(ConnectionString)
                    ' The connection is registered in the cache before Open, so a connection whose
                    ' Open throws is still added there.
                    If _CacheConnections = True Then CacheAddSqlConnection(sqlCon)

                    sqlCon.Open()
                    ' Publishing the connection in this field is how OpenConnectionAsync receives
                    ' the result when this method runs on its worker thread. That caller discards
                    ' the return value.
                    _async_cache_sqlconn = sqlCon

                    sw.Stop()
                    _ConnectionOpenTime = sw.Elapsed

                    retVal = sqlCon
                    Exit Do

                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                    'MySQL
                    Dim odbcCon As New OdbcConnection(ConnectionString)
                    odbcCon.Open()
                    _async_cache_odbcConn = odbcCon

                    sw.Stop()
                    _ConnectionOpenTime = sw.Elapsed

                    retVal = odbcCon
                    Exit Do

                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                    'PostgreSQL
                    Dim odbcCon As New OdbcConnection(ConnectionString)
                    odbcCon.Open()
                    _async_cache_odbcConn = odbcCon

                    sw.Stop()
                    _ConnectionOpenTime = sw.Elapsed

                    retVal = odbcCon
                    Exit Do

                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                    'Oracle
                    Dim oleDbCon As New OleDbConnection(ConnectionString)
                    oleDbCon.Open()
                    _async_cache_oledbConn = oleDbCon

                    sw.Stop()
                    _ConnectionOpenTime = sw.Elapsed

                    retVal = oleDbCon
                    Exit Do

                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                    'Firebird SQL
                    Dim odbcCon As New OdbcConnection(ConnectionString)
                    odbcCon.Open()
                    _async_cache_odbcConn = odbcCon

                    sw.Stop()
                    _ConnectionOpenTime = sw.Elapsed

                    retVal = odbcCon
                    Exit Do

                Else
                    retVal = Nothing
                    Exit Do
                End If

            Loop

            sw.Stop()
            ' A connection that opened but took at least the limit is closed and reported as
            ' Nothing. For example, with ConnectionTimeout 15 an open taking 15.2 s is discarded,
            ' though the cache field still references it.
            If sw.ElapsedMilliseconds >= connectionTimeout * 1000 Then
                WriteToLog("OpenConnection aborted due to hard timeout limitation (overriding ado.net)", DLLogger.LogSeverity_Enum.LogSeverity_Warning, "")
                ' retVal is typed Object, so Close is late bound on whichever connection class was
                ' created.
                If retVal IsNot Nothing Then retVal.Close()
                retVal = Nothing
            End If
        Catch ex As Exception
            ' ReportError receives the server address as context. Every failure, including a login
            ' failure, returns Nothing rather than throwing.
            ReportError(ex, "OpenConnection to " & Settings.Server_Address, DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            retVal = Nothing
            ' The match is on lowercase message text, so any provider whose error contains "login
            ' failed" in any casing raises PermissionWarning.
            If ex.Message.ToLower.Contains("login failed") Then
                RaiseEvent PermissionWarning()
            End If
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Blocks the caller but keeps a Windows Forms UI responsive while OpenConnection runs on a
    ''' named background thread. The result is taken from the _async_cache fields that
    ''' OpenConnection writes, not from its return value.
    ''' </summary>
    Private Function OpenConnectionAsync() As Object
        Dim retVal As Object
        Dim sw As New Stopwatch()
        Try
            'To await an async method, you normally need to return a Task object. But, since this function is NOT async (e.g there's no "Async, Await" keywords) we have to do something different

            'In this case, we'll make the function behave "async" by doing the following magic:

            'Set the private async cache connection vars to Nothing;
            _async_cache_sqlconn = Nothing
            ' All three fields are cleared, so a value left by an earlier call cannot be mistaken
            ' for this call's result.
            _async_cache_odbcConn = Nothing
            _async_cache_oledbConn = Nothing

            'Create (but don't start) a new thread (this can only be of the type "ThreadStart", so it cannot directly accept our OpenConnection function taking parameters)
            Dim t As Threading.Thread = New Threading.Thread(Sub() OpenConnection(True))


            'Start the thread
            t.Name = "OpenConnectionThread"
            ' The thread is started before the stopwatch, so the wait below is measured from just
            ' after the start.
            t.Start()
            sw.Start()
            ' Polls every 20 ms while pumping window messages, until the thread stops or
            ' ConnectionTimeout seconds pass. For example, a 15-second timeout allows about 750
            ' polls. On timeout the thread is left running and is not aborted.
            Do While (t.ThreadState <> Threading.ThreadState.Stopped) And sw.ElapsedMilliseconds < Settings.ConnectionTimeout * 1000
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(20)
            Loop

            ' Dropping the reference does not stop the thread. A late open can still write a cache
            ' field after this method has returned.
            t = Nothing 'clear the thread vars

            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                ' The fields were set to Nothing before the thread started, so Nothing here means
                ' the open failed, timed out or had not finished, and a connection from an earlier
                ' completed call is not picked up.
                retVal = _async_cache_sqlconn
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                ' Oracle is opened over OLE DB. MySQL, PostgreSQL and Firebird share the ODBC
                ' field, so the else branch covers those three.
                retVal = _async_cache_oledbConn
            Else
                retVal = _async_cache_odbcConn
            End If
        Catch ex As Exception
            ReportError(ex, "OpenConnectionAsync", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            retVal = Nothing
        End Try

        Return retVal

    End Function

#End Region
    ''' <summary>
    ''' Collects column 0 of every row, in row order. A Nothing table gives an empty list rather
    ''' than Nothing. Each cell is converted to String implicitly by Add.
    ''' </summary>
    Private Function DataTableToListOfString(DT As System.Data.DataTable) As List(Of String)
        Dim res As New List(Of String)
        If DT IsNot Nothing Then
            For i As Integer = 0 To DT.Rows.Count - 1
                res.Add(DT.Rows(i)(0))
            Next
        End If
        Return res
    End Function


    Private Function getSQLServerVersionWMI() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs only while _SQLServerVersion is NotChecked. Once any branch sets a version value, later
    ''' calls return at once without querying the server. Any exception inside is reported through
    ''' ReportError and not rethrown.
    ''' </summary>
    Private Sub GetSQLServerVersion(Optional overrideQueryTimeout As Integer = -1)
        Try

            If _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_NotChecked Then
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                    'get version info
                    Dim versionSql As String
                    Try
                        ' If reading the configured statement fails, the error is logged as a
                        ' warning, Config is reloaded and the read is tried once more. A second
                        ' failure falls to the outer Catch.
                        versionSql = Config.sql_GetVersion_SQLServer
                    Catch ex As Exception
                        ReportError(ex, "GetSQLServerVersion", DLLogger.LogSeverity_Enum.LogSeverity_Warning, False, Nothing)
                        Config.Reload()
                        versionSql = Config.sql_GetVersion_SQLServer
                    End Try

                    Dim newQueryTimeout As Integer = Settings.QueryTimeout

                    ' Only a positive override replaces Settings.QueryTimeout. The default of -1,
                    ' or 0, keeps the setting.
                    If overrideQueryTimeout > 0 Then
                        newQueryTimeout = overrideQueryTimeout

                    End If

                    ' Uses the async reader, so the UI stays responsive while the query runs.
                    Dim dt As DataTable = OpenDataTableAsync(versionSql, "", newQueryTimeout, False)
                    Dim versionText As String = ""
                    Dim dotPosition As Integer = 0

                    If dt Is Nothing Then
                        WriteToLog("Could not get version back from server " & Settings.Server_Address, DLLogger.LogSeverity_Enum.LogSeverity_Warning, "")
                        ' Setting Unknown rather than leaving NotChecked means an unreachable
                        ' server is not asked again on later calls.
                        _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_Unknown
                        _SQLServerVersionString = convertVersionInfoEnumToString()
                        Return
                    End If

                    ' The row must have SQLVersion, SQLServicePack and SQLEdition columns. An
                    ' empty table makes Rows(0) throw, which ends in the outer Catch with the
                    ' version still NotChecked.
                    Dim rowVersionInfo As System.Data.DataRow = dt.Rows(0)
                    _SQLServerVersionString = ""
                    _SQLServerRawVersion = rowVersionInfo.Item("SQLVersion")

                    versionText = rowVersionInfo.Item("SQLVersion")
                    ' The text before the first dot is the major version. For "15.0.2000.5", InStr
                    ' returns 3 and Left(…, 2) gives "15". With no dot, InStr returns 0 and Left
                    ' with length -1 throws.
                    dotPosition = InStr(versionText, ".")
                    versionText = Left(versionText, dotPosition - 1)
                    ' Both 2008 and 2008 R2 report major version 10, so the raw text decides.
                    ' "10.50.1600.1" starts with "10.5" and becomes "10.5", while "10.0.1600.22"
                    ' stays "10".
                    If versionText = "10" AndAlso _SQLServerRawVersion.StartsWith("10.5", StringComparison.Ordinal) Then versionText = "10.5"
                    Select Case versionText
                        Case "6"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_6_5
                        Case "7"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_7
                        Case "8"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2000
                        Case "9"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2005
                        Case "10"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2008
                        Case "10.5"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2008_R2
                        Case "11"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2012
                        Case "12"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2014
                        Case "13"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2016
                        Case "14"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2017
                        Case "15"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2019
                        Case "16"
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_2021
                        Case Else
                            _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_Unknown
                    End Select

                    ' The service pack text must match exactly, for example "SP2". Any other
                    ' value, including a missing one, becomes ServicePack_Unknown.
                    Select Case rowVersionInfo("SQLServicePack")
                        Case "RTM"
                            _SQLServerServicePack = SQLServerServicePack_Enum.ServicePack_RTM
                        Case "SP1"
                            _SQLServerServicePack = SQLServerServicePack_Enum.ServicePack_SP1
                        Case "SP2"
                            _SQLServerServicePack = SQLServerServicePack_Enum.ServicePack_SP2
                        Case "SP3"
                            _SQLServerServicePack = SQLServerServicePack_Enum.ServicePack_SP3
                        Case "SP4"
                            _SQLServerServicePack = SQLServerServicePack_Enum.ServicePack_SP4
                        Case "SP5"
                            _SQLServerServicePack = SQLServerServicePack_Enum.ServicePack_SP5
                        Case Else
                            _SQLServerServicePack = SQLServerServicePack_Enum.ServicePack_Unknown
                    End Select

                    'figure out the architecture
                    Dim editionText As String = rowVersionInfo("SQLEdition")
                    ' Only the exact substring "64-bit" marks 64-bit. Any other edition text is
                    ' recorded as 32-bit.
                    If editionText.Contains("64-bit") Then
                        _SQLServerArchitecture = SQLServerArchitecture_Enum.Architecture_64Bit
                    Else
                        _SQLServerArchitecture = SQLServerArchitecture_Enum.Architecture_32Bit
                    End If

                    'figure out edition
                    If editionText.Contains("Standard") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Standard
                    ElseIf editionText.Contains("Enterprise") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Enterprise
                    ElseIf editionText.Contains("Beta") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Beta
                    ElseIf editionText.Contains("MSDE") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_MSDE
                    ElseIf editionText.Contains("Personal") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Personal
                    ElseIf editionText.Contains("Workgroup") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_WorkGroup
                    ElseIf editionText.Contains("Express") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Express
                    ElseIf editionText.Contains("Web") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Web
                    ElseIf editionText.Contains("Developer") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Developer
                    ElseIf editionText.Contains("Azure") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Azure
                    Else
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Unknown
                    End If
                    rowVersionInfo = Nothing


                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                    'mysql version info
                    Dim versionSql As String = Config.sql_GetVersion_MySQL
                    ' Unlike the SQL Server branch, a Nothing table is not checked here. Indexing
                    ' it throws, and the error lands in the outer Catch with the version still
                    ' NotChecked.
                    Dim dt As DataTable = OpenDataTable(versionSql, "", -1, False, Nothing, False)
                    Dim versionText As String = ""

                    versionText = dt.Rows(0)("@@VERSION")
                    'sample mysql versions
                    '3.23.faq
                    '4.0.6-nt-max-log
                    '5.0.13-community-nt-max
                    '5.1
                    '6.0
                    '7.0?

                    If Microsoft.VisualBasic.Left(versionText, 1) = "3" Then
                        _SQLServerVersion = SQLServerVersion_Enum.Version_MYSQL_3
                    ElseIf Microsoft.VisualBasic.Left(versionText, 1) = "4" Then
                        _SQLServerVersion = SQLServerVersion_Enum.Version_MYSQL_4
                    ElseIf Microsoft.VisualBasic.Left(versionText, 3) = "5.0" Then
                        _SQLServerVersion = SQLServerVersion_Enum.Version_MYSQL_5
                    ElseIf Microsoft.VisualBasic.Left(versionText, 3) = "5.1" Then
                        _SQLServerVersion = SQLServerVersion_Enum.Version_MYSQL_5_1
                    ElseIf Microsoft.VisualBasic.Left(versionText, 1) = "6" Then
                        _SQLServerVersion = SQLServerVersion_Enum.Version_MYSQL_6
                    ElseIf Microsoft.VisualBasic.Left(versionText, 1) = "7" Then
                        _SQLServerVersion = SQLServerVersion_Enum.Version_MYSQL_7
                    Else
                        _SQLServerVersion = SQLServerVersion_Enum.Version_MYSQL_Unknown
                    End If

                    'figure out edition
                    If versionText.Contains("community") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Community
                    ElseIf versionText.Contains("enterprise") Then
                        _SQLServerEdition = SQLServerEdition_Enum.Edition_Enterprise
                    End If

                    ' For MySQL this raw text is overwritten by the enum text at the end of the
                    ' method, because the final step skips only Oracle.
                    _SQLServerVersionString = versionText


                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                    ' postgresql version info; OpenDataTable has no Firebird branch, so Firebird
                    ' gets no table and ends as Version_Firebird_Unknown below.
                    Dim versionSql As String = Config.sql_GetVersion_PostgreSQL
                    Dim dt As DataTable = OpenDataTable(versionSql, "", -1, False, Nothing, False)
                    Dim versionText As String = ""
                    If dt Is Nothing = False Then
                        versionText = dt.Rows(0)("version")
                        'sample postgresql versions
                        '7.3.1on i686-pc-linux-gnu, compiled by GCC 2.96 20000731(RedHat Linux 7.1-7)

                        If versionText.Contains("PostgreSQL 10") Then
                            _SQLServerVersion = SQLServerVersion_Enum.Version_PostgreSQL_10
                        ElseIf versionText.Contains("PostgreSQL 9") Then
                            _SQLServerVersion = SQLServerVersion_Enum.Version_PostgreSQL_9
                        ElseIf versionText.Contains("PostgreSQL 8") Then
                            _SQLServerVersion = SQLServerVersion_Enum.Version_PostgreSQL_8
                        ElseIf versionText.Contains("PostgreSQL 7") Then
                            _SQLServerVersion = SQLServerVersion_Enum.Version_PostgreSQL_7
                        Else
                            _SQLServerVersion = SQLServerVersion_Enum.Version_PostgreSQL_Unknown
                        End If

                    Else
                        'empty dt
                        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                            _SQLServerVersion = SQLServerVersion_Enum.Version_Firebird_Unknown
                        Else
                            _SQLServerVersion = SQLServerVersion_Enum.Version_PostgreSQL_Unknown
                        End If

                    End If

                    'no edition on postgresql
                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                    ' Only the first row's first column is read, and only text containing
                    ' "Release" is parsed.
                    Dim versionSql As String = Config.sql_GetVersion_Oracle
                    Dim dt As DataTable = OpenDataTable(versionSql, "", -1, False, Nothing, False)
                    Dim versionText As String = ""
                    If dt Is Nothing = False Then
                        versionText = dt.Rows(0)(0)
                        'sample oracle versions (no functional sql via pgm)
                        'Oracle Database 11g Enterprise Edition Release 11.1.0.6.0 - Production 
                        'PL/SQL Release 11.1.0.6.0 - Production 
                        'CORE    11.1.0.6.0      Production 
                        'TNS for IBM/AIX RISC System/6000: Version 11.1.0.6.0 - Production 
                        'NLSRTL Version 11.1.0.6.0 - Production 
                        If versionText.Contains("Release") Then
                            'it's got the version info
                            If versionText.Contains(" 8.") Then
                                _SQLServerVersion = SQLServerVersion_Enum.Version_Oracle_8g
                            ElseIf versionText.Contains(" 9.") Then
                                _SQLServerVersion = SQLServerVersion_Enum.Version_Oracle_9g
                            ElseIf versionText.Contains(" 10.") Then
                                _SQLServerVersion = SQLServerVersion_Enum.Version_Oracle_10g
                            ElseIf versionText.Contains(" 11.") Then
                                _SQLServerVersion = SQLServerVersion_Enum.Version_Oracle_11g
                            Else
                                _SQLServerVersion = SQLServerVersion_Enum.Version_Oracle_Unknown
                            End If
                            _SQLServerVersionString = versionText
                        End If
                    End If


                End If
                ' Oracle keeps the server's own text from above. Every other type gets the text
                ' built from the enum fields by convertVersionInfoEnumToString.
                If Not Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                    _SQLServerVersionString = convertVersionInfoEnumToString()
                End If
            End If
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" for any architecture value other than the two known ones, including before
    ''' GetSQLServerVersion has run.
    ''' </summary>
    Private Function convertEnumToArchitecture() As String
        Dim retVal As String = ""

        Select Case _SQLServerArchitecture
            Case SQLServerArchitecture_Enum.Architecture_32Bit : retVal = "32 Bit"
            Case SQLServerArchitecture_Enum.Architecture_64Bit : retVal = "64 Bit"
        End Select

        Return retVal
    End Function
    ''' <summary>
    ''' Maps the service pack back to the same labels that GetSQLServerVersion matched.
    ''' ServicePack_Unknown and any other value give "".
    ''' </summary>
    Private Function convertEnumToServicePack() As String
        Dim retVal As String = ""

        Select Case _SQLServerServicePack
            Case SQLServerServicePack_Enum.ServicePack_RTM : retVal = "RTM"
            Case SQLServerServicePack_Enum.ServicePack_SP1 : retVal = "SP1"
            Case SQLServerServicePack_Enum.ServicePack_SP2 : retVal = "SP2"
            Case SQLServerServicePack_Enum.ServicePack_SP3 : retVal = "SP3"
            Case SQLServerServicePack_Enum.ServicePack_SP4 : retVal = "SP4"
            Case SQLServerServicePack_Enum.ServicePack_SP5 : retVal = "SP5"

        End Select

        Return retVal
    End Function


End Class
