Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Lists machines from the Windows browse list through netapi32 and tests whether a TCP port on a
''' host accepts a connection.
''' </summary>
Public Class MasterBrowseList
    'stuff we will call from netapi32.dll 
    Private Declare Auto Function NetApiBufferFree Lib "netapi32.dll" (ByVal bufptr As IntPtr) As Integer
    ''' <summary>
    ''' Level 101 fills a buffer that the API allocates with SERVER_INFO_101 records, and the caller
    ''' must release it with NetApiBufferFree.
    ''' </summary>
    Private Declare Auto Function NetServerEnum Lib "netapi32.dll" (ByVal nullptr As Integer, _
        ByVal Level As Integer, ByRef BufPtr As IntPtr, ByVal BufMaxLen As Integer, _
        ByRef EntriesRead As Integer, ByRef TotalEntries As Integer, _
        ByVal ServerType As Integer, ByVal Domain As IntPtr, _
        ByVal ResumeHandle As Integer) As Integer
    '#define Constants
    Const MAX_PREFERRED_LENGTH As Integer = -1
    Const NERR_SUCCESS As Long = 0
    Const ERROR_MORE_DATA As Long = 234
    Const SV_TYPE_WORKSTATION As Long = &H1
    Const SV_TYPE_SERVER As Long = &H2
    Const SV_TYPE_SQLSERVER As Long = &H4
    Const SV_TYPE_DOMAIN_CTRL As Long = &H8
    Const SV_TYPE_DOMAIN_BAKCTRL As Long = &H10
    Const SV_TYPE_TIME_SOURCE As Long = &H20
    Const SV_TYPE_AFP As Long = &H40
    Const SV_TYPE_NOVELL As Long = &H80
    Const SV_TYPE_DOMAIN_MEMBER As Long = &H100
    Const SV_TYPE_PRINTQ_SERVER As Long = &H200
    Const SV_TYPE_DIALIN_SERVER As Long = &H400
    Const SV_TYPE_XENIX_SERVER As Long = &H800
    ''' <summary>
    ''' Xenix and Unix share the same bit, &amp;H800, so a set bit cannot tell them apart.
    ''' </summary>
    Const SV_TYPE_SERVER_UNIX As Long = &H800
    Const SV_TYPE_NT As Long = &H1000
    Const SV_TYPE_WFW As Long = &H2000
    Const SV_TYPE_SERVER_MFPN As Long = &H4000
    Const SV_TYPE_SERVER_NT As Long = &H8000
    Const SV_TYPE_POTENTIAL_BROWSER As Long = &H10000
    Const SV_TYPE_BACKUP_BROWSER As Long = &H20000
    Const SV_TYPE_MASTER_BROWSER As Long = &H40000
    Const SV_TYPE_DOMAIN_MASTER As Long = &H80000
    Const SV_TYPE_SERVER_OSF As Long = &H100000
    Const SV_TYPE_SERVER_VMS As Long = &H200000
    Const SV_TYPE_WINDOWS As Long = &H400000
    Const SV_TYPE_DFS As Long = &H800000
    Const SV_TYPE_CLUSTER_NT As Long = &H1000000
    Const SV_TYPE_TERMINALSERVER As Long = &H2000000
    Const SV_TYPE_DCE As Long = &H10000000
    Const SV_TYPE_ALTERNATE_XPORT As Long = &H20000000
    Const SV_TYPE_LOCAL_LIST_ONLY As Long = &H40000000
    Const SV_TYPE_DOMAIN_ENUM As Long = &H80000000
    Const SV_TYPE_ALL As Long = -1
    ''' <summary>
    ''' Keeps the low four bits of the major version. For example, &amp;H16 becomes 6.
    ''' </summary>
    Const MAJOR_VERSION_MASK As Long = &HF
    ' See lmserver.h for constant definitions 
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SERVER_INFO_101
        ''' <summary>
        ''' Field order and sizes must match the native record, since each entry is copied straight
        ''' out of the unmanaged buffer.
        ''' </summary>
        Dim PlatformID As Integer
        Dim Name As IntPtr '  LPWSTR Name 
        Dim VersionMajor As Integer
        Dim VersionMinor As Integer
        Dim Type As Integer
        Dim Comment As IntPtr '  LPWSTR Comment 
    End Structure


    ''' <summary>
    ''' These are bit flags, and one TypeBits value can hold several of them, so test a flag with
    ''' And rather than with equality.
    ''' </summary>
    Public Enum MACHINETYPE As Integer
        Workstation = SV_TYPE_WORKSTATION ' 00000001 / &h00000001 
        Server = SV_TYPE_SERVER ' 00000002 / &h00000002 
        SQLServer = SV_TYPE_SQLSERVER ' 00000004 / &h00000004 
        DomainController = SV_TYPE_DOMAIN_CTRL ' 00000008 / &h00000008 
        BackupDomainController = SV_TYPE_DOMAIN_BAKCTRL ' 00000016 / &h00000010 
        TimeSource = SV_TYPE_TIME_SOURCE ' 00000032 / &h00000020 
        AppleFileProtocolServer = SV_TYPE_AFP ' 00000064 / &h00000040 
        NovellServer = SV_TYPE_NOVELL ' 00000128 / &h00000080 
        DomainMember = SV_TYPE_DOMAIN_MEMBER ' 00000256 / &h00000100 
        PrintServer = SV_TYPE_PRINTQ_SERVER ' 00000512 / &h00000200 
        DialinServer = SV_TYPE_DIALIN_SERVER ' 00001024 / &h00000400 
        UnixOrXenix = SV_TYPE_XENIX_SERVER ' 00002048 / &h00000800 
        NT_2K_XP = SV_TYPE_NT ' 00004096 / &h00001000 
        WinForWorkgroups = SV_TYPE_WFW ' 00008192 / &h00002000 
        ServerFilePrintForNetware = SV_TYPE_SERVER_MFPN ' 00016384 / &h00004000 
        ServerNT = SV_TYPE_SERVER_NT ' 00032768 / &h00008000 
        PotentialBrowser = SV_TYPE_POTENTIAL_BROWSER ' 00065536 / &h00010000 
        BackupBrowser = SV_TYPE_BACKUP_BROWSER ' 00131072 / &h00020000 
        MasterBrowser = SV_TYPE_MASTER_BROWSER ' 00262144 / &h00040000 
        DomainMaster = SV_TYPE_DOMAIN_MASTER ' 00524288 / &h00080000 
        ServerOSF = SV_TYPE_SERVER_OSF ' 01048576 / &h00100000 
        ServerVMS = SV_TYPE_SERVER_VMS ' 02097152 / &h00200000 
        Windows95OrHigher = SV_TYPE_WINDOWS ' 04194304 / &h00400000 
        DFSRoot = SV_TYPE_DFS ' 08388608 / &h00800000 
        ClusterNode = SV_TYPE_CLUSTER_NT ' 16777216 / &h01000000 
        TerminalServer = SV_TYPE_TERMINALSERVER ' 33554432 / &h02000000 
        ClusterVirtualServer = &H4000000 ' 67108864 / &h04000000 
    End Enum


    ''' <summary>
    ''' PlatformID values are stored in this enum as they come. An ID not listed here stays as its
    ''' raw number.
    ''' </summary>
    Public Enum MACHINEPLATFORM As Integer
        DOS = 300
        OS2 = 400
        NT_2K_XP = 500
        OSF = 600
        VMS = 700
    End Enum

    Public Structure MACHINE
        Dim Platform As MACHINEPLATFORM
        Dim Name As String
        Dim VersionMajor As Integer
        Dim VersionMinor As Integer
        Dim TypeBits As MACHINETYPE
        Dim Comment As String
        Dim TestedPort As Integer
        Dim Status As Integer
    End Structure

    Private MyLogger As New DLLogger

    ''' <summary>
    ''' Passing Nothing keeps the logger created with the field. If LoggerObject is later set to
    ''' Nothing, messages go to the console instead.
    ''' </summary>
    Public Sub New(loggerObject As DLLogger)
        If loggerObject IsNot Nothing Then
            MyLogger = loggerObject
        End If
    End Sub

    Public Property LoggerObject As DLLogger
        Get
            Return MyLogger
        End Get
        Set(value As DLLogger)
            MyLogger = value
        End Set
    End Property

    'Overload us for the default case.
    Public Function GetMasterBrowseList() As MACHINE()
        Return GetMasterBrowseList(Nothing)
    End Function
    Public Function GetMasterBrowseList(Domain As String) As MACHINE()

        '********************** PURPOSE ************************ 
        '* Uses the NetServerEnum API to find domain or       * 
        '* workgroup machine names. If no parameters are      * 
        '* passed, searches for all machines. Otherwise, it  * 
        '* looks for all machines of the specified type    * 
        '* within the given domain or workgroup.             * 
        '******************* PARAMETERS ************************ 
        '* (O) GetMasterBrowseList: Returns all machines     * 
        '* found. The array is dimensioned from zero to the  * 
        '* number of servers found less one, so the calling  * 
        '* program can use UBound to determine how many     * 
        '* machines were found.                               * 
        '* (I) Domain: Optional. The name of the workgroup  * 
        '* or domain to scan.  If this parameter is not   * 
        '* included, the machine's primary domain or      * 
        '* workgroup is scanned.                          * 
        '******************* COMMENTS ************************ 
        '* Uses the following Win32 API calls and constants: * 
        '* NetServerEnum, NetApiBufferFree, too numerous to * 
        '* mention.                                          * 

        Dim bufptr As IntPtr
        Dim si101 As New SERVER_INFO_101
        Dim dwEntriesRead As Integer
        Dim dwTotalEntries As Integer
        Dim sz As Integer
        sz = Marshal.SizeOf(si101)
        Dim alMachines As New ArrayList
        ' Machines with either the workstation or the server bit set are listed.
        Dim svType As Integer = SV_TYPE_WORKSTATION Or SV_TYPE_SERVER
        Dim svDomain As IntPtr
        Dim rtn As Integer
        Dim i As Integer
        ' MACHINE is a structure, so each Add stores a boxed copy, and reusing this one variable
        ' through the loop does not make entries share data.
        Dim objMachine As MACHINE


        'Figure out passed parameters, set to empty string as criteria if needed 
        If Domain Is Nothing Or Domain = "" Then
            ' In Visual Basic Nothing equals "", so both cases pass a zero pointer.
            svDomain = (New IntPtr(0))
        Else
            svDomain = Marshal.StringToBSTR(Domain & Chr(0))
        End If

        ' Find the machine names 
        rtn = NetServerEnum(Nothing, 101, bufptr, MAX_PREFERRED_LENGTH, _
          dwEntriesRead, dwTotalEntries, svType, svDomain, Nothing)
        ' Turn Pointer into object array so we can work with it 
        Marshal.FreeBSTR(svDomain)

        Try
            If rtn = NERR_SUCCESS Then
                ' Only dwEntriesRead records are read. If the call does not succeed, the list
                ' stays empty and a zero-length array is returned.
                For i = 0 To dwEntriesRead - 1
                    ' Records lie sz bytes apart, so record 2 starts at bufptr + 2 * sz.
                    si101 = CType(Marshal.PtrToStructure(New System.IntPtr(bufptr.ToInt64 + (sz * i)), GetType(SERVER_INFO_101)), SERVER_INFO_101)
                    'Call the latest information into our return array.
                    objMachine.Name = Marshal.PtrToStringUni(si101.Name)
                    objMachine.Comment = Marshal.PtrToStringUni(si101.Comment)
                    objMachine.Platform = si101.PlatformID
                    'Type could be SQLServer or something.
                    objMachine.TypeBits = si101.Type
                    objMachine.VersionMajor = si101.VersionMajor And MAJOR_VERSION_MASK
                    objMachine.VersionMinor = si101.VersionMinor
                    'Put the machine into the list
                    alMachines.Add(objMachine)
                Next
            End If
        Catch ex As Exception
            Throw ex
        Finally
            'Free the allocated memory. 
            NetApiBufferFree(bufptr)
        End Try
        'Return an array of objects built from the parameters.
        Return alMachines.ToArray(GetType(MACHINE))

    End Function

    ''' <summary>
    ''' Maps each byte through Chr and drops 0 and 255. For example, {72, 0, 105, 255} gives "Hi".
    ''' </summary>
    Private Function ByteArrayToString(b() As Byte) As String
        '=========================================================================
        ' Keep only the chars between 1 and 254 of a byte()
        '=========================================================================
        Dim rString As String = ""
        For i As Integer = 0 To b.Length - 1
            If b(i) > 0 And b(i) < 255 Then
                rString = rString & Chr(b(i))
            End If
        Next
        Return rString
    End Function

    ''' <summary>
    ''' Returns True once the TCP connect succeeds, whether or not any bytes arrive. Any failure,
    ''' from name lookup to connect, is logged as a warning and returns False.
    ''' </summary>
    Public Function CheckServerPort(ServerAddr As String, Port As Integer, Optional ByRef ReturnStream As String = "") As Boolean
        Dim RValue As Boolean = False
        Dim rAddress As System.Net.IPAddress
        Dim portClient As New TcpClient
        Try
            ' GetHostAddresses returns an IP literal as it is, with no reverse lookup that could
            ' fail. When DNS gives no address, the text is parsed as an IP literal, and a parse
            ' failure goes to the Catch.
            Dim addresses() As System.Net.IPAddress = System.Net.Dns.GetHostAddresses(ServerAddr)
            If addresses.Length = 0 Then
                rAddress = System.Net.IPAddress.Parse(ServerAddr)
            Else
                ' Uses the last resolved address.
                rAddress = addresses(addresses.Length - 1)
            End If

            portClient.SendTimeout = 2
            portClient.ReceiveTimeout = 2
            portClient.Connect(rAddress, Port)

            Dim rStream As System.Net.Sockets.NetworkStream
            rStream = portClient.GetStream
            ' ReturnStream is set only when data is already waiting right after the connect.
            ' Nothing here waits for data to arrive.
            If rStream.CanRead And rStream.DataAvailable Then
                ' New Byte(1024) has 1025 elements, indexed 0 to 1024.
                Dim rBuffer() As Byte = New Byte(1024) {}
                Dim rRead As Integer = rStream.Read(rBuffer, 0, rBuffer.Length)
                ' ReDim to rRead keeps rRead + 1 elements, so reading 5 bytes leaves 6. The extra
                ' element is zero, and ByteArrayToString drops it.
                If rRead < 1024 Then ReDim Preserve rBuffer(rRead)
                ReturnStream = ByteArrayToString(rBuffer)
            End If

            portClient.Close()
            portClient = Nothing
            RValue = True
            Console.WriteLine("Server OK For: " & ServerAddr)
        Catch ex As Exception
            ReportError(ex, "MBL.CheckServerPort", DLLogger.LogSeverity_Enum.LogSeverity_Warning)
            RValue = False
        Finally
            If portClient IsNot Nothing Then portClient.Close()
            portClient = Nothing
        End Try
        Return RValue

    End Function

    Private Sub _WriteToLog(msg As String, Optional severity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Information)
        If MyLogger IsNot Nothing Then
            MyLogger.WriteToLog(msg, severity, "")
        Else
            Console.WriteLine(msg)
        End If
    End Sub
    Private Sub ReportError(ByVal ex As Exception, Optional MoreInfo As String = "", Optional Severity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Error)
        ' The log line is the current time, the exception text, a fixed source tag, then MoreInfo.
        _WriteToLog(Now & " - " & ex.Message & " [source:DLSQLAuthDialog] " & MoreInfo, Severity)
    End Sub
End Class
