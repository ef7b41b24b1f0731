' Provides the click handlers behind the main MDI window's menus and toolbar, and draws toolbar
' images and fills in menu entries at run time. Most handlers pass a permission key and a newly
' built form to Sesion.AbrirFormularioConPermiso, with this window as parent. Two dialogs check
' Sesion.TienePermiso themselves and open modally instead. Several other entries all call
' MostrarFormularioRetirado. AsegurarIconoPreNomina and AsegurarMenuConceptosNomina create
' controls only while their fields are still Nothing. Because those fields have Handles clauses,
' assigning new instances attaches the matching click handlers in this class.
Partial Public Class MDIParent1
    Inherits System.Windows.Forms.Form

    ' ICONO PARA ACCESOS RÁPIDOS (DERIVADO DE tipo)
    Private Function CrearIconoAcceso(tipo As String, sz As Integer) As Bitmap
        ' Maps a key to one character of the Segoe MDL2 Assets font, then draws it white and
        ' centred on a transparent square bitmap of side sz. The caller owns the returned bitmap
        ' and must dispose it.
        Dim glyph As String
        ' ToLower makes the match case-insensitive, so "Nomina" and "NOMINA" both hit the same
        ' case. A Nothing tipo throws NullReferenceException here, before any drawing.
        Select Case tipo.ToLower()
            Case "empleados" : glyph = ChrW(&HE716)
            Case "asistencia" : glyph = ChrW(&HE787)
            Case "asistenciasuc" : glyph = ChrW(&HE8D7)
            Case "checadas" : glyph = ChrW(&HE9D2)
            Case "checadores" : glyph = ChrW(&HE7EF)
            Case "sync" : glyph = ChrW(&HE895)
            Case "nomina" : glyph = ChrW(&HE8A5)
            Case "prestamos" : glyph = ChrW(&HE8A1)
            Case "adelantos" : glyph = ChrW(&HE8D4)
            Case "vacaciones" : glyph = ChrW(&HE706)
            Case "permisos" : glyph = ChrW(&HE73E)
            Case "expediente" : glyph = ChrW(&HE8B7)
            Case "minutas" : glyph = ChrW(&HE70F)
            Case "sucursales" : glyph = ChrW(&HE825)
            Case "config" : glyph = ChrW(&HE713)
            Case "movil" : glyph = ChrW(&HE780)
            ' Any unrecognised key falls back to the same character as "nomina", so a misspelt key
            ' still yields an icon rather than an error.
            Case Else : glyph = ChrW(&HE8A5)
        End Select

        ' 32bpp ARGB keeps an alpha channel, so the cleared background stays see-through when the
        ' icon sits on a coloured toolbar.
        Dim bmp As New Bitmap(sz, sz, System.Drawing.Imaging.PixelFormat.Format32bppArgb)

        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            ' Anti-aliased text smooths the glyph edges against the transparent background;
            ' without it the small glyph renders jagged.
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

            ' The font is sized in pixels at sz - 2, leaving a one-pixel margin on each side. For
            ' example, sz = 24 gives a 22-pixel glyph inside a 24×24 square. An sz of 2 or less
            ' gives a non-positive size, which the Font constructor rejects with an exception.
            Using f As New Font("Segoe MDL2 Assets", sz - 2, FontStyle.Regular, GraphicsUnit.Pixel)
                Using b As New SolidBrush(Color.White)
                    Dim sf As New StringFormat() With {
                        .Alignment = StringAlignment.Center,
                        .LineAlignment = StringAlignment.Center
                    }
                    ' Centre alignment on both axes inside the full sz×sz rectangle places the
                    ' glyph in the middle whatever its own width.
                    g.DrawString(glyph, f, b, New RectangleF(0, 0, sz, sz), sf)
                End Using
            End Using
        End Using

        ' The Graphics, font and brush are released by their Using blocks before this point. The
        ' bitmap is returned undisposed.
        Return bmp
    End Function

    ''' <summary>
    ''' Several menu entries share this one call to MostrarFormularioRetirado, so they all behave
    ''' the same. A change in that routine affects each of them.
    ''' </summary>
    Private Sub ReportePagosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub AltaInventarioToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub AltaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub ConsultaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub ToolStripButton3_Click_1(sender As Object, e As EventArgs) Handles ToolStripButton3.Click
        MostrarFormularioRetirado()
    End Sub

    Private Sub MDIParent1_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Application.Exit()
    End Sub

    Private Sub AltaUsuariosToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub AltaFormulariosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' The form is built as an argument, so its constructor runs before
        ' AbrirFormularioConPermiso is entered, whatever that call then decides. The first string
        ' is the permission key; the same key is used by the other handler that opens
        ' altaFormularios.
        Sesion.AbrirFormularioConPermiso("altaFormularios", New altaFormularios, Me, True)
    End Sub

    Private Sub AltaPermisosToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub AltaToolStripMenuItem1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub ModificarToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub ReportePagosConsolidadosToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub ReporteClientesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub ClientesAltaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub ClientesModificaciónToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
        ' The shared variables.idcliente is cleared only after MostrarFormularioRetirado returns,
        ' so that routine still sees any value set beforehand.
        variables.idcliente = ""
    End Sub

    Private Sub GestionPermisosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GestionPermisosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("permisos", New permisos, Me, True)
    End Sub

    Private Sub RespaldoNube_Click(sender As Object, e As EventArgs)
        ' The permission is checked before the dialog is constructed. A denied user gets only the
        ' warning, and frmRespaldoNubeConfig is never created.
        If Not Sesion.TienePermiso("respaldoNube") Then
            MessageBox.Show("No tienes permiso para abrir Respaldo a la nube (respaldoNube)." & Environment.NewLine & Environment.NewLine &
                            "Pídeselo a quien administre el sistema.",
                            "Acceso denegado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' ShowDialog with Me as owner blocks this window until the dialog closes. Using then
        ' disposes it, so each click builds a fresh instance.
        Using dlg As New frmRespaldoNubeConfig()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ModulosSistema_Click(sender As Object, e As EventArgs)
        ' Same pattern as the cloud-backup handler: check "modulosSistema", warn and return on
        ' denial, otherwise show the dialog modally and dispose it on close.
        If Not Sesion.TienePermiso("modulosSistema") Then
            MessageBox.Show("No tienes permiso para abrir Módulos del sistema (modulosSistema)." & Environment.NewLine & Environment.NewLine &
                            "Pídeselo a quien administre el sistema.",
                            "Acceso denegado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using dlg As New modulosSistema()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub CambiarMiPassword_Click(sender As Object, e As EventArgs)
        ' No TienePermiso call comes before this dialog. It opens modally and is disposed when
        ' closed.
        Using dlg As New cambiarMiPassword()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AccesosUsuariosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AccesosUsuariosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repUsuariosAccesos", New repUsuariosAccesos, Me, True)
    End Sub

    Private Sub SucursalesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SucursalesToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("crudSucursales", New crudSucursales, Me, True)
    End Sub

    Private Sub AltaUsuariosToolStripMenuItem1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub ModificarContrasenaUsuariosToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub AltaRutasComunidadesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub PruebasConexiónToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PruebasConexiónToolStripMenuItem.Click
        MostrarFormularioRetirado()
    End Sub

    Private Sub ReportePagosSimpleToolStripMenuItem_Click(sender As Object, e As EventArgs)
        MostrarFormularioRetirado()
    End Sub

    Private Sub CrudeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CrudeToolStripMenuItem.Click
        ' The menu item's name and the permission key differ; the key "altaChecadores" is what the
        ' permission call receives, not the item name.
        Sesion.AbrirFormularioConPermiso("altaChecadores", New altaChecadores, Me, True)
    End Sub

    Private Sub EmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EmpleadosToolStripMenuItem.Click
        ' "syncEmpleadosChecador" is also the key of EmpleadosToolStripMenuItem2. Both entries
        ' must keep the same key for the permission to apply equally to either.
        Sesion.AbrirFormularioConPermiso("syncEmpleadosChecador", New syncEmpleadosChecador, Me, True)
    End Sub

    Private Sub HomologacionEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HomologacionEmpleadosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("homologarEmpleados", New homologarEmpleados, Me, True)
    End Sub

    Private Sub EmpleadosRealToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EmpleadosRealToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("catalogoEmpleados", New catalogoEmpleados, Me, True)
    End Sub

    Private Sub ReporteHomologadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteHomologadosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repHomologacionEmpleados", New repHomologacionEmpleados, Me, True)
    End Sub

    Private Sub SincronizarChecadoresToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SincronizarChecadoresToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("sincronizarRelojes", New sincronizarRelojes, Me, True)
    End Sub

    Private Sub ReporteAsistenciaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Uses the same "repAsistencia" key and form as
        ' ReporteDeAsistenciaToolStripMenuItem_Click, so one permission governs both entries.
        Sesion.AbrirFormularioConPermiso("repAsistencia", New repAsistencia, Me, True)
    End Sub

    Private Sub AltaFormulariosToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles AltaFormulariosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("altaFormularios", New altaFormularios, Me, True)
    End Sub

    Private Sub ModificacionFormulariosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ModificacionFormulariosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("modFormularios", New modFormularios, Me, True)
    End Sub

    Private Sub MenuUsuarios_Click(sender As Object, e As EventArgs)
        Sesion.AbrirFormularioConPermiso("frmUsuarios", New frmUsuarios, Me, True)
    End Sub

    Private Sub ReporteDeAsistenciaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteDeAsistenciaToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repAsistencia", New repAsistencia, Me, True)
    End Sub

    Private Sub AsistenciaPorSucursalToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AsistenciaPorSucursalToolStripMenuItem.Click
        ' Report screens follow one pattern: the form's class name is also its permission key, and
        ' it opens as a child of this window.
        Sesion.AbrirFormularioConPermiso("repAsistenciaSucursal", New repAsistenciaSucursal(), Me, True)
    End Sub

    Private Sub AperturasSucursalToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AperturasSucursalToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repAperturasSucursal", New repAperturasSucursal(), Me, True)
    End Sub

    Private Sub ChecadasEmpleadoSucursalToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChecadasEmpleadoSucursalToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repChecadasEmpleadoSucursal", New repChecadasEmpleadoSucursal(), Me, True)
    End Sub

    Private Sub ChecadasPorChecadorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChecadasPorChecadorToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repChecadasPorChecador", New repChecadasPorChecador(), Me, True)
    End Sub

    Private Sub ReportePrestamosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReportePrestamosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repPrestamosEmpleados", New repPrestamosEmpleados(), Me, True)
    End Sub

    Private Sub ReporteAdelantosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteAdelantosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repAdelantosEmpleados", New repAdelantosEmpleados(), Me, True)
    End Sub

    Private Sub ReporteConceptosNominaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteConceptosNominaToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repConceptosNominaGanados", New repConceptosNominaGanados(), Me, True)
    End Sub

    Private Sub ReporteEmpleadosGeneralToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteEmpleadosGeneralToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repEmpleadosGeneral", New repEmpleadosGeneral(), Me, True)
    End Sub

    Private Sub ToolStrip_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ToolStrip.ItemClicked
    End Sub

    Private Sub EmpleadosToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles EmpleadosToolStripMenuItem2.Click
        ' Duplicate of EmpleadosToolStripMenuItem_Click, reached from a second menu position.
        ' Keeping the key identical keeps both entries under one permission.
        Sesion.AbrirFormularioConPermiso("syncEmpleadosChecador", New syncEmpleadosChecador(), Me, True)
    End Sub

    Private Sub JefesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles JefesToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("crudJefes", New crudJefes(), Me, True)
    End Sub

    Private Sub HomologaciónEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HomologaciónEmpleadosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("homologarEmpleados", New homologarEmpleados(), Me, True)
    End Sub

    Private Sub EmpleadosRealToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles EmpleadosRealToolStripMenuItem1.Click
        Sesion.AbrirFormularioConPermiso("catalogoEmpleados", New catalogoEmpleados(), Me, True)
    End Sub

    Private Sub ReporteHomologacionEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteHomologacionEmpleadosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repHomologacionEmpleados", New repHomologacionEmpleados(), Me, True)
    End Sub

    Private Sub ConceptosNominaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConceptosNominaToolStripMenuItem.Click
        ' Its menu item may be created at run time by AsegurarMenuConceptosNomina. Assigning that
        ' field attaches this handler through its Handles clause.
        Sesion.AbrirFormularioConPermiso("crudConceptosNomina", New crudConceptosNomina(), Me, True)
    End Sub

    Private Sub PrestamosEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PrestamosEmpleadosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("prestamosEmpleados", New prestamosEmpleados(), Me, True)
    End Sub

    Private Sub AdelantosEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AdelantosEmpleadosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("adelantosEmpleados", New adelantosEmpleados(), Me, True)
    End Sub

    Private Sub VacacionesEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles VacacionesEmpleadosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("vacacionesEmpleados", New vacacionesEmpleados(), Me, True)
    End Sub

    Private Sub PermisosEmpleadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PermisosEmpleadosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("permisosEmpleados", New permisosEmpleados(), Me, True)
    End Sub

    Private Sub PuestosEmpleadoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PuestosEmpleadoToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("crudPuestosEmpleado", New crudPuestosEmpleado(), Me, True)
    End Sub

    Private Sub ReglasNominaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReglasNominaToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("crudReglasNomina", New crudReglasNomina(), Me, True)
    End Sub

    Private Sub VariablesNominaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles VariablesNominaToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("crudVariablesNomina", New crudVariablesNomina(), Me, True)
    End Sub

    Private Sub PreNominaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PreNominaToolStripMenuItem.Click
        ' The menu item and the toolbar button below both open preNomina under the "preNomina"
        ' key.
        Sesion.AbrirFormularioConPermiso("preNomina", New preNomina(), Me, True)
    End Sub

    Private Sub KeplerBonoCajerosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles KeplerBonoCajerosToolStripMenuItem.Click
        ' Here the permission key differs from the form class name, so renaming frmBonoCajeros
        ' does not change which permission governs it.
        Sesion.AbrirFormularioConPermiso("keplerBonoCajeros", New frmBonoCajeros(), Me, True)
    End Sub

    Private Sub KeplerVinculosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles KeplerVinculosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("keplerVinculos", New frmVinculosKepler(), Me, True)
    End Sub

    Private Sub KeplerConexionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles KeplerConexionToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("keplerConexion", New frmConexionKepler(), Me, True)
    End Sub

    Private Sub PreNominaToolStripButton_Click(sender As Object, e As EventArgs) Handles PreNominaToolStripButton.Click
        ' Handles clicks on the toolbar button that AsegurarIconoPreNomina may create. The
        ' WithEvents assignment there hooks this method automatically.
        Sesion.AbrirFormularioConPermiso("preNomina", New preNomina(), Me, True)
    End Sub

    Private Sub AsegurarIconoPreNomina()

        ' Creating the button only while the field is Nothing makes repeated calls harmless.
        ' Without the check, each call would add another separator and button.
        If PreNominaToolStripButton Is Nothing Then

            PreNominaToolStripButton = New ToolStripButton()
            PreNominaToolStripButton.DisplayStyle = ToolStripItemDisplayStyle.Image
            ' The image comes from CrearImagenPreNomina and is shown alone, with no caption,
            ' because of the Image display style. Text and ToolTipText supply the hover label.
            PreNominaToolStripButton.Image = CrearImagenPreNomina()
            PreNominaToolStripButton.ImageTransparentColor = Color.Magenta
            PreNominaToolStripButton.Name = "PreNominaToolStripButton"
            ' A 24×24 button leaves room around the 20×20 image that CrearImagenPreNomina draws.
            PreNominaToolStripButton.Size = New Size(24, 24)
            PreNominaToolStripButton.Text = "Prenomina"
            PreNominaToolStripButton.ToolTipText = "Prenomina"
            ' The separator is added first so it sits between the existing toolbar items and the
            ' new button at the end of the strip.
            ToolStrip.Items.Add(New ToolStripSeparator())
            ToolStrip.Items.Add(PreNominaToolStripButton)
        End If
    End Sub

    Private Function CrearImagenPreNomina() As Image
        ' Bitmap(width, height) defaults to 32bpp ARGB, so the transparent clear below survives.
        Dim bmp As New Bitmap(20, 20)

        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            Using fondo As New SolidBrush(Color.FromArgb(43, 132, 210))
                ' The document body starts at (3,2) and is 14 wide and 16 tall, covering pixels
                ' 3–16 across and 2–17 down.
                g.FillRectangle(fondo, 3, 2, 14, 16)
            End Using

            Using borde As New Pen(Color.FromArgb(20, 82, 145), 1)
                ' DrawRectangle with the same numbers spans one extra pixel, x 3–17 and y 2–18, so
                ' the outline frames the fill just outside its right and bottom edges.
                g.DrawRectangle(borde, 3, 2, 14, 16)
            End Using

            Using lineas As New Pen(Color.White, 2)
                ' Two 2-pixel white strokes from x 6 to 14, at y 6 and y 10, sit inside the blue
                ' body as text lines.
                g.DrawLine(lineas, 6, 6, 14, 6)
                g.DrawLine(lineas, 6, 10, 14, 10)
            End Using

            Using circulo As New SolidBrush(Color.FromArgb(46, 180, 90))
                ' The 8×8 circle at (10,11) reaches x 18 and y 19, overlapping the body's
                ' lower-right corner. It is drawn after the body so it lies on top.
                g.FillEllipse(circulo, 10, 11, 8, 8)
            End Using

            Using fuente As New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Pixel)
                Using texto As New SolidBrush(Color.White)
                    ' The dollar sign is drawn last, in 7-pixel bold at (11,11), so it lands
                    ' inside the green circle and stays visible.
                    g.DrawString("$", fuente, texto, 11, 11)
                End Using
            End Using
        End Using

        Return bmp
    End Function

    Private Sub AsegurarMenuConceptosNomina()
        ' These five captions are set unconditionally, so these menu fields must already hold
        ' items. A Nothing field here throws NullReferenceException before the checks below run.
        EmpleadosToolStripMenuItem2.Text = "Sincronizar empleados"
        JefesToolStripMenuItem.Text = "Jefes"
        HomologaciónEmpleadosToolStripMenuItem.Text = "Homologacion de empleados"
        EmpleadosRealToolStripMenuItem1.Text = "Catalogo de empleados"
        ReporteHomologacionEmpleadosToolStripMenuItem.Text = "Reporte de homologacion"

        ' Each remaining item is created only if its field is still Nothing, with the caption
        ' given here. An item that already exists keeps its current text. Assigning the field
        ' attaches that item's Click handler through its Handles clause.
        If ConceptosNominaToolStripMenuItem Is Nothing Then
            ConceptosNominaToolStripMenuItem = New ToolStripMenuItem("Bonos y deducciones")
        End If

        If PrestamosEmpleadosToolStripMenuItem Is Nothing Then
            PrestamosEmpleadosToolStripMenuItem = New ToolStripMenuItem("Prestamos")
        End If

        If AdelantosEmpleadosToolStripMenuItem Is Nothing Then
            AdelantosEmpleadosToolStripMenuItem = New ToolStripMenuItem("Adelantos")
        End If

        If VacacionesEmpleadosToolStripMenuItem Is Nothing Then
            VacacionesEmpleadosToolStripMenuItem = New ToolStripMenuItem("Vacaciones")
        End If

        If PermisosEmpleadosToolStripMenuItem Is Nothing Then
            PermisosEmpleadosToolStripMenuItem = New ToolStripMenuItem("Permisos")
        End If

        If PuestosEmpleadoToolStripMenuItem Is Nothing Then
            PuestosEmpleadoToolStripMenuItem = New ToolStripMenuItem("Puestos")
        End If

        If ReglasNominaToolStripMenuItem Is Nothing Then
            ReglasNominaToolStripMenuItem = New ToolStripMenuItem("Reglas de nomina")
        End If

        If VariablesNominaToolStripMenuItem Is Nothing Then
            VariablesNominaToolStripMenuItem = New ToolStripMenuItem("Variables de nomina")
        End If

        ' Prenomina is the last of the nine items checked. Its handler opens the same form and key
        ' as the toolbar button.
        If PreNominaToolStripMenuItem Is Nothing Then
            PreNominaToolStripMenuItem = New ToolStripMenuItem("Prenomina")
        End If
    End Sub

End Class
