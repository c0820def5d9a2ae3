Imports System.Windows

Class Application

	' Auf Anwendungsebene verfügbare Ereignisse, um z. B. Code beim Start oder Beenden der Anwendung auszuführen.
	' Startereignis:  Tritt auf, sobald die Anwendung gestartet wird, bevor das Startobjekt erstellt wird.
	' Exitereignis:  Tritt auf, wenn die Anwendung geschlossen wird.
	' DispatcherUnhandledException:  Tritt auf, wenn eine nicht behandelte Ausnahme ausgelöst wird.
	' SessionEnding:  Tritt auf, wenn die sitzung endet, z. B. wenn der Benutzer neu startet oder sich abmeldet.
	' Activated: Tritt auf, wenn die Anwendung aktiviert wird.
	' Deactivated: Tritt auf, wenn die Anwendung deaktiviert wird.

	Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
		' Startup runs before MainWindow from StartupUri is created, so ApiClient holds the UI
		' dispatcher before any window exists.
		ApiClient.CurrentDispatcher = Application.Current.Dispatcher
	End Sub

	''' <summary>
	''' Builds a new AssemblyInfo from the executing assembly on every call. DebuggerHidden keeps
	''' the debugger out of this getter.
	''' </summary>
	Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
		<DebuggerHidden>
		Get
			Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
		End Get
	End Property
End Class
