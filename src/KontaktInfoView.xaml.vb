' Contact window, opened modally and centred on screen through ShowKontaktInfo. Its links are
' opened by the system's default handlers via Process.Start.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Navigation

Public Class KontaktInfoView

	Sub New()

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

	End Sub

	Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)

		Process.Start(e.Uri.ToString())

	End Sub
	Public Shared Sub ShowKontaktInfo()
		Dim objKontaktInfoView As New KontaktInfoView
		objKontaktInfoView.WindowStartupLocation = WindowStartupLocation.CenterScreen
		' ShowDialog blocks the caller until the contact window closes.
		objKontaktInfoView.ShowDialog()
	End Sub

	Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
		' Opens a new message in the default mail program with the subject already filled in.
		Process.Start("mailto:support@vendor.example?subject=Anfrage worxx")
	End Sub

	Private Sub ContentControl_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		Me.DragMove()
	End Sub
End Class
