' Defines value-type records for a repository of database servers and server groups, nested inside
' one outer structure. A server record turns into SQL connection settings, either wrapped in a new
' SqlLib or as a standalone settings object, and both routes copy the same nine connection fields.
Imports System.DirectoryServices
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Namespace Interfaces
Public Structure DLGlobalInterfaces


    ''' <summary>
    ''' Value type, so assigning it copies every field.
    ''' </summary>
    Public Structure IRepositoryServer
        Public Property serverGuid As Guid
        Public Property serverAddress As String
        Public Property serverLogicalname As String
        Public Property serverType As SQLLibConnectionSettings.Server_Type_Enum
        Public Property AuthenticationType As SQLLibConnectionSettings.Authentication_Type_Enum
        Public Property username As String
        Public Property password As String
        Public Property protocol As SQLLibConnectionSettings.Server_Protocol_Enum
        Public Property defaultDatabase As String
        Public Property serverComments As String
        Public Property Encrypt As Boolean
        Public Property lastUpdated As DateTime
        Public Property ServerPort As Integer

        ''' <summary>
        ''' Fills the Settings of a fresh SqlLib; the guid, logical name, comments and last-updated
        ''' stamp are not carried over.
        ''' </summary>
        Public Function ToSqllib() As SqlLib
            Dim rSqlLib As New SqlLib
            With rSqlLib.Settings
                .Server_Address = Me.serverAddress
                .Server_Type = Me.serverType
                .Authentication_Type = Me.AuthenticationType
                .Username = Me.username
                .Password = Me.password
                .Server_Protocol = Me.protocol
                .Database = Me.defaultDatabase
                .Server_Port = Me.ServerPort
                .Encrypt = Me.Encrypt
            End With

            Return rSqlLib
        End Function

        ''' <summary>
        ''' Mirrors ToSqllib field for field; a field added to one conversion must be added to the
        ''' other to keep them matching.
        ''' </summary>
        Public Function ToSqlLibConnectionSettings() As SQLLibConnectionSettings
            Return New SQLLibConnectionSettings With {
                .Server_Address = Me.serverAddress,
                .Server_Type = Me.serverType,
                .Authentication_Type = Me.AuthenticationType,
                .Username = Me.username,
                .Password = Me.password,
                .Server_Protocol = Me.protocol,
                .Database = Me.defaultDatabase,
                .Server_Port = Me.ServerPort,
                .Encrypt = Me.Encrypt
            }
        End Function

    End Structure

    Public Structure IRepositoryGroup
        Public Property groupGuid As Guid
        Public Property groupName As String
        ''' <summary>
        ''' The parent group is referenced by name, not by guid.
        ''' </summary>
        Public Property parentGroupName As String
        Public Property lastUpdated As DateTime
    End Structure

End Structure
End Namespace
