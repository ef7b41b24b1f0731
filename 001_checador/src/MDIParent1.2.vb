' This is the main MDI window of the attendance and payroll program. On load it reads the
' connection settings and registers a permission key for each form, covering the mobile, HR and
' fiscal modules only when they are enabled and hiding their forms otherwise. It then seeds the HR
' catalogs, ensures the admin user and reloads the session profiles. Only after that does it build
' the menus, apply the visual theme and add a quick-access bar filtered by those permissions. Menu
' and toolbar handlers open child forms through Sesion.AbrirFormularioConPermiso, using the same
' keys registered at load, and entries whose forms were removed show a fixed message instead. The
' order inside the Load handler matters, because the quick-access bar queries Sesion.TienePermiso,
' which runs after the profiles are loaded.
Imports MySql.Data.MySqlClient

Partial Public Class MDIParent1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fiscal, appearance and database menu entries are declared WithEvents so that handlers can
    ''' attach to them with Handles clauses.
    ''' </summary>
    Private WithEvents FiscalMapeoConceptosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents FiscalTimbrarPrenominaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents FiscalEstadoTimbresToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents FiscalAnexoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents FiscalTablasOficialesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents AparienciaSistemaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents EstadoBDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents InicializarSistemaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents CrearBaseDatosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RespaldoBDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RestaurarBDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents BDConfigToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Shared by every handler whose form was removed; it only shows a fixed notice and opens
    ''' nothing.
    ''' </summary>
    Private Sub MostrarFormularioRetirado()
        MessageBox.Show("Este formulario fue retirado del proyecto checador.")
    End Sub
    Private Sub ShowNewForm(ByVal sender As Object, ByVal e As EventArgs) Handles NewToolStripButton.Click
        ' A new catalogoEmpleados instance is created on each click and passed to the permission
        ' check under the key registered in Load as "catalogoEmpleados".
        Sesion.AbrirFormularioConPermiso("catalogoEmpleados", New catalogoEmpleados, Me, True)
    End Sub
    Private Sub OpenFile(ByVal sender As Object, ByVal e As EventArgs) Handles OpenToolStripButton.Click
    End Sub
    Private Sub SaveAsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim SaveFileDialog As New SaveFileDialog
        ' The dialog starts in the user's Documents folder.
        SaveFileDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        ' The filter string holds description|pattern pairs, and the first pair, text files, is
        ' selected by default.
        SaveFileDialog.Filter = "Archivos de texto (*.txt)|*.txt|Todos los archivos (*.*)|*.*"
        If SaveFileDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Dim FileName As String = SaveFileDialog.FileName
        End If
    End Sub

    Private Sub ExitToolsStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        ' Closing the MDI parent also closes its child forms, so this ends the whole window.
        Me.Close()
    End Sub

    Private Sub CutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub CopyToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub PasteToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub CascadeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' LayoutMdi rearranges only the MDI child windows, not the quick-access panel or the menu.
        Me.LayoutMdi(MdiLayout.Cascade)
    End Sub

    Private Sub TileVerticalToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.LayoutMdi(MdiLayout.TileVertical)
    End Sub

    Private Sub TileHorizontalToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.LayoutMdi(MdiLayout.TileHorizontal)
    End Sub

    Private Sub ArrangeIconsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.LayoutMdi(MdiLayout.ArrangeIcons)
    End Sub

    Private Sub CloseAllToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Close all child forms of the parent.
        For Each ChildForm As Form In Me.MdiChildren
            ' Each child gets its own Close call, so a child can still cancel its own closing.
            ChildForm.Close()
        Next
    End Sub

    Private Sub EquiposToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub PagosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        ' AboutBox1 is the VB default form instance, and Show opens it modeless.
        AboutBox1.Show()
    End Sub

    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        MostrarFormularioRetirado()
    End Sub

    Private Sub PagosToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub ToolStripButton2_Click(sender As Object, e As EventArgs) Handles ToolStripButton2.Click
        ' Opens the attendance report under the "repAsistencia" key.
        Sesion.AbrirFormularioConPermiso("repAsistencia", New repAsistencia, Me, True)
    End Sub

    Private Sub ToolStripButton3_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub AltaClientesSolucionesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub
    Private Sub GenerarCuentasToolStripMenuItem_Click(sender As Object, e As EventArgs)
        modelo.GenerarCuentas()
    End Sub

    Private Sub AltaClientesInternetToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub VENTASToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub PruebaToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub MDIParent1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Loaded first because every later step that calls variables.ObtenerConexion depends on
        ' these settings.
        variables.CargarConfiguracionConexion()
        ' Asegura los permisos derivados de formularios agregados despues de
        ' que se creo el usuario administrador.
        AsegurarPermisoFormularioAsistenciaSucursal()
        AsegurarPermisoFormularioAperturasSucursal()
        AsegurarPermisoFormularioChecadasEmpleadoSucursal()
        AsegurarPermisoFormularioSucursales()
        AsegurarPermisoFormularioConceptosNomina()
        AsegurarPermisoFormularioPrestamosEmpleados()
        AsegurarPermisoFormularioAdelantosEmpleados()
        ' The first argument is the key later passed to AbrirFormularioConPermiso and
        ' TienePermiso, and the second is its display description.
        AsegurarPermisoFormularioSimple("vacacionesEmpleados", "Vacaciones de empleados")
        AsegurarPermisoFormularioSimple("permisosEmpleados", "Permisos de empleados")
        AsegurarPermisoFormularioSimple("catalogoEmpleados", "Catálogo de empleados")
        AsegurarPermisoFormularioSimple("catEmpleadosReal", "Alta y edición de empleados")
        AsegurarPermisoFormularioSimple("verSueldosEmpleado", "Ver sueldos y datos bancarios")
        AsegurarPermisoFormularioPuestosEmpleado()
        AsegurarPermisoFormularioReglasNomina()
        AsegurarPermisoFormularioVariablesNomina()
        AsegurarPermisoFormularioPreNomina()
        AsegurarPermisoFormularioSimple("repPrestamosEmpleados", "Reporte de prestamos")
        AsegurarPermisoFormularioSimple("repAdelantosEmpleados", "Reporte de adelantos")
        AsegurarPermisoFormularioSimple("repConceptosNominaGanados", "Reporte de bonos y deducciones")
        AsegurarPermisoFormularioSimple("repEmpleadosGeneral", "Reporte general de empleados")
        ' When a module is disabled, its permissions are not registered and its forms are hidden
        ' by name. Enabling it later reactivates and registers them on the next start.
        If EmpresaConfiguracion.MovilHabilitado() Then
            ' Reactivation runs before the module's keys are registered, so a module that was
            ' switched back on gets its forms shown again and its permissions added.
            ReactivarFormulariosDeModulo(FormulariosMovil)
            AsegurarPermisoFormularioSimple("revisionChecadasMoviles", "Revisión de checadas móviles")
            AsegurarPermisoFormularioSimple("auditoriaChecadasMoviles", "Auditoría de checadas móviles")
        Else
            ' Keys for a disabled module are not registered here, and its forms are hidden by
            ' name.
            OcultarFormulariosDeModulo(FormulariosMovil)
        End If
        AsegurarPermisoFormularioSimple("configuracionEmpresa", "Datos generales de la empresa")
        ' These Kepler keys are registered whatever the module flags are.
        AsegurarPermisoFormularioSimple("keplerBonoCajeros", "Bono de cajeros (Kepler)")
        AsegurarPermisoFormularioSimple("keplerVinculos", "Vínculos de cajeros y conceptos (Kepler)")
        AsegurarPermisoFormularioSimple("keplerConexion", "Conexión a Kepler")
        If EmpresaConfiguracion.RhHabilitado() Then
            ReactivarFormulariosDeModulo(FormulariosRh)
            AsegurarPermisoFormularioSimple("rhTiposIncidencia", "Tipos de incidencia")
            AsegurarPermisoFormularioSimple("rhDocumentoTipos", "Tipos de documento del expediente")
            AsegurarPermisoFormularioSimple("rhPerfilPuesto", "Perfil del puesto")
            AsegurarPermisoFormularioSimple("rhBancoPreguntas", "Banco de preguntas de entrevista")
            AsegurarPermisoFormularioSimple("rhVacantes", "Vacantes")
            AsegurarPermisoFormularioSimple("rhEntrevista", "Entrevistas de seleccion")
            AsegurarPermisoFormularioSimple("rhEntrevistadores", "Entrevistadores")
            AsegurarPermisoFormularioSimple("rhExpediente", "Expediente digital del empleado")
            AsegurarPermisoFormularioSimple("rhDocumentosPorVencer", "Documentos por vencer")
            AsegurarPermisoFormularioSimple("rhTurnos", "Turnos y horarios")
            AsegurarPermisoFormularioSimple("rhJornadas", "Jornadas (cálculo de asistencia)")
            AsegurarPermisoFormularioSimple("rhAutorizaciones", "Autorizaciones")
            AsegurarPermisoFormularioSimple("rhVacacionesLey", "Vacaciones de ley (saldos)")
            AsegurarPermisoFormularioSimple("rhHistorialLaboral", "Historial laboral (puesto, salario, IMSS)")
            AsegurarPermisoFormularioSimple("rhCreditos", "Créditos y retenciones")
            AsegurarPermisoFormularioSimple("rhBajaFiniquito", "Bajas, finiquito y liquidación")
            AsegurarPermisoFormularioSimple("rhUniformes", "Control de uniformes")
            AsegurarPermisoFormularioSimple("rhMinutas", "Minutas de reuniones y actas")
            AsegurarPermisoFormularioSimple("rhBajaExpediente", "Dar de baja documentos del expediente")
            ' Catalogos base del modulo de RH
            Try
                ' The Using block closes the connection even when seeding throws. Any failure is
                ' swallowed by the empty Catch, so loading continues without the seeded catalogs.
                Using conn As MySqlConnection = variables.ObtenerConexion()
                    conn.Open()
                    modAdminSistema.SembrarTiposIncidenciaBase(conn)
                    modAdminSistema.SembrarDocumentoTiposBase(conn)
                    ' Runs on the same open connection as the two seeding calls before it, so all
                    ' three share one session.
                    modRhVacacionesLey.SembrarEsquemaLey(conn)
                End Using
            Catch
            End Try
        Else
            OcultarFormulariosDeModulo(FormulariosRh)
        End If
        If EmpresaConfiguracion.FiscalHabilitado() Then
            ReactivarFormulariosDeModulo(FormulariosFiscales)
            AsegurarPermisoFormularioSimple("fiscalModulo", "Módulo Fiscal (timbrado de nómina)")
            AsegurarPermisoFormularioSimple("catEmpleadosFiscal", "Catálogo fiscal de empleados")
            AsegurarPermisoFormularioSimple("capturaSbcEmpleado", "Captura de SBC por empleado")
            AsegurarPermisoFormularioSimple("mapeoConceptosFiscal", "Mapeo de conceptos a códigos SAT")
            AsegurarPermisoFormularioSimple("timbrarPrenomina", "Timbrar prenómina")
            AsegurarPermisoFormularioSimple("estadoTimbresFiscal", "Estado de CFDIs (timbres)")
            AsegurarPermisoFormularioSimple("anexoFiscalNomina", "Anexo fiscal de nómina (gravado/exento)")
            AsegurarPermisoFormularioSimple("tablasFiscalesOficiales", "Tablas fiscales oficiales")
        Else
            ' When the fiscal module is off, its forms are hidden and none of the fiscal keys
            ' above are registered.
            OcultarFormulariosDeModulo(FormulariosFiscales)
        End If
        ' System administration keys are registered unconditionally, after the three module
        ' blocks.
        AsegurarPermisoFormularioSimple("temaVisualConfig", "Apariencia del sistema")
        AsegurarPermisoFormularioSimple("frmUsuarios", "Gestión de Usuarios")
        AsegurarPermisoFormularioSimple("bdConfig", "Configuración de base de datos")
        AsegurarPermisoFormularioSimple("respaldoNube", "Respaldo a la nube")
        AsegurarPermisoFormularioSimple("inicializarSistema", "Inicializar sistema (borrado total)")
        AsegurarPermisoFormularioSimple("modulosSistema", "Módulos del sistema")
        ' Asegura el usuario admin y recarga los permisos del perfil administrador
        Try
            ' A separate connection from the HR seeding one, opened only after every key has been
            ' registered.
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                ' The admin user is ensured before the profiles are read, so the profile load can
                ' include that user.
                modSuperadmin.AsegurarUsuarioAdmin(conn)
                ' If this fails, the warning below is shown and loading continues, and later
                ' permission checks use whatever state the session already holds.
                Sesion.cargarPerfiles(conn)
            End Using
        Catch ex As Exception
            MessageBox.Show("No fue posible cargar los permisos del usuario: " & ex.Message, "Sistema", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' El menu de usuarios abre la gestion de usuarios al hacer clic;
        ' se limpian sus items en cada carga.
        UsuariosToolStripMenuItem.DropDownItems.Clear()
        ' Load runs once per form instance, so the click handler is attached once.
        AddHandler UsuariosToolStripMenuItem.Click, AddressOf MenuUsuarios_Click
        ' Prepara la tabla local donde se guarda la apariencia del sistema.
        Try
            ' A failure here is reported but does not stop the rest of the load.
            temaVisualConfig.AsegurarTablaLocal()
        Catch ex As Exception
            MessageBox.Show("No fue posible preparar la tabla de apariencia: " & ex.Message, "Sistema", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' The menu builders run after the profiles are loaded, following permission registration.
        AsegurarMenuConceptosNomina()
        AsegurarMenuReportes()
        AsegurarMenuOrganizado()
        AsegurarIconoPreNomina()
        PruebasConexiónToolStripMenuItem.Visible = False
        ' Hiding the standard tool strip also hides the buttons whose handlers are defined above.
        ToolStrip.Visible = False
        ' ===== MODULO DE APARIENCIA =====
        ' Carga el tema activo y tiñe el shell del MDI (menu y fondo).
        ' Los formularios hijos se tiñen al activarse, mediante MdiChildActivate.
        EmpresaConfiguracion.CargarTemaActivo()
        ' The active theme must be loaded before it is applied to the menu strip and the MDI
        ' background. Child forms are themed later, in MdiChildActivate.
        TemaVisual.AplicarMenuStrip(MenuStrip)
        TemaVisual.AplicarFondoMdi(Me)
        ' Built after cargarPerfiles so that each TienePermiso check sees the loaded profile.
        CrearBarraAccesosRapidos()
        ActualizarBarraEstadoLicencia()
        ' ===== MODULO DE ACTUALIZACION =====
        AgregarMenuActualizacion()
    End Sub

    Private Sub AgregarMenuActualizacion()
        ' The ampersand makes B the keyboard mnemonic for this item.
        Dim mi As New System.Windows.Forms.ToolStripMenuItem("&Buscar actualizaciones...")
        ' The lambda passes this form to the update check when the item is clicked.
        AddHandler mi.Click, Sub() modActualizacionApp.RevisarAPeticion(Me)
        ' Inserting at index 0 puts the item at the top of the Help menu, above any existing
        ' entries.
        HelpMenu.DropDownItems.Insert(0, mi)
    End Sub

    Private Sub ActualizarBarraEstadoLicencia()
        Dim texto As String = EmpresaConfiguracion.ObtenerResumenLicenciaBarraEstado()
        ' If the licence summary is Nothing, empty or whitespace, the label falls back to
        ' "Estado".
        ToolStripStatusLabel.Text = If(String.IsNullOrWhiteSpace(texto), "Estado", texto)
    End Sub

    Private Sub MDIParent1_MdiChildActivate(sender As Object, e As EventArgs) Handles Me.MdiChildActivate
        ' The event also fires when the last child closes, and ActiveMdiChild is Nothing then, so
        ' the check avoids theming a missing form.
        If Me.ActiveMdiChild IsNot Nothing Then
            TemaVisual.AplicarTema(Me.ActiveMdiChild)
        End If
    End Sub

    ''' <summary>Barra de accesos rapidos a los modulos principales, respetando
    ''' los permisos del usuario actual.</summary>
    Private Sub CrearBarraAccesosRapidos()
        ' The bar keeps this fixed colour, and the buttons copy it as their normal and mouse-leave
        ' background.
        Dim fondoBarra = Color.FromArgb(20, 38, 72)
        Dim pnl As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 70,
            .BackColor = fondoBarra,
            .Padding = New Padding(6, 6, 6, 6)
        }
        ' One ToolTip is shared by every button on the bar.
        Dim tt As New System.Windows.Forms.ToolTip() With {.ShowAlways = True}

        ' x is passed ByRef and advanced by 72 for each button actually added. For example, three
        ' allowed buttons land at 8, 80 and 152, and skipped ones leave no gap.
        Dim x As Integer = 8

        AgregarAcceso(pnl, tt, x, "empleados", "Empleados", "catalogoEmpleados",
            Sub() Sesion.AbrirFormularioConPermiso("catalogoEmpleados", New catalogoEmpleados, Me, True))
        AgregarAcceso(pnl, tt, x, "sync", "Sincronizar", "sincronizarRelojes",
            Sub() Sesion.AbrirFormularioConPermiso("sincronizarRelojes", New sincronizarRelojes, Me, True))
        AgregarAcceso(pnl, tt, x, "adelantos", "Adelantos", "adelantosEmpleados",
            Sub() Sesion.AbrirFormularioConPermiso("adelantosEmpleados", New adelantosEmpleados, Me, True))
        AgregarAcceso(pnl, tt, x, "prestamos", "Préstamos", "prestamosEmpleados",
            Sub() Sesion.AbrirFormularioConPermiso("prestamosEmpleados", New prestamosEmpleados, Me, True))
        AgregarAcceso(pnl, tt, x, "vacaciones", "Vacaciones", "vacacionesEmpleados",
            Sub() Sesion.AbrirFormularioConPermiso("vacacionesEmpleados", New vacacionesEmpleados, Me, True))
        AgregarAcceso(pnl, tt, x, "permisos", "Permisos", "permisosEmpleados",
            Sub() Sesion.AbrirFormularioConPermiso("permisosEmpleados", New permisosEmpleados, Me, True))
        AgregarAcceso(pnl, tt, x, "nomina", "Pre-Nómina", "preNomina",
            Sub() Sesion.AbrirFormularioConPermiso("preNomina", New preNomina, Me, True))

        ' The optional buttons follow the same module flags that decided permission registration
        ' in Load.
        If EmpresaConfiguracion.MovilHabilitado() Then
            AgregarAcceso(pnl, tt, x, "movil", "Móvil", "revisionChecadasMoviles",
                Sub() Sesion.AbrirFormularioConPermiso("revisionChecadasMoviles", New revisionChecadasMoviles, Me, True))
        End If

        AgregarAcceso(pnl, tt, x, "asistenciasuc", "Asist. Suc.", "repAsistenciaSucursal",
            Sub() Sesion.AbrirFormularioConPermiso("repAsistenciaSucursal", New repAsistenciaSucursal, Me, True))

        If EmpresaConfiguracion.RhHabilitado() Then
            AgregarAcceso(pnl, tt, x, "expediente", "Expediente", "rhExpediente",
                Sub() Sesion.AbrirFormularioConPermiso("rhExpediente", New rhExpediente, Me, True))
            AgregarAcceso(pnl, tt, x, "minutas", "Minutas", "rhMinutas",
                Sub() Sesion.AbrirFormularioConPermiso("rhMinutas", New rhMinutas, Me, True))
        End If

        ' If the user holds none of the permissions, the unused panel is disposed and nothing is
        ' added to the form.
        If pnl.Controls.Count = 0 Then
            pnl.Dispose()
            Return
        End If

        Me.Controls.Add(pnl)
        ' BringToFront changes the panel's z-order position, which WinForms also uses to order
        ' docking among the top-docked controls such as the menu strip.
        pnl.BringToFront()
    End Sub

    ''' <summary>
    ''' Adds one button to the bar only when the current user holds the given permission key.
    ''' </summary>
    Private Sub AgregarAcceso(pnl As Panel, tt As System.Windows.Forms.ToolTip, ByRef x As Integer,
                              tipo As String, titulo As String, permiso As String, accion As Action)
        ' Solo se agrega el acceso si el usuario actual tiene el permiso.
        If Sesion.TienePermiso(permiso) Then
            ' The panel colour is captured in a local so MouseLeave can restore it after the hover
            ' colour.
            Dim colorBarra = pnl.BackColor
            ' Buttons are 68 pixels wide, and with the 72-pixel step this leaves a 4-pixel gap. At
            ' 58 pixels tall and y = 6, they fit inside the 70-pixel panel, and the icon is drawn
            ' at 26 pixels from the tipo value.
            Dim b As New Button() With {
                .Size = New Size(68, 58),
                .Location = New Point(x, 6),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = colorBarra,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 7.5!),
                .TextAlign = ContentAlignment.BottomCenter,
                .ImageAlign = ContentAlignment.TopCenter,
                .TextImageRelation = TextImageRelation.ImageAboveText,
                .Padding = New Padding(0, 2, 0, 2),
                .Text = titulo,
                .Image = CrearIconoAcceso(tipo, 26),
                .Cursor = Cursors.Hand
            }
            b.FlatAppearance.BorderSize = 0
            tt.SetToolTip(b, titulo)
            ' The click runs the supplied action, which itself calls AbrirFormularioConPermiso, so
            ' the permission is checked again when the button is clicked.
            AddHandler b.Click, Sub(s As Object, ev As EventArgs) accion()
            ' The hover colour is read from TemaVisual.Secundario on each MouseEnter, so it
            ' follows the theme that is current at that moment.
            AddHandler b.MouseEnter, Sub(s As Object, ev As EventArgs) DirectCast(s, Button).BackColor = TemaVisual.Secundario
            AddHandler b.MouseLeave, Sub(s As Object, ev As EventArgs) DirectCast(s, Button).BackColor = colorBarra
            pnl.Controls.Add(b)
            ' Only advanced inside the permission check, so hidden buttons take no horizontal
            ' space.
            x += 72
        End If
    End Sub

End Class
