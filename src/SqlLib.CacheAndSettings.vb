' Keeps a small per-instance cache of query results, finds tool executables on disk and builds
' their command-line arguments, runs queries into DataSets, and converts connection settings
' between connection strings, XML and Base64 text. SqlLibCache holds a reference to its parent
' SqlLib and refills its cached tables through the parent's GetDatabasesList and OpenDataTable.
' Most helpers go through OpenDataTable, catch exceptions, pass them to ReportError and return a
' fallback value (-1, Nothing, an empty string or the input name) instead of throwing. Settings
' serialization is a round trip: XML text is UTF-8 encoded into Base64, and decoding reverses both
' steps before deserializing.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Diagnostics
Imports System.Text
Imports System.Threading
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports GalteZa.DLLogger
Imports System.Xml
Imports System.Xml.Serialization
Imports GalteZa.SQLLibConnectionSettings
Imports System.Data.SqlClient

Partial Public Class SqlLib

    ''' <summary>
    ''' Values start at 1, so a default zero value of this type matches none of the members.
    ''' </summary>
    Public Enum EnumSearchWildCardSwitch
        ExactMatch = 1
        Contains = 2
        BeginsWith = 3
        EndsWith = 4
    End Enum
    ''' <summary>
    ''' No explicit values, so members number from 0 in declaration order; Connection_Status_Init is
    ''' 0 and is also what an unassigned field of this type holds.
    ''' </summary>
    Public Enum Connection_Status_Enum
        Connection_Status_Init
        Connection_Status_Unknown
        Connection_Status_Offline
        Connection_Status_Online
        Connection_Status_AuthenticationFailed_InvalidUsernamePassword
        Connection_Status_AuthenticationFailed_TrustedLoginFailed
        Connection_Status_AuthenticationFailed_MixedModeDisabled
        Connection_Status_AuthenticationFailed_MachineNotTrusted
        Connection_Status_InvalidDatabase
        Connection_Status_NetworkError
        Connection_Status_MissingMandatoryValues
        Connection_Status_Cannot_Generate_SSPI
        Connection_Status_Timeout
    End Enum
    Public Enum QueryExecutionResultEnum
        QueryResultOK
        QueryResultFailed
        QueryResultUnknown
        QueryResultExecuting
    End Enum
    ''' <summary>
    ''' Apart from Normal (0), the values combine as bit flags and must be tested with And, not
    ''' equality: Inaccessible (992) is Loading 32 + Recovering 192 + Suspect 256 + Offline 512, and
    ''' All (&amp;H87E0) is EmergencyMode &amp;H8000 plus Inaccessible plus Standby 1024.
    ''' </summary>
    Public Enum SQLDMO_DBSTATUS_TYPE
        SQLDMODBStat_EmergencyMode = &H8000
        SQLDMODBStat_All = &H87E0
        SQLDMODBStat_Inaccessible = 992
        SQLDMODBStat_Loading = 32
        SQLDMODBStat_Normal = 0
        SQLDMODBStat_Offline = 512
        SQLDMODBStat_Recovering = 192
        SQLDMODBStat_Standby = 1024
        SQLDMODBStat_Suspect = 256
    End Enum

    ''' <summary>
    ''' NotChecked (-1) is kept apart from Unknown (0), so "not yet queried" and "queried but not
    ''' recognised" stay distinct; Azure is placed at 20, outside the run of 0 to 12.
    ''' </summary>
    Public Enum SQLServerEdition_Enum
        Edition_NotChecked = -1
        Edition_Unknown = 0
        Edition_Standard = 1
        Edition_Personal = 2
        Edition_Enterprise = 3
        Edition_Developer = 4
        Edition_MSDE = 5
        Edition_CE = 6
        Edition_Beta = 7
        Edition_WorkGroup = 8
        Edition_Express = 9
        Edition_Web = 10
        Edition_Community = 11
        Edition_LocalDb = 12
        Edition_Azure = 20
    End Enum

    ''' <summary>
    ''' As with the edition enum, -1 means not yet checked, and Unknown sits at 11, above the
    ''' numbered service packs.
    ''' </summary>
    Public Enum SQLServerServicePack_Enum
        ServicePack_NotChecked = -1
        ServicePack_RTM = 0
        ServicePack_SP1 = 1
        ServicePack_SP2 = 2
        ServicePack_SP3 = 3
        ServicePack_SP4 = 4
        ServicePack_SP5 = 5
        ServicePack_Unknown = 11
    End Enum

    Public Enum SQLServerArchitecture_Enum
        Architecture_NotChecked = -1
        Architecture_Unknown = 0
        Architecture_32Bit = 1
        Architecture_64Bit = 2
    End Enum

    ''' <summary>
    ''' Members are powers of two, so several object types can be Or-ed into one mask and tested
    ''' with And.
    ''' </summary>
    Public Enum EnumDatabaseObjectInternalType
        ALL_OBJECTS = 0
        AGGREGATE_FUNCTION = &H2
        CHECK_CONSTRAINT = &H4
        DEFAULT_CONSTRAINT = &H8
        FOREIGN_KEY_CONSTRAINT = &H10
        SQL_SCALAR_FUNCTION = &H20
        CLR_SCALAR_FUNCTION = &H40
        CLR_TABLE_VALUED_FUNCTION = &H80
        SQL_INLINE_TABLE_VALUED_FUNCTION = &H100
        INTERNAL_TABLE = &H200
        SQL_STORED_PROCEDURE = &H400
        CLR_STORED_PROCEDURE = &H800
        PLAN_GUIDE = &H1000
        PRIMARY_KEY_CONSTRAINT = &H2000
        RULE = &H2000
        REPLICATION_FILTER_PROCEDURE = &H4000
        SYSTEM_TABLE = &H8000
        SYNONYM = &H10000
        SERVICE_QUEUE = &H20000
        CLR_TRIGGER = &H40000
        SQL_TABLE_VALUED_FUNCTION = &H80000
        SQL_TRIGGER = &H100000
        TABLE_TYPE = &H200000
        USER_TABLE = &H400000
        UNIQUE_CONSTRAINT = &H800000
        VIEW = &H1000000
        EXTENDED_STORED_PROCEDURE = &H2000000
        DATABASE = &H4000000
        SERVER_JOB = &H8000000
        SERVER_JOB_STEP = &H10000000
        SERVER_USER = &H20000000
        CODE_SCRIPT = &H40000000
    End Enum

    Public Enum EnumSQLServerConnectionStringProvider
        ProviderDotNet
        ProviderOleDb
        ProviderNativeClient9
        ProviderNativeClient10
        ProviderNativeClient11
    End Enum

    Public Enum BackwardCompatibility_Enum
        BackwardCompatibility_Disabled = 0
        BackwardCompatibility_SQLServer65 = 1
        BackwardCompatibility_SQLServer7 = 2
        BackwardCompatibility_SQLServer2000 = 3
        BackwardCompatibility_SQLServer2005 = 4
        BackwardCompatibility_SQLServer2008 = 5
        BackwardCompatibility_SQLServer2012 = 6
    End Enum

    ''' <summary>
    ''' Picks one path when more than one copy of a file is found; used only by the two path lookup
    ''' functions below.
    ''' </summary>
    Private Enum FilePathChooseMethodEnum
        ChooseFirstFile
        ChooseLastFile
        ChooseNewestFile
    End Enum

    ''' <summary>
    ''' Caches results of the parent SqlLib's queries per instance; each entry is filled on first
    ''' use or on demand and kept until reloaded, with no expiry based on its load time.
    ''' </summary>
    Public Class SqlLibCache
        ''' <summary>
        ''' DT holds the cached rows, dtInsert the time they were loaded, and Switch the parameter
        ''' they were loaded with, so a request with a different parameter can force a reload.
        ''' </summary>
        Public Structure StructCacheObject
            Dim DT As DataTable
            Dim dtInsert As Date
            Dim Checksum As Long
            Dim Switch As String
        End Structure

        Private ReadOnly _ParentSqlLib As SqlLib
        Private _DatabasesList As New StructCacheObject
        Private _DatabaseObjectChecksumList As New StructCacheObject

        ''' <summary>
        ''' Reloads when nothing is cached, when forced, or when the cached list was built with the
        ''' other system-database choice; for example, a list cached with True has Switch "True", so
        ''' a call with False compares "True" to "False" and reloads. A reload from here always uses
        ''' name ordering.
        ''' </summary>
        Public Function DatabasesList(Optional ForceCleanCache As Boolean = False,
                                             Optional bIncludeSystemDb As Boolean = True) As DataTable
            If _DatabasesList.DT Is Nothing Or ForceCleanCache Or _DatabasesList.Switch <> bIncludeSystemDb.ToString Then
                DatabasesListSet(bIncludeSystemDb)
            End If

            Return _DatabasesList.DT
        End Function
        ''' <summary>
        ''' Replaces the cached list and stamps the load time; Switch stores the Boolean as text
        ''' ("True" or "False") for the comparison in DatabasesList.
        ''' </summary>
        Public Sub DatabasesListSet(Optional bIncludeSystemDb As Boolean = True, Optional orderByName As Boolean = True)
            With _DatabasesList
                .DT = _ParentSqlLib.GetDatabasesList(bIncludeSystemDb, orderByName, 0)
                .dtInsert = Now
                .Switch = bIncludeSystemDb.ToString
            End With
        End Sub
        ''' <summary>
        ''' Looks up the row for the database by its Database column and returns the value in column
        ''' index 1 of the first match; if no row is found, it queries once for that database and
        ''' looks again, and returns 0 when there is still no match.
        ''' </summary>
        Public Function DatabaseObjectsChecksum(WhichDatabase As String) As Long
            Dim dtRows() As DataRow
            Dim result As Long = 0

            With _DatabaseObjectChecksumList
                ' On the first call the table does not exist yet, so it is filled before Select
                ' runs against it.
                If _DatabaseObjectChecksumList.DT Is Nothing Then DatabaseObjectsChecksumSet(WhichDatabase)
                dtRows = .DT.Select("Database='" & WhichDatabase & "'")

                ' Object checksum not present in cache - Go to retrieve it
                If dtRows.Length = 0 Then
                    DatabaseObjectsChecksumSet(WhichDatabase)
                    dtRows = .DT.Select("Database='" & WhichDatabase & "'")
                End If

                If dtRows.Length > 0 Then
                    result = dtRows(0).Item(1)
                End If
            End With

            Return result
        End Function
        ''' <summary>
        ''' Builds the query from a configured template by substituting {db_name} with the database
        ''' name, runs it, and merges the rows into the shared checksum table.
        ''' </summary>
        Public Sub DatabaseObjectsChecksumSet(WhichDatabase As String)
            Dim query As String
            Dim dtResult As DataTable
            query = Config.sql_ObjectsChecksum_SqlServer
            query = Replace(query, "{db_name}", WhichDatabase)

            dtResult = _ParentSqlLib.OpenDataTable(query, "ObjectsChecksum", -1, False, Nothing, False)

            ' Rows for each database share one table. A reload replaces the database's row, so a
            ' lookup reads the newest checksum.
            If _DatabaseObjectChecksumList.DT Is Nothing Then
                _DatabaseObjectChecksumList.DT = New DataTable
            Else
                For Each r As DataRow In _DatabaseObjectChecksumList.DT.Select("Database='" & WhichDatabase & "'")
                    _DatabaseObjectChecksumList.DT.Rows.Remove(r)
                Next
            End If
            ' Merging into the new, empty table on the first load also brings in the result's
            ' columns, which later Select calls on the Database column rely on.
            _DatabaseObjectChecksumList.DT.Merge(dtResult)
        End Sub

        Public Sub New(WhichSqlLib As SqlLib)
            _ParentSqlLib = WhichSqlLib
        End Sub

    End Class

    Public Delegate Sub ConnectionStatusChangedEventHandler(cs As Connection_Status_Enum)
    Public Delegate Sub PermissionWarningEventHandler()
    Public Delegate Sub CancelRequestAcceptedEventHandler(ByVal FunctionName As String, ByVal CancelMessage As String)
    Public Delegate Sub SQLExecutionProgressEventHandler(ByVal Item As Integer, ByVal OutOfItem As Integer, ByVal percent As Integer)
    Public Delegate Sub BulkCopyProgressChangedEventHandler(ByVal TableName As String, ByVal RowsCopied As Long, ByVal TotalRows As Long)


    ''' <summary>
    ''' Returns -1 when the query fails or returns nothing; an empty result makes Rows(0) throw,
    ''' which is caught and reported, so -1 is returned then too.
    ''' </summary>
    Public Function GetNumberOfCpu() As Integer
        Dim query As String
        Dim dtResult As DataTable
        Dim result As Integer = -1

        Try
            query = Config.sql_getNumberOfCPU
            dtResult = OpenDataTable(query, "", -1, False, Nothing, False)
            If Not (dtResult Is Nothing) Then
                result = dtResult.Rows(0).Item("Internal_Value")
            End If
        Catch ex As Exception
            ReportError(ex, "", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns Nothing when the query throws, after reporting the error.
    ''' </summary>
    Public Function getSqlServiceRunningTime() As DataTable
        Dim query As String
        Dim dtResult As DataTable = Nothing

        Try
            query = Config.sql_getSqlServiceRunningTime
            dtResult = OpenDataTable(query, "", -1, False, Nothing, False)
        Catch ex As Exception
            ReportError(ex, "", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try

        Return dtResult
    End Function
    ''' <summary>
    ''' Adds up the index_size_k column over all rows of the unused index list; an empty list gives
    ''' 0, and errors are not caught here.
    ''' </summary>
    Public Function getUnusedIndexesTotalSizeKb() As Long
        Dim dtResult As DataTable
        Dim Result As Long = 0

        dtResult = GetUnusedIndexList(Nothing)
        For Each dr In dtResult.Rows
            Result += dr.item("index_size_k")
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Returns the input name unchanged when the path search finds no match or throws, so callers
    ''' can still try the bare name.
    ''' </summary>
    Private Function GetFileFullPath(filename As String, FilePathChooseMethod As FilePathChooseMethodEnum) As String
        Dim path() As String
        Dim retVal = filename

        Try
            path = findFileInPathEnvironment(filename)
            If path.Count = 1 Then
                retVal = path(0)

            ElseIf path.Count > 1 Then
                ' If more than 1 file is found, let's pick the first based on parameter FilePathChooseMethod
                If FilePathChooseMethod = FilePathChooseMethodEnum.ChooseFirstFile Then
                    retVal = path(0)

                Else
                    If FilePathChooseMethod = FilePathChooseMethodEnum.ChooseLastFile Then
                        retVal = path(path.Count - 1)

                    Else
                        If FilePathChooseMethod = FilePathChooseMethodEnum.ChooseNewestFile Then
                            Dim maxFileVersionIndex As Integer = 0
                            Dim maxFileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(path(0))
                            Dim tmpFileVersion As FileVersionInfo
                            For i As Integer = 1 To path.Count - 1
                                tmpFileVersion = FileVersionInfo.GetVersionInfo(path(i))
                                ' Compares product major version first, then minor; build and
                                ' revision are ignored, and on a tie the earlier path is kept. For
                                ' example, 15.0 beats 14.9, while a second 15.2 after a first 15.2
                                ' leaves the first chosen.
                                If (tmpFileVersion.ProductMajorPart > maxFileVersion.ProductMajorPart) Or
                                    ((tmpFileVersion.ProductMajorPart = maxFileVersion.ProductMajorPart) And
                                    (tmpFileVersion.ProductMinorPart > maxFileVersion.ProductMinorPart)) Then
                                    maxFileVersion = tmpFileVersion
                                    maxFileVersionIndex = i
                                End If

                            Next
                            retVal = path(maxFileVersionIndex)

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ReportError(ex, "sqllib.GetFileFullPath", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Combines matches from the path environment with Ssms.exe files found under matching folders
    ''' in the 32-bit program files directory, then picks one path by the given method; returns an
    ''' empty string when nothing is found or an error occurs.
    ''' </summary>
    Private Function GetFullSSMSPath(FilePathChooseMethod As FilePathChooseMethodEnum) As String
        Const sSSMS = "Ssms.exe"
        Dim path() As String
        Dim retVal As String = ""

        Try
            path = findFileInPathEnvironment(sSSMS)

            ' SSMS.exe in not part of SQL Server 2016
            ' Let's try manually searching for it
            Dim tmppath As String = ProgramFilesx86() & "\"
            Dim dirs As String() = Directory.GetDirectories(tmppath)
            For Each dir As String In dirs
                If dir.Contains("Microsoft SQL Server Management Studio") Then
                    Dim newfile As String = dir & "\Common7\IDE\Ssms.exe"
                    If File.Exists(newfile) Then
                        ' Grows the array by one slot, keeping existing entries, and writes the
                        ' new path into the last slot.
                        ReDim Preserve path(path.Count)
                        path(path.Count - 1) = newfile
                    End If
                End If
            Next

            If path.Count = 1 Then
                retVal = path(0)

            ElseIf path.Count > 1 Then
                ' If more than 1 file is found, let's pick the first based on parameter FilePathChooseMethod
                If FilePathChooseMethod = FilePathChooseMethodEnum.ChooseFirstFile Then
                    retVal = path(0)

                Else
                    If FilePathChooseMethod = FilePathChooseMethodEnum.ChooseLastFile Then
                        retVal = path(path.Count - 1)

                    Else
                        If FilePathChooseMethod = FilePathChooseMethodEnum.ChooseNewestFile Then
                            Dim maxFileVersionIndex As Integer = 0
                            Dim maxFileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(path(0))
                            Dim tmpFileVersion As FileVersionInfo
                            For i As Integer = 1 To path.Count - 1
                                tmpFileVersion = FileVersionInfo.GetVersionInfo(path(i))
                                If (tmpFileVersion.ProductMajorPart > maxFileVersion.ProductMajorPart) Or
                                        ((tmpFileVersion.ProductMajorPart = maxFileVersion.ProductMajorPart) And
                                        (tmpFileVersion.ProductMinorPart > maxFileVersion.ProductMinorPart)) Then
                                    maxFileVersion = tmpFileVersion
                                    maxFileVersionIndex = i
                                End If

                            Next
                            retVal = path(maxFileVersionIndex)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ReportError(ex, "sqllib.GetFileFullPath", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' With tryToLocateFullPath set, the name is first resolved to the path with the highest
    ''' version; returns Nothing when the file does not exist or any step throws.
    ''' </summary>
    Private Function getFileVersion(filename As String, Optional tryToLocateFullPath As Boolean = False) As FileVersionInfo
        Try

            If tryToLocateFullPath Then
                filename = GetFileFullPath(filename, FilePathChooseMethodEnum.ChooseNewestFile)
            End If

            If File.Exists(filename) Then
                Return FileVersionInfo.GetVersionInfo(filename)
            Else
                getFileVersion = Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' A pointer size of 8 means a 64-bit process, and PROCESSOR_ARCHITEW6432 is set for a 32-bit
    ''' process on a 64-bit Windows; either way the x86 program files variable exists. Otherwise the
    ''' system is 32-bit and ProgramFiles is that folder.
    ''' </summary>
    Private Shared Function ProgramFilesx86() As String
        If 8 = IntPtr.Size OrElse (Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"))) Then
            Return Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        End If

        Return Environment.GetEnvironmentVariable("ProgramFiles")
    End Function


    ''' <summary>
    ''' Returns a two-element array: index 0 is the executable path and index 1 the argument string.
    ''' Arguments beyond -nosplash are added only when a server address is set; for example, server
    ''' srv1, database db1 and Windows authentication give " -nosplash  -S srv1 -D db1 -E".
    ''' </summary>
    Public Function GetSSMSLaunchString() As String()
        Dim sSSMSfilename As String = ""
        Dim sSSMSparam As String = ""
        ' Declared with upper bound 1, so both slots exist; if an exception occurs before they are
        ' filled, both stay Nothing.
        Dim retVal(1) As String

        Try
            ' If maps a Nothing path to an empty string so index 0 is never Nothing on the normal
            ' path.
            sSSMSfilename = If(GetFullSSMSPath(FilePathChooseMethodEnum.ChooseNewestFile), "")
            sSSMSparam &= " -nosplash "

            With Settings
                If Not .Server_Address Is Nothing Then
                    sSSMSparam &= " -S " & .Server_Address
                    If Not .Database Is Nothing Then
                        sSSMSparam &= " -D " & .Database
                    End If

                    ' If SQL Server Authentication is used
                    If .Authentication_Type = Authentication_Type_Enum.Authentication_Type_Windows Then
                        sSSMSparam &= " -E"

                    Else
                        sSSMSparam &= " -U " & .Username & " -P "

                    End If
                End If
            End With

            retVal(0) = sSSMSfilename
            retVal(1) = sSSMSparam

        Catch ex As Exception
            ReportError(ex, "", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Returns one string holding the executable path followed by its switches, or an empty string
    ''' when no server address is set; with SQL authentication the username and password are
    ''' appended.
    ''' </summary>
    Public Function GetProfilerLaunchString()
        Dim retVal As String = ""

        If Not Settings.Server_Address Is Nothing Then
            Try
                retVal = GetFileFullPath("profiler.exe", FilePathChooseMethodEnum.ChooseNewestFile)
                With Settings
                    ' Add Server name
                    retVal &= " /S " & .Server_Address

                    ' Add database name
                    retVal &= " /D " & .Database

                    ' Add template name
                    retVal &= " /T NonExistingTemplate "

                    ' If SQL Server Authentication is used
                    If .Authentication_Type = Authentication_Type_Enum.Authentication_Type_Windows Then
                        retVal &= " /E"

                    Else
                        retVal &= " /U " & .Username & " /P " & .Password

                    End If
                End With

            Catch ex As Exception
                ReportError(ex, "", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            End Try
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Each result set from the reader becomes one table in the DataSet, named r0, r1 and so on in
    ''' order; a timeout of -1 means the configured Settings.QueryTimeout is used.
    ''' </summary>
    Public Function OpenDataSet(ByVal SQLText As String, Optional ByVal ReturnTableName As String = "", Optional ByVal QueryTimeOut As Integer = -1, Optional ByVal ThrowException As Boolean = False) As System.Data.DataSet
        '===========================================
        ' Execute specified command and retrieve a datareader
        Dim dsResult As DataSet

        dsResult = New DataSet
        If QueryTimeOut = -1 Then QueryTimeOut = Settings.QueryTimeout

        Dim myConnection As SqlConnection = OpenConnection(True)

        'Execute query
        Dim myCommand As SqlCommand = New SqlCommand(SQLText, myConnection)
        myCommand.CommandTimeout = QueryTimeOut
        Dim dr As SqlDataReader = myCommand.ExecuteReader()
        Dim tableCount As Integer = 0

        'Cycle through results and add each table to the dataset
        Do While Not dr.IsClosed
            Dim dt As DataTable = New DataTable
            dt.TableName = "r" & tableCount
            dt.Load(dr)
            dsResult.Tables.Add(dt)
            dt = Nothing
            tableCount += 1
        Loop

        myCommand.Dispose()
        Return dsResult
    End Function

    ''' <summary>
    ''' Tries xp_fixeddrives first and falls back to a configured query when that call throws or
    ''' returns no rows; on any later failure the error is reported and whatever result holds at
    ''' that point is returned.
    ''' </summary>
    Public Function GetDiskFreeSpace(Optional specificDrive As String = Nothing) As DataTable
        Dim result As DataTable = Nothing

        Try
            ' Get the list of available disk together with their free space
            ' Some limitations: run on SQL Server running on Windows - Don't run on security restricted SQL Server (xp_fixeddrive is disabled)
            ' Failsafe: run substitute SQL statement ( ?!?! for all other cases ?!?! ) Automatic switch to OS inquiry
            Try
                result = OpenDataTable("exec master..xp_fixeddrives", "", -1, False, Nothing, False)
            Catch ex As Exception
                ReportError(ex, "GetDiskFreeSpace", LogSeverity_Enum.LogSeverity_Warning, False, "Falling back to other option")
            End Try

            ' Let's run Fail-safe in case of listed limitations
            If (result Is Nothing) OrElse (result.Rows.Count = 0) Then
                Dim query As String = Config.sql_GetDrivesTotalFreeSpace
                result = OpenDataTable(query, "", -1, False, Nothing, False)
            End If

            If Not (specificDrive Is Nothing) Then
                ' Both queries must expose a "drive" column. The matching row is copied into an
                ' empty clone; if no row matches, selected(0) throws and the caller gets the empty
                ' clone.
                Dim selected() As DataRow = result.Select("drive='" & specificDrive & "'")
                result = result.Clone()
                result.ImportRow(selected(0))
            End If

        Catch ex As Exception
            ReportError(ex, "sqlLib.GetDiskFreeSpace", LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only DBNull is replaced; Nothing and every other value, including an empty string, are
    ''' returned unchanged.
    ''' </summary>
    Public Function IsNullDb(nullCheckValue, ReplacementValue)
        Dim returnValue = nullCheckValue

        If IsDBNull(returnValue) Then returnValue = ReplacementValue
        Return returnValue

    End Function

    ''' <summary>
    ''' Splits the string on ";" and each part on "=", lowercasing the key but keeping the value's
    ''' case. An empty part ends parsing, so a trailing ";" simply stops the loop; a part with no
    ''' "=" throws, which is reported as a warning, and parsing moves on. For example,
    ''' "Server=srv1;Database=db1;User Id=app;Password=x;" gives address srv1, database db1, SQL
    ''' authentication, username app and password x.
    ''' </summary>
    Public Function ConnectionStringToSqlSettings(connString As String,
                                                  Optional ByVal serverType As SQLLibConnectionSettings.Server_Type_Enum = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer) _
                                                  As SQLLibConnectionSettings
        Dim result As SQLLibConnectionSettings
        Dim tmpSettings As String() = connString.Split(";")

        result = New SQLLibConnectionSettings
        With result
            .Server_Type = serverType

            For Each setting In tmpSettings
                Try
                    Select Case setting
                        Case ""
                            Exit For
                        Case Else
                            Dim key As String = setting.Split("=")(0).ToLower
                            Dim value As String = setting.Split("=")(1)
                            Select Case key
                                Case "data source"
                                    .Server_Address = value
                                Case "server"
                                    .Server_Address = value
                            End Select

                            ' Authentication is set by whichever relevant key comes last: a user
                            ' or password key after Integrated Security switches back to SQL
                            ' authentication, and the reverse order ends with Windows
                            ' authentication.
                            If ((key = "integrated security") Or (key = "trusted_connection")) And
                                (value.ToLower = "true" Or value.ToLower = "yes" Or value.ToLower = "sspi") Then
                                .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_Windows
                            End If

                            Select Case key
                                Case "username"
                                    .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL
                                    .Username = value
                                Case "user id"
                                    .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL
                                    .Username = value
                                Case "uid"
                                    .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL
                                    .Username = value
                            End Select

                            ' A driver value containing PostgreSQL (case-sensitive) overrides the
                            ' serverType passed in.
                            If (key = "driver") And
                                (value.Contains("PostgreSQL")) Then
                                serverType = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL
                                .Server_Type = serverType
                            End If

                            If key = "password" Or key = "pwd" Then
                                .Authentication_Type = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL
                                .Password = value
                            End If


                            Select Case key
                                Case "database"
                                    .Database = value
                                Case "initial catalog"
                                    .Database = value
                            End Select

                            ' The value must match DBMSSOCN exactly, in upper case, to select
                            ' TCP/IP.
                            If (key = "library") AndAlso
                            (value = "DBMSSOCN") Then
                                .Server_Protocol = SQLLibConnectionSettings.Server_Protocol_Enum.adProtocolTCPIP
                            End If

                            If key = "multipleactiveresultsets" Then
                                .Use_Mars = (value.ToLower = "true")
                            End If

                            If ((key = "asynchronous processing") And (value.ToLower = "true")) Then
                                .AsyncConnection = True
                            End If

                            If key = "failover partner" Then
                                .FailoverPartner = value
                            End If
                    End Select

                Catch ex As Exception
                    ReportError(ex, "ConnectionStringToSqlSettings", LogSeverity_Enum.LogSeverity_Warning, False, "Bad String: " & setting)
                End Try


            Next
        End With
        Return result
    End Function

    ''' <summary>
    ''' Runs the configured object query either on the current database or across all databases
    ''' through OpenDataTableOnAllDatabases.
    ''' </summary>
    Public Function GetObjects(ByVal bRunOnAllDatabases As Boolean) As DataTable
        Dim query As String = Config.sql_GetObjects
        Dim dtResult As DataTable = Nothing
        If Not bRunOnAllDatabases Then
            dtResult = OpenDataTable(query, "listObjects", -1, False, Nothing, False)
        Else
            dtResult = OpenDataTableOnAllDatabases(query, "listObjects", -1, False, True, False)
        End If

        Return dtResult
    End Function

    ''' <summary>
    ''' Builds an empty DataTable whose columns mirror a reader schema table: hidden columns are
    ''' skipped, and each kept column takes its name, type, nullability and ordinal from its schema
    ''' row. For example, the columns ID, Name and id become ID, Name and id_1.
    ''' </summary>
    Public Function ConvertSchemaTableToDataTable(dtSchemaTable As DataTable, Optional AvoidDuplicateColumnNames As Boolean = True) As DataTable
        Dim result As New DataTable
        Dim logicalColumnName As String = ""
        Dim dictLogicalColumnName As Dictionary(Of String, Integer) = Nothing

        For Each oCol As DataRow In dtSchemaTable.Rows
            If oCol("IsHidden") = False Then
                logicalColumnName = oCol("ColumnName")

                ' Check if we have column collisions (that is, two columns, coming from different tables, but having the
                ' same name in the final composite ResultSet. In such collisions, the first one is left
                ' intact, while any subsequent duplicate column is named as ColumnName_n where n
                ' is a increasing number. Collision detection is case insensitive.
                If AvoidDuplicateColumnNames Then
                    If dictLogicalColumnName Is Nothing Then dictLogicalColumnName = New Dictionary(Of String, Integer)
                    If Not dictLogicalColumnName.ContainsKey(logicalColumnName.ToLower) Then
                        dictLogicalColumnName.Add(logicalColumnName.ToLower, 0)
                    Else
                        dictLogicalColumnName(logicalColumnName.ToLower) += 1
                        logicalColumnName &= $"_{dictLogicalColumnName(logicalColumnName.ToLower)}"
                    End If
                End If
                Dim col As New DataColumn(logicalColumnName)
                col.DataType = oCol("DataType")
                col.AllowDBNull = oCol("AllowDbNull")
                result.Columns.Add(col)
                ' The column is added first and then moved to the ordinal given in the schema,
                ' because SetOrdinal works only on a column already in the table.
                col.SetOrdinal(oCol("ColumnOrdinal"))
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Serializes the current settings with a serializer built for their runtime type, then rewinds
    ''' the stream so ReadToEnd starts at the beginning rather than at the end of the written data.
    ''' </summary>
    Public Function SerializeSettingsAsXml() As String
        Dim xmlSerializer As New XmlSerializer(_Settings.GetType)
        Dim xmlStream As MemoryStream = New MemoryStream

        xmlSerializer.Serialize(XmlWriter.Create(xmlStream), _Settings)
        xmlStream.Flush()
        xmlStream.Seek(0, SeekOrigin.Begin)
        Dim reader As New StreamReader(xmlStream)

        Return reader.ReadToEnd
    End Function
    ''' <summary>
    ''' Encodes the XML as UTF-8 bytes and then as Base64; DeSerializeSettingsFromBase64 reverses
    ''' these steps.
    ''' </summary>
    Public Function SerializeSettingsAsBase64String() As String
        Dim xmlString As String = SerializeSettingsAsXml()
        Dim base64String As String

        base64String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(xmlString))
        Return base64String
    End Function
    ''' <summary>
    ''' Uses the runtime type of the current settings for the serializer and casts the result back
    ''' to SQLLibConnectionSettings.
    ''' </summary>
    Public Function DeSerializeSettingsFromXml(ByVal xmlString As String) As SQLLibConnectionSettings
        Dim xmlStream As MemoryStream
        Dim xmlSerializer As XmlSerializer

        xmlSerializer = New XmlSerializer(_Settings.GetType)
        xmlStream = New MemoryStream(Encoding.UTF8.GetBytes(xmlString))
        Return CType(xmlSerializer.Deserialize(xmlStream), SQLLibConnectionSettings)
    End Function
    ''' <summary>
    ''' Invalid Base64 input makes FromBase64String throw FormatException, which is not caught here.
    ''' </summary>
    Public Function DeSerializeSettingsFromBase64(ByVal base64String As String) As SQLLibConnectionSettings
        Dim xmlBytes As Byte()
        Dim xmlString As String

        xmlBytes = Convert.FromBase64String(base64String)
        xmlString = Encoding.UTF8.GetString(xmlBytes)
        Return DeSerializeSettingsFromXml(xmlString)
    End Function
    ''' <summary>
    ''' Drops the Config and ThreadCollection references only when called with disposing True.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Config = Nothing
            ThreadCollection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so every reference field is shared with the original
    ''' except Settings, which is replaced with the result of Settings.Clone.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim result As SqlLib

        result = Me.MemberwiseClone
        result.Settings = Me.Settings.Clone

        Return result
    End Function
End Class
