Imports System.Net
Imports System.ComponentModel
Imports GalteZa.Common

Public Class DLUpdater
    ''' <summary>
    ''' Declared without a type, so it holds an Object; it defaults to the system temp folder, and
    ''' DownloadNewVersion appends a trailing backslash to it if one is missing.
    ''' </summary>
    Public Property LocalDownloadPath = System.IO.Path.GetTempPath()
    Public Property xmlHttpPath As String

    Public Property xmlFile As System.Xml.XmlDocument
    Public Property productname As String = ""
    ''' <summary>
    ''' A value of 0 means the upgrade XML has not been loaded yet, and IsUpdateRequired uses that
    ''' to decide whether to load it first.
    ''' </summary>
    Public Property latestversion As Double = 0
    Public Property recentchanges As String = ""
    Public Property releaseDate As String
    Public Property downloadlink As String = ""
    Public Property LocalFile As String = ""

    Private _currentProductVersionString As String
    ''' <summary>
    ''' This is set only through the currentProductVersionString setter, which keeps it in step with
    ''' the string form.
    ''' </summary>
    Private currentProductVersion As Double

    Public Event DownloadProgress(prDone As Integer)
    Public Event DownloadStarting(downloadedFile As String)
    Public Event DownloadCompleted(isSuccess As Boolean)

    ''' <summary>
    ''' This is created by the MyLogger setter; until MyLogger is assigned, ReportError and
    ''' WriteDebug do nothing.
    ''' </summary>
    Private WithEvents ProjectWrapper As DLProjectWrapper
    ''' <summary>
    ''' Starting at -1 lets the first progress report, even 0, pass the change check in
    ''' DownloadProgressCallback.
    ''' </summary>
    Dim lastProgressPercent As Integer = -1
    Public Property MyLogger As DLLogger
        Get
            If (Not ProjectWrapper Is Nothing) Then
                Return ProjectWrapper.myLogger
            Else
                Return Nothing
            End If
        End Get
        Set(value As DLLogger)
            If (ProjectWrapper Is Nothing) Then
                ProjectWrapper = New DLProjectWrapper(value)
            Else
                ProjectWrapper.myLogger = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keeps the first dot and drops every later one, so "1.2.3" gives iDotOffset 2, "1." plus
    ''' "23", and returns 1.23. A string with no dot, such as "123", gives 123. A non-numeric or
    ''' empty string gives 0.
    ''' </summary>
    Private Function ProductVersionToDouble() As Double
        Dim dRet As Double = 0
        Dim sValue = ""
        Dim iDotOffset = InStr(_currentProductVersionString, ".")

        sValue = Left(_currentProductVersionString, iDotOffset)
        sValue = sValue & Replace(Right(_currentProductVersionString, Len(_currentProductVersionString) - iDotOffset), ".", "")

        If (IsNumeric(sValue)) Then
            dRet = CDbl(sValue)
        End If

        Return dRet
    End Function

    Public Property currentProductVersionString As String
        Get
            Return _currentProductVersionString
        End Get
        Set(value As String)
            _currentProductVersionString = value
            ' Assigning the string always recomputes the numeric version that IsUpdateRequired
            ' compares against.
            currentProductVersion = ProductVersionToDouble()
        End Set
    End Property
    ''' <summary>
    ''' Returns the text of the first element with this tag name. A missing tag or an empty element
    ''' throws, which is reported and yields Nothing, so the caller's .ToString then fails inside
    ''' LoadUpgradeXML's Try.
    ''' </summary>
    Private Function getSingleXMLValue(tagName As String)
        Try
            Return xmlFile.GetElementsByTagName(tagName).Item(0).FirstChild.Value.ToString
        Catch ex As Exception
            ReportError(ex)
            Return Nothing
        End Try
    End Function

    Private Sub ReportError(ByVal ex As Exception,
Optional ByVal sName As String = "",
Optional ByVal overrideDefaultSeverity As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Error,
Optional ByVal includeMsgBox As Boolean = False,
Optional ByVal extraInfo As String = Nothing)

        If (Not ProjectWrapper Is Nothing) Then
            ProjectWrapper.ReportError(ex, sName, overrideDefaultSeverity, includeMsgBox, extraInfo, False)
        End If
    End Sub

    Private Sub WriteDebug(ByVal sText As String,
Optional ByVal Sev As DLLogger.LogSeverity_Enum = DLLogger.LogSeverity_Enum.LogSeverity_Verbose,
Optional ByVal FunctionName As String = "")

        Dim sFullText As String = "[DLUpdater]"


        If (FunctionName <> "") Then
            sFullText = sFullText & ".[" & FunctionName & "]"
        End If

        sFullText = sFullText & " >" & sText

        If (Not MyLogger Is Nothing) Then
            MyLogger.WriteToLog(sFullText, Sev, "")
        End If

    End Sub

    Public Function LoadUpgradeXML() As Boolean
        ' A fresh document is loaded on each call; fields filled before a failing tag keep their
        ' new values.
        xmlFile = New System.Xml.XmlDocument
        Try
            xmlFile.Load(xmlHttpPath)
            WriteDebug("version xml: " & xmlFile.InnerXml)
            productname = getSingleXMLValue("productname").ToString
            ' The tag text is converted implicitly to Double, and non-numeric text throws into the
            ' Catch below.
            latestversion = getSingleXMLValue("latestversion")
            recentchanges = getSingleXMLValue("recentchanges").ToString
            downloadlink = getSingleXMLValue("downloadlink").ToString
            releaseDate = getSingleXMLValue("releasedate")
            Return True
        Catch ex As Exception
            ReportError(ex)
            Return False
        End Try
    End Function

    Public Function IsUpdateRequired() As Boolean

        Try
            ' If loading fails, latestversion stays 0, so the comparison below reports no update
            ' unless the current version is negative.
            If (latestversion = 0) Then
                LoadUpgradeXML()
            End If

            WriteDebug("IsUpdateRequired results: Latest=" & latestversion & ", Current = " & currentProductVersion)

            ' The comparison is strict, so equal versions do not require an update.
            If latestversion > currentProductVersion Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ReportError(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Needs downloadlink from LoadUpgradeXML. It returns True as soon as the background download
    ''' starts; the real outcome comes through DownloadCompleted.
    ''' </summary>
    Public Function DownloadNewVersion() As Boolean

        'check if the download path has a backslash at the end, if not, add one

        If (Right(LocalDownloadPath, 1) <> "\") Then LocalDownloadPath = LocalDownloadPath + "\"
        LocalFile = LocalDownloadPath

        'find the filename of the update
        Dim lastSlashPosition As Integer
        ' This is 0 when the link has no slash, so the whole link becomes the file name;
        ' "a/b/setup.exe" gives LocalDownloadPath & "setup.exe".
        lastSlashPosition = InStrRev(downloadlink, "/")
        ' Only the file name is kept, so backslashes or parent-folder parts in the link's last
        ' segment cannot move the download out of LocalDownloadPath.
        LocalFile = LocalFile & System.IO.Path.GetFileName(Replace(Right(downloadlink, Len(downloadlink) - lastSlashPosition), "\", "/"))

        'download the file
        WriteDebug("Downloading: " & LocalFile)
        ' Listeners receive the remote link, not the local file path.
        RaiseEvent DownloadStarting(downloadlink)

        ' Only synchronous failures, such as a malformed Uri, reach this Catch; network errors
        ' arrive later in DownloadCompletedCallback.
        Try
            DownloadFileInBackground(downloadlink, LocalFile)
            Return True
        Catch ex As Exception
            RaiseEvent DownloadCompleted(False)
            Return False
        End Try

    End Function

    Sub New(ByVal _currentProductVersionString As String)
        currentProductVersionString = _currentProductVersionString
    End Sub

    Private Sub DownloadFileInBackground(address As String, localFilePath As String)

        ' A new WebClient is created for each download, with both handlers attached to it.
        Dim client As New WebClient()

        AddHandler client.DownloadFileCompleted, AddressOf Me.DownloadCompletedCallback

        AddHandler client.DownloadProgressChanged, AddressOf Me.DownloadProgressCallback

        Dim sURI As Uri = New Uri(address)
        ' The DownloadFileAsync() method downloads the resource without blocking the calling thread.
        client.DownloadFileAsync(sURI, localFilePath)

    End Sub
    ' The DownloadFileCompleted event handler.
    Private Sub DownloadCompletedCallback(sender As Object, e As AsyncCompletedEventArgs)
        ' Fills in any skipped percentages, so a last report of 97 raises 98, 99 and 100; this
        ' also happens when the download failed.
        If lastProgressPercent < 100 Then
            For i = lastProgressPercent + 1 To 100
                RaiseEvent DownloadProgress(i)
            Next
            lastProgressPercent = 0
        End If
        ' Success means no error and no cancellation.
        RaiseEvent DownloadCompleted(e.Error Is Nothing AndAlso Not e.Cancelled)
    End Sub
    ' The DownloadProgressChanged event handler.
    Private Sub DownloadProgressCallback(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

        ' Repeated reports of the same percentage are suppressed.
        If (e.ProgressPercentage <> lastProgressPercent) Then
            RaiseEvent DownloadProgress(e.ProgressPercentage)
            lastProgressPercent = e.ProgressPercentage
        End If

    End Sub
End Class
