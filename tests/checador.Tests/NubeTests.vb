Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>Respaldo a la nube y busqueda de actualizaciones, contra los servidores de stubs/servicios.</summary>
<Collection("bd")>
Public Class NubeTests

    ''' <summary>
    ''' Round trip of a cloud backup against a local stub server on port 18551: a wrong key is
    ''' refused, a backup is uploaded, the data changes afterwards, and restoring the downloaded
    ''' copy brings back the row as it was at upload time.
    ''' </summary>
    <Fact>
    Public Sub RespaldoSubidoBajadoYRestaurado()
        ' A new temporary folder on every run keeps backups stored by earlier runs out of the
        ' listing and out of the file match below.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "nube_" & Guid.NewGuid().ToString("N"))
        Dim servidor As New Servicios.RespaldoNube(18551, "ABCDE-12345", carpeta) With {.TamanoParte = 64 * 1024}
        servidor.Iniciar()
        Try
            ' The saved key "abcde 12345" differs in case and separator from the server's
            ' "ABCDE-12345", yet the upload below must succeed with it. The probe with
            ' "OTRA-CLAVE" is the case that must fail.
            Dim cfg As New RespaldoNubeService.ConfigRespaldoNube With {.Habilitado = True, .ApiUrl = servidor.Base, .Clave = "abcde 12345"}
            RespaldoNubeService.GuardarConfigRespaldoNube(cfg)
            Dim msg As String = ""
            Assert.False(RespaldoNubeService.ProbarConexion(New RespaldoNubeService.ConfigRespaldoNube With {.ApiUrl = servidor.Base, .Clave = "OTRA-CLAVE"}, msg))
            Assert.Contains("no es válida", msg)

            ' The row is inserted before the upload and renamed after it, so its original text
            ' survives only inside the backup. The final count of 1 proves that the restore
            ' replaced the current data.
            BaseDePrueba.Ejecutar("INSERT INTO puestos_empleado (descripcion) VALUES ('Antes de la nube')")
            Assert.True(RespaldoNubeService.GenerarYSubirRespaldo(msg), msg)
            BaseDePrueba.Ejecutar("UPDATE puestos_empleado SET descripcion='Despues' WHERE descripcion='Antes de la nube'")

            Dim lista = RespaldoNubeService.ListarRespaldosNube(RespaldoNubeService.ObtenerConfigRespaldoNube(), msg)
            ' Last() takes the final entry of the listing as the backup just uploaded.
            Dim ultimo = lista.Last()
            Dim destino = Path.Combine(carpeta, "bajado.zip")
            Assert.True(RespaldoNubeService.DescargarRespaldo(RespaldoNubeService.ObtenerConfigRespaldoNube(), ultimo.Id, destino, msg), msg)
            ' The server keeps each backup in the folder under a name that starts with its id and
            ' "__". Single() fails on zero or several matches, and the byte comparison proves that
            ' the download equals what the server stored.
            Assert.Equal(File.ReadAllBytes(Directory.GetFiles(carpeta, ultimo.Id & "__*").Single()), File.ReadAllBytes(destino))
            modAdminSistema.EjecutarRestaurarDesdeArchivo(destino, False)
            Assert.Equal(1, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM puestos_empleado WHERE descripcion='Antes de la nube'")))
        Finally
            ' Stopping in Finally releases port 18551 even when an assertion fails.
            servidor.Detener()
        End Try
    End Sub

    ''' <summary>
    ''' Update check against a stub portal on port 18552 that serves a Checador.json manifest and
    ''' the installer from a temporary folder. The environment variable points the application at
    ''' this portal.
    ''' </summary>
    <Fact>
    Public Sub BusquedaDeActualizaciones()
        Dim carpeta = Path.Combine(Path.GetTempPath(), "portal_" & Guid.NewGuid().ToString("N"))
        Dim portal As New Servicios.PortalActualizaciones(18552, carpeta)
        portal.Iniciar()
        Environment.SetEnvironmentVariable("CHECADOR_URL_ACTUALIZACIONES", portal.Base)
        Try
            Assert.Null(modActualizacionApp.Consultar("Checador"))          ' nada publicado
            Dim instalador = Encoding.ASCII.GetBytes("MZ instalador de prueba")
            File.WriteAllBytes(Path.Combine(carpeta, "Checador-3.700-setup.exe"), instalador)
            ' The SHA-256 of the installer bytes, as lowercase hex without dashes, is the form
            ' written into the manifest's sha256 field.
            Dim sha = BitConverter.ToString(SHA256.Create().ComputeHash(instalador)).Replace("-", "").ToLowerInvariant()
            ' Each call rewrites the whole manifest, so the version and hash from the latest call
            ' are the ones Consultar sees. The url and size always describe the same installer
            ' file.
            Dim publicar = Sub(version As String, huella As String) File.WriteAllText(Path.Combine(carpeta, "Checador.json"),
                "{""producto"":""Checador"",""version"":""" & version & """,""url"":""" & portal.Base & "/descargas/Checador-3.700-setup.exe"",""sha256"":""" & huella & """,""tamano_bytes"":" & instalador.Length & "}")

            ' La version instalada es la del programa: solo una mayor se ofrece.
            publicar(ModVersionApp.VersionApp, sha)
            ' When the published version equals the running one, the user only gets a message and
            ' no offer. The expected text assumes that VersionApp reads as 3.698.
            Assert.Equal({"Esta instalacion ya tiene la version mas reciente (3.698)."}, Dialogos.Capturar(Sub() modActualizacionApp.RevisarAPeticion(Nothing)))

            publicar("3.700", sha)
            Dim ofrecida = ""
            ' The dialog callback records the type of the window that opens and closes it, so
            ' RevisarAPeticion can return.
            Dialogos.Capturar(Sub() modActualizacionApp.RevisarAPeticion(Nothing), dialogo:=Sub(d)
                                                                                                 ofrecida = d.GetType().Name
                                                                                                 d.Close()
                                                                                             End Sub)
            Assert.Equal("frmActualizacionDisponible", ofrecida)
            Dim info = modActualizacionApp.Consultar("Checador")
            Assert.Equal(instalador, File.ReadAllBytes(modActualizacionApp.DescargarInstalador(info, Nothing)))

            ' Sixty-four zeros form a well-shaped hash that does not match the file, so the
            ' download must throw a message containing "no coincide".
            publicar("3.700", New String("0"c, 64))
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() modActualizacionApp.DescargarInstalador(modActualizacionApp.Consultar("Checador"), Nothing))
            Assert.Contains("no coincide", ex.Message)
        Finally
            ' The variable is cleared in Finally so later code does not reach the stopped portal.
            Environment.SetEnvironmentVariable("CHECADOR_URL_ACTUALIZACIONES", Nothing)
            portal.Detener()
        End Try
    End Sub
End Class
