' Code-behind for the install and uninstall window. It captures its view model when the
' DataContext changes and routes each button and the drag gesture to it.
Imports System.Windows

Public Class InstallationView

	Private _objInstallationViewModel As InstallationViewModel = Nothing

	Private Sub InstallationView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		If e.NewValue IsNot Nothing Then
			_objInstallationViewModel = DirectCast(e.NewValue, InstallationViewModel)
		End If
	End Sub

	Private Sub InstallButtonButton_Click(sender As Object, e As RoutedEventArgs)
		' Installing goes through a shared method that is given the view model's installer.
		' Uninstall, cancel and close call the instance instead.
		InstallationViewModel.StartInstallation(_objInstallationViewModel.Installer)
	End Sub

	Private Sub DeInstallButton_Click(sender As Object, e As RoutedEventArgs)
		_objInstallationViewModel.StartDeInstallation()
	End Sub

	Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
		KontaktInfoView.ShowKontaktInfo()
	End Sub

	Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
		_objInstallationViewModel.CloseWindow()
	End Sub

	Private Sub InstallationAbbrechen_Click(sender As Object, e As RoutedEventArgs)
		_objInstallationViewModel.InstallationAbbrechen()
	End Sub

	Private Sub MainGrid_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles MainGrid.MouseLeftButtonDown
		' Moving the window is left to the view model rather than calling DragMove here.
		_objInstallationViewModel.DragMoveVM()
	End Sub
End Class
