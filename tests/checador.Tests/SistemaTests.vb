Imports System.IO

''' <summary>Primera instalacion, acceso, permisos, respaldo y tema.</summary>
<Collection("bd")>
Public Class SistemaTests

    ''' <summary>
    ''' Fills in the login form and clicks OK, returning the captured messages. OK is enabled
    ''' directly, so the click goes through however the form normally enables it.
    ''' </summary>
    Private Function Entrar(usuario As String, clave As String) As List(Of String)
        Dim f As New PLoginForm1()
        f.Show()
        f.usuario.Text = usuario : f.contraseña.Text = clave : f.OK.Enabled = True
        Return Dialogos.Capturar(Sub() f.OK.PerformClick())
    End Function

    <Fact>
    Public Sub AccesoBuenoYMalo()
        Dim msgs = Entrar("admin", "mala")
        Assert.Contains("Usuario o contraseña incorrectos", msgs)
        ' Each attempt adds a log_login row, and the newest one must record the failure.
        Assert.Equal(0, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT exito FROM log_login ORDER BY id DESC LIMIT 1")))
        msgs = Entrar("admin", "admin123")
        Assert.Contains(msgs, Function(m) m.StartsWith("¡Bienvenido"))
        Assert.Equal(1, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT exito FROM log_login ORDER BY id DESC LIMIT 1")))
        ' A successful login must leave the default MDIParent1 instance visible.
        Dim mdi = checador.My.MyProject.Forms.MDIParent1
        Assert.True(mdi.Visible)
        ' Only Available menu items are compared, with the "&" mnemonic markers removed.
        Assert.Equal({"Checadores", "Móvil", "Nómina", "Fiscal", "Recursos Humanos", "Kepler", "Sistema", "Ayuda"},
                     mdi.MenuStrip.Items.Cast(Of ToolStripItem)().Where(Function(i) i.Available).Select(Function(i) i.Text.Replace("&", "")).ToArray())
    End Sub

    <Fact>
    Public Sub PantallaConYSinPermiso()
        ' Permissions are keyed by the form's name.
        Sesion.Permisos("crudJefes") = True
        Dim padre As New Form() With {.IsMdiContainer = True}
        padre.Show()
        ' With the permission granted, no message appears and crudJefes becomes the only MDI child
        ' of padre.
        Dim abiertos = Dialogos.Capturar(Sub() Sesion.AbrirFormularioConPermiso("crudJefes", New crudJefes(), padre, True))
        Assert.True(abiertos.Count = 0, String.Join("|", abiertos))
        Assert.IsType(Of crudJefes)(padre.MdiChildren.Single())
        Sesion.Permisos("crudJefes") = False
        ' Without the permission, the message must include the key in parentheses.
        Dim msgs = Dialogos.Capturar(Sub() Sesion.AbrirFormularioConPermiso("crudJefes", New crudJefes(), padre, True))
        Assert.Contains(msgs, Function(m) m.Contains("No tienes permiso") AndAlso m.Contains("(crudJefes)"))
        padre.Close()
    End Sub

    <Fact>
    Public Sub SembradoresLlenanUnaSolaVez()
        Dim antes = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM rh_incidencia_tipos"))
        ' The base incidence types are already seeded, at least six of them.
        Assert.True(antes >= 6)
        Using cn = BaseDePrueba.Abrir()
            ' Running the seeders again must not add rows.
            modAdminSistema.SembrarTiposIncidenciaBase(cn)
            modAdminSistema.SembrarDocumentoTiposBase(cn)
        End Using
        Assert.Equal(antes, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM rh_incidencia_tipos")))
        ' The Puntualidad payroll concept exists exactly once.
        Assert.True(Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM conceptos_nomina WHERE nombre='Puntualidad'")) = 1)
    End Sub

    <Fact>
    Public Sub RespaldoYRestauracion()
        BaseDePrueba.Ejecutar("INSERT INTO puestos_empleado (descripcion) VALUES ('Respaldo original')")
        ' Columnas binarias: logo, foto de un empleado y un documento del expediente.
        Dim binario = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
        ' Keeps the current logo so it can be put back at the end.
        Dim logoAntes = BaseDePrueba.Ejecutar("SELECT logo FROM empresa_configuracion WHERE id=1")
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET logo=@p0 WHERE id=1", binario)
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, foto, activo) VALUES ('Con foto', @p0, 1)", binario)
        Dim emp = BaseDePrueba.Ejecutar("SELECT MAX(id) FROM empleadosreal")
        BaseDePrueba.Ejecutar("INSERT INTO rh_empleado_documentos (id_empleado_real, id_documento_tipo, archivo_blob) VALUES (@p0, 1, @p1)", emp, binario)
        Dim msg As String = ""
        ' Returns the backup path, or an empty string with the reason in msg.
        Dim ruta = modMigraciones.IntentarRespaldoAutomatico(msg)
        Assert.True(ruta <> "", msg)
        ' This change after the backup is what the restore must undo.
        BaseDePrueba.Ejecutar("UPDATE puestos_empleado SET descripcion='Cambiado' WHERE descripcion='Respaldo original'")
        modAdminSistema.EjecutarRestaurarDesdeArchivo(ruta, False)
        Assert.Equal(1, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM puestos_empleado WHERE descripcion='Respaldo original'")))
        ' Each binary column must come back byte for byte.
        Assert.Equal(binario, BaseDePrueba.Ejecutar("SELECT logo FROM empresa_configuracion WHERE id=1"))
        Assert.Equal(binario, BaseDePrueba.Ejecutar("SELECT foto FROM empleadosreal WHERE id=@p0", emp))
        Assert.Equal(binario, BaseDePrueba.Ejecutar("SELECT archivo_blob FROM rh_empleado_documentos WHERE id_empleado_real=@p0", emp))
        ' Puts back the logo that was there before the test.
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET logo=@p0 WHERE id=1", logoAntes)
    End Sub

    <Fact>
    Public Sub TemaGuardadoSeCargaYSeAplica()
        ' Sets the light background and leaves the primary color NULL.
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET tema_fondo_claro='#102030', tema_primario=NULL WHERE id=1")
        EmpresaConfiguracion.CargarTemaActivo()
        Assert.Equal("#102030", TemaVisual.ColorAHex(TemaVisual.FondoClaro))
        ' With tema_primario NULL, Primario is expected to hold this fallback value.
        Assert.Equal("#172A4A", TemaVisual.ColorAHex(TemaVisual.Primario))
        Dim f As New Form()
        f.Controls.Add(New DataGridView())
        TemaVisual.AplicarTema(f)
        Assert.Equal("#102030", TemaVisual.ColorAHex(f.BackColor))
        ' AplicarTema reaches child controls, giving the grid's alternate rows the FilaAlterna
        ' color.
        Assert.Equal(TemaVisual.FilaAlterna, DirectCast(f.Controls(0), DataGridView).AlternatingRowsDefaultCellStyle.BackColor)
        ' Clears the setting and reloads, so later tests see the default theme.
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET tema_fondo_claro=NULL WHERE id=1")
        EmpresaConfiguracion.CargarTemaActivo()
    End Sub
End Class
