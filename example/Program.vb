''' <summary>
''' The library's short example: connect to PostgreSQL, export a DataTable, read it back.
''' Arguments: [server] [login] [password] [database]; the defaults are those of setup.sh.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim arg = Function(i As Integer, fallback As String) If(args.Length > i, args(i), fallback)

        Dim sql As New SqlLib
        sql.Settings.SetAll(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL, arg(0, "localhost"),
                            SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL,
                            arg(1, "galteza"), arg(2, "galteza"), arg(3, "galteza"))

        ' Any status other than Online ends the process with exit code 1, before any table is
        ' built or exported.
        Dim status As SqlLib.Connection_Status_Enum = sql.ValidateConnectionStatus()
        Console.WriteLine("Connection status: " & sql.LastConnectionStatusString)
        If status <> SqlLib.Connection_Status_Enum.Connection_Status_Online Then Environment.Exit(1)

        Dim fruit As New DataTable("galteza_example")
        fruit.Columns.Add("id", GetType(Integer))
        fruit.Columns.Add("name", GetType(String))
        fruit.Columns.Add("price", GetType(Double))
        fruit.Rows.Add(1, "apple", 0.5)
        fruit.Rows.Add(2, "pear", 0.75)
        fruit.Rows.Add(3, "plum", 1.25)
        ' The DataTable is named galteza_example, the same name the SELECT below reads from, so
        ' the read-back relies on the export storing the rows under that name.
        Console.WriteLine("Exported rows: " & sql.ExportMemoryDataTableToServer(fruit, AutoCreateTable:=True, dropExisting:=True))

        Dim readBack As DataTable = sql.OpenDataTable("SELECT id, name, price FROM galteza_example ORDER BY id")
        ' The ORDER BY id makes the rows print in id order, whatever order the server returns them
        ' in.
        For Each row As DataRow In readBack.Rows
            ' Each row prints its values in column order, for example "1 | apple | 0.5".
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next

        Console.WriteLine("Server version: " & sql.SQLServerVersionString)
    End Sub
End Module
