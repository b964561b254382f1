Namespace My

	Partial Friend Class MyApplication

		Public Sub New()
			MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
			Me.IsSingleInstance = true
			Me.EnableVisualStyles = true
			Me.SaveMySettingsOnExit = false
			Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterAllFormsClose
		End Sub

		Protected Overrides Sub OnCreateMainForm()
			Me.MainForm = Global.AudioGuru.frmMain
		End Sub
	End Class
End Namespace
