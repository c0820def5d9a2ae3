''' <summary>
''' Base for the installer view models. It keeps the Installer passed at construction, read-only
''' afterwards, and raises DragMoveVMEvent so a view can drag its window.
''' </summary>
Public MustInherit Class InstallationBaseViewModel
    Inherits ViewModelBase

    Sub New(Installer As Installer)
        _Installer = Installer
    End Sub

    Public Sub DragMoveVM()
        RaiseEvent DragMoveVMEvent(Me, EventArgs.Empty)
    End Sub

    Private _Installer As Installer = Nothing
    Public ReadOnly Property Installer As Installer
        Get
            Return _Installer
        End Get
    End Property

    Public Event DragMoveVMEvent As EventHandler(Of EventArgs)
End Class
