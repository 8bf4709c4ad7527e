' Partial SqlLib members that check and list database catalog objects across SQL Server, LocalDb,
' MySQL, PostgreSQL, Oracle and Firebird, and map .NET DataTable column types to each server's SQL
' type names. Most methods branch on Settings.Server_Type, so that value must be set before they
' are called. SQL Server and LocalDb go through SqlClient or OpenDataTable, Oracle through the
' OleDb helpers, and most other servers through the ODBC helpers. The catalog readers catch
' errors, pass them to ReportError, and return Nothing, 0 or False instead of throwing.
' ExecuteCommand can rethrow a command error, and ExecuteCommandOnAllDatabases rewrites
' Settings.Database and the stored connection string for each database it visits.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports GalteZa.Common
Imports Newtonsoft.Json


Partial Public Class SqlLib
    ''' <summary>
    ''' The status and server-detail fields start at their Unknown or NotChecked enum members and at
    ''' empty strings, so nothing has been detected when an instance is built.
    ''' </summary>
    Protected _CurrentConnectionStatus As Connection_Status_Enum = Connection_Status_Enum.Connection_Status_Unknown
    Private _LastConnectionStatusString As String = ""
    ''' <summary>
    ''' The settings object is created when the field is initialized, so _Settings is not Nothing
    ''' even when the parameterless constructor is used.
    ''' </summary>
    Private _Settings As SQLLibConnectionSettings = New SQLLibConnectionSettings
    Private _TableName As String = ""
    Private _SQLServerVersion As SQLServerVersion_Enum = SQLServerVersion_Enum.Version_SQL_Server_NotChecked
    Private _SQLServerArchitecture As SQLServerArchitecture_Enum = SQLServerArchitecture_Enum.Architecture_Unknown
    Private _SQLServerEdition As SQLServerEdition_Enum = SQLServerEdition_Enum.Edition_Unknown
    Private _SQLServerServicePack As SQLServerServicePack_Enum = SQLServerServicePack_Enum.ServicePack_NotChecked
    Private _SQLServerVersionString As String = ""
    Private _SQLServerRawVersion As String = ""
    Private _MaxNumberOfThreads As Integer = 5
    Private _FetchingSQLServerEdition As Boolean = False

    ''' <summary>
    ''' Each constructor builds ThreadCollection and a SqlLibCache that is handed this instance, so
    ''' the cache can call back into the library.
    ''' </summary>
    Public Sub New()
        ThreadCollection = New List(Of System.Threading.Thread)
        _cache = New SqlLibCache(Me)
    End Sub

    ''' <summary>
    ''' Besides the common setup, this overload keeps the logger and wraps it in a DLProjectWrapper.
    ''' </summary>
    Public Sub New(LoggerObject As DLLogger)
        ThreadCollection = New List(Of System.Threading.Thread)
        _cache = New SqlLibCache(Me)
        ProjectWrapper = New DLProjectWrapper(LoggerObject)
        Me.LoggerObject = LoggerObject
    End Sub

    ''' <summary>
    ''' The connection string is parsed into Settings with the server type fixed to SQL Server, and
    ''' the raw string is also kept in _ConnectionString.
    ''' </summary>
    Public Sub New(connectionString As String)
        ThreadCollection = New List(Of System.Threading.Thread)
        _cache = New SqlLibCache(Me)
        Me.Settings = ConnectionStringToSqlSettings(connectionString, SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer)
        _ConnectionString = connectionString
    End Sub

    Public Function ObjectExists(sObjectName As String) As Boolean
        Dim sSQL As String = ""
        Dim result As Object = Nothing
        ' A server-specific statement is used when one exists; otherwise this falls back to a
        ' sysobjects lookup, which only suits SQL Server-style catalogs.
        sSQL = GetSQLStatementByType("sql_objectExists")
        If sSQL = "" Then
            sSQL = "SELECT * FROM sysobjects WHERE name='{object_name}'"
        End If
        Try
            ' Oracle and Firebird are matched in upper case here, so a mixed-case name becomes its
            ' upper-case form before it is substituted.
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                sObjectName = sObjectName.ToUpper
            End If
            ' Single quotes in the name are doubled before substitution, so O'Brien is inserted as
            ' O''Brien and stays inside the literal.
            sSQL = Replace(sSQL, "{object_name}", Replace(sObjectName, "'", "''"))
            sSQL = Replace(sSQL, "{database}", Settings.Database)
            result = Me.ExecuteCommand_GetSingleResult(sSQL)
            ' For Oracle, a returned "0" is turned into Nothing, and for Firebird a returned "-1"
            ' is; both are then read as "does not exist".
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                If Not result Is Nothing Then
                    If result = "0" Then
                        result = Nothing
                    End If
                End If
            End If
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                If Not result Is Nothing Then
                    If result = "-1" Then
                        result = Nothing
                    End If
                End If
            End If
        Catch myex As Exception
            ' Any failure, including a connection error, is logged and reported as "not found"
            ' instead of being thrown.
            ReportError(myex, "ObjectExists", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            Return False
        End Try
        ' For every server, a result of Nothing or a result whose text is "0" means absent, and
        ' any other value means the object exists.
        If result Is Nothing Then Return False
        If result.ToString = "0" Then Return False
        Return True
    End Function
    Public Function TableSizeKB(TableName As String) As Long
        ' sp_spaceused is a SQL Server procedure, so this method does not branch on the server
        ' type.
        Dim sSQL As String = "sp_spaceused '" & Replace(TableName, "'", "''") & "'"
        Dim retVal As Long = 0
        Try
            Using DT As DataTable = OpenDataTable(sSQL, "", -1, False, Nothing, False)
                ' The "reserved" column holds text such as "1208 KB", and dropping " KB" leaves
                ' 1208 for CLng. On any error the method returns 0.
                retVal = CLng(Replace(DT.Rows(0)("reserved").ToString, " KB", ""))
            End Using
        Catch myex As Exception
            ReportError(myex, "TableSizeKB", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return retVal
    End Function
    Public Function ExecuteCommand(SQLText As String, Optional ignoreErrors As Boolean = False) As Boolean
        Dim RetVal As Boolean = False

        ' SQL Server and LocalDb run the text on a new SqlConnection that is opened for this call.
        ' This branch returns from inside its Try in every case, so it never reaches the Oracle or
        ' ODBC calls below.
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
            Dim conn As SqlConnection
            Dim oCmd As SqlCommand
            Try
                conn = New SqlConnection(ConnectionString)
                conn.Open()
                oCmd = New SqlCommand(SQLText, conn)
                oCmd.CommandTimeout = Settings.QueryTimeout
                Me.WriteDebug("Executing: " & SQLText, DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "ExecuteCommand")
                Try
                    oCmd.ExecuteReader()
                    RetVal = True
                Catch ex As Exception
                    RetVal = False
                    ' With ignoreErrors the failure is only logged as a warning and False is
                    ' returned. Otherwise the exception is rethrown; the outer handler catches
                    ' only DataException, so the error reaches the caller after Finally closes the
                    ' connection.
                    If Not ignoreErrors Then
                        Throw
                    Else
                        ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Warning, False, Nothing)
                    End If
                End Try
                conn.Close()
                Return RetVal
            Catch myException As DataException
                Me.WriteToLog(myException.Message, DLLogger.LogSeverity_Enum.LogSeverity_Error, "")
                Return False
            Finally
                ' Also reached when the command's error is rethrown.
                If conn IsNot Nothing Then conn.Close()
                oCmd = Nothing
                conn = Nothing
            End Try
        End If
        ' Oracle runs through OleDb, and every remaining server type runs through ODBC.
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
            Return Me.ExecuteCommand_OleDb(SQLText)
        End If
        Return Me.ExecuteCommand_odbc(SQLText)
    End Function

    ''' <summary>
    ''' Builds a map from database name to the success of the statement in that database, and
    ''' {db_name} in the text is replaced by each name.
    ''' </summary>
    Public Function ExecuteCommandOnAllDatabases(SQLText As String) As Dictionary(Of String, Boolean)
        Dim Result As New Dictionary(Of String, Boolean)
        Dim databaseSql As String = ""
        Dim lastResult As Boolean = False

        For i = 0 To Cache.DatabasesList(False, True).Rows.Count - 1
            ' Settings.Database and _ConnectionString are overwritten for each database and are
            ' not restored, so afterwards the instance points at the last database in the list.
            Settings.Database = CType(Cache.DatabasesList(False, True).Rows(i)("DBName"), String)
            _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
            databaseSql = Replace(SQLText, "{db_name}", Settings.Database)
            ' ignoreErrors is False here, so a failing database throws out of the loop and no
            ' dictionary is returned.
            lastResult = ExecuteCommand(databaseSql, False)
            ' Dictionary.Add throws if the list holds the same database name twice.
            Result.Add(Settings.Database, lastResult)
        Next
        Return Result
    End Function
    Public Function getAllDatabasesSize(Optional excludeSystemDatabases As Boolean = True) As DataTable
        Dim dt As DataTable = Nothing
        Try
            dt = OpenDataTable(Config.sql_GetAllDatabasesSize, "", -1, False, Nothing, False)
            ' An empty result from the main size query triggers the permission-override variant of
            ' the query.
            If dt.Rows.Count = 0 Then
                dt = OpenDataTable(Config.sql_GetAllDatabasesSize_permissionOverride, "", -1, False, Nothing, False)
            End If
            If excludeSystemDatabases Then
                ' The matching rows are collected with Select first and removed afterwards,
                ' because removing rows while enumerating dt.Rows would break the enumeration.
                Dim rws() As DataRow = dt.Select("dbname IN ('master','model','msdb','tempdb')")
                For Each r As DataRow In rws
                    dt.Rows.Remove(r)
                Next
            End If
        Catch ex As Exception
            ' On error the table read so far is returned, which can be Nothing or a table from
            ' which only some system rows were removed.
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return dt
    End Function
    Public Function GetDatabaseProperties() As DataTable
        Dim dt As DataTable = Nothing
        Try
            dt = OpenDataTable(Config.sql_GetDatabaseProperties, "", -1, False, Nothing, False)
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return dt
    End Function
    Public Function GetAllDatabasesProperties(Optional excludeSystemDatabases As Boolean = True) As DataTable
        Dim dt As DataTable = Nothing
        Try
            dt = OpenDataTable(Config.sql_GetDatabaseProperties_All, "", -1, False, Nothing, False)
            If excludeSystemDatabases Then
                ' This filter uses the Database_name column, while the size list uses dbname,
                ' because each query returns its own column names.
                Dim rws() As DataRow = dt.Select("Database_name IN ('master','model','msdb','tempdb')")
                For Each r As DataRow In rws
                    dt.Rows.Remove(r)
                Next
            End If

        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return dt
    End Function
    Public Function GetDatabasesList(Optional bIncludeSystemDB As Boolean = True, Optional sortByTableName As Boolean = False, Optional numberOfRetry As Integer = 0) As DataTable
        Dim RetDT As DataTable = Nothing
        Try
            Dim sSQL As String = GetSQLStatementByType("sql_GetDataBases")
            ' The system-database filter is appended only for Server_Type_SQLServer, so LocalDb
            ' and other servers always include their system databases.
            If Not bIncludeSystemDB And Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Then
                sSQL &= " where [name] NOT IN ('master','msdb','model','tempdb','distribution','ReportServer','ReportServerTempDB')"
            End If
            ' ORDER BY is appended after any WHERE clause, which keeps the generated SQL in valid
            ' order.
            If sortByTableName Then sSQL &= " ORDER BY name"
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                RetDT = OpenDataTable(sSQL, "", -1, False, Nothing, False)

            Else
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                    RetDT = OpenDataTableODBC(sSQL, "", -1, False)
                Else
                    If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                        RetDT = OpenDataTableODBC(sSQL, "", -1, False)
                    Else
                        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                            RetDT = OpenDataTableOleDb(sSQL, "", -1, False)
                        Else
                            RetDT = OpenDataTable(sSQL, "", -1, False, Nothing, False)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ReportError(ex, "GetDatabasesList", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            ' A failure retries recursively with a 10 ms pause, up to 5 retries (6 attempts in
            ' all). If every attempt fails, Nothing is returned.
            If numberOfRetry < 5 Then
                numberOfRetry += 1
                WriteDebug("Retry #" & numberOfRetry, DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "")
                System.Threading.Thread.Sleep(10)
                RetDT = GetDatabasesList(bIncludeSystemDB, sortByTableName, numberOfRetry)
            End If

        End Try
        Return RetDT
    End Function
    Public Function ConvertDataTableTypeToSQL(stDTType As String, MaxLength As Integer) As String
        Dim stRet As String = ""
        Dim sizeAsString As String = ""
        ' "System.Int32" becomes "Int32", so both full and short .NET type names match the cases
        ' below. An unmatched type returns an empty string.
        stDTType = Replace(stDTType, "System.", "")
        Select Case stDTType
            Case "Int64", "UInt64"
                stRet = "BIGINT"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "NUMBER(19)"
            Case "Int32", "UInt32"
                stRet = "INT"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "NUMBER(10)"
            Case "Int16", "UInt16"
                stRet = "SMALLINT"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "NUMBER(6)"
            Case "TimeSpan"
                ' SQL Server and LocalDb get Time, and every other server gets TIMESPAN.
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                    stRet = "Time"
                Else
                    stRet = "TIMESPAN"
                End If
            Case "Boolean"
                stRet = "BIT"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "CHAR(1)"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then stRet = "BOOLEAN"
            Case "DateTime"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                    stRet = "DATETIME"
                Else
                    stRet = "TIMESTAMP"
                End If
            Case "Double", "Single"
                stRet = "FLOAT"
                ' MySQL's FLOAT is single precision; DOUBLE keeps a Double's value.
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then stRet = "DOUBLE"
            Case "Decimal"
                stRet = "FLOAT"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then stRet = "DOUBLE"
                ' Oracle maps Decimal, Money, Int16 and Boolean to fixed NUMBER or CHAR sizes, and
                ' these are the strings that ConvertDataTableTypeToSQLTypeAndSize later splits.
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "NUMBER(6)"
            Case "Money"
                stRet = "MONEY"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "NUMBER(6)"
            Case "Bytes", "Binary"
                stRet = "BINARY"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "BLOB"
            Case "Chars", "String"
                sizeAsString = MaxLength.ToString
                ' A length of -1 or over 4000 becomes "max". On SQL Server 255 gives "NVARCHAR
                ' (255)" and 5000 gives "NVARCHAR (max)"; on Oracle 5000 gives "NVARCHAR2 (max)".
                If sizeAsString = "-1" Or MaxLength > 4000 Then
                    sizeAsString = "max"
                End If
                ' Only PostgreSQL ignores the length and always uses TEXT, and servers not named
                ' in this branch get VARCHAR with the computed size.
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                    stRet = "NVARCHAR (" & sizeAsString & ")"
                    ' MySQL has no NVARCHAR (max); LONGTEXT holds text of any length.
                    If sizeAsString = "max" And Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then stRet = "LONGTEXT"
                Else
                    If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                        stRet = "NVARCHAR2 (" & sizeAsString & ")"
                    Else
                        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                            stRet = "TEXT"
                        Else
                            stRet = "VARCHAR (" & sizeAsString & ")"
                        End If
                    End If
                End If
            Case "Byte"
                stRet = "TINYINT"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "NUMBER(1)"
            ' Byte[] uses the same -1 or over-4000 rule as strings, and the VARBINARY form is the
            ' same for every server.
            Case "Byte[]"
                sizeAsString = MaxLength.ToString
                If sizeAsString = "-1" Or MaxLength > 4000 Then
                    sizeAsString = "max"
                End If

                stRet = "VARBINARY (" & sizeAsString & ")"
            Case "Guid"
                stRet = "UNIQUEIDENTIFIER"
                ' For a Guid, SQL Server and Firebird keep UNIQUEIDENTIFIER, while Oracle, MySQL
                ' and PostgreSQL store it as a 40-length raw or character column.
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                    stRet = "RAW(40)"
                Else
                    If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                        stRet = "NVARCHAR(40)"
                    Else
                        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                            stRet = "VARCHAR(40)"
                        End If
                    End If
                End If
            Case "Xml"
                stRet = "XML"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "XMLType"

            Case "Object"
                stRet = "SQL_VARIANT"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then stRet = "anydata()"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then stRet = "nvarchar(4000)"
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then stRet = "nvarchar(4000)"

        End Select
        Return stRet
    End Function
    ''' <summary>
    ''' Splits the mapped type at the first parentheses. "NUMBER(10)" gives DataType "NUMBER" and
    ''' DataLength 10, and a type without a numeric length, such as "NVARCHAR (max)", gives
    ''' DataLength -1.
    ''' </summary>
    Public Function ConvertDataTableTypeToSQLTypeAndSize(stDTType As String, MaxLength As Integer) As StructSQLDataType
        Dim RetVal As New StructSQLDataType
        Dim st As String = ConvertDataTableTypeToSQL(stDTType, MaxLength)
        ' Only a "(" after the first character counts, because openingPos must be greater than
        ' zero.
        Dim openingPos As Integer = st.IndexOf("(")
        If openingPos > 0 Then
            RetVal.DataType = Trim(Left(st, openingPos))
            Dim closingPos As Integer = st.IndexOf(")")
            ' The text between the parentheses must be numeric. "NVARCHAR (max)" gives DataType
            ' "NVARCHAR" and -1, and "anydata()" has an empty span, so it gives "anydata" and -1.
            If closingPos > openingPos AndAlso IsNumeric(st.Substring(openingPos + 1, closingPos - openingPos - 1)) Then
                RetVal.DataLength = CInt(st.Substring(openingPos + 1, closingPos - openingPos - 1))
            Else
                RetVal.DataLength = -1
            End If
        Else
            RetVal.DataType = st
            RetVal.DataLength = -1
        End If
        Return RetVal
    End Function
    Friend Function wrapString(st As String, Optional ByVal char1 As String = "[", Optional char2 As String = "]") As String
        ' Every listed server replaces the default brackets with quote characters: MySQL uses
        ' double quotes, and the others use single quotes. Only an unlisted server type keeps "["
        ' and "]".
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
            char1 = """"
            char2 = """"
            ' MySQL reads a backslash in a quoted literal as an escape, so it is doubled.
            st = st.Replace("\", "\\")
        Else
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                char1 = "'"
                char2 = "'"
            Else
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                    char1 = "'"
                    char2 = "'"
                Else
                    If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                        char1 = "'"
                        char2 = "'"
                    End If
                End If
            End If
        End If
        ' The returned text is the opening character, then the QUOTENAME result for the text and
        ' that character, then the closing character.
        st = char1 & QUOTENAME(st, char1) & char2
        Return st
    End Function
    Public Function WrapTableOrFieldName(tname As String) As String
        Dim sRet As String = tname
        Dim char1 As String = "["
        Dim char2 As String = "]"
        ' Identifier delimiters differ from the literal quotes in wrapString: backticks for MySQL,
        ' double quotes for PostgreSQL, brackets by default, and none for Oracle or Firebird.
        If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
            char1 = "`"
            char2 = "`"
        Else
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                char1 = """"
                char2 = """"
            Else
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle Then
                    char1 = ""
                    char2 = ""
                Else
                    If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                        char1 = ""
                        char2 = ""
                    End If
                End If
            End If
        End If

        ' With empty delimiters, String.Contains("") is True, so Oracle and Firebird names come
        ' back unchanged. A name that already holds a delimiter is also left unchanged.
        If Not tname.Contains(char1) And Not tname.Contains(char2) Then
            If Not sRet.Contains(".") Then
                sRet = char1 & tname & char2
            Else
                ' Only the part after the last dot is wrapped. On SQL Server, "dbo.Orders" has pos
                ' 3, so Left gives "dbo." and Right takes 10-3-1 = 6 characters, which gives
                ' "dbo.[Orders]".
                Dim pos As Integer = sRet.LastIndexOf(".")
                sRet = Left(tname, pos + 1)
                sRet &= char1
                sRet &= Right(tname, Len(tname) - pos - 1)
                sRet &= char2
            End If
        End If
        Return sRet
    End Function
    Public Function GetDataTableColumnTypes(DTInput As DataTable, Optional bIsGetSchemaTable As Boolean = False) As List(Of String)
        Dim retList As New List(Of String)
        Dim dt As DataTable = DTInput
        If Not bIsGetSchemaTable Then
            For Each c As System.Data.DataColumn In dt.Columns
                ' In DataTable mode each column's .NET type is mapped with a length of 0, so
                ' string and byte-array columns get that length in their SQL text.
                retList.Add(ConvertDataTableTypeToSQL(c.DataType.ToString, 0))
            Next
        Else
            For Each r As DataRow In dt.Rows
                ' In schema-table mode, hidden columns are skipped and the server's own
                ' DataTypeName is kept, not a mapped type.
                If r("IsHidden") = False Then
                    Dim type As String = CStr(r("DataTypeName"))
                    ' Any type name containing hierarchyid, geography or geometry is reduced to
                    ' that bare name, so qualified variants collapse into one entry.
                    If type.Contains("hierarchyid") Then type = "hierarchyid"
                    If type.Contains("geography") Then type = "geography"
                    If type.Contains("geometry") Then type = "geometry"
                    retList.Add(type)
                End If
            Next
        End If

        ' Duplicates are removed, so the list holds distinct type names and not one entry per
        ' column; its count and positions do not line up with the input columns.
        retList = retList.Distinct.ToList
        Return retList
    End Function



End Class
