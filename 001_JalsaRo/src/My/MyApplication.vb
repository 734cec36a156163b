' Configures the application host and gates startup on settings initialisation: when
' mApplicationSettings.Initialise fails, startup is cancelled and the main form is never created.
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
	Partial Friend Class MyApplication

		Public Sub New()
			MyBase.New(AuthenticationMode.Windows)
			Me.IsSingleInstance = False
			Me.EnableVisualStyles = True
			Me.SaveMySettingsOnExit = True
			' The process ends when fMain closes, even if other forms remain open.
			Me.ShutdownStyle = ShutdownMode.AfterMainFormCloses
		End Sub

		Protected Overrides Sub OnCreateMainForm()
			Me.MainForm = My.Forms.fMain
		End Sub

		Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
			WriteDebugInfo("".PadRight(75, "*"c))
		End Sub

		Private Sub MyApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
			WriteDebugInfo("".PadRight(75, "*"c))
			WriteDebugInfo(String.Format("{0} - v{1}", My.Application.Info.Title, My.Application.Info.Version.ToString))
			WriteDebugInfo("".PadRight(75, "*"c))
			' Cancelling here stops the application before OnCreateMainForm runs.
			If My.ApplicationSettings.mApplicationSettings.Initialise() <> FunctionResult.Success Then
				e.Cancel = True
			End If
		End Sub

	End Class
End Namespace
