' Builds database connection strings from Settings for several server types, checks them by
' opening a short-lived connection, and opens data readers on them. ValidateConnectionStatus calls
' BuildConnectionString and opens a SqlClient, OleDb or ODBC connection chosen by Server_Type. It
' then records the outcome in _CurrentConnectionStatus, _LastConnectionStatusString and
' _LastException, with failure messages mapped to statuses by parseConnectionStatusErrorMessage.
' ValidateConnectionStatusAsync runs that check on a worker thread while pumping the Windows Forms
' message loop. BuildConnectionString reuses the stored _ConnectionString only while
' Settings.IsDirty is False and the last status was Online. OpenDataReader rebuilds the string
' when needed and hands back an open reader whose connection the caller must close.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml.XPath
Imports Microsoft.Win32

Partial Public Class SqlLib

    ''' <summary>
    ''' Opens a temporary connection in order to validate the connection status
    ''' </summary>
    Public Function ValidateConnectionStatus() As Connection_Status_Enum
        ' function name
        Dim methodName As String = "ValidateConnectionStatus"
        ' Times only the open-and-classify phase; the Finally block writes the elapsed span to the
        ' log at verbose severity.
        Dim swMonitoring As New Stopwatch()
        ' At most one of these three connections is created per run; the open, status and cleanup
        ' blocks below test them in the order SqlClient, OleDb, ODBC.
        Dim cnTemp As SqlConnection = Nothing
        Dim cnOLEDBTemp As OleDb.OleDbConnection = Nothing
        Dim cnODBCTemp As System.Data.Odbc.OdbcConnection = Nothing

        Try
            ' Status is set to Init before anything else, so a failed build or open does not leave
            ' an earlier result looking current.
            _setConnectionStatus(Connection_Status_Enum.Connection_Status_Init)


            ' The builder path is requested here, so the template username check does not apply.
            ' An empty result therefore mainly means a networked server type has no
            ' Server_Address, and it leads to MissingMandatoryValues instead of an open attempt.
            _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
            If _ConnectionString <> "" Then

                ' SQL Server and LocalDb use SqlClient; OLAP, Access and Oracle use OleDb; MySQL,
                ' PostgreSQL, NuoDB and Firebird use ODBC; any other server type falls back to
                ' SqlClient.
                If (Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb) Then
                    cnTemp = New SqlClient.SqlConnection(ConnectionString)
                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer_OLAP Then
                    cnOLEDBTemp = New OleDb.OleDbConnection(ConnectionString)
                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MSAccess Then
                    cnOLEDBTemp = New OleDb.OleDbConnection(ConnectionString)
                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                    cnOLEDBTemp = New OleDb.OleDbConnection(ConnectionString)
                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                    cnODBCTemp = New System.Data.Odbc.OdbcConnection(ConnectionString)
                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                    cnODBCTemp = New System.Data.Odbc.OdbcConnection(ConnectionString)
                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_NuoDB Then
                    cnODBCTemp = New System.Data.Odbc.OdbcConnection(ConnectionString)
                ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                    cnODBCTemp = New System.Data.Odbc.OdbcConnection(ConnectionString)
                Else
                    cnTemp = New SqlClient.SqlConnection(ConnectionString)
                End If
                ' Reset before Start makes the measured span begin at zero even if the stopwatch
                ' had been used.
                swMonitoring.Reset()
                swMonitoring.Start()
                Try
                    Try
                        If Not cnTemp Is Nothing Then
                            cnTemp.Open()
                        ElseIf Not cnOLEDBTemp Is Nothing Then
                            cnOLEDBTemp.Open()
                        ElseIf Not cnODBCTemp Is Nothing Then
                            ' The ODBC open has its own handler so that a PostgreSQL failure can
                            ' be retried once before the outer handlers see it.
                            Try
                                cnODBCTemp.Open()
                            Catch ex As System.Data.Odbc.OdbcException
                                ' Only PostgreSQL gets a second attempt. If that open also
                                ' fails, or another engine's open fails, the exception leaves
                                ' this handler and is classified by its message in the outer
                                ' handlers; for example, a pg_hba.conf rejection becomes
                                ' MachineNotTrusted.
                                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                                    ' The retry rebuilds the string with the same arguments
                                    ' BuildConnectionString passes for PostgreSQL, stores it
                                    ' through the ConnectionString property and opens a new
                                    ' OdbcConnection.
                                    Me.ConnectionString = Me.buildConnectionStringForPostgreSQL(True, False)
                                    cnODBCTemp = New System.Data.Odbc.OdbcConnection(ConnectionString)
                                    cnODBCTemp.Open()
                                Else
                                    Throw
                                End If
                            End Try

                        End If

                    Catch ex As Exception
                        ' Rethrowing unchanged leaves all classification to the two outer
                        ' handlers, which sort exceptions by type.
                        Throw
                    End Try
                    ' Reaching this point means Open returned without throwing; the connection's
                    ' State then decides between Online and Offline, and the connection is closed
                    ' straight away because it exists only for the check.
                    If (Not cnTemp Is Nothing) Then
                        With cnTemp
                            If cnTemp.State = ConnectionState.Open Then
                                _setConnectionStatus(Connection_Status_Enum.Connection_Status_Online)
                            Else
                                _setConnectionStatus(Connection_Status_Enum.Connection_Status_Offline)
                            End If
                            .Close()
                        End With
                    ElseIf (Not cnOLEDBTemp Is Nothing) Then
                        With cnOLEDBTemp
                            If cnOLEDBTemp.State = ConnectionState.Open Then
                                _setConnectionStatus(Connection_Status_Enum.Connection_Status_Online)
                            Else
                                _setConnectionStatus(Connection_Status_Enum.Connection_Status_Offline)
                            End If
                            .Close()
                        End With
                    ElseIf Not cnODBCTemp Is Nothing Then
                        With cnODBCTemp
                            If cnODBCTemp.State = ConnectionState.Open Then
                                _setConnectionStatus(Connection_Status_Enum.Connection_Status_Online)
                            Else
                                _setConnectionStatus(Connection_Status_Enum.Connection_Status_Offline)
                            End If
                            .Close()
                        End With
                    End If
                Catch ex As SqlClient.SqlException
                    ' The message text is the only input to classification; for example "Login
                    ' failed for user 'sa'." maps to AuthenticationFailed_InvalidUsernamePassword.
                    _LastConnectionStatusString = ex.Message
                    _CurrentConnectionStatus = parseConnectionStatusErrorMessage(_LastConnectionStatusString)
                    _setConnectionStatus(_CurrentConnectionStatus)
                    _LastException = ex
                    ' Only an unrecognised message is reported as an error; the known categories
                    ' are expected results of a check and are just stored.
                    If _CurrentConnectionStatus = Connection_Status_Enum.Connection_Status_Unknown Then
                        ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
                    End If
                    ' Returning from inside the Try still runs the Finally block, so the timing is
                    ' logged and the connection is closed.
                    Return _CurrentConnectionStatus
                Catch ex As Exception
                    ' OleDb, ODBC and rethrown errors are classified the same way as SqlException,
                    ' but this handler does not return; control goes on to the final Return.
                    _LastConnectionStatusString = ex.Message
                    _CurrentConnectionStatus = parseConnectionStatusErrorMessage(_LastConnectionStatusString)
                    _setConnectionStatus(_CurrentConnectionStatus)
                    _LastException = ex
                    If _CurrentConnectionStatus = Connection_Status_Enum.Connection_Status_Unknown Then
                        ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)

                    End If
                Finally
                    ' Runs on both success and failure, so every attempt that reaches the open
                    ' phase writes one duration entry.
                    swMonitoring.Stop()
                    WriteToLog("OpenConnection duration: " & swMonitoring.Elapsed.ToString, DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "")
                    If Not cnTemp Is Nothing Then
                        ' Any state but Closed is closed here, so a connection left open by
                        ' an exception above is released.
                        If cnTemp.State <> ConnectionState.Closed Then
                            cnTemp.Close()
                        End If
                    End If
                    If Not cnOLEDBTemp Is Nothing Then
                        If cnOLEDBTemp.State <> ConnectionState.Closed Then
                            cnOLEDBTemp.Close()
                        End If
                    End If
                    If Not cnODBCTemp Is Nothing Then
                        If cnODBCTemp.State <> ConnectionState.Closed Then
                            cnODBCTemp.Close()
                        End If
                    End If
                End Try
            Else
                ' No connection object is created on this path, so the Finally cleanup above is
                ' never reached.
                _setConnectionStatus(Connection_Status_Enum.Connection_Status_MissingMandatoryValues)
                _LastConnectionStatusString = "Mandatory values are missing"
            End If
        Catch ex As Exception
            ' Catches failures outside the inner Try, for example a connection constructor
            ' rejecting the built string. The status then stays as the earlier steps left it.
            ReportError(ex, methodName, DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        ' Every path that does not return early ends here, returning the status field as the last
        ' step left it.
        Return _CurrentConnectionStatus
    End Function


    ''' <summary>
    ''' Checks are made in order and the first matching substring wins; String.Contains is
    ''' case-sensitive. A message holding both "Login failed for user " and "Timeout expired" is
    ''' treated as a bad username or password.
    ''' </summary>
    Private Function parseConnectionStatusErrorMessage(message As String) As Connection_Status_Enum
        If message.Contains("Cannot open database requested in login") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_InvalidDatabase)
        ElseIf message.Contains("The user is not associated with a trusted SQL Server") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_AuthenticationFailed_TrustedLoginFailed)
        ElseIf message.Contains("The login is from an untrusted domain and cannot be used with Windows authentication") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_AuthenticationFailed_TrustedLoginFailed)
        ElseIf message.Contains("Windows logins are not supported in this version of SQL Server") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_AuthenticationFailed_TrustedLoginFailed)
        ElseIf message.Contains("Login failed for user ") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_AuthenticationFailed_InvalidUsernamePassword)
        ElseIf message.Contains("An error has occurred while establishing a connection to the server") Or message.Contains("A network-related or instance-specific error occurred while establishing a connection to SQL Server") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_NetworkError)
        ElseIf message.Contains("Cannot generate SSPI context") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_Cannot_Generate_SSPI)
        ElseIf message.Contains("Timeout expired") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_Timeout)
        ElseIf message.Contains("FATAL: no pg_hba.conf entry for host") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_AuthenticationFailed_MachineNotTrusted)
        ElseIf message.Contains("invalid username/password") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_AuthenticationFailed_InvalidUsernamePassword)
        ElseIf message.Contains("TNS:no listener") Then
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_NetworkError)
        Else
            ' Unknown is the value ValidateConnectionStatus tests before calling ReportError, so
            ' unrecognised messages get logged.
            Me._setConnectionStatus(Connection_Status_Enum.Connection_Status_Unknown)


        End If

        ' The result is read back from _CurrentConnectionStatus after _setConnectionStatus, and
        ' the callers also pass it to _setConnectionStatus again.
        Return Me._CurrentConnectionStatus
    End Function

    ''' <summary>
    ''' Validates the Database connection parameters without blocking the Entire Thread
    ''' Best to be used if there is no thread involved with this connection, otherwise the task in the other thread will await
    ''' </summary>
    Public Function ValidateConnectionStatusAsync() As Connection_Status_Enum

        'clear last error message
        _setConnectionStatus(Connection_Status_Enum.Connection_Status_Init)
        Try

            ' The worker runs ValidateConnectionStatus and its return value is discarded; the
            ' outcome is read from _CurrentConnectionStatus once waiting ends.
            Dim validationThread = New Threading.Thread(AddressOf Me.ValidateConnectionStatus)
            validationThread.Start()
            ' The pause gives the thread time to leave the Unstarted state; the wait loop only
            ' continues while the state is Running or WaitSleepJoin, so a thread still Unstarted
            ' would end it at once.
            Threading.Thread.Sleep(50)
            Dim sw As Stopwatch = New Stopwatch()
            sw.Start()
            ' Seconds become milliseconds; a 15 second setting gives 15000. With a setting of 0
            ' the loop body never runs and only the one-second Join below waits.
            Dim ConnectionTimeoutMs As Integer = Settings.ConnectionTimeout * 1000
            WriteDebug("ValidateConnectionStatusAsync thread state:" & CInt(validationThread.ThreadState), DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "")
            ' ThreadState is compared for equality, so only those two exact values keep the loop
            ' going; Or evaluates both sides each pass.
            Do While (validationThread.ThreadState = Threading.ThreadState.Running Or validationThread.ThreadState = Threading.ThreadState.WaitSleepJoin) And sw.ElapsedMilliseconds < ConnectionTimeoutMs
                ' Pumping messages keeps a Windows Forms UI responsive while this method waits,
                ' which is why it polls every 50 ms instead of blocking on Join.
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Loop
            ' One more second of grace, so the longest total wait is about the timeout plus a
            ' little over a second.
            validationThread.Join(1000)
            Application.DoEvents()
            ' A worker still alive, running or blocked in a wait, has timed out.
            If validationThread.IsAlive Then
                ' The worker is not stopped. Making it a background thread means it does not keep
                ' the process alive at exit, and the lowest priority limits its effect while it
                ' keeps trying.
                validationThread.IsBackground = True
                validationThread.Priority = Threading.ThreadPriority.Lowest
                ' A worker that finishes later still runs its own status updates, so the Timeout
                ' stored here can afterwards be replaced by that worker's result.
                _setConnectionStatus(Connection_Status_Enum.Connection_Status_Timeout)
            End If
            ' Dropping the reference does not end the thread; it only releases this method's
            ' handle to it.
            validationThread = Nothing
        Catch ex As Exception
            ReportError(ex, "ValidateConnectionStatusAsync", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            ' Errors in this waiting code are reported and turned into Unknown, separate from any
            ' status the worker sets.
            _setConnectionStatus(Connection_Status_Enum.Connection_Status_Unknown)
        End Try

        Return Me._CurrentConnectionStatus
    End Function

    Public Function BuildConnectionString(Optional ByVal bUseDotNetBuilder As Boolean = True, Optional ByVal SQLServerConnectionStringProvider As EnumSQLServerConnectionStringProvider = EnumSQLServerConnectionStringProvider.ProviderDotNet) As String
        Dim methodName As String = "BuildConnectionString"
        ' Starts from the stored string, which is also what gets returned unchanged if an
        ' exception interrupts the build before anything replaces it.
        Dim connectionString As String = Me._ConnectionString
        Try
            With Me.Settings
            'validate if current connection string is not empty and status is online; then we can safely consider entire string valid
            If .IsDirty Then
                connectionString = ""
                .IsDirty = False
            End If
            ' The stored string is reused only when it is non-empty and the last status was
            ' Online; And evaluates both tests.
            If connectionString <> "" And Me._CurrentConnectionStatus = Connection_Status_Enum.Connection_Status_Online Then
                Return connectionString
            ElseIf (.Server_Address = "" And .Server_Type <> SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MSAccess And .Server_Type <> SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb) Then
                'if server address is empty and its not access database
                Return ""
            End If

            WriteDebug("Building Connection String", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, methodName)


            ' SQL Server has two paths: Config templates with placeholders when bUseDotNetBuilder
            ' is False, and SqlConnectionStringBuilder otherwise.
            If .Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Then
                If Not bUseDotNetBuilder Then
                    ' Each case picks a template by provider and authentication type; the shared
                    ' steps after the Select fill the placeholders still left.
                    Select Case SQLServerConnectionStringProvider
                        Case SqlLib.EnumSQLServerConnectionStringProvider.ProviderDotNet
                            If .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL Then
                                'this can not be Nothing; in order to connect to sql server server
                                If .Username = "" Then Return ""
                                connectionString = Config.SQLConnString_DotNet_SQLAuthentication
                                connectionString = Replace(connectionString, "{Username}", .Username)
                                connectionString = Replace(connectionString, "{Password}", .Password)
                            ElseIf .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_Windows Then
                                ' The Windows and Active Directory templates get no username or
                                ' password substitution in this case.
                                connectionString = Config.SQLConnString_DotNet_TrustedAuthentication
                            ElseIf .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_ActiveDirectoryIntegrated Then
                                connectionString = Config.SQLConnString_DotNet_SQLAuthentication_Azure
                            ElseIf .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_ActiveDirectoryWithPassword Then
                                connectionString = Config.SQLConnString_DotNet_SQLAuthentication_Azure_UP
                            End If
                        Case SqlLib.EnumSQLServerConnectionStringProvider.ProviderOleDb
                            If .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL Then
                                'this can not be Nothing; in order to connect to sql server server
                                If .Username = "" Then Return ""
                                connectionString = Config.SQLConnString_OLEDB_SQLAuthentication
                                connectionString = Replace(connectionString, "{Username}", .Username)
                                connectionString = Replace(connectionString, "{Password}", .Password)
                            Else
                                connectionString = Config.SQLConnString_OLEDB_TrustedAuthentication
                            End If
                        Case SqlLib.EnumSQLServerConnectionStringProvider.ProviderNativeClient9
                            If .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL Then
                                'this can not be Nothing; in order to connect to sql server server
                                If .Username = "" Then Return ""
                                connectionString = Config.SQLConnString_OLEDB_2005_SQLAuthentication
                                connectionString = Replace(connectionString, "{Username}", .Username)
                                connectionString = Replace(connectionString, "{Password}", .Password)
                            Else
                                connectionString = Config.SQLConnString_OLEDB_2005_TrustedAuthentication
                            End If
                        ' This case fills the server, database, failover, encryption, protocol and
                        ' MARS placeholders itself; the shared Replace calls that follow then find
                        ' nothing to change, since Replace leaves text without the pattern
                        ' unchanged.
                        Case SqlLib.EnumSQLServerConnectionStringProvider.ProviderNativeClient10
                            If .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL Then
                                'this can not be Nothing; in order to connect to sql server server
                                If .Username = "" Then Return ""
                                connectionString = Config.SQLConnString_OLEDB_2008_SQLAuthentication
                                connectionString = Replace(connectionString, "{Username}", .Username)
                                connectionString = Replace(connectionString, "{Password}", .Password)
                            Else
                                connectionString = Config.SQLConnString_OLEDB_2008_TrustedAuthentication
                            End If
                            ' The port is appended as ",port" unless it is 1433, 0, or the address
                            ' already has a comma; "db01" with port 1500 becomes "db01,1500".
                            ' Settings.Server_Address itself is changed, and the comma test stops
                            ' a second append on later steps or calls.
                            If .Server_Port <> 1433 And .Server_Port <> Nothing AndAlso Not .Server_Address.Contains(",") Then
                                .Server_Address &= "," & .Server_Port.ToString
                            End If
                            If .useDAC = False Then
                                connectionString = Replace(connectionString, "{ServerName}", .Server_Address)
                            Else
                                ' useDAC prefixes the server name with "admin:".
                                connectionString = Replace(connectionString, "{ServerName}", "admin:" & .Server_Address)
                            End If

                            If .Database <> "" Then
                                connectionString = Replace(connectionString, "{DatabaseName}", .Database)
                            Else
                                ' Removal patterns include the leading semicolon, so dropping an
                                ' unused setting leaves no empty segment in the string.
                                connectionString = Replace(connectionString, ";{DatabaseName}", "")
                            End If
                            If .FailoverPartner <> "" Then
                                connectionString = Replace(connectionString, "{FailoverPartner}", .FailoverPartner)
                            Else
                                connectionString = Replace(connectionString, ";Failover Partner={FailoverPartner}", "")
                            End If

                            ' TrustServerCertificate=False has the server's certificate
                            ' validated, as the .NET builder's encrypted strings do.
                            If .Encrypt = True Then
                                connectionString = connectionString.Replace("{Encrypt}", "Encrypt=True;TrustServerCertificate=False;")
                            Else
                                connectionString = connectionString.Replace("{Encrypt}", "")
                            End If

                            connectionString = Replace(connectionString, ";{Protocol}", "")

                            If .Use_Mars = True Then
                                ' In this case MARS also adds Asynchronous Processing, unlike the
                                ' shared MARS step further down.
                                connectionString = Replace(connectionString, "{Mars}", "MultipleActiveResultSets=True;Asynchronous Processing=True")
                            Else
                                connectionString = Replace(connectionString, ";{Mars}", "")
                            End If
                    End Select

                    ' These shared steps serve every template provider, for those whose case did
                    ' not already fill the placeholders.
                    If .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL Then
                        'this can not be Nothing; in order to connect to sql server server
                        If .Username = "" Then Return ""
                        connectionString = Replace(connectionString, "{Username}", .Username)
                        connectionString = Replace(connectionString, "{Password}", .Password)
                    Else
                        ' Non-SQL authentication removes the whole user and password segment from
                        ' the template.
                        connectionString = Replace(connectionString, "User Id={Username};Password={Password};", "")
                    End If

                    If .Server_Port <> 1433 And .Server_Port <> Nothing AndAlso Not .Server_Address.Contains(",") Then
                        .Server_Address &= "," & .Server_Port.ToString
                    End If

                    If .useDAC = False Then
                        connectionString = Replace(connectionString, "{ServerName}", .Server_Address)
                    Else
                        connectionString = Replace(connectionString, "{ServerName}", "admin:" & .Server_Address)
                    End If

                    If .Database <> "" Then
                        connectionString = Replace(connectionString, "{DatabaseName}", .Database)
                    Else
                        connectionString = Replace(connectionString, ";{DatabaseName}", "")
                    End If

                    connectionString = Replace(connectionString, ";{Protocol}", "")

                    If .Use_Mars = True Then
                        connectionString = Replace(connectionString, "{Mars}", "MultipleActiveResultSets=True")
                    Else
                        connectionString = Replace(connectionString, ";{Mars}", "")
                    End If


                    ' A positive timeout becomes a segment, so 30 yields ";Connection Timeout=30";
                    ' zero or a negative value removes the placeholder.
                    If .ConnectionTimeout > 0 Then
                        connectionString = Replace(connectionString, ";{Timeout}", ";Connection Timeout=" & .ConnectionTimeout.ToString)
                    Else
                        connectionString = Replace(connectionString, ";{Timeout}", "")
                    End If

                Else
                    ' The builder path produces the string from typed properties, so no template
                    ' or placeholder is involved.
                    Dim sqlCB As New SqlConnectionStringBuilder()
                    ' Same port rule as the template path, and it also changes
                    ' Settings.Server_Address.
                    If .Server_Port <> 1433 And .Server_Port <> Nothing AndAlso Not .Server_Address.Contains(",") Then
                        .Server_Address &= "," & .Server_Port.ToString
                    End If

                    If .useDAC = False Then
                        sqlCB.DataSource = .Server_Address
                    Else
                        sqlCB.DataSource = "admin:" & .Server_Address
                    End If
                    'databasename was returning also the filename; we have to check if filename is needed

                    If .Database <> "" Then
                        sqlCB.InitialCatalog = .Database
                    End If
                    ' MARS is only set when enabled, leaving the builder default otherwise.
                    If .Use_Mars = True Then
                        sqlCB.MultipleActiveResultSets = .Use_Mars
                    End If
                    ' Both Active Directory modes turn on encryption with certificate validation
                    ' and switch off integrated security.
                    If .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_ActiveDirectoryIntegrated Then
                        sqlCB.Encrypt = True
                        sqlCB.TrustServerCertificate = False
                        sqlCB.IntegratedSecurity = False
                        sqlCB.Authentication = SqlAuthenticationMethod.ActiveDirectoryIntegrated
                    End If
                    If .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_ActiveDirectoryWithPassword Then
                        sqlCB.Encrypt = True
                        sqlCB.TrustServerCertificate = False
                        sqlCB.IntegratedSecurity = False
                        sqlCB.Authentication = SqlAuthenticationMethod.ActiveDirectoryPassword
                    End If

                    If .AsyncConnection = True Then
                        sqlCB.AsynchronousProcessing = True
                    End If


                    If .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL Then
                        'this can not be Nothing; in order to connect to sql server server
                        sqlCB.UserID = .Username
                        ' A missing password is stored back into Settings as an empty string so
                        ' the builder receives a string rather than Nothing.
                        If .Password Is Nothing Then
                            .Password = ""
                        End If
                        sqlCB.Password = .Password
                    End If

                    sqlCB.ConnectTimeout = .ConnectionTimeout
                    ' Integrated security ends up True only for Windows authentication, whatever
                    ' the Active Directory blocks set before.
                    sqlCB.IntegratedSecurity = (.Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_Windows)
                    connectionString = sqlCB.ConnectionString
                End If

            End If

            ' LocalDb is handled after the SQL Server block and takes its text from its own
            ' template.
            If .Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                connectionString = Config.SQLConnString_LocalDb
                ' Only Nothing removes the AttachDbFileName segment; an empty database name is
                ' substituted into it as empty text.
                If Not .Database Is Nothing Then
                    connectionString = connectionString.Replace("{DatabaseName}", .Database)
                Else
                    connectionString = connectionString.Replace("AttachDbFileName={DatabaseName}", "")
                End If

            End If

            If .Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer_OLAP Then
                ' OLAP uses its template as it stands, with no substitution from Settings.
                connectionString = Config.SQLConnString_OLAP_OLEDB
            End If

            If .Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MSAccess Then
                ' Access takes the database and password into its template.
                connectionString = Config.AccessConnString_OleDb
                connectionString = Replace(connectionString, "{DatabaseName}", .Database)
                connectionString = Replace(connectionString, "{Password}", .Password)

            End If

            If .Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                connectionString = buildConnectionStringForMySQL()
            End If

            If .Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                connectionString = buildConnectionStringForOracle()
            End If

            If .Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                ' PostgreSQL uses the same arguments as the retry in ValidateConnectionStatus.
                connectionString = buildConnectionStringForPostgreSQL(True, False)
            End If

            If .Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                connectionString = buildConnectionStringForFirebird()
            End If

            If .Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_NuoDB Then
                connectionString = buildConnectionStringForNuoDB()
            End If
            WriteDebug("New connection string built", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, methodName)

            ' The normal path returns here, so the statements after the Try run only when an
            ' exception was caught.
            Return connectionString
        End With
        Catch ex As Exception
            ReportError(ex, "BuildConnectionString", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        ' After an exception the dirty flag is cleared and whatever connectionString held at that
        ' moment is returned, possibly a partly substituted template.
        Me.Settings.IsDirty = False
        WriteDebug("New connection string built", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, methodName)
        Return connectionString
    End Function


    'this works pretty much like openconnection, but it keeps the connection open
    'Closing the connection is done by the caller
    Public Function OpenDataReader(ByVal SQLText As String, Optional QueryTimeOut As Integer = -1) As SqlDataReader

        ' Stays Nothing when no connection is obtained, and that is what the caller then receives.
        Dim rd As SqlDataReader = Nothing

        'some sanity checks

        If _ConnectionString Is Nothing Or Me.Settings.IsDirty = True Then
            ' Rebuilds only when the stored string is Nothing or Settings is dirty; an empty but
            ' non-Nothing string is kept as it is.
            _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
        End If

        Dim cnn = OpenConnectionAsync()

        If Not cnn Is Nothing Then
            ' A connection handed back closed is opened here.
            If cnn.State = ConnectionState.Closed Then
                cnn.Open()
            End If

            Dim cmd As Object
            ' SQL Server and LocalDb, whose connections are SqlClient ones, get a SqlCommand;
            ' every other type gets an OdbcCommand. Because cmd is declared As Object,
            ' CommandTimeout and ExecuteReader bind at run time.
            If Me._Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Me._Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                cmd = New SqlCommand(SQLText, cnn)
            Else
                cmd = New System.Data.Odbc.OdbcCommand(SQLText, cnn)
            End If
            ' A negative value keeps the command's default timeout; 0 is passed through, and for
            ' ADO.NET commands it means no time limit.
            If QueryTimeOut >= 0 Then
                cmd.CommandTimeout = QueryTimeOut
            End If
            ' KeyInfo makes the reader return column and primary key information with the rows.
            ' The connection is left open because the reader needs it, so the caller closes both.
            rd = cmd.ExecuteReader(CommandBehavior.KeyInfo)
        End If

        Return rd

    End Function


End Class
