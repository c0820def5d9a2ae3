Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' Installer against the stub app server, in one class so that the tests, which set the process's
''' folders and current directory, run one after another.
''' </summary>
Public Class InstallerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random root; "store" is the folder the stub server serves,
    ''' and "desktop" and "config" stand in for the user's folders.
    ''' </summary>
    Private ReadOnly _strRoot As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _strFiles As String = Path.Combine(_strRoot, "store")
    Private ReadOnly _strDesktop As String = Path.Combine(_strRoot, "desktop")
    ''' <summary>
    ''' Folder under the config home where the tests expect the installer to keep its Install and
    ''' Tools folders and its numbered clientbin slots.
    ''' </summary>
    Private ReadOnly _strWorxx As String = Path.Combine(_strRoot, "config", "mivetia", "worxx")
    Private ReadOnly _strServerName As String
    ''' <summary>
    ''' Stays Nothing in tests that never start a server, which is why Dispose uses ?.
    ''' </summary>
    Private _objServer As AppServer.Server

    Sub New()
        ' The store holds one top-level file and one in a subfolder, so both the listing and the
        ' downloads have to handle relative paths with "/".
        Directory.CreateDirectory(Path.Combine(_strFiles, "de"))
        Directory.CreateDirectory(_strDesktop)
        ' New Byte(5000) holds 5001 bytes, the length checked after installation.
        File.WriteAllBytes(Path.Combine(_strFiles, "a.exe"), New Byte(5000) {})
        File.WriteAllText(Path.Combine(_strFiles, "de", "b.dll"), "B")
        ' The tests expect the installer to take its config and desktop folders from these
        ' variables and to place the other shortcut folder under the current directory, so all
        ' output lands inside the root.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_strRoot, "config"))
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", _strDesktop)
        Environment.CurrentDirectory = _strRoot

        ' Binding to port 0 lets the system pick a free port; the listener is stopped right away,
        ' and only the number is kept for the stub server.
        Dim objPort As New TcpListener(IPAddress.Loopback, 0)
        objPort.Start()
        _strServerName = $"http://127.0.0.1:{CType(objPort.LocalEndpoint, IPEndPoint).Port}"
        objPort.Stop()
        ' The installer is expected to use this setting as its server; the first test finds the
        ' same address again in client.config.
        MySettings.Default("ServerName") = _strServerName
    End Sub

    Private Sub StartServer(Optional Server As AppServer.Server = Nothing)
        ' Uses either the server that was passed in (a subclass with a changed listing) or a plain
        ' stub that serves the store, on the port chosen in the constructor.
        _objServer = If(Server, New AppServer.Server(_strFiles, New Uri(_strServerName).Port))
        _objServer.Start()
    End Sub

    ''' <summary>
    ''' Install returns at once; this waits until the run reports its outcome.
    ''' </summary>
    Private Shared Sub Install(Installer As Installer)
        Using objEnded As New ManualResetEventSlim
            Dim objHandler As ComponentModel.PropertyChangedEventHandler =
                Sub(sender, e)
                    ' The comparison uses >= so that the failure and cancel windows the other
                    ' tests wait for also end the wait; this relies on those values following
                    ' InstallationErfolgreich in the enum.
                    If e.PropertyName = NameOf(Installer.CurrentWindow) AndAlso Installer.CurrentWindow >= Installer.CurrentWindowEnum.InstallationErfolgreich Then objEnded.Set()
                End Sub
            ' The handler is attached before Install() so that a run which ends quickly can't be
            ' missed.
            AddHandler Installer.PropertyChanged, objHandler
            Installer.Install()
            ' The 60-second limit makes a hung run fail the assertion instead of blocking the test
            ' run.
            Assert.True(objEnded.Wait(60000), "installation did not end")
            ' Removed before the Using block disposes objEnded, so a later run on the same
            ' Installer never calls Set on a disposed event.
            RemoveHandler Installer.PropertyChanged, objHandler
        End Using
    End Sub

    ''' <summary>
    ''' Slots are numbered folders under clientbin; on a clean root the tests expect the first run
    ''' to take slot 1.
    ''' </summary>
    Private Function Slot(Index As Integer) As String
        Return Path.Combine(_strWorxx, "clientbin", Index.ToString)
    End Function

    <Fact>
    Public Sub InstallDownloadsFilesAndWritesShortcutsAndConfig()
        StartServer()
        Dim objInstaller As New Installer With {.DesktopShortcut = True}
        Dim intMaxProgress = 0
        ' Keeps only the highest percentage seen, because the test checks that progress peaked at
        ' 100.
        AddHandler objInstaller.ProgressManager.ProgressChanged, Sub() intMaxProgress = Math.Max(intMaxProgress, objInstaller.ProgressManager.ProgressPercentage)

        Install(objInstaller)

        Assert.Null(objInstaller.CurrentException)
        Assert.Equal(Installer.CurrentWindowEnum.InstallationErfolgreich, objInstaller.CurrentWindow)
        Assert.Equal(100, intMaxProgress)
        Assert.Equal(Slot(1), objInstaller.ApplicationRootDirectory)
        Assert.Equal(5001, New FileInfo(Path.Combine(Slot(1), "a.exe")).Length)
        Assert.Equal("B", File.ReadAllText(Path.Combine(Slot(1), "de", "b.dll")))
        ' The installer's own assembly is expected to be copied into the slot next to the
        ' downloaded files.
        Assert.True(File.Exists(Path.Combine(Slot(1), Path.GetFileName(GetType(Installer).Assembly.Location))))
        Assert.Contains($"<ServerName>{_strServerName}</ServerName>", File.ReadAllText(Path.Combine(Slot(1), "client.config")))

        Assert.Contains(Path.Combine(Slot(1), Installer.FileNameWPFApplication), File.ReadAllText(Path.Combine(_strDesktop, "worxx.lnk")))
        Assert.Contains(Installer.FileNameWPFApplication, File.ReadAllText(Path.Combine(_strRoot, "MIVETIA-Software", "worxx.lnk")))
        ' The uninstall shortcut's arguments must carry -Uninstall followed by the server's
        ' host:port authority.
        Assert.Contains($"-Uninstall -{New Uri(_strServerName).Authority}", File.ReadAllText(Path.Combine(_strWorxx, "Tools", "worxx deinstallieren.lnk")))
        Assert.Contains(Path.Combine(_strWorxx, "Tools"), File.ReadAllText(Path.Combine(_strRoot, "MIVETIA-Software", "mivetia®tools.lnk")))
    End Sub

    Private Class ServerListingOutside
        Inherits AppServer.Server
        Sub New(Folder As String, Port As Integer)
            MyBase.New(Folder, Port)
        End Sub
        Protected Overrides Function FileList() As String
            ' Appends a listing line whose path "../x" leads out of the store, with "-" as its
            ' write time, so the installer is handed a name that it must refuse.
            Return MyBase.FileList() & vbCrLf & "../x;-;1"
        End Function
    End Class

    <Fact>
    Public Sub NameLeadingOutOfTheFolderFailsBeforeAnyFileIsWritten()
        StartServer(New ServerListingOutside(_strFiles, New Uri(_strServerName).Port))
        Dim objInstaller As New Installer

        Install(objInstaller)

        Assert.Equal(Installer.CurrentWindowEnum.InstallationNichtErfolgreich, objInstaller.CurrentWindow)
        ' Install announces the outcome before it stores the exception.
        SpinWait.SpinUntil(Function() objInstaller.CurrentException IsNot Nothing, 5000)
        Assert.IsType(Of InvalidDataException)(objInstaller.CurrentException)
        ' Nothing at all may be written under config, not even a slot folder's files, when the bad
        ' name is found.
        Assert.Empty(Directory.GetFiles(Path.Combine(_strRoot, "config"), "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub AnotherServersSlotIsSkippedAndOwnSlotReused()
        StartServer()
        Directory.CreateDirectory(Slot(1))
        ' Slot 1's client.config names a different server, so the installer has to pass over it.
        File.WriteAllText(Path.Combine(Slot(1), "client.config"), "<Configuration><ServerName>https://other.example</ServerName></Configuration>")
        Dim objInstaller As New Installer

        ' Across two runs on the same Installer, the second run must recognise slot 2 as its own
        ' and reuse it rather than take slot 3.
        For intRun = 1 To 2
            Install(objInstaller)
            Assert.Equal(Installer.CurrentWindowEnum.InstallationErfolgreich, objInstaller.CurrentWindow)
            Assert.Equal(Slot(2), objInstaller.ApplicationRootDirectory)
        Next
        Assert.False(Directory.Exists(Slot(3)))
    End Sub

    <Fact>
    Public Sub CancelDuringDownloadEndsCancelledAndRestartInstalls()
        StartServer()
        Dim objInstaller As New Installer
        ' The flag lets the first run cancel as soon as Status shows the download message, and
        ' lets the second run go through.
        Dim booCancel = True
        AddHandler objInstaller.PropertyChanged,
            Sub(sender, e)
                If booCancel AndAlso e.PropertyName = NameOf(Installer.Status) AndAlso objInstaller.Status = "Dateien werden heruntergeladen..." Then objInstaller.CancelInstall()
            End Sub

        Install(objInstaller)

        Assert.Equal(Installer.CurrentWindowEnum.InstallationAbgebrochen, objInstaller.CurrentWindow)
        ' The cancelled run must not have left the downloaded file in slot 1.
        Assert.False(File.Exists(Path.Combine(Slot(1), "a.exe")))

        booCancel = False
        ' The same Installer is reused, so a cancelled run must leave it able to install again.
        Install(objInstaller)
        Assert.Equal(Installer.CurrentWindowEnum.InstallationErfolgreich, objInstaller.CurrentWindow)
    End Sub

    <Fact>
    Public Sub CheckWorxxRunningSeesTheMutexOfAnotherThread()
        ' One event signals that the mutex is held, and the other keeps the thread waiting until
        ' the first check is done; the release has to happen on the thread that owns the mutex.
        Dim objHeld As New ManualResetEventSlim, objRelease As New ManualResetEventSlim
        Dim objHolder As New Thread(
            Sub()
                Using objMutex As New Mutex(True, "MIVETIA.Worxx.WPFApplication")
                    objHeld.Set()
                    objRelease.Wait()
                    objMutex.ReleaseMutex()
                End Using
            End Sub)
        objHolder.Start()
        objHeld.Wait()

        ' While the other thread holds the named mutex the check must report true, and once that
        ' thread has released it and ended the check must report false.
        Assert.True(New Installer().CheckWorxxRunning())
        objRelease.Set()
        objHolder.Join()
        Assert.False(New Installer().CheckWorxxRunning())
    End Sub

    ''' <summary>
    ''' Runs Uninstall in an AppDomain whose MIVETIA is the copy in the slot, since Uninstall empties
    ''' the folder that MIVETIA was loaded from.
    ''' </summary>
    Public Class UninstallRunner
        Inherits MarshalByRefObject

        Public Function Run(ApplicationRootDirectory As String) As String
            Dim strLocation = GetType(Installer).Assembly.Location
            ' When the assembly comes from anywhere but the slot, the returned text names its
            ' location, so the final equality assertion fails and shows where it came from.
            If Path.GetDirectoryName(strLocation) <> ApplicationRootDirectory Then Return $"MIVETIA loaded from {strLocation}"
            Dim objInstaller As New Installer("host")
            objInstaller.Uninstall()
            ' Window name and exception message joined by a space; on success the message is
            ' Nothing, which is why the expected text ends in a bare space.
            Return $"{objInstaller.CurrentWindow} {objInstaller.CurrentException?.Message}"
        End Function
    End Class

    <Fact>
    Public Sub UninstallRemovesShortcutsAndFilesAndMovesTheLauncher()
        Directory.CreateDirectory(Slot(1))
        ' The slot gets the installer assembly, the test assembly (so that UninstallRunner can
        ' load in the new domain) and one data file.
        For Each strFile In {GetType(Installer).Assembly.Location, GetType(UninstallRunner).Assembly.Location, Path.Combine(_strFiles, "a.exe")}
            File.Copy(strFile, Path.Combine(Slot(1), Path.GetFileName(strFile)))
        Next
        Directory.CreateDirectory(Path.Combine(_strWorxx, "Install"))
        Directory.CreateDirectory(Path.Combine(_strWorxx, "Tools"))
        Directory.CreateDirectory(Path.Combine(_strRoot, "MIVETIA-Software"))
        ' The shortcuts are empty files, because only their removal is checked.
        Dim arrShortcuts = {Path.Combine(_strDesktop, "worxx.lnk"), Path.Combine(_strRoot, "MIVETIA-Software", "worxx.lnk"), Path.Combine(_strWorxx, "Tools", "worxx deinstallieren.lnk")}
        For Each strShortcut In arrShortcuts
            File.WriteAllText(strShortcut, "")
        Next

        ' ApplicationBase = Slot(1) makes the new domain load assemblies from the slot copies,
        ' which Run then checks.
        Dim objDomain = AppDomain.CreateDomain("Uninstall", Nothing, New AppDomainSetup With {.ApplicationBase = Slot(1)})
        Dim strResult As String
        Try
            ' UninstallRunner is a MarshalByRefObject, so this returns a proxy and Run executes
            ' inside the new domain.
            Dim objRunner = CType(objDomain.CreateInstanceAndUnwrap(GetType(UninstallRunner).Assembly.FullName, GetType(UninstallRunner).FullName), UninstallRunner)
            strResult = objRunner.Run(Slot(1))
        Finally
            ' The unload is in Finally so that the domain is always unloaded, even when Run
            ' throws.
            AppDomain.Unload(objDomain)
        End Try

        Assert.Equal("DeinstallationErfolgreich ", strResult)
        Assert.Empty(Directory.GetFiles(Slot(1)))
        Assert.True(File.Exists(Path.Combine(_strWorxx, "Install", "MIVETIA.Worxx.LauncherTemp.exe")))
        Assert.All(arrShortcuts, Sub(strShortcut) Assert.False(File.Exists(strShortcut)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _objServer?.Dispose()
        ' The current directory is moved out of the root first, because the constructor pointed it
        ' into the tree that is about to be deleted.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(_strRoot, True)
    End Sub

End Class
