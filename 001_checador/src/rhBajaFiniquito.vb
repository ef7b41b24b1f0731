' Handles an employee's separation on one screen: choosing the employee, calculating the
' settlement through modRhBajas, and moving the stored record through draft, confirmed and paid
' states. The form fields feed modRhBajas.Calcular. The ResultadoBaja it returns is held in
' resultado and painted into the concepts grid, and saving, confirming and printing all read that
' same object. The lower grid lists stored separations, filtered by branch and search text;
' picking a row rebuilds resultado and the form fields from rh_bajas and rh_baja_conceptos. Every
' handler shares cargando, idBajaActual and estadoActual, and ActualizarBotones must run after
' each change to them so only the actions valid for the current state stay enabled.
Imports MySql.Data.MySqlClient

Public Class rhBajaFiniquito

    ''' <summary>
    ''' True while the code itself fills the branch combo or rebinds the list grid. Cargar, the
    ''' combo handler and the selection handler return early while it is set, so these changes
    ''' neither reload the list nor open a row.
    ''' </summary>
    Private cargando As Boolean = False
    ''' <summary>
    ''' Employee the current separation is for. A value of 0 means none is chosen, which disables
    ''' Calcular and the resignation letter.
    ''' </summary>
    Private idEmpleadoActual As Integer = 0
    ''' <summary>
    ''' Id of the rh_bajas row being edited; 0 means nothing is saved yet. Saving a draft or picking
    ''' a row in the list sets it, and it is printed as the folio.
    ''' </summary>
    Private idBajaActual As Integer = 0
    ''' <summary>
    ''' Status of the open record: "" for an unsaved one, otherwise the stored value such as
    ''' BORRADOR, CONFIRMADA or PAGADA. ActualizarBotones decides which controls are usable from it.
    ''' </summary>
    Private estadoActual As String = ""
    ''' <summary>
    ''' Last calculation, either fresh from Calcular or rebuilt from the database. Nothing means
    ''' there is no calculation, which disables saving, confirming and printing the settlement.
    ''' </summary>
    Private resultado As ResultadoBaja = Nothing
    ' Fecha de la carta de renuncia.
    Private fechaCartaActual As Date? = Nothing
    ''' <summary>
    ''' Count shown as the overall total in the summary label; each Cargar refreshes it.
    ''' </summary>
    Private totalBajas As Integer = 0

    ' Empleado precargado al abrir desde otro módulo (Asignar baja).
    Private idPrecargado As Integer = 0

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only stores the id. The assignment waits until Load, after the controls exist and the list
    ''' is loaded, because AsignarEmpleado writes to the branch combo and the employee box.
    ''' </summary>
    Public Sub New(ByVal idEmpleado As Integer)
        Me.New()
        idPrecargado = idEmpleado
    End Sub

    Private Sub rhBajaFiniquito_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Controls are created before the theme is applied so the theme reaches them. The branch
        ' combo is filled with cargando set, so its SelectedIndexChanged does not run Cargar
        ' against a half-built form. Cargar then runs once explicitly, and Limpiar puts the form
        ' in the new-record state before any preloaded employee is assigned.
        Preparar()
        TemaVisual.AplicarTema(Me)
        cargando = True
        modComboSucursal.CargarConTodas(cboSucursal, True)
        cargando = False
        Cargar()
        Limpiar()
        ' Si se abrió desde Asignar baja, la baja se crea con ese empleado ya puesto.
        If idPrecargado > 0 Then AsignarEmpleado(idPrecargado)
    End Sub

    Private Sub Preparar()
        ' Builds every control in code: the data group with its action buttons, the
        ' calculated-concepts grid with totals and warnings, and the searchable list of stored
        ' separations.
        Me.Text = "Baja, finiquito y liquidación"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1100, 760)
        Me.MinimumSize = New Size(1100, 760)

        ' --- Datos de la baja ---
        Dim gb As New GroupBox With {.Text = "Baja", .Left = 15, .Top = 8, .Width = 1070, .Height = 218}
        Me.Controls.Add(gb)

        gb.Controls.Add(New Label With {.Text = "Sucursal", .Left = 15, .Top = 28, .AutoSize = True})
        cboSucursal.SetBounds(110, 25, 190, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        gb.Controls.Add(cboSucursal)

        gb.Controls.Add(New Label With {.Text = "Empleado", .Left = 320, .Top = 28, .AutoSize = True})
        txtEmpleado.SetBounds(395, 25, 270, 22)
        txtEmpleado.ReadOnly = True
        gb.Controls.Add(txtEmpleado)

        gb.Controls.Add(New Label With {.Text = "Tipo de baja", .Left = 15, .Top = 60, .AutoSize = True})
        cboTipo.SetBounds(110, 57, 190, 22)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' Items are added in the same order as modRhBajas.Tipos. A combo index therefore maps
        ' straight back to a code in TipoElegido, and forward again with Array.IndexOf when a
        ' stored record is opened.
        For Each t As String In modRhBajas.Tipos
            cboTipo.Items.Add(modRhBajas.NombreTipo(t))
        Next
        cboTipo.SelectedIndex = 0
        gb.Controls.Add(cboTipo)

        gb.Controls.Add(New Label With {.Text = "Fecha de baja", .Left = 320, .Top = 60, .AutoSize = True})
        dtpBaja.SetBounds(395, 57, 110, 22)
        dtpBaja.Format = DateTimePickerFormat.Short
        gb.Controls.Add(dtpBaja)

        gb.Controls.Add(New Label With {.Text = "Fecha de carta", .Left = 520, .Top = 60, .AutoSize = True})
        dtpCarta.SetBounds(610, 57, 110, 22)
        dtpCarta.Format = DateTimePickerFormat.Short
        gb.Controls.Add(dtpCarta)

        gb.Controls.Add(New Label With {.Text = "Días de salario pendientes", .Left = 15, .Top = 92, .AutoSize = True})
        ' One decimal place allows half days, and the ceiling of 366 caps pending salary at one
        ' year of days.
        nudDiasPendientes.SetBounds(180, 89, 70, 22)
        nudDiasPendientes.DecimalPlaces = 1
        nudDiasPendientes.Maximum = 366
        gb.Controls.Add(nudDiasPendientes)

        gb.Controls.Add(New Label With {.Text = "Salario mínimo diario", .Left = 270, .Top = 92, .AutoSize = True})
        nudSalarioMinimo.SetBounds(405, 89, 90, 22)
        nudSalarioMinimo.DecimalPlaces = 2
        nudSalarioMinimo.Maximum = 100000
        gb.Controls.Add(nudSalarioMinimo)
        Dim tipSm As New ToolTip
        tipSm.SetToolTip(nudSalarioMinimo, "Topa la prima de antigüedad (2 × salario mínimo, art. 486). No está en ninguna tabla del sistema: se captura y se guarda en la baja.")

        chkUniformes.Text = "Descontar uniformes no devueltos"
        chkUniformes.SetBounds(520, 90, 260, 22)
        ' The uniforms deduction starts ticked, and Limpiar ticks it again for every new record.
        chkUniformes.Checked = True
        gb.Controls.Add(chkUniformes)

        gb.Controls.Add(New Label With {.Text = "Otros pagos", .Left = 15, .Top = 124, .AutoSize = True})
        nudOtrosPagos.SetBounds(110, 121, 100, 22)
        nudOtrosPagos.DecimalPlaces = 2
        nudOtrosPagos.Maximum = 10000000
        gb.Controls.Add(nudOtrosPagos)
        txtOtrosPagos.SetBounds(220, 121, 230, 22)
        txtOtrosPagos.MaxLength = 120
        tipSm.SetToolTip(txtOtrosPagos, "Concepto de los otros pagos (bono, comisión...)")
        gb.Controls.Add(txtOtrosPagos)

        gb.Controls.Add(New Label With {.Text = "Otras deducciones", .Left = 470, .Top = 124, .AutoSize = True})
        nudOtrasDed.SetBounds(585, 121, 100, 22)
        nudOtrasDed.DecimalPlaces = 2
        nudOtrasDed.Maximum = 10000000
        gb.Controls.Add(nudOtrasDed)
        txtOtrasDed.SetBounds(695, 121, 230, 22)
        txtOtrasDed.MaxLength = 120
        tipSm.SetToolTip(txtOtrasDed, "Concepto de la deducción (faltante de caja, equipo no devuelto...)")
        gb.Controls.Add(txtOtrasDed)

        gb.Controls.Add(New Label With {.Text = "Motivo", .Left = 15, .Top = 156, .AutoSize = True})
        txtMotivo.SetBounds(110, 153, 815, 22)
        txtMotivo.MaxLength = 255
        gb.Controls.Add(txtMotivo)

        lblEstado.SetBounds(15, 186, 910, 20)
        lblEstado.Font = New Font(Me.Font, FontStyle.Bold)
        gb.Controls.Add(lblEstado)

        btnNueva.Text = "Nueva baja" : btnNueva.SetBounds(940, 24, 118, 28)
        btnCalcular.Text = "Calcular" : btnCalcular.SetBounds(940, 56, 118, 28)
        btnBorrador.Text = "Guardar borrador" : btnBorrador.SetBounds(940, 88, 118, 28)
        btnConfirmar.Text = "Confirmar baja" : btnConfirmar.SetBounds(940, 120, 118, 28)
        btnPagada.Text = "Marcar pagada" : btnPagada.SetBounds(940, 152, 118, 28)
        btnDescartar.Text = "Descartar" : btnDescartar.SetBounds(940, 184, 118, 28)
        gb.Controls.AddRange({btnNueva, btnCalcular, btnBorrador, btnConfirmar,
                              btnPagada, btnDescartar})

        ' The lambda reads the branch combo each time the search opens, so the search is limited
        ' to whatever branch is selected at that moment. The chosen id goes to AsignarEmpleado.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtEmpleado, "Buscar empleado (F9)",
            Function() New BuscarEmpleadoForm("", modComboSucursal.IdSeleccionado(cboSucursal)),
            AddressOf AsignarEmpleado, Nothing)

        ' --- Conceptos calculados ---
        Me.Controls.Add(New Label With {.Text = "Cálculo", .Left = 15, .Top = 234, .AutoSize = True,
                                        .Font = New Font(Me.Font, FontStyle.Bold)})
        btnImprimirFiniquito.Text = "Imprimir finiquito" : btnImprimirFiniquito.SetBounds(820, 228, 135, 26)
        btnImprimirCarta.Text = "Carta de renuncia" : btnImprimirCarta.SetBounds(960, 228, 125, 26)
        Me.Controls.AddRange({btnImprimirFiniquito, btnImprimirCarta})

        dgvConceptos.SetBounds(15, 258, 1070, 190)
        dgvConceptos.AllowUserToAddRows = False
        dgvConceptos.AllowUserToDeleteRows = False
        dgvConceptos.ReadOnly = True
        dgvConceptos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvConceptos.MultiSelect = False
        dgvConceptos.RowHeadersVisible = False
        dgvConceptos.AutoGenerateColumns = False
        ' Each tuple holds a name, a header and a width. PintarResultado fills this grid by hand,
        ' so the names serve only for the lookups and formatting just below.
        For Each c In {("concepto", "Concepto", 230), ("tipo", "Tipo", 90),
                       ("dias", "Días", 60), ("importe", "Importe", 100),
                       ("detalle", "Cómo se calculó", 560)}
            dgvConceptos.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .HeaderText = c.Item2, .Width = c.Item3})
        Next
        ' Importe uses the current culture's currency format. The "0.##" mask drops trailing zeros
        ' from days: 15.50 shows as 15.5 and 15.00 as 15.
        dgvConceptos.Columns("importe").DefaultCellStyle.Format = "C2"
        dgvConceptos.Columns("importe").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvConceptos.Columns("dias").DefaultCellStyle.Format = "0.##"
        Me.Controls.Add(dgvConceptos)

        lblTotales.SetBounds(15, 452, 1070, 20)
        lblTotales.Font = New Font(Me.Font, FontStyle.Bold)
        Me.Controls.Add(lblTotales)

        lblAvisos.SetBounds(15, 474, 1070, 52)
        lblAvisos.ForeColor = Drawing.Color.Firebrick
        Me.Controls.Add(lblAvisos)

        ' --- Listado de bajas + búsqueda dinámica ---
        Me.Controls.Add(New Label With {.Text = "Buscar", .Left = 15, .Top = 534, .AutoSize = True})
        txtBuscar.SetBounds(70, 530, 240, 22)
        Me.Controls.Add(txtBuscar)

        lblResumen.SetBounds(330, 534, 500, 20)
        lblResumen.Font = New Font(Me.Font, FontStyle.Bold)
        Me.Controls.Add(lblResumen)

        dgv.SetBounds(15, 558, 1070, 190)
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
        dgv.AutoGenerateColumns = False
        ' These names double as DataPropertyName, so they must match the column aliases selected
        ' in Cargar plus the tipo_texto column it adds. The id column's width of 0 becomes 5
        ' through Math.Max before the column is hidden. It is kept so the selection handler can
        ' read the record's id.
        For Each c In {("id", "id", 0), ("empleado", "Empleado", 250),
                       ("tipo_texto", "Tipo", 180),
                       ("fecha_baja", "Fecha de baja", 95),
                       ("neto", "Neto", 110), ("estado", "Estado", 110)}
            dgv.Columns.Add(New DataGridViewTextBoxColumn With {
                .Name = c.Item1, .HeaderText = c.Item2, .Width = Math.Max(c.Item3, 5),
                .DataPropertyName = c.Item1})
        Next
        dgv.Columns("id").Visible = False
        dgv.Columns("fecha_baja").DefaultCellStyle.Format = "dd/MM/yyyy"
        dgv.Columns("neto").DefaultCellStyle.Format = "C2"
        dgv.Columns("neto").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Me.Controls.Add(dgv)

        ' Changes in the search box run Cargar through the dynamic search helper, so typing
        ' refreshes the list.
        modBusquedaDinamica.Vincular(txtBuscar, dgv, AddressOf Cargar)
    End Sub

    Private Sub Cargar()
        ' Loads the list in four steps: the branch filter from the combo, an optional text search,
        ' the friendly type names, then the overall count. The whole method is skipped while
        ' cargando is set.
        If cargando Then Return
        Dim texto As String = txtBuscar.Text.Trim()
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' "WHERE 1 = 1" lets both the branch filter and the search clause be appended with
                ' a leading AND, whether or not either one is present.
                Dim sql As String =
                    "SELECT b.id, CONCAT(e.nombre,' ',IFNULL(e.apellido,'')) AS empleado, " &
                    "b.tipo, b.fecha_baja, b.neto, b.estado " &
                    "FROM rh_bajas b " &
                    "JOIN empleadosreal e ON e.id = b.id_empleado_real " &
                    "WHERE 1 = 1 " & modComboSucursal.FiltroSql(cboSucursal, "e.id_sucursal", "@sucursalFiltro")
                If texto <> "" Then
                    ' One parameter is matched against four columns. For "ana" it becomes "%ana%",
                    ' which matches anywhere in a name or surname. tipo is compared as the raw
                    ' stored code, not the friendly name the grid shows.
                    sql &= "AND (e.nombre LIKE @texto OR e.apellido LIKE @texto " &
                           "OR b.tipo LIKE @texto OR b.estado LIKE @texto) "
                End If
                ' Newest separation first; rows with the same date put the highest id first.
                sql &= "ORDER BY b.fecha_baja DESC, b.id DESC"

                Dim dt As New DataTable
                Using da As New MySqlDataAdapter(sql, cn)
                    modComboSucursal.AgregarParametro(da.SelectCommand, cboSucursal, "@sucursalFiltro")
                    If texto <> "" Then da.SelectCommand.Parameters.AddWithValue("@texto", "%" & texto & "%")
                    da.Fill(dt)
                End Using

                ' El enum rh_bajas.tipo se ve feo; se muestra el nombre amigable
                ' (NombreTipo). El valor real queda en "tipo".
                dt.Columns.Add("tipo_texto", GetType(String))
                For Each fila As DataRow In dt.Rows
                    fila("tipo_texto") = modRhBajas.NombreTipo(Convert.ToString(fila("tipo")))
                Next

                ' The count applies the session's branch restriction, not the combo or the search
                ' text. "De un total de" can therefore be larger than the number of rows shown.
                totalBajas = ContarTodas(cn)

                ' Assigning DataSource raises SelectionChanged. With cargando set the handler
                ' ignores it, and ClearSelection leaves no row picked, so the first row does not
                ' overwrite the form above.
                cargando = True
                dgv.DataSource = dt
                dgv.ClearSelection()
                cargando = False
                lblResumen.Text = "Mostrando: " & dt.Rows.Count.ToString() &
                                  "    De un total de: " & totalBajas.ToString()
            End Using
        Catch ex As Exception
            ' Cleared here as well; otherwise an exception thrown while rebinding would leave
            ' every later reload blocked.
            cargando = False
            MessageBox.Show("Error al cargar: " & ex.Message, "Bajas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Total de bajas registradas, respetando la sucursal del usuario.
    Private Function ContarTodas(cn As MySqlConnection) As Integer
        ' Any failure returns 0, so the summary shows a zero total instead of aborting the list
        ' load. It reuses the caller's open connection.
        Try
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM rh_bajas b JOIN empleadosreal e ON e.id = b.id_empleado_real " &
                "WHERE 1 = 1 " & Sesion.FiltroSucursalSql("e.id_sucursal"), cn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        Catch
            Return 0
        End Try
    End Function

    Private Sub cboSucursal_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles cboSucursal.SelectedIndexChanged
        ' Branch changes made by code during the initial fill are ignored; changes the user makes
        ' reload the list.
        If cargando Then Return
        Cargar()
    End Sub

    ' Asigna un empleado a la baja; si la baja ya estaba calculada se borra y
    ' hay que volver a calcular.
    Private Sub AsignarEmpleado(ByVal id As Integer)
        ' An id of 0 leaves the form unchanged.
        If Not id <> 0 Then Return
        ' Que la sucursal del filtro siga al empleado elegido (busca y se trae consigo).
        modComboSucursal.SeguirAlEmpleado(cboSucursal, id)
        idEmpleadoActual = id
        txtEmpleado.Text = NombreDeEmpleado(id)
        ' Only the calculation is dropped; idBajaActual and estadoActual keep their values.
        BorrarCalculo()
    End Sub

    ''' <summary>
    ''' Builds "number name surname" for display. TRIM removes the spaces left by missing parts: no
    ''' number, name Ana and no surname give " Ana " before the trim and "Ana" after it. Returns ""
    ''' when the employee is not found or the query fails.
    ''' </summary>
    Private Function NombreDeEmpleado(ByVal id As Integer) As String
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand(
                    "SELECT TRIM(CONCAT(IFNULL(numero_empleado,''),' ',IFNULL(nombre,'')," &
                    "' ',IFNULL(apellido,''))) FROM empleadosreal WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Dim r = cmd.ExecuteScalar()
                    Return If(r Is Nothing OrElse IsDBNull(r), "", r.ToString())
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Function TipoElegido() As String
        ' A SelectedIndex of -1 is clamped to 0, so the first type is used instead of an
        ' out-of-range index.
        Return modRhBajas.Tipos(Math.Max(0, cboTipo.SelectedIndex))
    End Function

    Private Sub Limpiar()
        ' Returns the form to a new, unsaved record: no employee, no record id, an empty status,
        ' the first type, today's dates and the uniforms deduction ticked.
        idEmpleadoActual = 0 : idBajaActual = 0 : estadoActual = ""
        txtEmpleado.Clear() : txtMotivo.Clear()
        txtOtrosPagos.Clear() : txtOtrasDed.Clear()
        nudOtrosPagos.Value = 0 : nudOtrasDed.Value = 0 : nudDiasPendientes.Value = 0
        dtpBaja.Value = Date.Today : dtpCarta.Value = Date.Today
        cboTipo.SelectedIndex = 0 : chkUniformes.Checked = True
        nudSalarioMinimo.Value = SalarioMinimoInicial()
        BorrarCalculo()
    End Sub

    Private Function SalarioMinimoInicial() As Decimal
        ' Se precarga con el último salario mínimo registrado.
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Math.Min keeps the stored value within the control's maximum of 100000, because
                ' assigning a NumericUpDown a value outside its range throws.
                Return Math.Min(modRhBajas.UltimoSalarioMinimo(cn), nudSalarioMinimo.Maximum)
            End Using
        Catch
            ' If the stored minimum cannot be read, from a connection or query failure, this fixed
            ' default is used so the form still opens.
            Return 315.04D
        End Try
    End Function

    Private Sub BorrarCalculo()
        resultado = Nothing
        dgvConceptos.Rows.Clear()
        lblTotales.Text = "" : lblAvisos.Text = ""
        ' A saved record keeps its status after the calculation is cleared, so its buttons still
        ' follow that status. Only an unsaved record goes back to "".
        If idBajaActual = 0 Then estadoActual = ""
        ActualizarBotones()
    End Sub

    Private Sub ActualizarBotones()
        ' Editing is allowed only for a new record or a draft. Any other status, such as
        ' CONFIRMADA or PAGADA, locks the inputs below along with saving and confirming. The
        ' motive box and the letter date are not on that list and stay editable in every state.
        Dim borrador As Boolean = (estadoActual = "" OrElse estadoActual = "BORRADOR")
        ' Calcular basta con un empleado elegido; lo demás necesita un cálculo hecho.
        btnCalcular.Enabled = borrador AndAlso idEmpleadoActual > 0
        btnBorrador.Enabled = borrador AndAlso resultado IsNot Nothing
        btnConfirmar.Enabled = borrador AndAlso resultado IsNot Nothing
        ' Discarding needs a stored draft, not just an unsaved calculation.
        btnDescartar.Enabled = (estadoActual = "BORRADOR" AndAlso idBajaActual > 0)
        ' Marking as paid is possible only after a confirmation.
        btnPagada.Enabled = (estadoActual = "CONFIRMADA")
        'Imprimir el finiquito solo tiene sentido con el cálculo hecho; la carta de
        'renuncia se imprime aunque el empleado no esté de baja.
        btnImprimirFiniquito.Enabled = (resultado IsNot Nothing)
        btnImprimirCarta.Enabled = (idEmpleadoActual > 0)
        cboTipo.Enabled = borrador : dtpBaja.Enabled = borrador
        nudDiasPendientes.Enabled = borrador : nudSalarioMinimo.Enabled = borrador
        chkUniformes.Enabled = borrador : nudOtrosPagos.Enabled = borrador
        nudOtrasDed.Enabled = borrador : txtOtrosPagos.Enabled = borrador
        txtOtrasDed.Enabled = borrador
        lblEstado.Text = If(estadoActual = "", "Baja nueva (sin guardar)", "Estado: " & estadoActual)
    End Sub

    Private Sub PintarResultado()
        ' Rebuilds the grid from resultado. Because it clears first, calling it with Nothing
        ' simply empties the grid.
        dgvConceptos.Rows.Clear()
        If resultado Is Nothing Then Return
        For Each c In resultado.Conceptos
            ' Any concept type other than PERCEPCION is shown as a deduction.
            dgvConceptos.Rows.Add(c.Concepto, If(c.Tipo = "PERCEPCION", "Percepción", "Deducción"),
                                  c.Dias, c.Importe, c.Detalle)
        Next
        ' Years of service use "0.##", so 3.25 shows as 3.25 and 5.00 as 5.
        lblTotales.Text = "Percepciones: " & resultado.TotalPercepciones.ToString("C2") &
                          "     Deducciones: " & resultado.TotalDeducciones.ToString("C2") &
                          "     NETO: " & resultado.Neto.ToString("C2") &
                          "     (Antigüedad " & resultado.AniosServicio.ToString("0.##") & " años · SD " &
                          resultado.SalarioDiario.ToString("C2") & " · SDI " &
                          resultado.SalarioDiarioIntegrado.ToString("C2") & ")"
        ' Each warning from the calculation becomes a bullet line; with no warnings the label is
        ' empty.
        lblAvisos.Text = String.Join(Environment.NewLine,
                                     resultado.Avisos.Select(Function(a) "• " & a))
    End Sub

    Private Sub btnNueva_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNueva.Click
        Dim nombre As String = ""
        ' The search is limited to the selected branch. A result of 0 leaves the form untouched.
        Dim id As Integer = BuscarEmpleadoForm.Elegir(Me, nombre, modComboSucursal.IdSeleccionado(cboSucursal))
        If id = 0 Then Return
        ' Que la sucursal del filtro siga al empleado elegido (busca y se trae consigo).
        modComboSucursal.SeguirAlEmpleado(cboSucursal, id)
        ' Clearing the list selection with cargando set stops SelectionChanged from reopening a
        ' stored record. Limpiar then wipes the form, and because it also resets idEmpleadoActual,
        ' the new employee is written back only afterwards.
        cargando = True : dgv.ClearSelection() : cargando = False
        Limpiar()
        idEmpleadoActual = id : txtEmpleado.Text = nombre
        ActualizarBotones()
    End Sub

    Private Sub btnCalcular_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCalcular.Click
        If idEmpleadoActual = 0 Then Return
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' modRhBajas.Calcular does the whole calculation from the current inputs and
                ' replaces any earlier result. The result lives only in memory until a draft is
                ' saved.
                resultado = modRhBajas.Calcular(cn, idEmpleadoActual, TipoElegido(),
                                                dtpBaja.Value.Date, nudDiasPendientes.Value,
                                                nudSalarioMinimo.Value, chkUniformes.Checked,
                                                nudOtrosPagos.Value, txtOtrosPagos.Text.Trim(),
                                                nudOtrasDed.Value, txtOtrasDed.Text.Trim())
            End Using
            ' The letter date is captured together with the calculation.
            fechaCartaActual = dtpCarta.Value.Date
            PintarResultado() : ActualizarBotones()
        Catch ex As Exception
            MessageBox.Show("No se pudo calcular: " & ex.Message, "Bajas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Guarda (o actualiza) el borrador. Devuelve True si se guardó.
    Private Function GuardarElBorrador() As Boolean
        If resultado Is Nothing Then Return False
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' The returned id becomes idBajaActual, so the next save, confirmation, payment or
                ' discard targets this same record. The letter date saved is the picker's current
                ' value.
                idBajaActual = modRhBajas.GuardarBorrador(cn, resultado, txtMotivo.Text,
                                                          dtpCarta.Value.Date, "",
                                                          Sesion.NombreUsuarioActual)
            End Using
            estadoActual = "BORRADOR"
            Return True
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el borrador: " & ex.Message, "Bajas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub btnBorrador_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBorrador.Click
        If GuardarElBorrador() Then
            ' Reloads the list so the new or updated draft appears. ActualizarBotones then enables
            ' Descartar, because a stored draft now exists.
            Cargar() : ActualizarBotones()
        End If
    End Sub

    Private Sub btnConfirmar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConfirmar.Click
        If resultado Is Nothing Then Return
        Dim aviso As String = "Vas a dar de baja a " & txtEmpleado.Text & " el " &
            dtpBaja.Value.ToString("dd/MM/yyyy") & "." & vbCrLf & vbCrLf &
            "Esto lo saca del sistema, cierra su salario y su adscripción, deja pendiente " &
            "el aviso de baja al IMSS y salda los préstamos y uniformes que el finiquito " &
            "descuenta. Neto a pagar: " & resultado.Neto.ToString("C2") & vbCrLf & vbCrLf &
            "¿Confirmar la baja?"
        ' No is the default button, so pressing Enter does not confirm.
        If MessageBox.Show(aviso, "Confirmar baja",
                MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        ' Confirmar = guardar el borrador y aplicarlo, todo en un paso. Si el
        ' usuario no puede guardar el borrador, no hay baja.
        If Not GuardarElBorrador() Then Return
        ' La confirmación saca al empleado del sistema y sale del catálogo: hay que
        ' llevar ese id al teléfono (un ex-trabajador que aún marque se rechaza).
        Dim idEmpleadoConfirmado As Integer = idEmpleadoActual
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                modRhBajas.Confirmar(cn, idBajaActual, Sesion.NombreUsuarioActual)
            End Using
            ' Set only after Confirmar returns without throwing.
            estadoActual = "CONFIRMADA"
            ' Sincroniza el alta inactiva hacia el VPS (no crítico).
            If EmpresaConfiguracion.MovilHabilitado() Then
                ' The push runs on a worker thread and every exception is swallowed, so the
                ' confirmation is reported to the user whatever the push's outcome.
                Task.Run(Sub()
                             Try
                                 VpsSyncService.PushEmpleadoVps(idEmpleadoConfirmado, Nothing)
                             Catch
                             End Try
                         End Sub)
            End If
            Cargar() : ActualizarBotones()
            MessageBox.Show("Baja confirmada. Imprime el finiquito para la firma del trabajador.", "Bajas",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo confirmar la baja (no se movió nada): " & ex.Message, "Bajas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnPagada_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPagada.Click
        If idBajaActual = 0 Then Return
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' The status changes only when MarcarPagada reports success; the list is reloaded
                ' either way.
                If modRhBajas.MarcarPagada(cn, idBajaActual) Then estadoActual = "PAGADA"
            End Using
            Cargar() : ActualizarBotones()
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Bajas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnDescartar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDescartar.Click
        If idBajaActual = 0 Then Return
        If MessageBox.Show("¿Descartar este borrador? El cálculo se pierde; el empleado no se toca.",
                           "Bajas", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open() : modRhBajas.DescartarBorrador(cn, idBajaActual)
            End Using
            ' Limpiar runs first so the form goes back to a new record; the reload then drops the
            ' discarded row from the list.
            Limpiar() : Cargar()
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Bajas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub dgv_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgv.SelectionChanged
        ' Ignored during programmatic rebinding, when no row is current, or when the hidden id
        ' cell is empty.
        If cargando OrElse dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.Cells("id").Value Is Nothing Then Return
        Dim id As Integer
        If Not Integer.TryParse(dgv.CurrentRow.Cells("id").Value.ToString(), id) Then Return
        ' Al elegir una baja del listado se muestra su cálculo guardado.
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Rebuilds a ResultadoBaja from the stored header and concept rows instead of
                ' recalculating, so the record shows the figures it was saved with.
                Dim r As New ResultadoBaja
                Using cmd As New MySqlCommand("SELECT * FROM rh_bajas WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd As MySqlDataReader = cmd.ExecuteReader()
                        ' If the row no longer exists, the handler returns from inside the Using
                        ' blocks and the form stays as it was.
                        If Not rd.Read() Then Return
                        r.IdEmpleado = Convert.ToInt32(rd("id_empleado_real"))
                        r.Tipo = Convert.ToString(rd("tipo"))
                        r.FechaBaja = Convert.ToDateTime(rd("fecha_baja"))
                        r.FechaIngreso = Convert.ToDateTime(rd("fecha_ingreso"))
                        r.AniosServicio = Convert.ToDecimal(rd("anios_servicio"))
                        r.SalarioDiario = Convert.ToDecimal(rd("salario_diario"))
                        r.SalarioDiarioIntegrado = Convert.ToDecimal(rd("salario_diario_integrado"))
                        r.SalarioMinimo = Convert.ToDecimal(rd("salario_minimo"))
                        r.DiasSalarioPendiente = Convert.ToDecimal(rd("dias_salario_pendiente"))
                        estadoActual = Convert.ToString(rd("estado"))
                        txtMotivo.Text = If(IsDBNull(rd("motivo")), "", rd("motivo").ToString())
                        ' A null letter date stays Nothing, and the letter date picker then keeps
                        ' its previous value below.
                        fechaCartaActual = If(IsDBNull(rd("fecha_carta")), Nothing,
                            CType(Convert.ToDateTime(rd("fecha_carta")), Date?))
                    End Using
                End Using
                Using cmd As New MySqlCommand(
                    "SELECT clave, concepto, tipo, dias, importe, detalle " &
                    "FROM rh_baja_conceptos WHERE id_baja=@id ORDER BY orden", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            r.Conceptos.Add(New ConceptoBaja With {
                                .Clave = Convert.ToString(dr("clave")),
                                .Concepto = Convert.ToString(dr("concepto")),
                                .Tipo = Convert.ToString(dr("tipo")),
                                .Dias = Convert.ToDecimal(dr("dias")),
                                .Importe = Convert.ToDecimal(dr("importe")),
                                .Detalle = If(IsDBNull(dr("detalle")), "", dr("detalle").ToString())})
                        End While
                    End Using
                End Using
                idBajaActual = id : idEmpleadoActual = r.IdEmpleado
                txtEmpleado.Text = NombreDeEmpleado(r.IdEmpleado)
                ' A stored type missing from Tipos makes IndexOf return -1, which is clamped to 0
                ' so the first type is shown.
                cboTipo.SelectedIndex = Math.Max(0, Array.IndexOf(modRhBajas.Tipos, r.Tipo))
                dtpBaja.Value = r.FechaBaja : If fechaCartaActual.HasValue Then dtpCarta.Value = fechaCartaActual.Value
                ' Stored values are clamped into each NumericUpDown's range before assignment,
                ' because an out-of-range Value throws. A stored 400 pending days shows as 366.
                nudDiasPendientes.Value = Math.Min(r.DiasSalarioPendiente, nudDiasPendientes.Maximum)
                nudSalarioMinimo.Value = Math.Min(Math.Max(r.SalarioMinimo, nudSalarioMinimo.Minimum), nudSalarioMinimo.Maximum)
                ' The hand-entered extras and the uniform deduction come back from the stored
                ' concepts, so a recalculation does not carry the previous baja's values.
                Dim otros = r.Conceptos.FirstOrDefault(Function(c) c.Clave = "OTROS_PAGOS")
                Dim otras = r.Conceptos.FirstOrDefault(Function(c) c.Clave = "OTRAS_DED")
                nudOtrosPagos.Value = If(otros Is Nothing, 0D, Math.Min(otros.Importe, nudOtrosPagos.Maximum)) : txtOtrosPagos.Text = If(otros Is Nothing, "", otros.Concepto)
                nudOtrasDed.Value = If(otras Is Nothing, 0D, Math.Min(otras.Importe, nudOtrasDed.Maximum)) : txtOtrasDed.Text = If(otras Is Nothing, "", otras.Concepto)
                ' The uniforms box is ticked only when a UNIFORMES concept was stored.
                chkUniformes.Checked = r.Conceptos.Any(Function(c) c.Clave = "UNIFORMES")
                ' Assigned last, after every form field is set, so PintarResultado and
                ' ActualizarBotones see the complete record.
                resultado = r
            End Using
            PintarResultado() : ActualizarBotones()
        Catch ex As Exception
            MessageBox.Show("Error al abrir la baja: " & ex.Message, "Bajas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' --- Carta de renuncia ---
    Private Sub btnImprimirCarta_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnImprimirCarta.Click
        ' The letter needs only an employee, not a calculation. It takes both dates from the
        ' pickers as they stand now, not from a saved record, and its paragraphs come from
        ' modRhBajas.TextoCartaRenuncia.
        If idEmpleadoActual = 0 Then Return
        Dim trab As DatosTrabajadorImpresion = DatosTrabajadorImpresion.Obtener(idEmpleadoActual)
        Dim empresa As String = ReporteEncabezado.NombreEmpresa()
        Dim fecha As Date = dtpCarta.Value.Date

        Dim imp As New FormatoImpreso("CARTA DE RENUNCIA")
        imp.NombreDocumento = "Carta de renuncia - " & trab.Nombre
        imp.Identificacion = "Trabajador: " & trab.Nombre
        imp.AgregarCampo("Lugar y fecha", fecha.ToString("dd/MM/yyyy"))
        imp.AgregarCampo("A quien corresponda", empresa)
        For Each p In modRhBajas.TextoCartaRenuncia(empresa, trab.Nombre, trab.Puesto, fecha, dtpBaja.Value.Date)
            imp.AgregarParrafo(p)
        Next
        ' Two signature blocks; the name of the company's signer is left blank.
        imp.AgregarFirmas(New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Trabajador", trab.Nombre),
            Tuple.Create("Recibe por la empresa", "")})
        imp.VistaPrevia(Me)
    End Sub

    ' --- Finiquito ---
    Private Sub btnImprimirFiniquito_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnImprimirFiniquito.Click
        If resultado Is Nothing Then Return
        ' Printing works from resultado alone, whether fresh or reopened. Worker details are read
        ' again for the employee that resultado belongs to.
        Dim trab As DatosTrabajadorImpresion = DatosTrabajadorImpresion.Obtener(resultado.IdEmpleado)

        ' Si hay pagos por ley, es liquidación (Art. 50 LFT) y no finiquito: el reporte
        ' se llama distinto y lo hace saber al trabajador.
        Dim tituloDoc As String = If(resultado.Conceptos.Any(
            Function(c) c.Clave = "INDEM_3M" OrElse c.Clave = "INDEM_20D"),
            "FINIQUITO Y LIQUIDACIÓN", "FINIQUITO")
        ' NombreDocumento va con minúsculas: "Finiquito y liquidación - NOMBRE".
        Dim imp As New FormatoImpreso(tituloDoc)
        ' Replace changes only an uppercase Y with a space on each side, so the plain FINIQUITO
        ' title passes through unchanged.
        imp.NombreDocumento = tituloDoc.Replace(" Y ", " y ") & " - " & trab.Nombre
        ' El folio es el id de la baja: un finiquito impreso se reimprime reabriendo la baja.
        If idBajaActual > 0 Then imp.Folio = "Folio " & idBajaActual.ToString()
        imp.Identificacion = "Trabajador: " & trab.Nombre & "    Baja: " & resultado.FechaBaja.ToString("dd/MM/yyyy")

        imp.AgregarGenerales(New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Trabajador", trab.Nombre),
            Tuple.Create("No. de empleado", trab.Numero),
            Tuple.Create("Puesto", trab.Puesto),
            Tuple.Create("Centro de trabajo", trab.Sucursal),
            Tuple.Create("Fecha de ingreso", resultado.FechaIngreso.ToString("dd/MM/yyyy")),
            Tuple.Create("Fecha de baja", resultado.FechaBaja.ToString("dd/MM/yyyy")),
            Tuple.Create("Causa de la baja", modRhBajas.NombreTipo(resultado.Tipo)),
            Tuple.Create("Antigüedad", resultado.AniosServicio.ToString("0.##") & " años"),
            Tuple.Create("Salario diario", resultado.SalarioDiario.ToString("C2")),
            Tuple.Create("Salario diario integrado", resultado.SalarioDiarioIntegrado.ToString("C2")),
            Tuple.Create("RFC", trab.Rfc),
            Tuple.Create("NSS", trab.Nss)})

        ' Concepts are split by their Tipo text, and one that is neither PERCEPCION nor DEDUCCION
        ' falls in neither section. The totals below still come from resultado.
        Dim percepciones = resultado.Conceptos.Where(Function(c) c.Tipo = "PERCEPCION").ToList()
        Dim deducciones = resultado.Conceptos.Where(Function(c) c.Tipo = "DEDUCCION").ToList()
        imp.AgregarSeccion("Percepciones", LineasTexto(percepciones))
        ' The Percepciones section is always printed, even when empty; the deductions section is
        ' left out when there are none.
        If deducciones.Count > 0 Then imp.AgregarSeccion("Deducciones", LineasTexto(deducciones))

        imp.AgregarGenerales(New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Total percepciones", resultado.TotalPercepciones.ToString("C2")),
            Tuple.Create("Total deducciones", resultado.TotalDeducciones.ToString("C2")),
            Tuple.Create("NETO A PAGAR", resultado.Neto.ToString("C2"))})

        imp.AgregarNota("El ISR retenido es una estimación con las exenciones de ley (90 UMA por " &
            "año de servicio en la separación, 30 UMA al aguinaldo y 15 a la prima vacacional); " &
            "no incluye salarios vencidos de un juicio.")
        imp.AgregarParrafo("El trabajador manifiesta que recibe de conformidad las cantidades que " &
            "se detallan, que con ellas quedan cubiertos su salario, vacaciones, prima vacacional, " &
            "aguinaldo y demás prestaciones a que tuvo derecho durante la relación de trabajo, y " &
            "que no se le adeuda cantidad alguna por ningún otro concepto.")
        imp.AgregarFirmas(New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Trabajador (recibí de conformidad)", trab.Nombre),
            Tuple.Create("Por la empresa", ReporteEncabezado.NombreEmpresa())})
        imp.VistaPrevia(Me)
    End Sub

    ''' <summary>
    ''' Writes one line per concept as "Concepto: importe", adding the detail in parentheses when it
    ''' has text. For example, with a currency format that uses the dollar sign this gives
    ''' "Aguinaldo: $1,500.00  (15 días)". TrimEnd removes the final line break.
    ''' </summary>
    Private Shared Function LineasTexto(ByVal conceptos As List(Of ConceptoBaja)) As String
        Dim sb As New Text.StringBuilder
        For Each c In conceptos
            sb.Append(c.Concepto).Append(": ").Append(c.Importe.ToString("C2"))
            If Not String.IsNullOrWhiteSpace(c.Detalle) Then sb.Append("  (").Append(c.Detalle).Append(")")
            sb.AppendLine()
        Next
        Return sb.ToString().TrimEnd()
    End Function
End Class
