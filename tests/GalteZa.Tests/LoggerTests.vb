Imports System.IO
Imports System.IO.Pipes
Imports GalteZa.Common

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LoggerTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own folder
    ''' under the temp path, made unique by a 32-hex-digit GUID.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "galteza-log-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Created before any test runs, because the file tests write straight into this folder and do
    ''' not create it themselves.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>Runs the action with the console captured and returns what it printed.</summary>
    Private Shared Function ConsoleOf(action As Action) As String
        ' The previous writer is restored in the Finally block, so an action that throws still
        ' gives the console back. Otherwise every later console write in the test run would go
        ' into this dead StringWriter.
        Dim original As TextWriter = Console.Out
        Dim captured As New StringWriter()
        Console.SetOut(captured)
        Try
            action()
        Finally
            Console.SetOut(original)
        End Try
        Return captured.ToString()
    End Function

    <Fact>
    Public Sub FileOutputRecyclesAnOversizedLogOnTheFirstWrite()
        Dim logFile As String = folder & "\app.log"
        ' The 3000 characters exceed a 2 K limit whether K is counted as 1000 or 1024, so the very
        ' first WriteToLog must recycle the file before writing.
        File.WriteAllText(logFile, New String("x"c, 3000))
        Dim logger As New DLLogger(DLLogger.LogDataType_Enum.LogToFile)
        logger.logFilename = logFile
        logger.logfileMaxSizeK = 2
        logger.WriteToLog("first", DLLogger.LogSeverity_Enum.LogSeverity_Warning)
        logger.WriteToLog("second", DLLogger.LogSeverity_Enum.LogSeverity_Error)

        Dim lines As String() = File.ReadAllLines(logFile)
        ' Expected layout of the new file: a marker line, a notice at severity 2, then each
        ' message with its severity number. The second write does not recycle again because the
        ' new file is small.
        Assert.Contains("[Log Recycled]", lines(0))
        Assert.EndsWith(" [2] Log Recycled", lines(1))
        Assert.EndsWith(" [8] first", lines(2))
        Assert.EndsWith(" [16] second", lines(3))
        ' Single() also asserts that exactly one recycled file was made. Its length of 3000 shows
        ' the old content was moved unchanged.
        Dim recycled As String = Directory.GetFiles(folder, "app_*").Single()
        Assert.Equal(3000, New FileInfo(recycled).Length)

        ' The ".log" in the folder name is dropped from the new name too, so the move fails: the
        ' error is logged once and the file is kept.
        Directory.CreateDirectory(folder & "\old.logs")
        logFile = folder & "\old.logs\app.log"
        ' The trailing vbCrLf makes the 3000 x's one complete line, so the expected line count
        ' below is exact.
        File.WriteAllText(logFile, New String("x"c, 3000) & vbCrLf)
        logger = New DLLogger(DLLogger.LogDataType_Enum.LogToFile) With {.logFilename = logFile, .logfileMaxSizeK = 2}
        logger.WriteToLog("first", DLLogger.LogSeverity_Enum.LogSeverity_Warning)
        lines = File.ReadAllLines(logFile)
        ' Three lines are expected: the kept original content, one error line at severity 16, then
        ' the message.
        Assert.Equal(3, lines.Length)
        Assert.Contains(" [16] ", lines(1))
        Assert.EndsWith(" [8] first", lines(2))
    End Sub

    <Fact>
    Public Sub ConsoleOutputAndOmittedSeverityTakesTheDefault()
        Dim logger As New DLLogger(DLLogger.LogDataType_Enum.LogToConsole)
        ' WriteToLog below is called without a severity, so the event must report this default
        ' rather than some fixed value.
        logger.Default_Severity = DLLogger.LogSeverity_Enum.LogSeverity_Warning
        Dim severities As New List(Of DLLogger.LogSeverity_Enum)
        AddHandler logger.LogWriteEvent, Sub(m, sev) severities.Add(sev)
        ' Console output is the bare message plus a newline, with no time or severity prefix.
        Assert.Equal("hello" & Environment.NewLine, ConsoleOf(Sub() logger.WriteToLog("hello")))
        Assert.Equal(DLLogger.LogSeverity_Enum.LogSeverity_Warning, severities.Single())
    End Sub

    <Fact>
    Public Sub EventsCarryTheMessageAndTheColourOfItsSeverity()
        ' LogNULL writes nowhere, yet both events still fire. The list-item event fires only after
        ' RaiseListViewWriteEvent is set.
        Dim logger As New DLLogger(DLLogger.LogDataType_Enum.LogNULL)
        logger.RaiseListViewWriteEvent = True
        Dim texts As New List(Of String)
        Dim items As New List(Of ListViewItem)
        ' VB's & turns the enum into its number, so Error reads as 16 and Information as 4.
        AddHandler logger.LogWriteEvent, Sub(m, sev) texts.Add(sev & ":" & m)
        AddHandler logger.LogWriteEvent_ListItem, Sub(item) items.Add(item)
        logger.WriteToLog("bad", DLLogger.LogSeverity_Enum.LogSeverity_Error)
        logger.WriteToLog("note", DLLogger.LogSeverity_Enum.LogSeverity_Information)
        Assert.Equal({"16:bad", "4:note"}, texts)
        Assert.Equal("bad", items(0).Text)
        ' The item colour depends on severity: Error gives ARGB (0, 100, 0, 0), and Information
        ' gives blue 100 at the same zero alpha.
        Assert.Equal(Color.FromArgb(0, 100, 0, 0), items(0).ForeColor)
        Assert.Equal(Color.FromArgb(0, 0, 0, 100), items(1).ForeColor)
    End Sub

    <Fact>
    Public Sub PipeOutputSendsEachLoggersMessagesSeverityFirst()
        ' The GUID keeps this pipe name from clashing with other runs on the same machine.
        Dim pipeName As String = "galteza-test-" & Guid.NewGuid().ToString("N")
        Dim received As New Concurrent.ConcurrentQueue(Of String)
        ' One server instance for each logger, as LoggerConsole serves every connection.
        For instance As Integer = 1 To 2
            Dim server As New Threading.Thread(
                Sub()
                    ' MaxAllowedServerInstances lets both threads open a server instance under the
                    ' same name, one per logger connection.
                    Using pipe As New NamedPipeServerStream(pipeName, PipeDirection.In, NamedPipeServerStream.MaxAllowedServerInstances)
                        pipe.WaitForConnection()
                        ' Each message is framed as a 4-byte Int32 length header followed by that
                        ' many body bytes. The outer loop ends once Read returns fewer than 4
                        ' bytes, as when the client closes.
                        Dim header(3) As Byte
                        Do While pipe.Read(header, 0, 4) = 4
                            ' A VB array bound is its upper index, so length - 1 gives a body of
                            ' exactly length bytes.
                            Dim body(BitConverter.ToInt32(header, 0) - 1) As Byte
                            Dim done As Integer = 0
                            ' A single Read may return only part of the body, so the loop keeps
                            ' reading until every byte has arrived.
                            Do While done < body.Length
                                done += pipe.Read(body, done, body.Length - done)
                            Loop
                            received.Enqueue(Text.Encoding.ASCII.GetString(body))
                        Loop
                    End Using
                End Sub)
            ' Background threads cannot keep the test process alive if a server is still waiting
            ' for a connection.
            server.IsBackground = True
            server.Start()
        Next
        Dim first As New DLLogger(DLLogger.LogDataType_Enum.LogToGalteZaPipe) With {.PipeName = "\\.\pipe\" & pipeName}
        Dim second As New DLLogger(DLLogger.LogDataType_Enum.LogToGalteZaPipe) With {.PipeName = "\\.\pipe\" & pipeName}
        first.WriteToLog("Disk low", DLLogger.LogSeverity_Enum.LogSeverity_Warning)
        second.WriteToLog("other", DLLogger.LogSeverity_Enum.LogSeverity_Error)
        first.WriteToLog("done", DLLogger.LogSeverity_Enum.LogSeverity_Information)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Polls every 20 ms for up to 10 seconds until all three messages have arrived.
        Do While received.Count < 3 And watch.Elapsed.TotalSeconds < 10
            Threading.Thread.Sleep(20)
        Loop
        ' Arrival order across the two connections is not fixed, so the messages are sorted
        ' ordinally. The leading severity byte (4, 8, 16) then puts "done" first, "Disk low"
        ' second and "other" last.
        Assert.Equal({Chr(4) & "done", Chr(8) & "Disk low", Chr(16) & "other"}, received.OrderBy(Function(m) m, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub PipeOutputDropsMessagesQuicklyWhenNoServerListens()
        ' The flags are combined with Or, so a failing pipe must not stop the console copy: all 20
        ' lines must still print.
        Dim logger As New DLLogger(DLLogger.LogDataType_Enum.LogToGalteZaPipe Or DLLogger.LogDataType_Enum.LogToConsole)
        logger.PipeName = "\\.\pipe\galteza-nobody-" & Guid.NewGuid().ToString("N")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Assert.Equal(String.Concat(Enumerable.Repeat("lost" & Environment.NewLine, 20)), ConsoleOf(Sub() Enumerable.Range(1, 20).ToList().ForEach(Sub(i) logger.WriteToLog("lost"))))
        ' 20 writes must finish within 1000 ms, an average under 50 ms each, so a missing pipe
        ' server has to fail fast.
        Assert.InRange(watch.ElapsedMilliseconds, 0, 1000)
    End Sub

    <Fact>
    Public Sub ExternalLoggerIsCreatedByItsProgId()
        ' Referencing the type makes sure its assembly is loaded before DLLogger creates the
        ' external logger by its ProgID.
        GetType(LoggerClient.LoggerClient).ToString()
        Dim logger As New DLLogger()
        Dim output As String = ConsoleOf(
            Sub()
                ' LogType is set inside the captured action, so anything the external logger
                ' prints, from creation onward, lands in the captured output.
                logger.LogType = DLLogger.LogDataType_Enum.LogToExternalLogger
                logger.WriteToLog("to the client", DLLogger.LogSeverity_Enum.LogSeverity_Error)
            End Sub)
        ' The client prints its own prefix; an Error reaches it as level 3.
        Assert.Equal("[VerintSDK] level 3: to the client" & Environment.NewLine, output)
    End Sub

    <Fact>
    Public Sub ReportErrorWritesNameDotMessage()
        Dim logger As New DLLogger(DLLogger.LogDataType_Enum.LogNULL)
        Dim texts As New List(Of String)
        AddHandler logger.LogWriteEvent, Sub(m, sev) texts.Add(sev & ":" & m)
        ' With a name given, the logged text is name.message at the default severity 16.
        logger.ReportError(New InvalidOperationException("broken"), "Export")
        Dim noName As New Exception("plain")
        ' Source is cleared so nothing in the exception can supply a prefix; the text is then the
        ' message alone.
        noName.Source = ""
        logger.ReportError(noName)
        Assert.Equal({"16:Export.broken", "16:plain"}, texts)
    End Sub

    <Fact>
    Public Sub ProjectWrapperLogsToAFileNamedAfterTheProjectAndReportsErrors()
        Dim wrapper As New DLProjectWrapper()
        ' InitLog removes the spaces from the project name and appends ".log".
        Dim logger As DLLogger = wrapper.InitLog("My Test Project", DLLogger.LogDataType_Enum.LogNULL)
        Assert.Equal("MyTestProject.log", logger.logFilename)
        Dim texts As New List(Of String)
        AddHandler logger.LogWriteEvent, Sub(m, sev) texts.Add(sev & ":" & m)
        ' The extra text is appended after a newline. The given Warning severity shows up as 8,
        ' while WriteDebug logs at 2 and leaves out its second argument.
        wrapper.ReportError(New Exception("failed"), "Step", DLLogger.LogSeverity_Enum.LogSeverity_Warning, False, "more")
        wrapper.WriteDebug("tracing", "test")
        Assert.Equal({"8:Step.failed" & vbNewLine & "more", "2:tracing"}, texts)
    End Sub

    <Fact>
    Public Sub SqlLibWriteDebugReachesTheLog()
        Dim logger As New DLLogger(DLLogger.LogDataType_Enum.LogNULL)
        Dim texts As New List(Of String)
        AddHandler logger.LogWriteEvent, Sub(m, sev) texts.Add(m)
        Dim sql As New SqlLib(logger)
        ' Sets the SQL Server type, server "db01", Windows authentication, empty user and
        ' password, and database "master".
        sql.Settings.SetAll(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer, "db01", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_Windows, "", "", "master")
        sql.BuildConnectionString()
        ' Debug text reaches the logger passed to the SqlLib constructor, in the form
        ' "[class].[method] >text".
        Assert.Contains("[SqlLib].[BuildConnectionString] >New connection string built", texts)
    End Sub
End Class
