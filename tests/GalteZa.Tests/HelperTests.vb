Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32
Imports GalteZa.Common

Public Class HelperTests
    ''' <summary>
    ''' Each test instance gets its own empty temp folder, so folder walks and downloads see only
    ''' what that test creates.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "galteza-helper-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>
    ''' Keys go under a test prefix with a random app name, so test runs do not share registry keys.
    ''' </summary>
    Private Shared Function TestRegistry(Optional hive As RegistryHive = RegistryHive.CurrentUser) As DLRegistry
        Dim reg As New DLRegistry(hive)
        reg.keyPrefix = "Software\GalteZaTests"
        reg.GenerateRandomAppName()
        Return reg
    End Function

    <Fact>
    Public Sub RegistryStoresAndReadsValuesUnderItsKey()
        Dim reg As DLRegistry = TestRegistry()
        ' The prefix setter adds a trailing backslash when it is missing.
        Assert.Equal("Software\GalteZaTests\", reg.keyPrefix)
        ' The full key name is made of the hive name, the prefix, a 36-character GUID app name and
        ' a closing backslash.
        Assert.Matches("^HKEY_CURRENT_USER\\Software\\GalteZaTests\\[0-9a-f-]{36}\\$", reg.GetKeyName())
        Assert.True(reg.SetValue("Colour", "blue"))
        Assert.Equal("blue", reg.GetValue("Colour"))
        ' A default alone is not returned when the value is missing; with True as the third
        ' argument the default is also written, which is why the next plain read returns 10.
        Assert.Null(reg.GetValue("Size", 10))
        Assert.Equal(10, reg.GetValue("Size", 10, True))
        Assert.Equal(10, reg.GetValue("Size"))

        Dim parent As DLRegistry = TestRegistry()
        For Each child As String In {"one", "two"}
            ' Each child is written by a separate instance whose prefix is the parent's
            ' GetKeyName(False), so GetListOfChildren sees both subkeys.
            parent.SetValue("", child)
            Dim c As New DLRegistry With {.keyPrefix = parent.GetKeyName(False), .AppName = child}
            c.SetValue("x", "1")
        Next
        Assert.Equal({"one", "two"}, parent.GetListOfChildren().OrderBy(Function(n) n))
        ' A fresh random key has no subkeys, so the list comes back empty rather than Nothing.
        Assert.Empty(TestRegistry().GetListOfChildren())
    End Sub

    <Fact>
    Public Sub RegistryReachesTheLocalMachineAndUsersHives()
        Dim reg As DLRegistry = TestRegistry(RegistryHive.LocalMachine)
        Assert.StartsWith("HKEY_LOCAL_MACHINE\", reg.GetKeyName())
        Assert.True(reg.SetValue("Path", "/opt/tool"))
        ' A second instance with the same prefix and app name reads the value, so values live in
        ' the registry and not in the object.
        Dim again As New DLRegistry(RegistryHive.LocalMachine) With {.keyPrefix = reg.keyPrefix, .AppName = reg.AppName}
        Assert.Equal("/opt/tool", again.GetValue("Path"))

        Dim users As DLRegistry = TestRegistry(RegistryHive.Users)
        Dim child As New DLRegistry(RegistryHive.Users) With {.keyPrefix = users.GetKeyName(False), .AppName = "kid"}
        Assert.True(child.SetValue("x", "1"))
        Assert.Equal({"kid"}, users.GetListOfChildren())
    End Sub

    <Fact>
    Public Sub ProjectWrapperWritesTheApplicationPath()
        Dim wrapper As New DLProjectWrapper(New DLLogger(DLLogger.LogDataType_Enum.LogNULL))
        Dim name As String = "GalteZaTests-" & Guid.NewGuid().ToString("N")
        ' InitReg hands the wrapper's logger to the new registry object and writes the executable
        ' path under the product's Software key.
        Dim reg As DLRegistry = wrapper.InitReg(name, "/opt/app/app.exe")
        Assert.Same(wrapper.myLogger, reg.LoggerObject)
        Assert.Equal("/opt/app/app.exe", Registry.GetValue("HKEY_CURRENT_USER\Software\GalteZa\" & name, "Path", Nothing))
    End Sub

    <Fact>
    Public Sub ProductInfoFindsInstalledProducts()
        Assert.Equal("Database Control Center", DLProductInfo.ProductEnumToRegistryBranchName(DLProductInfo.ProductsEnum.ProductEnumDCC))
        ' One product has its own page on the vendor site, while the other falls back to the site
        ' root.
        Assert.Equal("http://www.vendor.example/sqlstripes", DLProductInfo.GetProductWebPage(DLProductInfo.ProductsEnum.ProductEnumSqlStripes))
        Assert.Equal("http://www.vendor.example", DLProductInfo.GetProductWebPage(DLProductInfo.ProductsEnum.ProductEnumDCC))

        Dim exe As String = Path.Combine(folder, "zip.exe")
        File.WriteAllText(exe, "")
        ' One product's Path points to an existing empty file and another's to a file that does
        ' not exist, while a third product is found through EXEFullPath under the 32-bit view of
        ' the machine hive.
        Registry.SetValue("HKEY_CURRENT_USER\Software\GalteZa\SqlTableZip", "Path", exe)
        Registry.SetValue("HKEY_CURRENT_USER\Software\GalteZa\SuperBulkCopy", "Path", Path.Combine(folder, "missing.exe"))
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\SQLStripes", "EXEFullPath", exe)
        Dim info As New DLProductInfo(New DLProjectWrapper(New DLLogger(DLLogger.LogDataType_Enum.LogNULL)))
        Assert.Equal(exe, info.GetProductExecutable(DLProductInfo.ProductsEnum.ProductEnumSqlTableZip))
        Assert.True(info.IsProductInstalled(DLProductInfo.ProductsEnum.ProductEnumSqlTableZip))
        ' A product whose Path names a missing file is not counted as installed.
        Assert.False(info.IsProductInstalled(DLProductInfo.ProductsEnum.ProductEnumSuperBulkCopy))
        Assert.Equal(exe, info.GetProductExecutable(DLProductInfo.ProductsEnum.ProductEnumSqlStripes))
        Assert.Equal("Software\GalteZa\", info.ProjectWrapper.Reg.keyPrefix)
    End Sub

    Private Function UpdaterFor(version As String, Optional link As String = Nothing) As DLUpdater
        ' Writes an update file that offers version 1.3, with a download link that defaults to a
        ' file URI that does not exist.
        Dim xml As String = Path.Combine(folder, "update.xml")
        File.WriteAllText(xml, "<update><productname>Tool</productname><latestversion>1.3</latestversion><recentchanges>Fixes</recentchanges>" &
                          "<downloadlink>" & If(link, "file:///nowhere/tool.zip") & "</downloadlink><releasedate>2026-12-01</releasedate></update>")
        Return New DLUpdater(version) With {.xmlHttpPath = xml, .LocalDownloadPath = Path.Combine(folder, "dl")}
    End Function

    <Fact>
    Public Sub UpdaterReadsTheUpgradeFileAndComparesVersions()
        Dim updater As DLUpdater = UpdaterFor("1.2.3")
        Assert.True(updater.LoadUpgradeXML())
        Assert.Equal("Tool", updater.productname)
        ' The latest version is read as a number, so 1.3 can be compared against the running
        ' version.
        Assert.Equal(1.3, updater.latestversion)
        Assert.Equal("Fixes", updater.recentchanges)
        Assert.Equal("2026-12-01", updater.releaseDate)
        ' The running version 1.2.3 is older than 1.3, so an update is needed, while 1.3.1 is
        ' newer, so none is.
        Assert.True(updater.IsUpdateRequired())
        Assert.False(UpdaterFor("1.3.1").IsUpdateRequired())
        ' A missing update file makes loading return False instead of throwing.
        Assert.False(New DLUpdater("1.0") With {.xmlHttpPath = Path.Combine(folder, "none.xml")}.LoadUpgradeXML())
    End Sub

    <Fact>
    Public Sub UpdaterDownloadsTheNewVersion()
        Dim source As String = Path.Combine(folder, "tool.zip")
        ' New Byte(100000) has an upper bound of 100000, so the file holds 100001 bytes, the size
        ' that is checked after the download.
        File.WriteAllBytes(source, New Byte(100000) {})
        Directory.CreateDirectory(Path.Combine(folder, "dl"))
        ' The last link's final segment holds a backslash: only its file name is kept.
        For Each link As String In {New Uri(source).AbsoluteUri, New Uri(Path.Combine(folder, "absent.zip")).AbsoluteUri, New Uri(folder).AbsoluteUri & "\tool.zip"}
            ' The earlier download is removed so that the size check reflects this run only.
            File.Delete(Path.Combine(folder, "dl", "tool.zip"))
            Dim updater As DLUpdater = UpdaterFor("1.0", link)
            updater.LoadUpgradeXML()
            Dim started As String = Nothing, lastProgress As Integer = -1, result As Boolean? = Nothing
            Dim done As New ManualResetEvent(False)
            AddHandler updater.DownloadStarting, Sub(f) started = f
            AddHandler updater.DownloadProgress, Sub(p) lastProgress = p
            AddHandler updater.DownloadCompleted, Sub(ok)
                                                      result = ok
                                                      done.Set()
                                                  End Sub
            ' DownloadNewVersion returns at once, and the outcome arrives through
            ' DownloadCompleted, which the test waits up to 10 seconds for.
            Assert.True(updater.DownloadNewVersion())
            Assert.True(done.WaitOne(10000))
            Assert.Equal(link, started)
            Assert.Equal(link.EndsWith("tool.zip"), result)
            If result Then
                Assert.Equal(100, lastProgress)
                Assert.Equal(100001, New FileInfo(Path.Combine(folder, "dl", "tool.zip")).Length)
            End If
        Next
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub WalksEveryFolderOnce(useThreads As Boolean)
        ' Many top folders, so with threads several workers add folders at the same time.
        For top As Integer = 1 To 40
            ' 40 top folders with 25 children each, plus the root, give 40 × 25 + 40 + 1 = 1041
            ' folders.
            For child As Integer = 1 To 25
                Directory.CreateDirectory(Path.Combine(folder, "t" & top, "c" & child))
            Next
        Next
        Dim walker As New DLFileFolderOperations With {.RootPath = folder, .UseThreads = useThreads, .loggerObject = New DLLogger(DLLogger.LogDataType_Enum.LogNULL)}
        Dim added As Integer = 0
        AddHandler walker.FolderAdded, Sub(f, total) Interlocked.Increment(added)
        ' Five walks with clearExistingList set check that the list and the counters start over on
        ' each call instead of adding up.
        For walk As Integer = 1 To 5
            added = 0
            walker.GetAllFolders(New DLFileFolderOperations.getAllFoldersParams With {.clearExistingList = True}, True)
            ' ToDictionary throws on a repeated key, so building it also checks that no folder is
            ' listed twice; trimming the slash makes the keys match Path.GetDirectoryName.
            Dim found = walker.folderList.ToDictionary(Function(f) f.folderName.TrimEnd("/"c))
            Assert.Equal(1041, found.Count)
            Assert.Equal(1041, added)
            Assert.Equal(1041, walker.folderNum)
            Assert.Equal(0, walker.numErrors)
            ' The ids are unique, and each child's parentId is the id of the folder that contains
            ' it.
            Assert.Equal(1041, found.Values.Select(Function(f) f.id).Distinct().Count())
            For Each f In found.Values.Where(Function(x) x.folderName <> folder)
                Assert.Equal(found(Path.GetDirectoryName(f.folderName)).id, f.parentId)
            Next
        Next
    End Sub

    <Fact>
    Public Sub CountsAFolderThatCannotBeRead()
        Directory.CreateDirectory(Path.Combine(folder, "gone", "inner"))
        Directory.CreateDirectory(Path.Combine(folder, "kept"))
        Dim walker As New DLFileFolderOperations With {.RootPath = folder, .UseThreads = False, .loggerObject = New DLLogger(DLLogger.LogDataType_Enum.LogNULL)}
        AddHandler walker.FolderAdded, Sub(f, total)
                                           ' Deleting gone as soon as it is added makes reading
                                           ' its children fail, which gives one error; only the
                                           ' root, gone and kept are counted, because inner is
                                           ' never reached.
                                           If f.folderName.EndsWith("gone") Then Directory.Delete(f.folderName, True)
                                       End Sub
        walker.GetAllFolders(Nothing, True)
        Assert.Equal(1, walker.numErrors)
        Assert.Equal(3, walker.folderNum)
    End Sub

    <Fact>
    Public Sub ThreadHelpersWaitPickAndKillThreads()
        Dim dlt As New DLThreading()
        Dim quick As New Thread(Sub() Thread.Sleep(50))
        quick.Start()
        Dim slots As Thread() = {quick, Nothing}
        ' With True as the second argument, a finished thread's slot is set to Nothing, and the
        ' returned count stays between 1 and 1000 for a 50 ms thread.
        Assert.InRange(dlt.WaitForAllThreads(slots, True, 0, False), 1, 1000)
        Assert.Null(slots(0))

        Dim stopped As New Thread(Sub() Return)
        stopped.Start()
        stopped.Join()
        Dim sleeper As New Thread(Sub() Thread.Sleep(60000)) With {.Name = "sleeper"}
        sleeper.Start()
        ' The first empty or already stopped slot is returned, or -1 when every thread is still
        ' running.
        Assert.Equal(1, dlt.GetNextAvailableThread({sleeper, Nothing}))
        Assert.Equal(1, dlt.GetNextAvailableThread({sleeper, stopped}))
        Assert.Equal(-1, dlt.GetNextAvailableThread({sleeper}))
        ' A limit of 100 on a thread that sleeps for a minute returns 101, one past the limit.
        Assert.Equal(101, dlt.WaitForAllThreads({sleeper}, False, 100, False))

        ' Killing the active threads ends the sleeper, so Join succeeds well before its minute of
        ' sleep is over.
        Assert.True(dlt.KillAllActiveThreads())
        Assert.True(sleeper.Join(5000))
    End Sub

    <Fact>
    Public Sub ListViewHelperAddsAndRemovesItems()
        Dim dlt As New DLThreading() With {.boundListView = New ListView() With {.View = View.Details, .Dock = DockStyle.Fill}}
        Dim host As New Form()
        ' The list view sits on a shown form so that its window handle exists when items are added
        ' and removed.
        host.Controls.Add(dlt.boundListView)
        dlt.boundListView.Columns.Add("Message", 200)
        host.Show()
        Dim item As New ListViewItem("row")
        dlt.LVAddRemoveItem(item, True)
        Assert.Same(item, dlt.boundListView.Items(0))
        dlt.LVAddRemoveItem(item, False)
        Assert.Equal(0, dlt.boundListView.Items.Count)
        host.Close()
    End Sub

    <Fact>
    Public Sub ChecksWhetherAPortListens()
        ' Port 0 lets the system pick a free port, which is then read back from the endpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' Each accepted client is sent HELLO; stopping the listener makes AcceptTcpClient throw a
        ' SocketException, which ends the thread.
        Dim greeter As New Thread(Sub()
                                      Try
                                          Do
                                              Dim client As TcpClient = listener.AcceptTcpClient()
                                              client.GetStream().Write(Text.Encoding.ASCII.GetBytes("HELLO"), 0, 5)
                                          Loop
                                      Catch ex As SocketException
                                      End Try
                                  End Sub)
        greeter.Start()
        Dim browse As New MasterBrowseList(New DLLogger(DLLogger.LogDataType_Enum.LogNULL))
        ' The greeting is read only when it has already arrived right after the connect.
        Dim greeting As String = ""
        ' The port check is retried up to 50 times, 20 ms apart, for about a second in all, until
        ' the greeting has arrived.
        For attempt As Integer = 1 To 50
            Assert.True(browse.CheckServerPort("127.0.0.1", port, greeting))
            If greeting <> "" Then Exit For
            Thread.Sleep(20)
        Next
        Assert.Equal("HELLO", greeting)
        listener.Stop()
        greeter.Join()
        ' With the listener stopped the connection is refused, so the check fails.
        Assert.False(browse.CheckServerPort("127.0.0.1", port))
        ' WMI on the loopback address is expected to be reported as not enabled.
        Assert.False(New DLWMIQuery("127.0.0.1").IsWmiEnabled())
    End Sub
End Class
