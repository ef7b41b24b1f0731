''' <summary>
''' Windows form that records salary advances for employees, lists them, and changes their state,
''' all stored in MySQL. On load it lays out the controls and ensures the tables exist. It then
''' fills the branch combo, loads the grid and clears the capture fields. The branch combo, the
''' status filter and the employee field all feed CargarAdelantos, which rebinds the main grid.
''' Picking a row sets idSeleccionado, enables the matching buttons and loads that advance's
''' movements. Each write (save, cancel, reopen, undo a deferral) runs in a transaction that changes
''' the advance and appends a movement row, then reloads the grid and clears the capture.
''' </summary>
Public Class adelantosEmpleados

    ''' <summary>
    ''' Id of the advance in the current grid row; 0 means nothing is selected. Every action on an
    ''' existing advance exits early when it is 0 or less, and LimpiarCaptura sets it back to 0.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Employee picker bound to txtEmpleado. When its Id is above 0, the grid is narrowed to that
    ''' employee, and Validar refuses to save without it.
    ''' </summary>
    Private campoEmp As CampoEmpleado

    ''' <summary>
    ''' The order matters. PrepararFormulario must run first because it creates campoEmp, which
    ''' LimpiarCaptura calls. The tables are ensured before the first query reads them.
    ''' </summary>
    Private Sub adelantosEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        AsegurarTabla()
        CargarSucursales()
        CargarAdelantos()
        LimpiarCaptura()
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code with absolute coordinates. AutoScrollMinSize equals the
    ''' client size, so a window shrunk toward the 800x600 minimum scrolls instead of clipping
    ''' controls.
    ''' </summary>
    Private Sub PrepararFormulario()
        Me.Text = "Adelantos de empleados"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1060, 740)
        Me.MinimumSize = New Size(800, 600)
        Me.AutoScroll = True
        Me.AutoScrollMinSize = New Size(1060, 740)

        lblSucursal.Text = "Sucursal"
        lblSucursal.AutoSize = True
        lblSucursal.Location = New Point(24, 17)
        cboSucursal.Location = New Point(90, 14)
        cboSucursal.Size = New Size(230, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        ' Quick-add button placed just right of the branch combo and as tall as it.
        ' CargarSucursales is passed as the routine that refills the combo, and a new
        ' crudSucursales form is created on demand.
        btnNuevaSucursal = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar nueva sucursal")
        btnNuevaSucursal.Location = New Point(cboSucursal.Right + 4, cboSucursal.Top)
        btnNuevaSucursal.Size = New Size(26, cboSucursal.Height)
        modAltaRapidaCombo.VincularAltaRapida(btnNuevaSucursal, cboSucursal, Function() New crudSucursales(), AddressOf CargarSucursales)

        lblEmpleado.Text = "Empleado"
        lblEmpleado.AutoSize = True
        lblEmpleado.Location = New Point(370, 17)
        txtEmpleado.Location = New Point(440, 14)
        txtEmpleado.Size = New Size(350, 22)
        ' The picker receives the current branch id, CargarAdelantos, and a routine that moves the
        ' branch combo to a given branch id through modComboSucursal.SeguirAlEmpleado.
        campoEmp = New CampoEmpleado(Me, txtEmpleado, AddressOf IdSucursalSeleccionada, AddressOf CargarAdelantos,
                                     Sub(idSuc As Integer)
                                         modComboSucursal.SeguirAlEmpleado(cboSucursal, idSuc)
                                     End Sub)

        lblFecha.Text = "Fecha"
        lblFecha.AutoSize = True
        lblFecha.Location = New Point(24, 57)
        dtpFecha.Location = New Point(90, 54)
        dtpFecha.Size = New Size(130, 22)
        dtpFecha.Format = DateTimePickerFormat.Short

        lblCantidad.Text = "Cantidad"
        lblCantidad.AutoSize = True
        lblCantidad.Location = New Point(240, 57)
        numCantidad.Location = New Point(315, 54)
        numCantidad.Size = New Size(130, 22)
        ' Two decimals, up to 9,999,999. The control allows 0, but Validar rejects any amount that
        ' is not above zero.
        numCantidad.DecimalPlaces = 2
        numCantidad.Maximum = 9999999D
        numCantidad.ThousandsSeparator = True

        lblObservaciones.Text = "Observaciones"
        lblObservaciones.AutoSize = True
        lblObservaciones.Location = New Point(465, 57)
        txtObservaciones.Location = New Point(560, 54)
        txtObservaciones.Size = New Size(258, 22)

        lblFiltro.Text = "Ver"
        lblFiltro.AutoSize = True
        lblFiltro.Location = New Point(24, 97)
        cboFiltro.Location = New Point(60, 94)
        cboFiltro.Size = New Size(150, 22)
        cboFiltro.DropDownStyle = ComboBoxStyle.DropDownList
        cboFiltro.Items.AddRange(New Object() {"PENDIENTES", "APLICADOS", "CANCELADOS", "TODOS"})

        ' All action buttons share top 91 and height 28, which lines them up with the filter combo
        ' at y 94.
        Dim top = 91
        Dim h = 28
        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(218, top)
        btnNuevo.Size = New Size(100, h)

        btnGuardar.Text = "Guardar adelanto"
        btnGuardar.Location = New Point(324, top)
        btnGuardar.Size = New Size(130, h)

        btnCancelar.Text = "Cancelar"
        btnCancelar.Location = New Point(460, top)
        btnCancelar.Size = New Size(90, h)

        btnReabrir.Text = "Reabrir"
        btnReabrir.Location = New Point(556, top)
        btnReabrir.Size = New Size(90, h)

        btnAnularDiferimiento.Text = "Anular diferimiento"
        btnAnularDiferimiento.Location = New Point(652, top)
        btnAnularDiferimiento.Size = New Size(145, h)

        btnEstadoCuenta.Text = "Estado de cuenta"
        btnEstadoCuenta.Location = New Point(803, top)
        btnEstadoCuenta.Size = New Size(120, h)

        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Point(929, top)
        btnRefrescar.Size = New Size(95, h)

        lblConteo.AutoSize = True
        lblConteo.Location = New Point(24, 126)
        lblConteo.ForeColor = Color.DimGray

        dgvAdelantos.Location = New Point(24, 146)
        dgvAdelantos.Size = New Size(1012, 280)
        dgvAdelantos.AllowUserToAddRows = False
        dgvAdelantos.AllowUserToDeleteRows = False
        dgvAdelantos.ReadOnly = True
        dgvAdelantos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvAdelantos.MultiSelect = False
        dgvAdelantos.RowHeadersVisible = False
        ' With automatic columns off, only the columns defined in PrepararGrid appear. They bind
        ' through DataPropertyName.
        dgvAdelantos.AutoGenerateColumns = False
        PrepararGrid()

        ' Kept as a local because nothing refers to this caption after it is added to Controls
        ' below.
        Dim lblMovimientos As New Label() With {
            .Text = "Movimientos del adelanto seleccionado",
            .Location = New Point(24, 440),
            .AutoSize = True,
            .Font = New Drawing.Font(Me.Font, FontStyle.Bold)
        }
        dgvMovimientos.Location = New Point(24, 462)
        dgvMovimientos.Size = New Size(1012, 238)
        dgvMovimientos.AllowUserToAddRows = False
        dgvMovimientos.AllowUserToDeleteRows = False
        dgvMovimientos.ReadOnly = True
        dgvMovimientos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvMovimientos.MultiSelect = False
        dgvMovimientos.RowHeadersVisible = False
        dgvMovimientos.AutoGenerateColumns = False
        PrepararGridMovimientos()

        Me.Controls.AddRange(New Control() {lblSucursal, cboSucursal, btnNuevaSucursal,
                                            lblEmpleado, txtEmpleado,
                                            lblFecha, dtpFecha, lblCantidad, numCantidad, lblObservaciones, txtObservaciones,
                                            lblFiltro, cboFiltro, btnNuevo, btnGuardar, btnCancelar, btnReabrir, btnAnularDiferimiento, btnEstadoCuenta, btnRefrescar,
                                            lblConteo, dgvAdelantos, lblMovimientos, dgvMovimientos})
    End Sub

    ''' <summary>
    ''' Column names equal the SQL aliases in CargarAdelantos, and the loop copies each name into
    ''' DataPropertyName. Renaming a column or an alias on only one side leaves that column empty.
    ''' CargarSeleccion and ObtenerEstadoCuenta also read cells by these names.
    ''' </summary>
    Private Sub PrepararGrid()
        dgvAdelantos.Columns.Clear()
        dgvAdelantos.Columns.Add("id", "ID")
        dgvAdelantos.Columns.Add("fecha", "Fecha")
        dgvAdelantos.Columns.Add("sucursal", "Sucursal")
        dgvAdelantos.Columns.Add("empleado", "Empleado")
        dgvAdelantos.Columns.Add("numero_empleado", "Numero")
        dgvAdelantos.Columns.Add("cantidad", "Cantidad")
        dgvAdelantos.Columns.Add("estado", "Estado")
        dgvAdelantos.Columns.Add("aplicado_texto", "Descontado")
        dgvAdelantos.Columns.Add("postergado_texto", "Postergado")
        ' Hidden column that holds the raw 0/1 deferral flag, alongside its visible "Si"/"No"
        ' text.
        dgvAdelantos.Columns.Add("postergado", "postergado")
        dgvAdelantos.Columns.Add("nomina", "Nomina")
        dgvAdelantos.Columns.Add("observaciones", "Observaciones")

        For Each col As DataGridViewColumn In dgvAdelantos.Columns
            col.DataPropertyName = col.Name
        Next

        dgvAdelantos.Columns("id").Width = 45
        dgvAdelantos.Columns("fecha").Width = 85
        dgvAdelantos.Columns("sucursal").Width = 130
        dgvAdelantos.Columns("empleado").Width = 240
        dgvAdelantos.Columns("numero_empleado").Width = 70
        dgvAdelantos.Columns("cantidad").Width = 95
        dgvAdelantos.Columns("estado").Width = 90
        dgvAdelantos.Columns("aplicado_texto").Width = 80
        dgvAdelantos.Columns("postergado_texto").Width = 80
        dgvAdelantos.Columns("postergado").Visible = False
        dgvAdelantos.Columns("nomina").Width = 145
        dgvAdelantos.Columns("observaciones").Width = 132
        ' "C2" formats the amount as currency with two decimals in the current culture.
        dgvAdelantos.Columns("cantidad").DefaultCellStyle.Format = "C2"
        dgvAdelantos.Columns("cantidad").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    End Sub

    ''' <summary>
    ''' Same rule as the main grid: names must match the aliases in CargarMovimientos.
    ''' ObtenerEstadoCuenta reads fecha_movimiento, tipo, importe and referencia by name.
    ''' </summary>
    Private Sub PrepararGridMovimientos()
        dgvMovimientos.Columns.Clear()
        dgvMovimientos.Columns.Add("fecha_movimiento", "Fecha")
        dgvMovimientos.Columns.Add("tipo", "Tipo")
        dgvMovimientos.Columns.Add("importe", "Importe")
        dgvMovimientos.Columns.Add("referencia", "Referencia")
        dgvMovimientos.Columns.Add("observaciones", "Observaciones")

        For Each col As DataGridViewColumn In dgvMovimientos.Columns
            col.DataPropertyName = col.Name
        Next

        dgvMovimientos.Columns("fecha_movimiento").Width = 95
        dgvMovimientos.Columns("tipo").Width = 110
        dgvMovimientos.Columns("importe").Width = 110
        dgvMovimientos.Columns("referencia").Width = 160
        dgvMovimientos.Columns("observaciones").Width = 560
        dgvMovimientos.Columns("importe").DefaultCellStyle.Format = "C2"
        dgvMovimientos.Columns("importe").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    End Sub

    ''' <summary>
    ''' Asks modEstructuraTablas to prepare the advances, movements and log tables. A failure only
    ''' shows a message and the form keeps loading; later queries then report their own errors.
    ''' </summary>
    Private Sub AsegurarTabla()
        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                modEstructuraTablas.AsegurarTabla(cn, "adelantos_empleados")
                modEstructuraTablas.AsegurarTabla(cn, "adelantos_empleados_movimientos")
                modEstructuraTablas.AsegurarTabla(cn, "bitacora")
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo preparar la tabla de adelantos: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CargarSucursales()
        modComboSucursal.CargarConTodas(cboSucursal, False)
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing is selected, or while SelectedValue is still a DataRowView. The
    ''' latter happens while a combo's DataSource is being bound and before ValueMember takes
    ''' effect.
    ''' </summary>
    Private Function IdSucursalSeleccionada() As Integer
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return 0
        Return CInt(cboSucursal.SelectedValue)
    End Function

    Private Sub CargarAdelantos()
        ' Same guard as IdSucursalSeleccionada. During combo binding the grid simply keeps its
        ' previous content.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Exit Sub

        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' aplicado_texto is "Si" when aplicado is 1 or estado is DESCONTADO in any case.
                ' nomina shows "dd/mm/yyyy - dd/mm/yyyy" only for those applied rows and is empty
                ' otherwise. The INNER JOIN drops advances whose employee row is missing; the LEFT
                ' JOIN keeps advances without a branch, with an empty name. WHERE 1=1 lets every
                ' later filter begin with AND.
                Dim sql As String =
                    "SELECT a.id, a.fecha, IFNULL(s.nombre,'') AS sucursal, " &
                    "TRIM(CONCAT(IFNULL(e.nombre,''), ' ', IFNULL(e.apellido,''))) AS empleado, e.numero_empleado, a.cantidad, a.estado, " &
                    "IF(IFNULL(a.aplicado,0)=1 OR UPPER(IFNULL(a.estado,''))='DESCONTADO', 'Si', 'No') AS aplicado_texto, " &
                    "IF(IFNULL(a.postergado,0)=1, 'Si', 'No') AS postergado_texto, IFNULL(a.postergado,0) AS postergado, " &
                    "CASE WHEN IFNULL(a.aplicado,0)=1 OR UPPER(IFNULL(a.estado,''))='DESCONTADO' THEN " &
                    "CONCAT(DATE_FORMAT(a.fecha_nomina_inicio, '%d/%m/%Y'), ' - ', DATE_FORMAT(a.fecha_nomina_fin, '%d/%m/%Y')) ELSE '' END AS nomina, " &
                    "IFNULL(a.observaciones,'') AS observaciones " &
                    "FROM adelantos_empleados a " &
                    "INNER JOIN empleadosreal e ON e.id = a.id_empleado_real " &
                    "LEFT JOIN sucursales s ON s.id = a.id_sucursal WHERE 1=1 " & modComboSucursal.FiltroSql(cboSucursal, "a.id_sucursal", "@sucursalFiltro")

                ' The same test appears again when parameters are added. Both places must change
                ' together or the command will lack @empSel.
                If campoEmp IsNot Nothing AndAlso campoEmp.Id > 0 Then
                    sql &= " AND a.id_empleado_real=@empSel "
                End If
                If cboFiltro.Text = "PENDIENTES" OrElse cboFiltro.Text = "" Then
                    sql &= " AND a.estado='ACTIVO' AND IFNULL(a.aplicado,0)=0 AND UPPER(IFNULL(a.estado,''))<>'DESCONTADO' "
                ElseIf cboFiltro.Text = "APLICADOS" Then
                    sql &= " AND (IFNULL(a.aplicado,0)=1 OR UPPER(IFNULL(a.estado,''))='DESCONTADO') "
                ElseIf cboFiltro.Text = "CANCELADOS" Then
                    sql &= " AND a.estado='CANCELADO' "
                End If
                ' Newest advances first, then by branch name and employee name.
                sql &= " ORDER BY a.fecha DESC, s.nombre, e.nombre, e.apellido"

                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, cn)
                    ' Pairs with the FiltroSql call above and must use the same parameter name.
                    modComboSucursal.AgregarParametro(cmd, cboSucursal, "@sucursalFiltro")
                    If campoEmp IsNot Nothing AndAlso campoEmp.Id > 0 Then
                        cmd.Parameters.Add("@empSel", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = campoEmp.Id
                    End If
                    Dim dt As New DataTable()
                    Using da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    ' Binding a new table replaces all rows, and the grid can then raise
                    ' SelectionChanged, which reloads the selection and movements.
                    dgvAdelantos.DataSource = dt
                End Using
                ' Reuses the open connection for the total count.
                ActualizarConteo(cn)
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar adelantos: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' mostrando is the grid's row count; AllowUserToAddRows is off, so there is no placeholder
    ''' row. total counts advances in the selected branch only, ignoring the employee and status
    ''' filters. For example, 5 pending rows in a branch with 40 advances give "Mostrando: 5  |  De
    ''' un total de: 40". If the count query fails, the empty Catch leaves total equal to mostrando.
    ''' </summary>
    Private Sub ActualizarConteo(cn As MySql.Data.MySqlClient.MySqlConnection)
        Dim mostrando As Integer = dgvAdelantos.Rows.Count
        Dim total As Integer = mostrando
        Try
            Dim sqlTotal = "SELECT COUNT(*) FROM adelantos_empleados a " &
                "INNER JOIN empleadosreal e ON e.id = a.id_empleado_real WHERE 1=1 " &
                modComboSucursal.FiltroSql(cboSucursal, "a.id_sucursal", "@sucursalFiltro")
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sqlTotal, cn)
                modComboSucursal.AgregarParametro(cmd, cboSucursal, "@sucursalFiltro")
                total = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        Catch
        End Try
        Dim extra As String = ""
        If campoEmp IsNot Nothing AndAlso campoEmp.Id > 0 Then extra = "  |  Filtrado por empleado"
        lblConteo.Text = "Mostrando: " & mostrando & "  |  De un total de: " & total & extra
    End Sub

    ''' <summary>
    ''' Resets the capture fields and the selection. The filter is set to its first item only when
    ''' none is chosen, so a user's choice survives. That assignment fires
    ''' cboFiltro_SelectedIndexChanged and reloads the grid. Cancel and Reopen stay disabled until a
    ''' row is picked.
    ''' </summary>
    Private Sub LimpiarCaptura()
        idSeleccionado = 0
        campoEmp.Limpiar()
        dtpFecha.Value = Date.Today
        numCantidad.Value = 0D
        txtObservaciones.Clear()
        If cboFiltro.Items.Count > 0 AndAlso cboFiltro.SelectedIndex < 0 Then cboFiltro.SelectedIndex = 0
        btnGuardar.Enabled = True
        btnCancelar.Enabled = False
        btnReabrir.Enabled = False
    End Sub

    ''' <summary>
    ''' Only the employee and a positive amount are required. Date and observations are accepted as
    ''' they are.
    ''' </summary>
    Private Function Validar() As Boolean
        If campoEmp.Id <= 0 Then
            MessageBox.Show("Selecciona un empleado. Usa la lupa o F9 para buscarlo.", "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If numCantidad.Value <= 0 Then
            MessageBox.Show("Captura una cantidad mayor a cero.", "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Branch comes from the employee record, not from the combo, so an advance is filed under the
    ''' employee's own branch. A NULL branch gives 0; a missing employee makes ExecuteScalar return
    ''' Nothing, which CInt turns into 0.
    ''' </summary>
    Private Function SucursalEmpleado(idEmpleado As Integer) As Integer
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT IFNULL(id_sucursal,0) FROM empleadosreal WHERE id=@id", cn)
                cmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Steps in order: validate, look up the branch, check eligibility, confirm the salary-capacity
    ''' warning, and work out the payroll period that contains the chosen date. Only then does it
    ''' insert the advance, its CARGO movement and any log entries in one transaction.
    ''' </summary>
    Private Sub Guardar()
        If Not Validar() Then Exit Sub

        Try
            Dim idEmpleado As Integer = campoEmp.Id
            Dim idSucursal As Integer = SucursalEmpleado(idEmpleado)
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                modEstructuraTablas.AsegurarTabla(cn, "adelantos_empleados_movimientos")
                Dim motivoExcepcion As String = ""
                ' Returning here leaves through the Using block, which disposes the connection
                ' before anything is written. When the call allows the advance, a non-empty
                ' motivoExcepcion afterwards marks an override that is logged below.
                If Not modElegibilidadPrestamo.PermitirConAviso(cn, idEmpleado, txtEmpleado.Text, "un adelanto", motivoExcepcion) Then Return

                ' An empty warning text means the amount fits. When ConfirmarAviso returns False,
                ' the save stops with nothing written.
                Dim avisoCapacidad As String = modCapacidadDescuento.AvisoAdelanto(modCapacidadDescuento.DelPeriodo(cn, idEmpleado), numCantidad.Value)
                If Not modCapacidadDescuento.ConfirmarAviso(avisoCapacidad, "El adelanto no le cabe en su sueldo") Then Return

                ' The two configuration items feed PeriodoQueContiene. The resulting Item1 and
                ' Item2 are stored as the period start and end, fecha_nomina_inicio and
                ' fecha_nomina_fin.
                Dim config = NominaSucursalService.ObtenerConfiguracionPeriodo(cn, idSucursal)
                Dim periodo = NominaSucursalService.PeriodoQueContiene(dtpFecha.Value.Date, config.Item1, config.Item2)

                ' Leaving this Using without reaching Commit rolls back the insert, the movement
                ' and the log entries together, and the Catch shows the error.
                Using tx As MySql.Data.MySqlClient.MySqlTransaction = cn.BeginTransaction()
                    Dim sql =
                        "INSERT INTO adelantos_empleados(id_empleado_real, id_sucursal, fecha, cantidad, observaciones, estado, aplicado, fecha_nomina_inicio, fecha_nomina_fin) " &
                        "VALUES(@idEmpleado, @idSucursal, @fecha, @cantidad, @observaciones, 'ACTIVO', 0, @fni, @fnf)"
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, cn, tx)
                        cmd.Parameters.Add("@idEmpleado", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                        cmd.Parameters.Add("@idSucursal", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSucursal
                        cmd.Parameters.Add("@fecha", MySql.Data.MySqlClient.MySqlDbType.Date).Value = dtpFecha.Value.Date
                        cmd.Parameters.Add("@cantidad", MySql.Data.MySqlClient.MySqlDbType.Decimal).Value = numCantidad.Value
                        cmd.Parameters.Add("@observaciones", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = txtObservaciones.Text.Trim()
                        cmd.Parameters.Add("@fni", MySql.Data.MySqlClient.MySqlDbType.Date).Value = periodo.Item1
                        cmd.Parameters.Add("@fnf", MySql.Data.MySqlClient.MySqlDbType.Date).Value = periodo.Item2
                        cmd.ExecuteNonQuery()
                    End Using
                    Dim idAdelanto As Integer = 0
                    ' LAST_INSERT_ID is per connection, so on this same connection it returns the
                    ' id generated by the insert above.
                    Using cmd2 As New MySql.Data.MySqlClient.MySqlCommand("SELECT LAST_INSERT_ID()", cn, tx)
                        idAdelanto = CInt(cmd2.ExecuteScalar())
                    End Using
                    ' The CARGO movement carries the full amount. Reopen, cancel and undo-deferral
                    ' movements all record 0.
                    InsertarMovimiento(cn, tx, idAdelanto, dtpFecha.Value.Date, "CARGO", numCantidad.Value, "ADELANTO", txtObservaciones.Text.Trim())
                    ' Written only when the eligibility check was overridden with a reason.
                    If motivoExcepcion <> "" Then
                        modBitacoraNomina.AsegurarTablaBitacora(cn)
                        modBitacoraNomina.RegistrarBitacora(cn, "EXCEPCION_ELEGIBILIDAD_ADELANTO", "adelantos_empleados", idAdelanto,
                            "Adelanto autorizado a un empleado que NO cumple el requisito de bonos. Empleado: " & txtEmpleado.Text &
                            ", cantidad: " & numCantidad.Value.ToString("N2") & ", motivo de la excepcion: " & motivoExcepcion, tx)
                    End If
                    If avisoCapacidad <> "" Then
                        modBitacoraNomina.AsegurarTablaBitacora(cn)
                        modBitacoraNomina.RegistrarBitacora(cn, "ADELANTO_MAYOR_AL_SUELDO", "adelantos_empleados", idAdelanto,
                            "Adelanto guardado pese al aviso. Empleado: " & txtEmpleado.Text & ", cantidad: " & numCantidad.Value.ToString("N2") & ". Aviso: " & avisoCapacidad.Replace(Environment.NewLine, " "), tx)
                    End If
                    tx.Commit()
                End Using
            End Using
            ' Reload and reset happen only after the commit succeeds.
            CargarAdelantos()
            LimpiarCaptura()
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el adelanto: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the caller's connection and transaction, so the movement row commits or rolls back
    ''' together with the change it records.
    ''' </summary>
    Private Sub InsertarMovimiento(cn As MySql.Data.MySqlClient.MySqlConnection, tx As MySql.Data.MySqlClient.MySqlTransaction,
                                   idAdelanto As Integer, fecha As Date, tipo As String, importe As Decimal, referencia As String,
                                   observaciones As String)
        Dim sql = "INSERT INTO adelantos_empleados_movimientos(id_adelanto, fecha_movimiento, tipo, importe, referencia, observaciones) " &
                  "VALUES(@idAdelanto, @fecha, @tipo, @importe, @referencia, @observaciones)"
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, cn, tx)
            cmd.Parameters.Add("@idAdelanto", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idAdelanto
            cmd.Parameters.Add("@fecha", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fecha
            cmd.Parameters.Add("@tipo", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = tipo
            cmd.Parameters.Add("@importe", MySql.Data.MySqlClient.MySqlDbType.Decimal).Value = importe
            cmd.Parameters.Add("@referencia", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = referencia
            cmd.Parameters.Add("@observaciones", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = observaciones
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Marks the selected advance CANCELADO after a yes/no prompt. It does not ask for a reason,
    ''' write a movement or a log entry, or check whether the advance was already applied.
    ''' </summary>
    Private Sub Cancelar()
        If idSeleccionado <= 0 Then Exit Sub
        If MessageBox.Show("¿Cancelar el adelanto seleccionado?", "Adelantos", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("UPDATE adelantos_empleados SET estado='CANCELADO', updated_at=NOW() WHERE id=@id", cn)
                    cmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSeleccionado
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarAdelantos()
            LimpiarCaptura()
        Catch ex As Exception
            MessageBox.Show("No se pudo cancelar el adelanto: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the applied flag and the period dates and sets estado back to ACTIVO, which returns
    ''' the row to PENDIENTES. It also appends a REABIERTO movement with amount 0. CargarSeleccion
    ''' enables this button only for active, applied rows.
    ''' </summary>
    Private Sub Reabrir()
        If idSeleccionado <= 0 Then Exit Sub
        If MessageBox.Show("Reabrir el adelanto y dejarlo pendiente de cobro?", "Adelantos", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                modEstructuraTablas.AsegurarTabla(cn, "adelantos_empleados_movimientos")
                Using tx As MySql.Data.MySqlClient.MySqlTransaction = cn.BeginTransaction()
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "UPDATE adelantos_empleados SET aplicado=0, fecha_nomina_inicio=NULL, fecha_nomina_fin=NULL, aplicado_at=NULL, estado='ACTIVO', updated_at=NOW() WHERE id=@id", cn, tx)
                        cmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSeleccionado
                        cmd.ExecuteNonQuery()
                    End Using
                    InsertarMovimiento(cn, tx, idSeleccionado, Date.Today, "REABIERTO", 0D, "REAPERTURA", "Adelanto reabierto y pendiente de cobro")
                    tx.Commit()
                End Using
            End Using
            CargarAdelantos()
            LimpiarCaptura()
        Catch ex As Exception
            MessageBox.Show("No se pudo reabrir el adelanto: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Modal prompt for the reason. Any close other than OK returns an empty string; OK returns the
    ''' trimmed text, which may also be empty.
    ''' </summary>
    Private Function PedirMotivoCancelacion() As String
        Using frm As New Form()
            Dim lblMotivo As New Label()
            Dim txtMotivo As New TextBox()
            Dim btnOk As New Button()
            Dim btnCerrar As New Button()

            frm.Text = "Cancelar adelanto"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.ClientSize = New Size(470, 210)
            frm.MaximizeBox = False
            frm.MinimizeBox = False

            lblMotivo.Text = "Motivo de cancelacion"
            lblMotivo.AutoSize = True
            lblMotivo.Location = New Point(18, 18)

            txtMotivo.Location = New Point(18, 45)
            txtMotivo.Size = New Size(430, 95)
            txtMotivo.Multiline = True
            txtMotivo.ScrollBars = ScrollBars.Vertical

            btnOk.Text = "Cancelar adelanto"
            btnOk.Location = New Point(220, 160)
            btnOk.Size = New Size(120, 30)
            btnOk.DialogResult = DialogResult.OK

            btnCerrar.Text = "Cerrar"
            btnCerrar.Location = New Point(355, 160)
            btnCerrar.Size = New Size(90, 30)
            btnCerrar.DialogResult = DialogResult.Cancel

            frm.AcceptButton = btnOk
            frm.CancelButton = btnCerrar
            frm.Controls.AddRange(New Control() {lblMotivo, txtMotivo, btnOk, btnCerrar})

            ' Enter triggers btnOk through AcceptButton and Escape triggers btnCerrar through
            ' CancelButton. The dialog is owned by this form and centred on it.
            If frm.ShowDialog(Me) <> DialogResult.OK Then
                Return ""
            End If
            Return txtMotivo.Text.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Cancellation with a required reason. It rereads the advance from the database instead of
    ''' trusting the grid and refuses advances already applied. It then makes a guarded update and
    ''' writes a CANCELADO movement plus a bitacora row, all in one transaction.
    ''' </summary>
    Private Sub CancelarConBitacora()
        If idSeleccionado <= 0 Then Exit Sub

        Dim motivo As String = PedirMotivoCancelacion()
        ' One message covers both a closed dialog and a blank reason.
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Captura el motivo para cancelar el adelanto.", "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If MessageBox.Show("Cancelar el adelanto seleccionado?", "Adelantos", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                modEstructuraTablas.AsegurarTabla(cn, "bitacora")
                modEstructuraTablas.AsegurarTabla(cn, "adelantos_empleados_movimientos")

                Dim yaAplicado As Boolean = False
                Dim descripcion As String = ""
                ' Reads the current values so the log can record the state before cancelling and
                ' the applied check uses fresh data.
                Using cmdInfo As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT a.fecha, a.cantidad, a.estado, IFNULL(a.aplicado,0) AS aplicado, " &
                    "TRIM(CONCAT(IFNULL(e.nombre,''), ' ', IFNULL(e.apellido,''))) AS empleado, IFNULL(e.numero_empleado,'') AS numero_empleado " &
                    "FROM adelantos_empleados a INNER JOIN empleadosreal e ON e.id = a.id_empleado_real WHERE a.id=@id", cn)
                    cmdInfo.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSeleccionado
                    Using dr As MySql.Data.MySqlClient.MySqlDataReader = cmdInfo.ExecuteReader()
                        If Not dr.Read() Then
                            MessageBox.Show("No se encontro el adelanto seleccionado.", "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            ' Exit Sub inside the Using blocks disposes the reader and the
                            ' connection before returning.
                            Exit Sub
                        End If
                        yaAplicado = Convert.ToInt32(dr("aplicado")) = 1 OrElse dr("estado").ToString().Equals("DESCONTADO", StringComparison.OrdinalIgnoreCase)
                        descripcion = "Adelanto cancelado. Empleado: " & dr("numero_empleado").ToString() & " - " & dr("empleado").ToString() &
                            ", fecha: " & CDate(dr("fecha")).ToString("dd/MM/yyyy") & ", cantidad: " & Convert.ToDecimal(dr("cantidad")).ToString("C2") &
                            ", estado anterior: " & dr("estado").ToString() & ", motivo: " & motivo
                    End Using
                End Using

                If yaAplicado Then
                    MessageBox.Show("No se puede cancelar un adelanto que ya fue descontado. Usa Reabrir si necesitas corregirlo.", "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                Using tx As MySql.Data.MySqlClient.MySqlTransaction = cn.BeginTransaction()
                    ' The WHERE repeats the applied check, so an advance applied between the read
                    ' above and this update is left alone. Zero affected rows then rolls back.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "UPDATE adelantos_empleados SET estado='CANCELADO', updated_at=NOW() WHERE id=@id AND IFNULL(aplicado,0)=0 AND UPPER(IFNULL(estado,''))<>'DESCONTADO'", cn, tx)
                        cmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSeleccionado
                        If cmd.ExecuteNonQuery() = 0 Then
                            tx.Rollback()
                            MessageBox.Show("No se pudo cancelar. El adelanto ya fue aplicado o no existe.", "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                    End Using
                    ' With no session name, the movement text drops " por <usuario>" and keeps
                    ' only the reason.
                    Dim usuario As String = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                    Dim observMov As String = "Adelanto cancelado"
                    If usuario <> "" Then observMov &= " por " & usuario
                    observMov &= ". Motivo: " & motivo
                    InsertarMovimiento(cn, tx, idSeleccionado, Date.Today, "CANCELADO", 0D, "CANCELACION", observMov)
                    Using cmdBit As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT INTO bitacora(usuario_id, usuario, accion, tabla, registro_id, descripcion) VALUES(@usuario_id, @usuario, @accion, @tabla, @registro_id, @descripcion)", cn, tx)
                        ' usuario_id is stored as NULL unless the session id is above 0. The cast
                        ' to Object gives If() one common type with DBNull.Value.
                        cmdBit.Parameters.Add("@usuario_id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, DirectCast(Sesion.UsuarioActualID, Object), DBNull.Value)
                        cmdBit.Parameters.Add("@usuario", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                        cmdBit.Parameters.Add("@accion", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = "CANCELAR_ADELANTO"
                        cmdBit.Parameters.Add("@tabla", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = "adelantos_empleados"
                        cmdBit.Parameters.Add("@registro_id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSeleccionado
                        cmdBit.Parameters.Add("@descripcion", MySql.Data.MySqlClient.MySqlDbType.Text).Value = descripcion
                        cmdBit.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                End Using
            End Using
            CargarAdelantos()
            LimpiarCaptura()
        Catch ex As Exception
            MessageBox.Show("No se pudo cancelar el adelanto: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads id, estado and the applied text from the current grid row. ACTIVO is compared
    ''' case-sensitively, while DESCONTADO is matched in any case. Cancel is enabled only for
    ''' active, unapplied rows and Reopen only for active, applied ones. The undo-deferral button is
    ''' not toggled here; AnularDiferimiento does its own checks.
    ''' </summary>
    Private Sub CargarSeleccion()
        ' No current row, or a row without an id, leaves the previous selection and movements as
        ' they were.
        If dgvAdelantos.CurrentRow Is Nothing OrElse dgvAdelantos.CurrentRow.Cells("id").Value Is Nothing Then Exit Sub
        idSeleccionado = CInt(dgvAdelantos.CurrentRow.Cells("id").Value)

        Dim estado As String = dgvAdelantos.CurrentRow.Cells("estado").Value.ToString()
        Dim activo As Boolean = (estado = "ACTIVO")
        Dim aplicado As Boolean = (dgvAdelantos.CurrentRow.Cells("aplicado_texto").Value.ToString() = "Si") OrElse estado.Equals("DESCONTADO", StringComparison.OrdinalIgnoreCase)

        btnCancelar.Enabled = activo AndAlso Not aplicado
        btnReabrir.Enabled = activo AndAlso aplicado
        btnEstadoCuenta.Enabled = (idSeleccionado > 0)

        CargarMovimientos()
    End Sub

    ''' <summary>
    ''' With no selection the movements grid is emptied. Otherwise rows come ordered by date and
    ''' then id, so same-day movements keep the order they were inserted.
    ''' </summary>
    Private Sub CargarMovimientos()
        If idSeleccionado <= 0 Then
            dgvMovimientos.DataSource = Nothing
            Exit Sub
        End If

        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                modEstructuraTablas.AsegurarTabla(cn, "adelantos_empleados_movimientos")
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT fecha_movimiento, tipo, importe, IFNULL(referencia,'') AS referencia, IFNULL(observaciones,'') AS observaciones " &
                    "FROM adelantos_empleados_movimientos WHERE id_adelanto=@id ORDER BY fecha_movimiento, id", cn)
                    cmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSeleccionado
                    Dim dt As New DataTable()
                    Using da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    dgvMovimientos.DataSource = dt
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar movimientos: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a plain-text statement from the current grid row and the rows loaded in
    ''' dgvMovimientos, so it shows the movements of the current selection. PadRight gives fixed
    ''' columns: a 10-character "dd/MM/yyyy" date padded to 13, then type and amount padded to 14
    ''' each. They line up only in a monospaced font.
    ''' </summary>
    Private Function ObtenerEstadoCuenta() As String
        If idSeleccionado <= 0 OrElse dgvAdelantos.CurrentRow Is Nothing Then Return ""

        Dim r As DataGridViewRow = dgvAdelantos.CurrentRow
        Dim txt As New System.Text.StringBuilder()
        txt.AppendLine("ESTADO DE CUENTA DE ADELANTO")
        txt.AppendLine("Fecha: " & Date.Today.ToString("dd/MM/yyyy"))
        txt.AppendLine()
        txt.AppendLine("Empleado: " & r.Cells("empleado").Value.ToString())
        txt.AppendLine("Numero: " & r.Cells("numero_empleado").Value.ToString())
        txt.AppendLine("Sucursal: " & r.Cells("sucursal").Value.ToString())
        txt.AppendLine("Adelanto: " & Convert.ToDecimal(r.Cells("cantidad").Value).ToString("C2"))
        txt.AppendLine("Estado: " & r.Cells("estado").Value.ToString())
        txt.AppendLine("Descontado: " & r.Cells("aplicado_texto").Value.ToString())
        txt.AppendLine("Nomina: " & r.Cells("nomina").Value.ToString())
        txt.AppendLine()
        txt.AppendLine("MOVIMIENTOS")
        txt.AppendLine("Fecha        Tipo          Importe       Referencia")

        For Each row As DataGridViewRow In dgvMovimientos.Rows
            txt.AppendLine(
                Convert.ToDateTime(row.Cells("fecha_movimiento").Value).ToString("dd/MM/yyyy").PadRight(13) &
                row.Cells("tipo").Value.ToString().PadRight(14) &
                Convert.ToDecimal(row.Cells("importe").Value).ToString("C2").PadRight(14) &
                row.Cells("referencia").Value.ToString())
        Next

        Return txt.ToString()
    End Function

    ''' <summary>
    ''' Shows the statement in a read-only, docked, scrollable text box using Consolas, a monospaced
    ''' font, so the padded columns align.
    ''' </summary>
    Private Sub MostrarEstadoCuenta()
        If idSeleccionado <= 0 Then Exit Sub
        Using frm As New Form()
            Dim txt As New TextBox()
            frm.Text = "Estado de cuenta"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.ClientSize = New Size(760, 520)
            txt.Multiline = True
            txt.ScrollBars = ScrollBars.Both
            txt.ReadOnly = True
            txt.Font = New Drawing.Font("Consolas", 10)
            txt.Dock = DockStyle.Fill
            txt.Text = ObtenerEstadoCuenta()
            frm.Controls.Add(txt)
            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Clears the chosen employee before reloading, so an employee filter from the previous branch
    ''' does not carry over.
    ''' </summary>
    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        campoEmp.Limpiar()
        CargarAdelantos()
    End Sub

    Private Sub cboFiltro_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFiltro.SelectedIndexChanged
        CargarAdelantos()
    End Sub

    Private Sub dgvAdelantos_SelectionChanged(sender As Object, e As EventArgs) Handles dgvAdelantos.SelectionChanged
        CargarSeleccion()
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarCaptura()
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        Guardar()
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        CancelarConBitacora()
    End Sub

    Private Sub btnReabrir_Click(sender As Object, e As EventArgs) Handles btnReabrir.Click
        Reabrir()
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        CargarAdelantos()
    End Sub

    Private Sub btnEstadoCuenta_Click(sender As Object, e As EventArgs) Handles btnEstadoCuenta.Click
        MostrarEstadoCuenta()
    End Sub

    Private Sub btnAnularDiferimiento_Click(sender As Object, e As EventArgs) Handles btnAnularDiferimiento.Click
        AnularDiferimiento()
    End Sub

    ''' <summary>
    ''' Reads the deferral flag, applied flag, original date and branch from the database. It
    ''' refuses when the advance is not deferred, already applied, or its original payroll is
    ''' closed. After confirmation it clears the flag, restores the original period and writes a
    ''' movement in one transaction.
    ''' </summary>
    Private Sub AnularDiferimiento()
        If idSeleccionado <= 0 Then Exit Sub

        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()

                Dim postergado As Integer = 0
                Dim aplicado As Integer = 0
                Dim fechaOriginal As Date = Date.Today
                Dim idSucursal As Integer = 0

                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT IFNULL(postergado,0), IFNULL(aplicado,0), fecha, id_sucursal FROM adelantos_empleados WHERE id=@id", cn)
                    cmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSeleccionado
                    Using dr As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                        ' A missing advance ends the action silently; the Using blocks close the
                        ' reader and the connection.
                        If Not dr.Read() Then Exit Sub
                        postergado = CInt(dr(0))
                        aplicado = CInt(dr(1))
                        fechaOriginal = dr.GetDateTime(2)
                        idSucursal = CInt(dr(3))
                    End Using
                End Using

                If postergado = 0 Then
                    MessageBox.Show("Este adelanto no está diferido.", "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                If aplicado = 1 Then
                    MessageBox.Show("No se puede anular el diferimiento de un adelanto ya descontado.", "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                ' The restored period comes from the advance's stored branch and its original
                ' fecha, not from today's date or the branch combo.
                Dim config = NominaSucursalService.ObtenerConfiguracionPeriodo(cn, idSucursal)
                Dim periodo = NominaSucursalService.PeriodoQueContiene(fechaOriginal, config.Item1, config.Item2)

                Dim nominaCerrada As Boolean = False
                ' Counts prenominas for this branch whose start and end dates match the period
                ' exactly and whose estado is CERRADA. Any such match blocks the undo.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT COUNT(*) FROM prenominas WHERE id_sucursal=@suc AND fecha_inicio=@ini AND fecha_fin=@fin AND estado='CERRADA'", cn)
                    cmd.Parameters.Add("@suc", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSucursal
                    cmd.Parameters.Add("@ini", MySql.Data.MySqlClient.MySqlDbType.Date).Value = periodo.Item1
                    cmd.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = periodo.Item2
                    nominaCerrada = CInt(cmd.ExecuteScalar()) > 0
                End Using
                If nominaCerrada Then
                    MessageBox.Show("No se puede anular el diferimiento." & Environment.NewLine &
                        "La nómina del período original (" & periodo.Item1.ToString("dd/MM/yyyy") & " - " & periodo.Item2.ToString("dd/MM/yyyy") & ") ya está cerrada.",
                        "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                If MessageBox.Show("Anular el diferimiento y regresar el adelanto al período " & periodo.Item1.ToString("dd/MM/yyyy") & " - " & periodo.Item2.ToString("dd/MM/yyyy") & "?",
                    "Anular diferimiento", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

                ' The table check runs before BeginTransaction, so it is not part of the
                ' transaction below.
                modEstructuraTablas.AsegurarTabla(cn, "adelantos_empleados_movimientos")
                Using tx As MySql.Data.MySqlClient.MySqlTransaction = cn.BeginTransaction()
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "UPDATE adelantos_empleados SET postergado=0, fecha_nomina_inicio=@ini, fecha_nomina_fin=@fin, updated_at=NOW() WHERE id=@id", cn, tx)
                        cmd.Parameters.Add("@ini", MySql.Data.MySqlClient.MySqlDbType.Date).Value = periodo.Item1
                        cmd.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = periodo.Item2
                        cmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idSeleccionado
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Amount 0, with the restored period recorded in the observation text.
                    InsertarMovimiento(cn, tx, idSeleccionado, Date.Today, "ANULADO_DIFERIMIENTO", 0D, "ANULAR-DIFERIMIENTO",
                        "Diferimiento anulado. Período restaurado: " & periodo.Item1.ToString("dd/MM/yyyy") & "-" & periodo.Item2.ToString("dd/MM/yyyy"))
                    tx.Commit()
                End Using
            End Using
            CargarAdelantos()
            LimpiarCaptura()
            ' The confirmation message appears only after the commit, reload and reset have all
            ' succeeded.
            MessageBox.Show("Diferimiento anulado. El adelanto volverá a descontarse en la nómina del período original.", "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo anular el diferimiento: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
