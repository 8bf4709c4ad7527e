Imports System.Runtime.InteropServices

''' <summary>
''' STAND-IN for the external logger client that DLLogger creates by its ProgId
''' "LoggerClient.LoggerClient" when LogToExternalLogger is set. It has the two members DLLogger
''' calls and writes each printed message, with its level, to standard output.
''' </summary>
<ProgId("LoggerClient.LoggerClient")>
Public Class LoggerClient
    Private _connection As String = ""

    Public Sub Connect(ByVal Connection As String)
        _connection = Connection
    End Sub

    ''' <summary>Level is DLLogger's: 0 verbose, 1 information, 2 warning, 3 error.</summary>
    Public Sub Print(ByVal Channel As Integer, ByVal Level As Integer, ByVal Message As String)
        Console.WriteLine("[" & _connection & "] level " & Level & ": " & Message)
    End Sub
End Class
