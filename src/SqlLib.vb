' Holds one connection's state for SqlLib and exposes it through properties. Reading any
' server-version property the first time fetches the version from the server. Logging and error
' reporting go through an optional ProjectWrapper that exists only after a logger has been
' assigned. The provider builders create ODBC/OLE DB connection strings for non-SQL-Server back
' ends. They fill the {ServerName}, {DatabaseName}, {Username} and {Password} placeholders in
' templates from the shared Config, using driver names found through DbProviderFactories or the
' registry. Several builders also write back into Settings, for example remapping the "master"
' database.
Imports System.Data.Common
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.Remoting.Channels
Imports System.Windows.Forms
Imports GalteZa.Common
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32
Imports System.Management
Imports System.Data.SqlClient


Partial Public Class SqlLib
    Implements ICloneable

    ''' <summary>
    ''' Shared, so every SqlLib instance reads the same configuration templates; synchronized,
    ''' since instances on several threads read it at once.
    ''' </summary>
    Private Shared Config As SQLLibConfig = CType(Configuration.ApplicationSettingsBase.Synchronized(New SQLLibConfig), SQLLibConfig)



#Region "Events"
    Public Event BulkCopyProgressChanged As BulkCopyProgressChangedEventHandler
    Public Event ConnectionStatusChanged As ConnectionStatusChangedEventHandler
    Public Event SQLExecutionProgress As SQLExecutionProgressEventHandler
    Public Event CancelRequestAccepted As CancelRequestAcceptedEventHandler
    Public Event PermissionWarning As PermissionWarningEventHandler
    Public Event ServerQueryExecutionResult As ServerQueryExecutionResultEventHandler
#End Region

#Region "Private Variables"

    Friend DTObjectTypes As DataTable

    Private ThreadCollection As List(Of Threading.Thread)

    Private _async_cache_sqlconn As SqlClient.SqlConnection
    Private _async_cache_odbcConn As Odbc.OdbcConnection
    Private _async_cache_oledbConn As OleDb.OleDbConnection


    Private _ConnectionString As String
    Private _LastException As Exception
    Private _CacheConnectionList As Dictionary(Of String, SqlClient.SqlConnection)
    Private _CacheConnections As Boolean
    Private _cache As SqlLibCache


    Private _BulkCopyTotalRows As Long
    Private _BulkCopyRowsCopied As Long
    Private _ConnectionOpenTime As TimeSpan
    Private _DatabaseObjectsChecksumLast As Long
    Private dtLastFileStats As DataTable
    Private WithEvents ProjectWrapper As DLProjectWrapper
    Private _SQLStatementPreviewSizeBytes As Integer
    Private _CancelRequested As Boolean
    Private _portOnly As Object
    Private _EnableSmartAzureSyntaxFilter As Boolean
    Private _uuid As String
    Private _LastInsertStatement As String

#End Region

#Region "Properties"
    Public Property SQLStatementPreviewSizeBytes() As Integer
        Get
            SQLStatementPreviewSizeBytes = _SQLStatementPreviewSizeBytes
        End Get
        Set(value As Integer)
            _SQLStatementPreviewSizeBytes = value
        End Set
    End Property
    Public Property CancelRequested As Boolean
        Get
            CancelRequested = _CancelRequested
        End Get
        Set(value As Boolean)
            _CancelRequested = value
        End Set
    End Property
    Public ReadOnly Property Cache As SqlLibCache
        Get
            Cache = _cache
        End Get
    End Property
    Public Property CacheConnections As Boolean
        Get
            CacheConnections = _CacheConnections
        End Get
        Set(value As Boolean)
            _CacheConnections = value
        End Set
    End Property
    Public ReadOnly Property LastConnectionStatusString() As String
        Get
            LastConnectionStatusString = _LastConnectionStatusString
        End Get
    End Property
    Public ReadOnly Property CurrentConnectionStatus() As Connection_Status_Enum
        Get
            CurrentConnectionStatus = _CurrentConnectionStatus
        End Get
    End Property
    Public ReadOnly Property ConnectionOpenTime As TimeSpan
        Get
            ConnectionOpenTime = _ConnectionOpenTime
        End Get
    End Property

    Friend Property MaxNumberOfThreads() As Integer
        Get
            MaxNumberOfThreads = _MaxNumberOfThreads
        End Get
        Set(value As Integer)
            _MaxNumberOfThreads = value
        End Set
    End Property
    ''' <summary>
    ''' Each server-version property calls GetSQLServerVersion(-1) only while the version is still
    ''' NotChecked. The first read makes the server round trip, and later reads return the stored
    ''' fields.
    ''' </summary>
    Public ReadOnly Property SQLServerVersionString As String
        Get
            If _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_NotChecked Then
                GetSQLServerVersion(-1)
            End If
            SQLServerVersionString = _SQLServerVersionString
        End Get
    End Property
    Public ReadOnly Property SQLServerVersion As SQLServerVersion_Enum
        Get
            If _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_NotChecked Then
                GetSQLServerVersion(-1)
            End If
            SQLServerVersion = _SQLServerVersion
        End Get
    End Property
    Public ReadOnly Property SQLServerArchitecture As SQLServerArchitecture_Enum
        Get
            If _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_NotChecked Then
                GetSQLServerVersion(-1)
            End If
            SQLServerArchitecture = _SQLServerArchitecture
        End Get
    End Property
    Public ReadOnly Property SQLServerEdition As SQLServerEdition_Enum
        Get
            ' The flag is set before the fetch, so a read of this property during the fetch does
            ' not start another one. VB's And evaluates both operands here.
            If _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_NotChecked And _FetchingSQLServerEdition = False Then
                _FetchingSQLServerEdition = True
                GetSQLServerVersion(-1)
            End If
            SQLServerEdition = _SQLServerEdition
        End Get
    End Property
    Public ReadOnly Property SQLServerServicePack As SQLServerServicePack_Enum
        Get
            If _SQLServerVersion = SQLServerVersion_Enum.Version_SQL_Server_NotChecked Then
                GetSQLServerVersion(-1)
            End If
            SQLServerServicePack = _SQLServerServicePack
        End Get
    End Property
    Public Property ConnectionString As String
        Get
            'this should probably also check for any field that has changed in the
            'connection string format that may break connectivity to the instance
            'i.e. optimized sql connection string options, encryption flags, etc etc
            'all connection strings become cached as soon as they are used for the 1st time

            If _ConnectionString Is Nothing Or _ConnectionString = "" Then
                ' An unset or empty string is built from Settings for the .NET provider and
                ' stored. Later reads return that same string until the setter replaces it. The VB
                ' = "" comparison already treats Nothing as empty.
                _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
            End If
            ConnectionString = _ConnectionString
        End Get
        Set(value As String)
            _ConnectionString = value
        End Set
    End Property
    Private Property portOnly As Object
        Get
            Return _portOnly
        End Get
        Set(value As Object)
            _portOnly = value
        End Set
    End Property
    ''' <summary>
    ''' Runs the command text from the shared Config through ExecuteCommand and returns that call's
    ''' Boolean result unchanged.
    ''' </summary>
    Public Function EnableDAC() As Boolean
        Dim sCommand As String = Config.sqlConfig_EnableDAC

        Return ExecuteCommand(sCommand, False)
    End Function


    Public Property Settings() As SQLLibConnectionSettings
        Get
            Settings = _Settings
        End Get
        Set(value As SQLLibConnectionSettings)
            _Settings = value
        End Set
    End Property
    Public Property EnableSmartAzureSyntaxFilter As Boolean
        Get
            EnableSmartAzureSyntaxFilter = _EnableSmartAzureSyntaxFilter
        End Get
        Set(value As Boolean)
            _EnableSmartAzureSyntaxFilter = value
        End Set
    End Property
    Public Property uuid As String
        Get
            uuid = _uuid
        End Get
        Set(value As String)
            _uuid = value
        End Set
    End Property
    Public ReadOnly Property LastException As Exception
        Get
            LastException = _LastException
        End Get
    End Property
    Public Property LastInsertStatement As String
        Get
            Return _LastInsertStatement
        End Get
        Set(value As String)
            _LastInsertStatement = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns Nothing until a logger has been assigned, because the wrapper is created
    ''' only by the setter.
    ''' </summary>
    Public Property LoggerObject As DLLogger
        Get
            If ProjectWrapper Is Nothing Then
                Return Nothing
            Else
                Return ProjectWrapper.myLogger
            End If
        End Get
        Set(value As DLLogger)
            ' The first assignment creates the wrapper around the logger. Later assignments only
            ' swap the logger inside the existing wrapper, so the wrapper's handlers stay
            ' attached.
            If ProjectWrapper Is Nothing Then
                ProjectWrapper = New DLProjectWrapper(value)
            Else
                ProjectWrapper.myLogger = value
            End If
        End Set
    End Property
#End Region

#Region "Event Handler Shortcuts"

    ''' <summary>
    ''' Does nothing when no logger has been assigned. Otherwise it forwards every argument, plus a
    ''' fixed False as the last argument.
    ''' </summary>
    Friend Sub ReportError(ex As Exception, Optional sName As String = "", Optional overrideDefaultSeverity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Error, Optional includeMsgBox As Boolean = False, Optional extraInfo As String = Nothing)
        If ProjectWrapper IsNot Nothing Then
            ProjectWrapper.ReportError(ex, sName, overrideDefaultSeverity, includeMsgBox, extraInfo, False)
        End If
    End Sub
    ''' <summary>
    ''' Builds a tagged line such as "[SqlLib].[Connect] &gt;opened" for FunctionName "Connect" and
    ''' text "opened". Any exception raised while logging is swallowed, so debug output can never
    ''' fail the caller.
    ''' </summary>
    Private Sub WriteDebug(sText As String, Optional Sev As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Verbose, Optional FunctionName As String = "")
        Try
            Dim sFinal As String = "[SqlLib]"
            If Not FunctionName = "" Then
                sFinal &= ".[" & FunctionName & "]"
            End If
            sFinal &= " >" & sText

            If ProjectWrapper IsNot Nothing Then
                ProjectWrapper.WriteDebug(sFinal, "SqlLib", Sev)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Needs both the wrapper and its logger. If either is missing, the message is dropped without
    ''' error.
    ''' </summary>
    Private Sub WriteToLog(sText As String, Optional Severity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Information, Optional MessageSource As String = "")
        If ProjectWrapper IsNot Nothing AndAlso ProjectWrapper.myLogger IsNot Nothing Then
            ProjectWrapper.myLogger.WriteToLog(sText, Severity, MessageSource)
        End If
    End Sub
#End Region
#Region "Provider String Builders"
    ''' <summary>
    ''' Returns the full path of every PATH folder that contains the file, in PATH order. It returns
    ''' an empty array when no folder contains it.
    ''' </summary>
    Private Function findFileInPathEnvironment(fileToFind As String) As String()
        Dim result() As String = {}

        Dim ENV_PATHS() As String = Split(Environment.GetEnvironmentVariable("PATH"), ";")
        Dim AddedCount As Integer = 0
        For Each Path As String In ENV_PATHS
            If File.Exists(Path & "\" & fileToFind) Then
                ' The array grows by one slot for each hit, and ReDim Preserve keeps the earlier
                ' entries.
                ReDim Preserve result(AddedCount)
                result.SetValue(Path & "\" & fileToFind, AddedCount)
                AddedCount += 1
            End If
        Next


        Return result
    End Function
    ''' <summary>
    ''' Fills the Oracle OLE DB template from Settings. ServerName is substituted before the
    ''' database remap below.
    ''' </summary>
    Private Function buildConnectionStringForOracle() As String
        Dim SQLConnString As String = Config.SQLConnString_Oracle_OLEDB
        With Settings
            Dim FullConnectionString As String = Replace(SQLConnString, "{ServerName}", .Server_Address)
            ' This writes "system" back into Settings, so the remapped name persists after this
            ' call, not just in the returned string.
            If .Database = "master" Then
                .Database = "system"
            End If
            ' Password is replaced last. If a username happens to contain "{Password}", that text
            ' would be filled too.
            FullConnectionString = Replace(Replace(Replace(FullConnectionString, "{DatabaseName}", _Settings.Database), "{Username}", _Settings.Username), "{Password}", _Settings.Password)


            Return FullConnectionString
        End With

    End Function

    ''' <summary>
    ''' Returns the provider factory table, or Nothing if both the first call and the single retry
    ''' throw.
    ''' </summary>
    Private Function GetAllOdbcOledbDrivers_DatatableMethod(Optional RetryNum As Integer = 0) As DataTable
        Dim dtRet As DataTable = Nothing

        Try
            dtRet = DbProviderFactories.GetFactoryClasses


        Catch ex As Exception
            ' Only the first failure retries, because the recursive call passes RetryNum 1. A
            ' second failure leaves dtRet as Nothing.
            If RetryNum = 0 Then
                'Sometimes the error below can happen.
                '(on my laptop):(
                'GetAllOdbcOledbDrivers_DatatableMethod
                '| Data has not been initialized for this DataRow. An operation could not be performed involving a Null tuple In a position
                '| Data has not been initialized for this DataRow. An operation could not be performed involving a Null tuple In a position
                'the solution is to... retry
                'and if you still don't understand what the problem is... resort to using registry method...
                dtRet = GetAllOdbcOledbDrivers_DatatableMethod(RetryNum + 1)
            End If
        End Try
        Return dtRet
    End Function
    ''' <summary>
    ''' Searches three sources in order: the provider factory table, then the 32-bit registry view,
    ''' then the 64-bit view. The first name containing "PostgreSQL" wins, and later sources are
    ''' skipped once a match is found.
    ''' </summary>
    Private Function DetectPostgresOdbcDataProvider(Optional Force64BitDetection As Boolean = False) As String
        Dim result As String = ""

        'rely on datatable method first
        Dim potentials As List(Of String) = DataTableToListOfString(GetAllOdbcOledbDrivers_DatatableMethod(0))
        For Each potential As String In potentials
            If potential.Contains("PostgreSQL") Then
                result = potential   'we'll just take the first one... doesn't matter which, right???
                Exit For
            End If
        Next

        ' Only reached when the factory table gave no PostgreSQL entry.
        If result = "" Then
            'rely on registry method... 32-bit keys first
            potentials = GetAllOdbcOledbDrivers_RegistryMethod(RegistryView.Registry32)
            For Each potential As String In potentials
                If potential.Contains("PostgreSQL") Then
                    result = potential   'we'll just take the first one... doesn't matter which, right???
                    Exit For
                End If
            Next
        End If

        If result = "" Then
            'now try [HKLM:SOFTWARE\ODBC\ODBCINST.INI] @ 64-bit view
            potentials = GetAllOdbcOledbDrivers_RegistryMethod(RegistryView.Registry64)
            For Each potential As String In potentials
                If potential.Contains("PostgreSQL") Then
                    result = potential   'we'll just take the first one... doesn't matter which, right???
                    Exit For
                End If
            Next
        End If
        If result <> "" Then
            ' For example, "PostgreSQL ANSI" becomes "PostgreSQL ANSI(x64)". A name that already
            ' contains "x64" is left unchanged, and an empty result is never suffixed.
            If Force64BitDetection = True Then
                If Not result.Contains("x64") Then
                    result = result & "(x64)"
                End If
            End If

        End If
        ' Logged at Warning severity even when nothing was found, in which case the message ends
        ' with an empty name.
        WriteDebug("postgres odbc detection: " & result, DLLogger.LogSeverity_Enum.LogSeverity_Warning, "DetectPostgresOdbcDataProvider")

        Return result
    End Function
    ''' <summary>
    ''' Shared by every instance: Mono's registry can throw when several threads open and close
    ''' the same key at once.
    ''' </summary>
    Private Shared ReadOnly OdbcDriverListLock As New Object
    ''' <summary>
    ''' Returns the subkey names under ODBCINST.INI in the requested registry view. The caller picks
    ''' 32-bit or 64-bit, because each view lists only the drivers of that bitness.
    ''' </summary>
    Private Function GetAllOdbcOledbDrivers_RegistryMethod(Optional defaultRegistryView As Microsoft.Win32.RegistryView = RegistryView.Registry32) As List(Of String)
        Dim result As New List(Of String)

        ' OpenSubKey returns Nothing when ODBCINST.INI is absent in the chosen view, which gives
        ' an empty list. Both keys are closed when the list has been read.
        SyncLock OdbcDriverListLock
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, defaultRegistryView), odbcInstKey As RegistryKey = baseKey.OpenSubKey("SOFTWARE\ODBC\ODBCINST.INI", False)
                ' Each subkey name is a driver name as registered in that view.
                If odbcInstKey IsNot Nothing Then result = odbcInstKey.GetSubKeyNames.ToList
            End Using
        End SyncLock

        Return result


    End Function


    ''' <summary>
    ''' Falls back to the 5.1 driver name when no match is found. Because the loop has no Exit For,
    ''' the last matching registry entry wins, not the first.
    ''' </summary>
    Private Function findMySQLDriverName() As String
        Dim sResult As String = "{MySQL ODBC 5.1 Driver}"

        Dim potentials As List(Of String) = GetAllOdbcOledbDrivers_RegistryMethod(Microsoft.Win32.RegistryView.Registry32)
        ' Each match is wrapped in braces so it can stand in for the braced driver name in the
        ' template.
        If Not potentials Is Nothing Then
            For Each potential As String In potentials
                If potential.Contains("MySQL ODBC") Then
                    sResult = "{" & potential & "}"
                End If
            Next
        End If


        Return sResult
    End Function
    ''' <summary>
    ''' Fills the MySQL template from Settings, remapping "master" to "mysql" in Settings itself.
    ''' </summary>
    Private Function buildConnectionStringForMySQL() As String

        Dim SQLConnString As String = Config.SQLConnString_MySQL_Provider
        With Settings
            Dim FullConnectionString As String = Replace(SQLConnString, "{ServerName}", .Server_Address)
            If .Database = "master" Then
                .Database = "mysql"
            End If
            ' After the credentials are filled, the literal "{MySQL ODBC 5.1 Driver}" in the
            ' template is replaced by the detected driver name. If no driver is found it is
            ' replaced by itself.
            FullConnectionString = Replace(Replace(Replace(FullConnectionString, "{DatabaseName}", _Settings.Database), "{Username}", _Settings.Username), "{Password}", _Settings.Password).Replace("{MySQL ODBC 5.1 Driver}", findMySQLDriverName)


            Return FullConnectionString
        End With

    End Function
    ''' <summary>
    ''' Fills the NuoDB ODBC template, remapping "master" to "test" in Settings itself.
    ''' </summary>
    Private Function buildConnectionStringForNuoDB() As String

        Dim SQLConnString As String = Config.SQLConnString_NuoDB_ODBC
        With Settings
            Dim FullConnectionString As String = Replace(SQLConnString, "{ServerName}", .Server_Address)
            If .Database = "master" Then
                .Database = "test"
            End If
            FullConnectionString = Replace(Replace(Replace(FullConnectionString, "{DatabaseName}", _Settings.Database), "{Username}", _Settings.Username), "{Password}", _Settings.Password)


            Return FullConnectionString
        End With

    End Function
    ''' <summary>
    ''' Chooses a PostgreSQL template, then applies the port, host, database and credentials. It may
    ''' rewrite Server_Address, Server_Port and Database in Settings.
    ''' </summary>
    Private Function buildConnectionStringForPostgreSQL(Optional useAnsiODBC As Boolean = True, Optional Force64BitDetection As Boolean = False) As String

        ' This starting value is always overwritten by one of the template branches below.
        Dim sOriginalConnectionString As String = _ConnectionString
        Dim postgresODBCProviderDynamic As String = DetectPostgresOdbcDataProvider(Force64BitDetection)
        ' With no detected driver, useAnsiODBC picks the ANSI or Unicode template. With a detected
        ' driver, the ANSI template is used with its driver name swapped for the detected one.
        If postgresODBCProviderDynamic = "" Then
            If Not useAnsiODBC Then
                sOriginalConnectionString = Config.SQLConnString_PostgreSQL_ODBC_UNICODE
            Else
                sOriginalConnectionString = Config.SQLConnString_PostgreSQL_ODBC_ANSI
            End If
        Else
            'we found a specific provider... so we use it... at least for now...
            sOriginalConnectionString = Config.SQLConnString_PostgreSQL_ODBC_ANSI.Replace("PostgreSQL ANSI", postgresODBCProviderDynamic)
        End If



        With Settings
            Dim FullConnectionString As String = sOriginalConnectionString

            'special case, when the host address is followed by a port number, but without a /SERVER: prefix
            'Example: my.postgresql.server.example,5432

            If .Server_Address.Contains(",") Then
                ' For "dbhost,5433" the comma is at index 6, so the address becomes "dbhost" and
                ' the port text becomes the last 4 characters, "5433". A non-numeric tail leaves
                ' the address, including its comma, unchanged.
                Dim IndexOfTheComma As Integer = .Server_Address.IndexOf(",")
                Dim serveraddress As String = Left(.Server_Address, IndexOfTheComma)
                Dim serverport As String = Right(.Server_Address, Len(.Server_Address) - IndexOfTheComma - 1)
                If IsNumeric(serverport) Then
                    .Server_Address = serveraddress
                    .Server_Port = CInt(serverport)
                    ' Replaces the template's default port text. Once that text is gone, the
                    ' Server_Port override that follows finds nothing to replace.
                    FullConnectionString = Replace(FullConnectionString, "Port=5432", "Port=" & serverport)
                Else
                    'not sure 5432 is a great default port number but seems to work...
                End If
            End If


            'if port is specified by user, it explicitly overrides what is in the connectionstring, no questions asked
            If .Server_Port > 0 Then FullConnectionString = Replace(FullConnectionString, "Port=5432", "Port=" & .Server_Port)

            ' Substitutes the host after the comma split, so only the bare address reaches the
            ' string.
            FullConnectionString = Replace(FullConnectionString, "{ServerName}", .Server_Address)
            If .Database = "master" Then
                .Database = "postgres"
            End If
            FullConnectionString = Replace(FullConnectionString, "{DatabaseName}", .Database)
            FullConnectionString = Replace(FullConnectionString, "{Username}", .Username)
            FullConnectionString = Replace(FullConnectionString, "{Password}", .Password)

            ' Appends the SSL requirement after all placeholders are filled, so it lands after any
            ' trailing text in the template.
            If .Encrypt = True Then
                FullConnectionString = FullConnectionString & ";sslmode=require;"
            End If

            ' The empty-password case is skipped because String.Replace throws on an empty search
            ' value. Every occurrence of the password text is masked, even where it also appears
            ' inside another field.
            Dim LoggedConnectionString As String = If(String.IsNullOrEmpty(.Password), FullConnectionString, FullConnectionString.Replace(.Password, "********"))
            WriteDebug("postgres connection string: " & LoggedConnectionString, DLLogger.LogSeverity_Enum.LogSeverity_Warning, "buildConnectionStringForPostgreSQL")

            Return FullConnectionString
        End With

    End Function
    ''' <summary>
    ''' Fills the Firebird ODBC template. Unlike the other builders, it does not remap "master", so
    ''' Settings.Database is used exactly as given.
    ''' </summary>
    Private Function buildConnectionStringForFirebird() As String

        Dim SQLConnString As String = Config.SQLConnString_FireBird_ODBC
        With Settings
            Dim FullConnectionString As String = SQLConnString.Replace("{ServerName}", .Server_Address).Replace("{DatabaseName}", .Database)


            FullConnectionString = Replace(Replace(FullConnectionString, "{Username}", .Username), "{Password}", .Password)

            Return FullConnectionString
        End With
    End Function

#End Region
End Class
