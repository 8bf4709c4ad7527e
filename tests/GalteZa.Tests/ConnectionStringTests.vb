Imports System.Data.SqlClient

Public Class ConnectionStringTests
    Private Shared Function SqlServer(address As String, auth As SQLLibConnectionSettings.Authentication_Type_Enum) As SqlLib
        ' Every instance built here uses the same user and database and a password that holds a
        ' semicolon, so parsing the string shows whether that value is kept intact.
        Dim sql As New SqlLib
        sql.Settings.SetAll(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer, address, auth, "sa", "pw;1", "sales")
        Return sql
    End Function

    <Fact>
    Public Sub SqlServerStringsComeFromTheDotNetBuilder()
        ' SqlConnectionStringBuilder recovers "pw;1" whole only if the built string quotes or
        ' escapes the semicolon.
        Dim builder As New SqlConnectionStringBuilder(SqlServer("db01", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL).BuildConnectionString())
        Assert.Equal("db01", builder.DataSource)
        Assert.Equal("sales", builder.InitialCatalog)
        Assert.Equal("sa", builder.UserID)
        Assert.Equal("pw;1", builder.Password)
        Assert.False(builder.IntegratedSecurity)

        Dim windows As SqlLib = SqlServer("db01", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_Windows)
        ' Setting the port rewrites the address to host,port, and the dedicated admin connection
        ' adds the admin: prefix, giving admin:db01,1500.
        windows.Settings.Server_Port = 1500
        windows.Settings.useDAC = True
        builder = New SqlConnectionStringBuilder(windows.BuildConnectionString())
        Assert.Equal("admin:db01,1500", builder.DataSource)
        ' Windows authentication switches to integrated security and leaves out the user id.
        Assert.True(builder.IntegratedSecurity)
        Assert.Equal("", builder.UserID)
        Assert.Equal("db01,1500", windows.Settings.Server_Address)

        ' With no address there is nothing to connect to, so an empty string comes back.
        Assert.Equal("", SqlServer("", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL).BuildConnectionString())
    End Sub

    <Fact>
    Public Sub SqlServerTemplatesFillOrDropEveryPlaceholder()
        Dim sql As SqlLib = SqlServer("db01", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL)
        sql.Settings.Encrypt = True
        ' With Encrypt set, the Native Client template fills in Encrypt and
        ' TrustServerCertificate, and the timeout, which is not set here, appears as Connection
        ' Timeout=10.
        Assert.Equal("Provider=SQLNCLI10;Data Source=db01;Initial Catalog=sales;User Id=sa;Password=pw;1;Encrypt=True;TrustServerCertificate=False;Persist Security Info=False;Connection Timeout=10",
                     sql.BuildConnectionString(False, SqlLib.EnumSQLServerConnectionStringProvider.ProviderNativeClient10))
        Dim windows As SqlLib = SqlServer("db01", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_Windows)
        windows.Settings.Use_Mars = True
        ' A timeout of 0 drops the Connection Timeout part altogether, and the .NET provider has
        ' no Provider prefix; Windows authentication becomes Integrated Security=SSPI, and MARS
        ' adds MultipleActiveResultSets.
        windows.Settings.ConnectionTimeout = 0
        Assert.Equal("Data Source=db01;Initial Catalog=sales;Integrated Security=SSPI;MultipleActiveResultSets=True",
                     windows.BuildConnectionString(False, SqlLib.EnumSQLServerConnectionStringProvider.ProviderDotNet))
    End Sub

    <Fact>
    Public Sub PostgreSqlStringTakesThePortFromTheAddressAndMapsMaster()
        Dim sql As New SqlLib
        ' The port after the comma is split off both into Port= and into Settings.Server_Port, and
        ' master is mapped to postgres.
        sql.Settings.SetAll(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL, "pg.example,6543", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL, "u", "p", "master")
        ' Encrypt becomes sslmode=require at the end of the PostgreSQL string.
        sql.Settings.Encrypt = True
        Dim s As String = sql.BuildConnectionString()
        Assert.Contains("Server=pg.example;", s)
        Assert.Contains("Port=6543;", s)
        Assert.Contains("Database=postgres;", s)
        Assert.Contains("Uid=u;Pwd=p", s)
        Assert.EndsWith(";sslmode=require;", s)
        Assert.Equal(6543, sql.Settings.Server_Port)
    End Sub

    <Fact>
    Public Sub PostgreSqlStringReadBackConnects()
        ' A live connection string passed to the constructor is parsed back into settings that are
        ' good enough to go online.
        Dim again As New SqlLib(Connect("PostgreSQL").ConnectionString)
        Assert.Equal(SqlLib.Connection_Status_Enum.Connection_Status_Online, again.ValidateConnectionStatus())
    End Sub

    <Fact>
    Public Sub MySqlStringNamesTheRegisteredDriver()
        Dim sql As New SqlLib
        sql.Settings.SetAll(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL, "my.example", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL, "u", "p", "master")
        ' For MySQL, master maps to mysql, and the ODBC driver name and Option=3 are fixed parts
        ' of the string.
        Assert.Equal("Driver={MySQL ODBC 5.1 Driver};Server=my.example;Database=mysql;Uid=u;Password=p;Option=3", sql.BuildConnectionString())
        ' Parsing the built string back recovers the user name.
        Assert.Equal("u", sql.ConnectionStringToSqlSettings(sql.BuildConnectionString(), SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL).Username)
    End Sub

    <Fact>
    Public Sub MissingAddressIsReportedWithoutConnecting()
        Dim sql As SqlLib = Connect("PostgreSQL")
        sql.Settings.Server_Address = ""
        ' An empty address is reported as a missing mandatory value.
        Assert.Equal(SqlLib.Connection_Status_Enum.Connection_Status_MissingMandatoryValues, sql.ValidateConnectionStatus())
    End Sub

    <Theory>
    <InlineData("PostgreSQL")>
    <InlineData("MySQL")>
    Public Sub RefusedLoginIsNotOnline(serverType As String)
        Dim sql As SqlLib = Connect(serverType)
        sql.Settings.Password = "wrong password"
        ' A refused login keeps both the status enum and its text away from Online.
        Assert.NotEqual(SqlLib.Connection_Status_Enum.Connection_Status_Online, sql.ValidateConnectionStatus())
        Assert.NotEqual("Online", sql.LastConnectionStatusString)
    End Sub
End Class
