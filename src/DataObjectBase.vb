' Base for objects that tell bindings about property changes. Setters call SetProperty, which
' raises PropertyChanged only when the new value differs.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public MustInherit Class DataObjectBase
    Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional ByVal PropertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Protected Overridable Function SetProperty(Of T)(ByRef Item As T, Value As T, <CallerMemberName> Optional ByVal PropertyName As String = Nothing) As Boolean

        ' Assigning an equal value returns False and raises nothing.
        If EqualityComparer(Of T).Default.Equals(Item, Value) Then Return False

        ' The field is written before the event so handlers read the new value.
        Item = Value

        Me.OnPropertyChanged(PropertyName)

        Return True

    End Function

#End Region

End Class
