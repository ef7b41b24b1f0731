' Maintains the payroll concepts (bonuses and deductions) stored in the conceptos_nomina MySQL
' table, through a form that builds its own layout, loads lookup lists for periods and rules, and
' shows every concept in a read-only grid. Clicking a grid row copies its values into the edit
' controls and records its id in idSeleccionado; the Guardar, Actualizar and activate/deactivate
' actions then write to the database and end by reloading the grid and clearing the fields. Insert
' and update share one parameter builder, so both statements must keep the same parameter names.
' The rule combo is stored twice per concept, as a numeric id and as a fixed text code derived
' from the rule's displayed name. The id of the last inserted row is kept so the form can serve as
' a quick-add dialog through IFormAltaRapida.
Imports MySql.Data.MySqlClient

Public Class crudConceptosNomina
    Implements IFormAltaRapida

    ''' <summary>
    ''' Id of the concept loaded from the grid; 0 means no row is being edited, which makes
    ''' Actualizar and CambiarActivo return without doing anything.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Set only by Guardar from the insert's LastInsertedId; updates and status changes leave it
    ''' unchanged, and it stays 0 until the first insert.
    ''' </summary>
    Private idUltimoGuardado As Integer = 0

    ''' <summary>
    ''' Order matters: the table check runs before any query, the controls and combo items exist
    ''' before the combos are bound, and the rules are bound before LimpiarCampos, because
    ''' LimpiarCampos selects the "Sin regla" entry from that bound list.
    ''' </summary>
    Private Sub crudConceptosNomina_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AsegurarCampoEditablePrenomina()
        PrepararFormulario()
        CargarPeriodos()
        CargarReglas()
        CargarGrid()
        LimpiarCampos()
    End Sub

    ''' <summary>
    ''' Asks modEstructuraTablas to check the conceptos_nomina table before the first query runs;
    ''' any exception, including a failed connection, is ignored so the form still opens.
    ''' </summary>
    Private Sub AsegurarCampoEditablePrenomina()
        Try
            Using conn = variables.ObtenerConexion()
                conn.Open()
                modEstructuraTablas.AsegurarTabla(conn, "conceptos_nomina")
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets every control's text, position and size in code, fills the fixed combo lists, and only
    ''' at the end adds all controls to the form in one call.
    ''' </summary>
    Private Sub PrepararFormulario()
        Text = "CRUD de Bonos y Deducciones"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1240, 760)
        MinimumSize = New Size(800, 600)
        AutoScroll = True
        AutoScrollMinSize = New Size(1240, 760)

        lblBuscar.Text = "Buscar"
        lblBuscar.AutoSize = True
        lblBuscar.Location = New Point(24, 24)
        txtBuscar.Location = New Point(120, 22)
        txtBuscar.Size = New Size(360, 22)
        btnBuscar.Text = "Buscar"
        btnBuscar.Location = New Point(500, 20)
        btnBuscar.Size = New Size(90, 28)
        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Point(600, 20)
        btnRefrescar.Size = New Size(90, 28)

        lblDescripcion.Text = "Descripcion"
        lblDescripcion.AutoSize = True
        lblDescripcion.Location = New Point(24, 76)
        txtDescripcion.Location = New Point(120, 74)
        txtDescripcion.Size = New Size(360, 22)

        lblTipo.Text = "Tipo"
        lblTipo.AutoSize = True
        lblTipo.Location = New Point(24, 116)
        cboTipo.Location = New Point(120, 114)
        cboTipo.Size = New Size(190, 22)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' The Tipo choices come from modConceptoNomina.TiposCapturables, so the list can only be
        ' changed there.
        cboTipo.Items.AddRange(modConceptoNomina.TiposCapturables())

        lblPeriodo.Text = "Periodo"
        lblPeriodo.AutoSize = True
        lblPeriodo.Location = New Point(360, 116)
        cboPeriodo.Location = New Point(470, 114)
        cboPeriodo.Size = New Size(220, 22)
        cboPeriodo.DropDownStyle = ComboBoxStyle.DropDownList

        ' The quick-add button is created here, not in the designer, and placed just right of the
        ' period combo; the combo's position and size must therefore be set first, because Right
        ' and Height are read from it.
        btnNuevoPeriodo = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar nuevo periodo")
        btnNuevoPeriodo.Location = New Point(cboPeriodo.Right + 4, cboPeriodo.Top)
        btnNuevoPeriodo.Size = New Size(26, cboPeriodo.Height)
        ' Links the button to the period combo, passing a factory that makes a new crudPeriodos
        ' form and CargarPeriodos as the routine that reloads the list.
        modAltaRapidaCombo.VincularAltaRapida(btnNuevoPeriodo, cboPeriodo, Function() New crudPeriodos(), AddressOf CargarPeriodos)

        lblTipoValor.Text = "Equivalencia"
        lblTipoValor.AutoSize = True
        lblTipoValor.Location = New Point(24, 156)
        cboTipoValor.Location = New Point(120, 154)
        cboTipoValor.Size = New Size(190, 22)
        cboTipoValor.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoValor.Items.AddRange(New Object() {"MONTO", "PORCENTAJE"})

        lblValor.Text = "Valor"
        lblValor.AutoSize = True
        lblValor.Location = New Point(360, 156)
        numValor.Location = New Point(470, 154)
        numValor.Size = New Size(120, 22)
        numValor.DecimalPlaces = 2
        ' With two decimal places, the largest amount that can be entered is 9,999,999.00; the
        ' same limits apply to numFactor.
        numValor.Maximum = 9999999
        numValor.ThousandsSeparator = True

        lblPeriodicidad.Text = "Periodicidad"
        lblPeriodicidad.AutoSize = True
        lblPeriodicidad.Location = New Point(24, 196)
        cboPeriodicidad.Location = New Point(120, 194)
        cboPeriodicidad.Size = New Size(190, 22)
        cboPeriodicidad.DropDownStyle = ComboBoxStyle.DropDownList
        ' These texts are saved as they are in the periodicidad column, and CargarDetalleDesdeFila
        ' selects them again by matching the stored text.
        cboPeriodicidad.Items.AddRange(New Object() {"Periodo", "Semanal", "Catorcenal", "Quincenal", "Mensual", "Unico"})

        lblTipoAplicacion.Text = "Aplicacion"
        lblTipoAplicacion.AutoSize = True
        lblTipoAplicacion.Location = New Point(360, 196)
        cboTipoAplicacion.Location = New Point(470, 194)
        cboTipoAplicacion.Size = New Size(220, 22)
        cboTipoAplicacion.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoAplicacion.Items.AddRange(New Object() {"AUTOMATICA", "CAPTURA_NOMINA", "PRESTAMO"})

        lblRegla.Text = "Regla"
        lblRegla.AutoSize = True
        lblRegla.Location = New Point(730, 116)
        cboRegla.Location = New Point(840, 114)
        cboRegla.Size = New Size(250, 22)
        cboRegla.DropDownStyle = ComboBoxStyle.DropDownList

        btnNuevaRegla = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar nueva regla de nomina")
        btnNuevaRegla.Location = New Point(cboRegla.Right + 4, cboRegla.Top)
        btnNuevaRegla.Size = New Size(26, cboRegla.Height)
        ' Same pattern as the period button: a crudReglasNomina form is the factory and
        ' CargarReglas reloads the rule list.
        modAltaRapidaCombo.VincularAltaRapida(btnNuevaRegla, cboRegla, Function() New crudReglasNomina(), AddressOf CargarReglas)

        lblTipoCalculo.Text = "Calculo"
        lblTipoCalculo.AutoSize = True
        lblTipoCalculo.Location = New Point(730, 156)
        cboTipoCalculo.Location = New Point(840, 154)
        cboTipoCalculo.Size = New Size(250, 22)
        cboTipoCalculo.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoCalculo.Items.AddRange(New Object() {"MONTO_FIJO", "MONTO_CAPTURABLE", "FACTOR_CANTIDAD", "DIAS_FACTOR", "PRESTAMO"})

        lblFactor.Text = "Factor"
        lblFactor.AutoSize = True
        lblFactor.Location = New Point(730, 196)
        numFactor.Location = New Point(840, 194)
        numFactor.Size = New Size(120, 22)
        numFactor.DecimalPlaces = 2
        numFactor.Maximum = 9999999
        numFactor.ThousandsSeparator = True

        chkRequiereAprobacion.Text = "Requiere aprobacion"
        chkRequiereAprobacion.Location = New Point(24, 236)
        chkRequiereAprobacion.Size = New Size(150, 24)
        chkEditablePrenomina.Text = "Editable prenomina"
        chkEditablePrenomina.Location = New Point(200, 236)
        chkEditablePrenomina.Size = New Size(145, 24)
        chkEditablePrenomina.Checked = True
        chkRemovible.Text = "Removible"
        chkRemovible.Location = New Point(360, 236)
        chkRemovible.Size = New Size(100, 24)
        chkRemovible.Checked = True
        chkActivo.Text = "Activo"
        chkActivo.Location = New Point(500, 236)
        chkActivo.Size = New Size(100, 24)
        chkActivo.Checked = True

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(1090, 74)
        btnNuevo.Size = New Size(110, 30)
        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(1090, 114)
        btnGuardar.Size = New Size(110, 30)
        btnActualizar.Text = "Actualizar"
        btnActualizar.Location = New Point(1090, 154)
        btnActualizar.Size = New Size(110, 30)
        btnDesactivar.Text = "Desactivar"
        btnDesactivar.Location = New Point(1090, 194)
        btnDesactivar.Size = New Size(110, 30)
        btnActivar.Text = "Activar"
        btnActivar.Location = New Point(1090, 234)
        btnActivar.Size = New Size(110, 30)

        dgvConceptos.Location = New Point(24, 300)
        dgvConceptos.Size = New Size(1176, 430)
        dgvConceptos.AllowUserToAddRows = False
        dgvConceptos.AllowUserToDeleteRows = False
        dgvConceptos.ReadOnly = True
        dgvConceptos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvConceptos.MultiSelect = False
        dgvConceptos.RowHeadersVisible = False
        dgvConceptos.AutoGenerateColumns = False
        PrepararGrid()

        ' Every control created or positioned above must be listed here or it will not appear,
        ' including both quick-add buttons.
        Controls.AddRange(New Control() {
            lblBuscar, txtBuscar, btnBuscar, btnRefrescar,
            lblDescripcion, txtDescripcion, lblTipo, cboTipo, lblPeriodo, cboPeriodo, btnNuevoPeriodo,
            lblTipoValor, cboTipoValor, lblValor, numValor,
            lblPeriodicidad, cboPeriodicidad, lblTipoAplicacion, cboTipoAplicacion,
            lblRegla, cboRegla, btnNuevaRegla,
            lblTipoCalculo, cboTipoCalculo, lblFactor, numFactor,
            chkRequiereAprobacion, chkEditablePrenomina, chkRemovible, chkActivo,
            btnNuevo, btnGuardar, btnActualizar, btnDesactivar, btnActivar, dgvConceptos
        })
    End Sub

    ''' <summary>
    ''' Grid columns are defined by hand and bound by name, so each column Name must equal a column
    ''' alias returned by the SELECT in CargarGrid; a mismatched name leaves that column empty.
    ''' </summary>
    Private Sub PrepararGrid()
        dgvConceptos.Columns.Clear()
        dgvConceptos.Columns.Add("id", "ID")
        dgvConceptos.Columns.Add("descripcion", "Descripcion")
        dgvConceptos.Columns.Add("tipo", "Tipo")
        dgvConceptos.Columns.Add("periodo", "Periodo")
        dgvConceptos.Columns.Add("tipo_valor", "Equivalencia")
        dgvConceptos.Columns.Add("valor", "Valor")
        dgvConceptos.Columns.Add("periodicidad", "Periodicidad")
        dgvConceptos.Columns.Add("tipo_aplicacion", "Aplicacion")
        dgvConceptos.Columns.Add("id_regla_nomina", "id_regla_nomina")
        dgvConceptos.Columns.Add("regla_codigo", "Regla")
        dgvConceptos.Columns.Add("tipo_calculo", "Calculo")
        dgvConceptos.Columns.Add("factor", "Factor")
        dgvConceptos.Columns.Add("requiere_aprobacion", "Aprob")
        dgvConceptos.Columns.Add("editable_prenomina", "Edit. pre")
        dgvConceptos.Columns.Add("removible", "Removible")
        dgvConceptos.Columns.Add("activo", "activo")
        dgvConceptos.Columns.Add("activo_texto", "Activo")
        ' Setting DataPropertyName to the column name is what lets the DataTable bind to these
        ' columns, since automatic column generation is turned off.
        For Each col As DataGridViewColumn In dgvConceptos.Columns
            col.DataPropertyName = col.Name
        Next
        ' activo and id_regla_nomina stay hidden: they hold the raw values that
        ' CargarDetalleDesdeFila needs, while activo_texto shows the Si/No form.
        dgvConceptos.Columns("activo").Visible = False
        dgvConceptos.Columns("id_regla_nomina").Visible = False
        dgvConceptos.Columns("id").Width = 55
        dgvConceptos.Columns("descripcion").Width = 220
        dgvConceptos.Columns("tipo").Width = 100
        dgvConceptos.Columns("periodo").Width = 150
        dgvConceptos.Columns("tipo_valor").Width = 110
        dgvConceptos.Columns("valor").Width = 90
        dgvConceptos.Columns("periodicidad").Width = 110
        dgvConceptos.Columns("tipo_aplicacion").Width = 130
        dgvConceptos.Columns("regla_codigo").Width = 170
        dgvConceptos.Columns("tipo_calculo").Width = 130
        dgvConceptos.Columns("factor").Width = 80
        dgvConceptos.Columns("requiere_aprobacion").Width = 65
        dgvConceptos.Columns("editable_prenomina").Width = 75
        dgvConceptos.Columns("removible").Width = 80
        dgvConceptos.Columns("activo_texto").Width = 75
    End Sub

    ''' <summary>
    ''' Builds the period list in a local DataTable so a placeholder can come first; if the query
    ''' fails, the combo is still bound with only that placeholder.
    ''' </summary>
    Private Sub CargarPeriodos()
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("descripcion", GetType(String))
        ' The row with id 0 stands for "no period"; AgregarParametros turns a selected value of 0
        ' into NULL for id_periodo.
        dt.Rows.Add(0, "Sin periodo")
        Try
            Using conn = variables.ObtenerConexion()
                conn.Open()
                Using da As New MySqlDataAdapter("SELECT id, descripcion FROM periodos ORDER BY id", conn)
                    ' Fill appends the rows read from the database to the table, which already has
                    ' id and descripcion columns, so the placeholder stays in first place.
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar periodos: " & ex.Message, "Periodos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' DataSource is assigned before DisplayMember and ValueMember, the same order used in
        ' CargarReglas.
        cboPeriodo.DataSource = dt
        cboPeriodo.DisplayMember = "descripcion"
        cboPeriodo.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Loads only active rules, sorted by name. The name is displayed and the id becomes the value
    ''' written to id_regla_nomina.
    ''' </summary>
    Private Sub CargarReglas()
        Dim dt As New DataTable()
        Try
            Using conn = variables.ObtenerConexion()
                conn.Open()
                Using da As New MySqlDataAdapter("SELECT id, nombre FROM reglas_nomina WHERE activo = 1 ORDER BY nombre", conn)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar reglas de nomina: " & ex.Message, "Reglas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' When the query fails, the empty table gets the two columns anyway, so that binding
            ' DisplayMember and ValueMember below does not fail on an unknown member.
            If Not dt.Columns.Contains("id") Then dt.Columns.Add("id", GetType(Integer))
            If Not dt.Columns.Contains("nombre") Then dt.Columns.Add("nombre", GetType(String))
        End Try
        cboRegla.DataSource = dt
        cboRegla.DisplayMember = "nombre"
        cboRegla.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Reloads the grid from the database; an empty filter returns every concept, active or not.
    ''' </summary>
    Private Sub CargarGrid(Optional filtro As String = "")
        Try
            Using conn = variables.ObtenerConexion()
                conn.Open()
                ' The WHERE clause short-circuits on an empty filter; otherwise it keeps rows
                ' whose name or tipo contains the text, for example "bono" matches any concept
                ' with "bono" in either field. Flags become Si/No, a NULL editable_prenomina shows
                ' as No and a NULL removible as Si. The Regla column shows the joined rule name,
                ' or the stored regla_codigo when there is no matching rule.
                Dim sql As String =
                    "SELECT c.id, c.nombre AS descripcion, c.tipo, IFNULL(p.descripcion, '') AS periodo, c.tipo_valor, c.valor, IFNULL(c.periodicidad, '') AS periodicidad, c.tipo_aplicacion, c.id_regla_nomina, IFNULL(r.nombre, c.regla_codigo) AS regla_codigo, c.tipo_calculo, c.factor, IF(c.requiere_aprobacion = 1, 'Si', 'No') AS requiere_aprobacion, IF(IFNULL(c.editable_prenomina,0) = 1, 'Si', 'No') AS editable_prenomina, IF(IFNULL(c.removible,1) = 1, 'Si', 'No') AS removible, c.activo, IF(c.activo = 1, 'Si', 'No') AS activo_texto FROM conceptos_nomina c LEFT JOIN periodos p ON p.id = c.id_periodo LEFT JOIN reglas_nomina r ON r.id = c.id_regla_nomina WHERE (@filtro = '' OR c.nombre LIKE CONCAT('%', @filtro, '%') OR c.tipo LIKE CONCAT('%', @filtro, '%')) ORDER BY c.tipo, c.nombre"
                Using da As New MySqlDataAdapter(sql, conn)
                    ' The filter is trimmed here, so a search made only of spaces behaves like no
                    ' filter.
                    da.SelectCommand.Parameters.AddWithValue("@filtro", filtro.Trim())
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' On failure the grid keeps its previous DataSource and only an error message
                    ' is shown.
                    dgvConceptos.DataSource = dt
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar conceptos: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the form to new-record mode: clears idSeleccionado, sets each field to its default,
    ''' and enables only Guardar.
    ''' </summary>
    Private Sub LimpiarCampos()
        idSeleccionado = 0
        txtDescripcion.Clear()
        If cboTipo.Items.Count > 0 Then cboTipo.SelectedIndex = 0
        ' Selects the "Sin periodo" placeholder row that CargarPeriodos added with id 0.
        If cboPeriodo.Items.Count > 0 Then cboPeriodo.SelectedValue = 0
        If cboTipoValor.Items.Count > 0 Then cboTipoValor.SelectedIndex = 0
        numValor.Value = 0
        If cboPeriodicidad.Items.Count > 0 Then cboPeriodicidad.SelectedIndex = 0
        ' The combo is a DropDownList, so setting Text selects the item with that exact text.
        If cboTipoAplicacion.Items.Count > 0 Then cboTipoAplicacion.Text = "CAPTURA_NOMINA"
        ' Selects the rule row named "Sin regla"; if no such row exists, SeleccionarReglaPorNombre
        ' falls back to the first rule in the list.
        SeleccionarReglaPorNombre("Sin regla")
        If cboTipoCalculo.Items.Count > 0 Then cboTipoCalculo.Text = "MONTO_FIJO"
        numFactor.Value = 0
        chkRequiereAprobacion.Checked = False
        chkEditablePrenomina.Checked = True
        chkRemovible.Checked = True
        chkActivo.Checked = True
        btnGuardar.Enabled = True
        btnActualizar.Enabled = False
        btnDesactivar.Enabled = False
        btnActivar.Enabled = False
        txtDescripcion.Focus()
    End Sub

    ''' <summary>
    ''' Returns the id of the most recently inserted concept, as required by IFormAltaRapida.
    ''' </summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return idUltimoGuardado
        End Get
    End Property

    ''' <summary>
    ''' Requires a non-blank description and a selection in each DropDownList combo except the
    ''' period, which may stay on its placeholder. An empty rule list, as after a failed
    ''' CargarReglas, blocks saving.
    ''' </summary>
    Private Function Validar() As Boolean
        If txtDescripcion.Text.Trim() = "" Then
            MessageBox.Show("Captura la descripcion.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDescripcion.Focus()
            Return False
        End If
        If cboTipo.SelectedIndex < 0 OrElse cboTipoValor.SelectedIndex < 0 OrElse cboPeriodicidad.SelectedIndex < 0 OrElse cboTipoAplicacion.SelectedIndex < 0 OrElse cboRegla.SelectedIndex < 0 OrElse cboTipoCalculo.SelectedIndex < 0 Then
            MessageBox.Show("Selecciona tipo, equivalencia, periodicidad, aplicacion, regla y calculo.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Inserts a new concept built from the current fields; when validation fails or an error
    ''' occurs, the fields are kept so the user can fix them.
    ''' </summary>
    Private Sub Guardar()
        If Not Validar() Then Return
        Try
            Using conn = variables.ObtenerConexion()
                conn.Open()
                Dim sql As String = "INSERT INTO conceptos_nomina(nombre, tipo, id_periodo, tipo_valor, valor, periodicidad, tipo_aplicacion, regla_codigo, id_regla_nomina, tipo_calculo, factor, requiere_aprobacion, editable_prenomina, removible, activo) VALUES(@descripcion, @tipo, @id_periodo, @tipo_valor, @valor, @periodicidad, @tipo_aplicacion, @regla_codigo, @id_regla_nomina, @tipo_calculo, @factor, @requiere_aprobacion, @editable_prenomina, @removible, @activo)"
                Using cmd As New MySqlCommand(sql, conn)
                    AgregarParametros(cmd)
                    cmd.ExecuteNonQuery()
                    ' Keeps the generated id for the IdGuardado property before the form is
                    ' cleared.
                    idUltimoGuardado = CInt(cmd.LastInsertedId)
                End Using
            End Using
            ' Reload and clear run only when the insert succeeds, since an exception skips to the
            ' message.
            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes all edited fields back to the row chosen in the grid; nothing happens until a row has
    ''' been clicked.
    ''' </summary>
    Private Sub Actualizar()
        If idSeleccionado = 0 Then Return
        If Not Validar() Then Return
        Try
            Using conn = variables.ObtenerConexion()
                conn.Open()
                Dim sql As String = "UPDATE conceptos_nomina SET nombre=@descripcion, tipo=@tipo, id_periodo=@id_periodo, tipo_valor=@tipo_valor, valor=@valor, periodicidad=@periodicidad, tipo_aplicacion=@tipo_aplicacion, regla_codigo=@regla_codigo, id_regla_nomina=@id_regla_nomina, tipo_calculo=@tipo_calculo, factor=@factor, requiere_aprobacion=@requiere_aprobacion, editable_prenomina=@editable_prenomina, removible=@removible, activo=@activo WHERE id=@id"
                Using cmd As New MySqlCommand(sql, conn)
                    AgregarParametros(cmd)
                    ' @id is added after the shared parameters because only the UPDATE statement
                    ' uses it.
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al actualizar: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the same parameter set used by both the INSERT and the UPDATE, taking each value from
    ''' its control. Each checkbox is stored as 1 or 0.
    ''' </summary>
    Private Sub AgregarParametros(ByVal cmd As MySqlCommand)
        cmd.Parameters.AddWithValue("@descripcion", txtDescripcion.Text.Trim())
        cmd.Parameters.AddWithValue("@tipo", cboTipo.Text)
        ' A missing selection or the placeholder id 0 is stored as NULL, which CargarGrid later
        ' shows as an empty period.
        If cboPeriodo.SelectedValue Is Nothing OrElse CInt(cboPeriodo.SelectedValue) = 0 Then
            cmd.Parameters.AddWithValue("@id_periodo", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@id_periodo", CInt(cboPeriodo.SelectedValue))
        End If
        cmd.Parameters.AddWithValue("@tipo_valor", cboTipoValor.Text)
        cmd.Parameters.AddWithValue("@valor", numValor.Value)
        cmd.Parameters.AddWithValue("@periodicidad", cboPeriodicidad.Text)
        cmd.Parameters.AddWithValue("@tipo_aplicacion", cboTipoAplicacion.Text)
        ' The rule is stored twice. For example, selecting a rule named "Prestamo activo" whose id
        ' is 7 writes regla_codigo PRESTAMO_ACTIVO and id_regla_nomina 7.
        cmd.Parameters.AddWithValue("@regla_codigo", CodigoReglaSeleccionada())
        cmd.Parameters.AddWithValue("@id_regla_nomina", ValorReglaNomina())
        cmd.Parameters.AddWithValue("@tipo_calculo", cboTipoCalculo.Text)
        cmd.Parameters.AddWithValue("@factor", numFactor.Value)
        cmd.Parameters.AddWithValue("@requiere_aprobacion", If(chkRequiereAprobacion.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@editable_prenomina", If(chkEditablePrenomina.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@removible", If(chkRemovible.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))
    End Sub

    ''' <summary>
    ''' Returns the selected rule id, or DBNull when nothing usable is selected.
    ''' </summary>
    Private Function ValorReglaNomina() As Object
        ' SelectedValue can hold the whole DataRowView instead of the id while the list is being
        ' bound, before ValueMember is applied; that case is stored as NULL.
        If cboRegla.SelectedValue Is Nothing OrElse TypeOf cboRegla.SelectedValue Is DataRowView Then Return DBNull.Value
        Return CInt(cboRegla.SelectedValue)
    End Function

    ''' <summary>
    ''' Turns the displayed rule name, trimmed and compared without case, into one of the fixed
    ''' codes; any other name, including "Sin regla", gives NINGUNA.
    ''' </summary>
    Private Function CodigoReglaSeleccionada() As String
        Dim nombre = cboRegla.Text.Trim()
        If String.Equals(nombre, "Pierde bono con 2 retardos", StringComparison.OrdinalIgnoreCase) Then Return "PIERDE_CON_2_RETARDOS"
        If String.Equals(nombre, "Pierde bono con falta", StringComparison.OrdinalIgnoreCase) Then Return "PIERDE_CON_FALTA"
        If String.Equals(nombre, "Prestamo activo", StringComparison.OrdinalIgnoreCase) Then Return "PRESTAMO_ACTIVO"
        Return "NINGUNA"
    End Function

    ''' <summary>
    ''' Selects a rule by its displayed name. If no row has that name, the argument is treated as a
    ''' stored code and converted back to its name.
    ''' </summary>
    Private Sub SeleccionarReglaPorNombre(nombre As String)
        ' Does nothing before CargarReglas has bound the combo, since the items are not
        ' DataRowView rows until then.
        If cboRegla.DataSource Is Nothing Then Return
        ' The first pass compares the argument with each row's nombre, ignoring case, and stops at
        ' the first match.
        For i = 0 To cboRegla.Items.Count - 1
            Dim row = TryCast(cboRegla.Items(i), DataRowView)
            If row Is Nothing Then Continue For
            If String.Equals(row("nombre").ToString(), nombre, StringComparison.OrdinalIgnoreCase) Then
                cboRegla.SelectedIndex = i
                Return
            End If
        Next
        ' A recursive call never recurses again: the mapped names are not codes, so a second miss
        ' reaches the last branch. For example, PIERDE_CON_FALTA retries with "Pierde bono con
        ' falta", and if that row is also missing, the first rule is selected.
        If nombre = "NINGUNA" Then
            SeleccionarReglaPorNombre("Sin regla")
        ElseIf nombre = "PIERDE_CON_2_RETARDOS" Then
            SeleccionarReglaPorNombre("Pierde bono con 2 retardos")
        ElseIf nombre = "PIERDE_CON_FALTA" Then
            SeleccionarReglaPorNombre("Pierde bono con falta")
        ElseIf nombre = "PRESTAMO_ACTIVO" Then
            SeleccionarReglaPorNombre("Prestamo activo")
        ElseIf cboRegla.Items.Count > 0 Then
            cboRegla.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Changes only the activo column of the selected concept (0 deactivates, 1 activates), so rows
    ''' are never deleted from this form.
    ''' </summary>
    Private Sub CambiarActivo(activo As Integer)
        If idSeleccionado = 0 Then Return
        Try
            Using conn = variables.ObtenerConexion()
                conn.Open()
                Using cmd As New MySqlCommand("UPDATE conceptos_nomina SET activo=@activo WHERE id=@id", conn)
                    cmd.Parameters.AddWithValue("@activo", activo)
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al cambiar estatus: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the edit controls from a grid row and switches to edit mode. Cells are read by column
    ''' name, so it depends on the aliases returned by CargarGrid.
    ''' </summary>
    Private Sub CargarDetalleDesdeFila(fila As DataGridViewRow)
        idSeleccionado = CInt(fila.Cells("id").Value)
        txtDescripcion.Text = fila.Cells("descripcion").Value.ToString()
        cboTipo.Text = fila.Cells("tipo").Value.ToString()
        cboTipoValor.Text = fila.Cells("tipo_valor").Value.ToString()
        numValor.Value = Convert.ToDecimal(fila.Cells("valor").Value)
        cboPeriodicidad.Text = fila.Cells("periodicidad").Value.ToString()
        cboTipoAplicacion.Text = fila.Cells("tipo_aplicacion").Value.ToString()
        ' Rows with a rule id select it by value; rows without one fall back to matching the
        ' regla_codigo column, which holds the rule name or the stored code.
        If fila.Cells("id_regla_nomina").Value IsNot Nothing AndAlso Not IsDBNull(fila.Cells("id_regla_nomina").Value) AndAlso fila.Cells("id_regla_nomina").Value.ToString() <> "" Then
            cboRegla.SelectedValue = CInt(fila.Cells("id_regla_nomina").Value)
        Else
            SeleccionarReglaPorNombre(fila.Cells("regla_codigo").Value.ToString())
        End If
        cboTipoCalculo.Text = fila.Cells("tipo_calculo").Value.ToString()
        numFactor.Value = Convert.ToDecimal(fila.Cells("factor").Value)
        ' These flags arrive as the Si/No text built in the SELECT, so they are compared with "Si"
        ' rather than read as numbers.
        chkRequiereAprobacion.Checked = (fila.Cells("requiere_aprobacion").Value.ToString() = "Si")
        chkEditablePrenomina.Checked = (fila.Cells("editable_prenomina").Value.ToString() = "Si")
        chkRemovible.Checked = (fila.Cells("removible").Value.ToString() = "Si")
        ' activo is read from the hidden numeric column, not from the Si/No text column.
        chkActivo.Checked = (Convert.ToInt32(fila.Cells("activo").Value) = 1)
        Dim periodoTexto = fila.Cells("periodo").Value.ToString()
        ' The grid holds only the period's description, so the combo is first reset to the
        ' placeholder and then matched by text. The first period with that description is chosen,
        ' and an unmatched text leaves "Sin periodo" selected.
        cboPeriodo.SelectedValue = 0
        If periodoTexto <> "" Then
            For Each item As DataRowView In cboPeriodo.Items
                If item("descripcion").ToString() = periodoTexto Then
                    cboPeriodo.SelectedValue = CInt(item("id"))
                    Exit For
                End If
            Next
        End If
        ' Guardar is disabled while a row is loaded, and only the status button that would change
        ' the current state is enabled.
        btnGuardar.Enabled = False
        btnActualizar.Enabled = True
        btnDesactivar.Enabled = chkActivo.Checked
        btnActivar.Enabled = Not chkActivo.Checked
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        Guardar()
    End Sub

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        Actualizar()
    End Sub

    Private Sub btnDesactivar_Click(sender As Object, e As EventArgs) Handles btnDesactivar.Click
        CambiarActivo(0)
    End Sub

    Private Sub btnActivar_Click(sender As Object, e As EventArgs) Handles btnActivar.Click
        CambiarActivo(1)
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarCampos()
    End Sub

    ''' <summary>
    ''' Searches with the text exactly as typed; CargarGrid trims it.
    ''' </summary>
    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        CargarGrid(txtBuscar.Text)
    End Sub

    ''' <summary>
    ''' Clears the search box before reloading so the box matches the unfiltered list.
    ''' </summary>
    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        txtBuscar.Clear()
        CargarGrid()
    End Sub

    ''' <summary>
    ''' Clicks on the column header report row index -1 and are ignored.
    ''' </summary>
    Private Sub dgvConceptos_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvConceptos.CellClick
        If e.RowIndex >= 0 Then CargarDetalleDesdeFila(dgvConceptos.Rows(e.RowIndex))
    End Sub
End Class
