' Walks a directory tree from RootPath and records each folder in folderList as a FolderInfoType
' with a sequential id, its parent's id and its depth below the root. GetAllFolders is the entry
' point. Called with isMain True, it resets the thread slots and records the root when no start
' path is given. For each subfolder it then either recurses on the current thread or hands that
' subtree to a worker thread, and workers only recurse on their own thread. Every thread adds
' through addToList, which shares folderList, _id and _folderNum under one lock and raises
' FolderAdded. The main call waits for the workers before it returns.
Imports System.IO
Imports System.Threading
Imports Microsoft
Imports System.ComponentModel

Namespace Common
    Public Class DLFileFolderOperations
        Private ReadOnly commonFunctions As New DLCommonFunctions
        Private ReadOnly threadHelper As New DLThreading()
        ''' <summary>
        ''' Worker slots sized by initThreadList. GetNextAvailableThread picks a free slot from it,
        ''' and WaitForAllThreads joins the slots at the end of the main call.
        ''' </summary>
        Private threadList As Thread()

        ' properties
        Public Property loggerObject As DLLogger
        ''' <summary>
        ''' Used both as the default start folder and as the baseline for distanceFromRoot's
        ''' backslash count.
        ''' </summary>
        Public Property RootPath As String = "c:\"                      ' directory to start searching from
        Public Property UseThreads As Boolean = True
        Private _maxThreads As Integer = 20
        ''' <summary>
        ''' Setting this rebuilds threadList, so set it before calling GetAllFolders rather than
        ''' while a scan is running.
        ''' </summary>
        Public Property maxThreads As Integer
            Get
                Return _maxThreads
            End Get
            Set(value As Integer)
                _maxThreads = value
                initThreadList()
            End Set
        End Property
        ''' <summary>
        ''' clearList replaces this list instead of emptying it, so a reference taken before a
        ''' clearing scan keeps the old entries.
        ''' </summary>
        Public Property folderList As List(Of FolderInfoType) = New List(Of FolderInfoType)
        Public ReadOnly Property folderNum As Integer
            Get
                Return _folderNum
            End Get
        End Property
        ''' <summary>
        ''' Counts folders whose contents could not be listed in GetAllFolders. Failures inside
        ''' addToList are not counted here.
        ''' </summary>
        Public ReadOnly Property numErrors As Integer
            Get
                Return _numErrors
            End Get
        End Property

        'events
        Public Event FolderAdded(FolderInfo As FolderInfoType, totalFolders As Integer)

        ' parameters for GetAllFolders STRUCT
        Public Structure getAllFoldersParams
            Dim clearExistingList As Boolean
            ''' <summary>
            ''' Nothing means start at RootPath and record the root folder itself as the first
            ''' entry.
            ''' </summary>
            Dim startPath As String
            ''' <summary>
            ''' Id of the folder at startPath. Its subfolders take this as their parentId.
            ''' </summary>
            Dim id As Integer
            Dim parentId As Integer
            ''' <summary>
            ''' A non-Nothing value marks a call running on a worker thread, which never starts
            ''' further threads.
            ''' </summary>
            Dim WorkerId As String
        End Structure

        ' folder info type for folderList
        Public Structure FolderInfoType
            Dim folderName As String
            Dim id As Integer
            Dim parentId As Integer
            Dim distanceFromRoot As Integer
            Dim WorkerId As String
        End Structure

        ' internal variables
        Dim _folderNum As Integer = 0
        Dim _numErrors As Integer = 0
        Dim _id As Integer = 0
        Private ReadOnly listLock As New Object

        ''' <summary>
        ''' Depth is the difference between the backslash counts StringOccurance returns for dir and
        ''' for RootPath. For example, with RootPath "d:\data", "d:\data\logs\old" gives 3 - 1 = 2.
        ''' </summary>
        Friend Function distanceFromRoot(ByVal dir As String) As Integer
            Return commonFunctions.StringOccurance(dir, "\") - commonFunctions.StringOccurance(RootPath, "\")
        End Function

        ''' <summary>
        ''' f.id is taken from _id as it is incremented, so ids follow insertion order: the root
        ''' gets 0 and the first subfolder 1. Workers add at the same time, so the id, the count and
        ''' the list change as one step under one lock. Errors here are logged but never counted in
        ''' numErrors.
        ''' </summary>
        Private Sub addToList(ByRef f As FolderInfoType)
            Try
                Dim total As Integer
                SyncLock listLock
                    f.id = _id
                    _id += 1
                    _folderNum += 1
                    total = _folderNum
                    folderList.Add(f)
                End SyncLock
                RaiseEvent FolderAdded(f, total)
            Catch ex As Exception
                loggerObject.ReportError(ex, "addToList", False)
            End Try
        End Sub

        ''' <summary>
        ''' Called only when clearExistingList is set. Recursive calls and workers always receive
        ''' False, so only the first call of a scan resets the list and counters.
        ''' </summary>
        Private Sub clearList()
            folderList = New List(Of FolderInfoType)
            _folderNum = 0
            _numErrors = 0
            _id = 0
        End Sub

        <MTAThread>
        Public Function GetAllFolders(Optional p As getAllFoldersParams = Nothing, Optional isMain As Boolean = False) As Boolean
            Dim res As Boolean = True

            Dim f As New FolderInfoType
            ' A fresh slot array means the final wait sees only threads started by this scan.
            If (isMain And UseThreads) Then
                initThreadList()
            End If

            If (Not p.WorkerId Is Nothing) Then
                Console.WriteLine("Thread " & p.WorkerId & " starting for " & p.startPath)
            End If

            If p.clearExistingList Then
                ' load up the root directory
                clearList()
            End If

            ' An explicit startPath records only that folder's descendants, parented to p.id. The
            ' root entry is added only when no path is given.
            If p.startPath Is Nothing Then
                p.startPath = RootPath
                f.folderName = p.startPath
                f.parentId = p.parentId
                f.distanceFromRoot = 0
                addToList(f)
            End If

            Try

                Dim subFolders() As String
                subFolders = Directory.GetDirectories(p.startPath)
                ' p.id is moved to each subfolder below, so the parent's id is kept for its siblings.
                Dim parentId As Integer = p.id

                ' Each subfolder is added before its subtree is walked, so its id exists before
                ' any child refers to it. Single-threaded, ids run depth-first: root 0, c:\a 1,
                ' c:\a\x 2, c:\b 3.
                For Each d In subFolders
                    f.folderName = d
                    f.parentId = parentId
                    f.distanceFromRoot = distanceFromRoot(d)
                    f.WorkerId = p.WorkerId
                    addToList(f)

                    ' p is a by-value structure, so reusing it as the child's parameters leaves
                    ' the caller's copy untouched.
                    p.clearExistingList = False
                    p.startPath = f.folderName
                    p.id = f.id

                    Dim tIndex As Integer = -1
                    ' Runs inline when threading is off, or when this call is already on a worker.
                    If Not UseThreads Or Not p.WorkerId Is Nothing Then
                        ' run this recursively withOUT threads
                        GetAllFolders(p)
                    Else
                        tIndex = threadHelper.GetNextAvailableThread(threadList, True, True)

                        ' A negative index means no free slot, so the code falls through to the
                        ' inline recursion below.
                        If tIndex >= 0 Then
                            ' The boxed workerParams arrive as p with isMain False, so a worker
                            ' never waits on the thread list.
                            threadList(tIndex) = New Thread(Sub(startParams As Object) GetAllFolders(CType(startParams, getAllFoldersParams)))
                            threadList(tIndex).Name = "T" & tIndex
                            Dim workerParams As New getAllFoldersParams
                            workerParams.clearExistingList = False
                            ' Both fields carry the child's id. The worker reads id as the parent
                            ' of the folders it finds.
                            workerParams.parentId = p.id
                            workerParams.id = p.id
                            workerParams.startPath = p.startPath
                            workerParams.WorkerId = threadList(tIndex).Name

                            Try
                                threadList(tIndex).Start(workerParams)
                            Catch ex As ThreadStateException
                                loggerObject.ReportError(ex, "{0}", False)
                                ' If the thread cannot start, the same subtree is walked inline
                                ' with p, which still has no WorkerId.
                                GetAllFolders(p)
                            End Try
                            ' Skips the inline recursion because the worker now owns this subtree.
                            Continue For
                        End If

                        ' just run this recursively without a new thread
                        GetAllFolders(p)
                    End If

                Next
            Catch ex As Exception
                ' A listing failure ends only this call. The parent's loop goes on with the
                ' remaining siblings because each recursive call catches its own errors.
                System.Threading.Interlocked.Increment(_numErrors)
                loggerObject.ReportError(ex, "", False)
            End Try

            If (isMain) Then
                ' A result of 10 or more makes the scan report False. Otherwise it reports True
                ' even when numErrors is above zero.
                If threadHelper.WaitForAllThreads(threadList, True, 0, True) >= 10 Then
                    res = False
                End If
            End If

            Return res
        End Function


        Private Sub initThreadList()
            If (UseThreads) Then
                ' Only runs when UseThreads is True. The constructor calls it while UseThreads
                ' still has its default True, so the array exists from the start.
                ReDim threadList(_maxThreads)
            End If
        End Sub

        Public Sub New()
            initThreadList()
        End Sub


    End Class

End Namespace
