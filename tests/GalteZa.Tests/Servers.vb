''' <summary>
''' Connection details of the servers that setup.sh prepares; each can be overridden with an
''' environment variable.
''' </summary>
Public Module Servers
    Public Function Env(name As String, defaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), defaultValue, value)
    End Function

    ''' <summary>serverType is "PostgreSQL" or "MySQL" (MariaDB here).</summary>
    Public Function NewSettings(serverType As String) As SQLLibConnectionSettings
        Dim s As New SQLLibConnectionSettings
        s.SetAll(If(serverType = "MySQL", SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL, SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL),
                 If(serverType = "MySQL", Env("GALTEZA_MYSQL_SERVER", "127.0.0.1"), Env("GALTEZA_PG_SERVER", "localhost")),
                 SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL,
                 Env("GALTEZA_DB_USER", "galteza"), Env("GALTEZA_DB_PASSWORD", "galteza"), Env("GALTEZA_DB_NAME", "galteza"))
        Return s
    End Function

    Public Function Connect(serverType As String) As SqlLib
        Dim sql As New SqlLib
        sql.Settings = NewSettings(serverType)
        Return sql
    End Function
End Module
