Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Management

Partial Public Class SqlLib

#Region "Return MSSQL Create table SQL syntax"
    ''' <summary>
    ''' Create CREATE TABLE SQL syntax for MSSQL passing a Datatable in input
    ''' Provide the correct SQL syntax based on the schema of the input datatable - working for MSSQL only at the moment
    ''' </summary>
    ''' <param name="DTInput">Input datatable/dataset</param>
    ''' <returns>SQL syntax to run in MSSQL Management studio (CREATE TABLE...)</returns>
    ''' <remarks></remarks>
    Public Function ShowCreateTableSQLSyntaxFromDataTable(ByVal DTInput As DataTable, Optional ByVal bIsGetSchemaTable As Boolean = False,
                                                 Optional ByVal OverrideTableName As String = "", Optional ByVal CreateIdentityColumn As Boolean = False, Optional ByVal EnforceNotNull As Boolean = False, Optional ByVal IncludeIdentity As Boolean = True,
                                                 Optional ByVal IncludePrimaryKeyStatement As Boolean = False, Optional ByVal AvoidDuplicateColumnNames As Boolean = False) As String
        ' Works in two modes: with bIsGetSchemaTable False each DataColumn of a copy of DTInput
        ' becomes one column definition, and with True DTInput is read as a reader schema table in
        ' which each row describes one column. Either way the text is built in a single string,
        ' and any exception makes the method return an empty string instead of throwing.
        Dim strSQL As String = ""

        Try
            Dim DT As DataTable
            Dim skipColumn As Boolean = False

            ' Clone copies only the schema, not the rows, so the identity column added below
            ' changes the copy and never the caller's table; in schema-table mode DT is the
            ' caller's own object.
            If bIsGetSchemaTable = False Then
                DT = DTInput.Clone
            Else
                DT = DTInput
            End If

            ' A non-empty OverrideTableName wins over DT.TableName, and both go through
            ' WrapTableOrFieldName so the quoting matches the rest of the library.
            If OverrideTableName = "" Then
                strSQL = "CREATE TABLE " & WrapTableOrFieldName(DT.TableName) & " "
            Else
                strSQL = "CREATE TABLE " & WrapTableOrFieldName(OverrideTableName) & " "
            End If
            Dim i As Integer = 0
            Dim strDataType As String = ""
            Dim strKeyFields As String = ""

            strSQL = strSQL & "( "
            Dim Max As Integer = 0
            ' The extra Int32 column named "id" is appended after the existing columns, so it is
            ' scripted last; its AutoIncrement settings travel on the column object that
            ' ConvertDataColumnToSQL receives together with IncludeIdentity.
            If CreateIdentityColumn Then
                Dim identityColumn As System.Data.DataColumn
                identityColumn = New System.Data.DataColumn("id", System.Type.GetType("System.Int32"))
                identityColumn.AutoIncrement = True

                identityColumn.AutoIncrementSeed = 1
                identityColumn.AutoIncrementStep = 1
                identityColumn.Unique = True
                DT.Columns.Add(identityColumn)
                ' Ensure setting IncludePrimaryKeyStatement to false - since we are creating with the identity
                If IncludePrimaryKeyStatement = True Then
                    ReportError(New Exception("IncludePrimaryKeyStatement set to false since CreateIdentityColumn=true."), "ShowCreateTableSQLSyntaxFromDataTable", DLLogger.LogSeverity_Enum.LogSeverity_Warning, False, Nothing)
                    IncludePrimaryKeyStatement = False
                End If
            End If
            ' Max is an inclusive upper bound: the last column index in DataTable mode and the
            ' last schema row index in schema mode. With zero entries it is -1, the loop does not
            ' run and the result is just the header with empty parentheses.
            If bIsGetSchemaTable = False Then
                Max = DT.Columns.Count - 1
            Else
                Max = DT.Rows.Count - 1
            End If

            Dim CurColName As String = ""
            Dim DictColumnNames As Dictionary(Of String, Integer) = Nothing

            For i = 0 To Max
                If bIsGetSchemaTable = False Then
                    CurColName = DT.Columns(i).ColumnName
                    ' Names are compared case-insensitively through ToLower. The first occurrence
                    ' keeps its name and later ones get a running suffix, so columns Name, NAME,
                    ' name become Name, NAME_1, name_2.
                    If AvoidDuplicateColumnNames Then ' Avoid duplicate field names for CREATE TABLE sql
                        If DictColumnNames Is Nothing Then DictColumnNames = New Dictionary(Of String, Integer)
                        If DictColumnNames.ContainsKey(CurColName.ToLower) = False Then
                            DictColumnNames.Add(CurColName.ToLower, 0)
                        Else
                            DictColumnNames(CurColName.ToLower) += 1
                            CurColName &= "_" & CStr(DictColumnNames(CurColName.ToLower))
                        End If
                    End If
                    ' ConvertDataColumnToSQL supplies the type text for the column; only the name
                    ' is handled here.
                    strSQL = strSQL & WrapTableOrFieldName(CurColName) & " " & ConvertDataColumnToSQL(DT.Columns(i), IncludeIdentity)
                    ' A NOT NULL clause is written only when EnforceNotNull is set and the column
                    ' disallows DBNull; otherwise no nullability clause is emitted and the
                    ' server's default applies.
                    If EnforceNotNull Then
                        If DT.Columns(i).AllowDBNull = False Then
                            strSQL = strSQL & " NOT NULL "
                        End If
                    End If

                Else
                    ' The fields read here (IsHidden, DataTypeName, ColumnName, ColumnSize,
                    ' NumericPrecision, NumericScale, IsKey) are standard columns of the schema
                    ' table returned by SqlDataReader.GetSchemaTable.
                    With DT.Rows(i)
                        If .Item("IsHidden") = False Then
                            strDataType = .Item("DataTypeName").ToString
                            ' Any type name containing hierarchyid, geography or geometry is cut
                            ' down to that bare keyword, so the statement uses the plain type name
                            ' whatever longer text the schema row held.
                            If strDataType.Contains("hierarchyid") Then
                                strDataType = "hierarchyid"
                            End If
                            If strDataType.Contains("geography") Then
                                strDataType = "geography"
                            End If
                            If strDataType.Contains("geometry") Then
                                strDataType = "geometry"
                            End If
                            CurColName = .Item("ColumnName").ToString
                            If AvoidDuplicateColumnNames Then ' Avoid duplicate field names for CREATE TABLE sql
                                If DictColumnNames Is Nothing Then DictColumnNames = New Dictionary(Of String, Integer)
                                If DictColumnNames.ContainsKey(CurColName.ToLower) = False Then
                                    DictColumnNames.Add(CurColName.ToLower, 0)
                                Else
                                    DictColumnNames(CurColName.ToLower) += 1
                                    CurColName &= "_" & CStr(DictColumnNames(CurColName.ToLower))
                                End If
                            End If
                            ' In this mode the column name is wrapped in square brackets directly,
                            ' which is the SQL Server quoting style.
                            strSQL = strSQL & "[" & CurColName & "] " & strDataType
                            If strDataType = "nvarchar" Or strDataType = "varchar" Or strDataType = "char" Or strDataType = "nchar" Or strDataType = "varbinary" Then
                                ' A ColumnSize of 2147483647 marks an unlimited-length column and
                                ' is turned into MAX, so nvarchar with that size is scripted as
                                ' nvarchar (MAX).
                                strSQL = strSQL & " (" & Replace(.Item("ColumnSize").ToString, "2147483647", "MAX") & ")"
                            End If
                            If strDataType = "decimal" Or strDataType = "numeric" Then
                                ' Precision and scale are copied from the schema row, for example
                                ' precision 18 and scale 2 give decimal (18,2).
                                strSQL = strSQL & " (" & .Item("NumericPrecision").ToString & "," & .Item("NumericScale").ToString & ")"
                            End If
                            ' Key column names are collected as a comma-separated list, without
                            ' brackets, for the PRIMARY KEY clause written after the loop.
                            If IncludePrimaryKeyStatement Then
                                If .Item("IsKey") = True Then
                                    If strKeyFields <> "" Then
                                        strKeyFields &= ", "
                                    End If
                                    strKeyFields &= .Item("ColumnName").ToString
                                End If
                            End If
                        Else
                            ' A hidden column writes nothing, and skipColumn suppresses the
                            ' separator that would otherwise follow this position.
                            skipColumn = True
                        End If
                    End With
                End If
                ' A separator of comma plus line break follows every entry except the one at index
                ' Max. skipColumn is reset only in this branch, which covers every index that has
                ' a following entry.
                If i < Max Then
                    If skipColumn = False Then
                        strSQL = strSQL & ", " & vbCrLf
                    End If
                    skipColumn = False
                End If
            Next
            ' The last four characters are checked because a normal separator ends the text with
            ' comma, space and line break, which trims to a single comma. After a decimal column
            ' the text ends in 8,2), which does not trim to a comma, so one is added before the
            ' PRIMARY KEY clause.
            If IncludePrimaryKeyStatement And strKeyFields <> "" Then
                ' Check if last char is a comma - otherwise add one before setting primary keys
                If strSQL.Substring(strSQL.Length - 4, 4).Trim <> "," Then
                    strSQL = strSQL & ", "
                End If
                strSQL &= " PRIMARY KEY (" & strKeyFields & ") "
            End If
            ' After the closing parenthesis is added, a separator left dangling by a hidden last
            ' schema row (comma, space, line break, parenthesis) is collapsed to just the
            ' parenthesis by the Replace that follows.
            strSQL &= ")"
            ' General Cleanup of statement
            strSQL = strSQL.Replace(", " & vbCrLf & ")", ")")
            DT = Nothing
        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            ' A statement left half built is not returned.
            strSQL = ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Create CREATE TABLE SQL syntax for MSSQL passing an Open datareader in input
    ''' </summary>
    ''' <param name="dr">an Open datareader</param>
    ''' <returns>SQL syntax for MSSQL to run in Management studio (CREATE TABLE...)</returns>
    ''' <remarks></remarks>
    Public Function ShowCreateTableFromDataReader(ByVal dr As SqlDataReader, ByVal TableName As String) As String
        ' The reader must be open, since GetSchemaTable describes the columns of the current
        ' result.
        Dim schemaTable As DataTable = dr.GetSchemaTable()
        ' The call selects schema-table mode with TableName as the name, no added identity column,
        ' no NOT NULL enforcement, IncludeIdentity True, no primary key clause and no renaming of
        ' duplicate names.
        Return (ShowCreateTableSQLSyntaxFromDataTable(schemaTable, True, TableName, False, False, True, False, False))
    End Function

    ''' <summary>
    ''' Return the CREATE TABLE statement for the MSSQL table passed in input
    ''' </summary>
    ''' <param name="tableName">workable tablename (include table schema name if from multiple schemas) e.g. [PI].[TaxTransactions]</param>
    ''' <param name="scriptIdentity">include IDENTITY field for Primary key in the CREATE SQL syntax</param>
    ''' <param name="AllowAllNulls">Allow all columns to have NULL values</param>
    ''' <param name="scriptPK">Include Primary Key statement in the CREATE SQL syntax</param>
    ''' <returns>SQL syntax to run in MSSQL Management studio (CREATE TABLE...)</returns>
    ''' <remarks></remarks>
    Public Function showCreateTableSyntax(ByVal tableName As String, Optional ByVal scriptIdentity As Boolean = True, Optional ByVal AllowAllNulls As Boolean = False _
 , Optional ByVal scriptPK As Boolean = True) As String
        Dim CreateSQL As String = ""

        Try

            ' The configured script carries its table name in a declaration with an empty default;
            ' the name is put in by plain text replacement, so the script must contain that exact
            ' declaration text for the name to reach it.
            Dim strSQL As String = Config.sql_showCreateTableSyntax

            Me.WriteDebug("Creating CREATE SQL for " & tableName, DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "")
            ' Single quotes in the name are doubled to keep the string literal intact, so O'Brien
            ' becomes O''Brien.
            strSQL = strSQL.Replace("@tname NVARCHAR(300) = ''", "@tname NVARCHAR(300) = '" & Replace(tableName, "'", "''") & "'")
            ' Only the first column of the first row is read. If the script returns no rows,
            ' Rows(0) throws, the error is reported and an empty string is returned.
            CreateSQL = CStr(OpenDataTable(strSQL, "", -1, False, Nothing, False).Rows(0)(0))

        Catch ex As Exception
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try

        Return CreateSQL

    End Function

#End Region
    ''' <summary>
    ''' Create a db connection, opened if requested
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenSqlConnection(Optional bReturnOpened As Boolean = False) As SqlConnection
        Dim _OpenConnection As SqlConnection

        ' Re-set the connection string 
        If _ConnectionString Is Nothing Or Me.Settings.IsDirty Then
            _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
        End If
        ' A new SqlConnection is created on every call and handed to the caller, who owns it and
        ' must close or dispose it.
        _OpenConnection = New SqlConnection(Me.ConnectionString)
        ' Open is called only on request and sits outside any Try, so a failure to connect
        ' propagates straight to the caller.
        If bReturnOpened Then
            _OpenConnection.Open()
        End If
        Return _OpenConnection
    End Function

    ''' <summary>
    ''' Return the list of fields of a datatable separated by a comma
    ''' </summary>
    ''' <param name="dt">Datatable input</param>
    ''' <returns>String with fields separated by a comma</returns>
    ''' <remarks></remarks>
    Public Function getDatatableFields(ByVal dt As DataTable) As String
        Dim s As String = ""

        ' The loop variable is untyped, so ColumnName is resolved by late binding on each
        ' DataColumn; a table with columns a and b yields the text for a, a comma, then the text
        ' for b.
        For Each c In dt.Columns
            ' Escape the field name before adding to the list of fields (e.g SELECT [id],[footer] for MSSQL)
            s &= WrapTableOrFieldName(c.ColumnName) & ","
        Next
        ' Only the trailing comma is removed; a table without columns returns an empty string.
        If s.EndsWith(",") Then
            s = Left(s, Len(s) - 1)
        End If

        Return s

    End Function


    ''' <summary>
    ''' Return size in bytes of the datatable passed as input param
    ''' </summary>
    ''' <param name="dt">datatable object for which size in bytes need to be determined</param>
    ''' <param name="quickCheck">check the datatype size only and multiple by number of records (works for string and fixed size fields only)</param>
    ''' <param name="sampleSize">If quickcheck is False then, takes a sample batch of sampleSize records, gets the size and derive the total size based on this average</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDatatableSizeInBytes(ByVal dt As DataTable, Optional ByVal quickCheck As Boolean = False, Optional ByVal sampleSize As Long = 10) As Long
        Dim lSize As Long = 0

        Try
            ' The quick estimate treats the sum of the columns' MaxLength values as one row's
            ' width and multiplies it by the row count, so it never reads row data.
            If quickCheck Then
                For Each c In dt.Columns
                    Dim lFieldSize As Long = CLng(c.maxlength)
                    If lFieldSize = -1 Then
                        lFieldSize = Len(c.maxlength.maxvalue)
                    End If
                    lSize += lFieldSize
                Next
                lSize = lSize * dt.Rows.Count
            Else
                ' If number of records is less than the size of the batch then get the rowcount instead
                Dim CalculateSizeFromRows As Long = sampleSize
                If dt.Rows.Count < CalculateSizeFromRows Then
                    CalculateSizeFromRows = dt.Rows.Count
                End If
                For CurrRowIndex As Long = 0 To CalculateSizeFromRows - 1
                    Dim rowObject As Object() = dt.Rows(CInt(CurrRowIndex)).ItemArray
                    For Each field In rowObject
                        ' Each value is measured as the character length of its ToString text, so
                        ' the figure counts characters of the text form rather than storage bytes.
                        lSize += Len(field.ToString)
                    Next
                Next
                ' Derive the size as an average of the sampleSize
                If CalculateSizeFromRows > 0 Then
                    ' Reached only when at least one row was sampled, which avoids division by
                    ' zero. For 1000 rows, a sample of 10 totalling 255 characters averages 25.5;
                    ' CLng rounds it to 26, giving an estimate of 26000.
                    lSize = CLng(lSize / CalculateSizeFromRows)   ' Gets average of the sample size
                End If
                ' Get the actual full size
                lSize = lSize * dt.Rows.Count
            End If

        Catch ex As Exception
            ' Errors are logged without rethrowing, and the method returns whatever had been
            ' accumulated, possibly 0.
            ReportError(ex, "GetDatatableSizeInBytes", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        '' Estimate size in bytes from sample size
        Return lSize

    End Function

    ''' <summary>
    ''' Used for bulk copy insert - return a string with the value properly escaped depending on data type
    ''' </summary>
    ''' <param name="dr">datarow object (of a datatable)</param>
    ''' <returns> string with value properly escaped depending on data type</returns>
    ''' <remarks></remarks>
    Public Function getDataRowValues(ByVal dr As DataRow, Optional emptyNumberAsNull As Boolean = True, Optional WrapStringsWithChar As String = Nothing) As String
        ' Produces the comma-separated value list for one row, without surrounding parentheses;
        ' the export loops add those themselves.
        Dim strSQL As String = ""

        ' Values are string literals, so they take WrapStringsWithChar or a single quote where
        ' wrapString has no quote of its own for the server type.
        Dim quote As String = If(WrapStringsWithChar, "'")
        ' Values are classified by their runtime type, not by the column's DataType, so a null in
        ' any column arrives as DBNull and takes the last branch.
        For iCount As Integer = 0 To dr.ItemArray.Length - 1
            'Datatype is string then wrap the value
            If dr(iCount).GetType Is System.Type.GetType("System.String") Or dr(iCount).GetType Is System.Type.GetType("System.Char") Then
                strSQL &= wrapString(dr(iCount).ToString() _
                        , quote, quote)
            ElseIf dr(iCount).GetType Is System.Type.GetType("System.DateTime") Then
                Dim d As Date = CDate(dr(iCount))
                ' Dates are written as year/month/day with month and day lacking leading zeros, a
                ' 24-hour clock and no fractional seconds.
                strSQL &= wrapString(Format(d, "yyyy/M/d HH:mm:ss") _
                        , quote, quote)
            ElseIf dr(iCount).GetType Is System.Type.GetType("System.Guid") Then
                ' Guid values are written as quoted text in their standard ToString form.
                strSQL &= wrapString(dr(iCount).ToString() _
                        , quote, quote)
            Else
                ' Other datatype

                If dr(iCount).ToString = "" And emptyNumberAsNull Then
                    ' DBNull.ToString returns an empty string, so a null value of any type is
                    ' written as null while emptyNumberAsNull is True; with it False an empty slot
                    ' is written, leaving two adjacent commas.
                    strSQL &= "null"
                Else
                    ' Numbers and other types are written with ToString, which follows the current
                    ' culture's formatting; a Boolean becomes True or False.
                    strSQL &= dr(iCount).ToString
                End If
            End If
            ' Commas go only between values, so a row with three values yields two commas.
            If iCount < dr.ItemArray.Length - 1 Then
                strSQL &= ","
            End If


        Next
        Return strSQL

    End Function


    ''' <summary>
    '''  Export an in memory datatable to the server tablename as per the datatable.tablename property
    ''' </summary>
    '''  <param name="DT">in memory datatable to export to server</param>
    ''' <param name="truncateTable">truncate the table on the server if exists</param>
    ''' <param name="AutoCreateTable">Auto create the table if not existing on the server</param>
    ''' <param name="dropExisting">Drop existing table before insert</param>
    ''' <returns>total number of records exported (see CancelRequested property also)</returns>
    ''' <remarks>The user can cancel this operation by setting CancelRequested to true</remarks>
    Public Function ExportMemoryDataTableToServer(DT As DataTable, Optional truncateTable As Boolean = False _
                                             , Optional AutoCreateTable As Boolean = False _
                                             , Optional dropExisting As Boolean = False,
                                             Optional NotifyAfter As Integer = 1000,
                                             Optional createIdentityColumn As Boolean = False,
                                             Optional onlyGenerateInsertStatement As Boolean = False,
                                             Optional includeIdentity As Boolean = True) As Long
        ' Runs in three steps: optional drop, create and truncate of the destination; then rows
        ' sent by the route chosen from Settings.Server_Type (SqlBulkCopy, batched INSERT text,
        ' Oracle INSERT ALL or Firebird UNION ALL); then the return of a count. With
        ' onlyGenerateInsertStatement set, the DDL steps are skipped and the INSERT text is
        ' collected in LastInsertStatement instead of being executed.
        Dim TotalRecordsExported As Long
        Dim strSQL As String = ""
        Dim TableExists As Boolean = False

        WriteDebug("Started", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "ExportMemoryDataTableToServer")
        Try
            ' LastInsertStatement is cleared only in generate mode; each batch below is appended
            ' to it.
            If onlyGenerateInsertStatement Then
                Me.LastInsertStatement = ""
            End If
            ' The table name drives the existence check, the DDL and the destination, so an empty
            ' name stops the export before anything is sent.
            If DT.TableName = "" Then Throw New Exception("TableName is empty")
            If _ConnectionString Is Nothing Or _ConnectionString = "" Or Me.Settings.IsDirty Then
                _ConnectionString = BuildConnectionString(True, EnumSQLServerConnectionStringProvider.ProviderDotNet)
            End If
            ' Ensure the destination table exists
            TableExists = ObjectExists(DT.TableName)
            ' _TableName keeps the name before any upper-casing and is the name reported in the
            ' progress events.
            _TableName = DT.TableName
            ' For oracle or firebird table name should be all uppercase even in SQL syntax
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle _
                Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                ' Upper-casing changes the caller's DataTable.TableName, and the change persists
                ' after the call.
                DT.TableName = DT.TableName.ToUpper
            End If

            ' The drop runs first and clears TableExists, so the auto-create step that follows can
            ' recreate the table in the same call; truncate then applies only to a table that
            ' still exists.
            If dropExisting = True And TableExists = True Then
                If Not onlyGenerateInsertStatement Then
                    strSQL = "DROP TABLE  " & WrapTableOrFieldName(DT.TableName)
                    ExecuteCommand(strSQL, False)
                    TableExists = False
                End If
            End If
            If AutoCreateTable = True And TableExists = False Then
                If Not onlyGenerateInsertStatement Then
                    ' The new table is scripted from DT's own schema, with no NOT NULL
                    ' enforcement, no primary key clause and no duplicate-name handling.
                    strSQL = ShowCreateTableSQLSyntaxFromDataTable(DT, False, "", createIdentityColumn, False, includeIdentity, False, False)
                    ExecuteCommand(strSQL, False)
                End If
            End If
            If truncateTable = True And TableExists = True Then
                If Not onlyGenerateInsertStatement Then
                    strSQL = "TRUNCATE TABLE " & WrapTableOrFieldName(DT.TableName)
                    ExecuteCommand(strSQL, False)
                End If
            End If

            Dim RecordCount As Long = DT.Rows.Count
            If (Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer _
                Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb) _
                And Not onlyGenerateInsertStatement Then

                ' Constructed from a connection string, the bulk copy opens its own connection
                ' rather than one shared with the rest of the class.
                Dim oDestination As SqlBulkCopy = New SqlBulkCopy(Me.ConnectionString)
                oDestination.DestinationTableName = DT.TableName
                ' Map the source and destination fields for bulk copy insert
                For Each dc As DataColumn In DT.Columns
                    ' Columns are mapped by name, so server column order does not matter, but a
                    ' source column missing on the server makes WriteToServer fail.
                    oDestination.ColumnMappings.Add(dc.ColumnName, dc.ColumnName)
                Next
                ' Stores the total row count for the SqlRowsCopied handler, which receives
                ' progress notifications during WriteToServer.
                _BulkCopyTotalRows = DT.Rows.Count
                AddHandler oDestination.SqlRowsCopied, AddressOf OnSqlRowsCopied
                ' BatchSize sends rows to the server in groups of 100, while NotifyAfter sets how
                ' many rows pass between SqlRowsCopied events.
                oDestination.BatchSize = 100
                oDestination.NotifyAfter = NotifyAfter
                Try
                    oDestination.WriteToServer(DT)
                Catch ex As OperationAbortedException
                    ' OnSqlRowsCopied aborts the copy when a cancel is requested.
                    Return _BulkCopyRowsCopied
                Finally
                    ' Also closes the connection the bulk copy opened from the connection string.
                    oDestination.Close()
                End Try
                oDestination = Nothing

            ElseIf (Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL _
                   Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL _
                   Or (Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer And onlyGenerateInsertStatement = True) _
                   Or (Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb And onlyGenerateInsertStatement = True)) Then

                ' Used for MySQL and PostgreSQL, and for SQL Server or LocalDb when only the
                ' INSERT text is wanted.
                Dim strFields As String = "(" + getDatatableFields(DT) + ")"
                Dim strSqlRowValues As String = ""
                'Increase the records of an insert statement based on RDBMS system, which results in better performance
                Dim MaxInsertsInSingleBatch As Integer = 10
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                    MaxInsertsInSingleBatch = 1
                End If
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                    MaxInsertsInSingleBatch = 100
                End If
                If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer _
                    Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                    MaxInsertsInSingleBatch = 100
                End If
                strSQL = ""

                Dim ServerIs2008AndGreater As Boolean = False
                If Settings IsNot Nothing Then
                    ' The multi-row VALUES form is chosen only for Server_Type_SQLServer at
                    ' version 2008 or later; LocalDb and the other types get one INSERT statement
                    ' per row, joined with semicolons inside the batch.
                    If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer And Me.SQLServerVersion >= SQLServerVersion_Enum.Version_SQL_Server_2008 Then
                        ServerIs2008AndGreater = True
                    End If
                End If

                For CurrentRowIndex As Long = 0 To DT.Rows.Count - 1

                    strSqlRowValues = "(" & getDataRowValues(DT.Rows(CInt(CurrentRowIndex)), True, Nothing) & ")"
                    If Not ServerIs2008AndGreater Then
                        strSQL &= "INSERT INTO " & WrapTableOrFieldName(DT.TableName) & vbCrLf &
                            " " & strFields & vbCrLf &
                            " VALUES " & vbCrLf & strSqlRowValues & ";" & vbCrLf
                    Else
                        ' SQL Server 2008 and greater supports multiple rows in a single statement:
                        ' INSERT INTO table (field1, field2) VALUES (...), (...)

                        If strSQL = "" Then
                            ' strSQL is empty at the start of every batch, so each batch opens
                            ' with a fresh INSERT header.
                            strSQL = "INSERT INTO " & WrapTableOrFieldName(DT.TableName) & vbCrLf &
                              " " & strFields & vbCrLf &
                              " VALUES " & vbCrLf
                        End If

                        ' The row that closes a batch ends with a semicolon and the others with a
                        ' comma. With 250 rows and batches of 100, the rows at indexes 99, 199 and
                        ' 249 close three statements of 100, 100 and 50 rows.
                        If (CurrentRowIndex + 1) Mod MaxInsertsInSingleBatch = 0 Or CurrentRowIndex = DT.Rows.Count - 1 Then
                            strSQL &= strSqlRowValues & "; " & vbCrLf
                        Else
                            strSQL &= strSqlRowValues & ", " & vbCrLf
                        End If
                    End If


                    ' Uses the same closing condition as the multi-row form, so a statement is
                    ' sent or collected exactly when its last row has been appended, and the
                    ' buffer is then emptied.
                    If (CurrentRowIndex + 1) Mod MaxInsertsInSingleBatch = 0 Or CurrentRowIndex = DT.Rows.Count - 1 Then
                        ' Write batch of SQL to server
                        If Not onlyGenerateInsertStatement Then
                            ExecuteCommand(strSQL, False)
                        Else
                            Me.LastInsertStatement &= strSQL
                        End If
                        strSQL = ""
                    End If
                    ' The flag is checked after each row. The method returns the zero-based index
                    ' of that row, and rows built since the last flush are not sent: with batches
                    ' of 100, a cancel seen at index 149 leaves 100 rows written and returns 149.
                    If CancelRequested Then
                        WriteDebug("Cancel Request Accepted - ExportMemoryDataTableToServer", DLLogger.LogSeverity_Enum.LogSeverity_Warning, "ExportMemoryDataTableToServer")
                        CancelRequested = False
                        RaiseEvent CancelRequestAccepted("ExportMemoryDataTableToServer", "Export has been cancelled after " & CurrentRowIndex.ToString & " Row/s")
                        Return CurrentRowIndex
                    End If
                    ' Progress is reported as a one-based row count against the total.
                    RaiseEvent BulkCopyProgressChanged(_TableName, CurrentRowIndex + 1, DT.Rows.Count)
                    ' DoEvents lets a Windows Forms UI handle pending messages, such as a click
                    ' that sets CancelRequested, while the loop runs on the UI thread.
                    Application.DoEvents()
                Next

            ElseIf (Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL _
               Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle) Then
                Dim strFields As String = "(" + getDatatableFields(DT) + ")"
                Dim strSqlRowValues As String = ""
                'Increase the records of an insert statement based on RDBMS system, which results in better performance
                Dim MaxInsertsInSingleBatch As Integer = 1
                ' Oracle's INSERT ALL takes several INTO clauses and must end with a SELECT, and
                ' the single-row dual table supplies it.
                strSQL = "INSERT ALL "

                For CurrentRowIndex As Long = 0 To DT.Rows.Count - 1
                    strSqlRowValues = "(" & getDataRowValues(DT.Rows(CInt(CurrentRowIndex)), True, Nothing) & ")"
                    strSQL &= "INTO " & WrapTableOrFieldName(DT.TableName) & vbCrLf &
                        " " & strFields & vbCrLf &
                        " VALUES " & vbCrLf & strSqlRowValues & vbCrLf
                    ' With a batch size of 1, CurrentRowIndex Mod 1 is always 0, so every row
                    ' becomes its own INSERT ALL statement.
                    If CurrentRowIndex Mod MaxInsertsInSingleBatch = 0 Or CurrentRowIndex = DT.Rows.Count - 1 Then
                        strSQL &= vbCrLf & "SELECT * FROM dual"
                        ' Write batch of SQL to server
                        If Not onlyGenerateInsertStatement Then
                            ExecuteCommand(strSQL, False)
                        Else
                            Me.LastInsertStatement &= strSQL
                        End If
                        ' The buffer is reset to the INSERT ALL prefix for the next statement.
                        strSQL = "INSERT ALL "
                    End If
                    If CancelRequested Then
                        WriteDebug("Cancel Request Accepted - ExportMemoryDataTableToServer", DLLogger.LogSeverity_Enum.LogSeverity_Warning, "ExportMemoryDataTableToServer")
                        CancelRequested = False
                        RaiseEvent CancelRequestAccepted("ExportMemoryDataTableToServer", "Export has been cancelled after " & CurrentRowIndex.ToString & " Row/s")
                        Return CurrentRowIndex
                    End If
                    RaiseEvent BulkCopyProgressChanged(_TableName, CurrentRowIndex + 1, DT.Rows.Count)
                    Application.DoEvents()
                Next
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Firebird Then
                ' Firebird rows are sent as one INSERT INTO with its column list followed by
                ' SELECT statements joined with UNION ALL, each selecting from the one-row
                ' RDB$DATABASE system table.
                Dim strFields As String = "(" + getDatatableFields(DT) + ")"
                Dim strSqlRowValues As String = ""
                'Increase the records of an insert statement based on RDBMS system, which results in better performance
                Dim MaxInsertsInSingleBatch As Integer = 10
                Dim strInsertInto As String = "INSERT INTO " & WrapTableOrFieldName(DT.TableName) & vbCrLf &
                         " " & strFields & vbCrLf
                Dim FirebirdUnion As String = ""
                strSQL = strInsertInto

                For CurrentRowIndex As Long = 0 To DT.Rows.Count - 1
                    ' The value list is used bare after SELECT, with single quotes around text
                    ' values.
                    strSqlRowValues = getDataRowValues(DT.Rows(CInt(CurrentRowIndex)), True, "'")
                    If strSqlRowValues Is Nothing Then
                        strSqlRowValues = ""
                    End If
                    If FirebirdUnion = "" Then
                        FirebirdUnion &= "SELECT " & strSqlRowValues
                    Else
                        FirebirdUnion &= " UNION ALL " & vbCrLf & "SELECT " & strSqlRowValues
                    End If
                    FirebirdUnion &= " FROM RDB$DATABASE " & vbCrLf
                    ' Batches hold 10 rows, so 25 rows produce statements of 10, 10 and 5 SELECTs.
                    If (CurrentRowIndex + 1) Mod MaxInsertsInSingleBatch = 0 Or CurrentRowIndex = DT.Rows.Count - 1 Then

                        strSQL = strInsertInto & FirebirdUnion

                        ' Write batch of SQL to server
                        If Not onlyGenerateInsertStatement Then
                            ExecuteCommand(strSQL, False)
                        Else
                            Me.LastInsertStatement &= strSQL
                        End If
                        strSQL = ""
                        FirebirdUnion = ""
                    End If
                    If CancelRequested Then
                        WriteDebug("Cancel Request Acceptect - ExportMemoryDataTableToServer", DLLogger.LogSeverity_Enum.LogSeverity_Warning, "ExportMemoryDataTableToServer")
                        CancelRequested = False
                        RaiseEvent CancelRequestAccepted("ExportMemoryDataTableToServer", "Export has been cancelled after " & CurrentRowIndex.ToString & " Row/s")
                        Return CurrentRowIndex
                    End If
                    RaiseEvent BulkCopyProgressChanged(_TableName, CurrentRowIndex + 1, DT.Rows.Count)
                    Application.DoEvents()
                Next
            Else
                ' Any other server type raises here, and the Catch below logs it and rethrows it
                ' to the caller.
                Throw New Exception("Server type not supported - " & Settings.Server_Type.ToString)
            End If
            WriteDebug("Completed", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "ExportMemoryDataTableToServer")

        Catch ex As Exception
            ' Errors are logged and then rethrown, so the caller always sees a failed export as an
            ' exception.
            ReportError(ex, "ExportMemoryDataTableToServer", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            Throw
        End Try
        ' A run that is not cancelled returns DT.Rows.Count whatever the route, including
        ' generate-only mode where nothing was sent.
        TotalRecordsExported = 0
        If DT IsNot Nothing Then
            TotalRecordsExported = DT.Rows.Count
        End If
        Return TotalRecordsExported
    End Function

    ''' <summary>
    ''' Only doubles each occurrence of QuoteChar and adds no surrounding quotes: O'Neil becomes
    ''' O''Neil, and with "]" the text a]b becomes a]]b.
    ''' </summary>
    Public Function QUOTENAME(ByVal inStr As String, Optional ByVal QuoteChar As String = "'") As String
        Return inStr.Replace(QuoteChar, QuoteChar & QuoteChar)
    End Function

#Region "Discovery functions that helps determine table sizes and rows and object usage for DBs in general"
    Public Function GetTables(bGetExtendedDetails As Boolean, Optional UseNewExtendedVersion As Boolean = False) As DataTable

        Dim strSQL As String = ""

        Try
            ' The table-listing script is picked from Config by server type; SQL Server and
            ' LocalDb choose between simple, full and new full versions, and PostgreSQL has only
            ' the simple one.
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer _
Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                If bGetExtendedDetails = True Then
                    If UseNewExtendedVersion = False Then
                        strSQL = Config.sql_ListTables_Full_SQLServer
                    Else
                        strSQL = Config.sql_ListTables_Full_New_SQLServer
                    End If
                Else
                    strSQL = Config.sql_ListTables_Simple_SQLServer
                End If
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL Then
                If bGetExtendedDetails = True Then
                    ' The MySQL full script has a database placeholder that is replaced with the
                    ' database name from the settings.
                    strSQL = Replace(Config.sql_ListTables_Full_MySQL, "{database}", Settings.Database)
                Else
                    strSQL = Config.sql_ListTables_Simple_MySQL
                End If
            ElseIf Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL Then
                strSQL = Config.sql_ListTables_Simple_PostgreSQL
            End If
            ' The result table is named Tables; failures are logged and rethrown.
            Return OpenDataTable(strSQL, "Tables", -1, True, Nothing, False)
        Catch ex As Exception
            ReportError(ex, "GetTables", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            Throw
        End Try

    End Function

    Public Function GetTableProperties(ByVal tableName As String) As DataSet
        Dim ds As New DataSet
        Try
            Dim strSQL As String = Config.sql_GetTableProperties
            ' The table name replaces the script's table placeholder with its single quotes
            ' doubled.
            strSQL = strSQL.Replace("{table}", Replace(tableName, "'", "''"))
            ' Before SQL Server 2008 the referencing-entities count is replaced by a constant 0,
            ' and the whole block between the two marker comments is swapped for one row of N/A
            ' values. If either marker is absent the Substring call throws and the method returns
            ' an empty DataSet.
            If SQLServerVersion < SQLServerVersion_Enum.Version_SQL_Server_2008 Then
                ' count referencing objects
                strSQL = strSQL.Replace("SELECT COUNT(1) AS referencing_entities FROM sys.dm_sql_referencing_entities(@TheTable,'OBJECT')", "SELECT 0 AS referencing_entities")
                Dim indexRefStart As Integer = strSQL.IndexOf("----- Ref's")
                Dim indexEndRef As Integer = strSQL.IndexOf("----- EndRef")
                Dim longSubstring As String = strSQL.Substring(indexRefStart, indexEndRef - indexRefStart)
                strSQL = strSQL.Replace(longSubstring, "select 'N/A' AS RefObject, 'N/A' AS RefObjectType, 'N/A' AS type_desc")
            End If
            ' From SQL Server 2014 the marker comment is stripped so the memory-optimized columns
            ' run, and the placeholder select of default values is commented out.
            If SQLServerVersion >= SQLServerVersion_Enum.Version_SQL_Server_2014 Then
                strSQL = strSQL.Replace("--{sql2014}", "")
                strSQL = strSQL.Replace("SELECT 0 AS is_memory_optimized,'N/A' AS durability_desc", "-- SELECT 0 AS is_memory_optimized,'N/A' AS durability_desc")
            End If

            ' OpenDataSet returns every result set of the script as a separate table.
            ds = OpenDataSet(strSQL, "", -1, False)
        Catch ex As Exception
            ' Errors are logged but not rethrown, so the caller gets the empty DataSet created at
            ' the start.
            ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return ds
    End Function

    Public Function GetTopSizeTables(Optional ByVal Top As Integer = 10) As DataTable
        Dim strSQL As String = ""

        Try
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer _
Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                ' The new full listing script is rewritten to keep only the top rows ordered by
                ' size, largest first: with Top 5 its final select becomes SELECT TOP 5. The last
                ' Replace collapses a doubled DESC that would appear if the original ORDER BY
                ' already ended in DESC.
                strSQL = Config.sql_ListTables_Full_New_SQLServer.Replace("SELECT * FROM final", "SELECT TOP " & Top.ToString & " * FROM final").Replace("ORDER BY table_name", "ORDER BY total_size_kb DESC").Replace("DESC DESC", "DESC")
            End If
            ' For server types other than SQL Server and LocalDb, strSQL stays empty when it is
            ' passed on.
            Return OpenDataTableAsync(strSQL, "TOP " & Top.ToString & "Tables, by size", -1, True)
        Catch ex As Exception
            ReportError(ex, "GetTopSizeTables", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            Throw
        End Try

    End Function

    Public Function GetTopRankUsageTables(Optional ByVal Top As Integer = 10, Optional ByVal TableRankType As TableRankTypeEnum _
                                          = TableRankTypeEnum.TableRankReadWrite) As DataTable
        Dim strSQL As String = ""

        Try
            If Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer _
Or Settings.Server_Type = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServerLocalDb Then
                ' Reuses the same listing script as the size ranking and changes only the TOP
                ' count and the ORDER BY.
                strSQL = Config.sql_ListTables_Full_New_SQLServer.Replace("SELECT * FROM final", "SELECT TOP " & Top.ToString & " * FROM final")
                Dim sqlOrderBy As String
                ' Read and write select their own rank columns, and any other enum value falls
                ' back to the total rank.
                Select Case TableRankType
                    Case TableRankTypeEnum.TableRankRead
                        sqlOrderBy = "ORDER BY table_rank_read ASC"
                    Case TableRankTypeEnum.TableRankWrite
                        sqlOrderBy = "ORDER BY table_rank_write ASC"
                    Case Else
                        sqlOrderBy = "ORDER BY table_rank_total ASC"
                End Select
                ' The ascending order puts the smallest rank values first.
                strSQL = strSQL.Replace("ORDER BY table_name", sqlOrderBy)
            End If
            Return OpenDataTable(strSQL, "TOP " & Top.ToString & "Tables, by rank", -1, True, Nothing, False)
        Catch ex As Exception
            ReportError(ex, "GetTopRankUsageTables", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            Throw
        End Try

    End Function

#End Region
End Class
