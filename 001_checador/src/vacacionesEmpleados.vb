' Windows form that records employee vacation periods for one branch at a time, lists them in a
' grid, and lets the user cancel a period, mark it taken or paid, or print a form for signing. On
' load it builds the controls, makes sure the vacaciones_empleados and bitacora tables exist,
' fills the branch list and then the grid. Changing the branch or the Ver filter reloads the grid.
' The selected row's id is kept in idSeleccionado, and ActualizarBotones enables the action
' buttons from that id and the row's cells. Each write shares one transaction with its bitacora
' row, and its UPDATE repeats the state checks in SQL.
Imports MySql.Data.MySqlClient

Public Class vacacionesEmpleados
    ''' <summary>
    ''' Id of the grid's current row, or 0 when no row is selected. Cancel, mark and print all do
    ''' nothing while it is 0, and LimpiarCaptura resets it.
    ''' </summary>
    Dim idSeleccionado As Integer = 0

    ''' <summary>
    ''' The order matters. The controls and campoEmpleado must exist before CargarSucursales binds
    ''' the branch combo, because that binding raises cboSucursal_SelectedIndexChanged, which calls
    ''' campoEmpleado.Limpiar. The tables are ensured before any query touches them.
    ''' </summary>
    Private Sub vacacionesEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        AsegurarTabla()
        AsegurarTablaBitacora()
        CargarSucursales()
        CargarVacaciones()
        LimpiarCaptura()
    End Sub

    ''' <summary>
    ''' Lays out every control by absolute pixel position on a fixed 1280x720 client area. The
    ''' grid's columns are defined here, before any data is bound.
    ''' </summary>
    Private Sub PrepararFormulario()
        Me.Text = "Vacaciones de empleados"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1280, 720)
        Me.MinimumSize = New Size(1180, 680)

        lblSucursal.Text = "Sucursal"
        lblSucursal.Location = New Point(24, 28)
        lblSucursal.AutoSize = True
        cboSucursal.Location = New Point(110, 25)
        cboSucursal.Size = New Size(270, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        ' The quick-add button is placed against the combo's right edge and given the combo's
        ' height. Moving or resizing cboSucursal must therefore happen before these two lines.
        btnNuevaSucursal = CrearBotonAltaRapida("Agregar nueva sucursal")
        btnNuevaSucursal.Location = New Point(cboSucursal.Right + 4, cboSucursal.Top)
        btnNuevaSucursal.Size = New Size(26, cboSucursal.Height)
        ' Receives a factory for a crudSucursales form and CargarSucursales as the routine that
        ' refreshes the branch list.
        VincularAltaRapida(btnNuevaSucursal, cboSucursal, Function() New crudSucursales(), AddressOf CargarSucursales)

        lblEmpleado.Text = "Empleado"
        lblEmpleado.Location = New Point(430, 28)
        lblEmpleado.AutoSize = True
        txtEmpleado.Location = New Point(505, 25)
        txtEmpleado.Size = New Size(400, 22)
        ' The employee search box is handed IdSucursalSeleccionada as a delegate, plus a callback
        ' that takes a branch id together with cboSucursal. Its Id property is what
        ' GuardarVacaciones inserts.
        campoEmpleado = New CampoEmpleado(Me, txtEmpleado,
            AddressOf IdSucursalSeleccionada, Nothing,
            Sub(idSuc) SeguirAlEmpleado(cboSucursal, idSuc))

        lblInicio.Text = "Inicio"
        lblInicio.Location = New Point(24, 70)
        lblInicio.AutoSize = True
        dtpInicio.Location = New Point(110, 67)
        dtpInicio.Size = New Size(130, 22)
        dtpInicio.Format = DateTimePickerFormat.Short

        lblFin.Text = "Fin"
        lblFin.Location = New Point(270, 70)
        lblFin.AutoSize = True
        dtpFin.Location = New Point(350, 67)
        dtpFin.Size = New Size(130, 22)
        dtpFin.Format = DateTimePickerFormat.Short

        lblTipo.Text = "Tipo"
        lblTipo.Location = New Point(505, 70)
        lblTipo.AutoSize = True
        cboTipo.Location = New Point(550, 67)
        cboTipo.Size = New Size(150, 22)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' The item order matters: LimpiarCaptura selects index 0, so a fresh capture defaults to
        ' Gozadas. GuardarVacaciones stores PAGADAS only when the text is exactly Pagadas,
        ' ignoring case.
        cboTipo.Items.AddRange(New Object() {"Gozadas", "Pagadas"})

        lblMonto.Text = "Monto"
        lblMonto.Location = New Point(725, 70)
        lblMonto.AutoSize = True
        numMonto.Location = New Point(780, 67)
        numMonto.Size = New Size(155, 22)
        ' Two decimals with a ceiling of 9,999,999, so the amount sent to the DECIMAL parameter
        ' can never exceed 9,999,999.00.
        numMonto.DecimalPlaces = 2
        numMonto.Maximum = 9999999
        numMonto.ThousandsSeparator = True

        lblObservaciones.Text = "Observaciones"
        lblObservaciones.Location = New Point(24, 112)
        lblObservaciones.AutoSize = True
        txtObservaciones.Location = New Point(110, 109)
        txtObservaciones.Size = New Size(825, 22)
        ' Caps observations at 255 characters at the UI, before the value reaches the INSERT.
        txtObservaciones.MaxLength = 255

        lblFiltro.Text = "Ver"
        lblFiltro.Location = New Point(24, 154)
        lblFiltro.AutoSize = True
        cboFiltro.Location = New Point(110, 151)
        cboFiltro.Size = New Size(160, 22)
        cboFiltro.DropDownStyle = ComboBoxStyle.DropDownList
        cboFiltro.Items.AddRange(New Object() {"ACTIVAS", "CANCELADAS", "TODAS"})
        ' Setting the index here raises cboFiltro_SelectedIndexChanged. CargarVacaciones then
        ' returns at once, because the branch combo has no value yet.
        cboFiltro.SelectedIndex = 0

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(1085, 24)
        btnNuevo.Size = New Size(150, 30)
        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(1085, 64)
        btnGuardar.Size = New Size(150, 30)
        btnMarcarTomada.Text = "Marcar tomada"
        btnMarcarTomada.Location = New Point(1085, 104)
        btnMarcarTomada.Size = New Size(150, 30)
        btnMarcarPagada.Text = "Marcar pagada"
        btnMarcarPagada.Location = New Point(1085, 144)
        btnMarcarPagada.Size = New Size(150, 30)
        btnCancelar.Text = "Cancelar"
        btnCancelar.Location = New Point(1085, 184)
        btnCancelar.Size = New Size(150, 30)
        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Point(1085, 224)
        btnRefrescar.Size = New Size(150, 30)
        btnFormato.Text = "Formato para firma..."
        btnFormato.Location = New Point(1085, 264)
        btnFormato.Size = New Size(150, 30)

        dgvVacaciones.Location = New Point(24, 310)
        dgvVacaciones.Size = New Size(1210, 350)
        dgvVacaciones.AllowUserToAddRows = False
        dgvVacaciones.AllowUserToDeleteRows = False
        dgvVacaciones.ReadOnly = True
        dgvVacaciones.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvVacaciones.MultiSelect = False
        dgvVacaciones.RowHeadersVisible = False
        ' Only the columns added in PrepararGrid are shown. The query may return extra fields
        ' without them appearing.
        dgvVacaciones.AutoGenerateColumns = False
        PrepararGrid()

        Me.Controls.AddRange(New Control() {
            lblSucursal, cboSucursal, btnNuevaSucursal,
            lblEmpleado, txtEmpleado,
            lblInicio, dtpInicio, lblFin, dtpFin, lblTipo, cboTipo, lblMonto, numMonto,
            lblObservaciones, txtObservaciones,
            lblFiltro, cboFiltro,
            btnNuevo, btnGuardar, btnMarcarTomada, btnMarcarPagada, btnCancelar, btnRefrescar, btnFormato,
            dgvVacaciones
        })
    End Sub

    ''' <summary>
    ''' Each column name equals a SQL alias in CargarVacaciones and is used as the DataPropertyName.
    ''' ValorCelda and the SelectionChanged handler read cells by these same names, so renaming
    ''' either a column or an alias breaks binding and button logic.
    ''' </summary>
    Private Sub PrepararGrid()
        dgvVacaciones.Columns.Clear()
        AgregarColumna("id", "ID", 55)
        AgregarColumna("sucursal", "Sucursal", 150)
        AgregarColumna("empleado", "Empleado", 260)
        AgregarColumna("numero_empleado", "Numero", 80)
        AgregarColumna("fecha_inicio", "Inicio", 90)
        AgregarColumna("fecha_fin", "Fin", 90)
        AgregarColumna("dias", "Dias", 60)
        AgregarColumna("tipo", "Tipo", 95)
        AgregarColumna("monto", "Monto", 90)
        AgregarColumna("estado", "Estado", 100)
        AgregarColumna("tomada_texto", "Tomada", 75)
        AgregarColumna("pagada_texto", "Pagada", 75)
        AgregarColumna("motivo_cancelacion", "Motivo cancelacion", 210)
        AgregarColumna("observaciones", "Observaciones", 230)
        ' C2 formats with the current culture's currency symbol and two decimals. For example,
        ' 1500 shows as the local currency form of 1,500.00.
        dgvVacaciones.Columns("monto").DefaultCellStyle.Format = "C2"
        dgvVacaciones.Columns("monto").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    End Sub

    ''' <summary>
    ''' Name and DataPropertyName are set to the same string, so the column binds to the DataTable
    ''' field of that name.
    ''' </summary>
    Private Sub AgregarColumna(nombre As String, titulo As String, ancho As Integer)
        Dim col As New DataGridViewTextBoxColumn()
        col.Name = nombre
        col.DataPropertyName = nombre
        col.HeaderText = titulo
        col.Width = ancho
        dgvVacaciones.Columns.Add(col)
    End Sub

    ''' <summary>
    ''' Each call opens its own connection and passes only the table name; the shared routine
    ''' receives the open connection.
    ''' </summary>
    Private Sub AsegurarTabla()
        Using cn As MySqlConnection = ObtenerConexion()
            cn.Open()
            modEstructuraTablas.AsegurarTabla(cn, "vacaciones_empleados")
        End Using
    End Sub

    Private Sub AsegurarTablaBitacora()
        Using cn As MySqlConnection = ObtenerConexion()
            cn.Open()
            modEstructuraTablas.AsegurarTabla(cn, "bitacora")
        End Using
    End Sub

    ''' <summary>
    ''' Loads only branches whose activo is 1 or NULL, narrowed by the session's branch filter on
    ''' the id column, and sorted by name.
    ''' </summary>
    Private Sub CargarSucursales()
        Using cn As MySqlConnection = ObtenerConexion()
            cn.Open()
            Dim sql As String = "SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 " & Sesion.FiltroSucursalSql("id") & " ORDER BY nombre"
            Using da As New MySqlDataAdapter(sql, cn)
                Dim dt As New DataTable()
                da.Fill(dt)
                ' Assigning DataSource raises SelectedIndexChanged while ValueMember is not yet
                ' set. At that moment SelectedValue is a DataRowView, which the guards in
                ' CargarVacaciones and IdSucursalSeleccionada ignore.
                cboSucursal.DataSource = dt
                cboSucursal.DisplayMember = "nombre"
                cboSucursal.ValueMember = "id"
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing is selected or when the combo is still mid-binding and yields a
    ''' DataRowView. A positive value is always a branch id.
    ''' </summary>
    Private Function IdSucursalSeleccionada() As Integer
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return 0
        Return CInt(cboSucursal.SelectedValue)
    End Function

    ''' <summary>
    ''' Created in PrepararFormulario, so it is non-null before any event that calls Limpiar or
    ''' reads Id.
    ''' </summary>
    Private campoEmpleado As CampoEmpleado

    ''' <summary>
    ''' Rebinds the grid with the selected branch's rows under the Ver filter, then refreshes the
    ''' buttons. Errors are shown in a message box and leave the previous grid contents in place.
    ''' </summary>
    Private Sub CargarVacaciones()
        Try
            ' Skips the load while the branch combo is unbound or mid-binding. Without this guard,
            ' CInt below would fail on a DataRowView.
            If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                Dim filtroEstado As String = ""
                ' ACTIVAS or an empty filter shows only ACTIVO rows, and CANCELADAS shows only
                ' CANCELADO rows. TODAS leaves filtroEstado empty, so both states appear.
                If cboFiltro.Text = "ACTIVAS" OrElse String.IsNullOrWhiteSpace(cboFiltro.Text) Then filtroEstado = " AND v.estado='ACTIVO'"
                If cboFiltro.Text = "CANCELADAS" Then filtroEstado = " AND v.estado='CANCELADO'"

                ' The aliases must match the grid column names. Sorting by estado lists ACTIVO
                ' before CANCELADO, then newest start date first. The INNER JOIN drops any
                ' vacation row whose employee is missing from empleadosreal.
                Dim sql As String = "SELECT v.id, s.nombre AS sucursal, TRIM(CONCAT(IFNULL(e.nombre,''),' ',IFNULL(e.apellido,''))) AS empleado, e.numero_empleado, v.fecha_inicio, v.fecha_fin, v.dias, CASE WHEN v.tipo='PAGADAS' THEN 'Pagadas' ELSE 'Gozadas' END AS tipo, v.monto, v.estado, CASE WHEN IFNULL(v.tomada,0)=1 THEN 'Si' ELSE 'No' END AS tomada_texto, CASE WHEN IFNULL(v.pagada,0)=1 THEN 'Si' ELSE 'No' END AS pagada_texto, IFNULL(v.motivo_cancelacion,'') AS motivo_cancelacion, IFNULL(v.observaciones,'') AS observaciones FROM vacaciones_empleados v INNER JOIN empleadosreal e ON e.id=v.id_empleado_real LEFT JOIN sucursales s ON s.id=v.id_sucursal WHERE v.id_sucursal=@sucursal " & filtroEstado & " ORDER BY v.estado, v.fecha_inicio DESC, empleado"
                Using da As New MySqlDataAdapter(sql, cn)
                    da.SelectCommand.Parameters.Add("@sucursal", MySqlDbType.Int32).Value = CInt(cboSucursal.SelectedValue)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' Rebinding the grid raises SelectionChanged, which recomputes idSeleccionado
                    ' from the new first row.
                    dgvVacaciones.DataSource = dt
                End Using
            End Using
            ActualizarBotones()
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar vacaciones: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the capture fields and idSeleccionado. The employee box and the grid's highlighted
    ''' row are left as they are, and the action buttons stay disabled until the selection changes
    ''' again.
    ''' </summary>
    Private Sub LimpiarCaptura()
        idSeleccionado = 0
        dtpInicio.Value = Date.Today
        dtpFin.Value = Date.Today
        If cboTipo.Items.Count > 0 Then cboTipo.SelectedIndex = 0
        numMonto.Value = 0D
        txtObservaciones.Clear()
        ActualizarBotones()
    End Sub

    ''' <summary>
    ''' Always inserts a new ACTIVO row, even when a grid row is selected. The employee must be
    ''' chosen and the start date must not come after the end date.
    ''' </summary>
    Private Sub GuardarVacaciones()
        If campoEmpleado.Id <= 0 Then
            MessageBox.Show("Selecciona un empleado.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If dtpInicio.Value.Date > dtpFin.Value.Date Then
            MessageBox.Show("La fecha inicial no puede ser mayor a la fecha final.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim tipo As String = If(cboTipo.Text.Equals("Pagadas", StringComparison.OrdinalIgnoreCase), "PAGADAS", "GOZADAS")
        ' The day count is inclusive of both ends. From the 10th to the 14th, TotalDays is 4, so
        ' dias is 5; equal dates give 1.
        Dim dias As Integer = CInt((dtpFin.Value.Date - dtpInicio.Value.Date).TotalDays) + 1

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' The insert, the LAST_INSERT_ID read and the log entry share this transaction. If
                ' any step throws, Commit is never reached and the error message is shown.
                Using tx As MySqlTransaction = cn.BeginTransaction()
                    Dim sql As String = "INSERT INTO vacaciones_empleados(id_empleado_real, id_sucursal, fecha_inicio, fecha_fin, dias, tipo, monto, estado, observaciones, usuario_id, usuario) VALUES(@empleado, @sucursal, @inicio, @fin, @dias, @tipo, @monto, 'ACTIVO', @observaciones, @usuario_id, @usuario)"
                    Using cm As New MySqlCommand(sql, cn, tx)
                        cm.Parameters.Add("@empleado", MySqlDbType.Int32).Value = campoEmpleado.Id
                        cm.Parameters.Add("@sucursal", MySqlDbType.Int32).Value = CInt(cboSucursal.SelectedValue)
                        cm.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                        cm.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                        cm.Parameters.Add("@dias", MySqlDbType.Int32).Value = dias
                        cm.Parameters.Add("@tipo", MySqlDbType.VarString).Value = tipo
                        cm.Parameters.Add("@monto", MySqlDbType.Decimal).Value = numMonto.Value
                        ' Blank observations are stored as NULL, not as an empty string; other
                        ' text is trimmed first.
                        cm.Parameters.Add("@observaciones", MySqlDbType.VarString).Value = If(String.IsNullOrWhiteSpace(txtObservaciones.Text), DBNull.Value, CType(txtObservaciones.Text.Trim(), Object))
                        ' A session user id of 0 or less is written as NULL, while the user name
                        ' falls back to an empty string.
                        cm.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
                        cm.Parameters.Add("@usuario", MySqlDbType.VarString).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                        cm.ExecuteNonQuery()
                    End Using
                    Dim nuevoId As Integer
                    ' LAST_INSERT_ID is per connection, so it must run on this same connection,
                    ' right after the INSERT, to return the new row's id.
                    nuevoId = CInt(New MySqlCommand("SELECT LAST_INSERT_ID()", cn, tx).ExecuteScalar())
                    ' The log text uses the employee box's displayed text and the dates in
                    ' dd/MM/yyyy form. For example, "periodo: 10/03/2025 - 14/03/2025, tipo:
                    ' GOZADAS".
                    RegistrarBitacora(cn, tx, "REGISTRAR_VACACIONES", nuevoId, "Registro de vacaciones. Empleado: " & txtEmpleado.Text & ", periodo: " & dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy") & ", tipo: " & tipo)
                    tx.Commit()
                End Using
            End Using
            ' The grid reloads before LimpiarCaptura so that the new row is listed. LimpiarCaptura
            ' then zeroes idSeleccionado.
            CargarVacaciones()
            LimpiarCaptura()
            MessageBox.Show("Vacaciones registradas.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudieron guardar las vacaciones: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' A reason is mandatory: a blank or cancelled InputBox returns an empty string, and the method
    ''' stops there.
    ''' </summary>
    Private Sub CancelarVacaciones()
        If idSeleccionado <= 0 Then Return
        Dim motivo As String = InputBox("Motivo de cancelacion:", "Cancelar vacaciones")
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Captura el motivo para cancelar.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                Using tx As MySqlTransaction = cn.BeginTransaction()
                    ' The WHERE clause repeats the button rule in SQL: only ACTIVO rows with
                    ' tomada and pagada both unset (NULL counts as 0). A row changed by another
                    ' user since loading therefore matches nothing.
                    Using cmu As New MySqlCommand("UPDATE vacaciones_empleados SET estado='CANCELADO', motivo_cancelacion=@motivo, updated_at=NOW() WHERE id=@id AND estado='ACTIVO' AND IFNULL(tomada,0)=0 AND IFNULL(pagada,0)=0", cn, tx)
                        cmu.Parameters.Add("@id", MySqlDbType.Int32).Value = idSeleccionado
                        cmu.Parameters.Add("@motivo", MySqlDbType.VarString).Value = motivo.Trim()
                        ' No matched row means the state check failed. The transaction is rolled
                        ' back and no log entry is written.
                        If cmu.ExecuteNonQuery() = 0 Then
                            MessageBox.Show("Solo se pueden cancelar vacaciones activas que no hayan sido tomadas ni pagadas.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            tx.Rollback()
                            Return
                        End If
                    End Using
                    ' The logged reason is the untrimmed input, while the stored
                    ' motivo_cancelacion is trimmed.
                    RegistrarBitacora(cn, tx, "CANCELAR_VACACIONES", idSeleccionado, "Cancelacion de vacaciones. Motivo: " & motivo)
                    tx.Commit()
                End Using
            End Using
            CargarVacaciones()
            MessageBox.Show("Vacaciones canceladas.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudieron cancelar las vacaciones: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes through the caller's connection and transaction, so the log row is committed or
    ''' discarded together with the change it describes. The tabla column is always
    ''' vacaciones_empleados.
    ''' </summary>
    Private Sub RegistrarBitacora(cn As MySqlConnection, tx As MySqlTransaction, accion As String, registroId As Integer, descripcion As String)
        Using cmb As New MySqlCommand("INSERT INTO bitacora(usuario_id, usuario, accion, tabla, registro_id, descripcion) VALUES(@usuario_id, @usuario, @accion, 'vacaciones_empleados', @registro_id, @descripcion)", cn, tx)
            cmb.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
            cmb.Parameters.Add("@usuario", MySqlDbType.VarString).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
            cmb.Parameters.Add("@accion", MySqlDbType.VarString).Value = accion
            cmb.Parameters.Add("@registro_id", MySqlDbType.Int32).Value = registroId
            cmb.Parameters.Add("@descripcion", MySqlDbType.Text).Value = descripcion
            cmb.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Derives the row state from the current row's display texts rather than from the database.
    ''' All flags stay False when there is no current row, which disables every action button.
    ''' </summary>
    Private Sub ActualizarBotones()
        Dim activo As Boolean = False
        Dim tomada As Boolean = False
        Dim pagada As Boolean = False
        Dim esPagadas As Boolean = False
        If dgvVacaciones.CurrentRow IsNot Nothing Then
            activo = String.Equals(ValorCelda("estado"), "ACTIVO", StringComparison.OrdinalIgnoreCase)
            tomada = String.Equals(ValorCelda("tomada_texto"), "Si", StringComparison.OrdinalIgnoreCase)
            pagada = String.Equals(ValorCelda("pagada_texto"), "Si", StringComparison.OrdinalIgnoreCase)
            esPagadas = String.Equals(ValorCelda("tipo"), "Pagadas", StringComparison.OrdinalIgnoreCase)
        End If
        ' Taken may be marked on any active row not yet taken. Paid additionally requires the
        ' Pagadas type.
        btnMarcarTomada.Enabled = (idSeleccionado > 0 AndAlso activo AndAlso Not tomada)
        btnMarcarPagada.Enabled = (idSeleccionado > 0 AndAlso activo AndAlso esPagadas AndAlso Not pagada)
        ' Cancel needs the row to be neither taken nor paid, matching the UPDATE condition in
        ' CancelarVacaciones.
        btnCancelar.Enabled = (idSeleccionado > 0 AndAlso activo AndAlso Not tomada AndAlso Not pagada)
        btnFormato.Enabled = (idSeleccionado > 0 AndAlso activo)
    End Sub

    ''' <summary>
    ''' Returns an empty string for a missing row, an unknown column, Nothing or DBNull, so the
    ''' comparisons in ActualizarBotones never see null.
    ''' </summary>
    Private Function ValorCelda(nombreColumna As String) As String
        If dgvVacaciones.CurrentRow Is Nothing OrElse Not dgvVacaciones.Columns.Contains(nombreColumna) Then Return ""
        Dim v As Object = dgvVacaciones.CurrentRow.Cells(nombreColumna).Value
        Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
    End Function

    ''' <summary>
    ''' True marks the row as taken and False marks it as paid. Both paths run the same transaction
    ''' and differ only in column names and log action.
    ''' </summary>
    Private Sub MarcarVacacionAplicada(esTomada As Boolean)
        If idSeleccionado <= 0 Then Return
        Dim concepto As String = If(esTomada, "tomada", "pagada")
        ' The user must confirm because the change is one-way: a taken or paid row no longer meets
        ' the cancel condition.
        If MessageBox.Show("Se marcara esta vacacion como " & concepto & ". Despues no podra cancelarse. Deseas continuar?", "Vacaciones", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                Using tx As MySqlTransaction = cn.BeginTransaction()
                    Dim campoBandera As String = If(esTomada, "tomada", "pagada")
                    Dim campoFecha As String = If(esTomada, "tomada_at", "pagada_at")
                    ' The column names come from the two fixed literals chosen by esTomada, never
                    ' from input. The WHERE clause refuses rows that are no longer ACTIVO or whose
                    ' flag is already 1.
                    Dim sqlUp As String = "UPDATE vacaciones_empleados SET " & campoBandera & "=1, " & campoFecha & "=NOW(), updated_at=NOW() WHERE id=@id AND estado='ACTIVO' AND IFNULL(" & campoBandera & ",0)=0"
                    Using cmu As New MySqlCommand(sqlUp, cn, tx)
                        cmu.Parameters.Add("@id", MySqlDbType.Int32).Value = idSeleccionado
                        ' Zero rows means another change got there first. The method rolls back
                        ' and returns without reloading the grid.
                        If cmu.ExecuteNonQuery() = 0 Then
                            MessageBox.Show("El registro ya no se puede actualizar.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            tx.Rollback()
                            Return
                        End If
                    End Using
                    ' The action name carries the distinction between taken and paid; the
                    ' registro_id is the selected vacation row.
                    RegistrarBitacora(cn, tx, If(esTomada, "MARCAR_VACACIONES_TOMADAS", "MARCAR_VACACIONES_PAGADAS"), idSeleccionado, "Vacaciones marcadas como " & concepto & ".")
                    tx.Commit()
                End Using
            End Using
            CargarVacaciones()
            MessageBox.Show("Vacaciones marcadas como " & concepto & ".", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudieron actualizar las vacaciones: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        ' The chosen employee belongs to the previous branch, so it is cleared before the new
        ' branch's rows load.
        campoEmpleado.Limpiar()
        CargarVacaciones()
    End Sub

    Private Sub cboFiltro_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFiltro.SelectedIndexChanged
        CargarVacaciones()
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarCaptura()
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        GuardarVacaciones()
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        CancelarVacaciones()
    End Sub

    Private Sub btnMarcarTomada_Click(sender As Object, e As EventArgs) Handles btnMarcarTomada.Click
        MarcarVacacionAplicada(True)
    End Sub

    Private Sub btnMarcarPagada_Click(sender As Object, e As EventArgs) Handles btnMarcarPagada.Click
        MarcarVacacionAplicada(False)
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        CargarVacaciones()
    End Sub

    Private Sub btnFormato_Click(sender As Object, e As EventArgs) Handles btnFormato.Click
        ImprimirFormatoVacaciones()
    End Sub

    ' Constancia y autorizacion de vacaciones para firma.
    Private Sub ImprimirFormatoVacaciones()
        ' The document is built from a fresh database read of the selected id, not from the grid
        ' cells. Values edited elsewhere since the grid loaded are therefore printed as they now
        ' stand.
        If idSeleccionado <= 0 Then
            MessageBox.Show("Elige primero el registro de vacaciones que se va a firmar.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' 1) Datos del registro.
        Dim idEmpleado As Integer = 0
        Dim fechaInicio As Date = Date.Today
        Dim fechaFin As Date = Date.Today
        Dim dias As Decimal = 0D
        Dim tipoVac As String = ""
        Dim montoReg As Decimal = 0D
        Dim observac As String = ""
        Dim sucursalReg As String = ""

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT v.id_empleado_real, v.fecha_inicio, v.fecha_fin, v.dias, v.tipo, IFNULL(v.monto,0) AS monto, IFNULL(v.observaciones,'') AS observaciones, IFNULL(s.nombre,'') AS sucursal FROM vacaciones_empleados v LEFT JOIN sucursales s ON s.id = v.id_sucursal WHERE v.id = @id", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idSeleccionado
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        ' The row may have been deleted since the grid loaded. Returning here
                        ' still disposes the reader, command and connection through the Using
                        ' blocks.
                        If Not dr.Read() Then
                            MessageBox.Show("Ese registro ya no existe.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return
                        End If
                        idEmpleado = Convert.ToInt32(dr("id_empleado_real"))
                        fechaInicio = Convert.ToDateTime(dr("fecha_inicio"))
                        fechaFin = Convert.ToDateTime(dr("fecha_fin"))
                        dias = Convert.ToDecimal(dr("dias"))
                        tipoVac = Convert.ToString(dr("tipo"))
                        montoReg = Convert.ToDecimal(dr("monto"))
                        observac = Convert.ToString(dr("observaciones"))
                        sucursalReg = Convert.ToString(dr("sucursal"))
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el registro: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' 2) Datos del trabajador y derecho legal de vacaciones.
        Dim datos As DatosTrabajadorImpresion = DatosTrabajadorImpresion.Obtener(idEmpleado)
        ' Completed years of service are counted at the period's start date, not at today's date.
        Dim anioServ As Integer = datos.AniosCumplidosAl(fechaInicio)
        ' A return of 0 leaves the year and entitlement lines blank in the generals block below.
        Dim correspondientes As Integer = DiasQueCorresponden(anioServ)
        ' Returns an empty string when the employee has no open periods or the query fails, and
        ' the balance line is then omitted.
        Dim saldoTexto As String = SaldoDeVacaciones(idEmpleado)
        Dim esPagadas As Boolean = tipoVac.Equals("PAGADAS", StringComparison.OrdinalIgnoreCase)

        ' 3) Documento.
        Dim doc As New FormatoImpreso(If(esPagadas, "CONSTANCIA Y PAGO DE VACACIONES", "CONSTANCIA Y AUTORIZACIÓN DE VACACIONES"))
        doc.NombreDocumento = "Vacaciones - " & datos.Nombre
        doc.Folio = "Folio " & idSeleccionado.ToString()
        doc.Identificacion = "Trabajador: " & datos.Nombre & "    Periodo: " & fechaInicio.ToString("dd/MM/yyyy") & " al " & fechaFin.ToString("dd/MM/yyyy")

        ' The work-centre line prefers the branch joined from the vacation row and falls back to
        ' the worker's own branch only when that join gives an empty name.
        doc.AgregarGenerales(New List(Of Tuple(Of String, String))() From {
            Tuple.Create("Trabajador", datos.Nombre),
            Tuple.Create("No. de empleado", datos.Numero),
            Tuple.Create("Puesto", datos.Puesto),
            Tuple.Create("Centro de trabajo", If(sucursalReg <> "", sucursalReg, datos.Sucursal)),
            Tuple.Create("Fecha de ingreso", datos.IngresoTexto),
            Tuple.Create("Antigüedad al inicio del periodo", datos.AntiguedadAl(fechaInicio)),
            Tuple.Create("Año de servicio", If(anioServ > 0, anioServ.ToString() & "º", "")),
            Tuple.Create("Días que le corresponden por ley", If(correspondientes > 0, correspondientes.ToString() & " días", "")),
            Tuple.Create("RFC", datos.Rfc),
            Tuple.Create("NSS", datos.Nss)
        })

        doc.AgregarSeccion("Periodo autorizado", If(esPagadas, "Días de vacaciones PAGADOS conforme al registro:", "Días de vacaciones a DISFRUTAR:"))
        ' The return date is the day after the end. An end of 14/03 prints 15/03. Dias prints with
        ' up to two decimals, so 5 shows as 5 and 2.5 as 2.5.
        doc.AgregarGenerales(New List(Of Tuple(Of String, String))() From {
            Tuple.Create("Del", fechaInicio.ToString("dd/MM/yyyy")),
            Tuple.Create("Al", fechaFin.ToString("dd/MM/yyyy")),
            Tuple.Create("Días", dias.ToString("0.##")),
            Tuple.Create("Tipo", If(esPagadas, "Pagadas", "Gozadas")),
            Tuple.Create("Se reincorpora el", fechaFin.AddDays(1).ToString("dd/MM/yyyy")),
            Tuple.Create("Importe registrado", montoReg.ToString("C2"))
        })
        If saldoTexto <> "" Then doc.AgregarCampo("Saldo de días al día de hoy", saldoTexto)
        If observac <> "" Then doc.AgregarCampo("Observaciones", observac)

        ' The closing sentence differs by type: paid vacations mention the amount plus the
        ' premium, enjoyed ones only the premium.
        doc.AgregarParrafo("El trabajador manifiesta que se le hizo saber su antigüedad, los días de vacaciones que le corresponden y la fecha en que debe disfrutarlos, y está de acuerdo con el periodo señalado. " & If(esPagadas, "Recibe de conformidad el importe correspondiente a los días señalados y a la prima vacacional de ley.", "Recibe de conformidad la prima vacacional correspondiente a estos días."))

        doc.AgregarFirmas(New List(Of Tuple(Of String, String))() From {
            Tuple.Create("Trabajador (recibí de conformidad)", datos.Nombre),
            Tuple.Create("Autoriza", If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)),
            Tuple.Create("Jefe inmediato", ""),
            Tuple.Create("Recursos Humanos", "")
        })

        doc.AgregarNota("Fundamento: arts. 76, 78, 80 y 81 de la Ley Federal del Trabajo. El art. 81 obliga a entregar al trabajador una constancia anual con su antigüedad, los días de vacaciones que le corresponden y la fecha en que debe disfrutarlos; las vacaciones deben concederse dentro de los seis meses siguientes al cumplimiento del año de servicios.")
        doc.AgregarNota("Se imprime en original para el expediente del trabajador y copia para el interesado.")

        ' Only a preview is opened with this form as owner. Nothing is written to the database by
        ' printing.
        doc.VistaPrevia(Me)
    End Sub

    ' Días que corresponden al año de servicio indicado. Se usa el esquema de
    ' vacaciones de ley configurado; si no existe, la tabla de ley.
    Private Function DiasQueCorresponden(anioServicio As Integer) As Integer
        ' A year of service of zero or less yields 0, without opening a connection.
        If anioServicio <= 0 Then Return 0
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' The configured scheme wins when it exists and gives a positive count for that
                ' year. Otherwise, or on any database error, the code uses DiasDeLey.
                Dim idEsquema As Integer = modRhVacacionesLey.IdEsquemaLey(cn)
                If idEsquema > 0 Then
                    Dim dias As Integer = modRhVacacionesLey.DiasDeAnio(cn, idEsquema, anioServicio)
                    If dias > 0 Then Return dias
                End If
            End Using
        Catch
        End Try
        Return modRhVacacionesLey.DiasDeLey(anioServicio)
    End Function

    ' Saldo de días de vacaciones del trabajador hoy (derecho, gozados, pagados y pendientes).
    Private Function SaldoDeVacaciones(idEmpleado As Integer) As String
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' Aggregates only the employee's open periods (cerrado=0). IFNULL turns the empty
                ' SUM into 0, and COUNT tells whether any period exists at all.
                Using cmd As New MySqlCommand("SELECT IFNULL(SUM(dias_derecho),0), IFNULL(SUM(dias_gozados),0), IFNULL(SUM(dias_pagados),0), IFNULL(SUM(dias_saldo),0), COUNT(*) FROM rh_vacacion_periodos WHERE id_empleado_real=@e AND cerrado=0", cn)
                    cmd.Parameters.Add("@e", MySqlDbType.Int32).Value = idEmpleado
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        ' Fields are read by position: 0 entitlement, 1 enjoyed, 2 paid, 3
                        ' pending, 4 period count. The query's column order must stay in step with
                        ' these indexes.
                        If Not dr.Read() OrElse Convert.ToInt32(dr(4)) = 0 Then Return ""
                        ' Each total is formatted with up to two decimals. For example, 12, 4, 0
                        ' and 8 become "Derecho 12 · Gozados 4 · Pagados 0 · Pendientes 8".
                        Return "Derecho " & Convert.ToDecimal(dr(0)).ToString("0.##") & "  ·  Gozados " & Convert.ToDecimal(dr(1)).ToString("0.##") & "  ·  Pagados " & Convert.ToDecimal(dr(2)).ToString("0.##") & "  ·  Pendientes " & Convert.ToDecimal(dr(3)).ToString("0.##")
                    End Using
                End Using
            End Using
        Catch
            ' Any failure yields an empty string, which makes the caller skip the balance line
            ' instead of stopping the print.
            Return ""
        End Try
    End Function

    Private Sub dgvVacaciones_SelectionChanged(sender As Object, e As EventArgs) Handles dgvVacaciones.SelectionChanged
        ' Fires on user clicks and on every rebind. A missing current row or empty id cell sets
        ' idSeleccionado to 0, and the buttons are recomputed either way.
        If dgvVacaciones.CurrentRow Is Nothing OrElse dgvVacaciones.CurrentRow.Cells("id").Value Is Nothing Then
            idSeleccionado = 0
        Else
            idSeleccionado = CInt(dgvVacaciones.CurrentRow.Cells("id").Value)
        End If
        ActualizarBotones()
    End Sub
End Class
