' Runs WQL queries against the root\cimv2 namespace of a local or remote machine and returns the
' results as a DataTable. ServerAddress selects the target machine, and an empty address means the
' local machine. RunWmiQuery reads the results twice: once to build columns, then again to fill
' rows. IsWmiEnabled probes the namespace and returns False on any failure.
Imports System.Management
Imports System.Data

Public Class DLWMIQuery

    ''' <summary>
    ''' Declared without a type, so it holds an Object, and both methods pass it through CStr before
    ''' testing for empty.
    ''' </summary>
    Public Property ServerAddress

    ''' <summary>
    ''' Run a WMI query against the target machine
    ''' </summary>
    ''' <param name="WmiQuery">WMI SQL statement to run</param>
    Public Function RunWmiQuery(WmiQuery As String) As DataTable
        Dim table As New DataTable()

        Try
            Dim path As String = "\\" & ServerAddress & "\root\cimv2"
            Dim objQuery As New WqlObjectQuery(WmiQuery)

            ' Create a new instance of the ManagementObjectSearcher
            ' class passing the WMI path and query to the constructor
            Dim objSearch As ManagementObjectSearcher
            If String.IsNullOrEmpty(CStr(ServerAddress)) Then
                objSearch = New ManagementObjectSearcher(objQuery)
            Else
                objSearch = New ManagementObjectSearcher(New ManagementScope(path), objQuery)
            End If
            ' Only the first object's property names become columns, since Exit For stops after
            ' one pass; a duplicate name makes Columns.Add throw, and that error is ignored.
            For Each objMI As ManagementObject In objSearch.Get
                For Each p As PropertyData In objMI.Properties
                    Try
                        table.Columns.Add(p.Name)
                    Catch ex As Exception

                    End Try

                Next
                Exit For
            Next

            ' Calling Get again re-runs the query. A property that has no matching column makes
            ' the assignment throw, and that value is skipped. With no results, the table has
            ' neither columns nor rows.
            For Each objMI As ManagementObject In objSearch.Get
                Dim r = table.NewRow
                For Each p As PropertyData In objMI.Properties
                    Try
                        r(p.Name) = p.Value
                    Catch ex As Exception

                    End Try

                Next
                table.Rows.Add(r)
            Next
            objSearch.Dispose()
        Catch ex As Exception
            Throw
        End Try

        Return table
    End Function

    Public Function IsWmiEnabled() As Boolean
        Dim retVal = True

        Try
            ' An empty address names the local machine, ".", as RunWmiQuery's default scope does.
            Dim path As String = "\\" & If(String.IsNullOrEmpty(CStr(ServerAddress)), ".", ServerAddress) & "\root\cimv2"

            Dim options As New ObjectGetOptions()
            Dim wmiNamespace As New ManagementObject(path, options)
            ' An unreachable host, denied access or missing namespace all land in the Catch and
            ' give False.
            wmiNamespace.Get()

            retVal = True

        Catch ex As Exception
            retVal = False

        End Try

        Return retVal
    End Function

    Public Sub New()

    End Sub

    Public Sub New(WmiServerAddress As String)
        ServerAddress = WmiServerAddress
    End Sub

End Class
