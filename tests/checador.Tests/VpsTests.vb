Imports System.IO
Imports System.Web.Script.Serialization

''' <summary>Sincronizacion con el VPS contra el servidor de stubs/servicios (Vps).</summary>
<Collection("bd")>
Public Class VpsTests
    ''' <summary>
    ''' Seeds the stub server's data file with one phone punch received an hour ago, then checks the
    ''' user push, two pulls of that punch, and a pull with a bad key.
    ''' </summary>
    <Fact>
    Public Sub SubidaBajadaMarcaYClaveEquivocada()
        Dim datos = Path.GetTempFileName()
        File.WriteAllText(datos, "{""celular"":[{""id"":1,""sn"":""CEL-1"",""pin"":""77"",""fechaHora"":""2026-03-02T08:00:00"",""recibidoAt"":""" & Date.Now.AddHours(-1).ToString("yyyy-MM-ddTHH:mm:ss") & """}]}")
        ' The server takes its port, the sync key it accepts, and the JSON file it serves; the
        ' test reads that same file back to see what was pushed.
        Dim vps As New Servicios.Vps(18553, "clave-sync", datos)
        vps.Iniciar()
        Try
            ' Both flags are set on the configuration row so the phone sync path is enabled.
            BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET permite_movil=1, modulo_movil_activo=1 WHERE id=1")
            EmpresaConfiguracion.GuardarConfigVps(vps.Base & "/", "clave-sync")
            ' Subida: el usuario con sus permisos llega al servidor.
            VpsSyncService.PushUsuarioVps("admin")
            ' The server writes pushed data into the seed file, so the pushed user appears under a
            ' new "usuarios" key beside "celular".
            Dim guardado = DirectCast(New JavaScriptSerializer().DeserializeObject(File.ReadAllText(datos)), Dictionary(Of String, Object))
            Dim usuario = CType(guardado("usuarios"), Object()).Cast(Of Dictionary(Of String, Object)).Single()
            Assert.Equal("admin", usuario("login"))
            Assert.NotEmpty(CType(usuario("permisos"), Object()))
            ' Bajada: la checada de celular entra una vez y la marca avanza.
            Assert.Equal(1, VpsSyncService.PullChecadasCelular().CheckadasNuevas)
            Assert.True(EmpresaConfiguracion.ObtenerUltimoPull("ultima_pull_celular") > Date.Now.AddMinutes(-5))
            ' Pulling again with the same single record must add nothing and report no errors, so
            ' a punch already stored is not inserted twice.
            Dim segunda = VpsSyncService.PullChecadasCelular()
            Assert.Empty(segunda.Errores)
            Assert.Equal(0, segunda.CheckadasNuevas)
            Assert.Equal("77", BaseDePrueba.Ejecutar("SELECT pin FROM checadas_celular_crudo WHERE sn='CEL-1'"))
            ' Clave equivocada: el servidor la rechaza.
            EmpresaConfiguracion.GuardarConfigVps(vps.Base, "otra")
            Assert.Contains(VpsSyncService.PullChecadasCelular().Errores, Function(e) e.Contains("401"))
        Finally
            vps.Detener()
            ' Clearing the URL and key keeps later tests in the shared "bd" collection from
            ' calling a server that is already stopped.
            EmpresaConfiguracion.GuardarConfigVps("", "")
        End Try
    End Sub

    <Fact>
    Public Sub SincronizacionCompletaActualizaEmpleadoYEnlazaLaAuditoria()
        ' The local employee already has a name, an empty surname and a zero salary, so the pull
        ' can fill only the blank fields.
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre) VALUES ('Suc VPS')")
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, apellido, numero_empleado, sueldo, id_sucursal, activo) VALUES ('Ana', '', 'VPS-1', 0, (SELECT MAX(id) FROM sucursales), 1)")
        Dim foto As Byte()
        ' An 8x8 PNG is enough for the audit form to have an image to show.
        Using bmp As New Bitmap(8, 8), ms As New MemoryStream()
            bmp.Save(ms, Imaging.ImageFormat.Png)
            foto = ms.ToArray()
        End Using
        Dim recibido = Date.Now.AddMinutes(-30).ToString("yyyy-MM-ddTHH:mm:ss")
        Dim moviles As New List(Of Object), integradas As New List(Of Object)
        ' With i from 1 to 3 this builds client ids vps-m1 to vps-m3 at 11:00, 12:00 and 13:00 on
        ' the same day, and each integrated punch points at its phone punch through
        ' idClienteMovil.
        For i = 1 To 3
            moviles.Add(New Dictionary(Of String, Object) From {{"idCliente", "vps-m" & i}, {"usuarioSupervisorId", 1}, {"fechaHoraUtc", "2026-08-10T1" & i & ":00:00"},
                {"latitud", 19.4}, {"longitud", -99.1}, {"precisionMetros", 5}, {"zonaHoraria", "America/Mexico_City"}, {"fotoBase64", Convert.ToBase64String(foto)},
                {"estadoValidacion", "COINCIDENCIA_ALTA"}, {"puntajeBiometrico", 0.95}, {"fechaRecepcion", recibido}, {"numeroEmpleado", "VPS-1"}})
            integradas.Add(New Dictionary(Of String, Object) From {{"idClienteMovil", "vps-m" & i}, {"numeroEmpleado", "VPS-1"}, {"numeroChecada", 0},
                {"fechaHora", "2026-08-10T1" & i & ":00:00"}, {"tipoMarca", 0}, {"fechaDescarga", recibido}})
        Next
        Dim empleado As New Dictionary(Of String, Object) From {{"id", 1}, {"nombre", "Otra"}, {"apellido", "Lopez"}, {"numeroEmpleado", "VPS-1"}, {"activo", True},
            {"checa", True}, {"checaMovil", True}, {"horaEntrada", "08:00:00"}, {"horaSalida", "17:00:00"}, {"sueldo", 350.5}}
        Dim datos = Path.GetTempFileName()
        ' One file holds the VPS employee, the phone punches and their integrated rows, so a
        ' single full pull sees all three.
        File.WriteAllText(datos, New JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {{"empleados", {empleado}}, {"checadas", moviles}, {"integradas", integradas}}))
        Dim vps As New Servicios.Vps(18554, "clave-sync", datos)
        vps.Iniciar()
        Try
            EmpresaConfiguracion.GuardarConfigVps(vps.Base & "/", "clave-sync")
            Dim r = VpsSyncService.PullCompleto()
            Assert.Equal(3, r.ChecadasIntegradas)
        Finally
            vps.Detener()
            EmpresaConfiguracion.GuardarConfigVps("", "")
        End Try
        ' Lo vacio toma lo del VPS; lo ya capturado se queda.
        Assert.Equal("Ana|Lopez|350.50|07:30:00", BaseDePrueba.Ejecutar("SELECT CONCAT(nombre,'|',apellido,'|',sueldo,'|',hora_entrada) FROM empleadosreal WHERE numero_empleado='VPS-1'"))
        Dim a As New auditoriaChecadasMoviles()
        a.Show()
        ' Both pickers are set to the punches' day so the search returns exactly the three rows.
        Privado(Of DateTimePicker)(a, "dtpDesde").Value = New Date(2026, 8, 10) : Privado(Of DateTimePicker)(a, "dtpHasta").Value = New Date(2026, 8, 10)
        Pulsar(a, "btnBuscar")
        Dim auditoria = Privado(Of DataGridView)(a, "grid")
        ' A score of 0.95 is shown as "95.0%" next to the automatic biometric method.
        Assert.Equal({"● Biométrico automático|95.0%", "● Biométrico automático|95.0%", "● Biométrico automático|95.0%"}, Filas(auditoria, "metodo", "puntaje_fmt"))
        ' Moving the current cell to the first row is what makes the form load that punch's photo.
        auditoria.CurrentCell = auditoria.Rows(0).Cells("metodo")
        Assert.NotNull(Privado(Of PictureBox)(a, "fotoPanel").Image)
        a.Close()
    End Sub
End Class
