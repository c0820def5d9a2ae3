''' <summary>
''' Adds a CloseEvent that CloseWindow raises for its listeners.
''' </summary>
Public MustInherit Class ViewModelBase
    Inherits DataObjectBase

    Public Event CloseEvent As EventHandler

    Public Sub CloseWindow()
        RaiseEvent CloseEvent(Me, EventArgs.Empty)
    End Sub

End Class
