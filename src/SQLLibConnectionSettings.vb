' Holds the settings for one database connection: server type and address, authentication,
' protocol, timeouts and options, with defaults set by the constructor. Most setters raise IsDirty
' only when the value really changes, while Server_Address, Server_Type and SetAll raise it on
' every write, and Server_Port, useDAC and Encrypt never touch it. IsDirty starts True and nothing
' in the class sets it back to False. Clone gives an independent copy, since every field is a
' value type or an immutable string.
#Region "Imports"

Imports System.Runtime.CompilerServices

Imports System.Net.Sockets
Imports System.Runtime.InteropServices

#End Region

#Region "Server Details"
<Serializable()> _
Public Class SQLLibConnectionSettings
    Implements ICloneable

#Region "Enumerations"
    ''' <summary>
    ''' Values are explicit and not in list order, so a new member needs an unused number rather
    ''' than the next one in sequence.
    ''' </summary>
    Public Enum Server_Type_Enum
        Server_Type_SQLServer = 1
        Server_Type_MySQL = 2
        Server_Type_PostgreSQL = 3
        Server_Type_MSAccess = 9
        Server_Type_SQLServer_OLAP = 11
        Server_Type_Oracle = 4
        Server_Type_SQLServerLocalDb = 6
        Server_Type_MongoDB = 22
        Server_Type_NuoDB = 33
        Server_Type_Firebird = 5
    End Enum

    Public Enum Server_Protocol_Enum
        adProtocolDefault = 0 ' The default protocol setting in SQL Server. Typically TCP/IP.
        adProtocolTCPIP = 1 'TCP/IP protocol.
        adProtocolNamedPipes = 2 'Named Pipes protocol.
        adProtocolSPXIPX = 3 'SPX/IPX protocol, used by some networks.
        adProtocolBanyanVines = 4 'Banyan VINES protocol.
        adProtocolMultiProtocol = 5 'Multiprotocol network.
        adProtocolSharedMemory = 6 'Shared Memory protocol.
    End Enum

    Public Enum Authentication_Type_Enum
        Authentication_Type_Windows = 1
        Authentication_Type_SQL = 2
        Authentication_Type_ActiveDirectoryIntegrated = 3
        Authentication_Type_ActiveDirectoryWithPassword = 4
    End Enum
#End Region
    Private _IsDirty As Boolean
    Private _Server_Address As String
    Private _Authentication_Type As Authentication_Type_Enum
    Private _Username As String
    Private _Password As String
    Private _FailoverPartner As String
    Private _Server_Protocol As Server_Protocol_Enum
    Private _Server_Type As Server_Type_Enum
    Private _Use_Mars As Boolean
    Private _Database As String
    Private _ConnectionTimeout As Integer
    Private _QueryTimeout As Integer
    Private _AsyncConnection As Boolean
    Private _Server_Port As Integer

    Public Property IsDirty As Boolean
        Get
            Return _IsDirty
        End Get
        Set(value As Boolean)
            _IsDirty = value
        End Set
    End Property


    Public Property Server_Address As String
        Get
            Return _Server_Address
        End Get
        Set(value As String)
            _Server_Address = value
            ' Marked dirty on every assignment, even when the address is unchanged.
            IsDirty = True
        End Set
    End Property

    Public Property Server_Type As Server_Type_Enum
        Set(value As Server_Type_Enum)
            _Server_Type = value
            IsDirty = True
        End Set
        Get
            Return _Server_Type
        End Get
    End Property

    Public Property Server_Port As Integer
        Get
            Return _Server_Port
        End Get
        Set(value As Integer)
            ' Changing the port does not set IsDirty.
            _Server_Port = value
        End Set
    End Property


    Public Property Authentication_Type As Authentication_Type_Enum
        Set(value As Authentication_Type_Enum)
            If _Authentication_Type <> value Then
                _Authentication_Type = value
                IsDirty = True
            End If
        End Set
        Get
            Return _Authentication_Type
        End Get
    End Property

    Public Property Username As String
        Set(value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so switching
            ' between them is not counted as a change; the same holds for the other string
            ' setters.
            If _Username <> value Then
                _Username = value
                IsDirty = True
            End If
        End Set
        Get
            Return _Username
        End Get
    End Property

    Public Property Password As String
        Set(value As String)
            If _Password <> value Then
                _Password = value
                IsDirty = True
            End If
        End Set
        Get
            Return _Password
        End Get
    End Property

    Public Property FailoverPartner As String
        Set(value As String)
            If _FailoverPartner <> value Then
                _FailoverPartner = value
                IsDirty = True
            End If
        End Set
        Get
            Return _FailoverPartner
        End Get
    End Property

    Public Property Server_Protocol As Server_Protocol_Enum
        Set(value As Server_Protocol_Enum)
            If _Server_Protocol <> value Then
                _Server_Protocol = value
                IsDirty = True
            End If
        End Set
        Get
            Return _Server_Protocol
        End Get
    End Property

    Public Property Use_Mars As Boolean
        Set(value As Boolean)
            If _Use_Mars <> value Then
                _Use_Mars = value
                IsDirty = True
            End If
        End Set
        Get
            Return _Use_Mars
        End Get
    End Property

    ''' <summary>
    ''' Auto-properties with no IsDirty tracking.
    ''' </summary>
    Public Property useDAC As Boolean
    Public Property Encrypt As Boolean


    Public Property ConnectionTimeout As Integer
        Set(value As Integer)
            If _ConnectionTimeout <> value Then
                _ConnectionTimeout = value
                IsDirty = True
            End If
        End Set
        Get
            Return _ConnectionTimeout
        End Get
    End Property

    Public Property QueryTimeout As Integer
        Set(value As Integer)

            If value <> _QueryTimeout Then
                _QueryTimeout = value
                IsDirty = True
            End If
        End Set
        Get
            Return _QueryTimeout
        End Get
    End Property

    Public Sub New()
        IsDirty = True


        ' Fields are written directly here, so no change check runs; only Server_Type goes through
        ' its property, which sets IsDirty again.
        _Authentication_Type = Authentication_Type_Enum.Authentication_Type_Windows
        _Username = ""
        _Password = ""
        _FailoverPartner = ""
        _Use_Mars = False
        _Database = "master"
        _ConnectionTimeout = 10
        _QueryTimeout = 60
        ' _AsyncConnection starts True while _Use_Mars starts False; the AsyncConnection setter
        ' makes them equal, but only once it is called.
        _AsyncConnection = True
        useDAC = False
        Encrypt = False
        Server_Type = Server_Type_Enum.Server_Type_SQLServer

    End Sub

    Public Property Database As String
        Set(value As String)
            If value <> _Database Then
                _Database = value
                IsDirty = True
            End If
        End Set
        Get
            Return _Database
        End Get
    End Property

    Public Property AsyncConnection As Boolean
        Set(value As Boolean)
            _AsyncConnection = value
            ' Setting AsyncConnection also sets Use_Mars to the same value through the field, so
            ' IsDirty is not raised even when Use_Mars changes.
            _Use_Mars = value
        End Set
        Get
            Return _AsyncConnection
        End Get
    End Property

    ''' <summary>
    ''' Writes the core fields directly, so no per-field comparison runs, and sets IsDirty once
    ''' whether or not anything changed. Protocol, port, timeouts and the other options keep their
    ''' current values.
    ''' </summary>
    Sub SetAll(ServerType As Server_Type_Enum, ServerName As String, Authentication_Type As Authentication_Type_Enum,
        Username As String, Password As String, InitialDatabase As String)

        _Server_Type = ServerType
        _Server_Address = ServerName
        _Database = InitialDatabase
        _Authentication_Type = Authentication_Type
        _Username = Username
        _Password = Password
        IsDirty = True
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone copies every field, including IsDirty; as all fields are value types or
        ' strings, changing the clone never affects the original.
        Clone = MemberwiseClone()
    End Function

End Class

#End Region
