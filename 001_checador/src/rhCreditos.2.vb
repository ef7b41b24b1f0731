' Windows form for recording employee credits and payroll retentions in the rh_creditos table,
' with a capture panel above a searchable grid, all built in code. Loading lists credits joined to
' empleadosreal, filtered by branch and search text. Picking a grid row reloads that credit from
' the database into the panel and switches the form to update mode, while "Nuevo" or the F9 search
' binds an employee for a fresh insert. The cargando flag is shared by the combo, grid and reload
' code so that programmatic changes don't start a reload or a row load. idSeleccionado and
' idEmpleadoActual hold the credit and employee that Guardar and Actualizar write.
Imports System.Data
Imports MySql.Data.MySqlClient

Public Class rhCreditos

    ''' <summary>
    ''' Id of the credit loaded from the grid; 0 means insert mode, and Actualizar does nothing
    ''' while it stays 0.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    Private idEmpleadoActual As Integer = 0  ' 0 = sin empleado todavía
    ''' <summary>
    ''' Guard flag: while True, Cargar and the combo and grid event handlers return at once, so
    ''' filling controls in code doesn't trigger a reload or a row load.
    ''' </summary>
    Private cargando As Boolean = False
    Private totalCreditos As Integer = 0

    ' =========================================================
    '   LOAD
    ' =========================================================
    Private Sub rhCreditos_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The controls must exist and be placed before the theme is applied and data is bound.
        Preparar()
        TemaVisual.AplicarTema(Me)
        CargarSucursales()
        ' Cargar binds the grid first, and then Limpiar leaves the panel empty in insert mode with
        ' no row selected.
        Cargar()
        Limpiar()
    End Sub

    Private Sub Preparar()
        Me.Text = "Créditos y retenciones (INFONAVIT / FONACOT)"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1080, 620)
        Me.MinimumSize = New Size(1080, 620)

        ' ---- Panel de captura ----
        Dim gb As New GroupBox With {.Text = "Crédito", .Left = 15, .Top = 10, .Width = 1050, .Height = 190}
        Me.Controls.Add(gb)

        gb.Controls.Add(New Label With {.Text = "Sucursal", .Left = 15, .Top = 30, .AutoSize = True})
        cboSucursal.SetBounds(110, 27, 200, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        gb.Controls.Add(cboSucursal)

        gb.Controls.Add(New Label With {.Text = "Empleado", .Left = 330, .Top = 30, .AutoSize = True})
        txtEmpleado.SetBounds(410, 27, 280, 22)
        txtEmpleado.ReadOnly = True
        gb.Controls.Add(txtEmpleado)

        gb.Controls.Add(New Label With {.Text = "Tipo", .Left = 15, .Top = 62, .AutoSize = True})
        cboTipo.SetBounds(110, 59, 200, 22)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' Validar, ActualizarAyudaValor and dgv_SelectionChanged compare or assign these exact
        ' strings, so renaming one here breaks those matches.
        cboTipo.Items.AddRange({"INFONAVIT", "FONACOT", "PENSION_ALIMENTICIA"})
        cboTipo.SelectedIndex = 0
        gb.Controls.Add(cboTipo)

        gb.Controls.Add(New Label With {.Text = "Número", .Left = 330, .Top = 62, .AutoSize = True})
        txtNumero.SetBounds(410, 59, 200, 22)
        txtNumero.MaxLength = 30
        gb.Controls.Add(txtNumero)

        gb.Controls.Add(New Label With {.Text = "Descuento", .Left = 15, .Top = 94, .AutoSize = True})
        cboTipoDescuento.SetBounds(110, 91, 200, 22)
        cboTipoDescuento.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoDescuento.Items.AddRange({"CUOTA_FIJA", "PORCENTAJE", "VSM"})
        cboTipoDescuento.SelectedIndex = 0
        gb.Controls.Add(cboTipoDescuento)

        gb.Controls.Add(New Label With {.Text = "Valor", .Left = 330, .Top = 94, .AutoSize = True})
        nudValor.SetBounds(410, 91, 110, 22)
        nudValor.DecimalPlaces = 4
        ' Validar rejects 0, so the accepted range runs from 0.0001 up to this maximum, or up to
        ' 100 when the discount type is PORCENTAJE.
        nudValor.Maximum = 1000000
        gb.Controls.Add(nudValor)
        lblAyudaValor.SetBounds(530, 94, 500, 20)
        lblAyudaValor.ForeColor = Color.DimGray
        gb.Controls.Add(lblAyudaValor)

        gb.Controls.Add(New Label With {.Text = "Saldo inicial", .Left = 15, .Top = 126, .AutoSize = True})
        nudSaldoInicial.SetBounds(110, 123, 120, 22)
        nudSaldoInicial.DecimalPlaces = 2
        nudSaldoInicial.Maximum = 10000000
        gb.Controls.Add(nudSaldoInicial)

        gb.Controls.Add(New Label With {.Text = "Saldo actual", .Left = 250, .Top = 126, .AutoSize = True})
        nudSaldoActual.SetBounds(340, 123, 120, 22)
        nudSaldoActual.DecimalPlaces = 2
        nudSaldoActual.Maximum = 10000000
        gb.Controls.Add(nudSaldoActual)

        gb.Controls.Add(New Label With {.Text = "Desde", .Left = 480, .Top = 126, .AutoSize = True})
        dtpInicio.SetBounds(530, 123, 120, 22)
        dtpInicio.Format = DateTimePickerFormat.Short
        gb.Controls.Add(dtpInicio)
        chkActivo.Text = "Activo"
        chkActivo.SetBounds(670, 124, 80, 22)
        chkActivo.Checked = True
        gb.Controls.Add(chkActivo)

        gb.Controls.Add(New Label With {.Text = "Observaciones", .Left = 15, .Top = 158, .AutoSize = True})
        txtObservaciones.SetBounds(110, 155, 640, 22)
        txtObservaciones.MaxLength = 255
        gb.Controls.Add(txtObservaciones)

        btnNuevo.Text = "Nuevo" : btnNuevo.SetBounds(790, 27, 130, 28)
        btnGuardar.Text = "Guardar" : btnGuardar.SetBounds(790, 61, 130, 28)
        btnActualizar.Text = "Actualizar" : btnActualizar.SetBounds(790, 95, 130, 28)
        gb.Controls.AddRange({btnNuevo, btnGuardar, btnActualizar})

        ' ---- Buscador / tabla ----
        Me.Controls.Add(New Label With {.Text = "Buscar", .Left = 15, .Top = 212, .AutoSize = True})
        txtBuscar.SetBounds(70, 208, 260, 22)
        Dim ttb As New ToolTip
        ttb.SetToolTip(txtBuscar, "Empleado, tipo o número de crédito. Filtra conforme escribes.")
        Me.Controls.Add(txtBuscar)
        lblResumen.SetBounds(350, 212, 500, 20)
        lblResumen.Font = New Font(Me.Font, FontStyle.Bold)
        Me.Controls.Add(lblResumen)

        dgv.SetBounds(15, 236, 1050, 344)
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
        dgv.AutoGenerateColumns = False

        ' Each tuple is (name, header, width), and the name also serves as DataPropertyName, so it
        ' must match a column alias in the SELECT in Cargar. Math.Max turns the hidden id column's
        ' width of 0 into 1.
        For Each c In {("id", "id", 0), ("empleado", "Empleado", 240), ("tipo", "Tipo", 140), ("numero_credito", "Número", 130),
                       ("descuento", "Descuento", 170), ("saldo_actual", "Saldo", 100), ("fecha_inicio", "Desde", 90),
                       ("activo_texto", "Activo", 60)}
            dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .HeaderText = c.Item2,
                            .Width = Math.Max(c.Item3, 1), .DataPropertyName = c.Item1})
        Next
        ' The id column stays in the grid but hidden, because dgv_SelectionChanged reads each
        ' credit's key from it.
        dgv.Columns("id").Visible = False
        dgv.Columns("fecha_inicio").DefaultCellStyle.Format = "dd/MM/yyyy"
        Me.Controls.Add(dgv)

        ' Cargar is handed over as the reload routine for the search box, and it reads txtBuscar
        ' itself.
        modBusquedaDinamica.Vincular(txtBuscar, dgv, AddressOf Cargar)
        ' The employee picker opens already scoped to the branch chosen in cboSucursal, and
        ' AsignarEmpleado receives the id that was picked.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtEmpleado, "Buscar empleado (F9)",
            Function() New BuscarEmpleadoForm("", modComboSucursal.IdSeleccionado(cboSucursal)),
            AddressOf AsignarEmpleado, Nothing)

        Me.Controls.Add(New Label With {
            .Text = "El descuento todavía NO se aplica solo en la nómina: aquí se registra el crédito y su saldo. " &
                    "Engancharlo al cálculo va con su propia verificación — retener de más no se deshace con una disculpa.",
            .Left = 15, .Top = 588, .Width = 1050, .Height = 30, .ForeColor = Color.DimGray})

        ActualizarAyudaValor()
    End Sub

    Private Sub ActualizarAyudaValor()
        ' The helper text follows the selected discount type, and any value other than PORCENTAJE
        ' or VSM falls back to the fixed-amount text.
        Select Case cboTipoDescuento.Text
            Case "PORCENTAJE" : lblAyudaValor.Text = "Porcentaje del salario (ej. 20 = 20%)"
            Case "VSM" : lblAyudaValor.Text = "Veces salario mínimo mensual (ej. 1.5). Es como INFONAVIT expresa la mayoría de sus créditos."
            Case Else : lblAyudaValor.Text = "Importe fijo por periodo, en pesos"
        End Select
    End Sub

    Private Sub cboTipoDescuento_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTipoDescuento.SelectedIndexChanged
        ActualizarAyudaValor()
    End Sub

    ' =========================================================
    '   SUCURSAL
    ' =========================================================
    Private Sub CargarSucursales()
        ' The flag is raised while the combo is filled so that the SelectedIndexChanged events
        ' fired during filling don't run Cargar before the form is ready.
        cargando = True
        modComboSucursal.CargarConTodas(cboSucursal, True)
        cargando = False
    End Sub

    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        If cargando Then Return
        Cargar()
    End Sub

    ' =========================================================
    '   SELECT
    ' =========================================================
    Private Sub Cargar()
        ' Returns while a programmatic fill or rebind is in progress, which avoids nested reloads.
        If cargando Then Return
        ' The trimmed text is wrapped as %text% below, so typing "ROD" matches any name, surname,
        ' type or number that contains ROD.
        Dim filtro As String = txtBuscar.Text.Trim

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()

                ' "WHERE 1 = 1" lets each optional filter be appended as its own "AND …" fragment,
                ' and every fragment ends with a space before the next one is concatenated.
                Dim sql As String =
                    "SELECT c.id, CONCAT(e.nombre,' ',IFNULL(e.apellido,'')) AS empleado, " &
                    "c.tipo, IFNULL(c.numero_credito,'') AS numero_credito, " &
                    "CONCAT(c.tipo_descuento,' ',FORMAT(c.valor_descuento,4)) AS descuento, " &
                    "c.saldo_actual, c.fecha_inicio, " &
                    "IF(c.activo=1,'Sí','No') AS activo_texto " &
                    "FROM rh_creditos c " &
                    "JOIN empleadosreal e ON e.id = c.id_empleado_real " &
                    "WHERE 1 = 1 " & modComboSucursal.FiltroSql(cboSucursal, "e.id_sucursal", "@sucursalFiltro")

                If filtro <> "" Then
                    sql += "AND (e.nombre LIKE @texto OR e.apellido LIKE @texto OR " &
                                "c.tipo LIKE @texto OR c.numero_credito LIKE @texto) "
                End If
                ' Active credits (activo = 1) sort ahead of inactive ones, and within each group
                ' rows sort by employee first name.
                sql += "ORDER BY c.activo DESC, e.nombre"

                Dim dt As New DataTable
                Using da As New MySqlDataAdapter(sql, cn)
                    ' The parameter name must match the one given to FiltroSql above, otherwise
                    ' the query carries a placeholder with no value.
                    modComboSucursal.AgregarParametro(da.SelectCommand, cboSucursal, "@sucursalFiltro")
                    If filtro <> "" Then da.SelectCommand.Parameters.AddWithValue("@texto", "%" & filtro & "%")
                    da.Fill(dt)
                End Using

                ' The total reuses the open connection and ignores the search text and the branch
                ' combo, so it can be larger than the rows shown.
                totalCreditos = ContarTodos(cn)

                ' Rebinding and clearing the selection raise SelectionChanged, and the raised flag
                ' stops those events from loading a credit into the panel.
                cargando = True
                dgv.DataSource = dt
                dgv.ClearSelection()
                cargando = False

                ' Produces, for example, "Mostrando: 3    De un total de: 12" when the filters
                ' leave 3 of 12 credits.
                lblResumen.Text = "Mostrando: " & dt.Rows.Count & "    De un total de: " & totalCreditos
            End Using

        Catch ex As Exception
            ' Resets the flag here too, because an exception between raising and lowering it would
            ' otherwise leave every later reload and row selection blocked.
            cargando = False
            MessageBox.Show("Error al cargar: " & ex.Message, "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Counts credits limited only by the session's branch filter, with no parameters. Any error is
    ''' swallowed and yields 0, so a failed count shows as a total of 0 and doesn't abort the
    ''' listing.
    ''' </summary>
    Private Function ContarTodos(cn As MySqlConnection) As Integer
        Try
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM rh_creditos c JOIN empleadosreal e ON e.id = c.id_empleado_real WHERE 1 = 1 " &
                Sesion.FiltroSucursalSql("e.id_sucursal"), cn)
                Return Convert.ToInt32(cmd.ExecuteScalar)
            End Using
        Catch
            Return 0
        End Try
    End Function

    ' =========================================================
    '   EMPLEADO
    ' =========================================================
    Private Sub AsignarEmpleado(id As Integer)
        ' An id of 0 means the picker closed without a choice, and in that case the current
        ' employee is left untouched.
        If id = 0 Then Return
        ' idSeleccionado is not cleared here, so when a credit is loaded, picking an employee
        ' reassigns that credit on Actualizar rather than starting a new one.
        modComboSucursal.SeguirAlEmpleado(cboSucursal, id)
        idEmpleadoActual = id
        txtEmpleado.Text = NombreDeEmpleado(id)
    End Sub

    Private Function NombreDeEmpleado(id As Integer) As String
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' TRIM removes the spaces left by missing parts; for example, number "105", name
                ' "Ana" and a NULL surname give "105 Ana".
                Using cmd As New MySqlCommand("SELECT TRIM(CONCAT(IFNULL(numero_empleado,''),' ',IFNULL(nombre,''),' ',IFNULL(apellido,''))) FROM empleadosreal WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Dim r = cmd.ExecuteScalar
                    ' A missing employee, a NULL result or a failed query (through the Catch
                    ' below) all produce an empty string rather than an error.
                    Return If(r Is Nothing OrElse IsDBNull(r), "", r.ToString)
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ' =========================================================
    '   LIMPIAR
    ' =========================================================
    Private Sub Limpiar()
        ' Returns the form to insert mode. The type and discount-type combos keep their last
        ' choice, while every other capture field is reset.
        idSeleccionado = 0
        idEmpleadoActual = 0
        txtEmpleado.Clear() : txtNumero.Clear() : txtObservaciones.Clear()
        nudValor.Value = 0 : nudSaldoInicial.Value = 0 : nudSaldoActual.Value = 0
        dtpInicio.Value = Date.Today
        chkActivo.Checked = True
        btnGuardar.Enabled = True
        btnActualizar.Enabled = False
    End Sub

    ' =========================================================
    '   VALIDACIONES
    ' =========================================================
    Private Function Validar() As Boolean
        ' The checks run in this order and stop at the first one that fails, so the user sees one
        ' warning at a time.
        If idEmpleadoActual = 0 Then
            MessageBox.Show("Elige el empleado con ""Nuevo"" o con la lupa (F9).", "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If nudValor.Value <= 0 Then
            MessageBox.Show("El valor del descuento tiene que ser mayor que cero: " &
                "un crédito que descuenta 0 no descuenta nada.", "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        ' Only percentages are capped at 100; fixed amounts and VSM values are limited only by the
        ' control's Maximum.
        If cboTipoDescuento.Text = "PORCENTAJE" AndAlso nudValor.Value > 100 Then
            MessageBox.Show("Un porcentaje mayor a 100 dejaría al empleado sin sueldo. Revisa el valor.",
                            "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shared by INSERT and UPDATE, so every parameter name added here must appear in both SQL
    ''' texts. An empty credit number or empty observations is stored as NULL rather than an empty
    ''' string.
    ''' </summary>
    Private Sub Parametros(cmd As MySqlCommand)
        cmd.Parameters.AddWithValue("@emp", idEmpleadoActual)
        cmd.Parameters.AddWithValue("@tipo", cboTipo.Text)
        cmd.Parameters.AddWithValue("@num", If(txtNumero.Text.Trim <> "", CObj(txtNumero.Text.Trim), DBNull.Value))
        cmd.Parameters.AddWithValue("@td", cboTipoDescuento.Text)
        cmd.Parameters.AddWithValue("@val", nudValor.Value)
        cmd.Parameters.AddWithValue("@si", nudSaldoInicial.Value)
        cmd.Parameters.AddWithValue("@sa", nudSaldoActual.Value)
        ' .Date drops the time of day, so the stored start date is always midnight of the day
        ' picked.
        cmd.Parameters.AddWithValue("@ini", dtpInicio.Value.Date)
        cmd.Parameters.AddWithValue("@act", If(chkActivo.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@obs", If(txtObservaciones.Text.Trim <> "", CObj(txtObservaciones.Text.Trim), DBNull.Value))
    End Sub

    ' =========================================================
    '   CRUD
    ' =========================================================
    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        If Not Validar() Then Return
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand(
                    "INSERT INTO rh_creditos(id_empleado_real, tipo, numero_credito, tipo_descuento, " &
                    "valor_descuento, saldo_inicial, saldo_actual, fecha_inicio, activo, observaciones) " &
                    "VALUES(@emp, @tipo, @num, @td, @val, @si, @sa, @ini, @act, @obs)", cn)
                    ' idEmpleadoActual, read inside Parametros, is non-zero at this point because
                    ' Validar passed.
                    Parametros(cmd)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Reload first so the new credit appears, then clear. If the insert fails, the panel
            ' keeps what was typed so it can be retried.
            Cargar() : Limpiar()
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        ' idSeleccionado is set only when a grid row loads, so Actualizar has no effect until a
        ' credit has been picked.
        If idSeleccionado = 0 Then Return
        If Not Validar() Then Return
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand(
                    "UPDATE rh_creditos SET id_empleado_real=@emp, tipo=@tipo, numero_credito=@num, " &
                    "tipo_descuento=@td, valor_descuento=@val, saldo_inicial=@si, saldo_actual=@sa, " &
                    "fecha_inicio=@ini, activo=@act, observaciones=@obs, updated_at=NOW() WHERE id=@id", cn)
                    Parametros(cmd)
                    ' @id is added after the shared parameters and only here, since the INSERT has
                    ' no key.
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Cargar() : Limpiar()
        Catch ex As Exception
            MessageBox.Show("Error al actualizar: " & ex.Message, "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        Dim nombre As String = ""
        ' The picker is scoped to the current branch, and an id of 0 means it was cancelled.
        Dim id = BuscarEmpleadoForm.Elegir(Me, nombre, modComboSucursal.IdSeleccionado(cboSucursal))
        If id = 0 Then Return
        modComboSucursal.SeguirAlEmpleado(cboSucursal, id)
        ' The selection is cleared under the guard so that no credit is reloaded over the new
        ' capture.
        cargando = True : dgv.ClearSelection() : cargando = False
        ' Limpiar resets idEmpleadoActual to 0, so the chosen employee must be assigned after it
        ' and not before.
        Limpiar()
        idEmpleadoActual = id
        txtEmpleado.Text = nombre
        txtNumero.Focus()
    End Sub

    ''' <summary>
    ''' Loads the selected credit from the database rather than from the grid, because the grid
    ''' lacks fields such as the initial balance and observations.
    ''' </summary>
    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        If cargando Then Return
        ' Skips the event when no row is current or the id cell is empty, which happens when
        ' selection changes while the grid is being rebound or emptied.
        If dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.Cells("id").Value Is Nothing Then Return
        Dim idSel As Integer
        If Not Integer.TryParse(dgv.CurrentRow.Cells("id").Value.ToString, idSel) Then Return

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT * FROM rh_creditos WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", idSel)
                    Using r = cmd.ExecuteReader()
                        ' If the row no longer exists (for example, deleted since the last
                        ' reload), the panel and mode stay as they were.
                        If Not r.Read() Then Return
                        idSeleccionado = idSel
                        idEmpleadoActual = Convert.ToInt32(r("id_empleado_real"))
                        ' The employee text comes from the grid's "empleado" column (name and
                        ' surname only), so it differs from the number-prefixed text that
                        ' NombreDeEmpleado builds.
                        txtEmpleado.Text = Convert.ToString(dgv.CurrentRow.Cells("empleado").Value)
                        cboTipo.SelectedItem = r("tipo").ToString
                        txtNumero.Text = If(IsDBNull(r("numero_credito")), "", r("numero_credito").ToString)
                        cboTipoDescuento.SelectedItem = r("tipo_descuento").ToString
                        nudValor.Value = Convert.ToDecimal(r("valor_descuento"))
                        nudSaldoInicial.Value = Convert.ToDecimal(r("saldo_inicial"))
                        nudSaldoActual.Value = Convert.ToDecimal(r("saldo_actual"))
                        dtpInicio.Value = Convert.ToDateTime(r("fecha_inicio"))
                        chkActivo.Checked = Convert.ToInt32(r("activo")) = 1
                        txtObservaciones.Text = If(IsDBNull(r("observaciones")), "", r("observaciones").ToString)
                    End Using
                End Using
            End Using
            ' The form switches to update mode only after every field has loaded, so a failed load
            ' leaves the button state unchanged.
            btnGuardar.Enabled = False : btnActualizar.Enabled = True
        Catch ex As Exception
            MessageBox.Show("Error al cargar el crédito: " & ex.Message, "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
