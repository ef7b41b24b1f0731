' Builds part of the main MDI window's menu behaviour: it decides which menu entries are shown,
' opens the forms behind them, gates the database-administration actions, and adds or switches off
' form and permission rows in MySQL. AplicarPermisosAlMenu pairs each menu item with a permission
' key and sets its visibility from Sesion.TienePermiso, then tidies separators and hides parent
' menus left with no usable entries. Each click handler checks an EmpresaConfiguracion module flag
' where it has one, then passes a new form and the same key to Sesion.AbrirFormularioConPermiso.
' The shared state is Sesion.Permisos, the session's map from form name to permission flag, which
' the module and permission-seeding helpers edit and the database handlers read directly.
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Web
Imports System.Net.Mail
Imports System.Drawing.Imaging
Partial Public Class MDIParent1
    Inherits System.Windows.Forms.Form

    Private Sub AplicarPermisosAlMenu()
        ' Each key must match a formularios.nombre_formulario value, and it is the same string the
        ' item's click handler passes to AbrirFormularioConPermiso. A menu item missing from this
        ' list keeps the visibility the designer gave it.
        Dim menuPermisos As New List(Of Tuple(Of ToolStripMenuItem, String)) From {
            Tuple.Create(EmpleadosRealToolStripMenuItem1, "catalogoEmpleados"),
            Tuple.Create(JefesToolStripMenuItem, "crudJefes"),
            Tuple.Create(PuestosEmpleadoToolStripMenuItem, "crudPuestosEmpleado"),
            Tuple.Create(CrudeToolStripMenuItem, "altaChecadores"),
            Tuple.Create(SincronizarChecadoresToolStripMenuItem, "sincronizarRelojes"),
            Tuple.Create(ReporteDeAsistenciaToolStripMenuItem, "repAsistencia"),
            Tuple.Create(AsistenciaPorSucursalToolStripMenuItem, "repAsistenciaSucursal"),
            Tuple.Create(ChecadasEmpleadoSucursalToolStripMenuItem, "repChecadasEmpleadoSucursal"),
            Tuple.Create(ChecadasPorChecadorToolStripMenuItem, "repChecadasPorChecador"),
            Tuple.Create(AperturasSucursalToolStripMenuItem, "repAperturasSucursal"),
            Tuple.Create(ReportePrestamosToolStripMenuItem, "repPrestamosEmpleados"),
            Tuple.Create(ReporteAdelantosToolStripMenuItem, "repAdelantosEmpleados"),
            Tuple.Create(ReporteConceptosNominaToolStripMenuItem, "repConceptosNominaGanados"),
            Tuple.Create(ReporteEmpleadosGeneralToolStripMenuItem, "repEmpleadosGeneral"),
            Tuple.Create(ConceptosNominaToolStripMenuItem, "crudConceptosNomina"),
            Tuple.Create(ReglasNominaToolStripMenuItem, "crudReglasNomina"),
            Tuple.Create(VariablesNominaToolStripMenuItem, "crudVariablesNomina"),
            Tuple.Create(PrestamosEmpleadosToolStripMenuItem, "prestamosEmpleados"),
            Tuple.Create(AdelantosEmpleadosToolStripMenuItem, "adelantosEmpleados"),
            Tuple.Create(VacacionesEmpleadosToolStripMenuItem, "vacacionesEmpleados"),
            Tuple.Create(PermisosEmpleadosToolStripMenuItem, "permisosEmpleados"),
            Tuple.Create(RhTiposIncidenciaToolStripMenuItem, "rhTiposIncidencia"),
            Tuple.Create(RhExpedienteToolStripMenuItem, "rhExpediente"),
            Tuple.Create(RhMinutasToolStripMenuItem, "rhMinutas"),
            Tuple.Create(RhDocumentosPorVencerToolStripMenuItem, "rhDocumentosPorVencer"),
            Tuple.Create(RhDocumentoTiposToolStripMenuItem, "rhDocumentoTipos"),
            Tuple.Create(RhPerfilPuestoToolStripMenuItem, "rhPerfilPuesto"),
            Tuple.Create(RhBancoPreguntasToolStripMenuItem, "rhBancoPreguntas"),
            Tuple.Create(RhVacantesToolStripMenuItem, "rhVacantes"),
            Tuple.Create(RhEntrevistaToolStripMenuItem, "rhEntrevista"),
            Tuple.Create(RhEntrevistadoresToolStripMenuItem, "rhEntrevistadores"),
            Tuple.Create(RhTurnosToolStripMenuItem, "rhTurnos"),
            Tuple.Create(RhJornadasToolStripMenuItem, "rhJornadas"),
            Tuple.Create(RhAutorizacionesToolStripMenuItem, "rhAutorizaciones"),
            Tuple.Create(RhVacacionesLeyToolStripMenuItem, "rhVacacionesLey"),
            Tuple.Create(RhHistorialLaboralToolStripMenuItem, "rhHistorialLaboral"),
            Tuple.Create(RhCreditosToolStripMenuItem, "rhCreditos"),
            Tuple.Create(RhBajaFiniquitoToolStripMenuItem, "rhBajaFiniquito"),
            Tuple.Create(RhUniformesToolStripMenuItem, "rhUniformes"),
            Tuple.Create(PreNominaToolStripMenuItem, "preNomina"),
            Tuple.Create(KeplerBonoCajerosToolStripMenuItem, "keplerBonoCajeros"),
            Tuple.Create(KeplerVinculosToolStripMenuItem, "keplerVinculos"),
            Tuple.Create(KeplerConexionToolStripMenuItem, "keplerConexion"),
            Tuple.Create(RevisionChecadasMovilesToolStripMenuItem, "revisionChecadasMoviles"),
            Tuple.Create(AuditoriaChecadasMovilesToolStripMenuItem, "auditoriaChecadasMoviles"),
            Tuple.Create(ConfiguracionEmpresaToolStripMenuItem, "configuracionEmpresa"),
            Tuple.Create(SucursalesToolStripMenuItem, "crudSucursales"),
            Tuple.Create(AparienciaSistemaToolStripMenuItem, "temaVisualConfig"),
            Tuple.Create(ModulosSistemaToolStripMenuItem, "modulosSistema")
        }

        For Each item In menuPermisos
            ' Some fields can still be Nothing here, for example report items that
            ' AsegurarMenuReportes creates only when the designer left them unset, so they are
            ' skipped instead of throwing.
            If item.Item1 IsNot Nothing Then
                item.Item1.Visible = Sesion.TienePermiso(item.Item2)
            End If
        Next

        ' Order matters: the leaf items are set above, then these submenus are judged from their
        ' children, and only then are the top-level menus judged from the submenus. Running the
        ' top-level pass first would see submenus that are not hidden yet.
        EsconderSubmenuVacio(EmpleadosToolStripMenuItem1)
        EsconderSubmenuVacio(ReportesChecadoresToolStripMenuItem)
        EsconderSubmenuVacio(ReportesNominaToolStripMenuItem)

        For Each item As ToolStripItem In MenuStrip.Items
            Dim menu = TryCast(item, ToolStripMenuItem)
            If menu Is Nothing Then Continue For

            ' Separators are tidied before the visibility test; separators never count as usable
            ' entries, because the test below looks only at ToolStripMenuItem children.
            LimpiarSeparadoresMenu(menu)

            ' Top-level menus with no drop-down items, which act as direct commands, are left as
            ' they are. Any other menu is shown exactly when at least one ToolStripMenuItem child
            ' is Available.
            If menu.DropDownItems.Count > 0 Then
                menu.Visible = menu.DropDownItems.OfType(Of ToolStripMenuItem)().Any(Function(i) i.Available)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the submenu's visibility in both directions, so a submenu hidden earlier comes back
    ''' once a child becomes Available again. Passing Nothing does nothing.
    ''' </summary>
    Private Sub EsconderSubmenuVacio(submenu As ToolStripMenuItem)
        If submenu Is Nothing Then Return
        LimpiarSeparadoresMenu(submenu)
        submenu.Visible = submenu.DropDownItems.OfType(Of ToolStripMenuItem)().Any(Function(i) i.Available)
    End Sub

    ''' <summary>
    ''' Shows a separator only when a visible item comes before it and no separator has been shown
    ''' since that item. Leading separators, runs of separators and a trailing separator all end up
    ''' hidden.
    ''' </summary>
    Private Sub LimpiarSeparadoresMenu(menu As ToolStripMenuItem)
        Dim hayItemsVisibles As Boolean = False
        Dim ultimoSeparadorVisible As ToolStripSeparator = Nothing

        ' Example: [A shown, sep1, sep2, B hidden, sep3, C shown, sep4]. A sets the flag; sep1 is
        ' shown and remembered; sep2 and sep3 are hidden because sep1 is still pending; C clears
        ' the pending separator; sep4 is shown and remembered; after the loop sep4 is hidden. The
        ' result is A, sep1, C.
        For Each child As ToolStripItem In menu.DropDownItems
            Dim separador = TryCast(child, ToolStripSeparator)
            If separador IsNot Nothing Then
                ' The pending separator is the last one shown since the most recent visible item,
                ' and only one is allowed per gap.
                separador.Visible = hayItemsVisibles AndAlso ultimoSeparadorVisible Is Nothing
                If separador.Visible Then
                    ultimoSeparadorVisible = separador
                End If
            Else
                ' Available is read instead of Visible because, for items in a drop-down that is
                ' not open, Visible reads False even when the item is set to show.
                If child.Available Then
                    hayItemsVisibles = True
                    ultimoSeparadorVisible = Nothing
                End If
            End If
        Next

        ' A separator still pending at the end has no visible item after it, so it is hidden.
        If ultimoSeparadorVisible IsNot Nothing Then
            ultimoSeparadorVisible.Visible = False
        End If
    End Sub

    Public Sub RefrescarModuloMovil()
        ' Public entry point that runs the same menu reorganisation as closing the company
        ' configuration form, so code outside this form can trigger it.
        AsegurarMenuOrganizado()
    End Sub

    Private Sub ConfiguracionEmpresaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConfiguracionEmpresaToolStripMenuItem.Click
        Dim frm As New configuracionEmpresa()
        ' Attached before the form is opened, so the menu is reorganised each time this form
        ' closes and reflects any configuration it saved.
        AddHandler frm.FormClosed, Sub(s, args) AsegurarMenuOrganizado()
        Sesion.AbrirFormularioConPermiso("configuracionEmpresa", frm, Me, True)
    End Sub

    '------------------------------------------------------ RECURSOS HUMANOS ---------------------------------------------------------------
    Private Sub RhTiposIncidenciaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhTiposIncidenciaToolStripMenuItem.Click
        ' The module flag is checked before the form is built. When the module is off the click
        ' returns with no message, and no form instance is created, because New runs only in the
        ' call below.
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhTiposIncidencia", New rhTiposIncidencia(), Me, True)
    End Sub
    Private Sub RhExpedienteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhExpedienteToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhExpediente", New rhExpediente(), Me, True)
    End Sub

    Private Sub RhMinutasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhMinutasToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhMinutas", New rhMinutas(), Me, True)
    End Sub

    Private Sub RhDocumentosPorVencerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhDocumentosPorVencerToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhDocumentosPorVencer", New rhDocumentosPorVencer(), Me, True)
    End Sub

    Private Sub RhDocumentoTiposToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhDocumentoTiposToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhDocumentoTipos", New rhDocumentoTipos(), Me, True)
    End Sub

    ''' <summary>
    ''' This handler and the next four open their forms without checking RhHabilitado, so only what
    ''' AbrirFormularioConPermiso checks controls them.
    ''' </summary>
    Private Sub RhPerfilPuestoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhPerfilPuestoToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("rhPerfilPuesto", New rhPerfilPuesto(), Me, True)
    End Sub

    Private Sub RhBancoPreguntasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhBancoPreguntasToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("rhBancoPreguntas", New rhBancoPreguntas(), Me, True)
    End Sub

    Private Sub RhVacantesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhVacantesToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("rhVacantes", New rhVacantes(), Me, True)
    End Sub

    Private Sub RhEntrevistaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhEntrevistaToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("rhEntrevista", New rhEntrevista(), Me, True)
    End Sub

    Private Sub RhEntrevistadoresToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhEntrevistadoresToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("rhEntrevistadores", New rhEntrevistadores(), Me, True)
    End Sub

    Private Sub RhTurnosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhTurnosToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhTurnos", New rhTurnos(), Me, True)
    End Sub

    Private Sub RhJornadasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhJornadasToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhJornadas", New rhJornadas(), Me, True)
    End Sub

    Private Sub RhAutorizacionesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhAutorizacionesToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhAutorizaciones", New rhAutorizaciones(), Me, True)
    End Sub

    Private Sub RhVacacionesLeyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhVacacionesLeyToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhVacacionesLey", New rhVacacionesLey(), Me, True)
    End Sub

    Private Sub RhHistorialLaboralToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhHistorialLaboralToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhHistorialLaboral", New rhHistorialLaboral(), Me, True)
    End Sub

    Private Sub RhCreditosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhCreditosToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhCreditos", New rhCreditos(), Me, True)
    End Sub

    Private Sub RhBajaFiniquitoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhBajaFiniquitoToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhBajaFiniquito", New rhBajaFiniquito(), Me, True)
    End Sub

    Private Sub RhUniformesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RhUniformesToolStripMenuItem.Click
        If Not EmpresaConfiguracion.RhHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("rhUniformes", New rhUniformes(), Me, True)
    End Sub

    '------------------------------------------------------ FISCAL (CFDI 4.0) ---------------------------------------------------------------
    Private Sub FiscalModuloToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FiscalModuloToolStripMenuItem.Click
        ' The fiscal handlers follow the same pattern under FiscalHabilitado. Their keys do not
        ' appear in AplicarPermisosAlMenu, so that method does not set these items' visibility.
        If Not EmpresaConfiguracion.FiscalHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("fiscalModulo", New fiscalModulo(), Me, True)
    End Sub

    Private Sub FiscalCatEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FiscalCatEmpleadosToolStripMenuItem.Click
        If Not EmpresaConfiguracion.FiscalHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("catEmpleadosFiscal", New catEmpleadosFiscal(), Me, True)
    End Sub

    Private Sub FiscalCapturaSbcToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FiscalCapturaSbcToolStripMenuItem.Click
        If Not EmpresaConfiguracion.FiscalHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("capturaSbcEmpleado", New capturaSbcEmpleado(), Me, True)
    End Sub

    Private Sub FiscalMapeoConceptosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FiscalMapeoConceptosToolStripMenuItem.Click
        If Not EmpresaConfiguracion.FiscalHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("mapeoConceptosFiscal", New mapeoConceptosFiscal(), Me, True)
    End Sub

    Private Sub FiscalTimbrarPrenominaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FiscalTimbrarPrenominaToolStripMenuItem.Click
        If Not EmpresaConfiguracion.FiscalHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("timbrarPrenomina", New timbrarPrenomina(), Me, True)
    End Sub

    Private Sub FiscalEstadoTimbresToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FiscalEstadoTimbresToolStripMenuItem.Click
        If Not EmpresaConfiguracion.FiscalHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("estadoTimbresFiscal", New estadoTimbresFiscal(), Me, True)
    End Sub

    Private Sub FiscalTablasOficialesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FiscalTablasOficialesToolStripMenuItem.Click
        If Not EmpresaConfiguracion.FiscalHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("tablasFiscalesOficiales", New tablasFiscalesOficiales(), Me, True)
    End Sub

    Private Sub FiscalAnexoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FiscalAnexoToolStripMenuItem.Click
        If Not EmpresaConfiguracion.FiscalHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("anexoFiscalNomina", New anexoFiscalNomina(), Me, True)
    End Sub

    Private Sub AparienciaSistemaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AparienciaSistemaToolStripMenuItem.Click
        ' This handler has no module flag and depends only on the temaVisualConfig permission.
        Sesion.AbrirFormularioConPermiso("temaVisualConfig", New temaVisualConfig(), Me, True)
    End Sub

#Region "Administración de Base de Datos"
    Private Sub EstadoBDToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EstadoBDToolStripMenuItem.Click
        ' Reads the dictionary directly: a missing key or a False value both deny access, with a
        ' warning shown. OrElse stops the indexer from running when the key is absent, which would
        ' otherwise throw KeyNotFoundException.
        If Not Sesion.Permisos.ContainsKey("bdConfig") OrElse Not Sesion.Permisos("bdConfig") Then
            MessageBox.Show("No tienes permiso para esta función.", "Acceso denegado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        EjecutarEstadoBD()
    End Sub

    Private Sub InicializarSistemaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InicializarSistemaToolStripMenuItem.Click
        ' Unlike the other database actions, this one uses its own key through TienePermiso
        ' instead of the shared bdConfig entry.
        If Not Sesion.TienePermiso("inicializarSistema") Then
            MessageBox.Show("No tienes permiso para esta función.", "Acceso denegado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        EjecutarInicializarSistema()
    End Sub

    Private Sub CrearBaseDatosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CrearBaseDatosToolStripMenuItem.Click
        If Not Sesion.Permisos.ContainsKey("bdConfig") OrElse Not Sesion.Permisos("bdConfig") Then
            MessageBox.Show("No tienes permiso para esta función.", "Acceso denegado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        EjecutarCrearBaseDatos()
    End Sub

    Private Sub RespaldoBDToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RespaldoBDToolStripMenuItem.Click
        If Not Sesion.Permisos.ContainsKey("bdConfig") OrElse Not Sesion.Permisos("bdConfig") Then
            MessageBox.Show("No tienes permiso para esta función.", "Acceso denegado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        EjecutarRespaldoBD()
    End Sub

    Private Sub RestaurarBDToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RestaurarBDToolStripMenuItem.Click
        If Not Sesion.Permisos.ContainsKey("bdConfig") OrElse Not Sesion.Permisos("bdConfig") Then
            MessageBox.Show("No tienes permiso para esta función.", "Acceso denegado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        EjecutarRestaurarBD()
    End Sub
#End Region

    ''' <summary>
    ''' Creates plain captioned items for report fields the designer left as Nothing. These items
    ''' are not added to any menu here, but they give AplicarPermisosAlMenu and the handlers a real
    ''' reference.
    ''' </summary>
    Private Sub AsegurarMenuReportes()
        ' The field appears in a Handles clause, so it is WithEvents; assigning a new item
        ' therefore attaches RevisionChecadasMovilesToolStripMenuItem_Click to that item.
        If RevisionChecadasMovilesToolStripMenuItem Is Nothing Then
            RevisionChecadasMovilesToolStripMenuItem = New ToolStripMenuItem("Revisión de checadas móviles")
        End If
        If ChecadasEmpleadoSucursalToolStripMenuItem Is Nothing Then
            ChecadasEmpleadoSucursalToolStripMenuItem = New ToolStripMenuItem("Checadas por empleado")
        End If
        If ChecadasPorChecadorToolStripMenuItem Is Nothing Then
            ChecadasPorChecadorToolStripMenuItem = New ToolStripMenuItem("Checadas por checador")
        End If
        If AperturasSucursalToolStripMenuItem Is Nothing Then
            AperturasSucursalToolStripMenuItem = New ToolStripMenuItem("Apertura de sucursal")
        End If
        If ReportePrestamosToolStripMenuItem Is Nothing Then
            ReportePrestamosToolStripMenuItem = New ToolStripMenuItem("Préstamos")
        End If
        If ReporteAdelantosToolStripMenuItem Is Nothing Then
            ReporteAdelantosToolStripMenuItem = New ToolStripMenuItem("Adelantos")
        End If
        If ReporteConceptosNominaToolStripMenuItem Is Nothing Then
            ReporteConceptosNominaToolStripMenuItem = New ToolStripMenuItem("Bonos y deducciones ganados/perdidos")
        End If
        If ReporteEmpleadosGeneralToolStripMenuItem Is Nothing Then
            ReporteEmpleadosGeneralToolStripMenuItem = New ToolStripMenuItem("General de empleados")
        End If
    End Sub
    Private Sub RevisionChecadasMovilesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RevisionChecadasMovilesToolStripMenuItem.Click
        ' Both mobile-check handlers stop silently when MovilHabilitado is false.
        If Not EmpresaConfiguracion.MovilHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("revisionChecadasMoviles", New revisionChecadasMoviles(), Me, True)
    End Sub

    Private Sub AuditoriaChecadasMovilesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AuditoriaChecadasMovilesToolStripMenuItem.Click
        If Not EmpresaConfiguracion.MovilHabilitado() Then Return
        Sesion.AbrirFormularioConPermiso("auditoriaChecadasMoviles", New auditoriaChecadasMoviles(), Me, True)
    End Sub


    ''' <summary>
    ''' Sets formularios.activo for a group of forms: 0, the default, switches them off and 1
    ''' switches them back on. A null or empty array returns before any SQL runs, since IN () would
    ''' be invalid SQL.
    ''' </summary>
    Private Sub OcultarFormulariosDeModulo(formularios As String(), Optional activo As Integer = 0)
        Try
            If formularios Is Nothing OrElse formularios.Length = 0 Then Return

            ' Only generated placeholders go into the SQL text. For {"x","y","z"}, lista is
            ' "@f0,@f1,@f2", and each name is bound as a parameter in the loop below, so the names
            ' are never concatenated.
            Dim lista = String.Join(",", formularios.Select(Function(f, idx) "@f" & idx))
            Using conn As MySqlConnection = ObtenerConexion()
                conn.Open()
                ' The forms are flagged inactive. The users' permission rows stay: an inactive form
                ' is left out of every session (cargarPerfiles) and of the permissions screen, and
                ' switching the module back on (activo = 1) returns them as they were.
                Using cmdForm As New MySqlCommand("UPDATE formularios SET activo = @activo WHERE nombre_formulario IN (" & lista & ")", conn)
                    cmdForm.Parameters.AddWithValue("@activo", activo)
                    ' Placeholder @f{idx} is bound to element idx, so it matches the same index
                    ' used when lista was built.
                    For idx As Integer = 0 To formularios.Length - 1
                        cmdForm.Parameters.AddWithValue("@f" & idx, formularios(idx))
                    Next
                    cmdForm.ExecuteNonQuery()
                End Using
            End Using
            ' The session cache is cleared only after the statement succeeds. If anything throws,
            ' the empty Catch leaves the cache unchanged and shows no error.
            If activo = 0 Then
                For Each nombre In formularios
                    Sesion.Permisos.Remove(nombre)
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>A module switched back on: its forms are active again, with the permissions kept.</summary>
    Private Sub ReactivarFormulariosDeModulo(formularios As String())
        ' With activo = 1 the session cache is left alone, so entries removed from Sesion.Permisos
        ' when the module was switched off are not put back by this call.
        OcultarFormulariosDeModulo(formularios, activo:=1)
    End Sub

    ''' <summary>
    ''' Makes sure a form row exists and that user ID 1 has puede_abrir = 1 on it. Both inserts use
    ''' INSERT ... SELECT ... WHERE NOT EXISTS, so calling this again adds no duplicates.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioSimple(nombreFormulario As String, descripcion As String)
        Try
            Using conn As MySqlConnection = ObtenerConexion()
                conn.Open()
                Using cmd As New MySqlCommand("INSERT INTO formularios(nombre_formulario, descripcion) SELECT @nombre, @descripcion WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = @nombre)", conn)
                    cmd.Parameters.Add("@nombre", MySqlDbType.VarString).Value = nombreFormulario
                    cmd.Parameters.Add("@descripcion", MySqlDbType.VarString).Value = descripcion
                    cmd.ExecuteNonQuery()
                End Using
                ' Must run after the first insert, because it looks up the form's id by name; if
                ' the form row were missing, the SELECT would return nothing and no permission
                ' would be added.
                Using cmd As New MySqlCommand("INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) SELECT f.id, 1, 1 FROM formularios f WHERE f.nombre_formulario = @nombre AND NOT EXISTS (SELECT 1 FROM permisos p WHERE p.formulario_id = f.id AND p.usuario_id = 1)", conn)
                    cmd.Parameters.Add("@nombre", MySqlDbType.VarString).Value = nombreFormulario
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' The database grant is for user ID 1 only, so the cached permission is set only when
            ' that user is signed in; the menu then sees the form without reloading permissions.
            If Sesion.UsuarioActualID = 1 Then Sesion.Permisos(nombreFormulario) = True
        Catch
            ' The same cache entry is granted when the database work throws, so user ID 1 sees the
            ' form in this session even if the rows were not written.
            If Sesion.UsuarioActualID = 1 Then Sesion.Permisos(nombreFormulario) = True
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as AsegurarPermisoFormularioSimple("repAsistenciaSucursal", "Asistencia por
    ''' sucursal"), with the name and description written as literals in the SQL.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioAsistenciaSucursal()
        Try
            Using conn As MySqlConnection = ObtenerConexion()
                conn.Open()
                Dim sqlForm As String =
                "INSERT INTO formularios(nombre_formulario, descripcion) SELECT 'repAsistenciaSucursal', 'Asistencia por sucursal' WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'repAsistenciaSucursal')"
                Using cmdForm As New MySqlCommand(sqlForm, conn)
                    cmdForm.ExecuteNonQuery()
                End Using

                ' Must follow the form insert for the same reason as in
                ' AsegurarPermisoFormularioSimple: the id comes from the row that insert
                ' guarantees.
                Dim sqlPerm As String =
                "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) SELECT f.id, 1, 1 FROM formularios f WHERE f.nombre_formulario = 'repAsistenciaSucursal' AND NOT EXISTS (  SELECT 1 FROM permisos p   WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                Using cmdPerm As New MySqlCommand(sqlPerm, conn)
                    cmdPerm.ExecuteNonQuery()
                End Using
            End Using

            If Sesion.UsuarioActualID = 1 Then
                Sesion.Permisos("repAsistenciaSucursal") = True
            End If
        Catch
            If Sesion.UsuarioActualID = 1 Then
                Sesion.Permisos("repAsistenciaSucursal") = True
            End If
        End Try
    End Sub
End Class
