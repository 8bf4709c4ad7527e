Option Strict On
Option Explicit On

''' <summary>
''' The SQL statements and connection-string templates that SqlLib reads. Each setting is a
''' read-only String whose default value is its template; callers fill the placeholders in braces.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")> _
Friend NotInheritable Class SQLLibConfig
    Inherits Global.System.Configuration.ApplicationSettingsBase

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Data Source={ServerName};Initial Catalog={DatabaseName};User Id={Username};Password={Password};{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_DotNet_SQLAuthentication() As String
        Get
            Return CType(Me("SQLConnString_DotNet_SQLAuthentication"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Data Source={ServerName};Initial Catalog={DatabaseName};Integrated Security=SSPI;{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_DotNet_TrustedAuthentication() As String
        Get
            Return CType(Me("SQLConnString_DotNet_TrustedAuthentication"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Data Source={ServerName};Initial Catalog={DatabaseName};Authentication=Active Directory Integrated;Encrypt=True;TrustServerCertificate=False;{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_DotNet_SQLAuthentication_Azure() As String
        Get
            Return CType(Me("SQLConnString_DotNet_SQLAuthentication_Azure"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Data Source={ServerName};Initial Catalog={DatabaseName};Authentication=Active Directory Password;Encrypt=True;TrustServerCertificate=False;{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_DotNet_SQLAuthentication_Azure_UP() As String
        Get
            Return CType(Me("SQLConnString_DotNet_SQLAuthentication_Azure_UP"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=SQLOLEDB;Data Source={ServerName};Initial Catalog={DatabaseName};User Id={Username};Password={Password};{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_OLEDB_SQLAuthentication() As String
        Get
            Return CType(Me("SQLConnString_OLEDB_SQLAuthentication"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=SQLOLEDB;Data Source={ServerName};Initial Catalog={DatabaseName};Integrated Security=SSPI;{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_OLEDB_TrustedAuthentication() As String
        Get
            Return CType(Me("SQLConnString_OLEDB_TrustedAuthentication"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=SQLNCLI;Data Source={ServerName};Initial Catalog={DatabaseName};User Id={Username};Password={Password};{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_OLEDB_2005_SQLAuthentication() As String
        Get
            Return CType(Me("SQLConnString_OLEDB_2005_SQLAuthentication"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=SQLNCLI;Data Source={ServerName};Initial Catalog={DatabaseName};Integrated Security=SSPI;{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_OLEDB_2005_TrustedAuthentication() As String
        Get
            Return CType(Me("SQLConnString_OLEDB_2005_TrustedAuthentication"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=SQLNCLI10;Data Source={ServerName};Failover Partner={FailoverPartner};Initial Catalog={DatabaseName};User Id={Username};Password={Password};{Encrypt}Persist Security Info=False;{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_OLEDB_2008_SQLAuthentication() As String
        Get
            Return CType(Me("SQLConnString_OLEDB_2008_SQLAuthentication"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=SQLNCLI10;Data Source={ServerName};Failover Partner={FailoverPartner};Initial Catalog={DatabaseName};Integrated Security=SSPI;{Encrypt}Persist Security Info=False;{Protocol};{Mars};{Timeout}")>  _
    Public ReadOnly Property SQLConnString_OLEDB_2008_TrustedAuthentication() As String
        Get
            Return CType(Me("SQLConnString_OLEDB_2008_TrustedAuthentication"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Data Source=(localdb)\MSSQLLocalDB;Integrated Security=True;AttachDbFileName={DatabaseName}")>  _
    Public ReadOnly Property SQLConnString_LocalDb() As String
        Get
            Return CType(Me("SQLConnString_LocalDb"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=MSOLAP;Data Source=localhost;Integrated Security=SSPI")>  _
    Public ReadOnly Property SQLConnString_OLAP_OLEDB() As String
        Get
            Return CType(Me("SQLConnString_OLAP_OLEDB"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={DatabaseName};Jet OLEDB:Database Password={Password}")>  _
    Public ReadOnly Property AccessConnString_OleDb() As String
        Get
            Return CType(Me("AccessConnString_OleDb"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=OraOLEDB.Oracle;Data Source={ServerName};User Id={Username};Password={Password}")>  _
    Public ReadOnly Property SQLConnString_Oracle_OLEDB() As String
        Get
            Return CType(Me("SQLConnString_Oracle_OLEDB"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Driver={MySQL ODBC 5.1 Driver};Server={ServerName};Database={DatabaseName};Uid={Username};Password={Password};Option=3")>  _
    Public ReadOnly Property SQLConnString_MySQL_Provider() As String
        Get
            Return CType(Me("SQLConnString_MySQL_Provider"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Driver={NuoDB};Server={ServerName};Database={DatabaseName};User={Username};Password={Password}")>  _
    Public ReadOnly Property SQLConnString_NuoDB_ODBC() As String
        Get
            Return CType(Me("SQLConnString_NuoDB_ODBC"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Driver={PostgreSQL ANSI};Server={ServerName};Port=5432;Database={DatabaseName};Uid={Username};Pwd={Password}")>  _
    Public ReadOnly Property SQLConnString_PostgreSQL_ODBC_ANSI() As String
        Get
            Return CType(Me("SQLConnString_PostgreSQL_ODBC_ANSI"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Driver={PostgreSQL Unicode};Server={ServerName};Port=5432;Database={DatabaseName};Uid={Username};Pwd={Password}")>  _
    Public ReadOnly Property SQLConnString_PostgreSQL_ODBC_UNICODE() As String
        Get
            Return CType(Me("SQLConnString_PostgreSQL_ODBC_UNICODE"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Driver={Firebird/InterBase(r) driver};Dbname={ServerName}:{DatabaseName};Uid={Username};Pwd={Password}")>  _
    Public ReadOnly Property SQLConnString_FireBird_ODBC() As String
        Get
            Return CType(Me("SQLConnString_FireBird_ODBC"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("EXEC sp_configure 'remote admin connections', 1;" & vbCrLf & _
        "RECONFIGURE;")>  _
    Public ReadOnly Property sqlConfig_EnableDAC() As String
        Get
            Return CType(Me("sqlConfig_EnableDAC"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT CAST(SERVERPROPERTY('ProductVersion') AS nvarchar(128)) AS SQLVersion," & vbCrLf & _
        " CAST(SERVERPROPERTY('ProductLevel') AS nvarchar(128)) AS SQLServicePack," & vbCrLf & _
        " CAST(SERVERPROPERTY('Edition') AS nvarchar(128)) AS SQLEdition")>  _
    Public ReadOnly Property sql_GetVersion_SQLServer() As String
        Get
            Return CType(Me("sql_GetVersion_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT @@VERSION")>  _
    Public ReadOnly Property sql_GetVersion_MySQL() As String
        Get
            Return CType(Me("sql_GetVersion_MySQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT CAST(version() AS varchar(512)) AS version")>  _
    Public ReadOnly Property sql_GetVersion_PostgreSQL() As String
        Get
            Return CType(Me("sql_GetVersion_PostgreSQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT banner FROM v$version WHERE banner LIKE 'Oracle%'")>  _
    Public ReadOnly Property sql_GetVersion_Oracle() As String
        Get
            Return CType(Me("sql_GetVersion_Oracle"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT CAST(so.name AS nvarchar(1000)) AS object_name, CAST('{db_name}' AS nvarchar(128)) AS database_name," & vbCrLf & _
        " SCHEMA_NAME(so.schema_id) AS schema_name, so.type AS object_type, so.type_desc AS object_type_desc" & vbCrLf & _
        "FROM [{db_name}].sys.objects so" & vbCrLf & _
        "LEFT JOIN [{db_name}].sys.sql_modules sm ON sm.object_id = so.object_id" & vbCrLf & _
        "WHERE (so.name like '{search_string}' OR 1=0) AND {object_type_filter}")>  _
    Public ReadOnly Property sql_SearchString_Template_Basic_SQLServer() As String
        Get
            Return CType(Me("sql_SearchString_Template_Basic_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT object_name, database_name, TYPE AS object_type FROM (" & vbCrLf & _
        " SELECT CAST(table_name AS CHAR(1000)) AS object_name, CAST(table_schema AS CHAR(128)) AS database_name," & vbCrLf & _
        "  CASE table_type WHEN 'VIEW' THEN 'V' WHEN 'BASE TABLE' THEN 'U' ELSE 'S' END AS TYPE" & vbCrLf & _
        " FROM information_schema.tables WHERE table_schema = '{db_name}'" & vbCrLf & _
        " UNION ALL" & vbCrLf & _
        " SELECT routine_name, routine_schema, CASE routine_type WHEN 'PROCEDURE' THEN 'P' ELSE 'FN' END" & vbCrLf & _
        " FROM information_schema.routines WHERE routine_schema = '{db_name}'" & vbCrLf & _
        " UNION ALL" & vbCrLf & _
        " SELECT trigger_name, trigger_schema, 'TR' FROM information_schema.triggers WHERE trigger_schema = '{db_name}'" & vbCrLf & _
        ") o WHERE object_name LIKE '{search_string}' AND {object_type_filter}")>  _
    Public ReadOnly Property sql_SearchString_Template_Basic_MySQL() As String
        Get
            Return CType(Me("sql_SearchString_Template_Basic_MySQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT object_name, database_name, schema_name, TYPE AS object_type FROM (" & vbCrLf & _
        " SELECT CAST(table_name AS varchar(1000)) AS object_name, CAST(table_catalog AS varchar(128)) AS database_name," & vbCrLf & _
        "  CAST(table_schema AS varchar(128)) AS schema_name," & vbCrLf & _
        "  CAST(CASE table_type WHEN 'VIEW' THEN 'V' WHEN 'BASE TABLE' THEN CASE WHEN table_schema IN ('pg_catalog', 'information_schema') THEN 'S' ELSE 'U' END ELSE 'S' END AS varchar(2)) AS TYPE" & vbCrLf & _
        " FROM information_schema.tables" & vbCrLf & _
        " UNION ALL" & vbCrLf & _
        " SELECT CAST(routine_name AS varchar(1000)), CAST(routine_catalog AS varchar(128)), CAST(routine_schema AS varchar(128))," & vbCrLf & _
        "  CAST(CASE routine_type WHEN 'PROCEDURE' THEN 'P' ELSE 'FN' END AS varchar(2))" & vbCrLf & _
        " FROM information_schema.routines WHERE routine_schema NOT IN ('pg_catalog', 'information_schema')" & vbCrLf & _
        " UNION ALL" & vbCrLf & _
        " SELECT CAST(trigger_name AS varchar(1000)), CAST(trigger_catalog AS varchar(128)), CAST(trigger_schema AS varchar(128)), CAST('TR' AS varchar(2))" & vbCrLf & _
        " FROM information_schema.triggers" & vbCrLf & _
        ") o WHERE database_name = '{db_name}' AND object_name LIKE '{search_string}' AND {object_type_filter}")>  _
    Public ReadOnly Property sql_SearchString_Template_Basic_PostgreSQL() As String
        Get
            Return CType(Me("sql_SearchString_Template_Basic_PostgreSQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DB_NAME(mid.database_id) AS database_name, OBJECT_SCHEMA_NAME(mid.object_id, mid.database_id) AS schema_name," & vbCrLf & _
        " OBJECT_NAME(mid.object_id, mid.database_id) AS table_name, mid.equality_columns, mid.inequality_columns, mid.included_columns," & vbCrLf & _
        " migs.user_seeks, migs.user_scans, migs.avg_total_user_cost, migs.avg_user_impact," & vbCrLf & _
        " migs.avg_total_user_cost * migs.avg_user_impact * (migs.user_seeks + migs.user_scans) AS improvement_measure" & vbCrLf & _
        "FROM sys.dm_db_missing_index_groups mig" & vbCrLf & _
        "JOIN sys.dm_db_missing_index_group_stats migs ON migs.group_handle = mig.index_group_handle" & vbCrLf & _
        "JOIN sys.dm_db_missing_index_details mid ON mid.index_handle = mig.index_handle" & vbCrLf & _
        "WHERE mid.database_id = DB_ID()" & vbCrLf & _
        "ORDER BY improvement_measure DESC")>  _
    Public ReadOnly Property SQL_GetMissingIndexes() As String
        Get
            Return CType(Me("SQL_GetMissingIndexes"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT OBJECT_SCHEMA_NAME(i.object_id) AS schema_name, OBJECT_NAME(i.object_id) AS table_name, i.name AS index_name," & vbCrLf & _
        " ISNULL(us.user_updates, 0) AS user_updates," & vbCrLf & _
        " CAST(SUM(ps.used_page_count) * 8 AS bigint) AS index_size_k" & vbCrLf & _
        "FROM sys.indexes i" & vbCrLf & _
        "JOIN sys.dm_db_partition_stats ps ON ps.object_id = i.object_id AND ps.index_id = i.index_id" & vbCrLf & _
        "LEFT JOIN sys.dm_db_index_usage_stats us ON us.database_id = DB_ID() AND us.object_id = i.object_id AND us.index_id = i.index_id" & vbCrLf & _
        "WHERE OBJECTPROPERTY(i.object_id, 'IsUserTable') = 1 AND i.index_id > 1 AND i.is_primary_key = 0 AND i.is_unique_constraint = 0" & vbCrLf & _
        " AND ISNULL(us.user_seeks, 0) + ISNULL(us.user_scans, 0) + ISNULL(us.user_lookups, 0) = 0" & vbCrLf & _
        "GROUP BY i.object_id, i.name, us.user_updates")>  _
    Public ReadOnly Property sql_GetUnusedIndexes() As String
        Get
            Return CType(Me("sql_GetUnusedIndexes"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("DECLARE @tablename nvarchar(300);" & vbCrLf & _
        "/*SET @tablename = '%1';*/" & vbCrLf & _
        "SELECT TOP 1 c.name" & vbCrLf & _
        "FROM sys.columns c" & vbCrLf & _
        "LEFT JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id AND ic.key_ordinal = 1" & vbCrLf & _
        "LEFT JOIN sys.indexes i ON i.object_id = ic.object_id AND i.index_id = ic.index_id" & vbCrLf & _
        "WHERE c.object_id = OBJECT_ID(@tablename)" & vbCrLf & _
        "ORDER BY CASE WHEN i.is_primary_key = 1 THEN 0 WHEN i.type = 1 THEN 1 WHEN i.is_unique = 1 THEN 2 WHEN i.index_id IS NOT NULL THEN 3 ELSE 4 END, c.column_id")>  _
    Public ReadOnly Property sql_BestSortableColumn() As String
        Get
            Return CType(Me("sql_BestSortableColumn"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT d.name AS dbname, CAST(SUM(CAST(mf.size AS bigint)) * 8 / 1024.0 AS decimal(18, 2)) AS size_mb," & vbCrLf & _
        " CAST(SUM(CASE WHEN mf.type = 0 THEN CAST(mf.size AS bigint) ELSE 0 END) * 8 / 1024.0 AS decimal(18, 2)) AS data_size_mb," & vbCrLf & _
        " CAST(SUM(CASE WHEN mf.type = 1 THEN CAST(mf.size AS bigint) ELSE 0 END) * 8 / 1024.0 AS decimal(18, 2)) AS log_size_mb" & vbCrLf & _
        "FROM sys.master_files mf" & vbCrLf & _
        "JOIN sys.databases d ON d.database_id = mf.database_id" & vbCrLf & _
        "GROUP BY d.name" & vbCrLf & _
        "ORDER BY d.name")>  _
    Public ReadOnly Property sql_GetAllDatabasesSize() As String
        Get
            Return CType(Me("sql_GetAllDatabasesSize"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DB_NAME() AS dbname, CAST(SUM(CAST(size AS bigint)) * 8 / 1024.0 AS decimal(18, 2)) AS size_mb," & vbCrLf & _
        " CAST(SUM(CASE WHEN type = 0 THEN CAST(size AS bigint) ELSE 0 END) * 8 / 1024.0 AS decimal(18, 2)) AS data_size_mb," & vbCrLf & _
        " CAST(SUM(CASE WHEN type = 1 THEN CAST(size AS bigint) ELSE 0 END) * 8 / 1024.0 AS decimal(18, 2)) AS log_size_mb" & vbCrLf & _
        "FROM sys.database_files")>  _
    Public ReadOnly Property sql_GetAllDatabasesSize_permissionOverride() As String
        Get
            Return CType(Me("sql_GetAllDatabasesSize_permissionOverride"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT name AS Database_name, database_id, create_date, compatibility_level, collation_name, state_desc," & vbCrLf & _
        " recovery_model_desc, user_access_desc, is_read_only, is_auto_close_on, is_auto_shrink_on, page_verify_option_desc" & vbCrLf & _
        "FROM sys.databases" & vbCrLf & _
        "WHERE database_id = DB_ID()")>  _
    Public ReadOnly Property sql_GetDatabaseProperties() As String
        Get
            Return CType(Me("sql_GetDatabaseProperties"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT name AS Database_name, database_id, create_date, compatibility_level, collation_name, state_desc," & vbCrLf & _
        " recovery_model_desc, user_access_desc, is_read_only, is_auto_close_on, is_auto_shrink_on, page_verify_option_desc" & vbCrLf & _
        "FROM sys.databases" & vbCrLf & _
        "ORDER BY name")>  _
    Public ReadOnly Property sql_GetDatabaseProperties_All() As String
        Get
            Return CType(Me("sql_GetDatabaseProperties_All"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("DECLARE @tname NVARCHAR(300) = '';" & vbCrLf & _
        "SELECT 'CREATE TABLE ' + @tname + ' (' + STUFF((" & vbCrLf & _
        " SELECT ', ' + QUOTENAME(c.name) + ' ' + TYPE_NAME(c.user_type_id)" & vbCrLf & _
        "  + CASE WHEN TYPE_NAME(c.user_type_id) IN ('varchar', 'char', 'varbinary', 'binary')" & vbCrLf & _
        "     THEN '(' + CASE WHEN c.max_length = -1 THEN 'MAX' ELSE CAST(c.max_length AS varchar(10)) END + ')'" & vbCrLf & _
        "    WHEN TYPE_NAME(c.user_type_id) IN ('nvarchar', 'nchar')" & vbCrLf & _
        "     THEN '(' + CASE WHEN c.max_length = -1 THEN 'MAX' ELSE CAST(c.max_length / 2 AS varchar(10)) END + ')'" & vbCrLf & _
        "    WHEN TYPE_NAME(c.user_type_id) IN ('decimal', 'numeric')" & vbCrLf & _
        "     THEN '(' + CAST(c.precision AS varchar(10)) + ',' + CAST(c.scale AS varchar(10)) + ')'" & vbCrLf & _
        "    ELSE '' END" & vbCrLf & _
        "  + CASE WHEN c.is_identity = 1 THEN ' IDENTITY(' + CAST(IDENT_SEED(@tname) AS varchar(30)) + ',' + CAST(IDENT_INCR(@tname) AS varchar(30)) + ')' ELSE '' END" & vbCrLf & _
        "  + CASE WHEN c.is_nullable = 0 THEN ' NOT NULL' ELSE ' NULL' END" & vbCrLf & _
        " FROM sys.columns c" & vbCrLf & _
        " WHERE c.object_id = OBJECT_ID(@tname)" & vbCrLf & _
        " ORDER BY c.column_id" & vbCrLf & _
        " FOR XML PATH(''), TYPE).value('.', 'nvarchar(max)'), 1, 2, '')" & vbCrLf & _
        " + ISNULL((SELECT ', CONSTRAINT ' + QUOTENAME(k.name) + ' PRIMARY KEY (' + STUFF((" & vbCrLf & _
        "   SELECT ', ' + QUOTENAME(c.name) FROM sys.index_columns ic" & vbCrLf & _
        "   JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id" & vbCrLf & _
        "   WHERE ic.object_id = k.parent_object_id AND ic.index_id = k.unique_index_id" & vbCrLf & _
        "   ORDER BY ic.key_ordinal FOR XML PATH(''), TYPE).value('.', 'nvarchar(max)'), 1, 2, '') + ')'" & vbCrLf & _
        "  FROM sys.key_constraints k WHERE k.parent_object_id = OBJECT_ID(@tname) AND k.type = 'PK'), '')" & vbCrLf & _
        " + ')' AS create_table_sql")>  _
    Public ReadOnly Property sql_showCreateTableSyntax() As String
        Get
            Return CType(Me("sql_showCreateTableSyntax"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT SCHEMA_NAME(t.schema_id) AS schema_name, t.name AS table_name, t.create_date, t.modify_date," & vbCrLf & _
        " SUM(CASE WHEN ps.index_id IN (0, 1) THEN ps.row_count ELSE 0 END) AS row_count," & vbCrLf & _
        " SUM(ps.reserved_page_count) * 8 AS reserved_kb," & vbCrLf & _
        " SUM(CASE WHEN ps.index_id IN (0, 1) THEN ps.in_row_data_page_count + ps.lob_used_page_count + ps.row_overflow_used_page_count ELSE 0 END) * 8 AS data_kb," & vbCrLf & _
        " SUM(CASE WHEN ps.index_id > 1 THEN ps.used_page_count ELSE 0 END) * 8 AS index_kb" & vbCrLf & _
        "FROM sys.tables t" & vbCrLf & _
        "LEFT JOIN sys.dm_db_partition_stats ps ON ps.object_id = t.object_id" & vbCrLf & _
        "GROUP BY t.schema_id, t.name, t.create_date, t.modify_date" & vbCrLf & _
        "ORDER BY schema_name, table_name")>  _
    Public ReadOnly Property sql_ListTables_Full_SQLServer() As String
        Get
            Return CType(Me("sql_ListTables_Full_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("WITH sizes AS (" & vbCrLf & _
        " SELECT ps.object_id," & vbCrLf & _
        "  SUM(CASE WHEN ps.index_id IN (0, 1) THEN ps.row_count ELSE 0 END) AS row_count," & vbCrLf & _
        "  SUM(ps.reserved_page_count) * 8 AS total_size_kb," & vbCrLf & _
        "  SUM(CASE WHEN ps.index_id > 1 THEN ps.used_page_count ELSE 0 END) * 8 AS index_size_kb" & vbCrLf & _
        " FROM sys.dm_db_partition_stats ps GROUP BY ps.object_id" & vbCrLf & _
        "), usage AS (" & vbCrLf & _
        " SELECT us.object_id," & vbCrLf & _
        "  SUM(us.user_seeks + us.user_scans + us.user_lookups) AS reads," & vbCrLf & _
        "  SUM(us.user_updates) AS writes" & vbCrLf & _
        " FROM sys.dm_db_index_usage_stats us WHERE us.database_id = DB_ID() GROUP BY us.object_id" & vbCrLf & _
        "), final AS (" & vbCrLf & _
        " SELECT SCHEMA_NAME(t.schema_id) AS schema_name, t.name AS table_name, t.create_date, t.modify_date," & vbCrLf & _
        "  ISNULL(s.row_count, 0) AS row_count, ISNULL(s.total_size_kb, 0) AS total_size_kb, ISNULL(s.index_size_kb, 0) AS index_size_kb," & vbCrLf & _
        "  ISNULL(u.reads, 0) AS reads, ISNULL(u.writes, 0) AS writes," & vbCrLf & _
        "  RANK() OVER (ORDER BY ISNULL(u.reads, 0) DESC) AS table_rank_read," & vbCrLf & _
        "  RANK() OVER (ORDER BY ISNULL(u.writes, 0) DESC) AS table_rank_write," & vbCrLf & _
        "  RANK() OVER (ORDER BY ISNULL(u.reads, 0) + ISNULL(u.writes, 0) DESC) AS table_rank_total" & vbCrLf & _
        " FROM sys.tables t" & vbCrLf & _
        " LEFT JOIN sizes s ON s.object_id = t.object_id" & vbCrLf & _
        " LEFT JOIN usage u ON u.object_id = t.object_id" & vbCrLf & _
        ")" & vbCrLf & _
        "SELECT * FROM final" & vbCrLf & _
        "ORDER BY table_name")>  _
    Public ReadOnly Property sql_ListTables_Full_New_SQLServer() As String
        Get
            Return CType(Me("sql_ListTables_Full_New_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT SCHEMA_NAME(schema_id) AS schema_name, name AS table_name" & vbCrLf & _
        "FROM sys.tables" & vbCrLf & _
        "ORDER BY schema_name, table_name")>  _
    Public ReadOnly Property sql_ListTables_Simple_SQLServer() As String
        Get
            Return CType(Me("sql_ListTables_Simple_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT table_name, table_type, engine, table_rows, data_length, index_length, data_length + index_length AS total_length," & vbCrLf & _
        " create_time, update_time, table_collation" & vbCrLf & _
        "FROM information_schema.tables" & vbCrLf & _
        "WHERE table_schema = '{database}'" & vbCrLf & _
        "ORDER BY table_name")>  _
    Public ReadOnly Property sql_ListTables_Full_MySQL() As String
        Get
            Return CType(Me("sql_ListTables_Full_MySQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT table_name" & vbCrLf & _
        "FROM information_schema.tables" & vbCrLf & _
        "WHERE table_schema = DATABASE() AND table_type = 'BASE TABLE'" & vbCrLf & _
        "ORDER BY table_name")>  _
    Public ReadOnly Property sql_ListTables_Simple_MySQL() As String
        Get
            Return CType(Me("sql_ListTables_Simple_MySQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT CAST(table_schema AS varchar(128)) AS table_schema, CAST(table_name AS varchar(128)) AS table_name" & vbCrLf & _
        "FROM information_schema.tables" & vbCrLf & _
        "WHERE table_type = 'BASE TABLE' AND table_schema NOT IN ('pg_catalog', 'information_schema')" & vbCrLf & _
        "ORDER BY table_schema, table_name")>  _
    Public ReadOnly Property sql_ListTables_Simple_PostgreSQL() As String
        Get
            Return CType(Me("sql_ListTables_Simple_PostgreSQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("DECLARE @TheTable nvarchar(300);" & vbCrLf & _
        "SET @TheTable = '{table}';" & vbCrLf & _
        "SELECT SCHEMA_NAME(t.schema_id) AS schema_name, t.name AS table_name, t.create_date, t.modify_date," & vbCrLf & _
        " (SELECT SUM(p.rows) FROM sys.partitions p WHERE p.object_id = t.object_id AND p.index_id IN (0, 1)) AS row_count," & vbCrLf & _
        " (SELECT COUNT(*) FROM sys.columns c WHERE c.object_id = t.object_id) AS column_count," & vbCrLf & _
        " (SELECT COUNT(*) FROM sys.indexes i WHERE i.object_id = t.object_id AND i.index_id > 0) AS index_count" & vbCrLf & _
        "FROM sys.tables t" & vbCrLf & _
        "WHERE t.object_id = OBJECT_ID(@TheTable);" & vbCrLf & _
        "SELECT COUNT(1) AS referencing_entities FROM sys.dm_sql_referencing_entities(@TheTable,'OBJECT');" & vbCrLf & _
        "----- Ref's" & vbCrLf & _
        "SELECT r.referencing_schema_name + '.' + r.referencing_entity_name AS RefObject, o.type AS RefObjectType, o.type_desc" & vbCrLf & _
        "FROM sys.dm_sql_referencing_entities(@TheTable,'OBJECT') r" & vbCrLf & _
        "JOIN sys.objects o ON o.object_id = r.referencing_id;" & vbCrLf & _
        "----- EndRef" & vbCrLf & _
        "--{sql2014}SELECT t.is_memory_optimized, t.durability_desc FROM sys.tables t WHERE t.object_id = OBJECT_ID(@TheTable);" & vbCrLf & _
        "SELECT 0 AS is_memory_optimized,'N/A' AS durability_desc" & vbCrLf & _
        ";")>  _
    Public ReadOnly Property sql_GetTableProperties() As String
        Get
            Return CType(Me("sql_GetTableProperties"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT physical_memory_in_bytes / 1048576 AS physical_memory_mb," & vbCrLf & _
        " bpool_committed * 8 / 1024 AS committed_mb, bpool_commit_target * 8 / 1024 AS target_mb," & vbCrLf & _
        " virtual_memory_in_bytes / 1048576 AS virtual_memory_mb, cpu_count" & vbCrLf & _
        "FROM sys.dm_os_sys_info")>  _
    Public ReadOnly Property sql_memoryinfo_SQLServer_2005() As String
        Get
            Return CType(Me("sql_memoryinfo_SQLServer_2005"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT i.physical_memory_in_bytes / 1048576 AS physical_memory_mb," & vbCrLf & _
        " i.bpool_committed * 8 / 1024 AS committed_mb, i.bpool_commit_target * 8 / 1024 AS target_mb," & vbCrLf & _
        " i.virtual_memory_in_bytes / 1048576 AS virtual_memory_mb, i.cpu_count," & vbCrLf & _
        " m.available_physical_memory_kb / 1024 AS available_physical_memory_mb, m.system_memory_state_desc" & vbCrLf & _
        "FROM sys.dm_os_sys_info i CROSS JOIN sys.dm_os_sys_memory m")>  _
    Public ReadOnly Property sql_memoryinfo_SQLServer_2008() As String
        Get
            Return CType(Me("sql_memoryinfo_SQLServer_2008"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT i.physical_memory_kb / 1024 AS physical_memory_mb," & vbCrLf & _
        " i.committed_kb / 1024 AS committed_mb, i.committed_target_kb / 1024 AS target_mb," & vbCrLf & _
        " i.virtual_memory_kb / 1024 AS virtual_memory_mb, i.cpu_count," & vbCrLf & _
        " m.available_physical_memory_kb / 1024 AS available_physical_memory_mb, m.system_memory_state_desc" & vbCrLf & _
        "FROM sys.dm_os_sys_info i CROSS JOIN sys.dm_os_sys_memory m")>  _
    Public ReadOnly Property sql_memoryinfo_SQLServer_2012() As String
        Get
            Return CType(Me("sql_memoryinfo_SQLServer_2012"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT ISNULL(SUM(p.rows), 0) FROM sys.partitions p WHERE p.object_id = OBJECT_ID('{object_name}') AND p.index_id IN (0, 1)")>  _
    Public ReadOnly Property sql_rowcount_table_quick_SQLServer() As String
        Get
            Return CType(Me("sql_rowcount_table_quick_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT COUNT(*) FROM {object_name}")>  _
    Public ReadOnly Property sql_rowcount_table_regular_SQLServer() As String
        Get
            Return CType(Me("sql_rowcount_table_regular_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT COUNT(*) FROM ({object_name}) AS q")>  _
    Public ReadOnly Property sql_rowcount_tablequery_SQLServer() As String
        Get
            Return CType(Me("sql_rowcount_tablequery_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT CAST('{db_name}' AS varchar(128)) AS ""Database"", COUNT(*) AS ""ObjectsChecksum""" & vbCrLf & _
        "FROM information_schema.columns" & vbCrLf & _
        "WHERE table_catalog = '{db_name}' OR table_schema = '{db_name}'")>  _
    Public ReadOnly Property sql_ObjectsChecksum_SqlServer() As String
        Get
            Return CType(Me("sql_ObjectsChecksum_SqlServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SET NOCOUNT ON;" & vbCrLf & _
        "DECLARE @busy1 bigint, @idle1 bigint, @busy2 bigint, @idle2 bigint;" & vbCrLf & _
        "SELECT @busy1 = @@CPU_BUSY, @idle1 = @@IDLE;" & vbCrLf & _
        "WAITFOR DELAY '0:00:01.000';" & vbCrLf & _
        "SELECT @busy2 = @@CPU_BUSY, @idle2 = @@IDLE;" & vbCrLf & _
        "SELECT ISNULL(CAST((@busy2 - @busy1) * 100.0 / NULLIF((@busy2 - @busy1) + (@idle2 - @idle1), 0) AS float), 0) AS cpu_usage_percent")>  _
    Public ReadOnly Property sql_cpu_SQLServer() As String
        Get
            Return CType(Me("sql_cpu_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DB_NAME() AS database_name, f.file_id, f.name AS logical_name, f.physical_name, f.type_desc," & vbCrLf & _
        " ISNULL(fg.name, 'LOG') AS filegroup_name," & vbCrLf & _
        " CAST(f.size AS bigint) * 8 / 1024 AS size_mb," & vbCrLf & _
        " CAST(FILEPROPERTY(f.name, 'SpaceUsed') AS bigint) * 8 / 1024 AS used_mb," & vbCrLf & _
        " CASE WHEN f.max_size = -1 THEN -1 ELSE CAST(f.max_size AS bigint) * 8 / 1024 END AS max_size_mb," & vbCrLf & _
        " CASE WHEN f.is_percent_growth = 1 THEN CAST(f.growth AS varchar(10)) + '%' ELSE CAST(CAST(f.growth AS bigint) * 8 / 1024 AS varchar(20)) + ' MB' END AS growth" & vbCrLf & _
        "FROM sys.database_files f" & vbCrLf & _
        "LEFT JOIN sys.filegroups fg ON fg.data_space_id = f.data_space_id")>  _
    Public ReadOnly Property sql_Database_File_FileGroup_Stats_SQLServer() As String
        Get
            Return CType(Me("sql_Database_File_FileGroup_Stats_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DB_NAME(vfs.database_id) AS database_name, vfs.file_id, mf.name AS logical_name, mf.physical_name," & vbCrLf & _
        " vfs.num_of_reads, vfs.num_of_bytes_read, vfs.num_of_writes, vfs.num_of_bytes_written, vfs.sample_ms," & vbCrLf & _
        " vfs.io_stall_read_ms, vfs.io_stall_write_ms," & vbCrLf & _
        " CAST(0 AS bigint) AS num_of_bytes_read_since_last_call, CAST(0 AS bigint) AS num_of_bytes_write_since_last_call," & vbCrLf & _
        " CAST(0 AS float) AS avg_bytes_read_per_second, CAST(0 AS float) AS avg_bytes_write_per_second" & vbCrLf & _
        "FROM sys.dm_io_virtual_file_stats(DB_ID(), NULL) vfs" & vbCrLf & _
        "JOIN sys.database_files mf ON mf.file_id = vfs.file_id" & vbCrLf & _
        "WHERE '{LogicalFileName}' = '{' + 'LogicalFileName}' OR mf.name = '{LogicalFileName}'")>  _
    Public ReadOnly Property sql_getFileStats() As String
        Get
            Return CType(Me("sql_getFileStats"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT SCHEMA_NAME(t.schema_id) AS schema_name, t.name AS table_name, ds.name AS filegroup_name," & vbCrLf & _
        " x.is_memory_optimized, x.durability_desc" & vbCrLf & _
        "FROM sys.tables t" & vbCrLf & _
        "JOIN sys.indexes i ON i.object_id = t.object_id AND i.index_id IN (0, 1)" & vbCrLf & _
        "JOIN sys.data_spaces ds ON ds.data_space_id = i.data_space_id" & vbCrLf & _
        "-- {sql2014}CROSS APPLY (SELECT CAST(t.is_memory_optimized AS int) AS is_memory_optimized, t.durability_desc) x" & vbCrLf & _
        "CROSS JOIN (SELECT 'N/A' AS durability_desc, 0 AS is_memory_optimized) x" & vbCrLf & _
        "WHERE ds.name = '{filegroup}'" & vbCrLf & _
        "ORDER BY schema_name, table_name")>  _
    Public ReadOnly Property sql_ListTables_PerFileGroup_SQLServer() As String
        Get
            Return CType(Me("sql_ListTables_PerFileGroup_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT SCHEMA_NAME(t.schema_id) AS schema_name, t.name AS table_name, t.create_date, t.modify_date" & vbCrLf & _
        "FROM sys.tables t" & vbCrLf & _
        "WHERE t.is_ms_shipped = 0" & vbCrLf & _
        " AND NOT EXISTS (SELECT 1 FROM sys.foreign_keys fk WHERE fk.parent_object_id = t.object_id OR fk.referenced_object_id = t.object_id)" & vbCrLf & _
        " AND NOT EXISTS (SELECT 1 FROM sys.sql_expression_dependencies d WHERE d.referenced_id = t.object_id)" & vbCrLf & _
        "ORDER BY schema_name, table_name")>  _
    Public ReadOnly Property sql_GetOrphanTablesList() As String
        Get
            Return CType(Me("sql_GetOrphanTablesList"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT s.session_id AS blocking_session_id, s.login_name, s.host_name, s.program_name, DB_NAME(r.database_id) AS database_name," & vbCrLf & _
        " (SELECT COUNT(*) FROM sys.dm_exec_requests b WHERE b.blocking_session_id = s.session_id) AS blocked_sessions," & vbCrLf & _
        " (SELECT MAX(b.wait_time) FROM sys.dm_exec_requests b WHERE b.blocking_session_id = s.session_id) AS max_wait_time_ms," & vbCrLf & _
        " t.text AS sql_text" & vbCrLf & _
        "FROM sys.dm_exec_sessions s" & vbCrLf & _
        "LEFT JOIN sys.dm_exec_requests r ON r.session_id = s.session_id" & vbCrLf & _
        "LEFT JOIN sys.dm_exec_connections c ON c.session_id = s.session_id" & vbCrLf & _
        "OUTER APPLY sys.dm_exec_sql_text(c.most_recent_sql_handle) t" & vbCrLf & _
        "WHERE EXISTS (SELECT 1 FROM sys.dm_exec_requests b WHERE b.blocking_session_id = s.session_id)" & vbCrLf & _
        " AND ISNULL(r.blocking_session_id, 0) = 0")>  _
    Public ReadOnly Property sql_GetMasterBlockersInfo() As String
        Get
            Return CType(Me("sql_GetMasterBlockersInfo"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT r.session_id, r.status, r.command, DB_NAME(r.database_id) AS database_name, s.login_name, s.host_name, s.program_name," & vbCrLf & _
        " r.start_time, r.total_elapsed_time AS elapsed_ms, r.cpu_time, r.reads, r.writes, r.logical_reads, r.wait_type, r.blocking_session_id," & vbCrLf & _
        " SUBSTRING(t.text, r.statement_start_offset / 2 + 1," & vbCrLf & _
        "  (CASE WHEN r.statement_end_offset = -1 THEN DATALENGTH(t.text) ELSE r.statement_end_offset END - r.statement_start_offset) / 2 + 1) AS statement_text" & vbCrLf & _
        "FROM sys.dm_exec_requests r" & vbCrLf & _
        "JOIN sys.dm_exec_sessions s ON s.session_id = r.session_id" & vbCrLf & _
        "CROSS APPLY sys.dm_exec_sql_text(r.sql_handle) t" & vbCrLf & _
        "WHERE r.session_id <> @@SPID AND s.is_user_process = 1" & vbCrLf & _
        "ORDER BY r.total_elapsed_time DESC")>  _
    Public ReadOnly Property sql_GetActiveSQLCommands_SQLServer() As String
        Get
            Return CType(Me("sql_GetActiveSQLCommands_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT st.session_id, s.login_name, s.host_name, s.program_name, DB_NAME(dt.database_id) AS database_name," & vbCrLf & _
        " at.transaction_id, at.name AS transaction_name, at.transaction_begin_time," & vbCrLf & _
        " DATEDIFF(second, at.transaction_begin_time, GETDATE()) AS open_seconds," & vbCrLf & _
        " dt.database_transaction_log_bytes_used AS log_bytes_used" & vbCrLf & _
        "FROM sys.dm_tran_session_transactions st" & vbCrLf & _
        "JOIN sys.dm_tran_active_transactions at ON at.transaction_id = st.transaction_id" & vbCrLf & _
        "LEFT JOIN sys.dm_tran_database_transactions dt ON dt.transaction_id = st.transaction_id" & vbCrLf & _
        "JOIN sys.dm_exec_sessions s ON s.session_id = st.session_id" & vbCrLf & _
        "ORDER BY at.transaction_begin_time")>  _
    Public ReadOnly Property sql_GetActiveOpenTransactions_SQLServer() As String
        Get
            Return CType(Me("sql_GetActiveOpenTransactions_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT j.name AS job_name, j.enabled, c.name AS category_name," & vbCrLf & _
        " MIN(CASE WHEN js.next_run_date > 0 THEN msdb.dbo.agent_datetime(js.next_run_date, js.next_run_time) END) AS next_run_datetime," & vbCrLf & _
        " MAX(CASE WHEN h.run_date > 0 THEN msdb.dbo.agent_datetime(h.run_date, h.run_time) END) AS last_run_datetime" & vbCrLf & _
        "FROM msdb.dbo.sysjobs j" & vbCrLf & _
        "LEFT JOIN msdb.dbo.syscategories c ON c.category_id = j.category_id" & vbCrLf & _
        "LEFT JOIN msdb.dbo.sysjobschedules js ON js.job_id = j.job_id" & vbCrLf & _
        "LEFT JOIN msdb.dbo.sysjobhistory h ON h.job_id = j.job_id AND h.step_id = 0" & vbCrLf & _
        "GROUP BY j.name, j.enabled, c.name" & vbCrLf & _
        "ORDER BY next_run_datetime")>  _
    Public ReadOnly Property sql_GetJobsOutlook_SqlServer() As String
        Get
            Return CType(Me("sql_GetJobsOutlook_SqlServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT j.name AS job_name, ja.start_execution_date, DATEDIFF(second, ja.start_execution_date, GETDATE()) AS running_seconds," & vbCrLf & _
        " ISNULL(ja.last_executed_step_id, 0) + 1 AS current_step_id" & vbCrLf & _
        "FROM msdb.dbo.sysjobactivity ja" & vbCrLf & _
        "JOIN msdb.dbo.sysjobs j ON j.job_id = ja.job_id" & vbCrLf & _
        "WHERE ja.session_id = (SELECT MAX(session_id) FROM msdb.dbo.syssessions)" & vbCrLf & _
        " AND ja.start_execution_date IS NOT NULL AND ja.stop_execution_date IS NULL" & vbCrLf & _
        "ORDER BY ja.start_execution_date")>  _
    Public ReadOnly Property sql_GetJobsCurrentlyRunning_SqlServer() As String
        Get
            Return CType(Me("sql_GetJobsCurrentlyRunning_SqlServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SET NOCOUNT ON;" & vbCrLf & _
        "DECLARE @batch1 bigint, @batch2 bigint, @comp1 bigint, @comp2 bigint;" & vbCrLf & _
        "SELECT @batch1 = cntr_value FROM sys.dm_os_performance_counters WHERE counter_name = 'Batch Requests/sec';" & vbCrLf & _
        "SELECT @comp1 = cntr_value FROM sys.dm_os_performance_counters WHERE counter_name = 'SQL Compilations/sec';" & vbCrLf & _
        "WAITFOR DELAY '0:00:01';" & vbCrLf & _
        "SELECT @batch2 = cntr_value FROM sys.dm_os_performance_counters WHERE counter_name = 'Batch Requests/sec';" & vbCrLf & _
        "SELECT @comp2 = cntr_value FROM sys.dm_os_performance_counters WHERE counter_name = 'SQL Compilations/sec';" & vbCrLf & _
        "SELECT @batch2 - @batch1 AS batch_requests, @comp2 - @comp1 AS sql_compilations," & vbCrLf & _
        " (SELECT COUNT(*) FROM sys.dm_exec_requests r JOIN sys.dm_exec_sessions s ON s.session_id = r.session_id WHERE s.is_user_process = 1) AS active_requests," & vbCrLf & _
        " (SELECT COUNT(*) FROM sys.dm_exec_sessions WHERE is_user_process = 1) AS user_sessions")>  _
    Public ReadOnly Property sql_GetLiveExecutionStatsCount() As String
        Get
            Return CType(Me("sql_GetLiveExecutionStatsCount"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("WITH history AS (" & vbCrLf & _
        " SELECT h.job_id, AVG((h.run_duration / 10000) * 3600 + ((h.run_duration / 100) % 100) * 60 + h.run_duration % 100) AS avg_seconds" & vbCrLf & _
        " FROM msdb.dbo.sysjobhistory h WHERE h.step_id = 0 AND h.run_status = 1 GROUP BY h.job_id" & vbCrLf & _
        ")" & vbCrLf & _
        "SELECT j.name AS job_name, ja.start_execution_date, DATEDIFF(second, ja.start_execution_date, GETDATE()) AS running_seconds, hi.avg_seconds" & vbCrLf & _
        "FROM msdb.dbo.sysjobactivity ja" & vbCrLf & _
        "JOIN msdb.dbo.sysjobs j ON j.job_id = ja.job_id" & vbCrLf & _
        "LEFT JOIN history hi ON hi.job_id = ja.job_id" & vbCrLf & _
        "WHERE ja.session_id = (SELECT MAX(session_id) FROM msdb.dbo.syssessions)" & vbCrLf & _
        " AND ja.start_execution_date IS NOT NULL AND ja.stop_execution_date IS NULL" & vbCrLf & _
        " AND DATEDIFF(second, ja.start_execution_date, GETDATE()) > ISNULL(hi.avg_seconds, 0)" & vbCrLf & _
        "ORDER BY running_seconds DESC")>  _
    Public ReadOnly Property sql_GetJobsLongRunning_SqlServer() As String
        Get
            Return CType(Me("sql_GetJobsLongRunning_SqlServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DB_NAME(vfs.database_id) AS database_name, mf.name AS logical_name, mf.physical_name, mf.type_desc," & vbCrLf & _
        " vfs.num_of_reads, vfs.num_of_bytes_read, vfs.io_stall_read_ms, vfs.num_of_writes, vfs.num_of_bytes_written, vfs.io_stall_write_ms," & vbCrLf & _
        " CASE WHEN vfs.num_of_reads = 0 THEN 0 ELSE vfs.io_stall_read_ms / vfs.num_of_reads END AS avg_read_latency_ms," & vbCrLf & _
        " CASE WHEN vfs.num_of_writes = 0 THEN 0 ELSE vfs.io_stall_write_ms / vfs.num_of_writes END AS avg_write_latency_ms" & vbCrLf & _
        "FROM (SELECT * FROM sys.dm_io_virtual_file_stats(NULL, NULL)) vfs" & vbCrLf & _
        "JOIN sys.master_files mf ON mf.database_id = vfs.database_id AND mf.file_id = vfs.file_id" & vbCrLf & _
        "ORDER BY vfs.io_stall_read_ms + vfs.io_stall_write_ms DESC")>  _
    Public ReadOnly Property sql_GetIOActivity() As String
        Get
            Return CType(Me("sql_GetIOActivity"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DB_NAME(vfs.database_id) AS database_name," & vbCrLf & _
        " SUM(vfs.num_of_reads) AS num_of_reads, SUM(vfs.num_of_bytes_read) / 1048576 AS mb_read," & vbCrLf & _
        " SUM(vfs.num_of_writes) AS num_of_writes, SUM(vfs.num_of_bytes_written) / 1048576 AS mb_written," & vbCrLf & _
        " SUM(vfs.io_stall) AS io_stall_ms" & vbCrLf & _
        "FROM (SELECT * FROM sys.dm_io_virtual_file_stats(NULL, NULL)) vfs" & vbCrLf & _
        "GROUP BY vfs.database_id" & vbCrLf & _
        "ORDER BY io_stall_ms DESC")>  _
    Public ReadOnly Property sql_GetIOActivityHighLevel() As String
        Get
            Return CType(Me("sql_GetIOActivityHighLevel"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT ISNULL(CAST(CONNECTIONPROPERTY('local_net_address') AS varchar(48)), '')")>  _
    Public ReadOnly Property sql_getIPAddress() As String
        Get
            Return CType(Me("sql_getIPAddress"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT TOP 1 CAST(local_net_address AS varchar(48)) FROM sys.dm_exec_connections WHERE local_net_address IS NOT NULL")>  _
    Public ReadOnly Property sql_getIPAddress2() As String
        Get
            Return CType(Me("sql_getIPAddress2"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT ISNULL(CAST(SERVERPROPERTY('ComputerNamePhysicalNetBIOS') AS nvarchar(128)), '')")>  _
    Public ReadOnly Property sql_getMachineName() As String
        Get
            Return CType(Me("sql_getMachineName"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT CAST(SERVERPROPERTY('MachineName') AS nvarchar(128))")>  _
    Public ReadOnly Property sql_getMachineName2() As String
        Get
            Return CType(Me("sql_getMachineName2"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT CAST(SUM(CAST(size AS bigint)) * 8 / 1024.0 AS float) AS size_mb FROM sys.database_files")>  _
    Public ReadOnly Property sql_getCurrentDatabaseSize() As String
        Get
            Return CType(Me("sql_getCurrentDatabaseSize"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT CAST(SUM(CAST(size AS bigint)) * 8 / 1024.0 AS float) AS size_mb FROM sys.database_files WHERE physical_name LIKE '{%1}:%'")>  _
    Public ReadOnly Property sql_getCurrentDatabaseSize_SpecificDrive() As String
        Get
            Return CType(Me("sql_getCurrentDatabaseSize_SpecificDrive"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT SCHEMA_NAME(o.schema_id) AS schema_name, o.name AS object_name, o.type_desc," & vbCrLf & _
        " SUM(CASE WHEN ps.index_id IN (0, 1) THEN ps.row_count ELSE 0 END) AS row_count," & vbCrLf & _
        " CAST(SUM(ps.reserved_page_count) * 8 / 1024.0 AS float) AS reserved_mb," & vbCrLf & _
        " CAST(SUM(ps.used_page_count) * 8 / 1024.0 AS float) AS used_mb" & vbCrLf & _
        "FROM sys.dm_db_partition_stats ps" & vbCrLf & _
        "JOIN sys.objects o ON o.object_id = ps.object_id" & vbCrLf & _
        "WHERE 1 = 1" & vbCrLf & _
        "/*--<sys> " & vbCrLf & _
        " AND o.is_ms_shipped = 0" & vbCrLf & _
        "--<sys>*/" & vbCrLf & _
        "GROUP BY o.schema_id, o.name, o.type_desc" & vbCrLf & _
        "ORDER BY reserved_mb DESC")>  _
    Public ReadOnly Property sql_getCurrentDatabaseSize_Detailed() As String
        Get
            Return CType(Me("sql_getCurrentDatabaseSize_Detailed"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT cpu_count AS Internal_Value, hyperthread_ratio FROM sys.dm_os_sys_info")>  _
    Public ReadOnly Property sql_getNumberOfCPU() As String
        Get
            Return CType(Me("sql_getNumberOfCPU"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT sqlserver_start_time, DATEDIFF(minute, sqlserver_start_time, GETDATE()) AS running_minutes," & vbCrLf & _
        " DATEDIFF(minute, sqlserver_start_time, GETDATE()) / 1440 AS running_days" & vbCrLf & _
        "FROM sys.dm_os_sys_info")>  _
    Public ReadOnly Property sql_getSqlServiceRunningTime() As String
        Get
            Return CType(Me("sql_getSqlServiceRunningTime"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DISTINCT LEFT(vs.volume_mount_point, 1) AS drive, CAST(vs.available_bytes / 1048576 AS bigint) AS [MB free]," & vbCrLf & _
        " CAST(vs.total_bytes / 1048576 AS bigint) AS [MB total]" & vbCrLf & _
        "FROM sys.master_files mf" & vbCrLf & _
        "CROSS APPLY sys.dm_os_volume_stats(mf.database_id, mf.file_id) vs")>  _
    Public ReadOnly Property sql_GetDrivesTotalFreeSpace() As String
        Get
            Return CType(Me("sql_GetDrivesTotalFreeSpace"),String)
        End Get
    End Property

    ' MySQL and MariaDB run the text in /*! */, which keeps the connected database's objects;
    ' other engines read it as a comment. Their catalog column is 'def', so the schema names the
    ' database.
    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT COALESCE(NULLIF(table_catalog, 'def'), table_schema) AS database_name, table_schema AS object_schema, table_name AS object_name, table_type AS object_type" & vbCrLf & _
        "FROM information_schema.tables WHERE 1 = 1 /*! AND table_schema = DATABASE() */" & vbCrLf & _
        "UNION ALL" & vbCrLf & _
        "SELECT COALESCE(NULLIF(routine_catalog, 'def'), routine_schema), routine_schema, routine_name, routine_type" & vbCrLf & _
        "FROM information_schema.routines WHERE 1 = 1 /*! AND routine_schema = DATABASE() */")>  _
    Public ReadOnly Property sql_GetObjects() As String
        Get
            Return CType(Me("sql_GetObjects"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT COUNT(*) FROM sys.objects WHERE object_id = OBJECT_ID('{object_name}')")>  _
    Public ReadOnly Property sql_objectExists_SQLServer() As String
        Get
            Return CType(Me("sql_objectExists_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT (SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = '{database}' AND table_name = REPLACE('{object_name}', '`', ''))" & vbCrLf & _
        " + (SELECT COUNT(*) FROM information_schema.routines WHERE routine_schema = '{database}' AND routine_name = REPLACE('{object_name}', '`', ''))")>  _
    Public ReadOnly Property sql_objectExists_MySQL() As String
        Get
            Return CType(Me("sql_objectExists_MySQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT (SELECT COUNT(*) FROM pg_catalog.pg_class c WHERE c.relname = REPLACE('{object_name}', '""', '') AND pg_catalog.pg_table_is_visible(c.oid))" & vbCrLf & _
        " + (SELECT COUNT(*) FROM pg_catalog.pg_proc p WHERE p.proname = REPLACE('{object_name}', '""', '') AND pg_catalog.pg_function_is_visible(p.oid))")>  _
    Public ReadOnly Property sql_objectExists_PostgreSQL() As String
        Get
            Return CType(Me("sql_objectExists_PostgreSQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT COUNT(*) FROM all_objects WHERE object_name = '{object_name}'")>  _
    Public ReadOnly Property sql_objectExists_Oracle() As String
        Get
            Return CType(Me("sql_objectExists_Oracle"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT (SELECT COUNT(*) FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = '{object_name}')" & vbCrLf & _
        " + (SELECT COUNT(*) FROM RDB$PROCEDURES WHERE RDB$PROCEDURE_NAME = '{object_name}') FROM RDB$DATABASE")>  _
    Public ReadOnly Property sql_objectExists_Firebird() As String
        Get
            Return CType(Me("sql_objectExists_Firebird"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT COUNT(*) FROM system.tables WHERE tablename = '{object_name}'")>  _
    Public ReadOnly Property sql_objectExists() As String
        Get
            Return CType(Me("sql_objectExists"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT name AS DBName FROM master.sys.databases")>  _
    Public ReadOnly Property sql_GetDataBases_SQLServer() As String
        Get
            Return CType(Me("sql_GetDataBases_SQLServer"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DBName FROM (SELECT schema_name AS DBName, schema_name AS name FROM information_schema.schemata) d")>  _
    Public ReadOnly Property sql_GetDataBases_MySQL() As String
        Get
            Return CType(Me("sql_GetDataBases_MySQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT ""DBName"" FROM (SELECT CAST(datname AS varchar(128)) AS ""DBName"", datname AS name FROM pg_catalog.pg_database WHERE datallowconn AND NOT datistemplate) d")>  _
    Public ReadOnly Property sql_GetDataBases_PostgreSQL() As String
        Get
            Return CType(Me("sql_GetDataBases_PostgreSQL"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT ""DBName"" FROM (SELECT username AS ""DBName"", username AS name FROM all_users) d")>  _
    Public ReadOnly Property sql_GetDataBases_Oracle() As String
        Get
            Return CType(Me("sql_GetDataBases_Oracle"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DBName FROM (SELECT MON$DATABASE_NAME AS DBName, MON$DATABASE_NAME AS name FROM MON$DATABASE) d")>  _
    Public ReadOnly Property sql_GetDataBases_Firebird() As String
        Get
            Return CType(Me("sql_GetDataBases_Firebird"),String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SELECT DBName FROM (SELECT schema AS DBName, schema AS name FROM system.schemas) d")>  _
    Public ReadOnly Property sql_GetDataBases() As String
        Get
            Return CType(Me("sql_GetDataBases"),String)
        End Get
    End Property
End Class
