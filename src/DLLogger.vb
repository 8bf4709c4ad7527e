' Writes each log message to every output whose bit is set in LogType: the console, a database
' stored procedure, an appended text file, a late-bound external logger object and a named-pipe
' client. It then raises events so a form can show the message. ReportError and WriteDebug both
' pass through WriteToLog, which builds the database, external logger and pipe connections on
' first use and keeps them in fields. The file output checks the file size once per instance and
' hands an oversized file to RecycleLog before appending. The external logger is looked up only
' when LogType is assigned through its setter.
Imports System.IO
Imports System.Drawing
Imports System.Runtime.InteropServices
Public Class DLLogger
    Implements ICloneable

    ''' <summary>
    ''' Raised for every message after the outputs are written, with the resolved severity;
    ''' exceptions from handlers are caught and written to the console.
    ''' </summary>
    Public Event LogWriteEvent(ByVal LogMessage As String, ByVal LogSeverity As LogSeverity_Enum)
    ''' <summary>
    ''' Raised only while RaiseListViewWriteEvent is set; each message gets a new item colored by
    ''' severity.
    ''' </summary>
    Public Event LogWriteEvent_ListItem(ByVal LiMessage As ListViewItem)

    ''' <summary>
    ''' Late-bound object found by the LogType setter; Connect and Print on it are resolved at run
    ''' time, so their signatures are not checked at compile time.
    ''' </summary>
    Private ExternalLogger As Object

    ''' <summary>
    ''' Created on the first pipe write and reused afterwards; it stays Nothing until pipe output is
    ''' used.
    ''' </summary>
    Private WithEvents DLPipeClient As GalteZa.DLPipeClientServer.PipeClient

    ''' <summary>
    ''' Each value is a separate bit, so outputs combine with Or. For example, LogType 17 (file 1
    ''' plus console 16) writes to both, because WriteToLog tests each bit with And.
    ''' </summary>
    Public Enum LogDataType_Enum
        LogNULL = 0
        LogToFile = 1
        LogToEventLog = 2
        LogToScreen = 4
        LogToDatabaseTable = 8
        LogToConsole = 16
        LogToExternalLogger = 32
        LogToLog4Net = 64
        LogToGalteZaPipe = 128
    End Enum

    ''' <summary>
    ''' No member is 0, so WriteToLog treats a severity of Nothing (0) as not given and uses
    ''' Default_Severity instead.
    ''' </summary>
    Public Enum LogSeverity_Enum
        LogSeverity_Error = 16
        LogSeverity_Warning = 8
        LogSeverity_Information = 4
        LogSeverity_Verbose = 2
        LogSeverity_Custom = 32
    End Enum

    Private _Default_Severity As LogSeverity_Enum
    Private _LogType As Integer
    Private _RaiseListViewWriteEvent As Boolean


    ''' <summary>
    ''' Cleared on the first file write, so the size check and recycling run once per instance.
    ''' </summary>
    Private bFirstFileInit As Boolean = True

    Public Property PipeName As String = "\\.\pipe\dllogger"
    Public Property logFilename As String
    ''' <summary>
    ''' Size limit in kilobytes, compared with logFileSizeK; the default 10240 is 10 MB.
    ''' </summary>
    Public Property logfileMaxSizeK As Long = 10 * 1024
    Private _LogToTableDBSettings As SQLLibConnectionSettings
    Public Property LogToTableDBSettings As SQLLibConnectionSettings
        Get
            Return _LogToTableDBSettings
        End Get
        Set(ByVal value As SQLLibConnectionSettings)
            _LogToTableDBSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Integer so callers can pass combined LogDataType_Enum flags.
    ''' </summary>
    Property LogType As Integer
        Get
            Return _LogType
        End Get
        Set(ByVal value As Integer)
            _LogType = value

            ' Every lookup failure is swallowed, so a missing external logger leaves
            ' ExternalLogger as Nothing and the external output is skipped without notice.
            Try
                If ((_LogType And LogDataType_Enum.LogToExternalLogger) > 0) Then
                    'Try to get an instance of an external verint logger...
                    Const clsname As String = "Verint.SDK.Logger"
                    Const progid As String = "Verint.SDK.LoggerClient"
                    ' Candidates are tried in order, and each later one runs only while the result
                    ' is still Nothing, so the first object created wins.
                    ExternalLogger = GetObjectFromLateBinding("LoggerClient.LoggerClient")
                    If ExternalLogger Is Nothing Then
                        ExternalLogger = GetObjectFromLateBinding(progid)
                    End If

                    If ExternalLogger Is Nothing Then
                        ExternalLogger = GetObjectFromLateBinding(clsname)
                    End If
                    If ExternalLogger Is Nothing Then
                        ExternalLogger = GetObjectFromLateBinding("C:\Program Files\Verint\SDK\Bin\Verint.SDK.Logger.dll")
                    End If
                    If ExternalLogger Is Nothing Then
                        ExternalLogger = GetObjectFromLateBinding("c:\Program Files (x86)\Verint\SDK\Bin\Verint.SDK.Logger.dll")
                    End If
                    If ExternalLogger Is Nothing Then
                        ExternalLogger = GetObjectFromLateBinding("Verint.SDK.Logger, Version=10.1.0.1, Culture=neutral, PublicKeyToken=fb8e42c1cd807a0b")
                    End If
                    ' If Connect throws, ExternalLogger stays set and writes to it are still
                    ' attempted.
                    If ExternalLogger IsNot Nothing Then ExternalLogger.Connect("VerintSDK")
                End If
            Catch ex As Exception
                'External Logger creation failed
            End Try
        End Set
    End Property

    Public Property Default_Severity As LogSeverity_Enum
        Get
            Return _Default_Severity
        End Get
        Set(ByVal value As LogSeverity_Enum)
            _Default_Severity = value
        End Set
    End Property

    Public Property RaiseListViewWriteEvent As Boolean
        Get
            Return _RaiseListViewWriteEvent
        End Get
        Set(ByVal value As Boolean)
            _RaiseListViewWriteEvent = value
        End Set
    End Property

    Public Sub New()
        Default_Severity = LogSeverity_Enum.LogSeverity_Information
    End Sub
    ''' <summary>
    ''' Stores the flags in the field directly, bypassing the LogType setter, so the external logger
    ''' is not looked up; assign LogType to trigger that lookup.
    ''' </summary>
    Public Sub New(ByVal logType As LogDataType_Enum)

        Default_Severity = LogSeverity_Enum.LogSeverity_Information

        _LogType = logType
    End Sub

    ''' <summary>
    ''' Maps severities onto a 1-4 scale that rises with importance, e.g. Warning (8) becomes 3;
    ''' Custom and any other value become 5.
    ''' </summary>
    Private Function ConvertLogSeverityToDatabaseSeverity(ByVal LogSev As LogSeverity_Enum) As Integer
        Select Case LogSev
            Case LogSeverity_Enum.LogSeverity_Verbose
                Return 1
            Case LogSeverity_Enum.LogSeverity_Information
                Return 2
            Case LogSeverity_Enum.LogSeverity_Warning
                Return 3
            Case LogSeverity_Enum.LogSeverity_Error
                Return 4
            Case Else
                Return 5
        End Select
    End Function

    ''' <summary>
    ''' Returns dark tones for a light background and light tones for a dark one; WriteToLog uses
    ''' only the light-background palette for list items.
    ''' </summary>
    Public Function GetColorBySeverity(ByVal Severity As LogSeverity_Enum, Optional ByVal IsDarkBackground As Boolean = False) As Color
        If IsDarkBackground = False Then
            Select Case Severity
                Case LogSeverity_Enum.LogSeverity_Verbose : Return Color.FromArgb(0, 0, 100, 0)
                Case LogSeverity_Enum.LogSeverity_Information : Return Color.FromArgb(0, 0, 0, 100)
                Case LogSeverity_Enum.LogSeverity_Warning : Return Color.FromArgb(0, 100, 100, 0)
                Case LogSeverity_Enum.LogSeverity_Error : Return Color.FromArgb(0, 100, 0, 0)
                Case Else : Return Color.FromArgb(0, 0, 0, 0)
            End Select
        Else
            Select Case Severity
                Case LogSeverity_Enum.LogSeverity_Verbose : Return Color.FromArgb(0, 100, 255, 100)
                Case LogSeverity_Enum.LogSeverity_Information : Return Color.FromArgb(0, 100, 100, 255)
                Case LogSeverity_Enum.LogSeverity_Warning : Return Color.FromArgb(0, 255, 255, 100)
                Case LogSeverity_Enum.LogSeverity_Error : Return Color.FromArgb(0, 255, 100, 100)
                Case Else : Return Color.FromArgb(0, 255, 255, 255)
            End Select
        End If

    End Function

    ''' <summary>
    ''' Rounds the length in bytes to whole kilobytes with Math.Round, which rounds halves to even:
    ''' 1536 bytes gives 2, and 2560 bytes also gives 2. A missing file or an unset name throws
    ''' inside FileInfo and yields 0, so no recycling happens.
    ''' </summary>
    Friend Function logFileSizeK() As Long
        Try
            Dim mySize As FileInfo = New FileInfo(logFilename)
            Return Math.Round(mySize.Length / (1024))
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy shares the pipe client, database and external logger
    ''' objects and the event handler lists, and it keeps the current first-write flag.
    ''' </summary>
    Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Builds the text as the name, a dot, then the exception message, e.g. sName Load and message
    ''' Failed give Load.Failed. When sName is empty the exception Source is used, and when both are
    ''' empty only the message remains; WriteToLog always receives ex.Source as the source.
    ''' </summary>
    Sub ReportError(ex As System.Exception, Optional sName As String = "", Optional includeMsgBox As Boolean = False)
        Dim msg As String = ""
        If sName = "" Then sName = ex.Source
        If sName <> "" Then msg &= sName & "."
        msg &= ex.Message

        Me.WriteToLog(msg, DLLogger.LogSeverity_Enum.LogSeverity_Error, ex.Source)
        If includeMsgBox = True Then
            MsgBox(msg, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Defaults to Verbose rather than to Default_Severity.
    ''' </summary>
    Sub WriteDebug(message As String, Optional messageSource As String = "", Optional severity As LogSeverity_Enum = LogSeverity_Enum.LogSeverity_Verbose)
        WriteToLog(message, severity, messageSource)
    End Sub

    Public Sub RecycleLog()
        ' Removes every .log in the path and appends an underscore plus the current
        ' year.month.day.hour.minute.second.millisecond, so run.log becomes run_ followed by those
        ' parts, with no extension.
        Dim newLogname As String = Replace(logFilename, ".log", "") & "_" & Now.Year & "." & Now.Month & "." & Now.Day & "." & Now.Hour & "." & Now.Minute & "." & Now.Second & "." & Now.Millisecond
        Try
            ' If the move throws, the marker line is not written and ReportError logs the failure
            ' through WriteToLog.
            System.IO.File.Move(logFilename, newLogname)
            ' AppendText creates the new file under the original name, with the recycle marker as
            ' its first line.
            Using sw As System.IO.StreamWriter = System.IO.File.AppendText(logFilename)
                sw.WriteLine(Now().ToString & " [Log Recycled]")
                sw.Flush()
            End Using
            WriteDebug("Log Recycled")
        Catch ex As Exception
            ReportError(ex, "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Each output sits in its own Try, so a failure in one is written to the console while the
    ''' remaining outputs and events still run. The outer Try hides anything else, including errors
    ''' from list item handlers.
    ''' </summary>
    Public Sub WriteToLog(ByVal sText As String, Optional ByVal Severity As LogSeverity_Enum = Nothing, Optional ByVal MessageSource As String = "")
        ' Nothing converts to 0 for the enum, and since no severity is 0, this catches an omitted
        ' argument.
        If Severity = Nothing Then
            Severity = _Default_Severity
        End If
        Try

            If (Me.LogType And LogDataType_Enum.LogToConsole) > 0 Then
                Console.WriteLine(sText)
            End If
            ' Database errors are caught here so that the file output below still runs.
            If (Me.LogType And LogDataType_Enum.LogToDatabaseTable) > 0 Then
                Try
                    _LogToDB(sText, Severity, MessageSource)
                Catch ex As Exception
                    Console.WriteLine("ERROR! Could not write Database: " & ex.Message)
                End Try
            End If
            If (Me.LogType And LogDataType_Enum.LogToFile) > 0 And Me.logFilename IsNot Nothing Then
                Dim fullLogname As String = Me.logFilename
                ' A name with no backslash is taken as relative to the application folder, and the
                ' full path is stored back so later calls skip this step.
                If Not fullLogname.Contains("\") Then fullLogname = System.Windows.Forms.Application.StartupPath & "\" & fullLogname : Me.logFilename = fullLogname

                Try
                    ' The size is checked only on this instance's first file write. A file that
                    ' grows past the limit during the run is not recycled. The flag is cleared
                    ' first, so the messages RecycleLog writes, its error included, do not recycle
                    ' again.
                    If bFirstFileInit = True Then
                        bFirstFileInit = False
                        If logFileSizeK() > logfileMaxSizeK Then RecycleLog()
                    End If
                    Using sw As System.IO.StreamWriter = System.IO.File.AppendText(fullLogname)
                        ' The severity prints as its number, so an error line reads like [16]
                        ' followed by the text.
                        sw.WriteLine(Now().ToString & " [" & Severity & "] " & sText)
                    End Using

                Catch ex As Exception
                    Console.WriteLine("ERROR! Could not write to file - " & fullLogname & ": " & ex.Message)
                End Try
            End If
            If (Me.LogType And LogDataType_Enum.LogToExternalLogger) > 0 And ExternalLogger IsNot Nothing Then
                Try
                    Dim verintSev As Integer
                    ' Maps onto a 0-3 scale; Custom matches no case and keeps the initial 0, the
                    ' same as Verbose.
                    Select Case Severity
                        Case LogSeverity_Enum.LogSeverity_Error : verintSev = 3
                        Case LogSeverity_Enum.LogSeverity_Warning : verintSev = 2
                        Case LogSeverity_Enum.LogSeverity_Information : verintSev = 1
                        Case LogSeverity_Enum.LogSeverity_Verbose : verintSev = 0
                    End Select

                    ExternalLogger.Print(2, verintSev, sText)
                Catch ex As Exception
                    Console.WriteLine("ERROR! Could not write to DLPipe: " & ex.Message)
                End Try
            End If
            If (Me.LogType And LogDataType_Enum.LogToGalteZaPipe) > 0 Then
                Try
                    ' On first use the client starts connecting, then waits 150 ms before
                    ' Connected is checked. While it is not connected, each message starts a new
                    ' attempt unless one is under way, and the message is dropped.
                    If DLPipeClient Is Nothing Then
                        DLPipeClient = New DLPipeClientServer.PipeClient
                        DLPipeClient.Connect(PipeName)
                        System.Threading.Thread.Sleep(150)
                    End If
                    If DLPipeClient.Connected = False Then
                        DLPipeClient.Connect(PipeName)
                    End If
                    If DLPipeClient.Connected = True Then
                        ' The first character carries the severity number, e.g. Error becomes the
                        ' character with code 16, followed by the text; ASCII encoding replaces
                        ' any non-ASCII character with a question mark.
                        Dim pipeMsg As String = Chr(CByte(Severity)) & sText
                        DLPipeClient.SendMessage(System.Text.ASCIIEncoding.ASCII.GetBytes(pipeMsg))
                    End If
                Catch ex As Exception
                    Console.WriteLine("ERROR! Could not write to DLPipe: " & ex.Message)
                End Try

            End If

            Try
                RaiseEvent LogWriteEvent(sText, Severity)
            Catch ex As Exception
                Console.WriteLine("ERROR! Could raise event: " & ex.Message)
            End Try
            ' A new item is built for each message, and only the handlers keep a reference once
            ' the event returns.
            If _RaiseListViewWriteEvent = True Then
                Dim lvi As New ListViewItem
                lvi.Text = sText
                lvi.ForeColor = GetColorBySeverity(Severity)
                RaiseEvent LogWriteEvent_ListItem(lvi)
                lvi = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the object cannot be created, which lets the
    ''' LogType setter move on to its next candidate.
    ''' </summary>
    Private Function GetObjectFromLateBinding(DLL As String) As Object
        GetObjectFromLateBinding = Nothing
        Try
            GetObjectFromLateBinding = CreateObjectWith64BitSupport(DLL)
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' An empty ServerName makes CreateObject create the object on the local machine.
    ''' </summary>
    Private Function CreateObjectWith64BitSupport(ProgId As String, Optional ServerName As String = "") As Object
        Return CreateObject(ProgId, ServerName)
    End Function

    ''' <summary>
    ''' Created on the first database write and kept while the stored procedure exists; otherwise it
    ''' is reset to Nothing so the next write repeats the checks.
    ''' </summary>
    Dim LogDBObject As SqlLib
    Private Sub _LogToDB(ByVal sText As String, Optional ByVal Severity As LogSeverity_Enum = Nothing, Optional ByVal MessageSource As String = "")
        If LogDBObject Is Nothing Then
            LogDBObject = New SqlLib
            LogDBObject.Settings = _LogToTableDBSettings
            ' The connection must be online and usp_write_to_log must exist, or the message is
            ' dropped without an error.
            If LogDBObject.ValidateConnectionStatus = SqlLib.Connection_Status_Enum.Connection_Status_Online Then
                If Not LogDBObject.ObjectExists("usp_write_to_log") Then
                    LogDBObject = Nothing
                    Exit Sub
                End If
            Else
                LogDBObject = Nothing : Exit Sub
            End If
        End If
        If LogDBObject IsNot Nothing Then
            If MessageSource = "" Then MessageSource = "Application"
            Dim sSQL As String
            ' Single quotes are doubled in the message and source so they stay inside their string
            ' literals, e.g. it's becomes it''s.
            sSQL = "usp_write_to_log @message='" & Replace(sText, "'", "''") & "', @severity=" & ConvertLogSeverityToDatabaseSeverity(Severity) & ", @source='" & Replace(MessageSource, "'", "''") & "'"
            LogDBObject.ExecuteCommand(sSQL, False)
        End If
    End Sub

End Class
