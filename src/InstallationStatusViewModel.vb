' Supplies the result screen after an install or uninstall: the heading, a status sentence, and
' which buttons are visible. All of these are computed from Installer.CurrentWindow and nothing is
' cached. When the Installer reports a CurrentWindow change, PropertyChanged is raised for each
' derived property so bindings re-read them. Install restarts through the shared
' InstallationViewModel.StartInstallation.
Imports System.Windows

Public Class InstallationStatusViewModel
    Inherits InstallationBaseViewModel

    Sub New(Installer As Installer)
        MyBase.New(Installer)
        AddHandler Me.Installer.PropertyChanged, AddressOf Installer_PropertyChanged
    End Sub

    Private Sub Installer_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' Only CurrentWindow changes matter; other Installer property notifications are ignored.
        If e.PropertyName.Equals("CurrentWindow") Then
            OnPropertyChanged(NameOf(Text))
            OnPropertyChanged(NameOf(Status))
            OnPropertyChanged(NameOf(DetailsButtonVisibility))
            OnPropertyChanged(NameOf(InstallationErneutStartenVisibility))
            OnPropertyChanged(NameOf(WorxxStartenButtonVisibility))
        End If
    End Sub

    Public Sub Install()
        InstallationViewModel.StartInstallation(Installer)
    End Sub

    Public ReadOnly Property Text As String
        Get
            ' The three installation outcomes give "Installation"; every other state, including
            ' both uninstall outcomes, gives "Deinstallation".
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationNichtErfolgreich Or Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationErfolgreich Or Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationAbgebrochen, "Installation", "Deinstallation")
        End Get
    End Property

    Public ReadOnly Property Status As String
        Get
            Select Case Installer.CurrentWindow
                Case Installer.CurrentWindowEnum.InstallationAbgebrochen
                    Return "Die Installation von worxx wurde abgebrochen"
                Case Installer.CurrentWindowEnum.InstallationErfolgreich
                    Return "worxx wurde erfolgreich installiert."
                Case Installer.CurrentWindowEnum.InstallationNichtErfolgreich
                    Return "Die Installation war nicht erfolgreich."
                Case Installer.CurrentWindowEnum.DeinstallationErfolgreich
                    Return "worxx wurde erfolgreich deinstalliert."
                Case Installer.CurrentWindowEnum.DeinstallationNichtErfolgreich
                    Return "Die Deinstallation war nicht erfolgreich."
            End Select
            ' Any state without an outcome sentence, such as InstallationLaeuft, yields an empty
            ' status.
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property DetailsButtonVisibility As Visibility
        Get
            ' Details appear only for the two failure states, install or uninstall.
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.DeinstallationNichtErfolgreich Or Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationNichtErfolgreich, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property
    Public ReadOnly Property InstallationErneutStartenVisibility As Visibility
        Get
            ' Retrying is offered for cancelled or failed installs only, never after an uninstall.
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationAbgebrochen Or Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationNichtErfolgreich, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property
    Public ReadOnly Property WorxxStartenButtonVisibility As Visibility
        Get
            ' Starting worxx is offered only after a successful installation.
            Return If(Installer.CurrentWindow = Installer.CurrentWindowEnum.InstallationErfolgreich, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property
End Class
