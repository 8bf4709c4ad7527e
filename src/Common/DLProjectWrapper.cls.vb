' Holds one logger and one registry helper for a project and creates each on first use. InitReg
' and InitLog can be called repeatedly: they reuse the existing objects and only reconfigure them.
' InitReg hands the logger to the registry helper when the logger already exists. ReportError
' turns an exception into a "source.message" line, with optional extra text, for the logger, and
' can also add the stack trace and a message box.
Namespace Common
    Public Class DLProjectWrapper
        Public Property myLogger As DLLogger
        Public Property Reg As DLRegistry


        ''' <summary>
        ''' AppName is overwritten on every call, even with Nothing when no name is given. A
        ''' supplied exec path is stored as the "Path" string value, which is the value
        ''' GetProductExecutable reads back.
        ''' </summary>
        Public Function InitReg(Optional MyAppName As String = Nothing, Optional myAppExecPath As String = Nothing) As DLRegistry
            If Me.Reg Is Nothing Then
                Me.Reg = New DLRegistry
            End If
            With Me.Reg
                ' The logger is attached only if it already exists, so calling InitLog after
                ' InitReg leaves Reg without it.
                If Not myLogger Is Nothing Then
                    .LoggerObject = myLogger
                End If
                .AppName = MyAppName
                If Not myAppExecPath Is Nothing Then
                    .SetValue("Path", myAppExecPath, Microsoft.Win32.RegistryValueKind.String)
                End If
            End With
            Return Me.Reg
        End Function

        ''' <summary>
        ''' The log file name is the project name with spaces removed, e.g. "My Project" becomes
        ''' "MyProject.log". Every call writes a "Started" entry with severity 0.
        ''' </summary>
        Public Function InitLog(ProjectName As String, Optional LogTypeCombo As Integer = DLLogger.LogDataType_Enum.LogToGalteZaPipe) As DLLogger
            If myLogger Is Nothing Then
                myLogger = New DLLogger()
            End If
            Try
                With myLogger
                    .LogType = LogTypeCombo
                    .logFilename = Replace(ProjectName, " ", "") & ".log"
                    .Default_Severity = DLLogger.LogSeverity_Enum.LogSeverity_Verbose

                    .WriteToLog("Started", CType(0, DLLogger.LogSeverity_Enum), "")
                End With
            Catch ex As Exception
                Throw ex
            End Try

            Return myLogger
        End Function

        Public Sub WriteDebug(message As String, Optional messageSource As String = "", Optional severity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
            ' Does nothing when no logger has been set.
            If myLogger IsNot Nothing Then myLogger.WriteDebug(message, messageSource, severity)
        End Sub

        Public Sub New()

        End Sub

        Public Sub New(loggerObject As DLLogger)
            myLogger = loggerObject
        End Sub

        ''' <summary>
        ''' With an empty sName, ex.Source is used instead. For example, source "App" and message
        ''' "boom" produce "App.boom", with extraInfo on the next line.
        ''' </summary>
        Public Sub ReportError(ex As Exception, Optional sName As String = "", Optional ByVal overrideDefaultSeverity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Error, Optional ByVal includeMsgBox As Boolean = False, Optional extraInfo As String = Nothing, Optional ByVal includeStackTrace As Boolean = False)
            Dim returnMsg As String = ""
            If sName = "" Then
                sName = ex.Source
            End If
            If sName <> "" Then
                returnMsg = returnMsg & sName & "."
            End If
            returnMsg = returnMsg & ex.Message

            If Not extraInfo Is Nothing Then
                returnMsg = returnMsg & vbNewLine & extraInfo
            End If

            If Not myLogger Is Nothing Then
                myLogger.WriteToLog(returnMsg, overrideDefaultSeverity, ex.Source)
            End If

            ' The stack trace goes to the console only when there is no logger. Otherwise it is
            ' logged as a warning tagged with the failing method.
            If includeStackTrace = True Then
                If Not myLogger Is Nothing Then
                    If ex.StackTrace Is Nothing Then
                        myLogger.WriteToLog("No Stack Trace!", DLLogger.LogSeverity_Enum.LogSeverity_Warning, "")
                    Else
                        myLogger.WriteToLog("Stack Trace: " & ex.StackTrace, DLLogger.LogSeverity_Enum.LogSeverity_Warning, ex.TargetSite.ToString)
                    End If
                Else
                    Console.WriteLine(ex)
                End If
            End If
            ' The message box is shown whether or not a logger exists.
            If includeMsgBox = True Then
                MsgBox(returnMsg, vbCritical)
            End If
        End Sub

    End Class
End Namespace
