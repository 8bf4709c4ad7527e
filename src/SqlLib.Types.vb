' Declares shared types for SqlLib: server version codes, table rank kinds, a delegate for
' query-result notifications, and structures for bulk-copy progress, object search input,
' per-query results and column data types. Only declarations appear here, with no logic.
Partial Public Class SqlLib

#Region "Enumerations"
    ''' <summary>
    ''' Codes sit in numeric bands per engine: SQL Server below 300, MySQL 300 to 990, PostgreSQL
    ''' from 2000, Oracle from 3000 and Firebird at 4000. SQL Server codes follow the major version
    ''' times ten, with 5 added for the R2 and LocalDb variants.
    ''' </summary>
    Public Enum SQLServerVersion_Enum
        Version_SQL_Server_NotChecked = -1
        Version_SQL_Server_Unknown = 0
        Version_SQL_Server_6_5 = 60
        Version_SQL_Server_7 = 70
        Version_SQL_Server_2000 = 80
        Version_SQL_Server_2005 = 90
        Version_SQL_Server_2008 = 100
        Version_SQL_Server_2008_R2 = 105
        Version_SQL_Server_2012 = 110
        Version_SQL_Server_2012_LocalDb = 115
        Version_SQL_Server_2014 = 120
        Version_SQL_Server_2014_LocalDb = 125
        Version_SQL_Server_2016 = 130
        Version_SQL_Server_2017 = 140
        Version_SQL_Server_2019 = 150
        Version_SQL_Server_2021 = 160
        Version_MYSQL_3 = 300
        Version_MYSQL_4 = 400
        Version_MYSQL_5 = 500
        Version_MYSQL_5_1 = 510
        Version_MYSQL_6 = 600
        Version_MYSQL_7 = 700
        Version_MYSQL_Unknown = 990
        Version_PostgreSQL_7 = 2070
        Version_PostgreSQL_8 = 2080
        Version_PostgreSQL_9 = 2090
        Version_PostgreSQL_10 = 2100
        Version_PostgreSQL_Unknown = 2000
        Version_Oracle_Unknown = 3000
        Version_Oracle_8g = 3080
        Version_Oracle_9g = 3090
        Version_Oracle_10g = 3100
        Version_Oracle_11g = 3110
        Version_Oracle_12g = 3120
        Version_Firebird_Unknown = 4000
    End Enum

    Public Enum TableRankTypeEnum
        TableRankRead = 0
        TableRankWrite = 1
        TableRankReadWrite = 2
    End Enum
#End Region

    Public Delegate Sub ServerQueryExecutionResultEventHandler(ByVal QueryExecutionResult As SqlLib.QueryExecutionResultEnum, ByVal ServerDetails As SQLLibConnectionSettings, ByVal QueryText As String, ByVal ExtraInfo As String)

#Region "Structures"
    Private Structure StructBulkCopyInfo
        Dim RowsCopied As Long
        Dim TotalRows As Long

    End Structure

    Public Structure StructObjectSearchParameters
        Public SearchString As String
        Public ObjectType As Long
        Public SearchWildCardSwitch As SqlLib.EnumSearchWildCardSwitch
        Public ListOfDatabases As List(Of String)
    End Structure

    ''' <summary>
    ''' SQLLibBatchCommands.ExecuteBatchCommands reads only dt from this, choosing the entry by each
    ''' command's ExecIndex.
    ''' </summary>
    Public Structure StructOpenDataTableArrayResult
        Public sqlText As String
        Public dt As DataTable
        Public queryResult As SqlLib.QueryExecutionResultEnum
    End Structure

    Public Structure StructSQLDataType
        Public DataType As String
        Public DataLength As Integer
    End Structure
#End Region

End Class
