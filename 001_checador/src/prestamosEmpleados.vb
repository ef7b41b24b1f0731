' Windows Forms screen for capturing employee loans and tracking each loan's balance through a
' ledger of movements. On load it makes sure the status view and the movements table exist, then
' fills the branch, period and loan lists. Picking a loan row caches its id, period and balance in
' the form's fields. The actions on an existing loan (payroll discount, extra payment, settlement,
' cancellation, restructuring) read those cached fields and write the loan row together with a
' matching movement inside one transaction, then reload the grid. Cancelling a deferral instead
' works on a separate table of deferred payroll discounts and runs without a transaction.
Imports MySql.Data.MySqlClient
Imports System.Text

''' <summary>
''' The form keeps one loan "selected" at a time through the fields below. Grid clicks set them, and
''' CargarPrestamos or LimpiarCaptura reset them, so each action handler depends on them having been
''' refreshed from the current grid row.
''' </summary>
Public Class prestamosEmpleados
    ''' <summary>
    ''' Id of the loan picked in the grid. A value of 0 means nothing is selected, and the loan
    ''' action methods return early in that case. It is set by CargarPrestamoDesdeFila and reset by
    ''' LimpiarCaptura, or by CargarPrestamos when the loan no longer appears in the list.
    ''' </summary>
    Private idPrestamoSeleccionado As Integer = 0
    ''' <summary>
    ''' Period id of the selected loan, or 0 when the row's id_periodo is NULL. Restructuring
    ''' compares the chosen period against it and looks up its days to scale the discount.
    ''' </summary>
    Private idPeriodoSeleccionado As Integer = 0
    ''' <summary>
    ''' Pending balance copied from the selected grid row. Payments, settlement, cancellation and
    ''' restructuring all compute the new balance from this cached value rather than re-reading the
    ''' table. The payment buttons also stay disabled unless it is above 0.
    ''' </summary>
    Private saldoSeleccionado As Decimal = 0
    ''' <summary>
    ''' Cached periods table, whose first row is the "Sin periodo" entry with id 0. It is shared by
    ''' cboPeriodo, by ObtenerDiasPeriodo and, through a copy, by the restructuring dialog.
    ''' </summary>
    Private _dtPeriodos As DataTable
    ''' <summary>
    ''' Employee picker built in PrepararFormulario. Its Id above 0 narrows the loan list to one
    ''' employee, and a new loan cannot be saved without it.
    ''' </summary>
    Private campoEmp As CampoEmpleado

    ''' <summary>
    ''' The call order matters. Controls and campoEmp must exist before any loader runs, and the
    ''' view and movements table must exist before CargarPrestamos queries them. Periods must be
    ''' loaded before LimpiarCaptura sets cboPeriodo to the id 0 row.
    ''' </summary>
    Private Sub prestamosEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        AsegurarVistaPrestamos()
        AsegurarTablaMovimientos()
        CargarSucursales()
        CargarPeriodos()
        CargarPrestamos()
        LimpiarCaptura()
    End Sub

    ''' <summary>
    ''' Creates or replaces the view that joins each loan with its employee's name, number, branch
    ''' and period description. CargarPrestamos reads from this view.
    ''' </summary>
    Private Sub AsegurarVistaPrestamos()
        ' Any failure is ignored here. If the view is then missing, the later loan query reports
        ' the error itself.
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Dim sql As String = "CREATE OR REPLACE SQL SECURITY INVOKER VIEW vw_prestamos_empleados_estado AS " &
                    "SELECT p.id, p.id_empleado_real, CONCAT(IFNULL(e.nombre, ''), ' ', IFNULL(e.apellido, '')) AS empleado, " &
                    "e.numero_empleado, s.nombre AS sucursal, p.fecha_prestamo, p.monto_total, p.monto_descuento, " &
                    "p.saldo_pendiente, p.periodicidad, p.id_periodo, IFNULL(pe.descripcion, '') AS periodo, p.estado, " &
                    "p.observaciones FROM prestamos_empleados p INNER JOIN empleadosreal e ON e.id = p.id_empleado_real " &
                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal LEFT JOIN periodos pe ON pe.id = p.id_periodo"
                Using cmd As New MySqlCommand(sql, cn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Not wrapped in Try, unlike the view step, so an error here leaves the Load handler at this
    ''' point.
    ''' </summary>
    Private Sub AsegurarTablaMovimientos()
        Using cn = variables.ObtenerConexion()
            cn.Open()
            modEstructuraTablas.AsegurarTabla(cn, "prestamos_empleados_movimientos")
        End Using
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code: absolute positions, captions, numeric limits and grid
    ''' settings, then adds every control to the form at the end.
    ''' </summary>
    Private Sub PrepararFormulario()
        Me.Text = "Prestamos de empleados"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1260, 760)
        Me.MinimumSize = New Size(800, 600)
        Me.AutoScroll = True
        Me.AutoScrollMinSize = New Size(1260, 760)

        lblSucursal.Text = "Sucursal"
        lblSucursal.AutoSize = True
        lblSucursal.Location = New Point(24, 28)
        cboSucursal.Location = New Point(105, 25)
        cboSucursal.Size = New Size(170, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        ' The quick-add buttons are created here rather than in the designer. They are wired to
        ' their combo with a factory for the catalog form and a reload method for the combo.
        btnNuevaSucursal = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar nueva sucursal")
        btnNuevaSucursal.Location = New Point(cboSucursal.Right + 4, cboSucursal.Top)
        btnNuevaSucursal.Size = New Size(26, cboSucursal.Height)
        modAltaRapidaCombo.VincularAltaRapida(btnNuevaSucursal, cboSucursal, Function() New crudSucursales(), AddressOf CargarSucursales)

        lblEmpleado.Text = "Empleado"
        lblEmpleado.AutoSize = True
        lblEmpleado.Location = New Point(320, 28)
        txtEmpleado.Location = New Point(395, 25)
        txtEmpleado.Size = New Size(300, 22)
        ' CampoEmpleado receives a branch getter, CargarPrestamos as a callback and a lambda that
        ' moves cboSucursal to a given branch, so the employee field and the branch combo can
        ' drive each other.
        campoEmp = New CampoEmpleado(Me, txtEmpleado, AddressOf IdSucursalSeleccionada, AddressOf CargarPrestamos, Sub(idSuc) modComboSucursal.SeguirAlEmpleado(cboSucursal, idSuc))

        lblPeriodo.Text = "Periodo"
        lblPeriodo.AutoSize = True
        lblPeriodo.Location = New Point(760, 28)
        cboPeriodo.Location = New Point(830, 25)
        cboPeriodo.Size = New Size(190, 22)
        cboPeriodo.DropDownStyle = ComboBoxStyle.DropDownList
        btnNuevoPeriodo = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar nuevo periodo")
        btnNuevoPeriodo.Location = New Point(cboPeriodo.Right + 4, cboPeriodo.Top)
        btnNuevoPeriodo.Size = New Size(26, cboPeriodo.Height)
        modAltaRapidaCombo.VincularAltaRapida(btnNuevoPeriodo, cboPeriodo, Function() New crudPeriodos(), AddressOf CargarPeriodos)

        lblFecha.Text = "Fecha"
        lblFecha.AutoSize = True
        lblFecha.Location = New Point(850, 28)
        dtpFecha.Location = New Point(920, 25)
        dtpFecha.Size = New Size(140, 22)
        dtpFecha.Format = DateTimePickerFormat.Short

        lblMonto.Text = "Monto"
        lblMonto.AutoSize = True
        lblMonto.Location = New Point(24, 70)
        numMonto.Location = New Point(130, 67)
        numMonto.Size = New Size(140, 22)
        numMonto.DecimalPlaces = 2
        ' Both amounts accept up to 9,999,999 with two decimals. ValidarCaptura additionally
        ' requires them to be above 0 and the discount to be no larger than the amount.
        numMonto.Maximum = 9999999
        numMonto.ThousandsSeparator = True

        lblDescuento.Text = "Descuento"
        lblDescuento.AutoSize = True
        lblDescuento.Location = New Point(300, 70)
        numDescuento.Location = New Point(410, 67)
        numDescuento.Size = New Size(140, 22)
        numDescuento.DecimalPlaces = 2
        numDescuento.Maximum = 9999999
        numDescuento.ThousandsSeparator = True

        lblObservaciones.Text = "Observaciones"
        lblObservaciones.AutoSize = True
        lblObservaciones.Location = New Point(24, 112)
        txtObservaciones.Location = New Point(130, 109)
        txtObservaciones.Size = New Size(740, 22)

        lblFiltro.Text = "Ver"
        lblFiltro.AutoSize = True
        lblFiltro.Location = New Point(900, 112)
        cboFiltroEstado.Location = New Point(950, 109)
        cboFiltroEstado.Size = New Size(150, 22)
        cboFiltroEstado.DropDownStyle = ComboBoxStyle.DropDownList
        ' The three state entries map one-to-one to the estado values ACTIVO, LIQUIDADO and
        ' CANCELADO in the filter built by CargarPrestamos.
        cboFiltroEstado.Items.AddRange(New Object() {"ACTIVOS", "LIQUIDADOS", "CANCELADOS", "TODOS"})

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(1120, 24)
        btnNuevo.Size = New Size(140, 30)
        btnGuardar.Text = "Guardar prestamo"
        btnGuardar.Location = New Point(1120, 64)
        btnGuardar.Size = New Size(140, 30)
        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Point(1120, 104)
        btnRefrescar.Size = New Size(140, 30)

        lblConteo.AutoSize = True
        lblConteo.Location = New Point(24, 142)
        lblConteo.Text = "Mostrando: 0"

        dgvPrestamos.Location = New Point(24, 160)
        dgvPrestamos.Size = New Size(1216, 270)
        dgvPrestamos.AllowUserToAddRows = False
        dgvPrestamos.AllowUserToDeleteRows = False
        dgvPrestamos.ReadOnly = True
        dgvPrestamos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvPrestamos.MultiSelect = False
        dgvPrestamos.RowHeadersVisible = False
        ' With AutoGenerateColumns off, only the columns declared in PrepararGridPrestamos are
        ' shown, even though the bound DataTable has the same fields.
        dgvPrestamos.AutoGenerateColumns = False
        PrepararGridPrestamos()

        lblSaldo.Text = "Saldo: $0.00"
        lblSaldo.Location = New Point(24, 448)
        lblSaldo.Size = New Size(240, 24)
        lblSaldo.Font = New Font(lblSaldo.Font, FontStyle.Bold)
        btnRegistrarDescuento.Text = "Registrar descuento"
        btnRegistrarDescuento.Location = New Point(320, 442)
        btnRegistrarDescuento.Size = New Size(140, 30)
        btnAbono.Text = "Abono"
        btnAbono.Location = New Point(470, 442)
        btnAbono.Size = New Size(90, 30)
        btnLiquidar.Text = "Liquidar"
        btnLiquidar.Location = New Point(570, 442)
        btnLiquidar.Size = New Size(90, 30)
        btnCancelar.Text = "Cancelar prestamo"
        btnCancelar.Location = New Point(670, 442)
        btnCancelar.Size = New Size(130, 30)
        btnEstadoCuenta.Text = "Estado de cuenta"
        btnEstadoCuenta.Location = New Point(810, 442)
        btnEstadoCuenta.Size = New Size(130, 30)
        btnReestructurar.Text = "Reestructurar"
        btnReestructurar.Location = New Point(950, 442)
        btnReestructurar.Size = New Size(115, 30)
        btnAnularDiferimiento.Text = "Anular diferimiento"
        btnAnularDiferimiento.Location = New Point(1075, 442)
        btnAnularDiferimiento.Size = New Size(145, 30)

        dgvMovimientos.Location = New Point(24, 488)
        dgvMovimientos.Size = New Size(1216, 230)
        dgvMovimientos.AllowUserToAddRows = False
        dgvMovimientos.AllowUserToDeleteRows = False
        dgvMovimientos.ReadOnly = True
        dgvMovimientos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvMovimientos.MultiSelect = False
        dgvMovimientos.RowHeadersVisible = False
        dgvMovimientos.AutoGenerateColumns = False
        PrepararGridMovimientos()

        ' btnNuevaSucursal and btnNuevoPeriodo are the instances created above, so they are added
        ' here together with the designer controls.
        Me.Controls.AddRange({lblSucursal, cboSucursal, btnNuevaSucursal, lblEmpleado, txtEmpleado, lblPeriodo, cboPeriodo, btnNuevoPeriodo, lblFecha, dtpFecha,
            lblMonto, numMonto, lblDescuento, numDescuento, lblObservaciones, txtObservaciones, lblFiltro, cboFiltroEstado,
            btnNuevo, btnGuardar, btnRefrescar, lblConteo,
            dgvPrestamos, lblSaldo, btnRegistrarDescuento, btnAbono, btnLiquidar, btnCancelar, btnEstadoCuenta, btnReestructurar, btnAnularDiferimiento, dgvMovimientos})
    End Sub

    ''' <summary>
    ''' Column names match the SQL aliases in CargarPrestamos exactly, because the loop below binds
    ''' each column by its name. A renamed alias would leave its column empty.
    ''' </summary>
    Private Sub PrepararGridPrestamos()
        dgvPrestamos.Columns.Clear()
        dgvPrestamos.Columns.Add("id", "ID")
        dgvPrestamos.Columns.Add("empleado", "Empleado")
        dgvPrestamos.Columns.Add("numero_empleado", "Numero")
        dgvPrestamos.Columns.Add("sucursal", "Sucursal")
        dgvPrestamos.Columns.Add("fecha_prestamo", "Fecha")
        dgvPrestamos.Columns.Add("monto_total", "Monto")
        dgvPrestamos.Columns.Add("monto_descuento", "Descuento")
        dgvPrestamos.Columns.Add("saldo_pendiente", "Saldo")
        dgvPrestamos.Columns.Add("periodicidad", "Periodicidad")
        dgvPrestamos.Columns.Add("periodo", "Periodo")
        dgvPrestamos.Columns.Add("estado", "Estado")
        dgvPrestamos.Columns.Add("observaciones", "Observaciones")
        dgvPrestamos.Columns.Add("id_periodo", "id_periodo")
        For Each col As DataGridViewColumn In dgvPrestamos.Columns
            col.DataPropertyName = col.Name
        Next
        ' id_periodo is hidden, but CargarPrestamoDesdeFila reads it to set idPeriodoSeleccionado,
        ' so it must stay in the grid.
        dgvPrestamos.Columns("id_periodo").Visible = False
        dgvPrestamos.Columns("id").Width = 50
        dgvPrestamos.Columns("empleado").Width = 220
        dgvPrestamos.Columns("numero_empleado").Width = 80
        dgvPrestamos.Columns("sucursal").Width = 130
        dgvPrestamos.Columns("fecha_prestamo").Width = 85
        dgvPrestamos.Columns("monto_total").Width = 90
        dgvPrestamos.Columns("monto_descuento").Width = 90
        dgvPrestamos.Columns("saldo_pendiente").Width = 90
        dgvPrestamos.Columns("periodicidad").Width = 100
        dgvPrestamos.Columns("periodo").Width = 90
        dgvPrestamos.Columns("estado").Width = 90
        dgvPrestamos.Columns("observaciones").Width = 180
    End Sub

    ''' <summary>
    ''' Same name-based binding as the loans grid. The names must match the aliases in
    ''' CargarMovimientos, and ObtenerEstadoCuenta also reads these cells by name.
    ''' </summary>
    Private Sub PrepararGridMovimientos()
        dgvMovimientos.Columns.Clear()
        dgvMovimientos.Columns.Add("id", "ID")
        dgvMovimientos.Columns.Add("fecha_movimiento", "Fecha")
        dgvMovimientos.Columns.Add("tipo", "Tipo")
        dgvMovimientos.Columns.Add("importe", "Importe")
        dgvMovimientos.Columns.Add("saldo_despues", "Saldo despues")
        dgvMovimientos.Columns.Add("referencia", "Referencia")
        dgvMovimientos.Columns.Add("observaciones", "Observaciones")
        For Each col As DataGridViewColumn In dgvMovimientos.Columns
            col.DataPropertyName = col.Name
        Next
        dgvMovimientos.Columns("id").Width = 60
        dgvMovimientos.Columns("fecha_movimiento").Width = 100
        dgvMovimientos.Columns("tipo").Width = 100
        dgvMovimientos.Columns("importe").Width = 110
        dgvMovimientos.Columns("saldo_despues").Width = 120
        dgvMovimientos.Columns("referencia").Width = 160
        dgvMovimientos.Columns("observaciones").Width = 420
    End Sub

    Private Sub CargarSucursales()
        modComboSucursal.CargarConTodas(cboSucursal, False)
    End Sub

    Private Function IdSucursalSeleccionada() As Integer
        Return modComboSucursal.IdSeleccionado(cboSucursal)
    End Function

    ''' <summary>
    ''' Changing the branch clears the chosen employee before reloading, so the list is not filtered
    ''' by an employee from another branch.
    ''' </summary>
    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        If campoEmp IsNot Nothing Then campoEmp.Limpiar()
        CargarPrestamos()
    End Sub

    ''' <summary>
    ''' The table is built locally with the "Sin periodo" row (id 0, 0 days) first, and the active
    ''' periods are appended after it in ascending order of days.
    ''' </summary>
    Private Sub CargarPeriodos()
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("descripcion", GetType(String))
        dt.Columns.Add("dias", GetType(Integer))
        ' This row is what LimpiarCaptura selects by value 0, and ValidarCaptura rejects it. If
        ' the query fails, it is the only entry left in the combo.
        dt.Rows.Add(0, "Sin periodo", 0)
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using da As New MySqlDataAdapter("SELECT id, descripcion, dias FROM periodos WHERE IFNULL(estatus, 1) = 1 ORDER BY dias, descripcion", cn)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar periodos: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Kept even when the load failed, so ObtenerDiasPeriodo and the restructuring dialog still
        ' get a table with at least the id 0 row.
        _dtPeriodos = dt
        cboPeriodo.DataSource = dt
        cboPeriodo.DisplayMember = "descripcion"
        cboPeriodo.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Loads the grid from the status view, filtered by branch, state and employee, then tries to
    ''' reselect the previously selected loan.
    ''' </summary>
    Private Sub CargarPrestamos()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Dim filtroEstado As String = ""
                If cboFiltroEstado.SelectedIndex >= 0 AndAlso cboFiltroEstado.Text <> "TODOS" Then
                    ' Each state entry turns into a fixed literal, so no user text reaches the SQL
                    ' string. When nothing is selected in the filter, only ACTIVO loans are
                    ' listed.
                    If cboFiltroEstado.Text = "ACTIVOS" Then filtroEstado = " AND v.estado = 'ACTIVO'"
                    If cboFiltroEstado.Text = "LIQUIDADOS" Then filtroEstado = " AND v.estado = 'LIQUIDADO'"
                    If cboFiltroEstado.Text = "CANCELADOS" Then filtroEstado = " AND v.estado = 'CANCELADO'"
                Else
                    filtroEstado = " AND v.estado = 'ACTIVO'"
                End If

                Dim filtroEmpleado As String = ""
                ' The employee filter is added only when campoEmp holds an id, and its @empSel
                ' parameter is added under the same condition further down.
                If campoEmp IsNot Nothing AndAlso campoEmp.Id > 0 Then
                    filtroEmpleado = " AND pe.id_empleado_real = @empSel "
                End If

                ' The base loan table and the employee table are joined again so the branch filter
                ' can use emp.id_sucursal and id_periodo comes back as 0 instead of NULL. The
                ' order groups by state, then by employee, with the newest loans first.
                Dim sql As String = "SELECT v.id, v.empleado, v.numero_empleado, v.sucursal, v.fecha_prestamo, v.monto_total, " &
                    "v.monto_descuento, v.saldo_pendiente, v.periodicidad, v.periodo, v.estado, IFNULL(v.observaciones, '') AS observaciones, " &
                    "IFNULL(pe.id_periodo, 0) AS id_periodo " &
                    "FROM vw_prestamos_empleados_estado v " &
                    "INNER JOIN prestamos_empleados pe ON pe.id = v.id " &
                    "INNER JOIN empleadosreal emp ON emp.id = pe.id_empleado_real " &
                    "WHERE 1 = 1 " & modComboSucursal.FiltroSql(cboSucursal, "emp.id_sucursal", "@sucursalFiltro") & filtroEstado & filtroEmpleado &
                    " ORDER BY v.estado, v.empleado, v.fecha_prestamo DESC, v.id DESC"
                Using cmd As New MySqlCommand(sql, cn)
                    modComboSucursal.AgregarParametro(cmd, cboSucursal, "@sucursalFiltro")
                    If campoEmp IsNot Nothing AndAlso campoEmp.Id > 0 Then
                        cmd.Parameters.Add("@empSel", MySqlDbType.Int32).Value = campoEmp.Id
                    End If
                    Using da As New MySqlDataAdapter(cmd)
                        Dim dt As New DataTable()
                        da.Fill(dt)
                        dgvPrestamos.DataSource = dt
                    End Using
                End Using
                ' Runs on the same open connection after the grid is bound, because it reads
                ' dgvPrestamos.Rows.Count as the number shown.
                ActualizarConteo(cn)
            End Using
            ' The previous loan is reselected if it is still listed. Otherwise the selection
            ' fields are cleared.
            If idPrestamoSeleccionado > 0 Then SeleccionarPrestamoPorId(idPrestamoSeleccionado)
            ' SeleccionarPrestamoPorId changes the current row only when it finds the id. If the
            ' loan was filtered out, or no loan was remembered, the current row's id does not
            ' match, and the selection, balance label, movements grid and buttons are reset.
            If dgvPrestamos.Rows.Count = 0 OrElse dgvPrestamos.CurrentRow Is Nothing OrElse
                    CInt(dgvPrestamos.CurrentRow.Cells("id").Value) <> idPrestamoSeleccionado Then
                idPrestamoSeleccionado = 0
                saldoSeleccionado = 0
                lblSaldo.Text = "Saldo: $0.00"
                dgvMovimientos.DataSource = Nothing
                EstablecerBotonesPrestamo(False, "")
            End If
        Catch ex As Exception
            MessageBox.Show("Error al cargar prestamos: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shows "shown of total". The total counts every loan in the chosen branch regardless of state
    ''' or employee. Example: 12 active loans shown out of 40 in the branch. If the count query
    ''' fails, the total falls back to the shown count.
    ''' </summary>
    Private Sub ActualizarConteo(cn As MySqlConnection)
        Dim mostrando As Integer = dgvPrestamos.Rows.Count
        Dim total As Integer = mostrando
        Try
            Dim sql As String = "SELECT COUNT(*) FROM prestamos_empleados pe INNER JOIN empleadosreal emp ON emp.id = pe.id_empleado_real WHERE 1 = 1 " & modComboSucursal.FiltroSql(cboSucursal, "emp.id_sucursal", "@sucursalFiltro")
            Using cmd As New MySqlCommand(sql, cn)
                modComboSucursal.AgregarParametro(cmd, cboSucursal, "@sucursalFiltro")
                total = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        Catch
        End Try
        lblConteo.Text = "Mostrando: " & mostrando & "  |  De un total de: " & total
    End Sub

    ''' <summary>
    ''' Fills the lower grid with the selected loan's ledger in chronological order, with id
    ''' breaking ties between movements on the same date.
    ''' </summary>
    Private Sub CargarMovimientos()
        If idPrestamoSeleccionado = 0 Then Return
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Dim sql As String = "SELECT id, fecha_movimiento, tipo, importe, saldo_despues, IFNULL(referencia, '') AS referencia, " &
                    "IFNULL(observaciones, '') AS observaciones FROM prestamos_empleados_movimientos WHERE id_prestamo = @id ORDER BY fecha_movimiento, id"
                Using da As New MySqlDataAdapter(sql, cn)
                    da.SelectCommand.Parameters.AddWithValue("@id", idPrestamoSeleccionado)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    dgvMovimientos.DataSource = dt
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar movimientos: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets both the capture fields and the selection state. It runs after a save or a
    ''' cancellation, and when the Nuevo button is clicked.
    ''' </summary>
    Private Sub LimpiarCaptura()
        idPrestamoSeleccionado = 0
        idPeriodoSeleccionado = 0
        saldoSeleccionado = 0
        ' Called without a null check, so campoEmp must already be built; PrepararFormulario runs
        ' first in Load.
        campoEmp.Limpiar()
        If cboPeriodo.Items.Count > 0 Then cboPeriodo.SelectedValue = 0
        ' The state filter is set to its first entry only when it has no selection yet, so a
        ' filter the user chose survives later calls.
        If cboFiltroEstado.Items.Count > 0 AndAlso cboFiltroEstado.SelectedIndex < 0 Then cboFiltroEstado.SelectedIndex = 0
        dtpFecha.Value = Date.Today
        numMonto.Value = 0
        numDescuento.Value = 0
        txtObservaciones.Clear()
        lblSaldo.Text = "Saldo: $0.00"
        EstablecerBotonesPrestamo(False, "")
    End Sub

    ''' <summary>
    ''' saldoSeleccionado must be set before this call. Example: an ACTIVO loan with a balance of 0
    ''' gets Cancel and Restructure enabled but not Discount, Abono or Liquidar. Any state other
    ''' than ACTIVO leaves only the account statement enabled.
    ''' </summary>
    Private Sub EstablecerBotonesPrestamo(seleccionado As Boolean, estado As String)
        btnRegistrarDescuento.Enabled = seleccionado AndAlso estado = "ACTIVO" AndAlso saldoSeleccionado > 0
        btnAbono.Enabled = seleccionado AndAlso estado = "ACTIVO" AndAlso saldoSeleccionado > 0
        btnLiquidar.Enabled = seleccionado AndAlso estado = "ACTIVO" AndAlso saldoSeleccionado > 0
        btnCancelar.Enabled = seleccionado AndAlso estado = "ACTIVO"
        btnEstadoCuenta.Enabled = seleccionado
        btnReestructurar.Enabled = seleccionado AndAlso estado = "ACTIVO"
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure with a message. Example: amount 1,000 with
    ''' discount 1,200 passes the positive checks but fails the last one.
    ''' </summary>
    Private Function ValidarCaptura() As Boolean
        If campoEmp.Id <= 0 Then
            MessageBox.Show("Selecciona un empleado. Usa la lupa o F9 para buscarlo.", "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        ' Period id 0 is the "Sin periodo" placeholder, so a real period is mandatory for new
        ' loans.
        If cboPeriodo.SelectedValue Is Nothing OrElse CInt(cboPeriodo.SelectedValue) = 0 Then
            MessageBox.Show("Selecciona el periodo de descuento del prestamo (debe coincidir con el periodo de nomina del empleado).", "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If numMonto.Value <= 0 Then
            MessageBox.Show("Captura el monto del prestamo.", "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If numDescuento.Value <= 0 Then
            MessageBox.Show("Captura el descuento por periodo.", "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If numDescuento.Value > numMonto.Value Then
            MessageBox.Show("El descuento no puede ser mayor al prestamo.", "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the eligibility and salary-capacity prompts before opening the transaction, so a
    ''' declined prompt writes nothing. The loan row, its CARGO movement and any audit entries are
    ''' then committed together.
    ''' </summary>
    Private Sub GuardarPrestamo()
        If Not ValidarCaptura() Then Return
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' El empleado debe cumplir el requisito de bonos. Si no lo cumple,
                ' pide confirmar con un motivo de excepción, que queda en la bitácora.
                Dim motivoExcepcion As String = ""
                ' When this returns False the save stops. motivoExcepcion comes back non-empty
                ' when the user accepted an exception, and that triggers the audit entry below.
                If Not modElegibilidadPrestamo.PermitirConAviso(cn, campoEmp.Id, txtEmpleado.Text,
                        "un préstamo", motivoExcepcion) Then Return
                ' También avisa si el abono por periodo no le cabe en su sueldo y pide
                ' confirmarlo. Si pese al aviso se prestó, se deja en la bitácora como
                ' negocio autorizado fuera de política.
                Dim avisoSueldo As String = modCapacidadDescuento.AvisoPrestamo(
                    modCapacidadDescuento.DelPeriodo(cn, campoEmp.Id), numDescuento.Value, numMonto.Value)
                ' avisoSueldo is kept so that a non-empty warning the user confirmed is also
                ' recorded in the audit log after the insert.
                If Not modCapacidadDescuento.ConfirmarAviso(avisoSueldo, "El abono no le cabe en su sueldo") Then Return
                Using tx = cn.BeginTransaction()
                    ' @monto is used twice, so a new loan starts with saldo_pendiente equal to
                    ' monto_total. periodicidad stores the period's display text shown in the
                    ' combo.
                    Dim sqlIns As String = "INSERT INTO prestamos_empleados(id_empleado_real, id_periodo, fecha_prestamo, monto_total, monto_descuento, saldo_pendiente, periodicidad, estado, observaciones) " &
                        "VALUES(@id_empleado, @id_periodo, @fecha, @monto, @descuento, @monto, @periodicidad, 'ACTIVO', @observaciones)"
                    Dim idPrestamo As Integer
                    Using cmd As New MySqlCommand(sqlIns, cn, tx)
                        cmd.Parameters.AddWithValue("@id_empleado", campoEmp.Id)
                        If cboPeriodo.SelectedValue Is Nothing OrElse CInt(cboPeriodo.SelectedValue) = 0 Then
                            cmd.Parameters.AddWithValue("@id_periodo", DBNull.Value)
                        Else
                            cmd.Parameters.AddWithValue("@id_periodo", CInt(cboPeriodo.SelectedValue))
                        End If
                        cmd.Parameters.AddWithValue("@fecha", dtpFecha.Value.Date)
                        cmd.Parameters.AddWithValue("@monto", numMonto.Value)
                        cmd.Parameters.AddWithValue("@descuento", numDescuento.Value)
                        cmd.Parameters.AddWithValue("@periodicidad", cboPeriodo.Text)
                        cmd.Parameters.AddWithValue("@observaciones", txtObservaciones.Text.Trim())
                        cmd.ExecuteNonQuery()
                        ' The new id from the insert links the opening movement and the audit
                        ' entries to this loan.
                        idPrestamo = CInt(cmd.LastInsertedId)
                    End Using
                    ' Opening movement. Example: a loan of 5,000 with a discount of 500 is
                    ' recorded as CARGO 5,000 with a balance after of 5,000 and reference
                    ' PRESTAMO.
                    InsertarMovimiento(cn, tx, idPrestamo, dtpFecha.Value.Date, "CARGO", numMonto.Value, numMonto.Value, "PRESTAMO", txtObservaciones.Text.Trim())
                    ' Si se autorizó con excepción de elegibilidad, el préstamo queda
                    ' marcado en la bitácora.
                    If motivoExcepcion <> "" Then
                        AsegurarTablaBitacora(cn)
                        RegistrarBitacora(cn, tx, _
                            "EXCEPCION_ELEGIBILIDAD_PRESTAMO", "prestamos_empleados", idPrestamo, _
                            "Prestamo autorizado a un empleado que NO cumple el requisito de bonos. " & _
                            "Empleado: " & txtEmpleado.Text & ", monto: " & numMonto.Value.ToString("N2") & _
                            ", motivo de la excepcion: " & motivoExcepcion)
                    End If
                    ' Si se prestó pese al aviso de sueldo, queda marcado en la
                    ' bitácora como negocio autorizado fuera de la política.
                    If avisoSueldo <> "" Then
                        AsegurarTablaBitacora(cn)
                        RegistrarBitacora(cn, tx, _
                            "PRESTAMO_ABONO_MAYOR_AL_SUELDO", "prestamos_empleados", idPrestamo, _
                            "Prestamo guardado pese al aviso. Empleado: " & txtEmpleado.Text & _
                            ", monto: " & numMonto.Value.ToString("N2") & ", abono por periodo: " & _
                            numDescuento.Value.ToString("N2") & ". Aviso: " & avisoSueldo.Replace(Environment.NewLine, " "))
                    End If
                    ' The commit covers the loan, the movement and both optional audit entries. An
                    ' exception before this point leaves the transaction uncommitted and shows the
                    ' error below.
                    tx.Commit()
                End Using
            End Using
            ' Reload first and clear second, so the grid shows the new loan and the capture fields
            ' are ready for the next one.
            CargarPrestamos()
            LimpiarCaptura()
        Catch ex As Exception
            MessageBox.Show("Error al guardar prestamo: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the per-period discount and the full settlement buttons. It updates the balance
    ''' and state, then adds a PAGO movement with the given reference. Unlike RegistrarAbono, it
    ''' writes no audit entry.
    ''' </summary>
    Private Sub RegistrarPagoPrestamo(importe As Decimal, referencia As String, observaciones As String)
        If idPrestamoSeleccionado = 0 OrElse importe <= 0 Then Return
        ' The amount is capped at the cached balance. Example: balance 300 and a requested 500
        ' gives a payment of 300, a new balance of 0 and the state LIQUIDADO.
        If importe > saldoSeleccionado Then importe = saldoSeleccionado
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using tx = cn.BeginTransaction()
                    Dim nuevoSaldo As Decimal = saldoSeleccionado - importe
                    ' Any loan whose new balance reaches 0 becomes LIQUIDADO. Otherwise it stays
                    ' ACTIVO.
                    Dim nuevoEstado As String = If(nuevoSaldo <= 0, "LIQUIDADO", "ACTIVO")
                    Using cmd As New MySqlCommand("UPDATE prestamos_empleados SET saldo_pendiente = @saldo, estado = @estado WHERE id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@saldo", nuevoSaldo)
                        cmd.Parameters.AddWithValue("@estado", nuevoEstado)
                        cmd.Parameters.AddWithValue("@id", idPrestamoSeleccionado)
                        cmd.ExecuteNonQuery()
                    End Using
                    InsertarMovimiento(cn, tx, idPrestamoSeleccionado, Date.Today, "PAGO", importe, nuevoSaldo, referencia, observaciones)
                    tx.Commit()
                End Using
            End Using
            ' If the loan just became LIQUIDADO and the filter shows only active loans, it drops
            ' out of the list. CargarPrestamos then clears the selection and this call matches no
            ' row.
            CargarPrestamos()
            SeleccionarPrestamoPorId(idPrestamoSeleccionado)
        Catch ex As Exception
            MessageBox.Show("Error al registrar descuento: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one ledger row. Callers pass the open transaction so the movement commits or rolls
    ''' back together with the loan update it describes.
    ''' </summary>
    Private Sub InsertarMovimiento(cn As MySqlConnection, tx As MySqlTransaction, idPrestamo As Integer, fecha As Date, tipo As String,
                                   importe As Decimal, saldoDespues As Decimal, referencia As String, observaciones As String)
        Dim sqlIns As String = "INSERT INTO prestamos_empleados_movimientos(id_prestamo, fecha_movimiento, tipo, importe, saldo_despues, referencia, observaciones) " &
            "VALUES(@id_prestamo, @fecha, @tipo, @importe, @saldo, @referencia, @observaciones)"
        Using cmd As New MySqlCommand(sqlIns, cn, tx)
            cmd.Parameters.AddWithValue("@id_prestamo", idPrestamo)
            cmd.Parameters.AddWithValue("@fecha", fecha)
            cmd.Parameters.AddWithValue("@tipo", tipo)
            cmd.Parameters.AddWithValue("@importe", importe)
            cmd.Parameters.AddWithValue("@saldo", saldoDespues)
            cmd.Parameters.AddWithValue("@referencia", referencia)
            cmd.Parameters.AddWithValue("@observaciones", observaciones)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AsegurarTablaBitacora(cn As MySqlConnection)
        modBitacoraNomina.AsegurarTablaBitacora(cn)
    End Sub

    ''' <summary>
    ''' Thin wrapper that passes the caller's transaction on to the shared audit log module, so the
    ''' entry is part of the same commit.
    ''' </summary>
    Private Sub RegistrarBitacora(cn As MySqlConnection, tx As MySqlTransaction, accion As String, tabla As String,
                                  registroId As Integer, descripcion As String)
        modBitacoraNomina.RegistrarBitacora(cn, accion, tabla, registroId, descripcion, tx)
    End Sub

    ' Pide el motivo de una cancelación (obligatorio). Devuelve "" si se cancela el diálogo.
    Private Function PedirMotivoCancelacion() As String
        Using f As New Form()
            Dim lbl As New Label()
            Dim txtMotivo As New TextBox()
            Dim btnOk As New Button()
            Dim btnCerrar As New Button()

            f.Text = "Cancelar prestamo"
            f.StartPosition = FormStartPosition.CenterParent
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.ClientSize = New Size(470, 210)
            f.MaximizeBox = False : f.MinimizeBox = False

            lbl.Text = "Motivo de cancelacion"
            lbl.AutoSize = True
            lbl.Location = New Point(18, 18)

            txtMotivo.Location = New Point(18, 45)
            txtMotivo.Size = New Size(430, 95)
            txtMotivo.Multiline = True
            txtMotivo.ScrollBars = ScrollBars.Vertical

            btnOk.Text = "Cancelar prestamo"
            btnOk.Location = New Point(220, 160)
            btnOk.Size = New Size(120, 30)
            btnOk.DialogResult = DialogResult.OK

            btnCerrar.Text = "Cerrar"
            btnCerrar.Location = New Point(355, 160)
            btnCerrar.Size = New Size(90, 30)
            btnCerrar.DialogResult = DialogResult.Cancel

            f.AcceptButton = btnOk
            f.CancelButton = btnCerrar
            f.Controls.AddRange({lbl, txtMotivo, btnOk, btnCerrar})

            ' Closing the dialog, or any result other than OK, returns an empty string. The caller
            ' treats that the same as an empty reason.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return ""
            Return txtMotivo.Text.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Requires a confirmation and then a non-empty reason. Only estado changes to CANCELADO;
    ''' saldo_pendiente is left as it was and is recorded in both the movement and the audit entry.
    ''' </summary>
    Private Sub CancelarPrestamoConRegistro()
        If idPrestamoSeleccionado = 0 Then Return
        Dim nombre As String = ""
        ' The employee label is taken from the current grid row and is only used in messages; it
        ' stays empty if no row is current.
        If dgvPrestamos.CurrentRow IsNot Nothing Then
            nombre = dgvPrestamos.CurrentRow.Cells("numero_empleado").Value.ToString() & " - " &
                dgvPrestamos.CurrentRow.Cells("empleado").Value.ToString()
        End If
        If MessageBox.Show("Vas a CANCELAR el prestamo de " & nombre & "," & Environment.NewLine &
                "que todavia tiene un saldo de " & saldoSeleccionado.ToString("C2") & "." & Environment.NewLine & Environment.NewLine &
                "El prestamo sale de la nomina: ya no se le descontara nada y el saldo deja de cobrarse." & Environment.NewLine &
                "Esto no se deshace desde esta pantalla." & Environment.NewLine & Environment.NewLine &
                "Si lo que quieres es registrar un pago, cierra esto y usa el boton Abono." & Environment.NewLine & Environment.NewLine &
                "¿Cancelar de todos modos el prestamo?", "Cancelar prestamo", MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        ' Asked after the Yes/No confirmation. A blank reason aborts with a message and nothing is
        ' written.
        Dim motivo As String = PedirMotivoCancelacion()
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Captura el motivo para cancelar el prestamo.", "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' The audit table is ensured before the transaction begins, so only the state
                ' update, the movement and the audit row fall inside it.
                AsegurarTablaBitacora(cn)
                Using tx = cn.BeginTransaction()
                    Using cmd As New MySqlCommand("UPDATE prestamos_empleados SET estado = 'CANCELADO' WHERE id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", idPrestamoSeleccionado)
                        cmd.ExecuteNonQuery()
                    End Using
                    Dim usuario As String = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                    Dim obsMov As String = "Prestamo cancelado"
                    If usuario <> "" Then obsMov &= " por " & usuario
                    obsMov &= ". Motivo: " & motivo
                    ' The CANCELADO movement has an amount of 0 and repeats the current balance as
                    ' its balance after, so the ledger shows the cancellation without changing the
                    ' amount owed.
                    InsertarMovimiento(cn, tx, idPrestamoSeleccionado, Date.Today, "CANCELADO", 0D, saldoSeleccionado, "CANCELACION", obsMov)

                    Dim empTexto As String = ""
                    If dgvPrestamos.CurrentRow IsNot Nothing Then
                        empTexto = dgvPrestamos.CurrentRow.Cells("numero_empleado").Value.ToString() & " - " &
                            dgvPrestamos.CurrentRow.Cells("empleado").Value.ToString()
                    End If
                    Dim descripcion As String = "Cancelacion de prestamo. Empleado: " & empTexto &
                        ", saldo al cancelar: " & saldoSeleccionado.ToString("C2") & ", motivo: " & motivo
                    RegistrarBitacora(cn, tx, "CANCELAR_PRESTAMO", "prestamos_empleados", idPrestamoSeleccionado, descripcion)
                    tx.Commit()
                End Using
            End Using
            ' The cancelled loan no longer matches the ACTIVOS filter, so the selection is cleared
            ' through CargarPrestamos and then LimpiarCaptura.
            CargarPrestamos()
            LimpiarCaptura()
        Catch ex As Exception
            MessageBox.Show("Error al cancelar prestamo: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Linear search over the loaded rows. On a match it moves the current cell there, which
    ''' CargarPrestamos relies on when it checks CurrentRow, and reloads the selection fields. No
    ''' match leaves everything as it was.
    ''' </summary>
    Private Sub SeleccionarPrestamoPorId(id As Integer)
        For Each row As DataGridViewRow In dgvPrestamos.Rows
            If CInt(row.Cells("id").Value) = id Then
                row.Selected = True
                dgvPrestamos.CurrentCell = row.Cells("id")
                CargarPrestamoDesdeFila(row)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Single entry point that turns a grid row into the cached selection. Every reselection and
    ''' row click goes through here.
    ''' </summary>
    Private Sub CargarPrestamoDesdeFila(fila As DataGridViewRow)
        idPrestamoSeleccionado = CInt(fila.Cells("id").Value)
        idPeriodoSeleccionado = If(IsDBNull(fila.Cells("id_periodo").Value), 0, Convert.ToInt32(fila.Cells("id_periodo").Value))
        ' The balance is cached before EstablecerBotonesPrestamo is called because that method
        ' reads saldoSeleccionado to enable the payment buttons.
        saldoSeleccionado = Convert.ToDecimal(fila.Cells("saldo_pendiente").Value)
        lblSaldo.Text = "Saldo: " & saldoSeleccionado.ToString("C2")
        EstablecerBotonesPrestamo(True, fila.Cells("estado").Value.ToString())
        CargarMovimientos()
    End Sub

    ''' <summary>
    ''' Builds a plain-text statement from the selected grid row and from whatever dgvMovimientos
    ''' currently holds, so it reflects the movements loaded for this same loan.
    ''' </summary>
    Private Function ObtenerEstadoCuenta() As String
        If idPrestamoSeleccionado = 0 Then Return ""
        Dim sb As New StringBuilder()
        Dim fila As DataGridViewRow = dgvPrestamos.CurrentRow
        sb.AppendLine("ESTADO DE CUENTA DE PRESTAMO")
        sb.AppendLine("Fecha: " & Date.Today.ToString("dd/MM/yyyy"))
        sb.AppendLine()
        sb.AppendLine("Empleado: " & fila.Cells("empleado").Value.ToString())
        sb.AppendLine("Numero: " & fila.Cells("numero_empleado").Value.ToString())
        sb.AppendLine("Sucursal: " & fila.Cells("sucursal").Value.ToString())
        sb.AppendLine("Prestamo: " & Convert.ToDecimal(fila.Cells("monto_total").Value).ToString("C2"))
        sb.AppendLine("Descuento: " & Convert.ToDecimal(fila.Cells("monto_descuento").Value).ToString("C2") & " / " & fila.Cells("periodicidad").Value.ToString())
        sb.AppendLine("Saldo: " & Convert.ToDecimal(fila.Cells("saldo_pendiente").Value).ToString("C2"))
        sb.AppendLine("Estado: " & fila.Cells("estado").Value.ToString())
        sb.AppendLine()
        sb.AppendLine("MOVIMIENTOS")
        ' Each column is padded to a fixed width (13, 14, 14, 13) to line up under this header.
        ' That alignment only holds in a monospaced font.
        sb.AppendLine("Fecha        Tipo          Importe       Saldo        Referencia")
        For Each row As DataGridViewRow In dgvMovimientos.Rows
            sb.AppendLine(
                Convert.ToDateTime(row.Cells("fecha_movimiento").Value).ToString("dd/MM/yyyy").PadRight(13) &
                row.Cells("tipo").Value.ToString().PadRight(14) &
                Convert.ToDecimal(row.Cells("importe").Value).ToString("C2").PadRight(14) &
                Convert.ToDecimal(row.Cells("saldo_despues").Value).ToString("C2").PadRight(13) &
                row.Cells("referencia").Value.ToString())
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Shows the statement in a read-only, monospaced text box inside a modal window, then disposes
    ''' the window and the font it created.
    ''' </summary>
    Private Sub MostrarEstadoCuenta()
        If idPrestamoSeleccionado = 0 Then Return
        Dim formet As New Form()
        Dim txt As New TextBox()
        formet.Text = "Estado de cuenta"
        formet.StartPosition = FormStartPosition.CenterParent
        formet.ClientSize = New Size(760, 520)
        txt.Multiline = True
        txt.ScrollBars = ScrollBars.Both
        txt.ReadOnly = True
        ' Consolas is monospaced, which keeps the padded statement columns aligned.
        txt.Font = New Font("Consolas", 10.0F)
        txt.Dock = DockStyle.Fill
        txt.Text = ObtenerEstadoCuenta()
        formet.Controls.Add(txt)
        formet.ShowDialog(Me)
        Dim fuente As Font = txt.Font
        formet.Dispose()
        fuente.Dispose()
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        GuardarPrestamo()
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarCaptura()
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        CargarPrestamos()
    End Sub

    Private Sub btnRegistrarDescuento_Click(sender As Object, e As EventArgs) Handles btnRegistrarDescuento.Click
        'Registra el abono comprometido por periodo, recortado al saldo restante.
        Dim descuento As Decimal = Math.Min(saldoSeleccionado, Convert.ToDecimal(dgvPrestamos.CurrentRow.Cells("monto_descuento").Value))
        ' Uses the loan's agreed per-period discount, capped at the remaining balance. Example:
        ' discount 500 with a balance of 320 records 320. The method then caps again and marks the
        ' loan LIQUIDADO.
        RegistrarPagoPrestamo(descuento, "DESCUENTO", "Descuento por periodo")
    End Sub

    Private Sub btnAbono_Click(sender As Object, e As EventArgs) Handles btnAbono.Click
        RegistrarAbono()
    End Sub

    ''' <summary>
    ''' Shows a modal dialog for an extra payment, then updates the balance, writes a PAGO movement
    ''' with reference ABONO and an audit entry, all in one transaction.
    ''' </summary>
    Private Sub RegistrarAbono()
        'Cobra un pago extra del préstamo, fuera de lo que se le descuenta en nómina.
        If idPrestamoSeleccionado = 0 OrElse saldoSeleccionado <= 0 Then Return
        Dim nombreEmp As String = ""
        Dim numEmp As String = ""
        If dgvPrestamos.CurrentRow IsNot Nothing Then
            nombreEmp = dgvPrestamos.CurrentRow.Cells("empleado").Value.ToString()
            numEmp = dgvPrestamos.CurrentRow.Cells("numero_empleado").Value.ToString()
        End If
        ' The importe and nota values are read while the dialog is still alive, because the Using
        ' block disposes it and its controls afterwards.
        Dim importe As Decimal = 0
        Dim nota As String = ""
        Using f As New Form()
            Dim lbl As New Label()
            Dim lblSaldoAct As New Label()
            Dim lblIgual As New Label()
            Dim numImporte As New NumericUpDown()
            Dim lblQueda As New Label()
            Dim lblNota As New Label()
            Dim txtNota As New TextBox()
            Dim btnOk As New Button()
            Dim btnCancelar As New Button()

            f.Text = "Registrar abono"
            f.StartPosition = FormStartPosition.CenterParent
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.ClientSize = New Size(440, 240)
            f.MaximizeBox = False : f.MinimizeBox = False

            lbl.Text = "Empleado: " & nombreEmp
            lbl.AutoSize = True
            lbl.Location = New Point(16, 14)

            ' El operador ve el saldo actual del préstamo al abonar.
            lblSaldoAct.Text = "Saldo actual: " & saldoSeleccionado.ToString("C2")
            lblSaldoAct.AutoSize = True
            lblSaldoAct.Location = New Point(16, 38)
            lblSaldoAct.Font = New Font(Me.Font, FontStyle.Bold)

            lblIgual.Text = "Abono que entrega el empleado:"
            lblIgual.AutoSize = True
            lblIgual.Location = New Point(16, 74)

            numImporte.Location = New Point(16, 94)
            numImporte.Size = New Size(160, 24)
            numImporte.DecimalPlaces = 2
            ' The spinner's maximum is the cached balance, so the operator cannot type an amount
            ' larger than what is owed.
            numImporte.Maximum = saldoSeleccionado
            numImporte.ThousandsSeparator = True
            numImporte.Value = 0

            ' "Queda" se recalcula al cambiar el abono.
            lblQueda.Text = "Queda: " & saldoSeleccionado.ToString("C2")
            lblQueda.AutoSize = True
            lblQueda.Location = New Point(190, 98)
            lblQueda.ForeColor = Color.DimGray
            ' Live preview of what would remain. Example: balance 1,000 and an abono of 1,000
            ' shows Queda $0.00 with the "(queda liquidado)" note.
            AddHandler numImporte.ValueChanged, Sub(s, ev)
                                                    lblQueda.Text = "Queda: " & (saldoSeleccionado - numImporte.Value).ToString("C2")
                                                    If saldoSeleccionado - numImporte.Value <= 0 Then lblQueda.Text &= "  (queda liquidado)"
                                                End Sub

            lblNota.Text = "Nota (recibo, quien lo recibio):"
            lblNota.AutoSize = True
            lblNota.Location = New Point(16, 130)

            txtNota.Location = New Point(16, 150)
            txtNota.Size = New Size(406, 22)

            btnOk.Text = "Registrar abono"
            btnOk.Location = New Point(232, 194)
            btnOk.Size = New Size(120, 28)
            btnOk.DialogResult = DialogResult.OK

            btnCancelar.Text = "Cancelar"
            btnCancelar.Location = New Point(360, 194)
            btnCancelar.Size = New Size(62, 28)
            btnCancelar.DialogResult = DialogResult.Cancel

            f.AcceptButton = btnOk
            f.CancelButton = btnCancelar
            f.Controls.AddRange({lbl, lblSaldoAct, lblIgual, numImporte, lblQueda,
                                 lblNota, txtNota, btnOk, btnCancelar})

            ' Returning inside the Using block still disposes the dialog, and nothing is written
            ' when it is cancelled.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            importe = numImporte.Value
            nota = txtNota.Text.Trim()
        End Using
        If importe <= 0 Then
            MessageBox.Show("Captura el importe del abono.", "Abono", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The amount is capped again as the spinner maximum already does, so the update never
        ' drives the balance below 0.
        If importe > saldoSeleccionado Then importe = saldoSeleccionado
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                AsegurarTablaBitacora(cn)
                Using tx = cn.BeginTransaction()
                    ' Same balance rule as RegistrarPagoPrestamo: the new balance comes from the
                    ' cached one, and a result of 0 or less means LIQUIDADO.
                    Dim nuevoSaldo As Decimal = saldoSeleccionado - importe
                    Dim nuevoEstado As String = If(nuevoSaldo <= 0, "LIQUIDADO", "ACTIVO")
                    Using cmd As New MySqlCommand("UPDATE prestamos_empleados SET saldo_pendiente = @saldo, estado = @estado WHERE id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@saldo", nuevoSaldo)
                        cmd.Parameters.AddWithValue("@estado", nuevoEstado)
                        cmd.Parameters.AddWithValue("@id", idPrestamoSeleccionado)
                        cmd.ExecuteNonQuery()
                    End Using
                    Dim obs As String = "Abono del empleado"
                    If nota <> "" Then obs &= ". " & nota
                    InsertarMovimiento(cn, tx, idPrestamoSeleccionado, Date.Today, "PAGO", importe, nuevoSaldo, "ABONO", obs)

                    Dim usuario As String = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                    ' The audit text records the balance before and after, for example "saldo:
                    ' $800.00 -> $300.00", plus the user and the note when present.
                    Dim descripcion As String = "Abono a prestamo. Empleado: " & numEmp & " - " & nombreEmp &
                        ", abono: " & importe.ToString("C2") & ", saldo: " & saldoSeleccionado.ToString("C2") & " -> " & nuevoSaldo.ToString("C2")
                    If usuario <> "" Then descripcion &= ", usuario: " & usuario
                    If nota <> "" Then descripcion &= ". Nota: " & nota
                    RegistrarBitacora(cn, tx, "ABONAR_PRESTAMO", "prestamos_empleados", idPrestamoSeleccionado, descripcion)
                    tx.Commit()
                End Using
            End Using
            CargarPrestamos()
            SeleccionarPrestamoPorId(idPrestamoSeleccionado)
        Catch ex As Exception
            MessageBox.Show("Error al registrar el abono: " & ex.Message, "Abono", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnLiquidar_Click(sender As Object, e As EventArgs) Handles btnLiquidar.Click
        ' Passes the whole cached balance as the payment, so the loan ends at 0 and becomes
        ' LIQUIDADO with a LIQUIDACION movement.
        If MessageBox.Show("¿Liquidar el saldo completo del prestamo?", "Prestamos", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            RegistrarPagoPrestamo(saldoSeleccionado, "LIQUIDACION", "Liquidacion de saldo")
        End If
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        CancelarPrestamoConRegistro()
    End Sub

    Private Sub btnEstadoCuenta_Click(sender As Object, e As EventArgs) Handles btnEstadoCuenta.Click
        MostrarEstadoCuenta()
    End Sub

    Private Sub dgvPrestamos_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvPrestamos.CellClick
        ' Header clicks come in with RowIndex -1 and are ignored.
        If e.RowIndex < 0 Then Return
        CargarPrestamoDesdeFila(dgvPrestamos.Rows(e.RowIndex))
    End Sub

    Private Sub cboFiltroEstado_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFiltroEstado.SelectedIndexChanged
        ' The handle check skips the reload when the filter changes before the form's window
        ' exists.
        If Me.IsHandleCreated Then CargarPrestamos()
    End Sub

    ''' <summary>
    ''' Returns the days of a period from the cached table, or 0 when the table is missing or the id
    ''' is not in it. For example, an inactive period is not loaded, so it gives 0.
    ''' </summary>
    Private Function ObtenerDiasPeriodo(idPeriodo As Integer) As Integer
        If _dtPeriodos Is Nothing Then Return 0
        For Each row As DataRow In _dtPeriodos.Rows
            If Convert.ToInt32(row("id")) = idPeriodo Then
                Return Convert.ToInt32(row("dias"))
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Shows one dialog combining four optional changes: new period, new discount, extra payment
    ''' and additional loan amount. The chosen ones are applied in a single transaction in that
    ''' fixed order: payment, extra loan, then period and discount.
    ''' </summary>
    Private Sub ReestructurarPrestamo()
        If idPrestamoSeleccionado = 0 Then Return
        Dim fila As DataGridViewRow = dgvPrestamos.CurrentRow
        Dim nombreEmp As String = fila.Cells("empleado").Value.ToString()
        Dim montoDescActual As Decimal = Convert.ToDecimal(fila.Cells("monto_descuento").Value)
        Dim periodicidadActual As String = fila.Cells("periodicidad").Value.ToString()
        ' A result of 0 here (no period, or one not loaded) disables the proportional discount
        ' recalculation below.
        Dim diasActual As Integer = ObtenerDiasPeriodo(idPeriodoSeleccionado)
        Dim montoTotalActual As Decimal = Convert.ToDecimal(fila.Cells("monto_total").Value)

        Using f As New Form()
            Dim lbl As New Label()
            Dim lblSaldoAct As New Label()
            Dim lblDescAct As New Label()
            Dim lblPerTitulo As New Label()
            Dim cboPer As New ComboBox()
            Dim lblProp As New Label()
            Dim lblNuevoDesc As New Label()
            Dim numNuevoDesc As New NumericUpDown()
            Dim lblExtraTitulo As New Label()
            Dim numExtra As New NumericUpDown()
            Dim lblExtraNota As New Label()
            Dim lblSobreTitulo As New Label()
            Dim numSobre As New NumericUpDown()
            Dim lblSobreNota As New Label()
            Dim lblMotivo As New Label()
            Dim txtMotivo As New TextBox()
            Dim btnOk As New Button()
            Dim btnCancelar As New Button()

            f.Text = "Reestructurar prestamo"
            f.StartPosition = FormStartPosition.CenterParent
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.ClientSize = New Size(520, 450)
            f.MaximizeBox = False : f.MinimizeBox = False

            lbl.Text = "Empleado: " & nombreEmp
            lbl.AutoSize = True
            lbl.Location = New Point(16, 14)

            lblSaldoAct.Text = "Saldo actual: " & saldoSeleccionado.ToString("C2")
            lblSaldoAct.AutoSize = True
            lblSaldoAct.Location = New Point(16, 36)
            lblSaldoAct.Font = New Font(Me.Font, FontStyle.Bold)

            lblDescAct.Text = "Descuento actual: " & montoDescActual.ToString("C2") & " / " & periodicidadActual
            lblDescAct.AutoSize = True
            lblDescAct.Location = New Point(16, 58)

            lblPerTitulo.Text = "Cambio de periodo de descuento:"
            lblPerTitulo.AutoSize = True
            lblPerTitulo.Location = New Point(16, 92)
            lblPerTitulo.Font = New Font(Me.Font, FontStyle.Bold)

            cboPer.Location = New Point(16, 112)
            cboPer.Size = New Size(220, 24)
            cboPer.DropDownStyle = ComboBoxStyle.DropDownList
            ' The combo is bound to a copy of the periods table, which includes the "Sin periodo"
            ' row with id 0.
            Dim dtPer As DataTable = _dtPeriodos.Copy()
            cboPer.DataSource = dtPer
            cboPer.DisplayMember = "descripcion"
            cboPer.ValueMember = "id"
            ' The selection-changed handler is attached only after this line, so opening the
            ' dialog keeps the current discount instead of recalculating it.
            cboPer.SelectedValue = If(idPeriodoSeleccionado > 0, idPeriodoSeleccionado, 0)

            lblProp.Text = "(el descuento se recalcula proporcionalmente)"
            lblProp.AutoSize = True
            lblProp.Location = New Point(246, 116)
            lblProp.ForeColor = Color.DimGray

            lblNuevoDesc.Text = "Nuevo descuento por periodo:"
            lblNuevoDesc.AutoSize = True
            lblNuevoDesc.Location = New Point(16, 150)
            lblNuevoDesc.Font = New Font(Me.Font, FontStyle.Bold)

            numNuevoDesc.Location = New Point(16, 170)
            numNuevoDesc.Size = New Size(160, 24)
            numNuevoDesc.DecimalPlaces = 2
            numNuevoDesc.Maximum = 9999999
            numNuevoDesc.ThousandsSeparator = True
            numNuevoDesc.Value = montoDescActual

            ' Switching to another period rescales the discount by the ratio of days, and
            ' switching back to the loan's own period restores the original discount.
            AddHandler cboPer.SelectedIndexChanged, Sub(s, ev)
                Dim idP As Integer = If(cboPer.SelectedValue IsNot Nothing, Convert.ToInt32(cboPer.SelectedValue), 0)
                Dim dias As Integer = ObtenerDiasPeriodo(idP)
                If diasActual > 0 AndAlso dias > 0 AndAlso idP <> idPeriodoSeleccionado Then
                    ' Example: a discount of 500 every 15 days moved to a 7-day period gives 500 *
                    ' 7 / 15 = 233.33 after rounding to two decimals.
                    Dim prop As Decimal = Math.Round(montoDescActual * dias / diasActual, 2)
                    numNuevoDesc.Value = Math.Min(prop, numNuevoDesc.Maximum)
                ElseIf idP = idPeriodoSeleccionado Then
                    numNuevoDesc.Value = montoDescActual
                End If
            End Sub

            lblExtraTitulo.Text = "Abono extra / ajuste de saldo:"
            lblExtraTitulo.AutoSize = True
            lblExtraTitulo.Location = New Point(16, 210)
            lblExtraTitulo.Font = New Font(Me.Font, FontStyle.Bold)

            numExtra.Location = New Point(16, 230)
            numExtra.Size = New Size(160, 24)
            numExtra.DecimalPlaces = 2
            ' The extra payment is bounded by the cached balance, so it can bring the loan to 0
            ' but not below.
            numExtra.Maximum = saldoSeleccionado
            numExtra.ThousandsSeparator = True
            numExtra.Value = 0

            lblExtraNota.Text = "0 = sin abono adicional"
            lblExtraNota.AutoSize = True
            lblExtraNota.Location = New Point(186, 234)
            lblExtraNota.ForeColor = Color.Gray

            lblSobreTitulo.Text = "Sobrepréstamo (aumenta la deuda):"
            lblSobreTitulo.AutoSize = True
            lblSobreTitulo.Location = New Point(16, 270)
            lblSobreTitulo.Font = New Font(Me.Font, FontStyle.Bold)

            numSobre.Location = New Point(16, 290)
            numSobre.Size = New Size(160, 24)
            numSobre.DecimalPlaces = 2
            numSobre.Maximum = 9999999
            numSobre.ThousandsSeparator = True
            numSobre.Value = 0

            lblSobreNota.Text = "0 = sin sobrepréstamo. No cambia el abono por periodo."
            lblSobreNota.AutoSize = True
            lblSobreNota.Location = New Point(186, 294)
            lblSobreNota.ForeColor = Color.Gray

            lblMotivo.Text = "Motivo (requerido):"
            lblMotivo.AutoSize = True
            lblMotivo.Location = New Point(16, 332)

            txtMotivo.Location = New Point(16, 352)
            txtMotivo.Size = New Size(486, 22)

            btnOk.Text = "Aplicar"
            btnOk.Location = New Point(314, 404)
            btnOk.Size = New Size(90, 28)
            btnOk.DialogResult = DialogResult.OK

            btnCancelar.Text = "Cancelar"
            btnCancelar.Location = New Point(412, 404)
            btnCancelar.Size = New Size(90, 28)
            btnCancelar.DialogResult = DialogResult.Cancel

            f.AcceptButton = btnOk
            f.CancelButton = btnCancelar
            f.Controls.AddRange({lbl, lblSaldoAct, lblDescAct, lblPerTitulo, cboPer, lblProp,
                lblNuevoDesc, numNuevoDesc, lblExtraTitulo, numExtra, lblExtraNota, lblSobreTitulo, numSobre, lblSobreNota, lblMotivo, txtMotivo, btnOk, btnCancelar})

            ' All further reads and the transaction happen inside the dialog's Using block, so its
            ' control values are still available.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim motivo As String = txtMotivo.Text.Trim()
            If String.IsNullOrWhiteSpace(motivo) Then
                MessageBox.Show("El motivo es requerido para reestructurar un prestamo.", "Reestructurar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Dim selectedPerId As Integer = If(cboPer.SelectedValue IsNot Nothing, Convert.ToInt32(cboPer.SelectedValue), 0)
            Dim selectedPerDesc As String = cboPer.Text
            Dim nuevoDesc As Decimal = numNuevoDesc.Value
            Dim extra As Decimal = numExtra.Value
            Dim sobre As Decimal = numSobre.Value

            ' Choosing "Sin periodo" (id 0) never counts as a period change, and a discount of 0
            ' never counts as a discount change.
            Dim cambioPeriodo As Boolean = selectedPerId > 0 AndAlso selectedPerId <> idPeriodoSeleccionado
            Dim cambioDesc As Boolean = nuevoDesc > 0 AndAlso nuevoDesc <> montoDescActual
            Dim hayExtra As Boolean = extra > 0
            Dim haySobre As Boolean = sobre > 0

            ' When no change is found, the user gets a message and nothing is opened or written.
            If Not cambioPeriodo AndAlso Not cambioDesc AndAlso Not hayExtra AndAlso Not haySobre Then
                MessageBox.Show("No hay cambios que aplicar.", "Reestructurar", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Try
                Using cn = variables.ObtenerConexion()
                    cn.Open()
                    AsegurarTablaBitacora(cn)
                    Using tx = cn.BeginTransaction()
                        ' nuevoSaldo is carried through the steps below, so the extra payment is
                        ' applied first and the additional loan amount is added on top of the
                        ' reduced balance.
                        Dim nuevoSaldo As Decimal = saldoSeleccionado
                        If hayExtra Then
                            ' Example: balance 1,000 and extra 200 give 800 and stay ACTIVO.
                            ' Balance 200 and extra 200 give 0 and become LIQUIDADO.
                            nuevoSaldo = Math.Max(0, nuevoSaldo - extra)
                            Dim nuevoEstado As String = If(nuevoSaldo = 0, "LIQUIDADO", "ACTIVO")
                            Using cmd As New MySqlCommand("UPDATE prestamos_empleados SET saldo_pendiente=@saldo, estado=@estado WHERE id=@id", cn, tx)
                                cmd.Parameters.AddWithValue("@saldo", nuevoSaldo)
                                cmd.Parameters.AddWithValue("@estado", nuevoEstado)
                                cmd.Parameters.AddWithValue("@id", idPrestamoSeleccionado)
                                cmd.ExecuteNonQuery()
                            End Using
                            InsertarMovimiento(cn, tx, idPrestamoSeleccionado, Date.Today, "AJUSTE_SALDO", extra, nuevoSaldo, "REESTRUCTURA", "Abono extra. " & motivo)
                        End If

                        Dim nuevoMontoTotal As Decimal = montoTotalActual
                        If haySobre Then
                            nuevoSaldo = nuevoSaldo + sobre
                            ' Example: balance 800 after the extra payment plus 500 gives 1,300,
                            ' and monto_total grows by the same 500. A loan liquidated by the
                            ' extra payment in this same run returns to ACTIVO.
                            nuevoMontoTotal = montoTotalActual + sobre
                            ' Mantiene el estado activo, ya que el préstamo crece su saldo pendiente.
                            Using cmd As New MySqlCommand("UPDATE prestamos_empleados SET monto_total=@monto, saldo_pendiente=@saldo, estado='ACTIVO' WHERE id=@id", cn, tx)
                                cmd.Parameters.AddWithValue("@monto", nuevoMontoTotal)
                                cmd.Parameters.AddWithValue("@saldo", nuevoSaldo)
                                cmd.Parameters.AddWithValue("@id", idPrestamoSeleccionado)
                                cmd.ExecuteNonQuery()
                            End Using
                            InsertarMovimiento(cn, tx, idPrestamoSeleccionado, Date.Today, "CARGO", sobre, nuevoSaldo, "SOBREPRESTAMO", "Sobreprestamo. " & motivo)
                        End If

                        ' Period and discount are written in one update. A value that did not
                        ' change is rewritten with its current value, and a loan with no period
                        ' keeps NULL.
                        If cambioPeriodo OrElse cambioDesc Then
                            Dim descFinal As Decimal = If(cambioDesc, nuevoDesc, montoDescActual)
                            Dim perDescFinal As String = If(cambioPeriodo, selectedPerDesc, periodicidadActual)
                            Dim idPeriodoFinal As Object = If(cambioPeriodo AndAlso selectedPerId > 0, CObj(selectedPerId),
                                                              If(idPeriodoSeleccionado > 0, CObj(idPeriodoSeleccionado), DBNull.Value))
                            Using cmd As New MySqlCommand("UPDATE prestamos_empleados SET monto_descuento=@desc, id_periodo=@idp, periodicidad=@per WHERE id=@id", cn, tx)
                                cmd.Parameters.AddWithValue("@desc", descFinal)
                                cmd.Parameters.AddWithValue("@idp", idPeriodoFinal)
                                cmd.Parameters.AddWithValue("@per", perDescFinal)
                                cmd.Parameters.AddWithValue("@id", idPrestamoSeleccionado)
                                cmd.ExecuteNonQuery()
                            End Using

                            Dim detalle As String = ""
                            If cambioPeriodo Then
                                detalle &= "Periodo: " & periodicidadActual & " -> " & perDescFinal & ". "
                            End If
                            If cambioDesc OrElse cambioPeriodo Then
                                detalle &= "Descuento: " & montoDescActual.ToString("C2") & " -> " & descFinal.ToString("C2") & ". "
                            End If
                            detalle = detalle & motivo
                            ' The movement has an amount of 0 and carries the running balance. Its
                            ' type is CAMBIO_PERIODO whenever the period changed, even if the
                            ' discount changed too.
                            Dim tipoMov As String = If(cambioPeriodo, "CAMBIO_PERIODO", "AJUSTE_DESCUENTO")
                            InsertarMovimiento(cn, tx, idPrestamoSeleccionado, Date.Today, tipoMov, 0,
                                               nuevoSaldo, "REESTRUCTURA", detalle)
                        End If

                        ' One audit entry summarises every change applied in this run, followed by
                        ' the user when known and the required reason.
                        Dim usuarioRe As String = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                        Dim descBit As String = "Reestructuracion. Empleado: " & nombreEmp
                        If cambioPeriodo Then
                            descBit &= "; periodo: " & periodicidadActual & " -> " & selectedPerDesc
                        End If
                        If cambioDesc OrElse cambioPeriodo Then
                            descBit &= "; descuento: " & montoDescActual.ToString("C2") & " -> " & numNuevoDesc.Value.ToString("C2")
                        End If
                        If hayExtra Then
                            descBit &= "; abono: " & extra.ToString("C2") & "; saldo: " & saldoSeleccionado.ToString("C2") & " -> " & nuevoSaldo.ToString("C2")
                        End If
                        If haySobre Then
                            descBit &= "; sobreprestamo: " & sobre.ToString("C2") & "; monto_total: " & montoTotalActual.ToString("C2") & " -> " & nuevoMontoTotal.ToString("C2") & "; saldo: " & saldoSeleccionado.ToString("C2") & " -> " & nuevoSaldo.ToString("C2")
                        End If
                        If usuarioRe <> "" Then descBit &= "; usuario: " & usuarioRe
                        descBit &= ". Motivo: " & motivo
                        RegistrarBitacora(cn, tx, "REESTRUCTURAR_PRESTAMO", "prestamos_empleados", idPrestamoSeleccionado, descBit)
                        tx.Commit()
                    End Using
                End Using
                ' Reload and reselect the loan so the balance label, the buttons and the ledger
                ' show the restructured values before the confirmation appears.
                CargarPrestamos()
                SeleccionarPrestamoPorId(idPrestamoSeleccionado)
                MessageBox.Show("Reestructuracion aplicada correctamente.", "Reestructurar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("Error al reestructurar el prestamo: " & ex.Message, "Reestructurar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub btnReestructurar_Click(sender As Object, e As EventArgs) Handles btnReestructurar.Click
        ReestructurarPrestamo()
    End Sub

    Private Sub btnAnularDiferimiento_Click(sender As Object, e As EventArgs) Handles btnAnularDiferimiento.Click
        AnularDiferimiento()
    End Sub

    ''' <summary>
    ''' Deactivates the employee's most recent active deferral, unless the payroll for that
    ''' deferral's dates is already closed. The lookups and the update run on one connection without
    ''' a transaction.
    ''' </summary>
    Private Sub AnularDiferimiento()
        If idPrestamoSeleccionado <= 0 Then Return
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' --- Obtenemos el empleado del préstamo seleccionado ---
                Dim idEmpleado As Integer = 0
                ' The deferral is looked up by employee, not by loan, so the loan's employee is
                ' read first. If no row is found, the method returns silently.
                Using cmd As New MySqlCommand("SELECT id_empleado_real FROM prestamos_empleados WHERE id=@id", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrestamoSeleccionado
                    Dim escalar = cmd.ExecuteScalar()
                    If escalar Is Nothing OrElse IsDBNull(escalar) Then Return
                    idEmpleado = CInt(escalar)
                End Using
                ' --- Buscamos el diferimiento activo más reciente del empleado ---
                Dim idDif As Integer = 0
                Dim ini As Date = Nothing
                Dim fin As Date = Nothing
                ' Only the deferral with the latest fecha_inicio among the active ones is
                ' considered; older active deferrals are left untouched.
                Using cmd As New MySqlCommand("SELECT id, fecha_inicio, fecha_fin FROM prenomina_prestamos_diferidos WHERE id_empleado_real=@emp AND activo=1 ORDER BY fecha_inicio DESC LIMIT 1", cn)
                    cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmpleado
                    Using rd As MySqlDataReader = cmd.ExecuteReader()
                        If Not rd.Read() Then
                            MessageBox.Show("Este empleado no tiene diferimientos activos.",
                                "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return
                        End If
                        idDif = CInt(rd(0))
                        ini = rd.GetDateTime(1)
                        fin = rd.GetDateTime(2)
                    End Using
                End Using
                ' --- Bloqueamos la anulación si la nómina del período diferido ya está cerrada ---
                Dim cerrada As Boolean = False
                ' A payroll counts as closed when one exists for the loan employee's branch with
                ' exactly the same start and end dates and the state CERRADA.
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM prenominas p INNER JOIN empleadosreal er ON er.id_sucursal=p.id_sucursal INNER JOIN prestamos_empleados pe ON pe.id_empleado_real=er.id WHERE pe.id=@idPrestamo AND p.fecha_inicio=@ini AND p.fecha_fin=@fin AND p.estado='CERRADA' LIMIT 1", cn)
                    cmd.Parameters.Add("@idPrestamo", MySqlDbType.Int32).Value = idPrestamoSeleccionado
                    cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = ini
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fin
                    cerrada = CInt(cmd.ExecuteScalar()) > 0
                End Using
                If cerrada Then
                    MessageBox.Show("No se puede anular el diferimiento." & Environment.NewLine &
                        "La nómina del período (" & ini.ToString("dd/MM/yyyy") & " - " & fin.ToString("dd/MM/yyyy") & ") ya está cerrada.",
                        "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                ' Every Return above this point exits the whole method, so the success message and
                ' the reload below run only after the update.
                If MessageBox.Show("Anular el diferimiento del período " & ini.ToString("dd/MM/yyyy") & " - " & fin.ToString("dd/MM/yyyy") & "?" & Environment.NewLine &
                    "El préstamo volverá a descontarse en esa nómina.",
                    "Anular diferimiento", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                ' Sets activo to 0 instead of deleting the row, so the deferral record stays in
                ' the table.
                Using cmd As New MySqlCommand("UPDATE prenomina_prestamos_diferidos SET activo=0 WHERE id=@id", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idDif
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            MessageBox.Show("Diferimiento anulado. El préstamo volverá a descontarse en la nómina del período correspondiente.",
                "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CargarPrestamos()
        Catch ex As Exception
            MessageBox.Show("No se pudo anular el diferimiento: " & ex.Message,
                "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
