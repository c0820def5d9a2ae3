' Code-behind for the window that shows the install result. It takes its view model from
' DataContextChanged and forwards each button to it: opening error details, launching the
' installed program, rerunning the install or closing.
Imports System.Windows

Public Class InstallationStatusView

	''' <summary>
	''' Stays Nothing until a DataContext arrives, so every handler below depends on that having
	''' happened.
	''' </summary>
	Private _objInstallationStatusViewModel As InstallationStatusViewModel

	Private Sub DetailsButton_Click(sender As Object, e As RoutedEventArgs)
		Dim objDetailsView As New DetailsView(_objInstallationStatusViewModel.Installer.CurrentException)
		objDetailsView.WindowStartupLocation = WindowStartupLocation.CenterScreen
		objDetailsView.ShowDialog()
	End Sub

	Private Sub WorxxStartenButton_Click(sender As Object, e As RoutedEventArgs)
		' Starts the program from the installer's application root folder, then closes this
		' window.
		Process.Start(IO.Path.Combine(_objInstallationStatusViewModel.Installer.ApplicationRootDirectory, Installer.FileNameWPFApplication))
		_objInstallationStatusViewModel.CloseWindow()
	End Sub

	Private Sub InstallationNeuStartenButton_Click(sender As Object, e As RoutedEventArgs)
		_objInstallationStatusViewModel.Install()
	End Sub

	Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
		KontaktInfoView.ShowKontaktInfo()
	End Sub

	Private Sub InstallationStatusView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		If e.NewValue IsNot Nothing Then
			' A null new value keeps the previous view model. A DataContext of any other type
			' throws InvalidCastException here.
			_objInstallationStatusViewModel = DirectCast(e.NewValue, InstallationStatusViewModel)
		End If
	End Sub


	Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
		_objInstallationStatusViewModel.CloseWindow()
	End Sub

	Private Sub Border_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		_objInstallationStatusViewModel.DragMoveVM()
	End Sub
End Class
