Imports System.IO
Imports System.IO.Pipes

''' <summary>
''' STAND-IN for LoggerConsole, the program that serves the named pipe DLLogger writes to with
''' LogToGalteZaPipe. It serves the pipe named on its command line (default "dllogger", the pipe
''' of DLLogger's PipeName "\\.\pipe\dllogger") and prints each message it receives: the severity
''' number, then the text. PipeClient sends each message as a 4-byte little-endian length followed
''' by that many bytes; the first byte is the severity, the rest ASCII text. Every client that
''' connects is served at once, each on its own thread.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim pipeName As String = If(args.Length > 0, args(0), "dllogger")
        If pipeName.StartsWith("\\") Then pipeName = pipeName.Substring(pipeName.LastIndexOf("\"c) + 1)
        Console.WriteLine("LoggerConsole serving pipe " & pipeName)
        ' Each connection is served on its own thread, so every logger of every program is heard.
        Do
            Dim server As New NamedPipeServerStream(pipeName, PipeDirection.In, NamedPipeServerStream.MaxAllowedServerInstances)
            server.WaitForConnection()
            Dim reader As New Threading.Thread(Sub() Serve(server))
            reader.Start()
        Loop
    End Sub

    Private Sub Serve(server As NamedPipeServerStream)
        Using server
            Dim message As Byte() = ReadMessage(server)
            Do While message IsNot Nothing
                If message.Length > 0 Then
                    Console.WriteLine("[" & message(0) & "] " & Text.Encoding.ASCII.GetString(message, 1, message.Length - 1))
                End If
                message = ReadMessage(server)
            Loop
        End Using
    End Sub

    ''' <summary>Returns Nothing when the client has gone.</summary>
    Private Function ReadMessage(pipe As Stream) As Byte()
        Dim header As Byte() = ReadExactly(pipe, 4)
        If header Is Nothing Then Return Nothing
        Return ReadExactly(pipe, BitConverter.ToInt32(header, 0))
    End Function

    Private Function ReadExactly(pipe As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        Do While done < count
            Dim n As Integer = pipe.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        Loop
        Return buffer
    End Function
End Module
