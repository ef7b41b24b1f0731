Imports System.Reflection

''' <summary>Pantallas existentes de asistencia, sistema y RH.</summary>
<Collection("bd")>
Public Class OperacionTests

    ''' <summary>
    ''' Attendance report for one employee with an 08:00 entry, in a branch that allows 10 minutes
    ''' before a late arrival counts.
    ''' </summary>
    <Fact>
    Public Sub AsistenciaConRetardoYConFalta()
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre, tiempo_retardo) VALUES ('Suc asistencia', 10)")
        Dim suc = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, id_sucursal, hora_entrada, hora_salida, dia_descanso, activo) VALUES ('Asistente', @p0, '08:00', '17:00', 0, 1)", suc)
        Dim emp = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM empleadosreal"))
        ' On 3 March the 08:25 punch is 25 minutes past 08:00, more than the 10 allowed, so the
        ' first row reads 00:25/Retardo. 4 March has no punches and is reported as Falta.
        BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora) VALUES (4, @p0, '2026-03-03 08:25'), (4, @p0, '2026-03-03 17:01')", emp)
        Dim f As New repAsistencia()
        f.Show()
        f.ComboBox1.SelectedValue = suc
        ' CargarEmpleados is called directly so that ComboBox2 holds the branch's employees before
        ' its value is set.
        Llamar(f, "CargarEmpleados", suc)
        f.ComboBox2.SelectedValue = emp
        f.DateTimePicker1.Value = New Date(2026, 3, 3) : f.DateTimePicker2.Value = New Date(2026, 3, 4)
        Dim msgs = Dialogos.Capturar(Sub() f.Button1.PerformClick())
        ' An empty message list means the report showed no dialog. On failure, the captured texts
        ' appear joined by "|".
        Assert.True(msgs.Count = 0, String.Join("|", msgs))
        Dim filas = f.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells("Retardo").Value?.ToString() & "/" & r.Cells("Observacion").Value?.ToString()).ToList()
        Assert.Equal({"00:25/Retardo", "/Falta"}, filas.ToArray())
        ' The three summary boxes are compared as one string, so a mismatch reports all three at
        ' once.
        Assert.Equal("0|1|1", f.TextBox1.Text & "|" & f.TextBox2.Text & "|" & f.TextBox3.Text)
        ' Imprimir: el empleado consultado; Imprimir todo: cada empleado de la sucursal y el resumen.
        Dim documento = ""
        ' Button2 previews only the chosen employee, which is one page. Button3 adds the branch
        ' summary to the one employee here, which gives two pages.
        Assert.Equal(1, HojasDeLaVistaPrevia(Sub() f.Button2.PerformClick(), documento))
        Assert.Equal(2, HojasDeLaVistaPrevia(Sub() f.Button3.PerformClick(), documento))
        f.Close()
    End Sub

    ''' <summary>Entra por la ventana de acceso y devuelve las entradas del menu que ve el usuario.</summary>
    Private Shared Function MenuAlEntrar(usuario As String, clave As String, ByRef mdi As MDIParent1) As List(Of String)
        ' La ventana principal anterior se esconde y se suelta, sin cerrarla: cerrarla termina el programa (Application.Exit).
        Dim formas = checador.My.MyProject.Forms
        ' m_MDIParent1 is the backing field of the My.Forms default instance. Reading it by
        ' reflection avoids the property getter, which would create a window when the field is
        ' Nothing.
        Dim campo = formas.GetType().GetField("m_MDIParent1", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
        DirectCast(campo.GetValue(formas), Form)?.Hide()
        ' With the field cleared, the next access to My.Forms.MDIParent1 creates a new main
        ' window. Each login therefore builds its menu for the user who just signed in.
        campo.SetValue(formas, Nothing)
        Dim login As New PLoginForm1()
        login.Show()
        ' OK is enabled by hand because PerformClick does nothing on a disabled button.
        login.usuario.Text = usuario : login.contraseña.Text = clave : login.OK.Enabled = True
        ' Login dialogs are captured so a rejected login does not block the test. mdi then becomes
        ' whatever main window the login created.
        Dialogos.Capturar(Sub() login.OK.PerformClick())
        login.Dispose()
        mdi = checador.My.MyProject.Forms.MDIParent1
        Dim visibles As New List(Of String)
        ' The delegate is declared as Nothing first so the lambda can call itself for submenus.
        Dim recorrer As Action(Of ToolStripItemCollection) = Nothing
        recorrer = Sub(items)
                       ' Only Available items are listed, and each one's submenu is walked right
                       ' after it. The result holds the visible entries in menu order with every
                       ' parent before its children, and a hidden entry hides its whole subtree.
                       For Each it In items.OfType(Of ToolStripMenuItem)().Where(Function(i) i.Available)
                           visibles.Add(it.Text)
                           recorrer(it.DropDownItems)
                       Next
                   End Sub
        recorrer(mdi.MenuStrip.Items)
        Return visibles
    End Function

    ''' <summary>
    ''' After an admin login, every visible menu item must report as its current parent the strip
    ''' that lists it, at every level.
    ''' </summary>
    <Fact>
    Public Sub CadaEntradaDelMenuPerteneceAlMenuQueLaMuestra()
        Dim mdi As MDIParent1 = Nothing
        MenuAlEntrar("admin", "admin123", mdi)
        ' Bajo Mono una entrada movida de otro menu sin sacarla antes no se pinta ni recibe clics.
        Dim revisar As Action(Of ToolStrip) = Nothing
        revisar = Sub(barra)
                      ' Layout runs first so GetCurrentParent reflects where each item is placed
                      ' now.
                      barra.PerformLayout()
                      For Each it As ToolStripItem In barra.Items.Cast(Of ToolStripItem)().Where(Function(i) i.Available)
                          Assert.True(it.GetCurrentParent() Is barra, it.Text)
                          If TypeOf it Is ToolStripMenuItem Then revisar(DirectCast(it, ToolStripMenuItem).DropDown)
                      Next
                  End Sub
        revisar(mdi.MenuStrip)
        ' Top-level entries must appear in exactly this order. The "&" mnemonic markers are
        ' stripped before comparing.
        Assert.Equal({"Checadores", "Móvil", "Nómina", "Fiscal", "Recursos Humanos", "Kepler", "Sistema", "Ayuda"}, mdi.MenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text.Replace("&", "")).ToArray())
        mdi.Hide()
    End Sub

    ''' <summary>
    ''' A user with every branch but only two forms permitted: the menu hides Jefes, and opening the
    ''' Jefes form directly is refused.
    ''' </summary>
    <Fact>
    Public Sub PermisoQuitadoOcultaElMenuYNiegaLaPantalla()
        BaseDePrueba.Ejecutar("INSERT INTO usuarios (nombre, usuario, password_hash, acceso_todas_sucursales, status) VALUES ('Ana', 'ana', @p0, 1, 1)", variables.CifrarSHA256("ana123"))
        Dim id = BaseDePrueba.Ejecutar("SELECT id FROM usuarios WHERE usuario='ana'")
        ' INSERT ... SELECT creates puede_abrir rows only for the two named forms, so crudJefes
        ' has no permission row for ana.
        BaseDePrueba.Ejecutar("INSERT INTO permisos (formulario_id, usuario_id, puede_abrir) SELECT f.id, @p0, 1 FROM formularios f WHERE f.nombre_formulario IN ('repAsistencia','sincronizarRelojes')", id)
        Dim mdi As MDIParent1 = Nothing
        Dim visibles = MenuAlEntrar("ana", "ana123", mdi)
        Assert.Contains("Reporte de asistencia", visibles)
        Assert.DoesNotContain("Jefes", visibles)
        ' Calling AbrirFormularioConPermiso directly must also refuse, so hiding the menu entry is
        ' not the only check.
        Dim msgs = Dialogos.Capturar(Sub() Sesion.AbrirFormularioConPermiso("crudJefes", New crudJefes(), mdi, True))
        Assert.Contains(msgs, Function(m) m.StartsWith("No tienes permiso para abrir Jefes"))
        mdi.Hide()
    End Sub

    ''' <summary>
    ''' An employee hired on 2020-03-01 with periods generated up to 2026-03-01 has six completed
    ''' years of service. Their entitlements must be 12 through 22 days, rising by 2 each year.
    ''' </summary>
    <Fact>
    Public Sub PeriodosDeVacacionesSegunAntiguedad()
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, fecha_ingreso, activo) VALUES ('Vacaciones', '2020-03-01', 1)")
        Dim emp = BaseDePrueba.Ejecutar("SELECT MAX(id) FROM empleadosreal")
        Using cn = BaseDePrueba.Abrir()
            ' The schema is seeded before generating, because GenerarPeriodos runs right after on
            ' the same connection.
            modRhVacacionesLey.SembrarEsquemaLey(cn)
            modRhVacacionesLey.GenerarPeriodos(cn, 0, New Date(2026, 3, 1))
        End Using
        ' CAST AS SIGNED drops any decimals, so the text does not depend on the column's scale.
        ' Ordering by anio_servicio fixes the sequence.
        Assert.Equal("12,14,16,18,20,22", BaseDePrueba.Ejecutar("SELECT GROUP_CONCAT(CAST(dias_derecho AS SIGNED) ORDER BY anio_servicio) FROM rh_vacacion_periodos WHERE id_empleado_real=@p0", emp))
    End Sub

    <Fact>
    Public Sub UsuarioSobreElLimiteDeLaLicenciaSeRechaza()
        ' The limit is set to the current number of active users other than superadmin, so any new
        ' user goes over it. A null status counts as active here.
        Dim usuarios = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM usuarios WHERE usuario<>'superadmin' AND IFNULL(status,1)=1"))
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET limite_usuarios=@p0 WHERE id=1", usuarios)
        Try
            Dim f As New frmUsuarios()
            f.Show()
            Pulsar(f, "btnNuevo")
            Privado(Of TextBox)(f, "txtNombre").Text = "Extra" : Privado(Of TextBox)(f, "txtUsuario").Text = "extra"
            Privado(Of TextBox)(f, "txtPwd").Text = "clave123" : Privado(Of TextBox)(f, "txtPwdConfirm").Text = "clave123"
            Dim msgs = Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar"))
            ' The refusal message must quote the limit that was just set.
            Assert.Contains(msgs, Function(m) m.StartsWith("Tu licencia permite " & usuarios & " usuario"))
            ' The refused user must not have been written at all.
            Assert.Equal(0, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM usuarios WHERE usuario='extra'")))
            f.Close()
        Finally
            ' The limit goes back to 0 in Finally so other tests in the collection see the prior
            ' setting.
            BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET limite_usuarios=0 WHERE id=1")
        End Try
    End Sub
    <Fact>
    Public Sub CambiarMiContrasenaPideLaActual()
        BaseDePrueba.Ejecutar("INSERT INTO usuarios (nombre, usuario, password_hash, status) VALUES ('Beto', 'beto', @p0, 1)", variables.CifrarSHA256("vieja1"))
        ' The form acts on Sesion.UsuarioActualID, so it is pointed at beto before it opens.
        Sesion.UsuarioActualID = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM usuarios WHERE usuario='beto'"))
        Dim f As New cambiarMiPassword()
        f.Show()
        Dim guardar = Sub(actual As String)
                          Privado(Of TextBox)(f, "txtActual").Text = actual
                          Privado(Of TextBox)(f, "txtNueva").Text = "nueva22" : Privado(Of TextBox)(f, "txtConfirmar").Text = "nueva22"
                          ' Guardar is invoked like an event handler, with no sender and empty
                          ' arguments. Its dialogs are captured.
                          Dialogos.Capturar(Sub() Llamar(f, "Guardar", Nothing, EventArgs.Empty))
                      End Sub
        guardar("equivocada")
        ' A wrong current password shows the warning in lblAviso and leaves the stored hash
        ' untouched.
        Assert.Equal("La contraseña actual no es correcta.", Privado(Of Label)(f, "lblAviso").Text)
        Assert.Equal(variables.CifrarSHA256("vieja1"), BaseDePrueba.Ejecutar("SELECT password_hash FROM usuarios WHERE usuario='beto'"))
        guardar("vieja1")
        ' With the right current password, the stored hash becomes the one for the new password.
        Assert.Equal(variables.CifrarSHA256("nueva22"), BaseDePrueba.Ejecutar("SELECT password_hash FROM usuarios WHERE usuario='beto'"))
        f.Close()
    End Sub
    ''' <summary>
    ''' Full life of a user from the users screen: create, refuse a duplicate, edit, deactivate,
    ''' delete.
    ''' </summary>
    <Fact>
    Public Sub UsuarioCreadoEditadoDesactivadoYBorrado()
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre) VALUES ('Suc usuarios')")
        Dim suc = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        Dim f As New frmUsuarios()
        f.Show()
        Dim capturar = Sub(usuario As String)
                           Pulsar(f, "btnNuevo")
                           Privado(Of TextBox)(f, "txtNombre").Text = "Carla" : Privado(Of TextBox)(f, "txtUsuario").Text = usuario
                           Privado(Of TextBox)(f, "txtPwd").Text = "clave123" : Privado(Of TextBox)(f, "txtPwdConfirm").Text = "clave123"
                           Dim lista = Privado(Of CheckedListBox)(f, "clbSucursales")
                           ' Finds the list item whose Id equals the new branch. CallByName reads
                           ' Id late-bound from whatever type the list holds. If no item matches,
                           ' FindIndex gives -1 and SetItemChecked throws.
                           lista.SetItemChecked(lista.Items.Cast(Of Object)().ToList().FindIndex(Function(i) CInt(CallByName(i, "Id", CallType.Get)) = suc), True)
                       End Sub
        capturar("carla")
        Assert.Equal({"Usuario creado correctamente."}, Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        Dim id = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM usuarios WHERE usuario='carla'"))
        Assert.Equal(suc, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT sucursal_id FROM usuario_sucursales WHERE usuario_id=@p0", id)))
        ' Creating a user also writes at least one permission row.
        Assert.True(Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM permisos WHERE usuario_id=@p0", id)) > 0)
        capturar("carla")
        ' Filling the form again with the same user name must be refused with its own message.
        Assert.Equal({"Ese nombre de usuario ya está en uso."}, Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))

        ' Selecting the user in the combo switches the form to edit mode, so the next save updates
        ' instead of inserting. The status stays 1.
        Privado(Of ComboBox)(f, "cmbUsuarios").SelectedValue = id
        Privado(Of TextBox)(f, "txtPaterno").Text = "Ruiz"
        Assert.Equal({"Usuario actualizado."}, Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        Assert.Equal("Ruiz|1", BaseDePrueba.Ejecutar("SELECT CONCAT(paterno,'|',status) FROM usuarios WHERE id=@p0", id))
        Privado(Of ComboBox)(f, "cmbUsuarios").SelectedValue = id
        ' Confirming with Yes sets status to 0, which deactivates the user without deleting it.
        Dialogos.Capturar(Sub() Pulsar(f, "btnToggle"), DialogResult.Yes)
        Assert.Equal(0, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT status FROM usuarios WHERE id=@p0", id)))
        Dialogos.Capturar(Sub() Pulsar(f, "btnEliminar"), DialogResult.Yes)
        ' A Long literal is compared because COUNT(*) comes back boxed as Long, and the check uses
        ' Object equality.
        Assert.Equal(0L, BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM usuarios WHERE id=@p0", id))
        ' Deleting the user also removes its permission rows.
        Assert.Equal(0L, BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM permisos WHERE usuario_id=@p0", id))
        f.Close()
    End Sub

    ''' <summary>
    ''' Permissions and branches changed on the permissions screen take effect at the next login of
    ''' that user, both when granted and when taken away.
    ''' </summary>
    <Fact>
    Public Sub PermisosYSucursalesDesdeSuPantallaSeVenAlEntrar()
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre) VALUES ('Suc permisos')")
        Dim suc = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        BaseDePrueba.Ejecutar("INSERT INTO usuarios (nombre, usuario, password_hash, acceso_todas_sucursales, status) VALUES ('Dora', 'dora', @p0, 1, 1)", variables.CifrarSHA256("dora123"))
        Dim id = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM usuarios WHERE usuario='dora'"))
        ' La pantalla la usa el superadministrador.
        Dim f As permisos = Nothing
        Dim abrir = Sub()
                        Sesion.UsuarioActualID = 1
                        f = New permisos()
                        f.Show()
                        ' Choosing Dora in the combo loads her permission and branch grids.
                        Privado(Of ComboBox)(f, "ComboBox1").SelectedValue = id
                    End Sub
        ' Como un clic en la casilla: entra en edicion, cambia y la rejilla avisa el clic.
        Dim marcar = Sub(grid As String, columna As String, filtro As Func(Of DataGridViewRow, Boolean), valor As Boolean)
                         Dim dgv = Privado(Of DataGridView)(f, grid)
                         Dim celda = dgv.Rows.Cast(Of DataGridViewRow)().First(filtro).Cells(columna)
                         ' Makes the cell current, begins editing, and sets the editing value,
                         ' then calls the click handler, as a real click would. The handler must
                         ' show no message.
                         dgv.CurrentCell = celda
                         dgv.BeginEdit(False)
                         DirectCast(celda, IDataGridViewEditingCell).EditingCellFormattedValue = valor
                         Assert.Empty(Dialogos.Capturar(Sub() Llamar(f, "Casilla_CellContentClick", dgv, New DataGridViewCellEventArgs(celda.ColumnIndex, celda.RowIndex))))
                     End Sub
        ' Rows are identified by the nombre_formulario of their bound DataRowView, not by their
        ' position.
        Dim esJefes = Function(r As DataGridViewRow) CStr(DirectCast(r.DataBoundItem, DataRowView)("nombre_formulario")) = "crudJefes"
        ' Counts Dora's permission rows for crudJefes. Each change must be saved at once, before
        ' the screen closes.
        Dim jefes = Function() BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM permisos p JOIN formularios f ON f.id=p.formulario_id WHERE p.usuario_id=@p0 AND f.nombre_formulario='crudJefes'", id)
        abrir()
        marcar("DataGridView1", "chkPermiso", esJefes, True)
        Assert.Equal(1L, jefes())
        ' El permiso guardado se ve marcado; quitarlo y volver a darlo guarda cada cambio.
        Assert.Equal(True, Privado(Of DataGridView)(f, "DataGridView1").Rows.Cast(Of DataGridViewRow)().First(esJefes).Cells("chkPermiso").Value)
        marcar("DataGridView1", "chkPermiso", esJefes, False)
        Assert.Equal(0L, jefes())
        marcar("DataGridView1", "chkPermiso", esJefes, True)
        Assert.Equal(1L, jefes())
        ' Alcance: solo una sucursal.
        Privado(Of CheckBox)(f, "CheckBoxTodasSucursales").Checked = False
        ' With "all branches" unchecked, checking one branch must store acceso_todas_sucursales 0
        ' and a usuario_sucursales row for that branch.
        marcar("DataGridViewSucursales", "chkSucursal", Function(r) CInt(r.Cells("id").Value) = suc, True)
        Assert.Equal("0|" & suc, BaseDePrueba.Ejecutar("SELECT CONCAT(u.acceso_todas_sucursales,'|',s.sucursal_id) FROM usuarios u JOIN usuario_sucursales s ON s.usuario_id=u.id WHERE u.id=@p0", id))
        f.Close()
        Dim mdi As MDIParent1 = Nothing
        Assert.Contains("Jefes", MenuAlEntrar("dora", "dora123", mdi))
        ' After login, the session allows only the one branch.
        Assert.Equal({suc}, Sesion.SucursalesPermitidas)
        mdi.Hide()
        ' Quitado en la pantalla, ya no se ve al volver a entrar.
        abrir()
        marcar("DataGridView1", "chkPermiso", esJefes, False)
        f.Close()
        ' The permission removed on the screen no longer shows in the menu at the next login.
        Assert.DoesNotContain("Jefes", MenuAlEntrar("dora", "dora123", mdi))
        mdi.Hide()
        Sesion.AccesoTodasSucursales = True     ' como la deja la base de pruebas para las demas
    End Sub
    ''' <summary>
    ''' Modules are turned off and on from the modules screen. Fiscal permissions survive the module
    ''' being off, and a module outside the license cannot be turned on.
    ''' </summary>
    <Fact>
    Public Sub ModuloApagadoYPrendidoDesdeSuPantalla()
        Dim f As New modulosSistema()
        f.Show()
        Dim guardar = Sub(encendido As Boolean)
                          ' _casillas maps module keys such as "rh" and "fiscal" to their
                          ' checkboxes.
                          Privado(Of Dictionary(Of String, CheckBox))(f, "_casillas")("rh").Checked = encendido
                          ' The confirmation is answered Yes. The last message must start with
                          ' "Módulos guardados.", and on failure all messages are shown.
                          Dim avisos = Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar"), DialogResult.Yes)
                          Assert.True(avisos.Last().StartsWith("Módulos guardados."), String.Join("|", avisos))
                      End Sub
        guardar(False)
        Assert.False(EmpresaConfiguracion.RhHabilitado())
        guardar(True)
        Assert.True(EmpresaConfiguracion.RhHabilitado())
        f.Close()
        ' Fiscal apagado y vuelto a prender: al entrar, su menu regresa con los permisos que habia.
        BaseDePrueba.Ejecutar("INSERT INTO usuarios (nombre, usuario, password_hash, acceso_todas_sucursales, status) VALUES ('Fito', 'fito', @p0, 1, 1)", variables.CifrarSHA256("fito123"))
        Dim mdi As MDIParent1 = Nothing
        Dim moduloFiscal = Sub(encendido As Boolean)
                              f = New modulosSistema()
                              f.Show()
                              Privado(Of Dictionary(Of String, CheckBox))(f, "_casillas")("fiscal").Checked = encendido
                              Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar"), DialogResult.Yes)
                              f.Close()
                          End Sub
        ' Returns -1 when the Fiscal menu is no longer in the main strip, otherwise the number of
        ' its available entries for that login.
        Dim entradasFiscales = Function(usuario As String, clave As String)
                                   MenuAlEntrar(usuario, clave, mdi)
                                   mdi.Hide()
                                   Dim menu = Privado(Of ToolStripMenuItem)(mdi, "FiscalToolStripMenuItem")
                                   If Not mdi.MenuStrip.Items.Contains(menu) Then Return -1
                                   Return menu.DropDownItems.OfType(Of ToolStripMenuItem)().Count(Function(i) i.Available)
                               End Function
        Assert.Equal(8, entradasFiscales("admin", "admin123"))
        ' fito gets only timbrarPrenomina, so once the module is back on fito must see exactly one
        ' Fiscal entry.
        BaseDePrueba.Ejecutar("INSERT INTO permisos (formulario_id, usuario_id, puede_abrir) SELECT f.id, u.id, 1 FROM formularios f, usuarios u WHERE f.nombre_formulario='timbrarPrenomina' AND u.usuario='fito'")
        moduloFiscal(False)
        ' With the module off, the Fiscal menu is gone for both the admin and fito.
        Assert.Equal({-1, -1}, {entradasFiscales("admin", "admin123"), entradasFiscales("fito", "fito123")})
        moduloFiscal(True)
        ' Turned back on, admin sees all 8 entries again and fito sees 1, so the permission rows
        ' survived the module being off.
        Assert.Equal({8, 1}, {entradasFiscales("admin", "admin123"), entradasFiscales("fito", "fito123")})
        ' Un modulo que la licencia no incluye no se puede prender.
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET permite_fiscal=0 WHERE id=1")
        Try
            f = New modulosSistema()
            f.Show()
            Dim fiscal = Privado(Of Dictionary(Of String, CheckBox))(f, "_casillas")("fiscal")
            ' Without permite_fiscal, the Fiscal checkbox must be neither enabled nor checked.
            Assert.False(fiscal.Enabled OrElse fiscal.Checked)
            f.Close()
        Finally
            ' The license flag is restored in Finally for the other tests.
            BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET permite_fiscal=1 WHERE id=1")
        End Try
    End Sub
    <Fact>
    Public Sub AccesosDeUnUsuarioConSuHistorial()
        BaseDePrueba.Ejecutar("INSERT INTO usuarios (nombre, usuario, password_hash, acceso_todas_sucursales, status) VALUES ('Eva', 'eva', @p0, 1, 1)", variables.CifrarSHA256("eva123"))
        Dim mdi As MDIParent1 = Nothing
        ' Logging in as eva records an access, so the report has a last access and a history row
        ' to show.
        MenuAlEntrar("eva", "eva123", mdi)
        mdi.Hide()
        ' The report is opened as user 1.
        Sesion.UsuarioActualID = 1
        Dim f As New repUsuariosAccesos()
        f.Show()
        Privado(Of TextBox)(f, "txtBuscar").Text = "eva"
        Pulsar(f, "btnBuscar")
        Dim usuarios = Privado(Of DataGridView)(f, "dgvUsuarios")
        ' The first row found must be eva, shown as Activo, with a non-null last access.
        Assert.Equal("eva|Activo|True", String.Join("|", usuarios.Rows(0).Cells("usuario").Value, usuarios.Rows(0).Cells("estado").Value, Not IsDBNull(usuarios.Rows(0).Cells("ultimo_acceso").Value)))
        ' Clicking cell (0,0) loads the history of the first user in the grid.
        Llamar(f, "dgvUsuarios_CellClick", Nothing, New DataGridViewCellEventArgs(0, 0))
        ' The newest history row must mark the login as successful.
        Assert.Equal("Sí", Privado(Of DataGridView)(f, "dgvHistorial").Rows(0).Cells("exito_texto").Value)
        f.Close()
    End Sub
    <Fact>
    Public Sub DatosDeLaEmpresaSolicitudLicenciaFalsaYRevocacion()
        ' The license start date is kept so Finally can restore it.
        Dim inicio = BaseDePrueba.Ejecutar("SELECT fecha_inicio_licencia FROM empresa_configuracion WHERE id=1")
        Dim f As New configuracionEmpresa()
        f.Show()
        Privado(Of TextBox)(f, "txtNombre").Text = "Abarrotes del Centro"
        Privado(Of TextBox)(f, "txtRfc").Text = "ACE010101AB1"
        Privado(Of NumericUpDown)(f, "nudDiasElegibilidad").Value = 28
        Assert.Equal({"Configuracion guardada."}, Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        ' Saving the company data must leave estado_licencia at EVALUACION.
        Assert.Equal("Abarrotes del Centro|ACE010101AB1|EVALUACION|28", BaseDePrueba.Ejecutar("SELECT CONCAT(nombre,'|',rfc,'|',estado_licencia,'|',dias_elegibilidad_prestamo) FROM empresa_configuracion WHERE id=1"))
        ' Guardar otra vez desde la pantalla reabierta conserva los dias.
        Dim otra As New configuracionEmpresa()
        otra.Show()
        ' 28D is compared because NumericUpDown.Value is a Decimal.
        Assert.Equal(28D, Privado(Of NumericUpDown)(otra, "nudDiasElegibilidad").Value)
        otra.Close()
        ' Solicitud de licencia: se guarda donde el usuario escoge en el dialogo.
        Dim carpeta = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "checador_licencia")).FullName
        Dim solicitud = IO.Path.Combine(carpeta, "solicitud.req")
        ' The old request is deleted so the check below reads the file just written. File.Delete
        ' does nothing when the file is missing.
        IO.File.Delete(solicitud)
        ' Archivo(solicitud) answers the save dialog with this path.
        Dim msgs = Dialogos.Capturar(Sub() Pulsar(f, "btnGenerarSerie"), dialogo:=Archivo(solicitud))
        Assert.StartsWith("Solicitud generada correctamente.", msgs.Single())
        Assert.Equal("CHECADOR-REQUEST-1", IO.File.ReadLines(solicitud).First())
        ' Una licencia que no verifica se rechaza al soltarla en la pantalla, sin tocar la configuracion.
        Dim lic = IO.Path.Combine(carpeta, "falsa.lic")
        IO.File.WriteAllText(lic, "CHECADOR-LICENSE-3" & Environment.NewLine & "empresa=QQ==")
        ' The DragDrop handler receives a FileDrop data object holding the license path, as if the
        ' file were dropped on the form.
        msgs = Dialogos.Capturar(Sub() Llamar(f, "configuracionEmpresa_DragDrop", f, New DragEventArgs(New DataObject(DataFormats.FileDrop, {lic}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)))
        Assert.Equal({"La licencia no incluye el campo equipo."}, msgs)
        ' The rejected license leaves the license state unchanged.
        Assert.Equal("EVALUACION", BaseDePrueba.Ejecutar("SELECT estado_licencia FROM empresa_configuracion WHERE id=1"))
        ' Revocar: queda REVOCADA y el programa se cierra (Application.Exit).
        Try
            ' Revocation is confirmed with Yes. The last message must start with the closing
            ' notice followed by a newline.
            msgs = Dialogos.Capturar(Sub() Pulsar(f, "btnRevocarLicencia"), DialogResult.Yes)
            Assert.StartsWith("Licencia revocada. El sistema se cerrara ahora." & Environment.NewLine, msgs.Last())
            Assert.Equal("REVOCADA", BaseDePrueba.Ejecutar("SELECT estado_licencia FROM empresa_configuracion WHERE id=1"))
            Assert.True(f.IsDisposed)
            ' La salida pedida deja un aviso de cierre pendiente; una ventana modal vacia lo recibe.
            Using vacia As New Form(), t As New Timer() With {.Interval = 2000}
                AddHandler t.Tick, Sub() vacia.Close()
                t.Start()
                vacia.ShowDialog()
            End Using
            ' Guardar la pantalla de la empresa no la vuelve evaluacion: el siguiente acceso sigue negado.
            f = New configuracionEmpresa()
            f.Show()
            Assert.Equal({"Configuracion guardada."}, Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
            f.Close()
            ' After saving again, the license is neither valid nor anything other than revoked.
            Assert.True(Not EmpresaConfiguracion.LicenciaVigente() AndAlso EmpresaConfiguracion.LicenciaRevocada())
        Finally
            ' EVALUACION and the original start date are restored so later tests run with a valid
            ' license.
            BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET estado_licencia='EVALUACION', fecha_inicio_licencia=@p0 WHERE id=1", inicio)
        End Try
    End Sub

End Class
