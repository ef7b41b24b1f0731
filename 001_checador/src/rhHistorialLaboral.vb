' A Windows form that keeps an employee's dated work history in MySQL: daily salary with its
' integrated salary (SDI/SBC), job and boss assignments, and pending IMSS salary-change movements.
' An employee is picked either through the button or through the search button, which sets
' idEmpleado and calls CargarHistorial to fill the three tab grids. Saving a salary or an
' assignment runs inside one transaction: it checks that the new start date falls after the open
' row's start, closes that open row on the previous day, and inserts the new row. The IMSS button
' reads the open salary row and writes a PENDIENTE movement from it. idEmpleado is the shared
' state, and while it is 0 every load and save does nothing or stops with a message.
Imports MySql.Data.MySqlClient

Public Class rhHistorialLaboral
    ''' <summary>
    ''' Stays 0 until an employee is chosen; every save handler and CargarHistorial test it first.
    ''' Only btnElegirEmpleado_Click and AsignarEmpleado set it.
    ''' </summary>
    Private idEmpleado As Integer = 0

    ''' <summary>
    ''' Preparar runs first so the combos and grids are placed before the branch and catalog loads
    ''' bind data to them.
    ''' </summary>
    Private Sub rhHistorialLaboral_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Preparar()
        TemaVisual.AplicarTema(Me)
        CargarSucursales()
        CargarCatalogos()
    End Sub

    ''' <summary>
    ''' The whole layout is built in code with fixed pixel positions, so moving one control means
    ''' checking its neighbours' coordinates as well. The tabs are added in the order salary,
    ''' assignment, IMSS.
    ''' </summary>
    Private Sub Preparar()
        Me.Text = "Historial laboral (puesto, salario e IMSS)"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1080, 640)
        Me.MinimumSize = New Size(1080, 640)

        Me.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 20, .Top = 18, .AutoSize = True})
        cboSucursal.SetBounds(90, 15, 220, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboSucursal)

        Me.Controls.Add(New Label() With {.Text = "Empleado", .Left = 330, .Top = 18, .AutoSize = True})
        txtEmpleado.SetBounds(410, 15, 330, 22)
        txtEmpleado.ReadOnly = True
        Me.Controls.Add(txtEmpleado)
        btnElegirEmpleado.Text = "Elegir empleado..."
        btnElegirEmpleado.SetBounds(780, 13, 140, 26)
        Me.Controls.Add(btnElegirEmpleado)

        ' The factory builds the search form with an empty filter and with the branch selected
        ' when the search opens. The chosen id goes to AsignarEmpleado, so this path and the
        ' button end in the same state.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtEmpleado, "Buscar empleado (F9)",
            Function() New BuscarEmpleadoForm("", modComboSucursal.IdSeleccionado(cboSucursal)),
            Sub(id) AsignarEmpleado(id), Nothing)

        pestanas.SetBounds(15, 50, 1050, 575)
        Me.Controls.Add(pestanas)
        pestanas.TabPages.Add(TabSalarios())
        pestanas.TabPages.Add(TabAdscripcion())
        pestanas.TabPages.Add(TabImss())
    End Sub

    ' --- Pestaña 1: salarios (SBC) ---
    Private Function TabSalarios() As TabPage
        Dim t As New TabPage("Salario y SBC")
        Dim g As New GroupBox() With {.Text = "Nuevo salario", .Left = 10, .Top = 10, .Width = 1020, .Height = 130}
        t.Controls.Add(g)

        g.Controls.Add(New Label() With {.Text = "Salario diario", .Left = 15, .Top = 30, .AutoSize = True})
        nudSalarioDiario.SetBounds(110, 27, 110, 22)
        nudSalarioDiario.DecimalPlaces = 2
        ' The range is 0 to 100000 with two decimals. A value of 0 is allowed here, but
        ' btnGuardarSalario_Click rejects it.
        nudSalarioDiario.Maximum = 100000
        g.Controls.Add(nudSalarioDiario)

        g.Controls.Add(New Label() With {.Text = "Aguinaldo (días)", .Left = 245, .Top = 30, .AutoSize = True})
        nudDiasAguinaldo.SetBounds(355, 27, 60, 22)
        nudDiasAguinaldo.Maximum = 365
        ' Setting Value raises ValueChanged, which Recalcular handles, so lblCalculo already holds
        ' a formula text with a salary of 0 while the tab is being built. The same happens on the
        ' two settings below.
        nudDiasAguinaldo.Value = 15
        g.Controls.Add(nudDiasAguinaldo)

        g.Controls.Add(New Label() With {.Text = "Vacaciones (días)", .Left = 435, .Top = 30, .AutoSize = True})
        nudDiasVac.SetBounds(550, 27, 60, 22)
        nudDiasVac.Maximum = 60
        nudDiasVac.Value = 12
        g.Controls.Add(nudDiasVac)

        g.Controls.Add(New Label() With {.Text = "Prima vac. %", .Left = 630, .Top = 30, .AutoSize = True})
        nudPrimaVac.SetBounds(720, 27, 70, 22)
        nudPrimaVac.DecimalPlaces = 2
        nudPrimaVac.Maximum = 100
        nudPrimaVac.Value = 25
        g.Controls.Add(nudPrimaVac)

        lblCalculo.SetBounds(15, 60, 990, 20)
        lblCalculo.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
        g.Controls.Add(lblCalculo)

        g.Controls.Add(New Label() With {.Text = "Vigente desde", .Left = 15, .Top = 95, .AutoSize = True})
        dtpDesdeSalario.SetBounds(110, 92, 120, 22)
        dtpDesdeSalario.Format = DateTimePickerFormat.Short
        g.Controls.Add(dtpDesdeSalario)

        g.Controls.Add(New Label() With {.Text = "Motivo", .Left = 245, .Top = 95, .AutoSize = True})
        cboMotivo.SetBounds(300, 92, 200, 22)
        cboMotivo.DropDownStyle = ComboBoxStyle.DropDownList
        ' SelectedIndex 0 makes ALTA the default, so cboMotivo.Text is never empty when it is
        ' stored in rh_salarios.motivo.
        cboMotivo.Items.AddRange(New Object() {"ALTA", "AUMENTO", "PROMOCION", "REVISION_BIMESTRAL", "AJUSTE_LEY", "OTRO"})
        cboMotivo.SelectedIndex = 0
        g.Controls.Add(cboMotivo)

        btnGuardarSalario.Text = "Registrar salario"
        btnGuardarSalario.SetBounds(520, 90, 160, 28)
        g.Controls.Add(btnGuardarSalario)

        dgvSalarios.SetBounds(10, 150, 1020, 380)
        ' AutoGenerateColumns is off and cells bind by DataPropertyName, so these first names must
        ' match the column names or aliases in the salary SELECT of CargarHistorial, or the column
        ' stays blank.
        PrepararGrid(dgvSalarios, {("salario_diario", "Diario", 90), ("salario_diario_integrado", "SDI/SBC", 90),
            ("factor_integracion", "Factor", 90), ("vigencia_desde", "Desde", 100), ("vigencia_hasta", "Hasta", 100),
            ("motivo", "Motivo", 150), ("usuario", "Capturó", 120)})
        t.Controls.Add(dgvSalarios)
        Return t
    End Function

    ' --- Pestaña 2: adscripción (puesto y jefe) ---
    Private Function TabAdscripcion() As TabPage
        Dim t As New TabPage("Puesto y jefe")
        Dim g As New GroupBox() With {.Text = "Nueva adscripción", .Left = 10, .Top = 10, .Width = 1020, .Height = 100}
        t.Controls.Add(g)

        g.Controls.Add(New Label() With {.Text = "Puesto", .Left = 15, .Top = 30, .AutoSize = True})
        cboPuesto.SetBounds(90, 27, 240, 22)
        cboPuesto.DropDownStyle = ComboBoxStyle.DropDownList
        g.Controls.Add(cboPuesto)

        g.Controls.Add(New Label() With {.Text = "Jefe", .Left = 350, .Top = 30, .AutoSize = True})
        cboJefe.SetBounds(400, 27, 240, 22)
        cboJefe.DropDownStyle = ComboBoxStyle.DropDownList
        g.Controls.Add(cboJefe)

        g.Controls.Add(New Label() With {.Text = "Desde", .Left = 665, .Top = 30, .AutoSize = True})
        dtpDesdeAdsc.SetBounds(715, 27, 120, 22)
        dtpDesdeAdsc.Format = DateTimePickerFormat.Short
        g.Controls.Add(dtpDesdeAdsc)

        g.Controls.Add(New Label() With {.Text = "Motivo", .Left = 15, .Top = 62, .AutoSize = True})
        txtMotivoAdsc.SetBounds(90, 59, 550, 22)
        ' Limits the reason typed here to 160 characters; a blank reason is saved as NULL in
        ' btnGuardarAdsc_Click.
        txtMotivoAdsc.MaxLength = 160
        g.Controls.Add(txtMotivoAdsc)

        btnGuardarAdsc.Text = "Registrar cambio"
        btnGuardarAdsc.SetBounds(715, 57, 160, 28)
        g.Controls.Add(btnGuardarAdsc)

        dgvAdscripciones.SetBounds(10, 120, 1020, 410)
        PrepararGrid(dgvAdscripciones, {("puesto", "Puesto", 200), ("jefe", "Jefe", 200),
            ("vigencia_desde", "Desde", 100), ("vigencia_hasta", "Hasta", 100), ("motivo", "Motivo", 280),
            ("usuario", "Capturó", 120)})
        t.Controls.Add(dgvAdscripciones)
        Return t
    End Function

    ' --- Pestaña 3: movimientos IMSS ---
    Private Function TabImss() As TabPage
        Dim t As New TabPage("Movimientos IMSS")
        ' The button only creates a pending row from the current open salary; it never sends
        ' anything.
        btnGenerarImss.Text = "Generar movimiento de modificación de salario"
        btnGenerarImss.SetBounds(10, 15, 330, 28)
        t.Controls.Add(btnGenerarImss)
        t.Controls.Add(New Label() With {.Text = "Un cambio de SBC obliga a avisar al IMSS. Aquí se deja el movimiento PENDIENTE; el envío por IDSE es un paso aparte y manual.", .Left = 350, .Top = 20, .Width = 660, .Height = 30, .ForeColor = Color.DimGray})
        dgvImss.SetBounds(10, 55, 1020, 475)
        PrepararGrid(dgvImss, {("tipo", "Tipo", 180), ("fecha_movimiento", "Fecha", 100),
            ("sbc", "SBC", 100), ("tipo_salario", "Salario", 100), ("estado", "Estado", 110)})
        t.Controls.Add(dgvImss)
        Return t
    End Function

    ''' <summary>
    ''' Each tuple is (name, header, width). The name serves both as the column key and as the
    ''' DataPropertyName, so one string ties the column to the query field.
    ''' </summary>
    Private Sub PrepararGrid(g As DataGridView, columnas As (String, String, Integer)())
        g.AllowUserToAddRows = False
        g.AllowUserToDeleteRows = False
        g.ReadOnly = True
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.MultiSelect = False
        g.RowHeadersVisible = False
        g.AutoGenerateColumns = False
        g.Columns.Clear()
        For Each c In columnas
            g.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = c.Item1, .HeaderText = c.Item2, .Width = c.Item3, .DataPropertyName = c.Item1})
        Next
        ' The date format is applied only to the columns that the grid actually has. For example,
        ' the IMSS grid gets it only on fecha_movimiento.
        For Each f In {"vigencia_desde", "vigencia_hasta", "fecha_movimiento"}
            If g.Columns.Contains(f) Then g.Columns(f).DefaultCellStyle.Format = "dd/MM/yyyy"
        Next
    End Sub

    Private Sub CargarSucursales()
        modComboSucursal.CargarConTodas(cboSucursal, True)
    End Sub

    ''' <summary>
    ''' Both catalogs share one connection. If either query fails, one message covers both and the
    ''' combos stay without a data source, which the (If(..., 0)) in btnGuardarAdsc_Click absorbs.
    ''' </summary>
    Private Sub CargarCatalogos()
        Try
            Using c As MySqlConnection = variables.ObtenerConexion()
                c.Open()
                Using da As New MySqlDataAdapter("SELECT id, descripcion FROM puestos_empleado WHERE activo=1 ORDER BY descripcion", c)
                    Dim t As New DataTable()
                    da.Fill(t)
                    Dim nuevo As DataRow = t.NewRow()
                    ' The placeholder row with id 0 goes to index 0 before binding, so it is the
                    ' default selection. btnGuardarAdsc_Click turns id 0 into NULL.
                    nuevo("id") = 0 : nuevo("descripcion") = "(sin puesto)"
                    t.Rows.InsertAt(nuevo, 0)
                    cboPuesto.DisplayMember = "descripcion" : cboPuesto.ValueMember = "id" : cboPuesto.DataSource = t
                End Using
                ' The inner join keeps only bosses with a matching employee row. IFNULL on the
                ' surname stops MySQL CONCAT from turning the whole name NULL when the surname is
                ' missing.
                Using da As New MySqlDataAdapter("SELECT j.id, CONCAT(e.nombre,' ',IFNULL(e.apellido,'')) AS jefe FROM jefes j JOIN empleadosreal e ON e.id = j.id_empleado ORDER BY e.nombre", c)
                    Dim t As New DataTable()
                    da.Fill(t)
                    Dim nuevo As DataRow = t.NewRow()
                    nuevo("id") = 0 : nuevo("jefe") = "(sin jefe)"
                    t.Rows.InsertAt(nuevo, 0)
                    cboJefe.DisplayMember = "jefe" : cboJefe.ValueMember = "id" : cboJefe.DataSource = t
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar los catálogos: " & ex.Message, "Historial", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#Region "Selección de empleado"

    ''' <summary>
    ''' A returned id of 0 means nothing was chosen, and the current employee and grids stay as they
    ''' were.
    ''' </summary>
    Private Sub btnElegirEmpleado_Click(sender As Object, e As EventArgs) Handles btnElegirEmpleado.Click
        Dim texto As String = ""
        Dim id As Integer = BuscarEmpleadoForm.Elegir(Me, texto, modComboSucursal.IdSeleccionado(cboSucursal))
        If id = 0 Then Return
        modComboSucursal.SeguirAlEmpleado(cboSucursal, id)
        idEmpleado = id
        txtEmpleado.Text = texto
        CargarHistorial()
    End Sub

    ''' <summary>
    ''' Mirrors btnElegirEmpleado_Click for the search-button path, but gets the display text from
    ''' NombreDeEmpleado instead of from the picker.
    ''' </summary>
    Private Sub AsignarEmpleado(id As Integer)
        If id = 0 Then Return
        modComboSucursal.SeguirAlEmpleado(cboSucursal, id)
        idEmpleado = id
        txtEmpleado.Text = NombreDeEmpleado(id)
        CargarHistorial()
    End Sub

    Private Function NombreDeEmpleado(id As Integer) As String
        Try
            Using c As MySqlConnection = variables.ObtenerConexion()
                c.Open()
                ' TRIM removes the leading space left when numero_empleado is NULL. For example,
                ' NULL number, name Ana, and surname Ruiz give "Ana Ruiz".
                Using cmd As New MySqlCommand("SELECT TRIM(CONCAT(IFNULL(numero_empleado,''),' ',IFNULL(nombre,''),' ',IFNULL(apellido,''))) FROM empleadosreal WHERE id=@id", c)
                    cmd.Parameters.AddWithValue("@id", id)
                    Dim r As Object = cmd.ExecuteScalar()
                    Return If(r Is Nothing OrElse IsDBNull(r), "", r.ToString())
                End Using
            End Using
        Catch
            ' Any database error leaves the text box blank rather than stopping the selection;
            ' idEmpleado is still set by the caller.
            Return ""
        End Try
    End Function
#End Region

#Region "Carga del historial"

    ''' <summary>
    ''' Runs three queries on one connection, each filtered by idEmpleado and sorted newest first,
    ''' so the open row (vigencia_hasta NULL) normally appears at the top of each grid.
    ''' </summary>
    Private Sub CargarHistorial()
        If idEmpleado = 0 Then Return
        Try
            Using c As MySqlConnection = variables.ObtenerConexion()
                c.Open()
                ' IFNULL on usuario keeps the grid cell empty instead of showing DBNull for rows
                ' with no user recorded.
                Using da As New MySqlDataAdapter("SELECT salario_diario, salario_diario_integrado, factor_integracion, vigencia_desde, vigencia_hasta, motivo, IFNULL(usuario,'') AS usuario FROM rh_salarios WHERE id_empleado_real=@e ORDER BY vigencia_desde DESC", c)
                    da.SelectCommand.Parameters.AddWithValue("@e", idEmpleado)
                    Dim t As New DataTable()
                    da.Fill(t)
                    dgvSalarios.DataSource = t
                End Using
                ' The LEFT JOINs keep assignments whose job or boss is NULL and label them with
                ' the same placeholder texts the catalog combos use.
                Using da As New MySqlDataAdapter("SELECT IFNULL(p.descripcion,'(sin puesto)') AS puesto, IFNULL(CONCAT(ej.nombre,' ',IFNULL(ej.apellido,'')),'(sin jefe)') AS jefe, a.vigencia_desde, a.vigencia_hasta, IFNULL(a.motivo,'') AS motivo, IFNULL(a.usuario,'') AS usuario FROM rh_adscripciones a LEFT JOIN puestos_empleado p ON p.id = a.id_puesto LEFT JOIN jefes j ON j.id = a.id_jefe LEFT JOIN empleadosreal ej ON ej.id = j.id_empleado WHERE a.id_empleado_real=@e ORDER BY a.vigencia_desde DESC", c)
                    da.SelectCommand.Parameters.AddWithValue("@e", idEmpleado)
                    Dim t As New DataTable()
                    da.Fill(t)
                    dgvAdscripciones.DataSource = t
                End Using
                Using da As New MySqlDataAdapter("SELECT tipo, fecha_movimiento, sbc, tipo_salario, estado FROM rh_imss_movimientos WHERE id_empleado_real=@e ORDER BY fecha_movimiento DESC", c)
                    da.SelectCommand.Parameters.AddWithValue("@e", idEmpleado)
                    Dim t As New DataTable()
                    da.Fill(t)
                    dgvImss.DataSource = t
                End Using
            End Using
            ' Refreshes the formula label after the grids load; it uses the current control
            ' values, not the loaded rows.
            ActualizarCalculo()
        Catch ex As Exception
            MessageBox.Show("Error al cargar el historial: " & ex.Message, "Historial", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Factor de integración: (365 + aguinaldo + vacaciones*prima%) / 365.
    ' El SDI/SBC es el salario diario multiplicado por ese factor.
    Private Sub ActualizarCalculo()
        ' With the defaults of 15, 12, and 25%, the factor is (365 + 15 + 12 × 25/100) / 365 =
        ' 383/365 = 1.049315. A daily salary of 300 then gives 300 × 1.0493150685 = 314.7945,
        ' rounded to 314.79.
        Dim factor As Decimal = (365D + nudDiasAguinaldo.Value + nudDiasVac.Value * nudPrimaVac.Value / 100D) / 365D
        Dim sdi As Decimal = Math.Round(nudSalarioDiario.Value * factor, 2)
        ' The factor is shown rounded to 6 decimals, and the SDI uses the current culture's
        ' currency format.
        lblCalculo.Text = "Factor de integración = (365 + " & nudDiasAguinaldo.Value & " + " & nudDiasVac.Value & " × " & nudPrimaVac.Value & "%) / 365 = " & Math.Round(factor, 6).ToString() & "      →      SDI / SBC = " & sdi.ToString("C2")
    End Sub

    ''' <summary>
    ''' All four inputs of the formula share this handler, so the label follows every change,
    ''' including the ones made while the form is being built.
    ''' </summary>
    Private Sub Recalcular(sender As Object, e As EventArgs) Handles nudSalarioDiario.ValueChanged, nudDiasAguinaldo.ValueChanged, nudDiasVac.ValueChanged, nudPrimaVac.ValueChanged
        ActualizarCalculo()
    End Sub
#End Region

    ' --- Registrar un nuevo salario: cierra el vigente y abre el nuevo ---
    Private Sub btnGuardarSalario_Click(sender As Object, e As EventArgs) Handles btnGuardarSalario.Click
        If idEmpleado = 0 Then
            MessageBox.Show("Selecciona un empleado.", "Historial", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The NumericUpDown cannot go below 0, so this check in practice rejects exactly 0.
        If nudSalarioDiario.Value <= 0 Then
            MessageBox.Show("Captura el salario diario.", "Historial", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Repeats the formula of ActualizarCalculo so that the stored SDI equals the one shown; a
        ' change to the formula must be made in both places.
        Dim factor As Decimal = (365D + nudDiasAguinaldo.Value + nudDiasVac.Value * nudPrimaVac.Value / 100D) / 365D
        Dim sdi As Decimal = Math.Round(nudSalarioDiario.Value * factor, 2)
        ' .Date drops the time of day, so the start date compares and subtracts as a whole day in
        ' SQL.
        Dim desde As Date = dtpDesdeSalario.Value.Date
        Try
            Using c As MySqlConnection = variables.ObtenerConexion()
                c.Open()
                ' The check, the close, and the insert share one transaction. If the INSERT
                ' throws, the transaction is disposed without Commit and rolled back, so the open
                ' row is not left closed with no successor.
                Using tr = c.BeginTransaction()
                    ' Sin solapes hacia atrás: la vigencia nueva debe ir después del inicio del salario vigente.
                    If Not VigenciaPosteriorALaAbierta(c, tr, "rh_salarios", "El salario vigente", desde) Then Return
                    ' Ends the open row the day before the new start. For example, a new start of
                    ' 15/04 sets vigencia_hasta to 14/04. For a first salary, no row matches.
                    Using cmd As New MySqlCommand("UPDATE rh_salarios SET vigencia_hasta=DATE_SUB(@d, INTERVAL 1 DAY) WHERE id_empleado_real=@e AND vigencia_hasta IS NULL", c, tr)
                        cmd.Parameters.AddWithValue("@d", desde)
                        cmd.Parameters.AddWithValue("@e", idEmpleado)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' vigencia_hasta is not in the column list; the open salary is later found by
                    ' vigencia_hasta IS NULL in the closing UPDATE and in btnGenerarImss_Click.
                    Using cmd As New MySqlCommand("INSERT INTO rh_salarios(id_empleado_real, salario_diario, salario_diario_integrado, factor_integracion, vigencia_desde, motivo, usuario) VALUES(@e, @sd, @sdi, @f, @d, @m, @u)", c, tr)
                        cmd.Parameters.AddWithValue("@e", idEmpleado)
                        cmd.Parameters.AddWithValue("@sd", nudSalarioDiario.Value)
                        cmd.Parameters.AddWithValue("@sdi", sdi)
                        ' Only the stored factor is rounded, to 6 places; the SDI above was
                        ' computed from the unrounded factor.
                        cmd.Parameters.AddWithValue("@f", Math.Round(factor, 6))
                        cmd.Parameters.AddWithValue("@d", desde)
                        cmd.Parameters.AddWithValue("@m", cboMotivo.Text)
                        ' An empty string is stored when no user name is available.
                        cmd.Parameters.AddWithValue("@u", If(Sesion.NombreUsuarioActual, ""))
                        cmd.ExecuteNonQuery()
                    End Using
                    tr.Commit()
                End Using
            End Using
            ' Reloads after the commit, so the grids show the closed row and the new open one.
            CargarHistorial()
        Catch ex As Exception
            MessageBox.Show("Error al registrar el salario: " & ex.Message, "Historial", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' False, with the transaction rolled back and a warning shown, when the open row of tabla
    ''' (vigencia_hasta NULL) starts on or after desde.
    ''' </summary>
    Private Function VigenciaPosteriorALaAbierta(c As MySqlConnection, tr As MySqlTransaction, tabla As String, vigente As String, desde As Date) As Boolean
        ' The table name is concatenated into the SQL and comes only from the two callers'
        ' literals. ExecuteScalar reads just the first open row returned.
        Using cmd As New MySqlCommand("SELECT vigencia_desde FROM " & tabla & " WHERE id_empleado_real=@e AND vigencia_hasta IS NULL", c, tr)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            Dim ult = cmd.ExecuteScalar()
            ' With no open row (the first one), there is nothing to compare against, and the
            ' caller's UPDATE changes no rows.
            If ult IsNot Nothing AndAlso Not IsDBNull(ult) Then
                ' An equal date is rejected too. If the open row starts 10/03, a new start of
                ' 10/03 would close it on 09/03, before its own start. A start of 11/03 closes it
                ' on 10/03.
                If Convert.ToDateTime(ult) >= desde Then
                    ' The rollback happens here, so the caller must return at once without
                    ' touching tr.
                    tr.Rollback()
                    MessageBox.Show(vigente & " empieza el " & Convert.ToDateTime(ult).ToString("dd/MM/yyyy") & ". La nueva vigencia tiene que ser posterior.", "Historial", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            End If
        End Using
        Return True
    End Function

    ' --- Registrar un movimiento de puesto/jefe ---
    Private Sub btnGuardarAdsc_Click(sender As Object, e As EventArgs) Handles btnGuardarAdsc.Click
        If idEmpleado = 0 Then
            MessageBox.Show("Selecciona un empleado.", "Historial", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' As for salaries, only the calendar date is kept, so the DATE_SUB below gives exactly the
        ' previous day.
        Dim desde As Date = dtpDesdeAdsc.Value.Date
        Try
            Using c As MySqlConnection = variables.ObtenerConexion()
                c.Open()
                Using tr = c.BeginTransaction()
                    ' Sin solapes hacia atrás: la vigencia nueva debe ir después del inicio de la adscripción vigente.
                    If Not VigenciaPosteriorALaAbierta(c, tr, "rh_adscripciones", "La adscripción vigente", desde) Then Return
                    ' Same closing rule as for salaries: the open assignment ends the day before
                    ' desde, and on the first assignment nothing is updated.
                    Using cmd As New MySqlCommand("UPDATE rh_adscripciones SET vigencia_hasta=DATE_SUB(@d, INTERVAL 1 DAY) WHERE id_empleado_real=@e AND vigencia_hasta IS NULL", c, tr)
                        cmd.Parameters.AddWithValue("@d", desde)
                        cmd.Parameters.AddWithValue("@e", idEmpleado)
                        cmd.ExecuteNonQuery()
                    End Using
                    Using cmd As New MySqlCommand("INSERT INTO rh_adscripciones(id_empleado_real, id_sucursal, id_puesto, id_jefe, vigencia_desde, motivo, usuario) VALUES(@e, @s, @p, @j, @d, @m, @u)", c, tr)
                        cmd.Parameters.AddWithValue("@e", idEmpleado)
                        ' The branch recorded is whatever cboSucursal has selected at save time,
                        ' not the one in effect when the employee was picked.
                        cmd.Parameters.AddWithValue("@s", CInt(cboSucursal.SelectedValue))
                        ' (If(..., 0)) covers a combo with no data source, for example after a
                        ' failed catalog load, so CInt never receives Nothing.
                        Dim idP As Integer = CInt(If(cboPuesto.SelectedValue, 0))
                        Dim idJ As Integer = CInt(If(cboJefe.SelectedValue, 0))
                        ' The placeholder rows with id 0 are stored as NULL, which CargarHistorial
                        ' shows again as (sin puesto) or (sin jefe).
                        cmd.Parameters.AddWithValue("@p", If(idP > 0, CType(idP, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@j", If(idJ > 0, CType(idJ, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@d", desde)
                        ' A blank or all-space reason is stored as NULL; the history query turns
                        ' it back into an empty string.
                        cmd.Parameters.AddWithValue("@m", If(txtMotivoAdsc.Text.Trim() <> "", CType(txtMotivoAdsc.Text.Trim(), Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@u", If(Sesion.NombreUsuarioActual, ""))
                        cmd.ExecuteNonQuery()
                    End Using
                    tr.Commit()
                End Using
            End Using
            ' The reason is cleared only after a successful save, so after an error the text is
            ' still there for another try.
            txtMotivoAdsc.Clear()
            CargarHistorial()
        Catch ex As Exception
            MessageBox.Show("Error al registrar la adscripción: " & ex.Message, "Historial", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' --- Generar un movimiento IMSS pendiente ---
    Private Sub btnGenerarImss_Click(sender As Object, e As EventArgs) Handles btnGenerarImss.Click
        If idEmpleado = 0 Then
            MessageBox.Show("Selecciona un empleado.", "Historial", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' No transaction is used here: a single read is followed by a single insert.
            Using c As MySqlConnection = variables.ObtenerConexion()
                c.Open()
                Dim sdi As Decimal = 0
                Dim vigenteDesde As Date = Date.Today
                ' Reads the open salary row; if several rows are open, only the first one read is
                ' used.
                Using cmd As New MySqlCommand("SELECT salario_diario_integrado, vigencia_desde FROM rh_salarios WHERE id_empleado_real=@e AND vigencia_hasta IS NULL", c)
                    cmd.Parameters.AddWithValue("@e", idEmpleado)
                    Using r = cmd.ExecuteReader()
                        ' With no open salary row, the Return leaves the reader, command, and
                        ' connection through their Using blocks and inserts nothing.
                        If Not r.Read() Then
                            MessageBox.Show("Ese empleado no tiene un salario registrado todavía. Captúralo en la pestaña 'Salario y SBC'.", "Historial", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return
                        End If
                        sdi = Convert.ToDecimal(r("salario_diario_integrado"))
                        ' The movement date is the start date of the current salary, not today.
                        ' Date.Today above is only a starting value, overwritten whenever the
                        ' insert is reached.
                        vigenteDesde = Convert.ToDateTime(r("vigencia_desde"))
                    End Using
                End Using
                ' Each click inserts a new PENDIENTE row; nothing here looks for an earlier
                ' movement with the same date and SBC. tipo_salario is not in the column list.
                Using cmd As New MySqlCommand("INSERT INTO rh_imss_movimientos(id_empleado_real, tipo, fecha_movimiento, sbc, estado) VALUES(@e, 'MODIFICACION_SALARIO', @f, @sbc, 'PENDIENTE')", c)
                    cmd.Parameters.AddWithValue("@e", idEmpleado)
                    cmd.Parameters.AddWithValue("@f", vigenteDesde)
                    cmd.Parameters.AddWithValue("@sbc", sdi)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Reloads all three grids so the new pending movement appears at the top of the IMSS
            ' tab when its date is the latest.
            CargarHistorial()
        Catch ex As Exception
            MessageBox.Show("Error al generar el movimiento: " & ex.Message, "Historial", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
