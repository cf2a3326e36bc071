Namespace My

    ''' <summary>
    ''' The program's start: the main window is FormBootLoader's default instance, the one that
    ''' CAN_Functions and CAN_OPEN_Functions reach through FormBootLoader.setTimeOut and
    ''' FormBootLoader.tmrSearch.
    ''' </summary>
    Partial Friend Class MyApplication

        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.BootloaderDC_190iD.FormBootLoader
        End Sub

    End Class

End Namespace
