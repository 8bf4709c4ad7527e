' Records product usage by loading an analytics page in a WebBrowser control that is never added
' to a form, then logs how long loading took. TouchAnalytics must run on the UI thread; when
' called from another thread it posts itself to the first open form and returns. While waiting it
' pumps the message loop, so other UI events run during the call. Logging goes through the project
' wrapper.
Imports System.Net
Imports System.Diagnostics.Debug

Public Class DLWebServices
    Public Property ProjectWrapper As GalteZa.Common.DLProjectWrapper
    Private WithEvents Browser As WebBrowser

    Sub New()
        ' A new instance has no wrapper yet, so this builds one that logs only to the pipe.
        If ProjectWrapper Is Nothing Then
            ProjectWrapper = New Common.DLProjectWrapper
            ProjectWrapper.InitLog("DLWebServices", DLLogger.LogDataType_Enum.LogToGalteZaPipe)
            ProjectWrapper.InitReg(Nothing, Nothing)
        End If
    End Sub

    Sub New(_ProjectWrapper As Common.DLProjectWrapper)
        Me.ProjectWrapper = _ProjectWrapper
    End Sub

    Sub TouchAnalytics(ProductName As String, Optional IsDebug As Boolean = False, Optional callerForm As Form = Nothing)

        Try
            ' With no caller form the first open form is used; if no form is open this throws and
            ' the error is reported below.
            If callerForm Is Nothing Then callerForm = Application.OpenForms(0)

            If callerForm.InvokeRequired = False Then
                Browser = New WebBrowser
                Browser.ScriptErrorsSuppressed = True
                ' Spaces are removed and Debug is appended in debug mode, so My App becomes
                ' MyAppDebug.
                Dim site As String = "http://www.usage-analytics.example/app_usage.html?product=" & Replace(ProductName, " ", "")
                If IsDebug = True Then site = site & "Debug"
                Browser.Navigate(site)
                Browser.Refresh(WebBrowserRefreshOption.Completely)
                ProjectWrapper.WriteDebug("Touching " & site, "", DLLogger.LogSeverity_Enum.LogSeverity_Verbose)
                Dim sw As Stopwatch = New Stopwatch
                sw.Start()
                ' Waits at most 10000 ms; a logged time of 10000 ms or more means the wait ran
                ' out.
                While Browser.ReadyState <> WebBrowserReadyState.Complete And sw.ElapsedMilliseconds < 10000
                    Application.DoEvents()
                End While
                sw.Stop()

                ProjectWrapper.myLogger.WriteToLog("TOA: Render complete after " & sw.ElapsedMilliseconds & "ms", DLLogger.LogSeverity_Enum.LogSeverity_Verbose, "LoadOnlineResources")
                Browser.Dispose()
                Browser = Nothing
            Else
                ' The retry drops callerForm, so it falls back to the first open form.
                Application.OpenForms(0).BeginInvoke(Sub()
                                                         TouchAnalytics(ProductName, IsDebug)
                                                     End Sub)

            End If

        Catch ex As Exception
            ProjectWrapper.ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing, False)
        End Try
    End Sub


End Class
