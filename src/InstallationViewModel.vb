' Drives the main install and uninstall screen: which panel shows, whether controls are enabled,
' and the start, uninstall and cancel actions. Every property is computed from
' Installer.CurrentWindow and re-announced when the Installer reports that property changed. Both
' starts first call CheckWorxxRunning and, when it returns True, show a blocking dialog instead of
' proceeding.
Imports System.Windows

Public Class InstallationViewModel
    Inherits InstallationBaseViewModel

    Sub New(Installer As Installer)
        MyBase.New(Installer)
        AddHandler Me.Installer.PropertyChanged, AddressOf Installer_PropertyChanged
    End Sub

    Private Sub Installer_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName.Equals("CurrentWindow") Then
            OnPropertyChanged(NameOf(Text))
            OnPropertyChanged(NameOf(InstallationVisibility))
            OnPropertyChanged(NameOf(DeInstallationVisibility))
            OnPropertyChanged(NameOf(InstallationAbbrechenVisibility))
            OnPropertyChanged(NameOf(ControlsEnabled))
            OnPropertyChanged(NameOf(StatusAnzeigen))
            OnPropertyChanged(NameOf(TextInstallationAnzeigen))
        End If
    End Sub

    Public ReadOnly Property InstallationVisibility As Visibility
        Get
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.Installation, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property

    Public ReadOnly Property DeInstallationVisibility As Visibility
        Get
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.Deinstallation, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            ' Only the Deinstallation state gives that title; every other state, including
            ' results, says "Installation".
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.Deinstallation, "Deinstallation", "Installation")
        End Get
    End Property

    Public ReadOnly Property StatusAnzeigen As Visibility
        Get
            ' Shown while either operation runs, whereas the install text and cancel button below
            ' appear only for a running install.
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationLaeuft Or Installer.CurrentWindow = Installer.CurrentWindowEnum.DeinstallationLaeuft, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property
    Public ReadOnly Property TextInstallationAnzeigen As Visibility
        Get
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationLaeuft, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property
    Public ReadOnly Property InstallationAbbrechenVisibility As Visibility
        Get
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationLaeuft, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property

    Public ReadOnly Property ControlsEnabled As Boolean
        Get
            ' Relies on the enum's numeric order: states valued up to Deinstallation enable the
            ' controls, and any state with a higher value disables them.
            Return Installer.CurrentWindow <= Installer.CurrentWindowEnum.Deinstallation
        End Get
    End Property

    ''' <summary>
    ''' Shared so that InstallationStatusViewModel can restart an installation with its own
    ''' Installer.
    ''' </summary>
    Public Shared Sub StartInstallation(Installer As Installer)
        If Not Installer.CheckWorxxRunning Then
            Installer.Install()
        Else
            ' True is passed on the install path and False on the uninstall path; ShowDialog
            ' blocks until the dialog closes.
            Dim win As New DeinstallationNichtMoeglichView(True) With {.WindowStartupLocation = WindowStartupLocation.CenterScreen}
            win.ShowDialog()
        End If
    End Sub

    Public Sub StartDeInstallation()
        If Not Installer.CheckWorxxRunning Then
            Installer.Uninstall()
        Else
            Dim win As New DeinstallationNichtMoeglichView(False) With {.WindowStartupLocation = WindowStartupLocation.CenterScreen}
            win.ShowDialog()
        End If

    End Sub

    Public Sub InstallationAbbrechen()
        Installer.CancelInstall()
    End Sub

End Class
