' Sets a logical name on a new local server record.
Imports GalteZa.Interfaces

Friend Class ServerLogicalNameDemo

    Public Sub SetDefaultServerName()
        Dim server As New DLGlobalInterfaces.IRepositoryServer
        server.serverLogicalname = "a"
    End Sub

End Class
