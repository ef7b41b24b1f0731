Namespace My
    ' Arranque: la ventana MDI principal de este programa, que abre la lista de quejas.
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
            Me.MainForm = Global.SistemaAdministrativo.MDIParent1
        End Sub

        ' Igual que en checador: CHECADOR_RUTA senala la carpeta de las conexiones guardadas.
        Private Sub MyApplication_Startup(sender As Object, e As Global.Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Dim carpeta = Global.System.Environment.GetEnvironmentVariable("CHECADOR_RUTA")
            If String.IsNullOrEmpty(carpeta) Then Return
            Global.checador.modConexionesGuardadas.RutaArchivo = Global.System.IO.Path.Combine(carpeta, "conexiones.json")
            Global.checador.modConexionesGuardadas.RutaEspejo = Global.System.IO.Path.Combine(carpeta, "cadena.var")
        End Sub
    End Class
End Namespace
