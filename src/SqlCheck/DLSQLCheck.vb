' Defines SQL check types on the batch command base: a test kind, a test with its SQL and batch
' status, and a server.
Namespace SqlCheck
Public Class DLSqlCheck : Inherits SQLLibBatchCommands
    Enum TestTypeEnum
        TestType_SQL
        TestType_Internal
        TestType_WMI
    End Enum


    Public Structure SqlTest
        Dim TestType As TestTypeEnum
        Dim TestSQL As String

        Dim Status As EnumBatchExecutionStatus
    End Structure

    Public Property Server As SqlLib

End Class


End Namespace
