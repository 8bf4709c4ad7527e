Imports System.IO

Public Class ScriptAndExportTests
    ''' <summary>
    ''' CLng accepts whatever numeric type each server returns for COUNT(*).
    ''' </summary>
    Private Shared Function Count(sql As SqlLib, table As String) As Long
        Return CLng(sql.ExecuteCommand_GetSingleResult("SELECT COUNT(*) FROM " & table))
    End Function

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub RunsABatchSplitOnGoWithProgress(serverType As String)
        Dim sql As SqlLib = Connect(serverType)
        Dim progress As New List(Of String)
        ' The handler records each batch's position, the batch total and the percentage.
        AddHandler sql.SQLExecutionProgress, Sub(item, total, percent) progress.Add(item & "/" & total & "=" & percent)
        ' The two GO lines split the script into three batches. The percentages are rounded: 1/3
        ' gives 33, 2/3 gives 67 from 66.67, and 3/3 gives 100.
        Dim script As String = "DROP TABLE IF EXISTS s_batch" & vbCrLf & "GO" & vbCrLf & "CREATE TABLE s_batch (id INT)" & vbCrLf & "GO" & vbCrLf & "INSERT INTO s_batch VALUES (1)"
        Assert.True(sql.ExecuteBatchCommands(script))
        Assert.Equal({"1/3=33", "2/3=67", "3/3=100"}, progress)
        ' A script without GO runs as a single batch, and passing Nothing as the second argument
        ' is accepted.
        Assert.True(sql.ExecuteBatchCommands("INSERT INTO s_batch VALUES (2)", Nothing))
        Assert.Equal(2L, Count(sql, "s_batch"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub RunsScriptFilesByPathAndStream(serverType As String)
        Dim sql As SqlLib = Connect(serverType)
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "DROP TABLE IF EXISTS s_file;" & vbCrLf & "GO" & vbCrLf & "CREATE TABLE s_file (id INT) /*REMOVE*/;" & vbCrLf & "GO" & vbCrLf)
        Assert.True(sql.ExecuteCommandFromFile(file, ignoreSpecificKeywords:={"/*REMOVE*/"}))
        ' The middle batch fails. With ignoreErrors:=True the other two inserts still run, making
        ' the count 2, while the result is still False.
        IO.File.WriteAllText(file, "INSERT INTO s_file VALUES (1)" & vbCrLf & "GO" & vbCrLf & "INSERT INTO no_such_table VALUES (1)" & vbCrLf & "GO" & vbCrLf & "INSERT INTO s_file VALUES (2)")
        Using stream As New FileStream(file, FileMode.Open)
            Assert.False(sql.ExecuteCommandFromFile(stream, ignoreErrors:=True))
        End Using
        Assert.Equal(2L, Count(sql, "s_file"))
    End Sub

    Private Shared Function Sample() As DataTable
        ' Columns cover int, text, DateTime with a time part, Double, Decimal and text, so each
        ' type's round trip can be checked.
        Dim dt As New DataTable("x_export")
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("name", GetType(String))
        dt.Columns.Add("born", GetType(DateTime))
        dt.Columns.Add("price", GetType(Double))
        dt.Columns.Add("amount", GetType(Decimal))
        dt.Columns.Add("note", GetType(String))
        dt.Rows.Add(1, "O'Brien", New DateTime(2020, 2, 3, 4, 5, 6), 1.1, 12345.6789D, "")
        ' Rows 2 and 3 pass fewer values than there are columns, so the missing "note" stays
        ' DBNull. Row 1's empty string is therefore distinguishable from a null.
        dt.Rows.Add(2, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)
        dt.Rows.Add(3, "C:\temp\new", New DateTime(1999, 12, 31), -2.25, 99999999.99D)
        Return dt
    End Function

    <Theory>
    <InlineData("PostgreSQL", "'O''Brien'")>
    <InlineData("MySQL", """O'Brien""")>
    Public Sub ExportsADataTableThatArrivesAsGiven(serverType As String, quotedName As String)
        Dim sql As SqlLib = Connect(serverType)
        Dim progress As New List(Of Long)
        AddHandler sql.BulkCopyProgressChanged, Sub(t, copied, total) progress.Add(copied)
        ' AutoCreateTable with dropExisting builds the table from the DataTable's columns and
        ' returns the row count. Progress fires once per row: 1, 2, 3.
        Assert.Equal(3L, sql.ExportMemoryDataTableToServer(Sample(), AutoCreateTable:=True, dropExisting:=True))
        Assert.Equal({1L, 2L, 3L}, progress)
        Dim back As DataTable = sql.OpenDataTable("SELECT id, name, born, price, amount, note FROM x_export ORDER BY id")
        Assert.Equal("O'Brien", back.Rows(0)("name"))
        Assert.Equal("", back.Rows(0)("note"))
        Assert.Equal(New DateTime(2020, 2, 3, 4, 5, 6), CDate(back.Rows(0)("born")))
        Assert.Equal(1.1, CDbl(back.Rows(0)("price")))
        Assert.True(IsDBNull(back.Rows(1)("name")) And IsDBNull(back.Rows(1)("born")) And IsDBNull(back.Rows(1)("price")))
        Assert.Equal(-2.25, CDbl(back.Rows(2)("price")))
        ' The Decimal values are compared as Doubles, so the column type each server chose does
        ' not matter.
        Assert.Equal({12345.6789, 99999999.99}, {CDbl(back.Rows(0)("amount")), CDbl(back.Rows(2)("amount"))})
        Assert.Equal("C:\temp\new", back.Rows(2)("name"))

        ' Without dropExisting the rows are appended, giving 6. truncateTable empties the table
        ' first, giving 3 again.
        Assert.Equal(3L, sql.ExportMemoryDataTableToServer(Sample(), AutoCreateTable:=True))
        Assert.Equal(6L, Count(sql, "x_export"))
        sql.ExportMemoryDataTableToServer(Sample(), truncateTable:=True)
        Assert.Equal(3L, Count(sql, "x_export"))
        ' onlyGenerateInsertStatement only fills LastInsertStatement, so the count stays 3. The
        ' quoting differs by server: doubled single quotes on PostgreSQL, double quotes on
        ' MariaDB.
        sql.ExportMemoryDataTableToServer(Sample(), onlyGenerateInsertStatement:=True)
        Assert.Contains(quotedName, sql.LastInsertStatement)
        Assert.Equal(3L, Count(sql, "x_export"))
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub ExportStopsWhenCancelled(serverType As String)
        Dim sql As SqlLib = Connect(serverType)
        Dim accepted As String = Nothing
        ' Cancelling on the first progress event makes the export stop after one row.
        ' CancelRequestAccepted then reports the count, and CancelRequested is reset to False.
        AddHandler sql.BulkCopyProgressChanged, Sub(t, copied, total) sql.CancelRequested = True
        AddHandler sql.CancelRequestAccepted, Sub(fn, message) accepted = message
        Assert.Equal(1L, sql.ExportMemoryDataTableToServer(Sample(), AutoCreateTable:=True, dropExisting:=True))
        Assert.Equal("Export has been cancelled after 1 Row/s", accepted)
        Assert.False(sql.CancelRequested)
        ' An empty DataTable with no columns makes the export throw a plain Exception.
        Assert.Throws(Of Exception)(Sub() sql.ExportMemoryDataTableToServer(New DataTable()))
    End Sub
End Class
