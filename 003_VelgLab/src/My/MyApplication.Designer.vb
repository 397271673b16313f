Option Strict On
Option Explicit On


Namespace My
    
    Partial Friend Class MyApplication
        
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        ' The default instance, so that the module code's frmVelgLab.DefInstance is the form shown.
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.VelgLab.frmVelgLab.DefInstance
        End Sub
    End Class
End Namespace
