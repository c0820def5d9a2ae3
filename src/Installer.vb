' Installs and uninstalls a desktop client for the server named in the application settings, under
' the roaming application-data folder. Install runs in the background: it prepares the folders,
' downloads the file list and files from a blob container, writes shortcuts and a client.config,
' and reports each phase through CurrentWindow and Status. CreateDirectories must run first,
' because the later steps read the ApplicationRootDirectory, InstallDirectory and
' MIVETIAToolsDirectory values it sets. Uninstall removes the shortcuts and the client files next
' to the running executable, then moves that executable into the Install folder.
Imports System.IO
Imports System.Threading

Imports IWshRuntimeLibrary
Imports System.Net.Http
Imports System.Xml

Public Class Installer

    Inherits DataObjectBase

#Region "Deklarationen"

    ''' <summary>
    ''' Phases that the window state moves through. Install and Uninstall each set a running state
    ''' first and then one end state.
    ''' </summary>
    Public Enum CurrentWindowEnum As Integer
        Installation
        Deinstallation
        InstallationLaeuft
        DeinstallationLaeuft
        InstallationErfolgreich
        InstallationAbgebrochen
        InstallationNichtErfolgreich
        DeinstallationErfolgreich
        DeinstallationNichtErfolgreich
    End Enum

    Private _objInstallTask As System.Threading.Tasks.Task
    ''' <summary>
    ''' Each Install call replaces this source, so CancelInstall cancels only the most recent run.
    ''' It stays Nothing until the first Install.
    ''' </summary>
    Private _objTokenSource As CancellationTokenSource

    Private _booUnInstall As Boolean = False
    Private _strServerNameUninstall As String = String.Empty

    ''' <summary>
    ''' Read from the application setting each time, so MIVETIA.exe.config can name another server.
    ''' </summary>
    Public Shared ReadOnly Property ServerName As String
        Get
            Return MySettings.Default.ServerName
        End Get
    End Property

    Public Const ShortcutName As String = "worxx"
    Public Const StartMenuFolder As String = "MIVETIA-Software"
    Public Const FileNameWPFApplication As String = "MIVETIA.Worxx.WPFApplication.exe"

#End Region 'Deklarationen

#Region "Konstruktoren"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Puts the object into uninstall mode and sets the starting window state to the uninstall page
    ''' instead of the install page.
    ''' </summary>
    Public Sub New(ServerNameUninstall As String)

        _booUnInstall = True
        _strServerNameUninstall = ServerNameUninstall
        Me.CurrentWindow = CurrentWindowEnum.Deinstallation

    End Sub

    Private Function GetName() As String

        Return ServerName.ToLower.Replace("https://", "").Replace("http://", "").Split("/")(0)

    End Function

#End Region 'Konstruktoren

#Region "Properties"

    ''' <summary>
    ''' Numbered folder under clientbin that CreateDirectories picks for this server. Files are
    ''' saved here and the shortcuts point here.
    ''' </summary>
    Private _ApplicationRootDirectory As String
    Public Property ApplicationRootDirectory As String
        Get
            Return _ApplicationRootDirectory
        End Get
        Set(value As String)
            _ApplicationRootDirectory = value
        End Set
    End Property


    Private _InstallDirectory As String
    ''' <summary>
    ''' Hidden staging folder under the Install path, set by CreateDirectories and emptied again
    ''' once the files are saved or the install is cancelled.
    ''' </summary>
    Private Property InstallDirectory As String
        Get
            Return _InstallDirectory
        End Get
        Set(value As String)
            _InstallDirectory = value
        End Set
    End Property

    Private _MIVETIAToolsDirectory As String
    Public Property MIVETIAToolsDirectory As String
        Get
            Return _MIVETIAToolsDirectory
        End Get
        Set(value As String)
            _MIVETIAToolsDirectory = value
        End Set
    End Property

    Dim _booDesktopShortcut As Boolean = False
    ''' <summary>
    ''' Read by CreateShortcut: only when true does a desktop link get written. The Start menu links
    ''' are written either way.
    ''' </summary>
    Public Property DesktopShortcut As Boolean
        Get
            Return _booDesktopShortcut
        End Get
        Set(value As Boolean)
            Me.SetProperty(_booDesktopShortcut, value)
        End Set
    End Property

    Dim _strStatus As String = String.Empty
    Public Property Status As String
        Get
            Return _strStatus
        End Get
        Set(value As String)
            Me.SetProperty(_strStatus, value)
        End Set
    End Property

    Dim _objCurrentWindow As CurrentWindowEnum = CurrentWindowEnum.Installation
    Public Property CurrentWindow As CurrentWindowEnum
        Get
            Return _objCurrentWindow
        End Get
        Set(value As CurrentWindowEnum)
            Me.SetProperty(_objCurrentWindow, value)
        End Set
    End Property

    Dim _objCurrentException As Exception = Nothing
    Public ReadOnly Property CurrentException As Exception
        Get
            Return _objCurrentException
        End Get
    End Property

    Private _ProgressManager As New ProgressManager
    Public ReadOnly Property ProgressManager As ProgressManager
        Get
            Return _ProgressManager
        End Get
    End Property

#End Region 'Properties

#Region "Methoden (Öffentlich)"

    ''' <summary>
    ''' Returns as soon as the work is queued; callers follow progress through CurrentWindow, Status
    ''' and ProgressManager.
    ''' </summary>
    Public Sub Install()

        _objTokenSource = New CancellationTokenSource
        Dim objCancelToken As CancellationToken = _objTokenSource.Token

        ' Progress is reset before the task starts, so a second install does not begin from the
        ' previous percentage.
        ProgressManager.ProgressPercentageNull()

        System.Threading.Tasks.Task.Factory.StartNew(
            Async Function()

                Me.ProgressManager.CancellationToken = objCancelToken
                Me.Status = String.Empty
                Me.CurrentWindow = Installer.CurrentWindowEnum.InstallationLaeuft

                Try

                    ' The steps depend on this order: the download needs the directories, and the
                    ' shortcuts and config need ApplicationRootDirectory.
                    CreateDirectories()
                    Await DownloadFiles()

                    'Check if the user wanted to cancel.
                    If objCancelToken.IsCancellationRequested Then
                        ' Cancellation is checked only between steps, so a step that has started
                        ' runs to its end before the cancel takes effect.
                        objCancelToken.ThrowIfCancellationRequested()
                    End If

                    CreateShortcut()

                    'Check if the user wanted to cancel.
                    If objCancelToken.IsCancellationRequested Then
                        objCancelToken.ThrowIfCancellationRequested()
                    End If

                    CreateClientConfig()

                Catch ex As Exception When TypeOf ex Is OperationCanceledException OrElse objCancelToken.IsCancellationRequested

                    Me.CurrentWindow = Installer.CurrentWindowEnum.InstallationAbgebrochen
                    Return

                Catch ex As Exception

                    Me.CurrentWindow = Installer.CurrentWindowEnum.InstallationNichtErfolgreich
                    ' Kept so the UI can show the cause after it switches to the failure state.
                    Me._objCurrentException = ex
                    Return

                End Try

                Me.CurrentWindow = Installer.CurrentWindowEnum.InstallationErfolgreich

            End Function, objCancelToken)

    End Sub

#End Region 'Methoden (Öffentlich)

#Region "Methoden (Privat)"

#Region "Generell"

    Private Sub CreateDirectories()

        ' The staging folder is marked hidden only when it is first created; an existing one keeps
        ' its attributes and is emptied instead.
        Dim strInstallDirectory As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "mivetia", ShortcutName, "Install")
        If Not IO.Directory.Exists(strInstallDirectory) Then
            IO.Directory.CreateDirectory(strInstallDirectory).Attributes = FileAttributes.Hidden
        Else
            DeleteFilesFromFolder(strInstallDirectory)
        End If

        Me.InstallDirectory = strInstallDirectory

        Dim strWorxxDirectory As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "mivetia", ShortcutName, "clientbin")
        If Not IO.Directory.Exists(strWorxxDirectory) Then IO.Directory.CreateDirectory(strWorxxDirectory)

        Dim objWorxxDirectory As New IO.DirectoryInfo(strWorxxDirectory)
        Dim intIndex As Integer = 1
        Dim strClientBinDirectory As String
        ' Probes clientbin\1, \2, … and stops at the first folder that is missing or empty, or
        ' whose client.config contains ServerName. For example, if 1 holds another server's config
        ' and 2 does not exist, 2 is chosen. Reinstalling for the same server therefore reuses its
        ' folder.
        Do
            strClientBinDirectory = IO.Path.Combine(strWorxxDirectory, intIndex.ToString)
            If IO.Directory.Exists(strClientBinDirectory) AndAlso IO.Directory.GetFiles(strClientBinDirectory).Count > 0 Then
                Dim strConfigFile As String = IO.Path.Combine(strClientBinDirectory, "client.config")
                ' This is a plain substring test on the whole file text, not a parse of the
                ' ServerName element.
                If IO.File.Exists(strConfigFile) AndAlso IO.File.ReadAllText(strConfigFile).Contains(ServerName) Then
                    Me.ApplicationRootDirectory = strClientBinDirectory
                    Exit Do
                Else
                    intIndex += 1
                End If
            Else
                Me.ApplicationRootDirectory = strClientBinDirectory
                Exit Do
            End If
        Loop

        ' Needed when the chosen numbered folder does not exist yet; for an existing folder the
        ' call does nothing.
        IO.Directory.CreateDirectory(Me.ApplicationRootDirectory)

        Dim strToolsDirectory As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "mivetia", ShortcutName, "Tools")
        If Not IO.Directory.Exists(strToolsDirectory) Then IO.Directory.CreateDirectory(strToolsDirectory)

        Me.MIVETIAToolsDirectory = strToolsDirectory

    End Sub

    ''' <summary>
    ''' Empties the folder but keeps the folder itself, deleting subfolders recursively.
    ''' </summary>
    Private Sub DeleteFilesFromFolder(Directory As String)

        Dim objDirectory As New IO.DirectoryInfo(Directory)
        For Each File As FileInfo In objDirectory.GetFiles
            File.Delete()
        Next
        For Each objSubDirectory As IO.DirectoryInfo In objDirectory.GetDirectories
            objSubDirectory.Delete(True)
        Next

    End Sub

    ''' <summary>
    ''' Writes up to four links: an optional desktop link, a Start menu link to the client, an
    ''' uninstall link in the Tools folder, and a Start menu link to the Tools folder.
    ''' </summary>
    Private Sub CreateShortcut()

        Dim objWshShell As New IWshShell_Class

        If DesktopShortcut Then
            Dim strPathDesktop As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), $"{ShortcutName}.lnk")
            Dim objShortcut As IWshShortcut = DirectCast(objWshShell.CreateShortcut(strPathDesktop), IWshShortcut)
            objShortcut.TargetPath = IO.Path.Combine(Me.ApplicationRootDirectory, FileNameWPFApplication)
            objShortcut.Save()
        End If

        Dim strPathStartMenu As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), StartMenuFolder)
        If Not IO.Directory.Exists(strPathStartMenu) Then IO.Directory.CreateDirectory(strPathStartMenu)

        Dim strPathAllPrograms As String = IO.Path.Combine(strPathStartMenu, $"{ShortcutName}.lnk")

        ' Create the worxx shortcut in All Programs
        Dim objShortcutAllPrograms As IWshShortcut = DirectCast(objWshShell.CreateShortcut(strPathAllPrograms), IWshShortcut)
        objShortcutAllPrograms.TargetPath = IO.Path.Combine(Me.ApplicationRootDirectory, FileNameWPFApplication)

        ' Save the shortcut in All Programs
        objShortcutAllPrograms.Save()

        Dim strPathToolsDeinstallieren As String = IO.Path.Combine(MIVETIAToolsDirectory, $"{ShortcutName} deinstallieren.lnk")
        Dim objShortcutToolsDeinstallieren As IWshShortcut = DirectCast(objWshShell.CreateShortcut(strPathToolsDeinstallieren), IWshShortcut)
        objShortcutToolsDeinstallieren.Arguments = $"-Uninstall -{Me.GetName}"
        ' Points at the copy of the running executable that DownloadFiles places in
        ' ApplicationRootDirectory. With the "-Uninstall" argument, that copy performs the removal
        ' later.
        objShortcutToolsDeinstallieren.TargetPath = IO.Path.Combine(Me.ApplicationRootDirectory, IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location))
        objShortcutToolsDeinstallieren.Save()

        Dim strPathToolsDirectory As String = IO.Path.Combine(strPathStartMenu, "mivetia®tools.lnk")
        Dim objShortcutToolsDirectory As IWshShortcut = DirectCast(objWshShell.CreateShortcut(strPathToolsDirectory), IWshShortcut)
        objShortcutToolsDirectory.TargetPath = MIVETIAToolsDirectory
        objShortcutToolsDirectory.Save()


    End Sub

    ''' <summary>
    ''' Writes &lt;Configuration&gt;&lt;ServerName&gt;…&lt;/ServerName&gt;&lt;/Configuration&gt;.
    ''' CreateDirectories looks for this file on later installs to find the folder belonging to this
    ''' server.
    ''' </summary>
    Private Sub CreateClientConfig()

        Dim objDoc As New XmlDocument

        Dim objXmlRoot As XmlElement = objDoc.CreateElement("Configuration")
        objDoc.AppendChild(objXmlRoot)

        Dim objXmlServerName As XmlElement = objDoc.CreateElement("ServerName")
        objXmlRoot.AppendChild(objXmlServerName)
        objXmlServerName.InnerText = ServerName

        objDoc.Save(IO.Path.Combine(Me.ApplicationRootDirectory, "client.config"))

    End Sub

    ''' <summary>
    ''' Runs synchronously on the caller's thread, unlike Install. Any exception stops the remaining
    ''' steps and leaves the failure state.
    ''' </summary>
    Public Sub Uninstall()

        Me.CurrentWindow = CurrentWindowEnum.DeinstallationLaeuft

        Try

            'WPF-Verknüpfung löschen
            Dim strDesktopShortcut As String = String.Format("{0}.lnk", ShortcutName)
            File.Delete(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), strDesktopShortcut))

            'Startmenu-Verknüpfung löschen
            File.Delete(IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), StartMenuFolder), strDesktopShortcut))

            File.Delete(IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "mivetia", ShortcutName, "Tools"), $"{ShortcutName} deinstallieren.lnk"))

            ' Works on the folder of the running executable, which is the client folder when
            ' started through the uninstall shortcut.
            Dim objApplicationDirectory As New IO.DirectoryInfo(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location))
            Dim strFileName As String = IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)

            For Each objFile As IO.FileInfo In objApplicationDirectory.GetFiles
                ' The running executable is skipped because it is still in use; it is moved away
                ' afterwards instead.
                If objFile.Name.Equals(strFileName) Then
                    Continue For
                End If
                objFile.Delete()
            Next

            Dim strInstallDirectory As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "mivetia", ShortcutName, "Install")

            ' Moving the executable under a fixed temporary name into the Install folder empties
            ' the client folder. The move fails if that folder is missing or the target name
            ' already exists.
            IO.File.Move(IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), strFileName), IO.Path.Combine(strInstallDirectory, "MIVETIA.Worxx.LauncherTemp.exe"))

        Catch ex As Exception

            Me._objCurrentException = ex
            Me.CurrentWindow = CurrentWindowEnum.DeinstallationNichtErfolgreich
            Exit Sub

        End Try

        Me.CurrentWindow = CurrentWindowEnum.DeinstallationErfolgreich

    End Sub

    ''' <summary>
    ''' Returns True only when another process holds the client's named mutex and does not release
    ''' it within two seconds.
    ''' </summary>
    Public Function CheckWorxxRunning() As Boolean

        Dim booCheck As Boolean = False
        ' Requesting initial ownership makes booCheck report whether this call created the mutex.
        ' If it did not, another process holds it, and failing to obtain it within two seconds
        ' counts as running. A mutex obtained here is released again, so worxx can take it.
        Dim objMutexWorxx As New Mutex(True, "MIVETIA.Worxx.WPFApplication", booCheck)

        If Not booCheck Then

            If Not objMutexWorxx.WaitOne(2000) Then
                objMutexWorxx.Dispose()
                Return True
            End If

        End If

        ' Reached only when this call owns the mutex, either from creating it or from a successful
        ' wait, so the release is valid.
        objMutexWorxx.ReleaseMutex()
        objMutexWorxx.Dispose()
        Return False

    End Function

    ''' <summary>
    ''' Empties the staging folder before it signals the token. The running task then sees the
    ''' request at its next check or in its catch filter.
    ''' </summary>
    Public Sub CancelInstall()

        Me.Status = "Installation wird abgebrochen..."
        DeleteFilesFromFolder(Me.InstallDirectory)

        If _objTokenSource IsNot Nothing Then
            _objTokenSource.Cancel()
        End If

    End Sub

#End Region 'Generell

#Region "Downloads"

    Private Async Function DownloadFiles() As System.Threading.Tasks.Task

        Me.ProgressManager.IsBusy = True

        ' Asks the server API for the container addresses. BaseAddress returns the file list, and
        ' FullAddress is a per-file template.
        Dim objBlobContainerSas As ResultBlobContainerSas = Await New ApiClient(ServerName).GetBlobContainerSasUri()
        Dim lngTotalFileSize As Long = 0

        Dim objClientBinFiles As New ClientBinFiles(Me.InstallDirectory)
        Using objHttpClient As New HttpClient
            objHttpClient.Timeout = TimeSpan.FromMinutes(5)
            Dim objRequestMessage = New HttpRequestMessage(HttpMethod.Get, objBlobContainerSas.BaseAddress) With {.Content = Nothing}
            ' The list is text with one CRLF-separated line per file and ";" separated fields:
            ' field 0 is the relative file name and field 2 is its size in bytes.
            Dim arrFileList As Byte() = objHttpClient.SendAsync(objRequestMessage).Result.Content.ReadAsByteArrayAsync().Result
            Dim strAllFiles As String = System.Text.Encoding.UTF8.GetString(arrFileList)

            Dim lstClientBinFiles = New List(Of String)
            Dim arrElements = strAllFiles.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            lstClientBinFiles.AddRange((From z In arrElements Select z.Split(";")(0)))

            ' Every name is checked before anything is downloaded. A single entry such as
            ' "..\x.dll" that resolves outside either folder aborts the whole install with
            ' InvalidDataException.
            For Each strFileName As String In lstClientBinFiles
                If Not IsInsideDirectory(Me.InstallDirectory, strFileName) OrElse Not IsInsideDirectory(Me.ApplicationRootDirectory, strFileName) Then
                    Throw New InvalidDataException($"Ungültiger Dateiname in der Dateiliste: {strFileName}")
                End If
            Next
            ' A size field that is missing or not numeric throws here, and Install reports it as a
            ' failed installation.
            lngTotalFileSize = (From z In arrElements Select CLng(z.Split(";")(2))).Sum

            Me.Status = "Dateien werden heruntergeladen..."

            ' The summed size is the total that the download progress is measured against.
            Me.ProgressManager.InitializeDownload(lngTotalFileSize)

            Dim lockThis = New Object()

            ' Runs up to ten downloads at once over the shared HttpClient. Each worker blocks on
            ' its own request.
            Parallel.ForEach(lstClientBinFiles, New ParallelOptions With {.MaxDegreeOfParallelism = 10},
                Sub(strElement)

                    ' The file name replaces the "[DATEI]" placeholder in the container's full
                    ' address.
                    Dim strMessageRequest As String = objBlobContainerSas.FullAddress.Replace("[DATEI]", strElement)

                    Using objFileRequestMessage As New HttpRequestMessage(HttpMethod.Get, strMessageRequest) With {.Content = Nothing}
                        ' ResponseHeadersRead lets the body be read through ProgressManager
                        ' instead of being buffered here, so progress can be reported as bytes
                        ' arrive.
                        Using objResponseMessage = objHttpClient.SendAsync(objFileRequestMessage, HttpCompletionOption.ResponseHeadersRead).Result
                            Dim arrFileContent As Byte() = Me.ProgressManager.ReadAsByteArrayAsync(objResponseMessage).Result
                            ' The workers share one ClientBinFiles, so the lock makes them add
                            ' files one at a time.
                            SyncLock lockThis
                                objClientBinFiles.AddFile(strElement, arrFileContent)
                            End SyncLock
                        End Using
                    End Using

                End Sub)

        End Using

        Me.Status = "worxx wird installiert..."
        ' Files are written to the client folder only after every download has finished, so a
        ' failed download leaves the earlier client files unchanged.
        objClientBinFiles.SaveFiles(Me.ApplicationRootDirectory)

        Me.Status = "Installations-Dateien werden entfernt..."
        DeleteFilesFromFolder(Me.InstallDirectory)

        ' Places a copy of the running installer beside the client; the uninstall shortcut targets
        ' this copy.
        FileCopy(System.Reflection.Assembly.GetExecutingAssembly().Location, IO.Path.Combine(Me.ApplicationRootDirectory, IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)))

        Me.ProgressManager.IsBusy = False

    End Function

    ''' <summary>
    ''' Resolves the relative path against the base folder and checks that the result still starts
    ''' with that folder. The base is normalised to end in one separator so that "…\Install" does
    ''' not match "…\Install2\x". The comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideDirectory(BaseDirectory As String, RelativePath As String) As Boolean

        Dim strBase As String = IO.Path.GetFullPath(BaseDirectory).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim strFull As String = IO.Path.GetFullPath(IO.Path.Combine(strBase, RelativePath))
        Return strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase)

    End Function

#End Region 'Downloads

#End Region 'Methoden (Privat)

End Class
