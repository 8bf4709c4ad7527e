' Helps a form-based host manage worker threads. WaitForAllThreads polls an array of threads until
' none is active, and it publishes the array as ActiveThreads so that KillAllActiveThreads, run by
' the host while the wait pumps messages, can abort the same threads. GetNextAvailableThread picks
' a free or finished slot in such an array. LVAddRemoveItem updates a bound ListView. Logging goes
' through a DLProjectWrapper that holds the DLLogger and is created by the logger constructor or
' on the first MyLogger assignment.
Imports System.Runtime.CompilerServices
Imports System.Threading

Public Class DLThreading
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Stays Nothing after the parameterless constructor until MyLogger is assigned, and in that
    ''' state errors and debug text are dropped.
    ''' </summary>
    Private WithEvents ProjectWrapper As GalteZa.Common.DLProjectWrapper
    Public Property hostForm As System.Windows.Forms.Form
    Public Property boundListView As ListView


    ''' <summary>
    ''' Has the same signature as LVAddRemoveItem.
    ''' </summary>
    Delegate Sub LVAddRemoveItemDelegate(ByVal TheItem As ListViewItem, ByVal bIsAdd As Boolean)


    ''' <summary>
    ''' Holds the very array passed to WaitForAllThreads, so slots cleared there also read as
    ''' Nothing here and in the caller's array.
    ''' </summary>
    Public Property ActiveThreads As Thread()
    Public Property MyLogger() As DLLogger
        Get

            If ProjectWrapper IsNot Nothing Then Return ProjectWrapper.myLogger Else Return Nothing

        End Get
        Set(value As DLLogger)

            ' The first assignment creates the wrapper around the logger, and later ones replace
            ' the logger inside the existing wrapper.
            If ProjectWrapper Is Nothing Then
                ProjectWrapper = New GalteZa.Common.DLProjectWrapper(value)
            Else
                ProjectWrapper.myLogger = value
            End If

        End Set
    End Property

    Private Sub ReportError(ex As Exception,
                               Optional sName As String = "",
                               Optional overrideDefaultSeverity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Error,
                               Optional includeMsgBox As Boolean = False,
                               Optional extraInfo As String = Nothing)

        If Not ProjectWrapper Is Nothing Then
            ProjectWrapper.ReportError(ex, sName, overrideDefaultSeverity, includeMsgBox, extraInfo, False)
        End If

    End Sub

    Private Sub WriteDebug(ByVal sText As String,
                              Optional ByVal Sev As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Verbose,
                              Optional ByVal FunctionName As String = "")

        ' For example, WriteDebug("x", , "Run") logs "[DLThreading].[Run] >x".
        Dim sMessage As String = "[DLThreading]"

        If FunctionName <> "" Then
            sMessage &= ".[" & FunctionName & "]"
        End If

        sMessage &= " >" & sText

        If Not MyLogger Is Nothing Then MyLogger.WriteToLog(sMessage, Sev, "")

    End Sub

    ''' <summary>
    ''' Aborts each non-null thread in ActiveThreads and logs a warning first for named ones. An
    ''' exception ends the loop, so later threads are not aborted, and the result is False.
    ''' </summary>
    Function KillAllActiveThreads() As Boolean

        Dim RetVal As Boolean = True

        Try

            If ActiveThreads IsNot Nothing Then

                For Each t In ActiveThreads
                    If t IsNot Nothing AndAlso Not t.Name Is Nothing Then
                        If MyLogger IsNot Nothing Then MyLogger.WriteToLog("Aborting " & t.Name, DLLogger.LogSeverity_Enum.LogSeverity_Warning, "")
                    End If

                    If Not t Is Nothing Then t.Abort()

                Next
            End If

        Catch ex As Exception
            ReportError(ex, "KillAllActiveThreads")
            RetVal = False

        End Try

        Return RetVal

    End Function

    Public Function WaitForAllThreads(Threads() As Threading.Thread,
                                        Optional ByVal TerminateDoneThreads As Boolean = False,
                                        Optional ByVal ForceTerminationAfterMaxLoops As Integer = 0,
                                        Optional ByVal AllowDoEvents As Boolean = True) As Long

        Dim bLoopJoinForAllThreads As Boolean = True
        Dim lCurrentLoop As Long = 0
        ' Holds one flag per slot that records which finished threads have already been logged, so
        ' each one is reported only once. With an empty array, the while body runs once and the
        ' method returns 1.
        Dim CheckedThreads As Boolean() = New Boolean(Threads.Count - 1) {}
        ActiveThreads = Threads 'keep this outside so that the host can fetch it to attempt to kill threads
        While bLoopJoinForAllThreads
            ' Reset on every pass, and set again by any thread that is still active.
            bLoopJoinForAllThreads = False
            For ThreadIndex As Integer = 0 To Threads.Count - 1
                If Threads(ThreadIndex) IsNot Nothing Then

                    ' Unstarted threads count as active. One that is never started keeps the loop
                    ' going until the loop limit, or forever if there is none. A started thread
                    ' that was aborted is done, even while a native call it is in has not returned.
                    If (Threads(ThreadIndex).ThreadState And (ThreadState.Stopped Or ThreadState.Aborted Or ThreadState.AbortRequested)) = 0 OrElse (Threads(ThreadIndex).ThreadState And ThreadState.Unstarted) <> 0 Then
                        bLoopJoinForAllThreads = True ' we keep on looping while at least one thread is still active
                        ' Prints on passes 0, 250, 500 and so on. With the 10 ms sleep, that is
                        ' about every 2.5 seconds.
                        If lCurrentLoop Mod 250 = 0 Then 'for every 250 cycles
                            System.Console.WriteLine("Thread " & ThreadIndex & " (out of " & Threads.Count - 1 & ") is still active)")
                        End If
                    Else
                        If Not CheckedThreads(ThreadIndex) Then
                            CheckedThreads(ThreadIndex) = True 'set to true so we don't log it again during subsequent loops
                            WriteDebug("Thread " & ThreadIndex.ToString & " Done")
                            If TerminateDoneThreads Then 'release it now so that Garbage collection can proceed
                                ' Clearing the slot frees the thread for collection and hides it
                                ' from later passes and from KillAllActiveThreads.
                                Threads(ThreadIndex) = Nothing
                            End If
                        End If
                    End If
                End If
            Next
            lCurrentLoop += 1
            ' DoEvents keeps the host UI responsive and lets its handlers run during the wait, for
            ' example to call KillAllActiveThreads. Without it, each pass sleeps 10 ms.
            If AllowDoEvents Then Application.DoEvents() Else System.Threading.Thread.Sleep(10)
            If ForceTerminationAfterMaxLoops > 0 Then
                ' With a limit of 100, the 101st pass raises the counter to 101 and the wait exits
                ' returning 101, whatever state the threads are in.
                If lCurrentLoop > ForceTerminationAfterMaxLoops Then
                    WriteDebug("WaitForAllThreads terminating after waiting for " & ForceTerminationAfterMaxLoops.ToString & " Loops", DLLogger.LogSeverity_Enum.LogSeverity_Error)
                    Exit While
                End If
            End If
        End While

        ' Returns the number of polling passes, not whether the threads finished.
        Return lCurrentLoop

    End Function

    ''' <summary>
    ''' Returns the first Nothing slot as soon as the scan reaches it. A finished thread is returned
    ''' at once when preferNewOverReuse is False. Otherwise the last finished index is remembered
    ''' and returned only after a full scan finds no empty slot, so [finished, running, Nothing]
    ''' gives 2 and [finished, finished, running] gives 1.
    ''' </summary>
    Function GetNextAvailableThread(Threads() As Threading.Thread, Optional ByVal ReturnNegativeIfNoneFree As Boolean = True, Optional ByVal preferNewOverReuse As Boolean = True) As Integer
        Dim bThreadFound As Boolean = False
        Dim CurrentIndex As Integer = 0
        Dim ThreadTerminatedIndex As Integer = -1
        While Not bThreadFound
            If Threads(CurrentIndex) Is Nothing Then
                Return CurrentIndex
            End If
            'if thread is not alive and is stopped then this it a good candidate
            ' Stopped is tested as a flag, since a finished background thread also carries
            ' Background.
            If Not Threads(CurrentIndex).IsAlive And
               (Threads(CurrentIndex).ThreadState And ThreadState.Stopped) <> 0 Then
                If Not preferNewOverReuse Then
                    bThreadFound = True
                    Return CurrentIndex
                Else
                    ThreadTerminatedIndex = CurrentIndex
                End If
            End If
            'if we reached the end then return -1 if flag set
            CurrentIndex += 1
            If CurrentIndex >= Threads.Count Then
                If ThreadTerminatedIndex >= 0 Then
                    Return ThreadTerminatedIndex
                ElseIf Not ReturnNegativeIfNoneFree Then
                    ' With no free slot, the scan restarts from 0 and spins without sleeping until
                    ' a slot becomes Nothing or a thread finishes.
                    CurrentIndex = 0
                Else
                    Return -1
                End If
            End If
        End While
        Return CurrentIndex

    End Function

    Public Sub LVAddRemoveItem(TheItem As ListViewItem, bIsAdd As Boolean)


        If boundListView Is Nothing Then Exit Sub
        With boundListView
            If bIsAdd Then
                .Items.Add(TheItem)
            Else
                .Items.Remove(TheItem)
            End If
            ' Pumps messages so the list redraws before it scrolls. The item is then made the top
            ' item and scrolled into view, and this runs for removals too.
            Application.DoEvents()
            .TopItem = TheItem
            TheItem.EnsureVisible()

        End With
    End Sub


    Public Sub New()
    End Sub


    Public Sub New(LoggerObject As DLLogger)
        ' Creates the logging wrapper up front, so errors are reported without a later MyLogger
        ' assignment.
        ProjectWrapper = New Common.DLProjectWrapper(LoggerObject)
    End Sub


End Class
