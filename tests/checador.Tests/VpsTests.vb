Imports System.IO
Imports System.Web.Script.Serialization

''' <summary>Sincronizacion con el VPS contra el servidor de stubs/servicios (Vps).</summary>
<Collection("bd")>
Public Class VpsTests
    <Fact>
    Public Sub SubidaBajadaMarcaYClaveEquivocada()
        Dim datos = Path.GetTempFileName()
        File.WriteAllText(datos, "{""celular"":[{""id"":1,""sn"":""CEL-1"",""pin"":""77"",""fechaHora"":""2026-03-02T08:00:00"",""recibidoAt"":""" & Date.Now.AddHours(-1).ToString("yyyy-MM-ddTHH:mm:ss") & """}]}")
        Dim vps As New Servicios.Vps(18553, "clave-sync", datos)
        vps.Iniciar()
        Try
            BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET permite_movil=1, modulo_movil_activo=1 WHERE id=1")
            EmpresaConfiguracion.GuardarConfigVps(vps.Base & "/", "clave-sync")
            ' Subida: el usuario con sus permisos llega al servidor.
            VpsSyncService.PushUsuarioVps("admin")
            Dim guardado = DirectCast(New JavaScriptSerializer().DeserializeObject(File.ReadAllText(datos)), Dictionary(Of String, Object))
            Dim usuario = CType(guardado("usuarios"), Object()).Cast(Of Dictionary(Of String, Object)).Single()
            Assert.Equal("admin", usuario("login"))
            Assert.NotEmpty(CType(usuario("permisos"), Object()))
            ' Bajada: la checada de celular entra una vez y la marca avanza.
            Assert.Equal(1, VpsSyncService.PullChecadasCelular().CheckadasNuevas)
            Assert.True(EmpresaConfiguracion.ObtenerUltimoPull("ultima_pull_celular") > Date.Now.AddMinutes(-5))
            Dim segunda = VpsSyncService.PullChecadasCelular()
            Assert.Empty(segunda.Errores)
            Assert.Equal(0, segunda.CheckadasNuevas)
            Assert.Equal("77", BaseDePrueba.Ejecutar("SELECT pin FROM checadas_celular_crudo WHERE sn='CEL-1'"))
            ' Clave equivocada: el servidor la rechaza.
            EmpresaConfiguracion.GuardarConfigVps(vps.Base, "otra")
            Assert.Contains(VpsSyncService.PullChecadasCelular().Errores, Function(e) e.Contains("401"))
        Finally
            vps.Detener()
            EmpresaConfiguracion.GuardarConfigVps("", "")
        End Try
    End Sub
End Class
