Imports System.Windows.Forms
Imports GalteZa.Interfaces

''' <summary>
''' Covers SqlLib settings handling: XML and Base64 round trips, connection-string parsing, cloning,
''' conversion of repository records, launch strings for external tools, and the dependency tree of
''' batch commands.
''' </summary>
Public Class SettingsTests
    Private Shared Function Sample() As SqlLib
        Dim sql As New SqlLib
        ' SetAll takes the server type, address, authentication type, user, password and database
        ' in that order; the port is set separately afterwards.
        sql.Settings.SetAll(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL, "pg01", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL, "ann", "secret", "sales")
        sql.Settings.Server_Port = 6000
        Return sql
    End Function

    <Fact>
    Public Sub SerializesSettingsToXmlAndBase64AndBack()
        Dim sql As SqlLib = Sample()
        ' The XML has one element per property, named after it, such as Server_Address.
        Dim xml As String = sql.SerializeSettingsAsXml()
        Assert.Contains("<Server_Address>pg01</Server_Address>", xml)
        ' Both the XML round trip and the Base64 round trip must restore every value set in
        ' Sample, including the password and the port.
        For Each copy As SQLLibConnectionSettings In {sql.DeSerializeSettingsFromXml(xml), sql.DeSerializeSettingsFromBase64(sql.SerializeSettingsAsBase64String())}
            Assert.Equal(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL, copy.Server_Type)
            Assert.Equal("pg01", copy.Server_Address)
            Assert.Equal("ann", copy.Username)
            Assert.Equal("secret", copy.Password)
            Assert.Equal("sales", copy.Database)
            Assert.Equal(6000, copy.Server_Port)
        Next
    End Sub

    <Fact>
    Public Sub ReadsSettingsFromConnectionStrings()
        Dim sql As New SqlLib
        ' Data Source keeps the ",1500" suffix inside Server_Address. Integrated Security=SSPI
        ' selects Windows authentication, and MultipleActiveResultSets=True sets Use_Mars.
        Dim ss As SQLLibConnectionSettings = sql.ConnectionStringToSqlSettings("Data Source=db01,1500;Initial Catalog=sales;Integrated Security=SSPI;MultipleActiveResultSets=True")
        Assert.Equal(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer, ss.Server_Type)
        Assert.Equal("db01,1500", ss.Server_Address)
        Assert.Equal("sales", ss.Database)
        Assert.Equal(SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_Windows, ss.Authentication_Type)
        Assert.True(ss.Use_Mars)
        ' Failover Partner fills FailoverPartner, Pwd fills Password, and Use_Mars stays False
        ' when the key is absent.
        ss = sql.ConnectionStringToSqlSettings("Data Source=db01;Failover Partner=db02;Uid=ann;Pwd=secret")
        Assert.Equal("db02", ss.FailoverPartner)
        Assert.False(ss.Use_Mars)
        Assert.Equal("secret", ss.Password)

        Dim errors As New List(Of String)
        ' Parse problems are reported to the logger instead of being thrown; this handler collects
        ' the messages so the test can look for the bad segment.
        Dim logger As New DLLogger(DLLogger.LogDataType_Enum.LogNULL)
        AddHandler logger.LogWriteEvent, Sub(m, sev) errors.Add(m)
        sql.LoggerObject = logger
        ' The Driver value selects PostgreSQL. The segment without "=" is logged as "Bad String:
        ' broken" and skipped, and the later Password key overrides the earlier Pwd.
        Dim pg As SQLLibConnectionSettings = sql.ConnectionStringToSqlSettings("Driver={PostgreSQL Unicode};Server=pg01;Database=shop;Uid=ann;Pwd=x;broken;Password=p")
        Assert.Equal(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_PostgreSQL, pg.Server_Type)
        Assert.Equal("pg01", pg.Server_Address)
        Assert.Equal("shop", pg.Database)
        Assert.Equal("ann", pg.Username)
        Assert.Equal("p", pg.Password)
        Assert.Equal(SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL, pg.Authentication_Type)
        Assert.Contains(errors, Function(m) m.Contains("Bad String: broken"))
    End Sub

    <Fact>
    Public Sub CloneCopiesTheSettings()
        Dim sql As SqlLib = Sample()
        ' Clone must give the copy its own settings object, so changing the copy's address leaves
        ' the original's address unchanged.
        Dim copy As SqlLib = CType(sql.Clone(), SqlLib)
        copy.Settings.Server_Address = "other"
        Assert.Equal("pg01", sql.Settings.Server_Address)
        Assert.Equal("ann", copy.Settings.Username)
    End Sub

    <Fact>
    Public Sub RepositoryRecordsBecomeSqlLibsAndSettings()
        ' The same record must produce equal settings through both conversions, including the port
        ' of 3307 and Encrypt.
        Dim record As New DLGlobalInterfaces.IRepositoryServer With {
            .serverAddress = "my01", .serverType = SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL,
            .AuthenticationType = SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL,
            .username = "bob", .password = "pw", .defaultDatabase = "shop", .ServerPort = 3307, .Encrypt = True}
        For Each settings As SQLLibConnectionSettings In {record.ToSqllib().Settings, record.ToSqlLibConnectionSettings()}
            Assert.Equal("my01", settings.Server_Address)
            Assert.Equal(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_MySQL, settings.Server_Type)
            Assert.Equal("bob", settings.Username)
            Assert.Equal("pw", settings.Password)
            Assert.Equal("shop", settings.Database)
            Assert.Equal(3307, settings.Server_Port)
            Assert.True(settings.Encrypt)
        Next
    End Sub

    <Fact>
    Public Sub BuildsToolLaunchStrings()
        Dim sql As New SqlLib
        sql.Settings.SetAll(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer, "db01", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_Windows, "", "", "sales")
        ' The second array element holds the arguments. Windows authentication adds -E, and the
        ' profiler string also names a template and uses slash options.
        Assert.Equal(" -nosplash  -S db01 -D sales -E", sql.GetSSMSLaunchString()(1))
        Assert.Equal("profiler.exe /S db01 /D sales /T NonExistingTemplate  /E", sql.GetProfilerLaunchString())
        sql.Settings.SetAll(SQLLibConnectionSettings.Server_Type_Enum.Server_Type_SQLServer, "db01", SQLLibConnectionSettings.Authentication_Type_Enum.Authentication_Type_SQL, "sa", "pw", "sales")
        ' With SQL authentication the user follows -U. The first string ends with an empty -P,
        ' while the profiler string carries the password after /P.
        Assert.Equal(" -nosplash  -S db01 -D sales -U sa -P ", sql.GetSSMSLaunchString()(1))
        Assert.Equal("profiler.exe /S db01 /D sales /T NonExistingTemplate  /U sa /P pw", sql.GetProfilerLaunchString())
        ' With no server address, only the -nosplash option remains in the first string, and the
        ' profiler string is empty.
        sql.Settings.Server_Address = Nothing
        Assert.Equal(" -nosplash ", sql.GetSSMSLaunchString()(1))
        Assert.Equal("", sql.GetProfilerLaunchString())
    End Sub

    <Fact>
    Public Sub BatchCommandsFormADependencyTree()
        Dim batch As New SQLLibBatchCommands(Connect("PostgreSQL"))
        ' Each command is stored under its key and may name the key of the command it depends on.
        Dim add = Sub(key As String, parent As String) batch.BatchStatements.Add(key, New SQLLibBatchCommands.BatchCommand With {.SQLText = "SELECT 1", .dependsOnDictionaryKey = parent})
        ' child is added before its parent, so the tree cannot rely on insertion order to place
        ' dependants.
        add("child", "root")
        add("root", Nothing)
        add("grandchild", "child")
        add("other", Nothing)
        ' Running the batch fills BatchCommandTreeNode. Commands without a parent sit at the top
        ' level in insertion order, and each dependant is nested under its parent.
        batch.ExecuteBatchCommands()
        Dim tree As TreeNode = batch.BatchCommandTreeNode
        Assert.Equal({"root", "other"}, tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Name))
        Assert.Equal("grandchild", tree.Nodes("root").Nodes("child").Nodes(0).Name)

        Dim orphan As New SQLLibBatchCommands(Connect("PostgreSQL"))
        ' A command whose parent key does not exist is left out of the tree rather than being
        ' placed at the top.
        orphan.BatchStatements.Add("lost", New SQLLibBatchCommands.BatchCommand With {.dependsOnDictionaryKey = "missing"})
        orphan.ExecuteBatchCommands()
        Assert.Empty(orphan.BatchCommandTreeNode.Nodes)
    End Sub
End Class
