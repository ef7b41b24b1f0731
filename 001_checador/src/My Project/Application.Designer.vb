Namespace My
    ' Arranque de la aplicacion: la ventana de acceso (PLoginForm1) es la principal; al entrar
    ' muestra MDIParent1 y se oculta, y al cerrar MDIParent1 termina el programa.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.checador.PLoginForm1
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As Global.Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Global.checador.modConexionesGuardadas.TomarCarpetaDelEntorno()
        End Sub
    End Class
End Namespace
