' Captures and tracks selection interviews: a filtered grid of interviews sits on top and an
' editable detail panel below, and the signed interview sheet is stored as a blob in
' rh_entrevistas. Load builds the layout in code, seeds catalogs, fills the vacancy filter and
' panel combos, loads the grid and clears the panel. Choosing a grid row loads that interview
' through CargarFicha. Guardar, Imprimir formato and Digitalizar all go through GuardarEntrevista,
' after which the grid is reloaded and the saved row reselected. The shared flag cargando is
' raised whenever code changes selections itself, so the change handlers skip their reloads, and
' idEntrevistaActual (0 for a new interview) decides between INSERT and UPDATE.
Imports MySql.Data.MySqlClient
Imports System.IO

Public Class rhEntrevista

    ''' <summary>
    ''' Upper limit for a scanned sheet, 8 × 1024 × 1024 = 8,388,608 bytes; btnDigitalizar_Click
    ''' checks it before reading the file into memory.
    ''' </summary>
    Private Const MaxBytesArchivo As Integer = 8 * 1024 * 1024

    ''' <summary>
    ''' Interview shown in the panel; 0 means a new, unsaved one, which makes GuardarEntrevista
    ''' insert and blocks digitalizing or viewing a sheet.
    ''' </summary>
    Private idEntrevistaActual As Integer = 0
    ''' <summary>
    ''' Scan read from disk and not yet saved. Nothing means no new sheet, so an UPDATE leaves the
    ''' stored sheet columns untouched; it is cleared after each successful save and whenever
    ''' another interview is loaded or the panel is cleared.
    ''' </summary>
    Private bytesEscaneo As Byte() = Nothing
    Private nombreEscaneo As String = ""
    ''' <summary>
    ''' Raised while code changes combo selections or picker values itself; the change handlers
    ''' check it and skip reloading the grid or the work-center label. Some methods save and restore
    ''' the previous value so they can run inside a block that already raised it.
    ''' </summary>
    Private cargando As Boolean = False

    ''' <summary>
    ''' Vacancy handed in by the caller to open the screen already filtered to it; 0 opens with no
    ''' filter.
    ''' </summary>
    Private ReadOnly idVacanteInicial As Integer = 0
    ''' <summary>
    ''' Vacancy, position and branch as stored for the loaded interview. ValidarFicha uses the
    ''' vacancy to recognize records saved without one, and PuestoYCentroDeTrabajo falls back to
    ''' position and branch when the chosen vacancy cannot be resolved; all three are 0 for a new
    ''' interview.
    ''' </summary>
    Private idVacanteGuardada As Integer = 0
    Private idPuestoGuardado As Integer = 0
    Private idSucursalGuardada As Integer = 0

    Public Sub New()
        ' Delegates with 0, so the screen opens without a vacancy filter.
        Me.New(0)
    End Sub

    Public Sub New(ByVal idVacante As Integer)
        idVacanteInicial = idVacante
    End Sub

    ''' <summary>
    ''' The order matters: combos must be filled before the filter can be preselected, the grid
    ''' reads that filter, and LimpiarFicha reads it again to preselect the panel's vacancy.
    ''' </summary>
    Private Sub rhEntrevista_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.PrepararFormulario()
        TemaVisual.AplicarTema(Me)
        SembrarSiHaceFalta()
        CargarCombos()
        ' Si se abrió desde una vacante, se entra filtrado en ella.
        If idVacanteInicial > 0 Then
            ' The flag keeps Filtro_Cambio from loading the grid here, since CargarTablero runs
            ' once just below with the filter in place. Any exception from the assignment is
            ' ignored and the filter stays where it was.
            cargando = True
            Try
                Me.cboVacanteFiltro.SelectedValue = idVacanteInicial
            Catch
            End Try
            cargando = False
        End If
        CargarTablero()
        LimpiarFicha()
        ' The date handlers are attached only now, after PrepararFormulario has set the pickers'
        ' starting values and the grid has loaded, so those assignments trigger no extra grid
        ' reloads.
        AddHandler Me.dtpDesde.ValueChanged, AddressOf Fecha_Cambio
        AddHandler Me.dtpHasta.ValueChanged, AddressOf Fecha_Cambio
    End Sub

    ' ---------------------------------------------------------------------------'
    '  La pantalla se arma por código.
    ' ---------------------------------------------------------------------------'
    Private Sub PrepararFormulario()
        ' Controls get fixed pixel coordinates for the 1020×700 client area; the anchors set below
        ' decide what stretches on resize: the grid widens, the detail group grows both ways, and
        ' the bottom buttons follow their edges.
        Me.Text = "Entrevistas de selección"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1020, 700)
        Me.MinimumSize = New Size(920, 620)

        Me.lblDesde.Text = "Del:"
        Me.lblDesde.AutoSize = True
        Me.lblDesde.SetBounds(18, 20, 40, 18)

        Me.dtpDesde.Format = DateTimePickerFormat.Custom
        Me.dtpDesde.CustomFormat = "dd/MM/yyyy"
        ' Default range runs from three months ago through today; CargarTablero passes both ends
        ' as dates without time.
        Me.dtpDesde.Value = Date.Today.AddMonths(-3)
        Me.dtpDesde.SetBounds(52, 16, 110, 24)

        Me.lblHasta.Text = "al:"
        Me.lblHasta.AutoSize = True
        Me.lblHasta.SetBounds(170, 20, 30, 18)

        Me.dtpHasta.Format = DateTimePickerFormat.Custom
        Me.dtpHasta.CustomFormat = "dd/MM/yyyy"
        Me.dtpHasta.Value = Date.Today
        Me.dtpHasta.SetBounds(196, 16, 110, 24)

        Me.cboVacanteFiltro.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboVacanteFiltro.SetBounds(316, 16, 260, 24)

        Me.chkPendientes.Text = "Sólo las que faltan por cerrar"
        Me.chkPendientes.SetBounds(588, 17, 210, 22)

        Me.lblConteo.SetBounds(18, 46, 700, 18)
        Me.lblConteo.AutoSize = True
        Me.lblConteo.ForeColor = SystemColors.GrayText

        ' Para cuando la empresa todavía no abre ninguna vacante: esto pasa en
        ' empresas ya corriendo, no sólo con data sintética. El combo queda
        ' deshabilitado y el botón lleva a abrir la primera plaza.
        Me.lblSinVacantes.Text = "No hay ninguna vacante abierta: el proceso empieza ahí."
        Me.lblSinVacantes.AutoSize = True
        Me.lblSinVacantes.ForeColor = Color.Maroon
        Me.lblSinVacantes.SetBounds(430, 46, 340, 18)
        Me.lblSinVacantes.Visible = False

        Me.btnAbrirVacante.Text = "Abrir una vacante..."
        Me.btnAbrirVacante.SetBounds(790, 42, 140, 26)
        Me.btnAbrirVacante.Visible = False

        ' The grid is read-only with single full-row selection, so exactly one interview at a time
        ' feeds the panel.
        Me.dgv.SetBounds(18, 68, 984, 230)
        Me.dgv.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.RowHeadersVisible = False
        Me.dgv.ReadOnly = True
        Me.dgv.MultiSelect = False
        Me.dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Column order must match the values passed to Rows.Add in CargarTablero. The hidden id
        ' column is what dgv_SelectionChanged and SeleccionarEnTablero read to find the interview.
        Me.dgv.Columns.AddRange(New DataGridViewColumn() {
            New DataGridViewTextBoxColumn() With {.Name = "id", .Visible = False},
            New DataGridViewTextBoxColumn() With {.Name = "fecha", .HeaderText = "Fecha", .Width = 90},
            New DataGridViewTextBoxColumn() With {.Name = "candidato", .HeaderText = "Candidato", .Width = 250},
            New DataGridViewTextBoxColumn() With {.Name = "puesto", .HeaderText = "Vacante", .Width = 190},
            New DataGridViewTextBoxColumn() With {.Name = "entrevistador", .HeaderText = "Entrevistador", .Width = 160},
            New DataGridViewTextBoxColumn() With {.Name = "estado", .HeaderText = "Estado", .Width = 100},
            New DataGridViewTextBoxColumn() With {.Name = "recomendacion", .HeaderText = "Recomendación", .Width = 120},
            New DataGridViewTextBoxColumn() With {.Name = "hoja", .HeaderText = "Hoja firmada", .Width = 100}})

        ' The detail group is filled with its children before being added to the form.
        ArmarFicha()

        Me.btnNueva.Text = "Nueva"
        Me.btnNueva.SetBounds(18, 660, 90, 30)
        Me.btnNueva.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.btnImprimir.Text = "Imprimir formato"
        Me.btnImprimir.SetBounds(116, 660, 130, 30)
        Me.btnImprimir.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.btnDigitalizar.Text = "Digitalizar la hoja firmada"
        Me.btnDigitalizar.SetBounds(254, 660, 190, 30)
        Me.btnDigitalizar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.btnVerEscaneo.Text = "Ver hoja"
        Me.btnVerEscaneo.SetBounds(452, 660, 90, 30)
        Me.btnVerEscaneo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.btnGuardar.Text = "Guardar"
        Me.btnGuardar.SetBounds(812, 660, 90, 30)
        Me.btnGuardar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.btnCerrar.Text = "Cerrar"
        Me.btnCerrar.SetBounds(912, 660, 90, 30)
        Me.btnCerrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right

        Me.Controls.AddRange(New Control() {
            Me.lblSinVacantes, Me.btnAbrirVacante,
            Me.lblDesde, Me.dtpDesde, Me.lblHasta, Me.dtpHasta,
            Me.cboVacanteFiltro, Me.chkPendientes, Me.lblConteo, Me.dgv,
            Me.grpFicha,
            Me.btnNueva, Me.btnImprimir, Me.btnDigitalizar, Me.btnVerEscaneo,
            Me.btnGuardar, Me.btnCerrar})
    End Sub

    Private Sub ArmarFicha()
        Me.grpFicha.Text = "La entrevista"
        Me.grpFicha.SetBounds(18, 308, 984, 344)
        Me.grpFicha.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Label factory: it places the text 4 px below the row top so it lines up with the 24-px
        ' input beside it; each row below steps down 32 px.
        Dim etiqueta = Function(texto As String, ByVal izq As Integer, ByVal top As Integer) As Label
                           Dim lbl As New Label With {.Text = texto, .AutoSize = True}
                           lbl.SetBounds(izq, top + 4, 140, 18)
                           Return lbl
                       End Function

        Dim y As Integer = 26
        Me.cboVacante.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboVacante.SetBounds(150, y, 250, 24)
        Me.btnNuevaVacante = modAltaRapidaCombo.CrearBotonAltaRapida("Abrir una vacante nueva")
        Me.btnNuevaVacante.SetBounds(406, y, 26, 24)
        ' The reload passed here rebuilds the panel's vacancy list with no extra vacancy kept,
        ' which through CargarVacantesEnFicha also refreshes the work-center label and the
        ' no-vacancy notice.
        modAltaRapidaCombo.VincularAltaRapida(Me.btnNuevaVacante, Me.cboVacante,
                                              Function() New rhVacantes(),
                                              Sub() CargarVacantesEnFicha(0))
        Me.dtpFecha.Format = DateTimePickerFormat.Custom
        Me.dtpFecha.CustomFormat = "dd/MM/yyyy"
        Me.dtpFecha.SetBounds(560, y, 120, 24)
        Me.grpFicha.Controls.AddRange(New Control() {
            etiqueta("Vacante", 14, y), Me.cboVacante, Me.btnNuevaVacante,
            etiqueta("Fecha", 430, y), Me.dtpFecha})

        y += 32
        Me.txtCandidato.SetBounds(150, y, 250, 24)
        Me.txtCandidato.MaxLength = 150
        Me.cboEntrevistador.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboEntrevistador.SetBounds(560, y, 250, 24)
        Me.btnNuevoEntrevistador = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar un entrevistador")
        Me.btnNuevoEntrevistador.SetBounds(816, y, 26, 24)
        ' The reload passes the combo's current text as the preferred name, so the interviewer
        ' chosen before the quick-add stays selected when it is still listed.
        modAltaRapidaCombo.VincularAltaRapida(Me.btnNuevoEntrevistador, Me.cboEntrevistador,
                                              Function() New rhEntrevistadores(),
                                              Sub() CargarEntrevistadores(cboEntrevistador.Text))
        Me.grpFicha.Controls.AddRange(New Control() {
            etiqueta("Nombre del candidato", 14, y), Me.txtCandidato,
            etiqueta("Entrevistador", 430, y), Me.cboEntrevistador, Me.btnNuevoEntrevistador})

        y += 32
        Me.txtTelefono.SetBounds(150, y, 250, 24)
        Me.txtTelefono.MaxLength = 20
        Me.lblCentroTrabajo.SetBounds(560, y + 4, 300, 18)
        Me.lblCentroTrabajo.AutoSize = True
        Me.grpFicha.Controls.AddRange(New Control() {
            etiqueta("Teléfono", 14, y), Me.txtTelefono,
            etiqueta("Centro de trabajo", 430, y), Me.lblCentroTrabajo})

        y += 32
        Me.txtResidencia.SetBounds(150, y, 250, 24)
        Me.txtResidencia.MaxLength = 150
        Me.cboEscolaridad.DropDownStyle = ComboBoxStyle.DropDownList
        ' Items mirror Escolaridades one to one, with an empty entry shown as "(sin capturar)";
        ' CargarFicha and GuardarEntrevista convert by position, so both must keep the same order.
        Me.cboEscolaridad.Items.AddRange(Escolaridades _
            .Select(Function(x) If(x = "", "(sin capturar)", x)).ToArray())
        Me.cboEscolaridad.SelectedIndex = 0
        Me.cboEscolaridad.SetBounds(560, y, 250, 24)
        Me.grpFicha.Controls.AddRange(New Control() {
            etiqueta("Ciudad o zona", 14, y), Me.txtResidencia,
            etiqueta("Nivel de estudios", 430, y), Me.cboEscolaridad})

        y += 32
        Me.txtExpectativa.SetBounds(150, y, 250, 24)
        Me.txtExpectativa.MaxLength = 40
        Me.cboEstado.DropDownStyle = ComboBoxStyle.DropDownList
        ' Items are the EstadosEntrevista values in order. CargarFicha finds the stored state by
        ' position and GuardarEntrevista writes the item text back; an unknown stored state opens
        ' as the first entry.
        Me.cboEstado.Items.AddRange(EstadosEntrevista.Select(Function(x) x).ToArray())
        Me.cboEstado.SelectedIndex = 0
        Me.cboEstado.SetBounds(560, y, 250, 24)
        Me.grpFicha.Controls.AddRange(New Control() {
            etiqueta("Expectativa salarial", 14, y), Me.txtExpectativa,
            etiqueta("Estado", 430, y), Me.cboEstado})

        y += 38
        Dim lblObs As New Label With {.Text = "Observaciones de la entrevista", .AutoSize = True}
        lblObs.SetBounds(14, y, 220, 18)
        Dim lblObsAyuda As New Label With {.Text = "Se escriben después de la entrevista. Es lo único que alguien va a poder leer dentro de seis meses sin sacar el papel del archivero.", .AutoSize = True}
        lblObsAyuda.SetBounds(14, y + 18, 700, 18)
        lblObsAyuda.ForeColor = SystemColors.GrayText
        Me.txtObservaciones.Multiline = True
        Me.txtObservaciones.ScrollBars = ScrollBars.Vertical
        Me.txtObservaciones.SetBounds(14, y + 40, 700, 90)
        Me.txtObservaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        Me.cboRecomendacion.DropDownStyle = ComboBoxStyle.DropDownList
        ' These texts are display only: CargarFicha and GuardarEntrevista convert to and from
        ' Recomendaciones by position, so this list must keep that array's order and length. Index
        ' 0 is saved as NULL.
        Me.cboRecomendacion.Items.AddRange(New Object() {"(sin decidir)", "Contratar", "Segunda entrevista", "Descartar"})
        Me.cboRecomendacion.SelectedIndex = 0
        Me.cboRecomendacion.SetBounds(740, y + 40, 220, 24)
        Me.cboRecomendacion.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Dim lblRec As New Label With {.Text = "Recomendación", .AutoSize = True}
        lblRec.SetBounds(740, y + 20, 140, 18)
        lblRec.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' Shows the stored sheet's name and size, or that it is missing; set by CargarFicha and
        ' LimpiarFicha.
        Me.lblEscaneo.SetBounds(740, y + 76, 230, 50)
        Me.lblEscaneo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.lblEscaneo.ForeColor = SystemColors.GrayText
        Me.grpFicha.Controls.AddRange(New Control() {
            lblObs, lblObsAyuda, Me.txtObservaciones, lblRec, Me.cboRecomendacion,
            Me.lblEscaneo})
    End Sub

    ''' <summary>
    ''' Catalog seeding is best effort: any failure is swallowed so the screen keeps loading.
    ''' </summary>
    Private Sub SembrarSiHaceFalta()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                SembrarCatalogos(cn)
            End Using
        Catch
        End Try
    End Sub

    Private Sub CargarCombos()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                cargando = True
                ' The filter gets an extra first row with id 0 for all vacancies; CargarTablero
                ' treats 0 as adding no vacancy condition.
                Dim dtv = ObtenerVacantesParaCombo(cn, False, 0)
                Dim fila = dtv.NewRow()
                fila("id") = 0
                fila("etiqueta") = "(todas las vacantes)"
                dtv.Rows.InsertAt(fila, 0)
                Me.cboVacanteFiltro.DisplayMember = "etiqueta"
                Me.cboVacanteFiltro.ValueMember = "id"
                ' Binding the DataSource raises SelectedIndexChanged, which is why cargando is up
                ' while the filter is filled.
                Me.cboVacanteFiltro.DataSource = dtv
                Me.cboVacanteFiltro.SelectedIndex = 0
                cargando = False
            End Using

            ' Both calls handle their own errors and open their own connections, so they run after
            ' the filter's connection is closed. The logged-in user is the default interviewer.
            CargarVacantesEnFicha(0)
            CargarEntrevistadores(If(Sesion.NombreUsuarioActual, ""))
        Catch ex As Exception
            ' Lowers the flag in case the failure came between raising and lowering it.
            cargando = False
            MessageBox.Show("Error al cargar los catálogos: " & ex.Message, "Entrevistas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ---------------------------------------------------------------------------'
    '  La ficha solo ofrece vacantes abiertas. Si se está editando una entrevista
    '  cuya vacante ya se cerró, esa se conserva en la lista para no romper el
    '  registro al reabrirlo.
    ' ---------------------------------------------------------------------------'
    Private Sub CargarVacantesEnFicha(ByVal idIncluir As Integer)
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Dim dtv = ObtenerVacantesParaCombo(cn, True, idIncluir)
                ' Restores whatever value the flag had instead of forcing False, so a caller that
                ' already suppressed the handlers stays suppressed.
                Dim previo = cargando
                cargando = True
                Me.cboVacante.DisplayMember = "etiqueta"
                Me.cboVacante.ValueMember = "id"
                Me.cboVacante.DataSource = dtv
                cargando = previo
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las vacantes: " & ex.Message, "Entrevistas",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' These run even when loading failed, so the label and the notice reflect whatever the
        ' combo now holds.
        MostrarCentroDeTrabajo()
        AvisarSiNoHayVacantes()
    End Sub

    ' No hay vacante abierta: se avisa, se deshabilita el combo y se ofrece ir
    ' a abrir una. Es un flujo que de verdad le pasa a una empresa que apenas
    ' arranca el reclutamiento, no sólo a los datos de prueba.
    Private Sub AvisarSiNoHayVacantes()
        ' The test is on the panel's combo, not the filter, since the filter always carries its
        ' added all-vacancies row after a successful load.
        Dim faltan = Me.cboVacante.Items.Count = 0
        Me.lblSinVacantes.Visible = faltan
        Me.btnAbrirVacante.Visible = faltan
        Me.cboVacante.Enabled = Not faltan
    End Sub

    Private Sub btnAbrirVacante_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnAbrirVacante.Click
        ' AbrirVacantes already refreshes the notice through CargarVacantesEnFicha; this repeats
        ' the check after its selection step.
        AbrirVacantes()
        AvisarSiNoHayVacantes()
    End Sub

    ''' <summary>
    ''' Fills the interviewer combo with a fixed "(sin especificar)" at index 0 followed by the
    ''' catalog names, then selects preferido by case-insensitive match. A blank preferido leaves
    ''' index 0 selected. Any error is swallowed without a message.
    ''' </summary>
    Private Sub CargarEntrevistadores(ByVal preferido As String)
        Try
            Dim lista As List(Of String)
            Using cn = ObtenerConexion()
                cn.Open()
                lista = ObtenerEntrevistadores(cn)
            End Using

            ' Si el nombre preferido no está en el catálogo, se agrega al
            ' principio para poder seleccionarlo.
            If Not String.IsNullOrWhiteSpace(preferido) AndAlso
               Not lista.Any(Function(n) n.Equals(preferido, StringComparison.OrdinalIgnoreCase)) Then
                ' Example: a preferred name differing from a catalog entry only in case is not
                ' inserted, and the loop below selects the catalog entry. An unlisted name is
                ' added trimmed, landing at combo position 1 after the placeholder.
                lista.Insert(0, preferido.Trim())
            End If

            Dim antes = cargando
            cargando = True
            cboEntrevistador.Items.Clear()
            cboEntrevistador.Items.Add("(sin especificar)")
            For Each nombre In lista
                cboEntrevistador.Items.Add(nombre)
            Next
            Dim idx = 0
            If Not String.IsNullOrWhiteSpace(preferido) Then
                ' Starts at 1 so the placeholder is never matched.
                For i As Integer = 1 To cboEntrevistador.Items.Count - 1
                    If Convert.ToString(cboEntrevistador.Items(i)).Equals(preferido.Trim(), StringComparison.OrdinalIgnoreCase) Then
                        idx = i
                        Exit For
                    End If
                Next
            End If
            cboEntrevistador.SelectedIndex = idx
            cargando = antes
        Catch
        End Try
    End Sub

    Private Function EntrevistadorElegido() As String
        ' Index 0 is the placeholder and -1 means nothing selected; both give an empty string,
        ' which TextoONulo turns into NULL on save.
        If cboEntrevistador.SelectedIndex <= 0 Then Return ""
        Return Convert.ToString(cboEntrevistador.SelectedItem)
    End Function

    ' ---------------------------------------------------------------------------'
    '  En esta pantalla el puesto y el centro de trabajo salen de la vacante: un
    ' candidato entra a la plaza, no a un puesto cualquiera. Si la vacante de la
    ' ficha no se pudiera resolver (caso improbable: la borraron a la mala), se
    ' vuelve al dato que ya traía la entrevista.
    ' ---------------------------------------------------------------------------'
    Private Function PuestoYCentroDeTrabajo(ByVal cn As MySqlConnection) As (IdPuesto As Integer, IdSucursal As Integer)
        ' The first item from DatosDeVacante is the position id; 0 or less counts as unresolved.
        ' With no vacancy or an unresolved one, a new interview falls back to (0, 0) because
        ' LimpiarFicha zeroes the saved ids.
        Dim idvac = IdVacanteFicha()
        If idvac > 0 Then
            Dim datos = DatosDeVacante(cn, idvac)
            If datos.Item1 > 0 Then Return datos
        End If
        Return (Me.idPuestoGuardado, Me.idSucursalGuardada)
    End Function

    ' ---------------------------------------------------------------------------'
    '  Abre Vacantes y, al cerrar, deja listas las vacantes abiertas. Se usa
    ' cuando no hay ninguna: el candidato necesita una plaza.
    ' ---------------------------------------------------------------------------'
    Private Sub AbrirVacantes()
        ' ShowDialog is modal, so the list is reloaded only after the user closes the vacancy
        ' screen. IdGuardado is read before the Using disposes the form; a value above 0 is
        ' selected in the panel with the change handler suppressed, and the work center is shown
        ' once afterwards.
        Using f As New rhVacantes()
            TemaVisual.AplicarTema(f)
            f.ShowDialog(Me)
            CargarVacantesEnFicha(0)
            If f.IdGuardado > 0 Then
                Try
                    cargando = True
                    Me.cboVacante.SelectedValue = f.IdGuardado
                Catch
                Finally
                    cargando = False
                End Try
                MostrarCentroDeTrabajo()
            End If
        End Using
        ' Las vacantes pueden haber cambiado; el filtro de arriba se jala al
        ' catálogo vigente sin perder el elegido.
        CargarCombosFiltroVacantes()
    End Sub

    Private Function IdVacanteFicha() As Integer
        ' Returns 0 when nothing is selected, as with an empty list, or when the value is DBNull;
        ' otherwise the bound id.
        If Me.cboVacante.SelectedValue Is Nothing OrElse
           IsDBNull(Me.cboVacante.SelectedValue) Then Return 0
        Return Convert.ToInt32(Me.cboVacante.SelectedValue)
    End Function

    Private Sub MostrarCentroDeTrabajo()
        ' Outcomes: "(sin vacante)" when no vacancy is selected or its id is not found in
        ' rh_vacantes; the branch name when one is linked; "(toda la empresa)" when the vacancy
        ' has no branch or its branch row is missing, through the LEFT JOIN; empty text on any
        ' error. btnImprimir_Click passes this label's text to the printed format.
        Dim txt = "(sin vacante)"
        Try
            Dim idvac = IdVacanteFicha()
            If idvac > 0 Then
                Using cn = ObtenerConexion()
                    cn.Open()
                    Using cmd As New MySqlCommand("SELECT IFNULL(s.nombre,'(toda la empresa)') FROM rh_vacantes v LEFT JOIN sucursales s ON s.id = v.id_sucursal WHERE v.id = @id", cn)
                        cmd.Parameters.AddWithValue("@id", idvac)
                        Dim o = cmd.ExecuteScalar()
                        If o IsNot Nothing AndAlso Not IsDBNull(o) Then txt = Convert.ToString(o)
                    End Using
                End Using
            End If
        Catch
            txt = ""
        End Try
        Me.lblCentroTrabajo.Text = txt
    End Sub

    Private Sub CargarCombosFiltroVacantes()
        Try
            ' The current filter value is kept so the refreshed list can return to it; if
            ' restoring it throws, the catch falls back to the all-vacancies row.
            Dim seleccionado = Me.cboVacanteFiltro.SelectedValue
            Using cn = ObtenerConexion()
                cn.Open()
                Dim dtv = ObtenerVacantesParaCombo(cn, False, 0)
                Dim fila = dtv.NewRow()
                fila("id") = 0
                fila("etiqueta") = "(todas las vacantes)"
                dtv.Rows.InsertAt(fila, 0)
                cargando = True
                ' DisplayMember and ValueMember set in CargarCombos still apply to the new table.
                ' The flag stops Filtro_Cambio, so the grid is not reloaded here.
                Me.cboVacanteFiltro.DataSource = dtv
                Try
                    If seleccionado IsNot Nothing AndAlso Not IsDBNull(seleccionado) Then
                        Me.cboVacanteFiltro.SelectedValue = seleccionado
                    End If
                Catch
                    Me.cboVacanteFiltro.SelectedIndex = 0
                End Try
                cargando = False
            End Using
        Catch
            cargando = False
        End Try
    End Sub

    Private Sub cboVacante_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles cboVacante.SelectedIndexChanged
        ' Cambiar de vacante puede cambiar el centro de trabajo.
        If Not cargando Then MostrarCentroDeTrabajo()
    End Sub

    ''' <summary>
    ''' Shows up to 500 interviews in the date range, newest first, optionally narrowed to one
    ''' vacancy and to unfinished ones; activo NULL counts as active. The results are redrawn in the
    ''' grid and summarized in the count label.
    ''' </summary>
    Private Sub CargarTablero()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Dim sql = "SELECT e.id, e.fecha, e.candidato, " & _
                          "       CONCAT(IF(e.id_vacante IS NULL, '', CONCAT('#', e.id_vacante, ' · ')), " & _
                          "              IFNULL(p.descripcion,'')) AS puesto, " & _
                          "       IFNULL(e.entrevistador,'') AS entrevistador, e.estado, " & _
                          "       IFNULL(e.recomendacion,'') AS recomendacion, " & _
                          "       IF(e.archivo_blob IS NULL, 0, 1) AS tiene_hoja " & _
                          "FROM rh_entrevistas e " & _
                          "LEFT JOIN puestos_empleado p ON p.id = e.id_puesto " & _
                          "WHERE IFNULL(e.activo,1) = 1 " & _
                          "AND e.fecha BETWEEN @d AND @h "
                Dim idvac = 0
                If Me.cboVacanteFiltro.SelectedValue IsNot Nothing AndAlso
                   Not IsDBNull(Me.cboVacanteFiltro.SelectedValue) Then
                    idvac = Convert.ToInt32(Me.cboVacanteFiltro.SelectedValue)
                End If
                ' The all-vacancies row has id 0 and adds no condition.
                If idvac > 0 Then sql &= "AND e.id_vacante = @vac "
                If Me.chkPendientes.Checked Then
                    ' An interview counts as unfinished if any one of these holds: still
                    ' PROGRAMADA, no recommendation, no observations, or no scanned sheet.
                    sql &= "AND (e.estado = 'PROGRAMADA' OR IFNULL(e.recomendacion,'') = '' " & _
                           "     OR IFNULL(e.observaciones,'') = '' OR e.archivo_blob IS NULL) "
                End If
                ' Ties on the same date fall back to the newest id; the 500-row cap is flagged in
                ' the count label.
                sql &= "ORDER BY e.fecha DESC, e.id DESC LIMIT 500"

                ' Se llena el DataTable completo y no se recorre un DataReader
                ' abierto mientras se asignan las celdas.
                Dim dt As New DataTable()
                Using da As New MySqlDataAdapter(sql, cn)
                    da.SelectCommand.Parameters.AddWithValue("@d", Me.dtpDesde.Value.Date)
                    da.SelectCommand.Parameters.AddWithValue("@h", Me.dtpHasta.Value.Date)
                    If idvac > 0 Then da.SelectCommand.Parameters.AddWithValue("@vac", idvac)
                    da.Fill(dt)
                End Using

                ' Clearing and refilling the grid can move its current row, which fires
                ' dgv_SelectionChanged and loads that row into the panel; callers needing a
                ' particular row reselect it afterwards.
                Me.dgv.Rows.Clear()
                For Each fila As DataRow In dt.Rows
                    Me.dgv.Rows.Add(
                        Convert.ToInt32(fila("id")),
                        Convert.ToDateTime(fila("fecha")).ToString("dd/MM/yyyy"),
                        Convert.ToString(fila("candidato")),
                        Convert.ToString(fila("puesto")),
                        Convert.ToString(fila("entrevistador")),
                        Convert.ToString(fila("estado")),
                        TextoRecomendacion(Convert.ToString(fila("recomendacion"))),
                        If(Convert.ToInt32(fila("tiene_hoja")) = 1, "Sí", "Falta"))
                Next

                Dim total As Integer
                ' The total ignores every filter, dates included. Example: 42 matching rows out of
                ' 1300 active reads "Mostrando: 42 · De un total de: 1300", and reaching 500 shown
                ' rows appends the cap note.
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM rh_entrevistas WHERE IFNULL(activo,1)=1", cn)
                    total = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                Me.lblConteo.Text = String.Format("Mostrando: {0}   ·   De un total de: {1}{2}",
                    Me.dgv.Rows.Count, total,
                    If(Me.dgv.Rows.Count >= 500, "   (tope de 500: acota el rango de fechas)", ""))
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar las entrevistas: " & ex.Message, "Entrevistas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Filtro_Cambio(ByVal sender As Object, ByVal e As EventArgs) _
        Handles cboVacanteFiltro.SelectedIndexChanged, chkPendientes.CheckedChanged
        ' The vacancy filter and the unfinished checkbox reload the grid unless code is changing
        ' them itself.
        If Not cargando Then CargarTablero()
    End Sub

    Private Sub Fecha_Cambio(ByVal sender As Object, ByVal e As EventArgs)
        If Not cargando Then CargarTablero()
    End Sub

    Private Sub dgv_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles dgv.SelectionChanged
        If Me.dgv.CurrentRow IsNot Nothing Then
            ' The hidden id cell identifies the interview; loading it replaces whatever is in the
            ' panel with the stored values.
            CargarFicha(Convert.ToInt32(Me.dgv.CurrentRow.Cells("id").Value))
        End If
    End Sub

    ''' <summary>
    ''' Loads one interview in three steps: read the row with handlers suppressed, rebuild the
    ''' vacancy list so a closed vacancy can still be selected, then refresh the work center and the
    ''' interviewer list with the stored name preferred. Any pending scan is dropped first because
    ''' it belonged to the previous interview.
    ''' </summary>
    Private Sub CargarFicha(ByVal id As Integer)
        Dim idvac = 0
        Dim entrevistador As String = ""
        Try
            cargando = True
            idEntrevistaActual = id
            bytesEscaneo = Nothing
            nombreEscaneo = ""

            Using cn = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT IFNULL(id_vacante,0) AS id_vacante, id_puesto, id_sucursal, candidato, telefono, residencia, escolaridad, " & _
                                              "       expectativa_salarial, fecha, entrevistador, estado, recomendacion, observaciones, " & _
                                              "       archivo_nombre, archivo_bytes, IF(archivo_blob IS NULL, 0, 1) AS tiene " & _
                                              "FROM rh_entrevistas WHERE id = @id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using dr = cmd.ExecuteReader()
                        ' If the id no longer exists the method leaves here: the Finally still
                        ' lowers the flag, but the list rebuild and the selections below are
                        ' skipped.
                        If Not dr.Read() Then Exit Sub
                        idvac = Convert.ToInt32(dr("id_vacante"))
                        ' The IFNULL in the query turns a missing vacancy into 0, which
                        ' ValidarFicha reads as a record stored without one.
                        idVacanteGuardada = idvac
                        idPuestoGuardado = Convert.ToInt32(dr("id_puesto"))
                        idSucursalGuardada = If(IsDBNull(dr("id_sucursal")), 0, Convert.ToInt32(dr("id_sucursal")))
                        Me.txtCandidato.Text = Convert.ToString(dr("candidato"))
                        Me.txtTelefono.Text = If(IsDBNull(dr("telefono")), "", Convert.ToString(dr("telefono")))
                        Me.txtResidencia.Text = If(IsDBNull(dr("residencia")), "", Convert.ToString(dr("residencia")))
                        Dim esc = If(IsDBNull(dr("escolaridad")), "", Convert.ToString(dr("escolaridad")))
                        ' Array.IndexOf matches exact text, so a stored value not in Escolaridades
                        ' opens as index 0.
                        Dim iEsc = Array.IndexOf(Escolaridades, esc)
                        Me.cboEscolaridad.SelectedIndex = If(iEsc >= 0, iEsc, 0)
                        Me.txtExpectativa.Text = If(IsDBNull(dr("expectativa_salarial")), "",
                            Convert.ToDecimal(dr("expectativa_salarial")).ToString("N2"))
                        Me.dtpFecha.Value = Convert.ToDateTime(dr("fecha"))
                        entrevistador = If(IsDBNull(dr("entrevistador")), "", Convert.ToString(dr("entrevistador")))
                        Dim iEst = Array.IndexOf(EstadosEntrevista, Convert.ToString(dr("estado")))
                        Me.cboEstado.SelectedIndex = If(iEst >= 0, iEst, 0)
                        Dim rec = If(IsDBNull(dr("recomendacion")), "", Convert.ToString(dr("recomendacion")))
                        Dim iR = Array.IndexOf(Recomendaciones, rec)
                        Me.cboRecomendacion.SelectedIndex = If(iR >= 0, iR, 0)
                        Me.txtObservaciones.Text = If(IsDBNull(dr("observaciones")), "", Convert.ToString(dr("observaciones")))
                        If Convert.ToInt32(dr("tiene")) = 1 Then
                            ' Integer division by 1024: 1,500,000 bytes shows as 1464 KB, and a
                            ' NULL size shows 0 KB.
                            Dim kb = (If(IsDBNull(dr("archivo_bytes")), 0, Convert.ToInt32(dr("archivo_bytes")))) \ 1024
                            Me.lblEscaneo.Text = "Hoja firmada: " & _
                                                 If(IsDBNull(dr("archivo_nombre")), "(sin nombre)", Convert.ToString(dr("archivo_nombre"))) & Environment.NewLine & _
                                                 kb & " KB en la base"
                        Else
                            Me.lblEscaneo.Text = "Hoja firmada: FALTA digitalizarla."
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar la entrevista: " & ex.Message, "Entrevistas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cargando = False
        End Try
        ' Si la vacante de esta entrevista ya se cerró no aparece en el combo;
        ' se vuelve a armar la lista conservándola para poder seleccionarla.
        CargarVacantesEnFicha(idvac)
        Try
            cargando = True
            ' The flag keeps cboVacante_SelectedIndexChanged from querying the work center here;
            ' it is queried once below. An interview with no vacancy leaves the combo as the
            ' rebuild left it.
            If idvac > 0 Then Me.cboVacante.SelectedValue = idvac
        Catch
        Finally
            cargando = False
        End Try
        MostrarCentroDeTrabajo()
        ' The stored interviewer is preferred, so a name no longer in the catalog is still added
        ' to the combo and selected.
        CargarEntrevistadores(entrevistador)
    End Sub

    Private Sub LimpiarFicha()
        ' Resets to a new interview: id 0, no saved vacancy, position or branch, no pending scan,
        ' every field empty or at its first option. The flag covers only the field resets; the
        ' lists are reloaded afterwards.
        cargando = True
        idEntrevistaActual = 0
        idVacanteGuardada = 0
        idPuestoGuardado = 0
        idSucursalGuardada = 0
        bytesEscaneo = Nothing
        nombreEscaneo = ""
        Me.txtCandidato.Text = ""
        Me.txtTelefono.Text = ""
        Me.txtResidencia.Text = ""
        Me.txtExpectativa.Text = ""
        Me.txtObservaciones.Text = ""
        Me.dtpFecha.Value = Date.Today
        Me.cboEscolaridad.SelectedIndex = 0
        Me.cboEstado.SelectedIndex = 0
        Me.cboRecomendacion.SelectedIndex = 0
        Me.lblEscaneo.Text = "Hoja firmada: todavía no hay entrevista guardada."
        cargando = False
        ' Una entrevista nueva parte pre-filtrada a la plaza que se está mirando.
        CargarVacantesEnFicha(0)
        ' The filter's 0 row means no particular vacancy is being looked at, so nothing is
        ' preselected.
        If Me.cboVacanteFiltro.SelectedValue IsNot Nothing AndAlso
           Not IsDBNull(Me.cboVacanteFiltro.SelectedValue) Then
            Dim idvac = Convert.ToInt32(Me.cboVacanteFiltro.SelectedValue)
            If idvac > 0 Then
                Try
                    cargando = True
                    Me.cboVacante.SelectedValue = idvac
                Catch
                Finally
                    cargando = False
                End Try
            End If
        End If
        MostrarCentroDeTrabajo()
        ' The logged-in user's name is the default interviewer; if it is not in the catalog it is
        ' added to this combo only.
        CargarEntrevistadores(If(Sesion.NombreUsuarioActual, ""))
    End Sub

    Private Sub btnNueva_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNueva.Click
        LimpiarFicha()
        Me.txtCandidato.Focus()
    End Sub

    Private Function ValidarFicha() As Boolean
        ' Returns False after telling the user what is missing; the vacancy check comes before the
        ' name check.
        If IdVacanteFicha() = 0 Then
            ' Sin vacante el candidato no puede quedar registrado: no habría con
            ' qué plaza se está presentando. Una entrevista ya guardada sin
            ' vacante es un registro histórico: no se le obliga a elegirla y se
            ' pueden corregir los demás datos.
            If idEntrevistaActual <= 0 OrElse idVacanteGuardada <> 0 Then
                If cboVacante.Items.Count = 0 Then
                    If MessageBox.Show("Todavía no hay ninguna vacante abierta, y un candidato se registra contra la plaza a la que se presenta." & Environment.NewLine & Environment.NewLine & _
                                       "¿Abrimos la vacante ahora?",
                                       "Entrevistas", MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                                       MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                        ' Even when a vacancy is opened and selected here, the result is still
                        ' False, so the user saves again with it in place.
                        AbrirVacantes()
                    End If
                    Return False
                End If
                MessageBox.Show("Elige la vacante a la que se presenta este candidato." & Environment.NewLine & Environment.NewLine & _
                                "Si no aparece la que buscas, ábrela con el botón + que está junto al combo.",
                                "Entrevistas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                cboVacante.Focus()
                Return False
            End If
        End If
        ' A name of only spaces counts as empty.
        If Me.txtCandidato.Text.Trim() = "" Then
            MessageBox.Show("Captura el nombre del candidato.", "Entrevistas",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.txtCandidato.Focus()
            Return False
        End If
        Return True
    End Function

    ' ---------------------------------------------------------------------------'
    '  Guarda. Devuelve True si quedó guardada. El escaneo va DENTRO de la base
    ' de datos (archivo_blob).
    ' ---------------------------------------------------------------------------'
    Private Function GuardarEntrevista() As Boolean
        ' When validation fails, its messages are the only feedback; callers just see False.
        If Not ValidarFicha() Then Return False
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                ' A pending scan decides whether the UPDATE rewrites the four sheet columns;
                ' without one the stored sheet, name, size and hash stay as they are.
                Dim conEscaneo = (bytesEscaneo IsNot Nothing)
                Dim sql As String
                ' Position and branch are resolved on this same connection before the statement is
                ' built, from the vacancy or from the saved values.
                Dim pp = PuestoYCentroDeTrabajo(cn)
                If idEntrevistaActual > 0 Then
                    sql = "UPDATE rh_entrevistas SET id_vacante=@vac, id_puesto=@pue, id_sucursal=@suc, candidato=@can, " & _
                          "telefono=@tel, residencia=@res, escolaridad=@esc, expectativa_salarial=@exp, fecha=@fec, " & _
                          "entrevistador=@ent, estado=@est, recomendacion=@rec, observaciones=@obs, " & _
                          If(conEscaneo, "archivo_blob=@blob, archivo_nombre=@nom, archivo_bytes=@byt, hash_sha256=@hash, ", "") & _
                          "usuario_id=@uid, usuario=@usr, updated_at=NOW() WHERE id=@id"
                Else
                    ' The INSERT always lists the sheet columns, so a new interview without a scan
                    ' still needs those four parameters, sent as NULL.
                    sql = "INSERT INTO rh_entrevistas (id_vacante, id_puesto, id_sucursal, candidato, telefono, residencia, " & _
                          "escolaridad, expectativa_salarial, fecha, entrevistador, estado, recomendacion, observaciones, " & _
                          "archivo_blob, archivo_nombre, archivo_bytes, hash_sha256, usuario_id, usuario) " & _
                          "VALUES (@vac, @pue, @suc, @can, @tel, @res, @esc, @exp, @fec, @ent, @est, @rec, @obs, " & _
                          "@blob, @nom, @byt, @hash, @uid, @usr)"
                End If
                Using cmd As New MySqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@vac", If(IdVacanteFicha() > 0, CType(IdVacanteFicha(), Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@pue", pp.IdPuesto)
                    cmd.Parameters.AddWithValue("@suc", If(pp.IdSucursal > 0, CType(pp.IdSucursal, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@can", Me.txtCandidato.Text.Trim())
                    cmd.Parameters.AddWithValue("@tel", TextoONulo(Me.txtTelefono.Text))
                    cmd.Parameters.AddWithValue("@res", TextoONulo(Me.txtResidencia.Text))
                    cmd.Parameters.AddWithValue("@esc", If(cboEscolaridad.SelectedIndex > 0, CType(Escolaridades(cboEscolaridad.SelectedIndex), Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@exp", ValorExpectativa())
                    cmd.Parameters.AddWithValue("@fec", Me.dtpFecha.Value.Date)
                    cmd.Parameters.AddWithValue("@ent", TextoONulo(EntrevistadorElegido()))
                    cmd.Parameters.AddWithValue("@est", Convert.ToString(cboEstado.SelectedItem))
                    cmd.Parameters.AddWithValue("@rec", If(cboRecomendacion.SelectedIndex > 0, CType(Recomendaciones(cboRecomendacion.SelectedIndex), Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@obs", TextoONulo(Me.txtObservaciones.Text))
                    ' This condition matches exactly the statements that contain @blob, @nom, @byt
                    ' and @hash: any INSERT, or an UPDATE with a pending scan.
                    If conEscaneo OrElse idEntrevistaActual = 0 Then
                        ' The blob gets an explicit LongBlob type rather than one inferred by
                        ' AddWithValue.
                        cmd.Parameters.Add("@blob", MySqlDbType.LongBlob).Value = If(conEscaneo, CType(bytesEscaneo, Object), CType(DBNull.Value, Object))
                        cmd.Parameters.AddWithValue("@nom", If(conEscaneo, CType(nombreEscaneo, Object), CType(DBNull.Value, Object)))
                        cmd.Parameters.AddWithValue("@byt", If(conEscaneo, CType(bytesEscaneo.Length, Object), DBNull.Value))
                        ' The hash is taken from the same bytes being stored, as 64 lowercase hex
                        ' characters.
                        cmd.Parameters.AddWithValue("@hash", If(conEscaneo, CType(HashBytes(bytesEscaneo), Object), DBNull.Value))
                    End If
                    ' A user id of 0 or less is stored as NULL, and a missing user name as an
                    ' empty string.
                    cmd.Parameters.AddWithValue("@uid", If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@usr", If(Sesion.NombreUsuarioActual, ""))
                    If idEntrevistaActual > 0 Then cmd.Parameters.AddWithValue("@id", idEntrevistaActual)
                    cmd.ExecuteNonQuery()
                    ' The new row's generated id becomes the current interview, so later saves
                    ' update it instead of inserting again.
                    If idEntrevistaActual = 0 Then idEntrevistaActual = CInt(cmd.LastInsertedId)
                End Using
            End Using
            ' The pending scan is dropped only on success; after a failure it stays set and goes
            ' out with the next successful save, unless the panel is cleared or another interview
            ' is loaded first.
            bytesEscaneo = Nothing
            nombreEscaneo = ""
            Return True
        Catch ex As Exception
            MessageBox.Show("Error al guardar la entrevista: " & ex.Message, "Entrevistas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub btnGuardar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGuardar.Click
        If GuardarEntrevista() Then
            ' The id is captured before reloading because the refill can move the grid's current
            ' row and load another interview into the panel, overwriting idEntrevistaActual.
            Dim id = idEntrevistaActual
            CargarTablero()
            SeleccionarEnTablero(id)
        End If
    End Sub

    Private Sub SeleccionarEnTablero(ByVal id As Integer)
        ' Finds the row by the hidden id. Setting CurrentCell moves the grid's current row, which
        ' reloads the panel from the database through dgv_SelectionChanged; if the filters exclude
        ' the saved interview, the user is told instead.
        For Each fila As DataGridViewRow In Me.dgv.Rows
            If Convert.ToInt32(fila.Cells("id").Value) = id Then
                fila.Selected = True
                Me.dgv.CurrentCell = fila.Cells("candidato")
                Exit Sub
            End If
        Next
        MessageBox.Show("Se guardó, pero el filtro de arriba la deja fuera de la lista.",
                        "Entrevistas", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Function ValorExpectativa() As Object
        ' Example: "$12,500.50" becomes "12500.50" and parses to 12500.5. Empty or unparseable
        ' text is stored as NULL without a warning; parsing follows the current culture.
        Dim t = Me.txtExpectativa.Text.Replace("$", "").Replace(",", "").Trim()
        If t = "" Then Return DBNull.Value
        Dim v As Decimal
        If Decimal.TryParse(t, v) Then Return v
        Return DBNull.Value
    End Function

    Private Shared Function TextoONulo(ByVal t As String) As Object
        ' Blank or whitespace-only text becomes NULL; anything else is stored trimmed.
        If String.IsNullOrWhiteSpace(t) Then Return DBNull.Value
        Return t.Trim()
    End Function

    Private Shared Function HashBytes(ByVal datos As Byte()) As Object
        Using sha = System.Security.Cryptography.SHA256.Create()
            ' BitConverter yields dash-separated uppercase pairs; removing the dashes and
            ' lowercasing gives the plain hex digest.
            Return BitConverter.ToString(sha.ComputeHash(datos)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Sub btnImprimir_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnImprimir.Click
        ' Saving first means the format is built for a stored, validated interview, and a new one
        ' already has its id.
        If GuardarEntrevista() Then
            Try
                Dim id As Integer
                Using cn = ObtenerConexion()
                    cn.Open()
                    Dim pp = PuestoYCentroDeTrabajo(cn)
                    ' The format takes the on-screen values, including the work-center label's
                    ' text and the raw expectation text, rather than rereading the saved row; the
                    ' schooling and recommendation placeholders become empty strings.
                    Dim f = ConstruirFormatoEntrevista(cn, idEntrevistaActual, pp.IdPuesto,
                        Me.txtCandidato.Text.Trim(), Me.dtpFecha.Value.Date, EntrevistadorElegido(),
                        Me.txtResidencia.Text.Trim(), Me.txtTelefono.Text.Trim(),
                        If(cboEscolaridad.SelectedIndex <= 0, "", Escolaridades(cboEscolaridad.SelectedIndex)),
                        Me.txtExpectativa.Text.Trim(),
                        Me.lblCentroTrabajo.Text,
                        Me.txtObservaciones.Text.Trim(),
                        If(cboRecomendacion.SelectedIndex <= 0, "", Recomendaciones(cboRecomendacion.SelectedIndex)))
                    f.VistaPrevia(Me)
                End Using
                ' After the preview, the grid is reloaded and the interview reselected, as
                ' btnGuardar_Click does.
                id = idEntrevistaActual
                CargarTablero()
                SeleccionarEnTablero(id)
            Catch ex As Exception
                MessageBox.Show("Error al armar el formato: " & ex.Message, "Entrevistas",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub btnDigitalizar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDigitalizar.Click
        ' A sheet is stored on an existing row, so a new interview must be saved first.
        If idEntrevistaActual = 0 Then
            MessageBox.Show("Guarda primero la entrevista: el escaneo se guarda junto a ella.",
                            "Entrevistas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Using dlg As New OpenFileDialog()
            dlg.Title = "Selecciona el escaneo de la hoja de entrevista FIRMADA"
            dlg.Filter = "Documentos|*.pdf;*.jpg;*.jpeg;*.png;*.tif;*.tiff|Todos los archivos|*.*"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                Dim fi As New System.IO.FileInfo(dlg.FileName)
                ' Accepted sizes run from 1 to 8,388,608 bytes. Example: a 12,000,000-byte file is
                ' reported as 11.4 MB against a limit of 8 MB; an empty file gets the same
                ' message.
                If fi.Length > MaxBytesArchivo OrElse fi.Length = 0 Then
                    MessageBox.Show("El archivo pesa " & Math.Round(fi.Length / 1024 / 1024, 1) & " MB y el límite es " & CInt(MaxBytesArchivo / 1024 / 1024) & " MB." & Environment.NewLine & Environment.NewLine & _
                                    "El escaneo se guarda DENTRO de la base, así que engorda el respaldo de la empresa. Escanéalo en blanco y negro o a menor resolución.",
                                    "Archivo demasiado grande",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                ' The whole file is held in memory as the pending scan, and GuardarEntrevista then
                ' saves it with every other field in the panel after running the same validation.
                bytesEscaneo = IO.File.ReadAllBytes(dlg.FileName)
                nombreEscaneo = IO.Path.GetFileName(dlg.FileName)
                If GuardarEntrevista() Then
                    Dim id = idEntrevistaActual
                    CargarTablero()
                    SeleccionarEnTablero(id)
                End If
            Catch ex As Exception
                ' Any exception here clears the pending scan and its name.
                bytesEscaneo = Nothing
                nombreEscaneo = ""
                MessageBox.Show("No se pudo leer el archivo: " & ex.Message, "Entrevistas",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub btnVerEscaneo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnVerEscaneo.Click
        ' There is nothing to show for an unsaved interview.
        If idEntrevistaActual = 0 Then Exit Sub
        Try
            Dim bytes As Byte() = Nothing
            Dim nombre As String = ""
            Using cn = ObtenerConexion()
                cn.Open()
                ' The sheet is read from the database, not from a pending scan, so a file that
                ' failed to save is not shown.
                Using cmd As New MySqlCommand("SELECT archivo_blob, archivo_nombre FROM rh_entrevistas WHERE id = @id", cn)
                    cmd.Parameters.AddWithValue("@id", idEntrevistaActual)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read AndAlso Not IsDBNull(dr("archivo_blob")) Then
                            bytes = CType(dr("archivo_blob"), Byte())
                            ' Without a stored name the default has no extension, and the check
                            ' below refuses it.
                            nombre = If(IsDBNull(dr("archivo_nombre")), "entrevista", Convert.ToString(dr("archivo_nombre")))
                        End If
                    End Using
                End Using
            End Using
            If bytes Is Nothing Then
                MessageBox.Show("Esta entrevista todavía no tiene la hoja firmada digitalizada.",
                                "Entrevistas", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim ext = IO.Path.GetExtension(nombre).ToLowerInvariant()
            ' Only the document types offered when digitalizing are opened; anything else is
            ' refused before a file is written.
            If Array.IndexOf(New String() {".pdf", ".jpg", ".jpeg", ".png", ".tif", ".tiff"}, ext) < 0 Then
                MessageBox.Show("La hoja guardada no es un documento que se pueda abrir desde aquí (" & ext & ").",
                                "Entrevistas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' The temp file name carries the interview id and stored name, so reopening the same
            ' sheet overwrites the earlier copy.
            Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "entrevista_" & idEntrevistaActual & "_" & nombre)
            IO.File.WriteAllBytes(ruta, bytes)
            ' UseShellExecute hands the file to whatever program is associated with its extension.
            Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir la hoja: " & ex.Message, "Entrevistas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnCerrar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCerrar.Click
        Me.Close()
    End Sub
End Class
