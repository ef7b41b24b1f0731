' Builds a loan report window that reads employee loans from MySQL, filtered by branch, employee,
' status and date range, and lists the movements of the selected loan. Load first lays out the
' controls and grid columns, then fills the status, branch and employee lists while `cargando`
' blocks event-driven reloads, and then runs the report once. A branch change reloads the employee
' list, Consultar reruns the report, and moving the loan selection loads that loan's movements.
' Each report load recomputes the summary totals and colors rows by status, and the coloring is
' redone after a header sort.
Imports MySql.Data.MySqlClient

Public Class repPrestamosEmpleados

    ''' <summary>
    ''' Set during Load so that selection events raised while the combos and grid are first bound do
    ''' not query the database early; CargarReporte also returns at once while it is True.
    ''' </summary>
    Private cargando As Boolean = False

    Private Sub repPrestamosEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The flag must be set before any combo gets a DataSource, because binding raises
        ' SelectedIndexChanged on cboSucursal.
        cargando = True
        PrepararFormulario()
        CargarEstados()
        CargarSucursales()
        ' Must follow CargarSucursales, since the employee query is filtered by the branch value
        ' that call selects.
        CargarEmpleados()
        ' The flag is cleared before CargarReporte because that method returns immediately while
        ' `cargando` is True.
        cargando = False
        CargarReporte()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Reporte de prestamos"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1220, 760)
        Me.MinimumSize = New Size(1120, 680)

        Dim lblSuc As New Label() With {.Text = "Sucursal", .Location = New Point(20, 22), .AutoSize = True}
        cboSucursal.Location = New Point(85, 18) : cboSucursal.Size = New Size(250, 24) : cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblEmp As New Label() With {.Text = "Empleado", .Location = New Point(355, 22), .AutoSize = True}
        cboEmpleado.Location = New Point(425, 18) : cboEmpleado.Size = New Size(330, 24) : cboEmpleado.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblEstado As New Label() With {.Text = "Estado", .Location = New Point(775, 22), .AutoSize = True}
        cboEstado.Location = New Point(830, 18) : cboEstado.Size = New Size(140, 24) : cboEstado.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblInicio As New Label() With {.Text = "Inicio", .Location = New Point(20, 58), .AutoSize = True}
        dtpInicio.Location = New Point(85, 54) : dtpInicio.Size = New Size(115, 24) : dtpInicio.Format = DateTimePickerFormat.Short
        ' The default range runs from one month before today through today.
        dtpInicio.Value = Date.Today.AddMonths(-1)

        Dim lblFin As New Label() With {.Text = "Fin", .Location = New Point(220, 58), .AutoSize = True}
        dtpFin.Location = New Point(255, 54) : dtpFin.Size = New Size(115, 24) : dtpFin.Format = DateTimePickerFormat.Short
        dtpFin.Value = Date.Today

        btnConsultar.Text = "Consultar" : btnConsultar.Location = New Point(990, 15) : btnConsultar.Size = New Size(105, 30)
        btnImprimir.Text = "Imprimir" : btnImprimir.Location = New Point(1105, 15) : btnImprimir.Size = New Size(105, 30)
        lblResumen.Location = New Point(400, 58) : lblResumen.Size = New Size(760, 24) : lblResumen.Font = New Font(lblResumen.Font, FontStyle.Bold)

        dgvPrestamos.Location = New Point(20, 95) : dgvPrestamos.Size = New Size(1160, 330)
        dgvPrestamos.AllowUserToAddRows = False : dgvPrestamos.AllowUserToDeleteRows = False
        dgvPrestamos.ReadOnly = True : dgvPrestamos.MultiSelect = False : dgvPrestamos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' AutoGenerateColumns is off, so only the columns added by PrepararGridPrestamos and
        ' PrepararGridMovimientos appear, each bound through its DataPropertyName.
        dgvPrestamos.RowHeadersVisible = False : dgvPrestamos.AutoGenerateColumns = False : dgvPrestamos.EnableHeadersVisualStyles = False
        PrepararGridPrestamos()

        Dim lblMovs As New Label() With {.Text = "Estado de cuenta del prestamo seleccionado", .Location = New Point(20, 440), .AutoSize = True, .Font = New Font(Me.Font, FontStyle.Bold)}
        dgvMovimientos.Location = New Point(20, 465) : dgvMovimientos.Size = New Size(1160, 235)
        dgvMovimientos.AllowUserToAddRows = False : dgvMovimientos.AllowUserToDeleteRows = False
        dgvMovimientos.ReadOnly = True : dgvMovimientos.MultiSelect = False : dgvMovimientos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvMovimientos.RowHeadersVisible = False : dgvMovimientos.AutoGenerateColumns = False : dgvMovimientos.EnableHeadersVisualStyles = False
        PrepararGridMovimientos()

        ' The captions are local labels, and the Controls collection is their only reference.
        Me.Controls.AddRange(New Control() {lblSuc, cboSucursal, lblEmp, cboEmpleado, lblEstado, cboEstado, lblInicio, dtpInicio, lblFin, dtpFin, btnConsultar, btnImprimir, lblResumen, dgvPrestamos, lblMovs, dgvMovimientos})
    End Sub

    Private Sub PrepararGridPrestamos()
        dgvPrestamos.Columns.Clear()
        ' Each column name must match a column alias in the CargarReporte query.
        ' CargarMovimientosSeleccionados reads the "id" cell by name and ResaltarPrestamos reads
        ' the "estado" cell by name.
        AgregarColumna(dgvPrestamos, "numero_empleado", "Numero", 75)
        AgregarColumna(dgvPrestamos, "id", "ID", 55)
        AgregarColumna(dgvPrestamos, "fecha_prestamo", "Fecha", 95, "dd/MM/yyyy")
        AgregarColumna(dgvPrestamos, "sucursal", "Sucursal", 140)
        AgregarColumna(dgvPrestamos, "empleado", "Empleado", 260)
        AgregarColumna(dgvPrestamos, "monto_total", "Prestamo", 95, "C2")
        AgregarColumna(dgvPrestamos, "monto_descuento", "Desc. periodo", 95, "C2")
        AgregarColumna(dgvPrestamos, "pagado", "Pagado", 95, "C2")
        AgregarColumna(dgvPrestamos, "saldo_pendiente", "Saldo", 95, "C2")
        AgregarColumna(dgvPrestamos, "estado", "Estado", 90)
        AgregarColumna(dgvPrestamos, "observaciones", "Observaciones", 180)
    End Sub

    Private Sub PrepararGridMovimientos()
        dgvMovimientos.Columns.Clear()
        AgregarColumna(dgvMovimientos, "fecha_movimiento", "Fecha", 95, "dd/MM/yyyy")
        AgregarColumna(dgvMovimientos, "tipo", "Tipo", 100)
        AgregarColumna(dgvMovimientos, "importe", "Importe", 100, "C2")
        AgregarColumna(dgvMovimientos, "saldo_despues", "Saldo despues", 115, "C2")
        AgregarColumna(dgvMovimientos, "referencia", "Referencia", 150)
        AgregarColumna(dgvMovimientos, "observaciones", "Observaciones", 420)
    End Sub

    ''' <summary>
    ''' Uses the same string for Name and DataPropertyName, so the column binds to the query column
    ''' of that name and its cells can be indexed by that string. "C2" shows currency in the current
    ''' culture and right-aligns the cells. Any other non-empty format, such as a date pattern, only
    ''' sets the format. An empty format leaves the default style.
    ''' </summary>
    Private Sub AgregarColumna(grid As DataGridView, nombre As String, titulo As String, ancho As Integer, Optional formato As String = "")
        Dim col As New DataGridViewTextBoxColumn()
        col.Name = nombre
        col.DataPropertyName = nombre
        col.HeaderText = titulo
        col.Width = ancho
        If formato <> "" Then
            col.DefaultCellStyle.Format = formato
            If formato = "C2" Then col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        grid.Columns.Add(col)
    End Sub

    Private Sub CargarEstados()
        cboEstado.Items.Clear()
        cboEstado.Items.AddRange(New Object() {"TODOS", "ACTIVO", "LIQUIDADO", "CANCELADO"})
        cboEstado.SelectedIndex = 0
    End Sub

    Private Sub CargarSucursales()
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' The synthetic row with id 0 stands for all branches. ORDER BY id lists it ahead
                ' of every branch with a positive id, and CargarEmpleados and CargarReporte treat
                ' 0 as "no branch filter".
                Dim sql As String = "SELECT 0 AS id, 'Todas' AS nombre UNION ALL SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 " & Sesion.FiltroSucursalSql("id") & " ORDER BY id"
                Using da As New MySqlDataAdapter(sql, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    cboSucursal.DataSource = dt
                    cboSucursal.DisplayMember = "nombre"
                    cboSucursal.ValueMember = "id"
                    ' Selects the synthetic 'Todas' row by its id of 0.
                    cboSucursal.SelectedValue = 0
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar sucursales: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub CargarEmpleados()
        ' SelectedValue can be a DataRowView while DataSource has been assigned but ValueMember is
        ' not yet set, and CInt would throw on it, so the method returns in that state.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Dim sql As String =
                    "SELECT 0 AS id, 'Todos' AS empleado, '' AS orden_nombre " &
                    "UNION ALL " &
                    "SELECT e.id, CONCAT(IFNULL(e.numero_empleado,''), ' - ', TRIM(CONCAT(IFNULL(e.nombre,''), ' ', IFNULL(e.apellido,'')))) AS empleado, " &
                    "TRIM(CONCAT(IFNULL(e.nombre,''), ' ', IFNULL(e.apellido,''))) AS orden_nombre " &
                    "FROM empleadosreal e WHERE IFNULL(e.activo,1)=1 " & Sesion.FiltroSucursalSql("e.id_sucursal")

                If CInt(cboSucursal.SelectedValue) > 0 Then sql &= " AND e.id_sucursal=@idSucursal "
                sql &= " ORDER BY orden_nombre"

                Using cmd As New MySqlCommand(sql, cn)
                    If CInt(cboSucursal.SelectedValue) > 0 Then cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = CInt(cboSucursal.SelectedValue)
                    Dim dt As New DataTable()
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using

                    cboEmpleado.DataSource = dt
                    cboEmpleado.DisplayMember = "empleado"
                    cboEmpleado.ValueMember = "id"
                    cboEmpleado.SelectedValue = 0
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar empleados: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub CargarReporte()
        ' Returns while loading, and also when a combo has no value, as after a failed list load.
        If cargando OrElse cboSucursal.SelectedValue Is Nothing OrElse cboEmpleado.SelectedValue Is Nothing Then Return

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' `pagado` is derived as total minus balance, so a loan of 5000 with a balance of
                ' 1800 shows 3200 paid. The INNER JOIN drops loans without a matching employee
                ' row. The LEFT JOIN keeps loans whose branch is missing and shows an empty branch
                ' for them. BETWEEN includes both end dates.
                Dim sql As String = "SELECT p.id, p.fecha_prestamo, IFNULL(s.nombre,'') AS sucursal, " &
                                    "TRIM(CONCAT(IFNULL(e.nombre,''), ' ', IFNULL(e.apellido,''))) AS empleado, " &
                                    "IFNULL(e.numero_empleado,'') AS numero_empleado, p.monto_total, p.monto_descuento, " &
                                    "(p.monto_total - p.saldo_pendiente) AS pagado, p.saldo_pendiente, p.estado, IFNULL(p.observaciones,'') AS observaciones " &
                                    "FROM prestamos_empleados p " &
                                    "INNER JOIN empleadosreal e ON e.id = p.id_empleado_real " &
                                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                                    "WHERE p.fecha_prestamo BETWEEN @inicio AND @fin " & Sesion.FiltroSucursalSql("e.id_sucursal")

                If CInt(cboSucursal.SelectedValue) > 0 Then sql &= " AND e.id_sucursal=@idSucursal "
                If CInt(cboEmpleado.SelectedValue) > 0 Then sql &= " AND e.id=@idEmpleado "
                If cboEstado.Text <> "TODOS" Then sql &= " AND p.estado=@estado "
                sql &= " ORDER BY p.fecha_prestamo DESC, s.nombre, empleado"

                Using cmd As New MySqlCommand(sql, cn)
                    ' `.Date` drops the picker's time portion, so only the calendar day is
                    ' compared.
                    cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                    If CInt(cboSucursal.SelectedValue) > 0 Then cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = CInt(cboSucursal.SelectedValue)
                    If CInt(cboEmpleado.SelectedValue) > 0 Then cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = CInt(cboEmpleado.SelectedValue)
                    If cboEstado.Text <> "TODOS" Then cmd.Parameters.Add("@estado", MySqlDbType.VarString).Value = cboEstado.Text

                    Dim dt As New DataTable()
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    dgvPrestamos.DataSource = dt
                    ' The totals are summed on the client from the bound table, so they reflect
                    ' exactly the rows shown.
                    lblResumen.Text = "Prestamos: " & CStr(dt.Rows.Count) & "    Monto: " & Sumar(dt, "monto_total").ToString("C2") & "    Pagado: " & Sumar(dt, "pagado").ToString("C2") & "    Saldo: " & Sumar(dt, "saldo_pendiente").ToString("C2")
                End Using
            End Using

            ' Refreshes the movements for whatever row is current after rebinding. The rows that
            ' binding creates have no status colors, so the coloring is applied again.
            CargarMovimientosSeleccionados()
            ResaltarPrestamos()
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el reporte de prestamos: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CargarMovimientosSeleccionados()
        ' An empty report or no current row clears the movement grid instead of keeping the
        ' previous loan's rows.
        If dgvPrestamos.CurrentRow Is Nothing Then
            dgvMovimientos.DataSource = Nothing
            Return
        End If

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Same-day movements are ordered by id, so the running `saldo_despues` column
                ' reads in a stable order.
                Using cmd As New MySqlCommand("SELECT fecha_movimiento, tipo, importe, saldo_despues, IFNULL(referencia,'') AS referencia, IFNULL(observaciones,'') AS observaciones FROM prestamos_empleados_movimientos WHERE id_prestamo=@id ORDER BY fecha_movimiento, id", cn)
                    ' A null or non-integer id cell becomes 0, and the query then runs with id 0.
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = ValorEntero(dgvPrestamos.CurrentRow.Cells("id").Value)
                    Dim dt As New DataTable()
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    dgvMovimientos.DataSource = dt
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar movimientos: " & ex.Message, "Prestamos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub ResaltarPrestamos()
        For Each fila As DataGridViewRow In dgvPrestamos.Rows
            If fila.IsNewRow Then Continue For
            ' `If` replaces a Nothing cell with "". A DBNull becomes "" through ToString, and any
            ' status not listed below keeps the grid's default colors.
            Dim estado As String = If(fila.Cells("estado").Value, "").ToString()
            If estado = "ACTIVO" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 210)
            ElseIf estado = "LIQUIDADO" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
            ElseIf estado = "CANCELADO" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240)
                fila.DefaultCellStyle.ForeColor = Color.DimGray
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the column across every row through ValorDecimal, so nulls and unparseable values count
    ''' as 0. An empty table gives 0.
    ''' </summary>
    Private Function Sumar(dt As DataTable, columna As String) As Decimal
        Dim total As Decimal = 0D
        For Each r As DataRow In dt.Rows
            total += ValorDecimal(r(columna))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Parses with the current culture first, then with the invariant culture. NumberStyles.Any
    ''' also accepts currency symbols, thousands separators and parentheses. A value neither culture
    ''' can parse yields 0 instead of throwing.
    ''' </summary>
    Private Function ValorDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim d As Decimal
        If Decimal.TryParse(valor.ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, d) Then Return d
        If Decimal.TryParse(valor.ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return 0D
    End Function

    ''' <summary>
    ''' Accepts only integer text in the current culture, so "12.0" or an empty string yields 0.
    ''' </summary>
    Private Function ValorEntero(valor As Object) As Integer
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Dim resultado As Integer
        If Integer.TryParse(valor.ToString(), resultado) Then Return resultado
        Return 0
    End Function

    Private Sub btnConsultar_Click(sender As Object, e As EventArgs) Handles btnConsultar.Click
        CargarReporte()
    End Sub

    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        ' Changing the branch reloads only the employee list. The loan grid keeps its rows until
        ' Consultar is pressed.
        If Not cargando Then CargarEmpleados()
    End Sub

    Private Sub dgvPrestamos_SelectionChanged(sender As Object, e As EventArgs) Handles dgvPrestamos.SelectionChanged
        ' Skipped during Load. After that, any selection change, including those raised while
        ' CargarReporte rebinds the grid, reloads the movements of the current row.
        If Not cargando Then CargarMovimientosSeleccionados()
    End Sub

    ''' <summary>
    ''' Sorting by a column header rebuilds the grid rows without their status colors, so the
    ''' coloring is reapplied.
    ''' </summary>
    Private Sub dgvPrestamos_Sorted(sender As Object, e As EventArgs) Handles dgvPrestamos.Sorted
        ResaltarPrestamos()
    End Sub

    Private Sub btnImprimir_Click(sender As Object, e As EventArgs) Handles btnImprimir.Click
        ' Prints the loan grid with a subtitle built from the branch name and the two dates in
        ' dd/MM/yyyy form. The dates come from the pickers, which may differ from the last report
        ' run if they changed since Consultar was pressed.
        ReporteEncabezado.ImprimirDataGridView(dgvPrestamos, "Prestamos de empleados", True, cboSucursal.Text & "  |  " & dtpInicio.Value.ToString("dd/MM/yyyy") & " al " & dtpFin.Value.ToString("dd/MM/yyyy"))
    End Sub
End Class
