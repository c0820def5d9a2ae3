' Shows a window asking the user to close the application before install or uninstall can
' continue. The constructor flag decides which wording both text properties return.
Imports System.Windows

Public Class DeinstallationNichtMoeglichView


	Private _booInstallation As Boolean = False
	Sub New(Installation As Boolean)
		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
		_booInstallation = Installation
		' The window binds to itself so the XAML can read both text properties. The flag is stored
		' first, so the first read already gets the right wording.
		Me.DataContext = Me
	End Sub

	Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
		KontaktInfoView.ShowKontaktInfo()
	End Sub

	Public ReadOnly Property InstallationsText As String
		Get
			If _booInstallation Then
				Return "Installation"
			Else
				Return "Deinstallation"
			End If

		End Get
	End Property

	Public ReadOnly Property InstallationsDetailsText As String
		Get
			If _booInstallation Then
				Return "Bitte schließen Sie worxx, um mit der Installation fortfahren zu können."
			Else
				Return "Bitte schließen Sie worxx, um mit der Deinstallation fortfahren zu können."
			End If
		End Get
	End Property

	''' <summary>
	''' Lets the user move the window by dragging the border element.
	''' </summary>
	Private Sub Border_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		Me.DragMove()
	End Sub
End Class
