' Rebuilds the MDI parent's whole menu bar from its menu item fields, regrouping them into
' functional submenus and deciding what the current session sees. Any missing field is first
' created with a Spanish caption. Each submenu is then cleared and refilled in a fixed order, and
' the nested submenus (Empleados, the two Reportes groups and BDConfig) are filled before they are
' attached to their parent. Each item's visibility comes from the session's permissions, while the
' Móvil, Timbrado and Recursos humanos menus also depend on company configuration. The bar is
' rebuilt last and AplicarPermisosAlMenu runs after it.
Partial Public Class MDIParent1
    Inherits System.Windows.Forms.Form

    ' Asegura que los ítems de menú existan y pertenezcan a su
    ' submenú (en vez de flotar sueltos en la barra principal).
    Private Sub AsegurarMenuOrganizado()
        ' Each check leaves an existing item untouched and builds a new one only when the field is
        ' Nothing, so the later Add calls never receive a null item. For an item built here, the
        ' caption passed is the only text it gets in this method.
        If NominaToolStripMenuItem Is Nothing Then NominaToolStripMenuItem = New ToolStripMenuItem("Nómina")
        If MovilToolStripMenuItem Is Nothing Then MovilToolStripMenuItem = New ToolStripMenuItem("Móvil")

        If ConfiguracionEmpresaToolStripMenuItem Is Nothing Then ConfiguracionEmpresaToolStripMenuItem = New ToolStripMenuItem("Datos de la empresa")

        ' The RH items created here are reachable only if the Recursos humanos menu reaches the
        ' bar, which depends on RhHabilitado at the end of the method.
        If RhTiposIncidenciaToolStripMenuItem Is Nothing Then RhTiposIncidenciaToolStripMenuItem = New ToolStripMenuItem("Tipos de incidencia...")
        If RhExpedienteToolStripMenuItem Is Nothing Then RhExpedienteToolStripMenuItem = New ToolStripMenuItem("Expediente del empleado...")
        If RhMinutasToolStripMenuItem Is Nothing Then RhMinutasToolStripMenuItem = New ToolStripMenuItem("Minutas y actas...")
        If RhDocumentosPorVencerToolStripMenuItem Is Nothing Then RhDocumentosPorVencerToolStripMenuItem = New ToolStripMenuItem("Documentos por vencer...")
        If RhDocumentoTiposToolStripMenuItem Is Nothing Then RhDocumentoTiposToolStripMenuItem = New ToolStripMenuItem("Tipos de documento...")

        If RhPerfilPuestoToolStripMenuItem Is Nothing Then RhPerfilPuestoToolStripMenuItem = New ToolStripMenuItem("Perfil del puesto...")
        If RhBancoPreguntasToolStripMenuItem Is Nothing Then RhBancoPreguntasToolStripMenuItem = New ToolStripMenuItem("Banco de preguntas...")
        If RhVacantesToolStripMenuItem Is Nothing Then RhVacantesToolStripMenuItem = New ToolStripMenuItem("Vacantes...")
        If RhEntrevistaToolStripMenuItem Is Nothing Then RhEntrevistaToolStripMenuItem = New ToolStripMenuItem("Entrevistas de seleccion...")
        If RhEntrevistadoresToolStripMenuItem Is Nothing Then RhEntrevistadoresToolStripMenuItem = New ToolStripMenuItem("Entrevistadores...")
        If RhTurnosToolStripMenuItem Is Nothing Then RhTurnosToolStripMenuItem = New ToolStripMenuItem("Turnos y horarios...")
        If RhJornadasToolStripMenuItem Is Nothing Then RhJornadasToolStripMenuItem = New ToolStripMenuItem("Jornadas...")
        If RhAutorizacionesToolStripMenuItem Is Nothing Then RhAutorizacionesToolStripMenuItem = New ToolStripMenuItem("Autorizaciones...")
        If RhVacacionesLeyToolStripMenuItem Is Nothing Then RhVacacionesLeyToolStripMenuItem = New ToolStripMenuItem("Vacaciones de ley...")
        If RhHistorialLaboralToolStripMenuItem Is Nothing Then RhHistorialLaboralToolStripMenuItem = New ToolStripMenuItem("Historial laboral...")
        If RhCreditosToolStripMenuItem Is Nothing Then RhCreditosToolStripMenuItem = New ToolStripMenuItem("Creditos y retenciones...")
        If RhBajaFiniquitoToolStripMenuItem Is Nothing Then RhBajaFiniquitoToolStripMenuItem = New ToolStripMenuItem("Bajas, finiquito y liquidación...")
        If RhUniformesToolStripMenuItem Is Nothing Then RhUniformesToolStripMenuItem = New ToolStripMenuItem("Control de uniformes...")

        ' The fiscal items likewise become reachable only when FiscalHabilitado lets the Timbrado
        ' menu onto the bar.
        If FiscalModuloToolStripMenuItem Is Nothing Then FiscalModuloToolStripMenuItem = New ToolStripMenuItem("Configuración del emisor y CSD...")
        If FiscalCatEmpleadosToolStripMenuItem Is Nothing Then FiscalCatEmpleadosToolStripMenuItem = New ToolStripMenuItem("Catálogo fiscal de empleados...")
        If FiscalCapturaSbcToolStripMenuItem Is Nothing Then FiscalCapturaSbcToolStripMenuItem = New ToolStripMenuItem("Captura de SBC...")
        If FiscalMapeoConceptosToolStripMenuItem Is Nothing Then FiscalMapeoConceptosToolStripMenuItem = New ToolStripMenuItem("Mapeo de conceptos SAT...")
        If FiscalTimbrarPrenominaToolStripMenuItem Is Nothing Then FiscalTimbrarPrenominaToolStripMenuItem = New ToolStripMenuItem("Timbrar prenómina...")
        If FiscalEstadoTimbresToolStripMenuItem Is Nothing Then FiscalEstadoTimbresToolStripMenuItem = New ToolStripMenuItem("Estado de CFDIs...")
        If FiscalTablasOficialesToolStripMenuItem Is Nothing Then FiscalTablasOficialesToolStripMenuItem = New ToolStripMenuItem("Tablas fiscales oficiales...")
        If FiscalAnexoToolStripMenuItem Is Nothing Then FiscalAnexoToolStripMenuItem = New ToolStripMenuItem("Anexo fiscal (guía de gravado/exento)...")
        ' Apariencia goes straight into Sistema, while the five database items from the next line
        ' on are nested under BDConfig, which is itself created by the last check.
        If AparienciaSistemaToolStripMenuItem Is Nothing Then AparienciaSistemaToolStripMenuItem = New ToolStripMenuItem("Apariencia del sistema")
        If EstadoBDToolStripMenuItem Is Nothing Then EstadoBDToolStripMenuItem = New ToolStripMenuItem("Estado de base de datos...")
        If InicializarSistemaToolStripMenuItem Is Nothing Then InicializarSistemaToolStripMenuItem = New ToolStripMenuItem("Inicializar sistema...")
        If CrearBaseDatosToolStripMenuItem Is Nothing Then CrearBaseDatosToolStripMenuItem = New ToolStripMenuItem("Crear base de datos...")
        If RespaldoBDToolStripMenuItem Is Nothing Then RespaldoBDToolStripMenuItem = New ToolStripMenuItem("Respaldar base de datos...")
        If RestaurarBDToolStripMenuItem Is Nothing Then RestaurarBDToolStripMenuItem = New ToolStripMenuItem("Restaurar base de datos...")
        If BDConfigToolStripMenuItem Is Nothing Then BDConfigToolStripMenuItem = New ToolStripMenuItem("BDConfig")

        ' Each collection is cleared before it is filled, so this method can run again without
        ' duplicating items. A ToolStripItem belongs to one owner. The designer's General and
        ' Reportes menus are emptied first: Mono, unlike .NET, keeps an item's old parent when it
        ' is only added to a new collection, and then never paints it nor routes its clicks.
        FileMenu.DropDownItems.Clear()
        ReportesToolStripMenuItem.DropDownItems.Clear()
        ' Help ends up with About and Exit, split by a newly created separator.
        HelpMenu.DropDownItems.Clear()
        HelpMenu.DropDownItems.Add(AboutToolStripMenuItem)
        HelpMenu.DropDownItems.Add(New ToolStripSeparator())
        HelpMenu.DropDownItems.Add(ExitToolStripMenuItem)

        ' The Empleados item is renamed and refilled before it is nested under Nómina by the first
        ' Add below, so Nómina opens with a three-item Empleados submenu.
        EmpleadosToolStripMenuItem1.Text = "Empleados"
        EmpleadosToolStripMenuItem1.DropDownItems.Clear()
        EmpleadosToolStripMenuItem1.DropDownItems.Add(EmpleadosRealToolStripMenuItem1)
        EmpleadosToolStripMenuItem1.DropDownItems.Add(JefesToolStripMenuItem)
        EmpleadosToolStripMenuItem1.DropDownItems.Add(PuestosEmpleadoToolStripMenuItem)

        ' ----- Menú Nómina -----
        NominaToolStripMenuItem.DropDownItems.Clear()
        ' Nómina's order is Empleados, then the concept, rule and variable catalogs, then loans,
        ' advances, vacations and leave, then PreNómina, and finally the Reportes submenu, each
        ' group split by its own new separator.
        NominaToolStripMenuItem.DropDownItems.Add(EmpleadosToolStripMenuItem1)
        NominaToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        NominaToolStripMenuItem.DropDownItems.Add(ConceptosNominaToolStripMenuItem)
        NominaToolStripMenuItem.DropDownItems.Add(ReglasNominaToolStripMenuItem)
        NominaToolStripMenuItem.DropDownItems.Add(VariablesNominaToolStripMenuItem)
        NominaToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        NominaToolStripMenuItem.DropDownItems.Add(PrestamosEmpleadosToolStripMenuItem)
        NominaToolStripMenuItem.DropDownItems.Add(AdelantosEmpleadosToolStripMenuItem)
        NominaToolStripMenuItem.DropDownItems.Add(VacacionesEmpleadosToolStripMenuItem)
        NominaToolStripMenuItem.DropDownItems.Add(PermisosEmpleadosToolStripMenuItem)
        NominaToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        NominaToolStripMenuItem.DropDownItems.Add(PreNominaToolStripMenuItem)


        ' This Reportes item is created lazily at the point where it is filled and attached. Its
        ' caption is the same as the one under Checadores, so the two are told apart only by their
        ' parent menu.
        If ReportesNominaToolStripMenuItem Is Nothing Then ReportesNominaToolStripMenuItem = New ToolStripMenuItem("Reportes")
        ReportesNominaToolStripMenuItem.DropDownItems.Clear()
        ReportesNominaToolStripMenuItem.DropDownItems.Add(ReporteEmpleadosGeneralToolStripMenuItem)
        ReportesNominaToolStripMenuItem.DropDownItems.Add(ReportePrestamosToolStripMenuItem)
        ReportesNominaToolStripMenuItem.DropDownItems.Add(ReporteAdelantosToolStripMenuItem)
        ReportesNominaToolStripMenuItem.DropDownItems.Add(ReporteConceptosNominaToolStripMenuItem)
        NominaToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        NominaToolStripMenuItem.DropDownItems.Add(ReportesNominaToolStripMenuItem)
        ' ----- Menú Checadores -----
        ChecadoresToolStripMenuItem.Text = "Checadores"
        ChecadoresToolStripMenuItem.DropDownItems.Clear()

        ' Both captions are overwritten on every call, so any text given to these two items
        ' elsewhere is replaced here.
        CrudeToolStripMenuItem.Text = "Catálogo de checadores"
        SincronizarChecadoresToolStripMenuItem.Text = "Sincronizar checadas"

        ChecadoresToolStripMenuItem.DropDownItems.Add(CrudeToolStripMenuItem)
        ChecadoresToolStripMenuItem.DropDownItems.Add(SincronizarChecadoresToolStripMenuItem)

        ' The Checadores menu closes with a separator and this Reportes submenu of five attendance
        ' and check-in reports.
        If ReportesChecadoresToolStripMenuItem Is Nothing Then ReportesChecadoresToolStripMenuItem = New ToolStripMenuItem("Reportes")
        ReportesChecadoresToolStripMenuItem.DropDownItems.Clear()
        ReportesChecadoresToolStripMenuItem.DropDownItems.Add(ReporteDeAsistenciaToolStripMenuItem)
        ReportesChecadoresToolStripMenuItem.DropDownItems.Add(AsistenciaPorSucursalToolStripMenuItem)
        ReportesChecadoresToolStripMenuItem.DropDownItems.Add(ChecadasEmpleadoSucursalToolStripMenuItem)
        ReportesChecadoresToolStripMenuItem.DropDownItems.Add(ChecadasPorChecadorToolStripMenuItem)
        ReportesChecadoresToolStripMenuItem.DropDownItems.Add(AperturasSucursalToolStripMenuItem)
        ChecadoresToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        ChecadoresToolStripMenuItem.DropDownItems.Add(ReportesChecadoresToolStripMenuItem)

        ' Móvil holds the review and audit of mobile check-ins and is left ending with a
        ' separator. Whether the menu appears on the bar at all is decided only when the bar is
        ' rebuilt.
        If AuditoriaChecadasMovilesToolStripMenuItem Is Nothing Then AuditoriaChecadasMovilesToolStripMenuItem = New ToolStripMenuItem("Auditoría de checadas")
        MovilToolStripMenuItem.DropDownItems.Clear()
        MovilToolStripMenuItem.DropDownItems.Add(RevisionChecadasMovilesToolStripMenuItem)
        MovilToolStripMenuItem.DropDownItems.Add(AuditoriaChecadasMovilesToolStripMenuItem)
        MovilToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())

        ' ----- Menú Formularios -----
        FormulariosToolStripMenuItem.Text = "Sistema"
        ' The Formularios item is shown with the caption Sistema and starts with company data and
        ' branches. The rest of its content follows in the order of the statements below.
        FormulariosToolStripMenuItem.DropDownItems.Clear()
        FormulariosToolStripMenuItem.DropDownItems.Add(ConfiguracionEmpresaToolStripMenuItem)
        FormulariosToolStripMenuItem.DropDownItems.Add(SucursalesToolStripMenuItem)

        ' Usuarios, permisos y accesos, según los permisos de la sesión
        If AccesosUsuariosToolStripMenuItem Is Nothing Then AccesosUsuariosToolStripMenuItem = New ToolStripMenuItem("Usuarios y últimos accesos")

        ' These three keys go through TienePermiso, while the RH and fiscal items below read
        ' Sesion.Permisos directly. In this method, each result is used only to set Visible.
        Dim verUsuarios As Boolean = Sesion.TienePermiso("frmUsuarios")
        Dim verPermisos As Boolean = Sesion.TienePermiso("permisos")
        Dim verAccesos As Boolean = Sesion.TienePermiso("repUsuariosAccesos")

        Me.UsuariosToolStripMenuItem.Visible = verUsuarios
        Me.GestionPermisosToolStripMenuItem.Visible = verPermisos
        Me.AccesosUsuariosToolStripMenuItem.Visible = verAccesos

        ' The separator and the group are added only when at least one of the three is allowed,
        ' yet all three items are added together and the hidden ones rely on Visible. Example: if
        ' only verPermisos is True, the menu gets the separator, Usuarios (hidden), the permission
        ' manager (visible) and Accesos (hidden). If all three are False, none of them is added.
        If verUsuarios OrElse verPermisos OrElse verAccesos Then
            FormulariosToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
            FormulariosToolStripMenuItem.DropDownItems.Add(UsuariosToolStripMenuItem)
            FormulariosToolStripMenuItem.DropDownItems.Add(GestionPermisosToolStripMenuItem)
            FormulariosToolStripMenuItem.DropDownItems.Add(AccesosUsuariosToolStripMenuItem)
        End If

        ' Cada usuario cambia su propia contraseña
        FormulariosToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        ' Creation and AddHandler share one If, so the Click handler is attached once, when the
        ' item is built. A repeated call finds the field already set and does not stack a second
        ' handler. No permission gates this item here.
        If CambiarMiPasswordToolStripMenuItem Is Nothing Then
            CambiarMiPasswordToolStripMenuItem = New ToolStripMenuItem("Cambiar mi contraseña...")
            AddHandler CambiarMiPasswordToolStripMenuItem.Click, AddressOf CambiarMiPassword_Click
        End If
        FormulariosToolStripMenuItem.DropDownItems.Add(CambiarMiPasswordToolStripMenuItem)
        ' Apariencia is added without any permission check in this method.
        FormulariosToolStripMenuItem.DropDownItems.Add(AparienciaSistemaToolStripMenuItem)

        ' This uses the same create-once pattern, so the item keeps a single Click handler. Its
        ' visibility is recomputed from respaldoNube on every call.
        If RespaldoNubeToolStripMenuItem Is Nothing Then
            RespaldoNubeToolStripMenuItem = New ToolStripMenuItem("Respaldo a la nube...")
            AddHandler RespaldoNubeToolStripMenuItem.Click, AddressOf RespaldoNube_Click
        End If
        Me.RespaldoNubeToolStripMenuItem.Visible = Sesion.TienePermiso("respaldoNube")
        FormulariosToolStripMenuItem.DropDownItems.Add(RespaldoNubeToolStripMenuItem)

        ' This also creates the item and its handler once. Visibility follows modulosSistema each
        ' time the menu is rebuilt.
        If ModulosSistemaToolStripMenuItem Is Nothing Then
            ModulosSistemaToolStripMenuItem = New ToolStripMenuItem("Módulos del sistema...")
            AddHandler ModulosSistemaToolStripMenuItem.Click, AddressOf ModulosSistema_Click
        End If
        Me.ModulosSistemaToolStripMenuItem.Visible = Sesion.TienePermiso("modulosSistema")
        FormulariosToolStripMenuItem.DropDownItems.Add(ModulosSistemaToolStripMenuItem)

        ' The database submenu lists status first, then backup and restore, then create and
        ' initialize.
        BDConfigToolStripMenuItem.DropDownItems.Clear()
        BDConfigToolStripMenuItem.DropDownItems.Add(EstadoBDToolStripMenuItem)
        BDConfigToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        BDConfigToolStripMenuItem.DropDownItems.Add(RespaldoBDToolStripMenuItem)
        BDConfigToolStripMenuItem.DropDownItems.Add(RestaurarBDToolStripMenuItem)
        BDConfigToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        BDConfigToolStripMenuItem.DropDownItems.Add(CrearBaseDatosToolStripMenuItem)
        BDConfigToolStripMenuItem.DropDownItems.Add(InicializarSistemaToolStripMenuItem)
        ' Hiding BDConfig hides its whole submenu, so Inicializar needs both bdConfig and
        ' inicializarSistema to be reachable.
        BDConfigToolStripMenuItem.Visible = Sesion.TienePermiso("bdConfig")
        InicializarSistemaToolStripMenuItem.Visible = Sesion.TienePermiso("inicializarSistema")

        ' BDConfig closes the Sistema menu, after its own separator.
        FormulariosToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        FormulariosToolStripMenuItem.DropDownItems.Add(BDConfigToolStripMenuItem)

        ' ----- Menú Recursos humanos -----
        RhToolStripMenuItem.DropDownItems.Clear()

        ' AndAlso stops at a missing key, so the indexer is read only for keys present in
        ' Permisos. An absent key and a stored False both hide the item.
        RhExpedienteToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhExpediente") AndAlso Sesion.Permisos("rhExpediente")
        RhDocumentosPorVencerToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhDocumentosPorVencer") AndAlso Sesion.Permisos("rhDocumentosPorVencer")

        ' Visibilidad por permiso para los catálogos de RH,
        ' para que un usuario sin el permiso no vea el ítem.
        Me.RhTiposIncidenciaToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhTiposIncidencia") AndAlso Sesion.Permisos("rhTiposIncidencia")
        Me.RhDocumentoTiposToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhDocumentoTipos") AndAlso Sesion.Permisos("rhDocumentoTipos")
        Me.RhPerfilPuestoToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhPerfilPuesto") AndAlso Sesion.Permisos("rhPerfilPuesto")
        Me.RhBancoPreguntasToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhBancoPreguntas") AndAlso Sesion.Permisos("rhBancoPreguntas")
        Me.RhVacantesToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhVacantes") AndAlso Sesion.Permisos("rhVacantes")
        Me.RhEntrevistaToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhEntrevista") AndAlso Sesion.Permisos("rhEntrevista")
        Me.RhEntrevistadoresToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhEntrevistadores") AndAlso Sesion.Permisos("rhEntrevistadores")

        ' Visible is a property of each item, so it holds whether it is set before or after the
        ' Add. The interleaving below only affects readability. The resulting order is Expediente,
        ' Minutas, Vacantes, Entrevista, Entrevistadores, Documentos por vencer, Jornadas,
        ' Autorizaciones, Vacaciones de ley, Historial, Créditos, Bajas and Uniformes.
        RhToolStripMenuItem.DropDownItems.Add(RhExpedienteToolStripMenuItem)
        Me.RhMinutasToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhMinutas") AndAlso Sesion.Permisos("rhMinutas")
        RhToolStripMenuItem.DropDownItems.Add(RhMinutasToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhVacantesToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhEntrevistaToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhEntrevistadoresToolStripMenuItem)
        Me.RhJornadasToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhJornadas") AndAlso Sesion.Permisos("rhJornadas")
        Me.RhTurnosToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhTurnos") AndAlso Sesion.Permisos("rhTurnos")
        RhToolStripMenuItem.DropDownItems.Add(RhDocumentosPorVencerToolStripMenuItem)
        Me.RhAutorizacionesToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhAutorizaciones") AndAlso Sesion.Permisos("rhAutorizaciones")
        Me.RhVacacionesLeyToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhVacacionesLey") AndAlso Sesion.Permisos("rhVacacionesLey")
        Me.RhHistorialLaboralToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhHistorialLaboral") AndAlso Sesion.Permisos("rhHistorialLaboral")
        Me.RhCreditosToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhCreditos") AndAlso Sesion.Permisos("rhCreditos")
        Me.RhBajaFiniquitoToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhBajaFiniquito") AndAlso Sesion.Permisos("rhBajaFiniquito")
        Me.RhUniformesToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("rhUniformes") AndAlso Sesion.Permisos("rhUniformes")
        RhToolStripMenuItem.DropDownItems.Add(RhJornadasToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhAutorizacionesToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhVacacionesLeyToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhHistorialLaboralToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhCreditosToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhBajaFiniquitoToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhUniformesToolStripMenuItem)
        ' The catalogs follow this separator. Turnos is placed among them, even though its
        ' visibility is set next to Jornadas above.
        RhToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        RhToolStripMenuItem.DropDownItems.Add(RhTiposIncidenciaToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhDocumentoTiposToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhPerfilPuestoToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhBancoPreguntasToolStripMenuItem)
        RhToolStripMenuItem.DropDownItems.Add(RhTurnosToolStripMenuItem)

        ' ----- Menú Timbrado -----
        FiscalToolStripMenuItem.DropDownItems.Clear()

        ' The fiscal permission keys don't follow the item names. For example, FiscalCatEmpleados
        ' reads catEmpleadosFiscal and FiscalAnexo reads anexoFiscalNomina, so renaming an item
        ' must not change the key string it tests.
        Me.FiscalModuloToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("fiscalModulo") AndAlso Sesion.Permisos("fiscalModulo")
        Me.FiscalCatEmpleadosToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("catEmpleadosFiscal") AndAlso Sesion.Permisos("catEmpleadosFiscal")
        Me.FiscalCapturaSbcToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("capturaSbcEmpleado") AndAlso Sesion.Permisos("capturaSbcEmpleado")
        Me.FiscalMapeoConceptosToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("mapeoConceptosFiscal") AndAlso Sesion.Permisos("mapeoConceptosFiscal")
        Me.FiscalTimbrarPrenominaToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("timbrarPrenomina") AndAlso Sesion.Permisos("timbrarPrenomina")
        Me.FiscalEstadoTimbresToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("estadoTimbresFiscal") AndAlso Sesion.Permisos("estadoTimbresFiscal")
        Me.FiscalTablasOficialesToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("tablasFiscalesOficiales") AndAlso Sesion.Permisos("tablasFiscalesOficiales")
        Me.FiscalAnexoToolStripMenuItem.Visible = Sesion.Permisos.ContainsKey("anexoFiscalNomina") AndAlso Sesion.Permisos("anexoFiscalNomina")

        ' Timbrado groups setup (emisor, employee catalog, SBC capture, concept mapping), then
        ' stamping and CFDI status, then the annex ahead of the official tables.
        FiscalToolStripMenuItem.DropDownItems.Add(FiscalModuloToolStripMenuItem)
        FiscalToolStripMenuItem.DropDownItems.Add(FiscalCatEmpleadosToolStripMenuItem)
        FiscalToolStripMenuItem.DropDownItems.Add(FiscalCapturaSbcToolStripMenuItem)
        FiscalToolStripMenuItem.DropDownItems.Add(FiscalMapeoConceptosToolStripMenuItem)
        FiscalToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        FiscalToolStripMenuItem.DropDownItems.Add(FiscalTimbrarPrenominaToolStripMenuItem)
        FiscalToolStripMenuItem.DropDownItems.Add(FiscalEstadoTimbresToolStripMenuItem)
        FiscalToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        FiscalToolStripMenuItem.DropDownItems.Add(FiscalAnexoToolStripMenuItem)
        FiscalToolStripMenuItem.DropDownItems.Add(FiscalTablasOficialesToolStripMenuItem)

        ' ----- Menú Kepler -----
        KeplerToolStripMenuItem.DropDownItems.Clear()
        ' Kepler items get no permission-based visibility in this method, and the Kepler menu is
        ' added to the bar unconditionally.
        KeplerToolStripMenuItem.DropDownItems.Add(KeplerBonoCajerosToolStripMenuItem)
        KeplerToolStripMenuItem.DropDownItems.Add(New ToolStripSeparator())
        KeplerToolStripMenuItem.DropDownItems.Add(KeplerVinculosToolStripMenuItem)
        KeplerToolStripMenuItem.DropDownItems.Add(KeplerConexionToolStripMenuItem)

        ' ----- Barra principal: solo los bloques funcionales -----
        Dim ed As String = EmpresaConfiguracion.ObtenerEdicion()
        ' The edition is read before the bar is cleared. Clearing MenuStrip.Items drops every
        ' top-level menu not re-added below, which keeps General and the old Reportes menu off the
        ' bar.
        MenuStrip.Items.Clear()
        MenuStrip.Items.Add(ChecadoresToolStripMenuItem)
        ' Móvil appears when the module flag is on or when the edition equals MOVIL. Example: with
        ' MovilHabilitado False and edition MOVIL, the menu still shows.
        If EmpresaConfiguracion.MovilHabilitado() OrElse ed = "MOVIL" Then
            MenuStrip.Items.Add(MovilToolStripMenuItem)
        End If
        MenuStrip.Items.Add(NominaToolStripMenuItem)
        ' Timbrado and Recursos humanos depend only on company flags here. When a flag is off, the
        ' whole menu is absent, whatever Visible values its items received above.
        If EmpresaConfiguracion.FiscalHabilitado() Then MenuStrip.Items.Add(FiscalToolStripMenuItem)
        If EmpresaConfiguracion.RhHabilitado() Then MenuStrip.Items.Add(RhToolStripMenuItem)
        MenuStrip.Items.Add(KeplerToolStripMenuItem)
        MenuStrip.Items.Add(FormulariosToolStripMenuItem)
        ' The final order is Checadores, Móvil, Nómina, Timbrado, Recursos humanos, Kepler,
        ' Sistema and Help, minus any menu skipped by its flag.
        MenuStrip.Items.Add(HelpMenu)

        ' This is called only after every submenu and the bar have been rebuilt, so it sees the
        ' final menu tree. If it were called earlier, the Clear and Add calls above would run
        ' after it.
        AplicarPermisosAlMenu()
    End Sub
End Class
