' Builds the prenomina window's layout in code and fills its branch and period selectors from
' MySQL. PrepararFormulario positions the header filters, the summary and detail grids, the
' capture inputs and the action buttons, then attaches everything to the form. It calls
' PrepararGridPrenomina and PrepararGridDetalle, which declare columns through AgregarColumna.
' Each column is bound by name, so any DataTable shown in these grids must use the same column
' names. CargarPeriodos and CargarSucursales each rebind their combo from a query, and both are
' also handed to the quick-add buttons as the reload step.
Imports MySql.Data.MySqlClient

Partial Public Class preNomina
    Inherits Form

    ''' <summary>
    ''' Every control gets an absolute pixel position. The later buttons are placed from the Right
    ''' and Top of controls positioned above them, so those position and size lines must run first.
    ''' </summary>
    Private Sub PrepararFormulario()
        Me.Text = "Prenomina"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1650, 790)
        Me.MinimumSize = New Size(800, 600)
        Me.AutoScroll = True
        ' AutoScrollMinSize matches ClientSize, so shrinking the window toward the 800x600 minimum
        ' brings up scrollbars instead of clipping the 1650x790 layout.
        Me.AutoScrollMinSize = New Size(1650, 790)

        Dim lblSucursal As New Label With {
            .Text = "Sucursal",
            .Location = New Point(20, 22),
            .AutoSize = True
        }
        cboSucursal.Location = New Point(80, 18)
        cboSucursal.Size = New Size(200, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        btnNuevaSucursal = CrearBotonAltaRapida("Agregar nueva sucursal")
        ' The button starts 4 px right of the combo's right edge (80+200+4 = 284) and matches the
        ' combo's height, so it must come after the combo's Location and Size.
        btnNuevaSucursal.Location = New Point(cboSucursal.Right + 4, cboSucursal.Top)
        btnNuevaSucursal.Size = New Size(26, cboSucursal.Height)
        ' VincularAltaRapida receives the quick-add button, the combo it serves, a factory that
        ' opens crudSucursales, and CargarSucursales as the step that refreshes the list.
        VincularAltaRapida(btnNuevaSucursal, cboSucursal, Function() New crudSucursales(), AddressOf CargarSucursales)

        Dim lblEmpleado As New Label With {
            .Text = "Empleado",
            .Location = New Point(20, 56),
            .AutoSize = True
        }
        txtEmpleado.Location = New Point(80, 52)
        txtEmpleado.Size = New Size(200, 24)
        ' CampoEmpleado is given the form, the text box, a function that reads the branch id from
        ' the combo, the incident filter callback, and a lambda that moves cboSucursal to a given
        ' branch id through SeguirAlEmpleado.
        campoEmpleado = New CampoEmpleado(Me, txtEmpleado,
            AddressOf IdSucursalDelCombo,
            AddressOf AplicarFiltroIncidencias,
            Sub(idSuc As Integer) SeguirAlEmpleado(cboSucursal, idSuc))

        Dim lblPeriodo As New Label With {
            .Text = "Periodo",
            .Location = New Point(325, 22),
            .AutoSize = True
        }
        cboPeriodo.Location = New Point(385, 18)
        cboPeriodo.Size = New Size(160, 24)
        cboPeriodo.DropDownStyle = ComboBoxStyle.DropDownList
        btnNuevoPeriodo = CrearBotonAltaRapida("Agregar nuevo periodo")
        btnNuevoPeriodo.Location = New Point(cboPeriodo.Right + 4, cboPeriodo.Top)
        btnNuevoPeriodo.Size = New Size(26, cboPeriodo.Height)
        ' The period quick-add works the same way as the branch one, using crudPeriodos and
        ' CargarPeriodos.
        VincularAltaRapida(btnNuevoPeriodo, cboPeriodo, Function() New crudPeriodos(), AddressOf CargarPeriodos)

        Dim lblInicio As New Label With {
            .Text = "Inicio",
            .Location = New Point(580, 22),
            .AutoSize = True
        }
        dtpInicio.Location = New Point(630, 18)
        dtpInicio.Size = New Size(120, 24)
        dtpInicio.Format = DateTimePickerFormat.Short
        ' The default range is seven days counting both ends: today minus six through today, for
        ' example the 10th to the 16th.
        dtpInicio.Value = Date.Today.AddDays(-6)

        Dim lblFin As New Label With {
            .Text = "Fin",
            .Location = New Point(770, 22),
            .AutoSize = True
        }
        dtpFin.Location = New Point(805, 18)
        dtpFin.Size = New Size(120, 24)
        dtpFin.Format = DateTimePickerFormat.Short
        dtpFin.Value = Date.Today

        ' These two buttons are hidden but are still added to Controls below, so code that
        ' references them keeps working.
        btnCalcular.Visible = False
        btnAplicarAdelantos.Visible = False

        btnVerChecadas.Text = "Ver checadas"
        btnVerChecadas.Location = New Point(950, 15)
        btnVerChecadas.Size = New Size(100, 30)

        btnJustificarFalta.Text = "Justificar"
        btnJustificarFalta.Location = New Point(1065, 15)
        btnJustificarFalta.Size = New Size(130, 30)

        chkSoloIncidencias.Text = "Solo incidencias"
        chkSoloIncidencias.Location = New Point(1210, 20)
        chkSoloIncidencias.Size = New Size(105, 22)

        cboTipoIncidencia.Location = New Point(1318, 18)
        cboTipoIncidencia.Size = New Size(70, 24)
        cboTipoIncidencia.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoIncidencia.Items.AddRange(New Object() {"Ambos", "Faltas", "Retardos"})
        ' Selecting index 0 ('Ambos') means the incident-type filter never starts with no
        ' selection.
        cboTipoIncidencia.SelectedIndex = 0

        btnGuardarPrenomina.Text = "Guardar avance"
        btnGuardarPrenomina.Location = New Point(20, 720)
        btnGuardarPrenomina.Size = New Size(130, 30)

        btnCerrarPrenomina.Text = "Cerrar prenomina"
        btnCerrarPrenomina.Location = New Point(165, 720)
        btnCerrarPrenomina.Size = New Size(130, 30)

        btnReabrirPrenomina.Text = "Reabrir prenomina"
        ' Reabrir uses exactly the same rectangle as Cerrar (165,720 at 130x30). The two would
        ' overlap if both were visible, and Reabrir starts hidden.
        btnReabrirPrenomina.Location = New Point(165, 720)
        btnReabrirPrenomina.Size = New Size(130, 30)
        btnReabrirPrenomina.BackColor = Color.MistyRose
        btnReabrirPrenomina.Visible = False

        btnVistaPrevia.Text = "Vista previa"
        btnVistaPrevia.Location = New Point(310, 720)
        btnVistaPrevia.Size = New Size(120, 30)

        btnVistaResumen.Text = "Vista resumen"
        btnVistaResumen.Location = New Point(445, 720)
        btnVistaResumen.Size = New Size(120, 30)

        btnReciboEmpleado.Text = "Recibo"
        btnReciboEmpleado.Location = New Point(580, 720)
        btnReciboEmpleado.Size = New Size(100, 30)

        btnVistaRecibos.Text = "Vista recibos"
        btnVistaRecibos.Location = New Point(695, 720)
        btnVistaRecibos.Size = New Size(110, 30)

        btnImprimirRecibos.Text = "Imprimir recibos"
        btnImprimirRecibos.Location = New Point(820, 720)
        btnImprimirRecibos.Size = New Size(125, 30)

        btnRestablecerEmpleado.Text = "Restablecer empleado"
        btnRestablecerEmpleado.Location = New Point(960, 720)
        btnRestablecerEmpleado.Size = New Size(160, 30)
        btnRestablecerEmpleado.BackColor = Color.MistyRose

        btnEtiquetas.Text = "Etiquetas"
        btnEtiquetas.Location = New Point(1135, 720)
        btnEtiquetas.Size = New Size(100, 30)

        lblResumen.Text = ""
        lblResumen.Location = New Point(320, 55)
        lblResumen.Size = New Size(1285, 22)
        lblResumen.Font = New Font(lblResumen.Font, FontStyle.Bold)

        lblEstadoPrenomina.Text = ""
        lblEstadoPrenomina.AutoSize = True
        lblEstadoPrenomina.Location = New Point(1440, 8)
        ' At 30 pt this label is tall enough to reach from y=8 into the lblResumen row at y=55.
        ' The BringToFront call at the end keeps it drawn above its neighbours.
        lblEstadoPrenomina.Font = New Font("Segoe UI", 30.0F, FontStyle.Bold)
        lblEstadoPrenomina.BackColor = Color.Transparent

        dgvPrenomina.Location = New Point(20, 85)
        dgvPrenomina.Size = New Size(1585, 365)
        dgvPrenomina.AllowUserToAddRows = False
        dgvPrenomina.AllowUserToDeleteRows = False
        dgvPrenomina.ReadOnly = True
        dgvPrenomina.MultiSelect = False
        dgvPrenomina.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvPrenomina.RowHeadersVisible = False
        ' With AutoGenerateColumns off, only the columns declared in PrepararGridPrenomina appear,
        ' even if the bound table has extra fields.
        dgvPrenomina.AutoGenerateColumns = False
        ' Header colours and fonts assigned to this grid are honoured only when visual styles for
        ' headers are disabled.
        dgvPrenomina.EnableHeadersVisualStyles = False
        PrepararGridPrenomina()

        Dim lblDetalle As New Label With {
            .Text = "Detalle del empleado seleccionado",
            .Location = New Point(20, 465),
            .AutoSize = True
        }

        dgvDetalle.Location = New Point(20, 490)
        dgvDetalle.Size = New Size(1585, 155)
        dgvDetalle.AllowUserToAddRows = False
        dgvDetalle.AllowUserToDeleteRows = False
        dgvDetalle.ReadOnly = True
        dgvDetalle.MultiSelect = False
        dgvDetalle.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvDetalle.RowHeadersVisible = False
        dgvDetalle.AutoGenerateColumns = False
        PrepararGridDetalle()

        Dim lblCapturaValor As New Label With {
            .Text = "Valor/importe",
            .Location = New Point(20, 665),
            .AutoSize = True
        }
        numCapturaValor.Location = New Point(100, 662)
        numCapturaValor.Size = New Size(120, 24)
        numCapturaValor.DecimalPlaces = 2
        ' Minimum is left at the NumericUpDown default of 0, so captures range from 0 to 1,000,000
        ' with two decimals.
        numCapturaValor.Maximum = 1000000

        Dim lblCapturaFactor As New Label With {
            .Text = "Factor/cantidad",
            .Location = New Point(240, 665),
            .AutoSize = True
        }
        numCapturaFactor.Location = New Point(340, 662)
        numCapturaFactor.Size = New Size(120, 24)
        numCapturaFactor.DecimalPlaces = 2
        numCapturaFactor.Maximum = 1000000

        btnAutorizarConcepto.Text = "Autorizar concepto"
        btnAutorizarConcepto.Location = New Point(485, 658)
        btnAutorizarConcepto.Size = New Size(180, 30)
        ' Both concept buttons start disabled and stay so until other code enables them.
        btnAutorizarConcepto.Enabled = False

        btnDarDeBajaConcepto.Text = "Dar de baja concepto"
        btnDarDeBajaConcepto.Location = New Point(675, 658)
        btnDarDeBajaConcepto.Size = New Size(180, 30)
        btnDarDeBajaConcepto.Enabled = False

        btnDiferirPrestamo.Text = "Diferir prestamo"
        btnDiferirPrestamo.Location = New Point(880, 658)
        btnDiferirPrestamo.Size = New Size(130, 30)

        btnDiferirAdelanto.Text = "Diferir adelanto"
        btnDiferirAdelanto.Location = New Point(1025, 658)
        btnDiferirAdelanto.Size = New Size(130, 30)

        btnConceptoUnico.Text = "+ Bono/deduccion unico"
        btnConceptoUnico.Location = New Point(1170, 658)
        btnConceptoUnico.Size = New Size(180, 30)
        btnConceptoUnico.BackColor = Color.FromArgb(215, 245, 215)
        btnConceptoUnico.ForeColor = Color.DarkGreen

        ' Any change to either number sets _capturaModificada, including changes made from code
        ' rather than by the user.
        AddHandler numCapturaValor.ValueChanged, Sub(s As Object, ev As EventArgs) _capturaModificada = True
        AddHandler numCapturaFactor.ValueChanged, Sub(s As Object, ev As EventArgs) _capturaModificada = True
        AddHandler btnAutorizarConcepto.Click, AddressOf BtnAutorizarConcepto_Click
        AddHandler btnDarDeBajaConcepto.Click, AddressOf BtnDarDeBajaConcepto_Click
        AddHandler btnConceptoUnico.Click, AddressOf BtnConceptoUnico_Click

        ' All controls, hidden ones included, become children of the form here. The labels were
        ' created as locals, so this is their only attachment.
        Me.Controls.AddRange(New Control() {
            lblEmpleado, txtEmpleado, lblPeriodo, cboPeriodo, btnNuevoPeriodo,
            lblSucursal, cboSucursal, btnNuevaSucursal,
            lblInicio, dtpInicio, lblFin, dtpFin,
            btnCalcular, btnVerChecadas, btnAplicarAdelantos, btnJustificarFalta,
            chkSoloIncidencias, cboTipoIncidencia, lblResumen, lblEstadoPrenomina,
            dgvPrenomina, lblDetalle, dgvDetalle,
            lblCapturaValor, numCapturaValor, lblCapturaFactor, numCapturaFactor,
            btnAutorizarConcepto, btnDarDeBajaConcepto, btnConceptoUnico,
            btnDiferirPrestamo, btnDiferirAdelanto,
            btnGuardarPrenomina, btnCerrarPrenomina, btnReabrirPrenomina, btnVistaPrevia, btnVistaResumen,
            btnReciboEmpleado, btnVistaRecibos, btnImprimirRecibos, btnEtiquetas, btnRestablecerEmpleado
        })
        ' Bringing the label to the top of the z-order keeps it visible over lblResumen and the
        ' grid, which it may overlap.
        lblEstadoPrenomina.BringToFront()
    End Sub

    Private Sub PrepararGridPrenomina()
        ' Clearing first lets this routine run again without duplicating columns.
        dgvPrenomina.Columns.Clear()
        AgregarColumna(dgvPrenomina, "id_empleado", "ID", 50)
        AgregarColumna(dgvPrenomina, "id_sucursal", "id_sucursal", 50)
        AgregarColumna(dgvPrenomina, "empleado", "Empleado", 260)
        AgregarColumna(dgvPrenomina, "numero", "Numero", 70)
        AgregarColumna(dgvPrenomina, "sucursal", "Sucursal", 120)
        AgregarColumna(dgvPrenomina, "tipo_pago", "Tipo pago", 80)
        ' "C2" shows currency with two decimals in the current culture. AgregarColumna also
        ' right-aligns every formatted column.
        AgregarColumna(dgvPrenomina, "sueldo_base", "Sueldo base", 90, "C2")
        AgregarColumna(dgvPrenomina, "dias_trabajados", "Dias", 55)
        AgregarColumna(dgvPrenomina, "faltas", "Faltas", 55)
        AgregarColumna(dgvPrenomina, "justificadas", "Justif.", 60)
        AgregarColumna(dgvPrenomina, "retardos", "Retardos", 70)
        AgregarColumna(dgvPrenomina, "bonos", "Bonos", 90, "C2")
        AgregarColumna(dgvPrenomina, "viajes", "Viajes", 90, "C2")
        AgregarColumna(dgvPrenomina, "descuento_faltas", "Desc. faltas", 95, "C2")
        AgregarColumna(dgvPrenomina, "deducciones", "Deducciones", 95, "C2")
        AgregarColumna(dgvPrenomina, "prestamos", "Prestamos", 90, "C2")
        AgregarColumna(dgvPrenomina, "adelantos", "Adelantos", 90, "C2")
        AgregarColumna(dgvPrenomina, "neto", "Neto", 95, "C2")
        AgregarColumna(dgvPrenomina, "tope", "Aviso", 260)
        ' tope and id_sucursal stay in the grid, hidden, so their cell values can still be read
        ' from each row.
        dgvPrenomina.Columns("tope").Visible = False
        dgvPrenomina.Columns("id_sucursal").Visible = False
        ' The minimum width of 240 is below the initial 260, so the user can narrow the employee
        ' column by at most 20 px.
        dgvPrenomina.Columns("empleado").MinimumWidth = 240
    End Sub

    ''' <summary>
    ''' Defines the detail grid the same way. Clearing first prevents duplicate columns on repeat
    ''' calls.
    ''' </summary>
    Private Sub PrepararGridDetalle()
        dgvDetalle.Columns.Clear()
        AgregarColumna(dgvDetalle, "id_concepto", "id_concepto", 50)
        AgregarColumna(dgvDetalle, "concepto", "Concepto", 240)
        AgregarColumna(dgvDetalle, "tipo", "Tipo", 85)
        AgregarColumna(dgvDetalle, "origen", "Origen", 130)
        AgregarColumna(dgvDetalle, "regla", "Regla", 180)
        AgregarColumna(dgvDetalle, "tipo_calculo", "Calculo", 120)
        AgregarColumna(dgvDetalle, "factor_base", "Factor base", 90, "N2")
        AgregarColumna(dgvDetalle, "captura_valor", "Valor usado", 90, "N2")
        AgregarColumna(dgvDetalle, "captura_factor", "Factor capt.", 90, "N2")
        AgregarColumna(dgvDetalle, "aprobado", "Aprobado", 80)
        AgregarColumna(dgvDetalle, "editable_prenomina", "Editable", 70)
        AgregarColumna(dgvDetalle, "removible", "Removible", 70)
        AgregarColumna(dgvDetalle, "importe", "Importe", 95, "C2")
        AgregarColumna(dgvDetalle, "observacion", "Observacion", 360)
        dgvDetalle.Columns("id_concepto").Visible = False
        dgvDetalle.Columns("removible").Visible = False
        ' Fill makes observacion take the width left over after the fixed columns.
        dgvDetalle.Columns("observacion").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    ''' <summary>
    ''' The column Name and DataPropertyName are both set to nombre, so code can index a cell by the
    ''' same key as the data field. Alignment changes only when a format is supplied; unformatted
    ''' columns keep the default alignment.
    ''' </summary>
    Private Sub AgregarColumna(grid As DataGridView, nombre As String, titulo As String, ancho As Integer, Optional formato As String = "")
        Dim col As New DataGridViewTextBoxColumn()
        col.Name = nombre
        col.HeaderText = titulo
        col.DataPropertyName = nombre
        col.Width = ancho
        If formato <> "" Then
            col.DefaultCellStyle.Format = formato
            col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        grid.Columns.Add(col)
    End Sub

    ''' <summary>
    ''' Rebinds cboPeriodo to the active periods, ordered by dias and then descripcion. Setting
    ''' DataSource replaces the previous list.
    ''' </summary>
    Private Sub CargarPeriodos()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                ' IFNULL(estatus,1)=1 treats a NULL status as active, so only rows whose estatus
                ' is explicitly some other value are excluded.
                Using da As New MySqlDataAdapter("SELECT id, descripcion, dias FROM periodos WHERE IFNULL(estatus,1)=1 ORDER BY dias, descripcion", cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    cboPeriodo.DataSource = dt
                    cboPeriodo.DisplayMember = "descripcion"
                    cboPeriodo.ValueMember = "id"
                    ' If a period described as 'Semanal' is listed, the selection goes to its id.
                    ' Otherwise it goes to the first row, the one with the fewest dias. An empty
                    ' table leaves nothing selected.
                    If dt.Select("descripcion = 'Semanal'").Length > 0 Then
                        cboPeriodo.SelectedValue = dt.Select("descripcion = 'Semanal'")(0)("id")
                    ElseIf dt.Rows.Count > 0 Then
                        cboPeriodo.SelectedIndex = 0
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' On any failure, including a connection or query error, the user sees the message and
            ' the combo keeps whatever binding it already had.
            MessageBox.Show("No se pudieron cargar periodos: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Rebinds cboSucursal to the active branches, with a synthetic 'Todas' row whose id is 0 and
    ''' whose orden_importancia is NULL.
    ''' </summary>
    Private Sub CargarSucursales()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Dim sql As String = "SELECT 0 AS id, 'Todas' AS nombre, NULL AS orden_importancia " &
                                    "UNION ALL SELECT id, nombre, orden_importancia FROM sucursales WHERE IFNULL(activo,1)=1 " &
                                    Sesion.FiltroSucursalSql("id") & "ORDER BY id"
                Using da As New MySqlDataAdapter(sql, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    cboSucursal.DataSource = dt
                    cboSucursal.DisplayMember = "nombre"
                    cboSucursal.ValueMember = "id"
                    ' The initial branch comes from Sesion.SucursalDefault applied to the loaded
                    ' table. AplicarPeriodoDefaultSucursal runs only after that selection is made,
                    ' so it sees the chosen branch.
                    cboSucursal.SelectedValue = Sesion.SucursalDefault(dt)
                    AplicarPeriodoDefaultSucursal()
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar sucursales: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

End Class
