' Shows the installer UI by swapping between two view models according to the installer's current
' step, with the window serving as its own binding source. The constructor creates one installer,
' in uninstall mode when the command line requests it, and passes it to both view models. It also
' listens for the installer's changes and for the close and drag requests the view models raise.
' When the installer's CurrentWindow changes, SetCurrentWindow reselects the active view model and
' raises notifications so the bindings refresh. Both view models must exist before
' SetCurrentWindow first runs, since it assigns them.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows

Partial Public Class MainWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The single installer shared by both view models; its PropertyChanged event drives every view
    ''' switch.
    ''' </summary>
    Private _objInstaller As Installer
    Private _objInstallationViewModel As InstallationViewModel = Nothing
    Private _objInstallationStatusViewModel As InstallationStatusViewModel = Nothing


    Public Sub New()

        Dim strCmdLine As String() = Environment.GetCommandLineArgs()
        ' Element 0 is the executable path, so "-Uninstall" must be the first real argument,
        ' matched case-sensitively. The next argument loses its leading dashes, so "-Uninstall
        ' -ABC" passes "ABC"; without one the host is empty.
        If strCmdLine.Count > 1 AndAlso strCmdLine(1).Equals("-Uninstall") Then
            _objInstaller = New Installer(If(strCmdLine.Count > 2, strCmdLine(2).TrimStart("-"c), String.Empty))
        Else
            _objInstaller = New Installer()
        End If
        ' Each later CurrentWindow change reaches SetCurrentWindow through this handler.
        AddHandler _objInstaller.PropertyChanged, AddressOf OnInstallerChanged


        ' InitializeComponent() fügt alle Controls für das aktuelle Fenster ein.
        InitializeComponent()
        ' XAML bindings resolve against this window's own properties, so PropertyChanged raised on
        ' Me refreshes them.
        Me.DataContext = Me

        _objInstallationViewModel = New InstallationViewModel(_objInstaller)
        _objInstallationStatusViewModel = New InstallationStatusViewModel(_objInstaller)
        AddHandler _objInstallationViewModel.CloseEvent, AddressOf OnCloseEvent
        AddHandler _objInstallationStatusViewModel.CloseEvent, AddressOf OnCloseEvent
        AddHandler _objInstallationViewModel.DragMoveVMEvent, AddressOf OnDragMoveVMEvent
        AddHandler _objInstallationStatusViewModel.DragMoveVMEvent, AddressOf OnDragMoveVMEvent
        ' Picks the initial view; without this, ActiveViewModel stays Nothing until the installer
        ' first changes its step.
        SetCurrentWindow()
    End Sub

    Private Sub SetCurrentWindow()
        ' These two notifications are raised on every switch, even though the two view model
        ' instances never change after construction.
        OnPropertyChanged("InstallationViewModel")
        OnPropertyChanged("InstallationStatusViewModel")
        ' Steps Installation to DeinstallationLaeuft show the installation view and the outcomes
        ' the status view. Any other value leaves the previous view model in place.
        Select Case _objInstaller.CurrentWindow
            Case Installer.CurrentWindowEnum.Installation To Installer.CurrentWindowEnum.DeinstallationLaeuft
                ActiveViewModel = _objInstallationViewModel
            Case Installer.CurrentWindowEnum.InstallationErfolgreich To Installer.CurrentWindowEnum.DeinstallationNichtErfolgreich
                ActiveViewModel = _objInstallationStatusViewModel
        End Select
        ' The ActiveViewModel setter raises no notification, so this explicit call is what makes
        ' the bound view change.
        OnPropertyChanged("ActiveViewModel")

    End Sub

    Private _ActiveViewModel As ViewModelBase
    ''' <summary>
    ''' Plain property without change notification; any code that sets it outside SetCurrentWindow
    ''' must raise PropertyChanged itself.
    ''' </summary>
    Public Property ActiveViewModel As ViewModelBase
        Get
            Return _ActiveViewModel
        End Get
        Set(value As ViewModelBase)
            _ActiveViewModel = value
        End Set
    End Property


    Public ReadOnly Property InstallationViewModel As InstallationViewModel
        Get
            Return _objInstallationViewModel
        End Get
    End Property

    Public ReadOnly Property InstallationStatusViewModel As InstallationStatusViewModel
        Get
            Return _objInstallationStatusViewModel
        End Get
    End Property

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional PropertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
    ''' <summary>
    ''' Compares using T's default equality comparer; on a difference it stores the new value
    ''' through ByRef, raises PropertyChanged with the caller's member name and returns True.
    ''' </summary>
    Protected Overridable Function SetProperty(Of T)(ByRef Item As T, Value As T, <CallerMemberName> Optional PropertyName As String = Nothing) As Boolean

        If EqualityComparer(Of T).Default.Equals(Item, Value) Then
            Return False
        Else
            Item = Value
            OnPropertyChanged(PropertyName)
            Return True
        End If
    End Function


    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub OnInstallerChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only CurrentWindow changes switch the view; changes to other installer properties are
        ' ignored here.
        If e.PropertyName.Equals("CurrentWindow") Then
            SetCurrentWindow()
        End If
    End Sub
    ''' <summary>
    ''' Both view models share this handler, so a close request from either one closes the window.
    ''' </summary>
    Private Sub OnCloseEvent(sender As Object, e As EventArgs)
        Me.Close()
    End Sub


    Private Sub OnDragMoveVMEvent(sender As Object, e As EventArgs)
        ' WPF's DragMove requires the left mouse button to be pressed, so this event should only
        ' be raised from a mouse-down.
        Me.DragMove()
    End Sub

End Class
