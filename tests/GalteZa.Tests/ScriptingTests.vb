''' <summary>
''' Checks, without opening any connection, how SqlLib turns DataTables and schema tables into
''' CREATE TABLE, INSERT value and type text for each server dialect. Four shared SqlLib instances
''' differ only in Settings.Server_Type. People() builds a table whose second column name differs
''' from the first only by case, so the handling of duplicate names shows in the output. Each test
''' compares exact strings, including the vbCrLf breaks and spacing the generators emit.
''' </summary>
Public Class ScriptingTests
    ''' <summary>
    ''' Builds a new SqlLib whose only changed setting is the server type, which the methods under
    ''' test read to choose their dialect.
    ''' </summary>
    Private Shared Function OfType(type As SQLLibConnectionSettings.Server_Type_Enum) As SqlLib
        Dim sql As New SqlLib
        sql.Settings.Server_Type = type
        Return sql
    End Function

    ''' <summary>
    ''' These instances are created once for the class and shared by every test, so a test that
    ''' changed their Settings would affect the others.
    ''' </summary>
    Private Shared ReadOnly SqlServer As SqlLib = OfType(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer)
    Private Shared ReadOnly Postgres As SqlLib = OfType(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL)
    Private Shared ReadOnly MySql As SqlLib = OfType(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL)
    Private Shared ReadOnly Oracle As SqlLib = OfType(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_Oracle)

    Private Shared Function People() As DataTable
        Dim dt As New DataTable("people")
        ' Only this column disallows nulls, so EnforceNotNull can be seen to add NOT NULL to it
        ' alone.
        dt.Columns.Add("Name", GetType(String)).AllowDBNull = False
        ' 'name' clashes with 'Name' when case is ignored; with AvoidDuplicateColumnNames the SQL
        ' Server script renames it name_1, while the PostgreSQL call, which lacks that option,
        ' keeps it as it is.
        dt.Columns.Add("name", GetType(Integer))
        dt.Columns.Add("born", GetType(DateTime))
        Return dt
    End Function

    <Fact>
    Public Sub ScriptsCreateTableFromADataTable()
        ' The table name comes from the DataTable, the String column is scripted as NVARCHAR
        ' (max), and the identity column id is appended last as INT PRIMARY KEY IDENTITY (1,1).
        Assert.Equal("CREATE TABLE [people] ( [Name] NVARCHAR (max) NOT NULL , " & vbCrLf & "[name_1] INT, " & vbCrLf & "[born] DATETIME, " & vbCrLf & "[id] INT PRIMARY KEY IDENTITY (1,1))",
                     SqlServer.ShowCreateTableSQLSyntaxFromDataTable(People(), CreateIdentityColumn:=True, EnforceNotNull:=True, AvoidDuplicateColumnNames:=True))
        ' OverrideTableName replaces 'people' with 't' and names are double-quoted. No NOT NULL
        ' appears because EnforceNotNull is not passed, and the identity becomes SERIAL PRIMARY
        ' KEY.
        Assert.Equal("CREATE TABLE ""t"" ( ""Name"" TEXT, " & vbCrLf & """name"" INT, " & vbCrLf & """born"" TIMESTAMP, " & vbCrLf & """id"" SERIAL PRIMARY KEY )",
                     Postgres.ShowCreateTableSQLSyntaxFromDataTable(People(), OverrideTableName:="t", CreateIdentityColumn:=True))
    End Sub

    <Fact>
    Public Sub ScriptsCreateTableFromASchemaTableWithItsKey()
        Dim schema As New DataTable()
        ' Columns whose names start with "Is" are Boolean, the two name columns are String, and
        ' size, precision and scale are Integer.
        For Each c As String In {"ColumnName", "DataTypeName", "ColumnSize", "NumericPrecision", "NumericScale", "IsKey", "IsHidden"}
            schema.Columns.Add(c, If(c.StartsWith("Is"), GetType(Boolean), If(c = "ColumnName" Or c = "DataTypeName", GetType(String), GetType(Integer))))
        Next
        schema.Rows.Add("id", "int", 4, 10, 0, True, False)
        ' A ColumnSize of 2147483647 (Integer.MaxValue) is expected to be scripted as nvarchar
        ' (MAX).
        schema.Rows.Add("label", "nvarchar", 2147483647, 255, 255, False, False)
        ' For decimal, precision 10 and scale 2 give decimal (10,2); the ColumnSize of 17 is not
        ' used.
        schema.Rows.Add("price", "decimal", 17, 10, 2, False, False)
        ' IsHidden True keeps rowguid out of the script entirely.
        schema.Rows.Add("rowguid", "uniqueidentifier", 16, 255, 255, False, True)
        ' With True as the second argument, each row is read as a column description. The
        ' lower-case type names are written as given, and IsKey on id produces the trailing
        ' PRIMARY KEY (id) clause.
        Assert.Equal("CREATE TABLE [copy] ( [id] int, " & vbCrLf & "[label] nvarchar (MAX), " & vbCrLf & "[price] decimal (10,2), " & vbCrLf & " PRIMARY KEY (id) )",
                     SqlServer.ShowCreateTableSQLSyntaxFromDataTable(schema, True, "copy", IncludePrimaryKeyStatement:=True))
    End Sub

    <Fact>
    Public Sub ConvertsSchemaTableRowsToColumns()
        Dim schema As New DataTable()
        schema.Columns.Add("ColumnName", GetType(String))
        schema.Columns.Add("DataType", GetType(Type))
        schema.Columns.Add("AllowDbNull", GetType(Boolean))
        schema.Columns.Add("ColumnOrdinal", GetType(Integer))
        schema.Columns.Add("IsHidden", GetType(Boolean))
        ' 'Id' and 'id' differ only by case, so the converted table names the second one id_1.
        schema.Rows.Add("Id", GetType(Integer), False, 0, False)
        schema.Rows.Add("id", GetType(String), True, 1, False)
        ' The hidden row is dropped, which leaves two columns.
        schema.Rows.Add("hidden", GetType(String), True, 2, True)
        Dim dt As DataTable = SqlServer.ConvertSchemaTableToDataTable(schema)
        Assert.Equal({"Id", "id_1"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(GetType(Integer), dt.Columns(0).DataType)
        ' The False AllowDbNull of the schema row carries over to the DataColumn.
        Assert.False(dt.Columns(0).AllowDBNull)
    End Sub

    <Fact>
    Public Sub MapsDataTableTypesPerServerType()
        ' The type name is accepted with or without the System. prefix. A length of 50 gives
        ' NVARCHAR (50), while 8000 already becomes NVARCHAR (max).
        Assert.Equal("NVARCHAR (50)", SqlServer.ConvertDataTableTypeToSQL("System.String", 50))
        Assert.Equal("NVARCHAR (max)", SqlServer.ConvertDataTableTypeToSQL("String", 8000))
        ' With size -1, MySQL uses LONGTEXT; PostgreSQL uses TEXT even for a length of 10.
        Assert.Equal("LONGTEXT", MySql.ConvertDataTableTypeToSQL("String", -1))
        Assert.Equal("TEXT", Postgres.ConvertDataTableTypeToSQL("String", 10))
        Assert.Equal("NVARCHAR2 (10)", Oracle.ConvertDataTableTypeToSQL("String", 10))
        Assert.Equal("DOUBLE", MySql.ConvertDataTableTypeToSQL("Double", 0))
        Assert.Equal("NUMBER(19)", Oracle.ConvertDataTableTypeToSQL("Int64", 0))
        Assert.Equal("BOOLEAN", Postgres.ConvertDataTableTypeToSQL("Boolean", 0))
        Assert.Equal("TIMESTAMP", Postgres.ConvertDataTableTypeToSQL("DateTime", 0))
        Assert.Equal("DATETIME", MySql.ConvertDataTableTypeToSQL("DateTime", 0))
        ' An unknown type name yields an empty string, not an exception.
        Assert.Equal("", SqlServer.ConvertDataTableTypeToSQL("Unheard", 0))

        ' The struct form returns type and length separately: Oracle Int32 is NUMBER with length
        ' 10, while SQL Server INT carries -1 as its length.
        Dim typeAndSize As SqlLib.StructSQLDataType = Oracle.ConvertDataTableTypeToSQLTypeAndSize("Int32", 0)
        Assert.Equal("NUMBER", typeAndSize.DataType)
        Assert.Equal(10, typeAndSize.DataLength)
        typeAndSize = SqlServer.ConvertDataTableTypeToSQLTypeAndSize("Int32", 0)
        Assert.Equal("INT", typeAndSize.DataType)
        Assert.Equal(-1, typeAndSize.DataLength)
        ' Both an unlimited string and a byte array report a DataLength of -1.
        For Each unlimited In {SqlServer.ConvertDataTableTypeToSQLTypeAndSize("String", -1), Postgres.ConvertDataTableTypeToSQLTypeAndSize("Byte[]", -1)}
            Assert.Equal(-1, unlimited.DataLength)
        Next
        Assert.Equal("VARBINARY", Postgres.ConvertDataTableTypeToSQLTypeAndSize("Byte[]", -1).DataType)

        ' Returns one type per column, in column order; here the String column yields NVARCHAR
        ' (0).
        Assert.Equal({"NVARCHAR (0)", "INT", "DATETIME"}, SqlServer.GetDataTableColumnTypes(People()))
    End Sub

    <Fact>
    Public Sub WrapsAndQuotesNames()
        Assert.Equal("[Orders]", SqlServer.WrapTableOrFieldName("Orders"))
        ' Only the last dotted part is bracketed, so a qualified name keeps its prefix, and a name
        ' that is already bracketed is left as it is.
        Assert.Equal("db.dbo.[Orders]", SqlServer.WrapTableOrFieldName("db.dbo.Orders"))
        Assert.Equal("[Orders]", SqlServer.WrapTableOrFieldName("[Orders]"))
        ' PostgreSQL wraps the last part in double quotes, MySQL uses backticks, and Oracle names
        ' stay unwrapped.
        Assert.Equal("public.""orders""", Postgres.WrapTableOrFieldName("public.orders"))
        Assert.Equal("`orders`", MySql.WrapTableOrFieldName("orders"))
        Assert.Equal("orders", Oracle.WrapTableOrFieldName("orders"))
        ' QUOTENAME doubles the quote character: a single quote by default, or the character
        ' passed in.
        Assert.Equal("it''s", SqlServer.QUOTENAME("it's"))
        Assert.Equal("a]]b", SqlServer.QUOTENAME("a]b", "]"))
        ' Joins the wrapped column names with commas; the case-duplicate column is not renamed
        ' here.
        Assert.Equal("[Name],[name],[born]", SqlServer.getDatatableFields(People()))
    End Sub

    <Fact>
    Public Sub WritesRowValuesForInsertStatements()
        Dim dt As New DataTable()
        dt.Columns.Add("s", GetType(String))
        dt.Columns.Add("d", GetType(DateTime))
        dt.Columns.Add("n", GetType(Double))
        dt.Columns.Add("g", GetType(Guid))
        dt.Rows.Add("it's", New DateTime(2021, 3, 4, 13, 5, 6), 2.5, Guid.Empty)
        dt.Rows.Add(DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)
        ' PostgreSQL wraps strings in single quotes and doubles any embedded one. Dates appear as
        ' 2021/3/4 13:05:06, and numbers stay unquoted.
        Assert.Equal("'it''s','2021/3/4 13:05:06',2.5,'00000000-0000-0000-0000-000000000000'", Postgres.getDataRowValues(dt.Rows(0)))
        ' MySQL wraps values in double quotes and leaves an embedded single quote unchanged.
        Assert.Equal("""it's"",""2021/3/4 13:05:06"",2.5,""00000000-0000-0000-0000-000000000000""", MySql.getDataRowValues(dt.Rows(0)))
        Assert.Equal("'it''s','2021/3/4 13:05:06',2.5,'00000000-0000-0000-0000-000000000000'", OfType(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_NuoDB).getDataRowValues(dt.Rows(0)))
        ' DBNull becomes null, or an empty field when the second argument is False.
        Assert.Equal("null,null,null,null", Postgres.getDataRowValues(dt.Rows(1)))
        Assert.Equal(",,,", Postgres.getDataRowValues(dt.Rows(1), False))
    End Sub

    <Fact>
    Public Sub EstimatesTheSizeOfADataTable()
        Dim dt As New DataTable()
        ' The MaxLength values of 10 and 5 drive the estimate when the first argument is True.
        dt.Columns.Add("s", GetType(String)).MaxLength = 10
        dt.Columns.Add("t", GetType(String)).MaxLength = 5
        For i As Integer = 1 To 4
            dt.Rows.Add(New String("x"c, i), "ab")
        Next
        ' 60 equals 4 rows times the summed MaxLength of 15 (10 + 5).
        Assert.Equal(60L, SqlServer.GetDatatableSizeInBytes(dt, True))
        ' With False and 2, the expected 16 is written as 4 rows times 4.
        Assert.Equal(4L * 4, SqlServer.GetDatatableSizeInBytes(dt, False, 2))
    End Sub
End Class
