' Runs the named SQL commands still marked New as one batch through the attached SqlLib, then
' stores each returned table back in the command it came from. Commands are structures kept by
' value in a dictionary, so every change is made on a copy and then assigned back under its key.
' ExecuteBatchCommands numbers the pending commands, builds the dependsOnDictionaryKey tree into
' BatchCommandTreeNode, then sends the SQL and matches results to commands by that number. SqlLib
' must be set before execution, since both running queries and error reporting go through it.
Imports System.Windows.Forms

Public Class SQLLibBatchCommands


    Event BatchCommandRunning(ByVal BC As BatchCommand)
    Event BatchCommandCompleted(ByVal BC As BatchCommand)


    Enum EnumBatchExecutionStatus
        BatchExecutionStatusNew
        BatchExecutionStatusRunning
        BatchExecutionStatusSuccess
        BatchExecutionStatusFail
    End Enum

    Enum EnumBatchStatementType
        BatchStatementCommand = 1
        BatchStatementDataTable = 2
    End Enum

    ''' <summary>
    ''' Because this is a structure, reading it from the dictionary gives a copy, and edits are lost
    ''' unless the copy is stored back under its key.
    ''' </summary>
    Public Structure BatchCommand
        Public BatchStatementType As EnumBatchStatementType
        Public BatchExecutionStatus As EnumBatchExecutionStatus
        Public SQLText As String
        ''' <summary>
        ''' Only Nothing marks a root; the tree builder treats any other value, even an empty
        ''' string, as a key to look up.
        ''' </summary>
        Public dependsOnDictionaryKey As String ' The Key of dependant query inside dictionary
        Public DTResult As DataTable
        Public RowsAffected As Long
        ''' <summary>
        ''' Declared without a type, so it is an Object; holds the command's slot in the array sent
        ''' for execution, or -1 when it is not sent or its result is already stored.
        ''' </summary>
        Public ExecIndex
        Public BatchDatabase As String

    End Structure

    Private _BatchStatements As New Dictionary(Of String, BatchCommand)
    Private _SqlLib As SqlLib
    Private _BatchCommandTreeNode As TreeNode


    Public Property SqlLib() As SqlLib
        Get
            Return _SqlLib
        End Get
        Set(ByVal Value As SqlLib)
            _SqlLib = Value
        End Set
    End Property

    Public Property BatchCommandTreeNode() As TreeNode
        Get
            Return _BatchCommandTreeNode
        End Get
        Set(ByVal Value As TreeNode)
            _BatchCommandTreeNode = Value
        End Set
    End Property

    Public Property BatchStatements() As Dictionary(Of String, BatchCommand)
        Get
            Return _BatchStatements
        End Get
        Set(ByVal Value As Dictionary(Of String, BatchCommand))
            _BatchStatements = Value
        End Set
    End Property

    Friend Function BatchCommandDepValidator() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Adds under BaseTN one node per key, named and labelled by that key and nested under the node
    ''' of the key it depends on. With addSpecificKey empty it handles every entry and skips keys
    ''' already in the tree; otherwise it places only that one entry. Errors are reported and the
    ''' tree built so far is returned.
    ''' </summary>
    Private Function convertBatchStatementsToHierarchyTree(ByVal BaseTN As TreeNode, batchStatements As Dictionary(Of String, SQLLibBatchCommands.BatchCommand), Optional level As Integer = 0, Optional addSpecificKey As String = "") As TreeNode
        Dim TheTN As TreeNode = BaseTN
        Dim BC As BatchCommand
        Dim FoundNodes() As TreeNode = Nothing
        Dim ParentKey As String = ""

        Try
            ' For entries C (depends on B), B (depends on A) and A (no parent) in that order, C
            ' finds no B, the call for B finds no A and calls again for A, which lands at the
            ' root; B then goes under A, C under B, and the later B and A entries are skipped as
            ' already present.
            For Each BP As KeyValuePair(Of String, BatchCommand) In batchStatements
                BC = BP.Value
                ParentKey = BC.dependsOnDictionaryKey

                If addSpecificKey = "" Then
                    If TheTN.Nodes.Find(BP.Key, True).Count = 0 Then

                        If ParentKey Is Nothing Then
                            TheTN.Nodes.Add(BP.Key, BP.Key)
                        Else
                            FoundNodes = TheTN.Nodes.Find(ParentKey, True)
                            If FoundNodes.Count > 0 Then
                                FoundNodes(0).Nodes.Add(BP.Key, BP.Key)
                            Else
                                ' The parent comes later in the dictionary. Recurse to add just
                                ' that parent, and its own missing ancestors, then hang this key
                                ' under it. The level counts this key's depth only.
                                addSpecificKey = BC.dependsOnDictionaryKey
                                convertBatchStatementsToHierarchyTree(TheTN, batchStatements, level + 1, addSpecificKey)
                                ' Reset so the rest of this loop goes back to handling every
                                ' entry, since this variable is the mode switch tested at the top.
                                addSpecificKey = ""
                                FoundNodes = TheTN.Nodes.Find(ParentKey, True)
                                If FoundNodes.Count > 0 Then
                                    FoundNodes(0).Nodes.Add(BP.Key, BP.Key)
                                Else
                                    ' Reached when the parent key is not in the dictionary or the
                                    ' nested call failed; the throw is caught below and ends the
                                    ' walk at this entry.
                                    Throw New Exception("Could not find Parent key: " & ParentKey)
                                End If
                            End If

                        End If
                    End If
                Else
                    If BP.Key = addSpecificKey Then
                        ParentKey = BC.dependsOnDictionaryKey
                        If ParentKey Is Nothing Then
                            TheTN.Nodes.Add(BP.Key, BP.Key)
                            addSpecificKey = ""
                            Exit For
                        Else

                            FoundNodes = TheTN.Nodes.Find(ParentKey, True)
                            If FoundNodes.Count > 0 Then
                                FoundNodes(0).Nodes.Add(BP.Key, BP.Key)
                                addSpecificKey = ""
                                Exit For
                            Else
                                ' Each further missing ancestor adds one level, so a loop of
                                ' dependencies, such as A on B and B on A, keeps recursing until
                                ' level reaches 11 and this throws.
                                level = level + 1
                                If level > 10 Then
                                    Throw New Exception("Recursive level has reached " & level)
                                End If
                                addSpecificKey = BC.dependsOnDictionaryKey
                                convertBatchStatementsToHierarchyTree(TheTN, batchStatements, level, addSpecificKey)
                                addSpecificKey = ""
                                FoundNodes = TheTN.Nodes.Find(ParentKey, True)
                                If FoundNodes.Count > 0 Then
                                    FoundNodes(0).Nodes.Add(BP.Key, BP.Key)
                                    Exit For
                                Else
                                    Throw New Exception("Could not find Parent key: " & ParentKey)
                                End If
                            End If
                        End If
                    End If
                End If

            Next

        Catch ex As Exception
            SqlLib.ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
        End Try
        Return TheTN
    End Function

    ''' <summary>
    ''' Runs every command whose status is New in one call and stores each returned table in its
    ''' command, marking it Success. Returns False after reporting any exception; commands already
    ''' written back by then keep their new state.
    ''' </summary>
    Public Function ExecuteBatchCommands() As Boolean

        Dim sqlTexts() As String = Nothing
        Dim batchKeys() As String = Nothing
        Dim keyIndex As Integer = 0
        Dim sentCount As Integer = 0

        Dim results() As SqlLib.StructOpenDataTableArrayResult = Nothing

        ' One slot exists from the start, so when no command is New the array sent still holds a
        ' single Nothing entry.
        ReDim sqlTexts(0)
        keyIndex = 0
        ReDim batchKeys(_BatchStatements.Count - 1)

        Try
            ' Keys are copied into an array first so the loops can assign into the dictionary
            ' without iterating it at the same time.
            For Each KP In _BatchStatements
                batchKeys(keyIndex) = KP.Key
                keyIndex = keyIndex + 1
            Next
            Dim lastKeyIndex As Integer = UBound(batchKeys)
            keyIndex = 0
            Dim BC As BatchCommand
            While keyIndex <= lastKeyIndex

                BC = _BatchStatements(batchKeys(keyIndex))
                ' For example, batchKeys A (New), B (Success) and C (New) get ExecIndex 0, -1 and 1,
                ' and sqlTexts holds the SQL of A and C.
                If BC.BatchExecutionStatus = EnumBatchExecutionStatus.BatchExecutionStatusNew Then
                    ReDim Preserve sqlTexts(sentCount)
                    BC.ExecIndex = sentCount
                    sqlTexts(sentCount) = BC.SQLText
                    sentCount = sentCount + 1
                Else
                    BC.ExecIndex = -1

                End If

                _BatchStatements(batchKeys(keyIndex)) = BC

                keyIndex = keyIndex + 1
            End While

            Dim TN As New TreeNode
            TN = convertBatchStatementsToHierarchyTree(TN, _BatchStatements, 0)
            BatchCommandTreeNode = TN
            ' Results are read by ExecIndex, so this relies on results having one entry per
            ' sqlTexts item in the same order.
            results = SqlLib.OpenDataTableArrayAsync(sqlTexts, "")


            keyIndex = 0
            While keyIndex <= lastKeyIndex
                Dim DoneBC As BatchCommand = _BatchStatements(batchKeys(keyIndex))

                ' Only commands numbered in the first loop have ExecIndex 0 or more; in the
                ' example above A reads results(0), C reads results(1), and B is left untouched.
                If DoneBC.ExecIndex >= 0 Then
                    DoneBC.DTResult = results(DoneBC.ExecIndex).dt
                    DoneBC.ExecIndex = -1
                    DoneBC.BatchExecutionStatus = EnumBatchExecutionStatus.BatchExecutionStatusSuccess
                    ' If a result table is Nothing, this throws before the write-back, so this
                    ' command and every later one stay New with ExecIndex still set, and the
                    ' method returns False.
                    DoneBC.RowsAffected = DoneBC.DTResult.Rows.Count
                    BatchStatements(batchKeys(keyIndex)) = DoneBC
                End If
                keyIndex = keyIndex + 1
            End While

        Catch ex As Exception
            SqlLib.ReportError(ex, "", DLLogger.LogSeverity_Enum.LogSeverity_Error, False, Nothing)
            Return False

        End Try

        Return True

    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Use this overload, or set SqlLib, before ExecuteBatchCommands; the parameterless constructor
    ''' leaves it Nothing.
    ''' </summary>
    Public Sub New(ByVal TheSqlLibObject As SqlLib)
        MyBase.New()

        SqlLib = TheSqlLibObject

    End Sub

End Class
