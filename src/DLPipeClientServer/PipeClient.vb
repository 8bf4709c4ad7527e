Imports System.IO.Pipes

Namespace DLPipeClientServer
    ''' <summary>
    ''' The client end of a named pipe that DLLogger writes its messages to. Each message is sent
    ''' as a 4-byte little-endian length followed by its bytes, so the server reads the messages
    ''' back one by one although the pipe itself carries a plain stream of bytes.
    ''' </summary>
    Public Class PipeClient
        Private Const ConnectTimeoutMs As Integer = 100
        Private _pipe As NamedPipeClientStream
        Private _connecting As Integer = 0

        Public ReadOnly Property Connected As Boolean
            Get
                Return _pipe IsNot Nothing AndAlso _pipe.IsConnected
            End Get
        End Property

        ''' <summary>
        ''' PipeName is a Windows pipe path such as "\\.\pipe\dllogger" (server ".", pipe
        ''' "dllogger"); a name without the leading "\\" is a pipe on this machine. This starts the
        ''' attempt on a background thread and returns at once; Connected turns True once it
        ''' succeeds. While an attempt is under way, a further call starts none. When no server
        ''' listens, the attempt gives up after a short wait, throws nothing and leaves Connected
        ''' False.
        ''' </summary>
        Public Sub Connect(ByVal PipeName As String)
            If Threading.Interlocked.CompareExchange(_connecting, 1, 0) <> 0 Then Return
            Dim serverName As String = "."
            Dim name As String = PipeName
            If PipeName.StartsWith("\\") Then
                Dim parts() As String = PipeName.Substring(2).Split("\"c)
                serverName = parts(0)
                name = String.Join("\", parts, 2, parts.Length - 2)
            End If
            Dim attempt As New Threading.Thread(
                Sub()
                    Dim pipe As New NamedPipeClientStream(serverName, name, PipeDirection.Out)
                    Try
                        pipe.Connect(ConnectTimeoutMs)
                        If _pipe IsNot Nothing Then _pipe.Dispose()
                        _pipe = pipe
                    Catch ex As Exception
                        pipe.Dispose()
                    Finally
                        Threading.Interlocked.Exchange(_connecting, 0)
                    End Try
                End Sub)
            attempt.IsBackground = True
            attempt.Start()
        End Sub

        Public Sub SendMessage(ByVal Message As Byte())
            Dim frame(3 + Message.Length) As Byte
            BitConverter.GetBytes(Message.Length).CopyTo(frame, 0)
            Message.CopyTo(frame, 4)
            _pipe.Write(frame, 0, frame.Length)
            _pipe.Flush()
        End Sub
    End Class
End Namespace
