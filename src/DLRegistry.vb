' Reads and writes Windows registry values under one key path built from a root hive, a prefix and
' an application name. GetKeyName builds that path, and the static Registry.SetValue and GetValue
' calls use it with the hive name in front. GetListOfChildren opens the same path relative to
' Root. On the first GetValue call of an instance, when autoCreatePath is on, an empty default
' value is written so the key exists. GetValue sends failures to ReportError, which logs them and
' records LastException, while SetValue only returns False.
Imports Microsoft.Win32

Public Class DLRegistry

    Private MyLogger As DLLogger
    Private _LastException As Exception
    ''' <summary>
    ''' The prefix must end with a backslash so that GetKeyName can append AppName directly, and the
    ''' keyPrefix setter keeps it that way.
    ''' </summary>
    Private _keyPrefix As String = "Software\GalteZa\"
    ''' <summary>
    ''' Cleared after the first GetValue call, even when that creating write fails, so the key path
    ''' is created at most once per instance.
    ''' </summary>
    Private _FirstLoad As Boolean = True
    Public Property AppName As String = "Shared"
    Public Property Root As RegistryKey = Registry.CurrentUser
    Private _autoCreatePath As Boolean = True

    Public ReadOnly Property LastException As Exception
        Get
            Return _LastException
        End Get
    End Property




    Public Property LoggerObject As DLLogger
        Get
            Return MyLogger
        End Get
        Set(value As DLLogger)
            MyLogger = value

        End Set
    End Property

    Public Property autoCreatePath As Boolean
        Get
            Return _autoCreatePath
        End Get
        Set(value As Boolean)
            _autoCreatePath = value
        End Set
    End Property

    Public Property keyPrefix As String
        Get
            Return _keyPrefix
        End Get
        Set(value As String)
            _keyPrefix = value
            ' Adds a missing trailing backslash, so "Software\Foo" becomes "Software\Foo\", while
            ' "Software\Foo\" stays as it is.
            If Right(_keyPrefix, 1) <> "\" Then _keyPrefix &= "\"
        End Set
    End Property

    ''' <summary>
    ''' Writes a timestamped message with a source tag to the logger, or to the console with the
    ''' severity when no logger is set. It always stores the exception in LastException.
    ''' </summary>
    Private Sub ReportError(ex As Exception,
                               Optional MoreInfo As String = "",
                               Optional Severity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Error)

        If (Not MyLogger Is Nothing) Then
            MyLogger.WriteToLog(Now() & " - " & ex.Message & " [source:DLRegistry] " & MoreInfo, Severity, "")
        Else
            Console.WriteLine(Now() & " - " & ex.Message & " [source:DLRegistry] " & MoreInfo & " " & Severity.ToString)
        End If

        _LastException = ex

    End Sub

    Public Sub GenerateRandomAppName()
        ' The trailing backslash makes the GUID a key of its own under the prefix, so each call
        ' points the instance at a new, empty key.
        AppName = Guid.NewGuid.ToString & "\"
    End Sub

    ''' <summary>
    ''' Without the root, the path is relative to the hive, which is the form that OpenSubKey in
    ''' GetListOfChildren needs.
    ''' </summary>
    Public Function GetKeyName(Optional ByVal includeRoot As Boolean = True) As String
        Dim RetVal As String = ""
        If includeRoot Then
            ' Root.ToString gives the hive name, which Registry.SetValue and GetValue need at the
            ' start of the path, e.g. "HKEY_CURRENT_USER\Software\GalteZa\Shared".
            RetVal = _Root.ToString & "\" & _keyPrefix & AppName
        Else
            RetVal = _keyPrefix & AppName
        End If

        Return RetVal
    End Function

    Public Function SetValue(ByVal valueName As String, value As Object, Optional ByVal objectType As Microsoft.Win32.RegistryValueKind = Microsoft.Win32.RegistryValueKind.String) As Boolean

        Try

            ' Registry.SetValue creates any missing keys on the path, so a write can succeed on a
            ' fresh path. Any exception yields False without logging and without touching
            ' LastException.
            Registry.SetValue(GetKeyName(), valueName, value, objectType)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    Public Function GetValue(valueName As String, Optional DefaultValue As Object = Nothing, Optional setDefaultValueIfEmpty As Boolean = False) As Object
        Dim RetVal As Object = Nothing
        Try

            If _FirstLoad = True And autoCreatePath = True Then
                'first time let's make sure thekey exists by trying to set to blank value   
                SetValue("", "")
                _FirstLoad = False

            End If
            ' Registry.GetValue returns Nothing when the key is missing and the given default,
            ' Nothing here, when the value name is absent, so both cases reach the check below as
            ' Nothing.
            RetVal = Registry.GetValue(GetKeyName(), valueName, Nothing)
            ' If "Width" is absent and DefaultValue is 800, then 800 is written and returned. The
            ' value kind follows the object's type. A Nothing default makes the write throw, and
            ' the catch then reports it and returns Nothing.
            If setDefaultValueIfEmpty = True And RetVal Is Nothing Then
                Registry.SetValue(GetKeyName(), valueName, DefaultValue)
                RetVal = DefaultValue
            End If
        Catch ex As Exception
            ReportError(ex)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the names of the direct subkeys of prefix plus AppName under Root, or an empty list
    ''' when that key cannot be opened.
    ''' </summary>
    Public Function GetListOfChildren() As List(Of String)
        Dim RetVal As New List(Of String)
        Dim SubKey As RegistryKey

        ' Root is matched by reference against the shared hive objects; any other key, such as
        ' Users, is read from Root itself.
        If Root Is Registry.CurrentUser Then
            SubKey = Registry.CurrentUser.OpenSubKey(GetKeyName(False))
        ElseIf Root Is Registry.LocalMachine Then
            SubKey = Registry.LocalMachine.OpenSubKey(GetKeyName(False))
        ElseIf Root Is Registry.ClassesRoot Then
            SubKey = Registry.ClassesRoot.OpenSubKey(GetKeyName(False))
        ElseIf Root Is Registry.CurrentConfig Then
            SubKey = Registry.CurrentConfig.OpenSubKey(GetKeyName(False))
        Else
            SubKey = Root.OpenSubKey(GetKeyName(False))
        End If
        ' A key that does not exist yet has no children.
        If SubKey Is Nothing Then Return RetVal

        Dim subKeyNames As String() = SubKey.GetSubKeyNames()
        ' The names are copied out before the list is filled, so the key can be closed first.
        SubKey.Close()

        ' When there are no subkeys, UBound is -1 and the loop adds nothing.
        For i As Integer = 0 To UBound(subKeyNames)

            RetVal.Add(subKeyNames(i).ToString())

        Next

        Return RetVal
    End Function

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Any hive not listed, including CurrentUser, keeps the default Root of Registry.CurrentUser.
    ''' </summary>
    Public Sub New(Root As RegistryHive)
        Select Case Root
            Case RegistryHive.LocalMachine
                Me.Root = Registry.LocalMachine
            Case RegistryHive.ClassesRoot
                Me.Root = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                Me.Root = Registry.CurrentConfig
            Case RegistryHive.Users
                Me.Root = Registry.Users
        End Select
    End Sub

End Class
