' Keeps employee credit and withholding records in table rh_creditos through a form whose controls
' are all built in code: a capture panel on top and a filtered, read-only grid below. Load builds
' the controls, fills the branch combo, loads the grid and then clears the panel. Choosing a grid
' row fills the panel from the database and switches it to update mode, while Nuevo or the F9
' lookup picks an employee for a new record. The fields idSeleccionado and idEmpleadoActual decide
' which row and which employee a save writes. The cargando flag mutes reloads and selection
' handling while the code itself changes the combo or the grid. Every successful save reloads the
' grid and then clears the panel.
Option Strict On
Option Explicit On

Imports MySql.Data.MySqlClient

''' <summary>
''' Módulo de ADMINISTRACIÓN de créditos y retenciones: INFONAVIT, FONACOT
''' y pensión alimenticia. Captura y llevado de saldo.
''' 
''' IMPORTANTE: este control no aplica ningún descuento a la nómina — sólo
''' registra el crédito y su saldo.
'''
''' Filtro por sucursal del empleado (compartido con todo el sistema);
''' búsqueda dinámica; F9 = lupa del empleado; IDs solo en fondo.
''' </summary>
Partial Public Class rhCreditos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Id of the rh_creditos row loaded into the panel; 0 means none, and btnActualizar_Click
    ''' refuses to run in that case.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    Private idEmpleadoActual As Integer = 0
    ''' <summary>
    ''' Re-entry guard: while True, Cargar, the branch combo handler and dgv_SelectionChanged return
    ''' at once, so changes made by the code trigger no queries and do not overwrite the panel.
    ''' </summary>
    Private cargando As Boolean = False
    ''' <summary>
    ''' Overall count shown after "De un total de", refreshed on each Cargar.
    ''' </summary>
    Private totalCreditos As Integer = 0

#Region "Carga"

    ''' <summary>
    ''' Order matters: the controls must exist and be themed before the combo is filled and the grid
    ''' is bound, and Limpiar runs last to leave the panel in insert mode (Guardar on, Actualizar
    ''' off).
    ''' </summary>
    Private Sub rhCreditos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Preparar()
        TemaVisual.AplicarTema(Me)
        CargarSucursales()
        Cargar()
        Limpiar()
    End Sub

    Private Sub Preparar()
        Me.Text = "Créditos y retenciones (INFONAVIT / FONACOT)"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1080, 620)
        Me.MinimumSize = New Size(1080, 620)

        Dim grpC = New GroupBox() With {.Text = "Crédito", .Left = 15, .Top = 10, .Width = 1050, .Height = 190}
        Me.Controls.Add(grpC)

        grpC.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 15, .Top = 30, .AutoSize = True})
        cboSucursal.SetBounds(110, 27, 200, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        grpC.Controls.Add(cboSucursal)

        grpC.Controls.Add(New Label() With {.Text = "Empleado", .Left = 330, .Top = 30, .AutoSize = True})
        txtEmpleado.SetBounds(410, 27, 280, 22)
        txtEmpleado.ReadOnly = True
        grpC.Controls.Add(txtEmpleado)

        grpC.Controls.Add(New Label() With {.Text = "Tipo", .Left = 15, .Top = 62, .AutoSize = True})
        cboTipo.SetBounds(110, 59, 200, 22)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' These strings are stored unchanged in the tipo column and matched back through
        ' SelectedItem when a row is loaded, so a renamed item would no longer match existing
        ' rows.
        cboTipo.Items.AddRange(New Object() {"INFONAVIT", "FONACOT", "PENSION_ALIMENTICIA"})
        cboTipo.SelectedIndex = 0
        grpC.Controls.Add(cboTipo)

        grpC.Controls.Add(New Label() With {.Text = "Número", .Left = 330, .Top = 62, .AutoSize = True})
        txtNumero.SetBounds(410, 59, 200, 22)
        txtNumero.MaxLength = 30
        grpC.Controls.Add(txtNumero)

        grpC.Controls.Add(New Label() With {.Text = "Descuento", .Left = 15, .Top = 94, .AutoSize = True})
        cboTipoDescuento.SetBounds(110, 91, 200, 22)
        cboTipoDescuento.DropDownStyle = ComboBoxStyle.DropDownList
        ' The same strings go to tipo_descuento and are compared literally in ActualizarAyudaValor
        ' and Validar.
        cboTipoDescuento.Items.AddRange(New Object() {"CUOTA_FIJA", "PORCENTAJE", "VSM"})
        cboTipoDescuento.SelectedIndex = 0
        grpC.Controls.Add(cboTipoDescuento)

        grpC.Controls.Add(New Label() With {.Text = "Valor", .Left = 330, .Top = 94, .AutoSize = True})
        nudValor.SetBounds(410, 91, 110, 22)
        ' Four decimals fit VSM factors such as 1.5 and fractional percentages; the 100 limit for
        ' PORCENTAJE is enforced in Validar, not by Maximum.
        nudValor.DecimalPlaces = 4
        nudValor.Maximum = 1000000D
        grpC.Controls.Add(nudValor)
        lblAyudaValor.SetBounds(530, 94, 500, 20)
        lblAyudaValor.ForeColor = Color.DimGray
        grpC.Controls.Add(lblAyudaValor)

        grpC.Controls.Add(New Label() With {.Text = "Saldo inicial", .Left = 15, .Top = 126, .AutoSize = True})
        nudSaldoInicial.SetBounds(110, 123, 120, 22)
        nudSaldoInicial.DecimalPlaces = 2
        nudSaldoInicial.Maximum = 10000000D
        grpC.Controls.Add(nudSaldoInicial)

        grpC.Controls.Add(New Label() With {.Text = "Saldo actual", .Left = 250, .Top = 126, .AutoSize = True})
        nudSaldoActual.SetBounds(340, 123, 120, 22)
        nudSaldoActual.DecimalPlaces = 2
        nudSaldoActual.Maximum = 10000000D
        grpC.Controls.Add(nudSaldoActual)

        grpC.Controls.Add(New Label() With {.Text = "Desde", .Left = 480, .Top = 126, .AutoSize = True})
        dtpInicio.SetBounds(530, 123, 120, 22)
        dtpInicio.Format = DateTimePickerFormat.Short
        grpC.Controls.Add(dtpInicio)

        chkActivo.Text = "Activo"
        chkActivo.SetBounds(670, 124, 80, 22)
        chkActivo.Checked = True
        grpC.Controls.Add(chkActivo)

        grpC.Controls.Add(New Label() With {.Text = "Observaciones", .Left = 15, .Top = 158, .AutoSize = True})
        txtObservaciones.SetBounds(110, 155, 640, 22)
        txtObservaciones.MaxLength = 255
        grpC.Controls.Add(txtObservaciones)

        btnNuevo.Text = "Nuevo"
        btnNuevo.SetBounds(790, 27, 130, 28)
        btnGuardar.Text = "Guardar"
        btnGuardar.SetBounds(790, 61, 130, 28)
        btnActualizar.Text = "Actualizar"
        btnActualizar.SetBounds(790, 95, 130, 28)
        grpC.Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnActualizar})

        Me.Controls.Add(New Label() With {.Text = "Buscar", .Left = 15, .Top = 212, .AutoSize = True})
        txtBuscar.SetBounds(70, 208, 260, 22)
        Dim tt As New ToolTip()
        tt.SetToolTip(txtBuscar, "Empleado, tipo o número de crédito. Filtra conforme escribes.")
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
        ' Column Name and DataPropertyName both use the aliases of the SELECT in Cargar, so
        ' binding is by alias; the 0 width given for id is raised to 5 by Math.Max, and that
        ' column is hidden just below.
        For Each c In {New With {.N = "id", .T = "id", .W = 0},
                       New With {.N = "empleado", .T = "Empleado", .W = 240},
                       New With {.N = "tipo", .T = "Tipo", .W = 140},
                       New With {.N = "numero_credito", .T = "Número", .W = 130},
                       New With {.N = "descuento", .T = "Descuento", .W = 170},
                       New With {.N = "saldo_actual", .T = "Saldo", .W = 100},
                       New With {.N = "fecha_inicio", .T = "Desde", .W = 90},
                       New With {.N = "activo_texto", .T = "Activo", .W = 60}}
            dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = c.N, .HeaderText = c.T, .Width = Math.Max(c.W, 5), .DataPropertyName = c.N})
        Next
        ' The id column stays in the grid only so dgv_SelectionChanged can read the key of the
        ' current row.
        dgv.Columns("id").Visible = False
        dgv.Columns("fecha_inicio").DefaultCellStyle.Format = "dd/MM/yyyy"
        Me.Controls.Add(dgv)
        ' Cargar is passed as the reload callback; it reads txtBuscar itself, so the filter always
        ' comes from the box's current text.
        modBusquedaDinamica.Vincular(txtBuscar, dgv, AddressOf Cargar)

        ' The F9 lookup opens the employee search limited to the branch chosen in the combo and
        ' passes the chosen id to AsignarEmpleado.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtEmpleado, "Buscar empleado (F9)",
            Function() New BuscarEmpleadoForm("", modComboSucursal.IdSeleccionado(cboSucursal)),
            AddressOf AsignarEmpleado, Nothing)

        Me.Controls.Add(New Label() With {
            .Text = "El descuento todavía NO se aplica solo en la nómina: aquí se registra el crédito y su saldo. Engancharlo al cálculo va con su propia verificación — retener de más no se deshace con una disculpa.",
            .Left = 15, .Top = 588, .Width = 1050, .Height = 30, .ForeColor = Color.DimGray})

        ActualizarAyudaValor()
    End Sub

    ''' <summary>
    ''' El campo de valor cambia de significado según el tipo de descuento; así el
    ''' usuario no captura un porcentaje pensando que es pesos.
    ''' </summary>
    Private Sub ActualizarAyudaValor()
        ' Matches on the combo text: CUOTA_FIJA, like any text not listed, falls into Case Else
        ' and is shown as a fixed amount in pesos.
        Select Case cboTipoDescuento.Text
            Case "PORCENTAJE"
                lblAyudaValor.Text = "Porcentaje del salario (ej. 20 = 20%)"
            Case "VSM"
                lblAyudaValor.Text = "Veces salario mínimo mensual (ej. 1.5). Es como INFONAVIT expresa la mayoría de sus créditos."
            Case Else
                lblAyudaValor.Text = "Importe fijo por periodo, en pesos"
        End Select
    End Sub

    Private Sub cboTipoDescuento_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTipoDescuento.SelectedIndexChanged
        ActualizarAyudaValor()
    End Sub

#End Region

#Region "Datos"

    Private Sub CargarSucursales()
        ' Raised so the SelectedIndexChanged events fired while the combo is filled do not run
        ' Cargar early; Load calls Cargar explicitly afterwards.
        cargando = True
        modComboSucursal.CargarConTodas(cboSucursal, True)
        cargando = False
    End Sub

    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        If Not cargando Then Cargar()
    End Sub

    Private Sub Cargar()
        If cargando Then Exit Sub
        Dim buscar = txtBuscar.Text.Trim()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' WHERE 1 = 1 lets each optional filter be appended as its own AND clause. IFNULL
                ' around apellido keeps CONCAT from returning NULL for employees without a
                ' surname. The descuento column shows mode and value, e.g. "VSM 1.5000".
                Dim sql As String =
                    "SELECT c.id, CONCAT(e.nombre,' ',IFNULL(e.apellido,'')) AS empleado, c.tipo, " &
                    "IFNULL(c.numero_credito,'') AS numero_credito, " &
                    "CONCAT(c.tipo_descuento,' ',FORMAT(c.valor_descuento,4)) AS descuento, " &
                    "c.saldo_actual, c.fecha_inicio, IF(c.activo=1,'Sí','No') AS activo_texto " &
                    "FROM rh_creditos c JOIN empleadosreal e ON e.id = c.id_empleado_real " &
                    "WHERE 1 = 1 " & modComboSucursal.FiltroSql(cboSucursal, "e.id_sucursal", "@sucursalFiltro")
                If buscar <> "" Then
                    ' The trailing space in this clause keeps ORDER BY separated when it is
                    ' appended.
                    sql &= "AND (e.nombre LIKE @texto OR e.apellido LIKE @texto OR c.tipo LIKE @texto OR c.numero_credito LIKE @texto) "
                End If
                sql &= "ORDER BY c.activo DESC, e.nombre"
                Dim dt As New DataTable()
                Using da As New MySqlDataAdapter(sql, cn)
                    ' Binds the parameter used by the branch fragment built above from the same
                    ' combo.
                    modComboSucursal.AgregarParametro(da.SelectCommand, cboSucursal, "@sucursalFiltro")
                    If buscar <> "" Then
                        da.SelectCommand.Parameters.AddWithValue("@texto", "%" & buscar & "%")
                    End If
                    da.Fill(dt)
                End Using
                ' The total is taken on the same open connection and filtered only by the
                ' session's branch rule, not by the combo or the search text, so "Mostrando" can
                ' be smaller than the total.
                totalCreditos = ContarTodos(cn)
                ' Raised while rebinding so the SelectionChanged events from the new DataSource
                ' and ClearSelection do not load a row into the panel.
                cargando = True
                dgv.DataSource = dt
                dgv.ClearSelection()
                cargando = False
                lblResumen.Text = "Mostrando: " & dt.Rows.Count & "    De un total de: " & totalCreditos
            End Using
        Catch ex As Exception
            ' Lowered again here so an error after the flag was raised does not leave the form
            ' ignoring its events.
            cargando = False
            MessageBox.Show("Error al cargar: " & ex.Message, "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Any error returns 0, so a failed count shows a total of 0 without a message.
    ''' </summary>
    Private Function ContarTodos(cn As MySqlConnection) As Integer
        Try
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM rh_creditos c JOIN empleadosreal e ON e.id = c.id_empleado_real " &
                                            "WHERE 1 = 1 " & Sesion.FiltroSucursalSql("e.id_sucursal"), cn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        Catch
            Return 0
        End Try
    End Function

    Private Sub AsignarEmpleado(id As Integer)
        ' An id of 0 is treated as "no choice" and changes nothing.
        If id = 0 Then Exit Sub
        modComboSucursal.SeguirAlEmpleado(cboSucursal, id)
        ' idSeleccionado is kept, so if a row is loaded, the next Actualizar moves that credit to
        ' this employee; Nuevo, by contrast, clears the panel first.
        idEmpleadoActual = id
        txtEmpleado.Text = NombreDeEmpleado(id)
    End Sub

    Private Function NombreDeEmpleado(id As Integer) As String
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' TRIM removes the leading space left when numero_empleado is null, giving e.g.
                ' "Ana López" rather than " Ana López".
                Using cmd As New MySqlCommand("SELECT TRIM(CONCAT(IFNULL(numero_empleado,''),' ',IFNULL(nombre,''),' ',IFNULL(apellido,''))) FROM empleadosreal WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Dim r = cmd.ExecuteScalar()
                    ' An id with no row gives Nothing, returned as an empty name; errors also give
                    ' "".
                    Return If(r Is Nothing OrElse IsDBNull(r), "", r.ToString())
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

#End Region

#Region "Captura"

    ''' <summary>
    ''' Returns the panel to insert mode; cboTipo and cboTipoDescuento are not reset, so the last
    ''' chosen types remain.
    ''' </summary>
    Private Sub Limpiar()
        idSeleccionado = 0
        idEmpleadoActual = 0
        txtEmpleado.Clear()
        txtNumero.Clear()
        txtObservaciones.Clear()
        nudValor.Value = 0
        nudSaldoInicial.Value = 0
        nudSaldoActual.Value = 0
        dtpInicio.Value = Date.Today
        chkActivo.Checked = True
        btnGuardar.Enabled = True
        btnActualizar.Enabled = False
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure. A PORCENTAJE value of 150 is rejected,
    ''' while a VSM or CUOTA_FIJA value of 150 passes, because the 100 limit applies to percentages
    ''' only.
    ''' </summary>
    Private Function Validar() As Boolean
        If idEmpleadoActual = 0 Then
            MessageBox.Show("Elige el empleado con ""Nuevo"" o con la lupa (F9).", "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        If nudValor.Value <= 0 Then
            MessageBox.Show("El valor del descuento tiene que ser mayor que cero: un crédito que descuenta 0 no descuenta nada.", "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        If cboTipoDescuento.Text = "PORCENTAJE" AndAlso nudValor.Value > 100D Then
            MessageBox.Show("Un porcentaje mayor a 100 dejaría al empleado sin sueldo. Revisa el valor.", "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shared by insert and update so both write the same columns from the panel. An empty number
    ''' or empty observations is stored as NULL, the start date without its time, and activo as 1 or
    ''' 0. Saldo actual is saved as typed and is not derived from saldo inicial.
    ''' </summary>
    Private Sub Parametros(cmd As MySqlCommand)
        cmd.Parameters.AddWithValue("@emp", idEmpleadoActual)
        cmd.Parameters.AddWithValue("@tipo", cboTipo.Text)
        cmd.Parameters.AddWithValue("@num", If(txtNumero.Text.Trim() = "", CObj(DBNull.Value), CObj(txtNumero.Text.Trim())))
        cmd.Parameters.AddWithValue("@td", cboTipoDescuento.Text)
        cmd.Parameters.AddWithValue("@val", nudValor.Value)
        cmd.Parameters.AddWithValue("@si", nudSaldoInicial.Value)
        cmd.Parameters.AddWithValue("@sa", nudSaldoActual.Value)
        cmd.Parameters.AddWithValue("@ini", dtpInicio.Value.Date)
        cmd.Parameters.AddWithValue("@act", If(chkActivo.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@obs", If(txtObservaciones.Text.Trim() = "", CObj(DBNull.Value), CObj(txtObservaciones.Text.Trim())))
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        If Not Validar() Then Exit Sub
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("INSERT INTO rh_creditos(id_empleado_real, tipo, numero_credito, tipo_descuento, valor_descuento, " &
                                              "saldo_inicial, saldo_actual, fecha_inicio, activo, observaciones) " &
                                              "VALUES(@emp, @tipo, @num, @td, @val, @si, @sa, @ini, @act, @obs)", cn)
                    Parametros(cmd)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Cargar runs before Limpiar; it clears the grid selection under cargando, and Limpiar
            ' then resets the panel to insert mode.
            Cargar()
            Limpiar()
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        ' Checks idSeleccionado in addition to the button state so an update never runs with WHERE
        ' id=0.
        If idSeleccionado = 0 OrElse Not Validar() Then Exit Sub
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' updated_at is set by the server clock; the WHERE on id limits the change to the
                ' loaded row.
                Using cmd As New MySqlCommand("UPDATE rh_creditos SET id_empleado_real=@emp, tipo=@tipo, numero_credito=@num, tipo_descuento=@td, " &
                                              "valor_descuento=@val, saldo_inicial=@si, saldo_actual=@sa, fecha_inicio=@ini, activo=@act, " &
                                              "observaciones=@obs, updated_at=NOW() WHERE id=@id", cn)
                    Parametros(cmd)
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Cargar()
            Limpiar()
        Catch ex As Exception
            MessageBox.Show("Error al actualizar: " & ex.Message, "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        Dim nombre As String = ""
        ' Elegir returns the chosen id and fills nombre through the by-reference argument; 0 means
        ' the search was closed without a choice.
        Dim idEmp As Integer = BuscarEmpleadoForm.Elegir(Me, nombre, modComboSucursal.IdSeleccionado(cboSucursal))
        If idEmp = 0 Then Exit Sub
        modComboSucursal.SeguirAlEmpleado(cboSucursal, idEmp)
        ' ClearSelection runs under cargando so its SelectionChanged does not reload a row.
        ' Limpiar must run before idEmpleadoActual is set because it zeroes that field, and its
        ' zeroing of idSeleccionado makes the next save an insert.
        cargando = True
        dgv.ClearSelection()
        cargando = False
        Limpiar()
        idEmpleadoActual = idEmp
        txtEmpleado.Text = nombre
        txtNumero.Focus()
    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        ' Returns without work while loading, with no current row, or when the id cell is empty or
        ' not an integer.
        If cargando OrElse dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.Cells("id").Value Is Nothing Then Exit Sub
        Dim id As Integer = 0
        If Not Integer.TryParse(dgv.CurrentRow.Cells("id").Value.ToString(), id) Then Exit Sub
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT * FROM rh_creditos WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        ' If the row no longer exists, the sub exits with the panel and the button
                        ' mode unchanged.
                        If Not dr.Read() Then Exit Sub
                        idSeleccionado = id
                        idEmpleadoActual = Convert.ToInt32(dr("id_empleado_real"))
                        ' The name is taken from the grid cell, so it matches the listing format
                        ' rather than NombreDeEmpleado's format, which also shows the employee
                        ' number.
                        txtEmpleado.Text = Convert.ToString(dgv.CurrentRow.Cells("empleado").Value)
                        cboTipo.SelectedItem = dr("tipo").ToString()
                        txtNumero.Text = If(IsDBNull(dr("numero_credito")), "", dr("numero_credito").ToString())
                        cboTipoDescuento.SelectedItem = dr("tipo_descuento").ToString()
                        ' NumericUpDown raises an exception for values outside Minimum..Maximum
                        ' (for example negatives, since Minimum stays 0); that lands in the Catch
                        ' below, leaving some fields filled and the mode unchanged.
                        nudValor.Value = Convert.ToDecimal(dr("valor_descuento"))
                        nudSaldoInicial.Value = Convert.ToDecimal(dr("saldo_inicial"))
                        nudSaldoActual.Value = Convert.ToDecimal(dr("saldo_actual"))
                        dtpInicio.Value = Convert.ToDateTime(dr("fecha_inicio"))
                        chkActivo.Checked = Convert.ToInt32(dr("activo")) = 1
                        txtObservaciones.Text = If(IsDBNull(dr("observaciones")), "", dr("observaciones").ToString())
                    End Using
                End Using
            End Using
            ' Update mode is switched on only after every field has loaded without error.
            btnGuardar.Enabled = False
            btnActualizar.Enabled = True
        Catch ex As Exception
            MessageBox.Show("Error al cargar el crédito: " & ex.Message, "Créditos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
