' Records uniform handouts to employees and keeps the garment catalog they are chosen from, in a
' two-tab form laid out entirely in code. On load the branch combo is filled, the catalog is
' seeded if its table is empty, and then garments and deliveries are loaded. The cargando flag is
' shared by every reload: it is True while a combo or grid is being rebound, and the change
' handlers skip their queries while it is set. Deliveries are created through Entregar, closed as
' returned or lost through modRhUniformes.Cerrar, and printed as a signed receipt. Amounts in the
' grid and on the receipt are read from the delivery row's costo_unitario, not from the catalog's
' current price.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Collections.Generic

Public Class rhUniformes
    ' Entregas de uniformes a los trabajadores. Se anotan al momento, y el costo de cada
    ' día se congela en la misma entrega: subir los precios más adelante no obliga a
    ' recalcular nada de lo que ya se entregó.

    Private cargando As Boolean = False
    ''' <summary>
    ''' Employee chosen with the search button; 0 means none, and btnEntregar refuses to record a
    ''' delivery while it is 0.
    ''' </summary>
    Private idEmpleadoActual As Integer = 0
    ''' <summary>
    ''' Catalog row being edited: 0 makes btnPrendaGuardar insert a new garment, and any positive
    ''' value makes it update that row.
    ''' </summary>
    Private idPrendaSel As Integer = 0

    ''' <summary>
    ''' Order matters: Preparar must run first because it adds the controls the loaders fill, and
    ''' SembrarSiVacio runs before CargarPrendas so a fresh database already shows the seeded
    ''' garments in the combo.
    ''' </summary>
    Private Sub rhUniformes_Load(sender As Object, e As EventArgs) Handles Me.Load
        Preparar()
        TemaVisual.AplicarTema(Me)
        ' Filling the branch combo raises SelectedIndexChanged; the flag keeps that handler from
        ' querying deliveries before the catalog is ready.
        cargando = True
        CargarConTodas(cboSucursal, True)
        cargando = False
        SembrarSiVacio()
        CargarPrendas()
        ' cargando is False again here, so CargarEntregas does not return early.
        CargarEntregas()
    End Sub

    ''' <summary>
    ''' Positions and configures the fields' controls on two tab pages using absolute coordinates;
    ''' calling it a second time would add the tabs and grid columns again.
    ''' </summary>
    Private Sub Preparar()
        Me.Text = "Control de uniformes"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1100, 640)
        ' The minimum size equals the starting size because no control is anchored, so a smaller
        ' window would cut off the layout.
        Me.MinimumSize = New Size(1100, 640)

        tabs.SetBounds(10, 10, 1080, 620)
        Dim tabEntregas As New TabPage("Entregas")
        Dim tabCatalogo As New TabPage("Catálogo de prendas")
        tabs.TabPages.AddRange(New TabPage() {tabEntregas, tabCatalogo})
        Me.Controls.Add(tabs)

        ' ENTREGAS
        tabEntregas.Controls.Add(New Label With {.Text = "Sucursal", .Left = 12, .Top = 16, .AutoSize = True})
        cboSucursal.SetBounds(100, 13, 190, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        tabEntregas.Controls.Add(cboSucursal)

        tabEntregas.Controls.Add(New Label With {.Text = "Empleado", .Left = 310, .Top = 16, .AutoSize = True})
        txtEmpleado.SetBounds(385, 13, 280, 22)
        txtEmpleado.ReadOnly = True
        tabEntregas.Controls.Add(txtEmpleado)

        tabEntregas.Controls.Add(New Label With {.Text = "Prenda", .Left = 12, .Top = 48, .AutoSize = True})
        cboPrenda.SetBounds(100, 45, 190, 22)
        cboPrenda.DropDownStyle = ComboBoxStyle.DropDownList
        tabEntregas.Controls.Add(cboPrenda)

        tabEntregas.Controls.Add(New Label With {.Text = "Talla", .Left = 310, .Top = 48, .AutoSize = True})
        cboTalla.SetBounds(385, 45, 100, 22)
        ' Left with the default editable style, unlike the branch and garment combos, so its Text
        ' can be a size that is not in the list.
        tabEntregas.Controls.Add(cboTalla)

        tabEntregas.Controls.Add(New Label With {.Text = "Cantidad", .Left = 505, .Top = 48, .AutoSize = True})
        nudCantidad.SetBounds(575, 45, 60, 22)
        ' Quantity is limited to 1..99, so the CInt in btnEntregar_Click always receives a whole
        ' number in that range.
        nudCantidad.Minimum = 1 : nudCantidad.Maximum = 99 : nudCantidad.Value = 1
        tabEntregas.Controls.Add(nudCantidad)

        tabEntregas.Controls.Add(New Label With {.Text = "Fecha", .Left = 655, .Top = 48, .AutoSize = True})
        dtpFecha.SetBounds(700, 45, 110, 22) : dtpFecha.Format = DateTimePickerFormat.Short
        tabEntregas.Controls.Add(dtpFecha)

        tabEntregas.Controls.Add(New Label With {.Text = "Observaciones", .Left = 12, .Top = 80, .AutoSize = True})
        txtObs.SetBounds(100, 77, 565, 22) : txtObs.MaxLength = 255
        tabEntregas.Controls.Add(txtObs)

        btnEntregar.Text = "Entregar"
        btnEntregar.SetBounds(830, 13, 120, 54)
        btnEntregar.Font = New Font(Me.Font, FontStyle.Bold)
        tabEntregas.Controls.Add(btnEntregar)

        tabEntregas.Controls.Add(New Label With {.Text = "Buscar", .Left = 12, .Top = 116, .AutoSize = True})
        txtBuscar.SetBounds(70, 112, 230, 22) : tabEntregas.Controls.Add(txtBuscar)
        chkPendientes.Text = "Solo lo que no han devuelto"
        chkPendientes.SetBounds(320, 112, 210, 22) : tabEntregas.Controls.Add(chkPendientes)

        lblResumen.SetBounds(545, 116, 500, 20)
        lblResumen.Font = New Font(Me.Font, FontStyle.Bold)
        tabEntregas.Controls.Add(lblResumen)

        btnDevolver.Text = "Devolvió" : btnDevolver.SetBounds(12, 144, 110, 26)
        btnPerdido.Text = "Se perdió" : btnPerdido.SetBounds(128, 144, 110, 26)
        btnComprobante.Text = "Comprobante" : btnComprobante.SetBounds(244, 144, 120, 26)
        tabEntregas.Controls.AddRange(New Control() {btnDevolver, btnPerdido, btnComprobante})

        dgv.SetBounds(12, 178, 1040, 400)
        ConfigurarGrid(dgv)
        ' Each tuple is column name, header and width; the name doubles as DataPropertyName, so it
        ' must match a column alias in the CargarEntregas query.
        For Each c As Tuple(Of String, String, Integer) In New Tuple(Of String, String, Integer)() _
            {Tuple.Create("id", "id", 0),
             Tuple.Create("empleado", "Empleado", 240),
             Tuple.Create("prenda", "Prenda", 120),
             Tuple.Create("talla", "Talla", 70),
             Tuple.Create("cantidad", "Cant.", 50),
             Tuple.Create("importe", "Importe", 90),
             Tuple.Create("fecha_entrega", "Entregada", 90),
             Tuple.Create("estado", "Estado", 100),
             Tuple.Create("fecha_devolucion", "Cerrada", 90)}
            ' Math.Max raises a width of 0 to 5 because a DataGridView column throws when Width is
            ' below its default MinimumWidth of 5; the id column starts at 0, becomes 5 here, and
            ' is hidden just below.
            dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = c.Item1, .HeaderText = c.Item2, .Width = Math.Max(c.Item3, 5), .DataPropertyName = c.Item1})
        Next
        dgv.Columns("id").Visible = False
        ' C2 formats the importe as currency using the current culture's symbol and separators.
        dgv.Columns("importe").DefaultCellStyle.Format = "C2"
        dgv.Columns("fecha_entrega").DefaultCellStyle.Format = "dd/MM/yyyy"
        dgv.Columns("fecha_devolucion").DefaultCellStyle.Format = "dd/MM/yyyy"
        tabEntregas.Controls.Add(dgv)

        ' CargarEntregas is handed over as the reload routine for the search box.
        modBusquedaDinamica.Vincular(txtBuscar, dgv, AddressOf CargarEntregas)
        ' The employee search is opened with empty text and the branch selected in cboSucursal at
        ' the time of the click; the chosen id is passed to AsignarEmpleado.
        AgregarBotonBusqueda(Me, txtEmpleado, "Buscar empleado (F9)",
            Function() New BuscarEmpleadoForm("", IdSeleccionado(cboSucursal)),
            AddressOf AsignarEmpleado, Nothing)

        ' CATÁLOGO DE PRENDAS
        tabCatalogo.Controls.Add(New Label With {.Text = "Prenda", .Left = 12, .Top = 16, .AutoSize = True})
        txtNombre.SetBounds(100, 13, 200, 22) : txtNombre.MaxLength = 80
        tabCatalogo.Controls.Add(txtNombre)

        tabCatalogo.Controls.Add(New Label With {.Text = "Tallas", .Left = 320, .Top = 16, .AutoSize = True})
        txtTallas.SetBounds(370, 13, 260, 22) : txtTallas.MaxLength = 200
        Dim ayuda As New ToolTip()
        ayuda.SetToolTip(txtTallas, "Separadas por coma: CH,M,G,XG. Para una sola talla: Unitalla.")
        tabCatalogo.Controls.Add(txtTallas)

        tabCatalogo.Controls.Add(New Label With {.Text = "Costo", .Left = 650, .Top = 16, .AutoSize = True})
        ' Two decimals for prices; the 1,000,000 maximum is also why dgvPrendas_SelectionChanged
        ' clamps the stored cost before assigning it.
        nudCosto.SetBounds(695, 13, 90, 22) : nudCosto.DecimalPlaces = 2 : nudCosto.Maximum = 1000000
        tabCatalogo.Controls.Add(nudCosto)

        chkActivo.Text = "Activa" : chkActivo.SetBounds(800, 13, 70, 22) : chkActivo.Checked = True
        tabCatalogo.Controls.Add(chkActivo)

        btnPrendaNueva.Text = "Nueva" : btnPrendaNueva.SetBounds(12, 46, 100, 26)
        btnPrendaGuardar.Text = "Guardar" : btnPrendaGuardar.SetBounds(120, 46, 100, 26)
        tabCatalogo.Controls.AddRange(New Control() {btnPrendaNueva, btnPrendaGuardar})

        tabCatalogo.Controls.Add(New Label With {
            .Text = "Cambiar el costo NO altera lo ya entregado: cada entrega conserva el costo de su día.",
            .Left = 240, .Top = 52, .AutoSize = True, .ForeColor = Color.DimGray})

        dgvPrendas.SetBounds(12, 84, 1040, 490)
        ConfigurarGrid(dgvPrendas)
        ' Names must match the aliases of the first query in CargarPrendas; activo_texto is the
        ' Sí/No text computed in SQL and read back in dgvPrendas_SelectionChanged.
        For Each c As Tuple(Of String, String, Integer) In New Tuple(Of String, String, Integer)() _
            {Tuple.Create("id", "id", 0),
             Tuple.Create("nombre", "Prenda", 240),
             Tuple.Create("tallas", "Tallas", 320),
             Tuple.Create("costo", "Costo", 100),
             Tuple.Create("activo_texto", "Activa", 70)}
            dgvPrendas.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = c.Item1, .HeaderText = c.Item2, .Width = Math.Max(c.Item3, 5), .DataPropertyName = c.Item1})
        Next
        dgvPrendas.Columns("id").Visible = False
        dgvPrendas.Columns("costo").DefaultCellStyle.Format = "C2"
        tabCatalogo.Controls.Add(dgvPrendas)
    End Sub

    ''' <summary>
    ''' AutoGenerateColumns is turned off before any DataSource is set, so only the columns added in
    ''' Preparar appear, and extra query columns stay hidden.
    ''' </summary>
    Private Shared Sub ConfigurarGrid(g As DataGridView)
        g.AllowUserToAddRows = False
        g.AllowUserToDeleteRows = False
        g.ReadOnly = True
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.MultiSelect = False
        g.RowHeadersVisible = False
        g.AutoGenerateColumns = False
    End Sub

    ''' <summary>
    ''' Seeds the catalog only when the garment table has no rows at all, so an existing catalog is
    ''' never reseeded; on error it shows a message and the load continues.
    ''' </summary>
    Private Sub SembrarSiVacio()
        Try
            Using con As MySqlConnection = ObtenerConexion()
                con.Open()
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM rh_uniforme_prendas", con)
                    ' SembrarCatalogo receives the connection that is already open.
                    If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then SembrarCatalogo(con)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo preparar el catálogo: " & ex.Message, "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#Region "Catálogo de prendas"

    ''' <summary>
    ''' Runs two queries on one connection: every garment, newest first and inactive ones included,
    ''' for the catalog grid; only active garments, sorted by name, for the delivery combo.
    ''' </summary>
    Private Sub CargarPrendas()
        Try
            Using con As MySqlConnection = ObtenerConexion()
                con.Open()
                Dim dt As New DataTable()
                Using da As New MySqlDataAdapter(
                    "SELECT id, nombre, IFNULL(tallas,'') AS tallas, costo, IF(activo=1,'Sí','No') AS activo_texto " &
                    "FROM rh_uniforme_prendas ORDER BY id DESC", con)
                    da.Fill(dt)
                End Using
                dgvPrendas.DataSource = dt
                ' Leaves no row selected, so the Selected check in dgvPrendas_SelectionChanged
                ' stops the first row from being loaded into the editor.
                dgvPrendas.ClearSelection()

                ' El combo de entregas solo lleva las prendas activas.
                Dim activas As New DataTable()
                Using da As New MySqlDataAdapter(
                    "SELECT id, nombre, IFNULL(tallas,'') AS tallas FROM rh_uniforme_prendas " &
                    "WHERE activo=1 ORDER BY nombre", con)
                    da.Fill(activas)
                End Using
                ' Binding the DataSource raises SelectedIndexChanged, sometimes more than once;
                ' the flag mutes it and CargarTallas is then called a single time for the garment
                ' that ends up selected.
                cargando = True
                cboPrenda.DisplayMember = "nombre"
                cboPrenda.ValueMember = "id"
                cboPrenda.DataSource = activas
                cargando = False
                CargarTallas()
            End Using
        Catch ex As Exception
            ' Cleared in the handler too, so a failure during binding does not leave every change
            ' handler muted.
            cargando = False
            MessageBox.Show("Error al cargar el catálogo: " & ex.Message, "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' La talla se elige de las que tiene la prenda seleccionada; el combo también deja
    ' escribir una talla que no esté en la lista.
    Private Sub CargarTallas()
        cboTalla.Items.Clear()
        ' TryCast yields Nothing when the combo is empty, leaving the size list cleared.
        Dim fila As DataRowView = TryCast(cboPrenda.SelectedItem, DataRowView)
        If fila Is Nothing Then Return
        ' Example: a tallas value of "CH, M ,,G" splits into "CH", " M ", "" and "G"; after
        ' trimming and skipping empties the list is CH, M, G, with CH preselected.
        For Each t As String In Convert.ToString(fila("tallas")).Split(","c)
            If t.Trim() <> "" Then cboTalla.Items.Add(t.Trim())
        Next
        ' With no sizes defined, the typed text is cleared so the previous garment's size is not
        ' kept.
        If cboTalla.Items.Count > 0 Then cboTalla.SelectedIndex = 0 Else cboTalla.Text = ""
    End Sub

    Private Sub cboPrenda_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPrenda.SelectedIndexChanged
        If Not cargando Then CargarTallas()
    End Sub

    ''' <summary>
    ''' Puts the editor in insert mode; btnPrendaGuardar also calls it after a successful save to
    ''' reset the fields.
    ''' </summary>
    Private Sub btnPrendaNueva_Click(sender As Object, e As EventArgs) Handles btnPrendaNueva.Click
        idPrendaSel = 0
        txtNombre.Clear() : txtTallas.Clear() : nudCosto.Value = 0 : chkActivo.Checked = True
        dgvPrendas.ClearSelection() : txtNombre.Focus()
    End Sub

    Private Sub dgvPrendas_SelectionChanged(sender As Object, e As EventArgs) Handles dgvPrendas.SelectionChanged
        ' CurrentRow can still exist after ClearSelection, so requiring it to be Selected keeps
        ' the clears done in CargarPrendas and Nueva from loading a row back and setting
        ' idPrendaSel.
        If dgvPrendas.CurrentRow Is Nothing OrElse dgvPrendas.CurrentRow.Cells("id").Value Is Nothing OrElse Not dgvPrendas.CurrentRow.Selected Then Return
        idPrendaSel = Convert.ToInt32(dgvPrendas.CurrentRow.Cells("id").Value)
        txtNombre.Text = Convert.ToString(dgvPrendas.CurrentRow.Cells("nombre").Value)
        txtTallas.Text = Convert.ToString(dgvPrendas.CurrentRow.Cells("tallas").Value)
        ' A stored cost above the control's maximum would throw when assigned; e.g. 1,500,000.00
        ' is shown as 1,000,000.00, and saving afterwards writes the clamped value.
        nudCosto.Value = Math.Min(Convert.ToDecimal(dgvPrendas.CurrentRow.Cells("costo").Value), nudCosto.Maximum)
        chkActivo.Checked = (Convert.ToString(dgvPrendas.CurrentRow.Cells("activo_texto").Value) = "Sí")
    End Sub

    Private Sub btnPrendaGuardar_Click(sender As Object, e As EventArgs) Handles btnPrendaGuardar.Click
        ' A blank or whitespace-only name is rejected before any connection is opened.
        If txtNombre.Text.Trim() = "" Then
            MessageBox.Show("Escribe el nombre de la prenda.", "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            Using con As MySqlConnection = ObtenerConexion()
                con.Open()
                Dim sql As String = If(idPrendaSel = 0,
                    "INSERT INTO rh_uniforme_prendas (nombre, tallas, costo, activo) VALUES (@n,@t,@c,@a)",
                    "UPDATE rh_uniforme_prendas SET nombre=@n, tallas=@t, costo=@c, activo=@a WHERE id=@id")
                Using cmd As New MySqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@n", txtNombre.Text.Trim())
                    ' Empty sizes are stored as NULL; CargarPrendas reads them back as an empty
                    ' string through IFNULL.
                    cmd.Parameters.AddWithValue("@t", If(txtTallas.Text.Trim() <> "", CType(txtTallas.Text.Trim(), Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@c", nudCosto.Value)
                    cmd.Parameters.AddWithValue("@a", If(chkActivo.Checked, 1, 0))
                    ' @id is added only for the UPDATE; the INSERT text has no such parameter.
                    If idPrendaSel > 0 Then cmd.Parameters.AddWithValue("@id", idPrendaSel)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Only after a successful write: the catalog and the active-garment combo are
            ' reloaded, and the editor returns to insert mode.
            idPrendaSel = 0
            CargarPrendas()
            btnPrendaNueva_Click(Nothing, EventArgs.Empty)
        Catch ex As MySqlException When ex.Number = 1062
            MessageBox.Show("Ya existe una prenda con ese nombre.", "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Entregas"

    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        ' Skipped while the combo is being filled on load.
        If Not cargando Then CargarEntregas()
    End Sub

    Private Sub chkPendientes_CheckedChanged(sender As Object, e As EventArgs) Handles chkPendientes.CheckedChanged
        If Not cargando Then CargarEntregas()
    End Sub

    Private Sub AsignarEmpleado(id As Integer)
        ' An id of 0 leaves the current employee and the text box unchanged.
        If id = 0 Then Return
        SeguirAlEmpleado(cboSucursal, id)
        idEmpleadoActual = id
        Try
            Using con As MySqlConnection = ObtenerConexion()
                con.Open()
                ' In MySQL CONCAT returns NULL if any part is NULL, hence IFNULL on each part;
                ' e.g. a missing number and surname with the name Ana gives " Ana ", which TRIM
                ' reduces to "Ana".
                Using cmd As New MySqlCommand("SELECT TRIM(CONCAT(IFNULL(numero_empleado,''),' ',IFNULL(nombre,''),' ',IFNULL(apellido,''))) FROM empleadosreal WHERE id=@id", con)
                    cmd.Parameters.AddWithValue("@id", id)
                    Dim r = cmd.ExecuteScalar()
                    ' If no row matches, the box is left empty but idEmpleadoActual keeps the id.
                    txtEmpleado.Text = If(r Is Nothing OrElse IsDBNull(r), "", r.ToString())
                End Using
            End Using
        Catch
            ' On a failed lookup the selection is dropped, so btnEntregar will ask for an employee
            ' again.
            idEmpleadoActual = 0
            txtEmpleado.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the deliveries grid from the branch filter, the pending-only box and the search
    ''' text, and shows the visible count against an overall count; it returns at once while
    ''' cargando is set.
    ''' </summary>
    Private Sub CargarEntregas()
        If cargando Then Return
        Dim texto As String = txtBuscar.Text.Trim()
        Try
            Using con As MySqlConnection = ObtenerConexion()
                con.Open()
                Dim sql As String =
                    "SELECT u.id, CONCAT(e.nombre,' ',IFNULL(e.apellido,'')) AS empleado, p.nombre AS prenda, " &
                    "IFNULL(u.talla,'') AS talla, u.cantidad, u.cantidad * u.costo_unitario AS importe, " &
                    "u.fecha_entrega, u.estado, u.fecha_devolucion " &
                    "FROM rh_uniforme_entregas u " &
                    "JOIN empleadosreal e ON e.id = u.id_empleado_real " &
                    "JOIN rh_uniforme_prendas p ON p.id = u.id_prenda " &
                    "WHERE 1 = 1 " & modComboSucursal.FiltroSql(cboSucursal, "e.id_sucursal", "@sucursalFiltro")
                ' ENTREGADO is the open state; Cerrar moves rows to DEVUELTO or PERDIDO, so this
                ' keeps only items not yet returned or lost.
                If chkPendientes.Checked Then sql &= "AND u.estado = 'ENTREGADO' "
                If texto <> "" Then sql &= "AND (e.nombre LIKE @texto OR e.apellido LIKE @texto OR p.nombre LIKE @texto) "
                ' Newest delivery date first; for deliveries on the same day, the higher id comes
                ' first.
                sql &= "ORDER BY u.fecha_entrega DESC, u.id DESC"

                Dim dt As New DataTable()
                Using da As New MySqlDataAdapter(sql, con)
                    AgregarParametro(da.SelectCommand, cboSucursal, "@sucursalFiltro")
                    ' The same parameter is matched against name, surname and garment; e.g. typing
                    ' "cam" searches for "%cam%" in all three.
                    If texto <> "" Then da.SelectCommand.Parameters.AddWithValue("@texto", "%" & texto & "%")
                    da.Fill(dt)
                End Using

                ' The total is built from Sesion.FiltroSucursalSql rather than the combo, and
                ' without the search or pending conditions, so the label reads as "showing X of
                ' Y".
                Dim total As Integer = 0
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM rh_uniforme_entregas u " &
                                              "JOIN empleadosreal e ON e.id = u.id_empleado_real " &
                                              "WHERE 1 = 1 " & Sesion.FiltroSucursalSql("e.id_sucursal"), con)
                    total = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                cargando = True
                ' Rebinding runs with the flag set, as the other loaders do.
                dgv.DataSource = dt : dgv.ClearSelection()
                cargando = False
                lblResumen.Text = "Mostrando: " & dt.Rows.Count & "    De un total de: " & total
            End Using
        Catch ex As Exception
            ' Cleared here as well, so an error does not leave the handlers muted.
            cargando = False
            MessageBox.Show("Error al cargar: " & ex.Message, "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Checks that an employee and a garment are chosen, then passes the size as typed, the date
    ''' without time and the session user to Entregar.
    ''' </summary>
    Private Sub btnEntregar_Click(sender As Object, e As EventArgs) Handles btnEntregar.Click
        If idEmpleadoActual = 0 Then
            MessageBox.Show("Elige el empleado con la lupa (F9).", "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' SelectedValue is Nothing when the combo has no active garments to show.
        If cboPrenda.SelectedValue Is Nothing Then
            MessageBox.Show("Elige la prenda. Si no hay ninguna, dala de alta en el catálogo.", "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            Using con As MySqlConnection = ObtenerConexion()
                con.Open()
                Entregar(con, idEmpleadoActual, Convert.ToInt32(cboPrenda.SelectedValue), cboTalla.Text, CInt(nudCantidad.Value), dtpFecha.Value.Date, txtObs.Text, Sesion.NombreUsuarioActual)
            End Using
            ' Only the notes and quantity are reset; employee, garment, size and date stay, so
            ' several items for the same worker can be entered in a row.
            txtObs.Clear() : nudCantidad.Value = 1
            CargarEntregas()
        Catch ex As Exception
            MessageBox.Show("Error al registrar la entrega: " & ex.Message, "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the id of the current grid row, or 0 after telling the user to pick one; both
    ''' callers stop on 0.
    ''' </summary>
    Private Function EntregaSeleccionada() As Integer
        If dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.Cells("id").Value Is Nothing Then
            MessageBox.Show("Selecciona una entrega de la lista.", "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return 0
        End If
        Return Convert.ToInt32(dgv.CurrentRow.Cells("id").Value)
    End Function

    ''' <summary>
    ''' Closes the chosen delivery with the given state and today's date. A False result from
    ''' modRhUniformes.Cerrar is reported as already closed; the list is reloaded either way.
    ''' </summary>
    Private Sub Cerrar(estado As String)
        Dim id As Integer = EntregaSeleccionada()
        If id = 0 Then Return
        Try
            Using con As MySqlConnection = ObtenerConexion()
                con.Open()
                If Not modRhUniformes.Cerrar(con, id, estado, Date.Today) Then
                    MessageBox.Show("Esa entrega ya estaba cerrada.", "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
            CargarEntregas()
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnDevolver_Click(sender As Object, e As EventArgs) Handles btnDevolver.Click
        ' Closed state for an item that came back.
        Cerrar("DEVUELTO")
    End Sub

    Private Sub btnPerdido_Click(sender As Object, e As EventArgs) Handles btnPerdido.Click
        ' Closed state for an item that was not returned.
        Cerrar("PERDIDO")
    End Sub

    ' Hoja para que el trabajador firme que recibió la prenda: sirve de respaldo si se le
    ' descuenta del finiquito o si la devolución se discute después.
    Private Sub btnComprobante_Click(sender As Object, e As EventArgs) Handles btnComprobante.Click
        ' Reads the delivery again by id; if the row no longer exists the method returns without
        ' printing.
        Dim id As Integer = EntregaSeleccionada()
        If id = 0 Then Return
        Try
            Dim idEmp As Integer, nombrePrenda As String = "", talla As String = ""
            Dim cant As Integer, costo As Decimal, fechaEntrega As Date, obs As String = ""
            Using con As MySqlConnection = ObtenerConexion()
                con.Open()
                Using cmd As New MySqlCommand(
                    "SELECT u.id_empleado_real, p.nombre, IFNULL(u.talla,''), u.cantidad, u.costo_unitario, " &
                    "u.fecha_entrega, IFNULL(u.observaciones,'') " &
                    "FROM rh_uniforme_entregas u JOIN rh_uniforme_prendas p ON p.id = u.id_prenda WHERE u.id=@id", con)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Return
                        idEmp = r.GetInt32(0) : nombrePrenda = r.GetString(1) : talla = r.GetString(2)
                        cant = r.GetInt32(3) : costo = r.GetDecimal(4) : fechaEntrega = r.GetDateTime(5)
                        obs = r.GetString(6)
                    End Using
                End Using
            End Using

            ' The reader and connection are already closed here, before the worker data is fetched
            ' and the document is built.
            Dim t As DatosTrabajadorImpresion = DatosTrabajadorImpresion.Obtener(idEmp)
            Dim f As New FormatoImpreso("COMPROBANTE DE ENTREGA DE UNIFORME")
            f.NombreDocumento = "Uniforme - " & t.Nombre
            f.Folio = "Folio " & id.ToString()
            f.Identificacion = "Trabajador: " & t.Nombre & "    Entrega: " & fechaEntrega.ToString("dd/MM/yyyy")
            f.AgregarGenerales(New List(Of Tuple(Of String, String))() From {
                Tuple.Create("Trabajador", t.Nombre),
                Tuple.Create("No. de empleado", t.Numero),
                Tuple.Create("Puesto", t.Puesto),
                Tuple.Create("Centro de trabajo", t.Sucursal),
                Tuple.Create("Prenda", nombrePrenda),
                Tuple.Create("Talla", talla),
                Tuple.Create("Cantidad", cant.ToString()),
                Tuple.Create("Valor de reposición", (cant * costo).ToString("C2")),
                Tuple.Create("Fecha de entrega", fechaEntrega.ToString("dd/MM/yyyy"))})
            ' The notes field appears only when notes were entered.
            If obs <> "" Then f.AgregarCampo("Observaciones", obs)
            f.AgregarParrafo("El trabajador recibe la prenda descrita en buen estado, se compromete a usarla durante " &
                "su jornada y a devolverla al terminar la relación de trabajo. En caso de no devolverla, autoriza que " &
                "su valor de reposición se descuente de las cantidades que se le liquiden en su finiquito.")
            f.AgregarFirmas(New List(Of Tuple(Of String, String))() From {
                Tuple.Create("Trabajador (recibí)", t.Nombre),
                Tuple.Create("Entrega por la empresa", "")})
            f.VistaPrevia(Me)
        Catch ex As Exception
            MessageBox.Show("No se pudo armar el comprobante: " & ex.Message, "Uniformes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
