' Shows a filterable report of payroll concepts (BONO, VIAJE, DEDUCCION) from pre-payrolls whose
' period overlaps a date range, and labels each one as won/lost or applied/not applied. At load
' the form lays out its own controls in code, then fills the combos and the branch list while the
' cargando flag suppresses their change events, then runs one query. After that, every filter
' change re-runs the query. Each load colors the rows by result, blanks repeated employee cells
' during formatting and totals bonuses and deductions in the summary label. Printing either sends
' the grid as it is or regroups its bound table into per-employee blocks.
Imports MySql.Data.MySqlClient
Imports System.Drawing
Imports System.Windows.Forms

Public Class repConceptosNominaGanados

    ''' <summary>
    ''' Set True while Load fills the combos and date pickers, so the change events they fire do not
    ''' run CargarReporte against half-filled filters.
    ''' </summary>
    Private cargando As Boolean = False

    Private Sub repConceptosNominaGanados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cargando = True
        PrepararFormulario()
        CargarCombos()
        CargarSucursales()
        cargando = False
        ' This explicit call is needed because every change event raised during setup was ignored
        ' while cargando was True.
        CargarReporte()
    End Sub

    Private Sub PrepararFormulario()
        Text = "Reporte de bonos y deducciones"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1320, 760)
        MinimumSize = New Size(1180, 680)

        Dim lblSuc As New Label With {.Text = "Sucursal", .Location = New Point(20, 22), .AutoSize = True}
        cboSucursal.Location = New Point(85, 18)
        cboSucursal.Size = New Size(250, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblTipo As New Label With {.Text = "Tipo", .Location = New Point(355, 22), .AutoSize = True}
        cboTipo.Location = New Point(395, 18)
        cboTipo.Size = New Size(140, 24)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblRes As New Label With {.Text = "Resultado", .Location = New Point(555, 22), .AutoSize = True}
        cboResultado.Location = New Point(630, 18)
        cboResultado.Size = New Size(170, 24)
        cboResultado.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblInicio As New Label With {.Text = "Inicio", .Location = New Point(20, 58), .AutoSize = True}
        dtpInicio.Location = New Point(85, 54)
        dtpInicio.Size = New Size(115, 24)
        dtpInicio.Format = DateTimePickerFormat.Short
        ' By default the range runs from one month back to today. The query keeps any pre-payroll
        ' whose period overlaps that range, not only those that fall fully inside it.
        dtpInicio.Value = Date.Today.AddMonths(-1)

        Dim lblFin As New Label With {.Text = "Fin", .Location = New Point(220, 58), .AutoSize = True}
        dtpFin.Location = New Point(255, 54)
        dtpFin.Size = New Size(115, 24)
        dtpFin.Format = DateTimePickerFormat.Short
        dtpFin.Value = Date.Today

        btnImprimir.Text = "Imprimir"
        btnImprimir.Location = New Point(825, 15)
        btnImprimir.Size = New Size(110, 30)

        btnAgrupado.Text = "Por empleado..."
        btnAgrupado.Location = New Point(940, 15)
        btnAgrupado.Size = New Size(130, 30)

        lblResumen.Location = New Point(400, 58)
        lblResumen.Size = New Size(850, 24)
        lblResumen.Font = New Font(lblResumen.Font, FontStyle.Bold)

        dgvConceptos.Location = New Point(20, 95)
        dgvConceptos.Size = New Size(1260, 600)
        dgvConceptos.AllowUserToAddRows = False
        dgvConceptos.AllowUserToDeleteRows = False
        dgvConceptos.ReadOnly = True
        dgvConceptos.MultiSelect = False
        dgvConceptos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvConceptos.RowHeadersVisible = False
        ' Only the columns defined in PrepararGrid appear, each bound through DataPropertyName, so
        ' extra columns returned by the query stay hidden.
        dgvConceptos.AutoGenerateColumns = False
        dgvConceptos.EnableHeadersVisualStyles = False
        PrepararGrid()

        Controls.AddRange(New Control() {lblSuc, cboSucursal, lblTipo, cboTipo, lblRes, cboResultado,
            lblInicio, dtpInicio, lblFin, dtpFin, btnImprimir, btnAgrupado, lblResumen, dgvConceptos})
    End Sub

    Private Sub PrepararGrid()
        dgvConceptos.Columns.Clear()
        AgregarColumna("numero", "Numero", 70)
        AgregarColumna("fecha_inicio", "Inicio", 90, "dd/MM/yyyy")
        AgregarColumna("fecha_fin", "Fin", 90, "dd/MM/yyyy")
        AgregarColumna("estado_prenomina", "Prenomina", 90)
        AgregarColumna("sucursal", "Sucursal", 135)
        AgregarColumna("empleado", "Empleado", 220)
        AgregarColumna("concepto", "Concepto", 170)
        AgregarColumna("tipo", "Tipo", 85)
        AgregarColumna("resultado", "Resultado", 100)
        AgregarColumna("origen", "Origen", 110)
        AgregarColumna("regla", "Regla", 150)
        AgregarColumna("importe", "Importe", 90, "C2")
        AgregarColumna("aprobado", "Aprobado", 80)
        AgregarColumna("observacion", "Observacion", 260)
    End Sub

    ''' <summary>
    ''' Name and DataPropertyName share one string, so each name must match a column alias in the
    ''' CargarReporte query. Resaltar, the formatting handler and the grouping code also read cells
    ''' by that name. Only the C2 currency format gets right alignment; date formats keep the
    ''' default alignment.
    ''' </summary>
    Private Sub AgregarColumna(nombre As String, titulo As String, ancho As Integer, Optional formato As String = "")
        Dim col As New DataGridViewTextBoxColumn
        col.Name = nombre
        col.DataPropertyName = nombre
        col.HeaderText = titulo
        col.Width = ancho
        If formato <> "" Then
            col.DefaultCellStyle.Format = formato
            If formato = "C2" Then col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        dgvConceptos.Columns.Add(col)
    End Sub

    Private Sub CargarCombos()
        cboTipo.Items.Clear()
        cboTipo.Items.AddRange(New Object() {"TODOS", "BONO", "VIAJE", "DEDUCCION"})
        cboTipo.SelectedIndex = 0

        cboResultado.Items.Clear()
        cboResultado.Items.AddRange(New Object() {"TODOS", "GANADOS/APLICADOS", "PERDIDOS/NO APLICADOS"})
        cboResultado.SelectedIndex = 0
    End Sub

    Private Sub CargarSucursales()
        Try
            Using conn = variables.ObtenerConexion()
                conn.Open()
                ' The literal row with id 0 is the "Todas" entry, which CargarReporte treats as no
                ' branch filter. The session filter is appended to the second SELECT only, so it
                ' limits the real branches but never removes "Todas".
                Dim sql As String = "SELECT 0 AS id, 'Todas' AS nombre UNION ALL SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 " & Sesion.FiltroSucursalSql("id") & " ORDER BY id"
                Using da As New MySqlDataAdapter(sql, conn)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    cboSucursal.DataSource = dt
                    cboSucursal.DisplayMember = "nombre"
                    cboSucursal.ValueMember = "id"
                    ' Assigning DataSource and SelectedValue raises SelectedIndexChanged, but
                    ' cargando is still True here, so no query runs.
                    cboSucursal.SelectedValue = 0
                End Using
            End Using
        Catch ex As Exception
            ' After a failure the combo has no data source and SelectedValue stays Nothing, so
            ' CargarReporte returns at its guard.
            MessageBox.Show("No se pudieron cargar sucursales: " & ex.Message, "Conceptos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarReporte()
        If cargando OrElse cboSucursal.SelectedValue Is Nothing Then Return
        Try
            Using conn = variables.ObtenerConexion()
                conn.Open()
                ' resultado depends on the type and the sign of importe. A BONO or VIAJE with
                ' importe 50 is "Ganado"; with 0 or NULL it is "Perdido". A DEDUCCION with 50 is
                ' "Aplicado"; any other case, including an unknown type, is "No aplicado".
                ' Concepts join their detail row on both the pre-payroll id and the employee.
                Dim sql As String = "SELECT p.fecha_inicio, p.fecha_fin, p.estado AS estado_prenomina, d.sucursal, d.empleado, d.numero, " &
                    "c.concepto, c.tipo, CASE WHEN c.tipo IN ('BONO','VIAJE') AND c.importe > 0 THEN 'Ganado' " &
                    "     WHEN c.tipo IN ('BONO','VIAJE') THEN 'Perdido' " &
                    "     WHEN c.tipo='DEDUCCION' AND c.importe > 0 THEN 'Aplicado' " &
                    "     ELSE 'No aplicado' END AS resultado, " &
                    "c.origen, c.regla, c.importe, c.aprobado, IFNULL(c.observacion,'') AS observacion " &
                    "FROM prenomina_detalle_conceptos c " &
                    "INNER JOIN prenomina_detalle d ON d.id_prenomina = c.id_prenomina AND d.id_empleado_real = c.id_empleado_real " &
                    "INNER JOIN prenominas p ON p.id = c.id_prenomina " &
                    "WHERE p.fecha_inicio <= @fin AND p.fecha_fin >= @inicio " & Sesion.FiltroSucursalSql("d.id_sucursal")
                ' Each optional clause has a matching parameter added below under the same
                ' condition, and the two must stay in step.
                If CInt(cboSucursal.SelectedValue) > 0 Then sql &= " AND d.id_sucursal=@idSucursal "
                If cboTipo.Text <> "TODOS" Then sql &= " AND c.tipo=@tipo "
                ' This filter mirrors the CASE: importe > 0 is Ganado/Aplicado, while NULL or a
                ' non-positive value is the opposite. The two choices therefore split the rows
                ' with no overlap.
                If cboResultado.Text = "GANADOS/APLICADOS" Then
                    sql &= " AND c.importe > 0 "
                ElseIf cboResultado.Text = "PERDIDOS/NO APLICADOS" Then
                    sql &= " AND (c.importe IS NULL OR c.importe <= 0) "
                End If
                ' Rows are grouped by branch and then by employee, with the newest period first
                ' and BONO before other types. The blanking in CellFormatting depends on rows of
                ' the same employee being next to each other.
                sql &= " ORDER BY d.sucursal, d.empleado, p.fecha_inicio DESC, IF(c.tipo='BONO',0,1), c.concepto"

                Using cmd As New MySqlCommand(sql, conn)
                    ' .Date drops the time part, so the comparison works on whole days.
                    cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                    If CInt(cboSucursal.SelectedValue) > 0 Then cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = CInt(cboSucursal.SelectedValue)
                    If cboTipo.Text <> "TODOS" Then cmd.Parameters.Add("@tipo", MySqlDbType.VarString).Value = cboTipo.Text
                    Dim dt As New DataTable
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    dgvConceptos.DataSource = dt
                    ' The employee count uses distinct name strings, so two employees with the
                    ' same name count once. Only BONO goes into the bonus total: rows of BONO 100,
                    ' VIAJE 50 and DEDUCCION 30 show Bonos 100 and Deducciones 30.
                    lblResumen.Text = "Mostrando: " & dt.Rows.Count &
                        " renglones de " & dt.AsEnumerable().Select(Function(f) f("empleado").ToString()).Distinct().Count() &
                        " empleado(s)    Bonos: " & SumarFiltrado(dt, "BONO").ToString("C2") &
                        "    Deducciones: " & SumarFiltrado(dt, "DEDUCCION").ToString("C2")
                End Using
            End Using
            Resaltar()
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el reporte de conceptos: " & ex.Message, "Conceptos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Resaltar()
        For Each fila As DataGridViewRow In dgvConceptos.Rows
            If fila.IsNewRow Then Continue For
            ' A null cell counts as empty text and is colored like a lost concept.
            Dim resultado As String = (If(fila.Cells("resultado").Value, "")).ToString()
            ' Every other value, including "Perdido" and "No aplicado", takes the red style.
            If resultado = "Ganado" OrElse resultado = "Aplicado" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
                fila.DefaultCellStyle.ForeColor = Color.DarkGreen
            Else
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 225, 225)
                fila.DefaultCellStyle.ForeColor = Color.Maroon
            End If
        Next
    End Sub

    Private Sub dgvConceptos_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgvConceptos.CellFormatting
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim columna As String = dgvConceptos.Columns(e.ColumnIndex).Name
        ' Only these three identifying columns are ever blanked or bolded; all other cells keep
        ' their values.
        If columna <> "empleado" AndAlso columna <> "numero" AndAlso columna <> "sucursal" Then Return
        ' Names are read from the grid rows themselves, so the comparison follows the grid's
        ' current order.
        Dim dt As DataTable = TryCast(dgvConceptos.DataSource, DataTable)
        If dt Is Nothing OrElse e.RowIndex >= dt.Rows.Count Then Return
        ' The first row has no row above it, so it is never blanked and its employee name is
        ' always bold.
        If e.RowIndex = 0 Then
            If columna = "empleado" Then e.CellStyle.Font = New Font(dgvConceptos.Font, FontStyle.Bold)
            Return
        End If
        Dim actual As String = Convert.ToString(dgvConceptos.Rows(e.RowIndex).Cells("empleado").Value)
        Dim anterior As String = Convert.ToString(dgvConceptos.Rows(e.RowIndex - 1).Cells("empleado").Value)
        ' The comparison uses the employee name only, so numero and sucursal are also blanked
        ' whenever the name matches the row above. FormattingApplied marks the empty text as
        ' final.
        If actual = anterior Then
            e.Value = ""
            e.FormattingApplied = True
        ElseIf columna = "empleado" Then
            e.CellStyle.Font = New Font(dgvConceptos.Font, FontStyle.Bold)
        End If
    End Sub

    ''' <summary>
    ''' The type match ignores case, and VIAJE rows are not counted under BONO.
    ''' </summary>
    Private Function SumarFiltrado(dt As DataTable, tipo As String) As Decimal
        Dim total As Decimal = 0D
        For Each fila As DataRow In dt.Rows
            If fila("tipo").ToString().Equals(tipo, StringComparison.OrdinalIgnoreCase) Then total += ValorDecimal(fila("importe"))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Parsing tries the current culture first and then the invariant culture. A null, DBNull or
    ''' unparsable value yields 0, so one bad cell never stops a total.
    ''' </summary>
    Private Function ValorDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim resultado As Decimal
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, resultado) Then Return resultado
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, resultado) Then Return resultado
        Return 0D
    End Function

    ''' <summary>
    ''' One handler serves all five filters, so any change re-queries right away once loading has
    ''' finished.
    ''' </summary>
    Private Sub Filtro_Cambio(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged, cboTipo.SelectedIndexChanged, cboResultado.SelectedIndexChanged, dtpInicio.ValueChanged, dtpFin.ValueChanged
        If Not cargando Then CargarReporte()
    End Sub

    Private Sub btnImprimir_Click(sender As Object, e As EventArgs) Handles btnImprimir.Click
        ReporteEncabezado.ImprimirDataGridView(dgvConceptos, "Bonos y deducciones", True, Subtitulo())
    End Sub

    Private Function Subtitulo() As String
        Return cboSucursal.Text & "  |  " & dtpInicio.Value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) &
            " al " & dtpFin.Value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) &
            If(cboTipo.Text = "TODOS", "", "  |  " & cboTipo.Text) &
            If(cboResultado.Text = "TODOS", "", "  |  " & cboResultado.Text)
    End Function

    ''' <summary>
    ''' Grouping reads the bound DataTable in query order, not the grid's sorted view, so blocks
    ''' follow branch and employee order.
    ''' </summary>
    Private Sub btnAgrupado_Click(sender As Object, e As EventArgs) Handles btnAgrupado.Click
        Dim dt As DataTable = TryCast(dgvConceptos.DataSource, DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("No hay conceptos con los filtros de arriba.", "Bonos y deducciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim bloques As New List(Of modImpresionPorEmpleado.BloqueEmpleado)
        Dim porEmpleado As New Dictionary(Of String, modImpresionPorEmpleado.BloqueEmpleado)
        For Each fila As DataRow In dt.Rows
            Dim empleado As String = Convert.ToString(fila("empleado"))
            Dim numero As String = Convert.ToString(fila("numero"))
            ' The key combines number and name, so two employees with the same name stay separate.
            ' The dictionary finds an existing block, and the list keeps blocks in
            ' first-appearance order.
            Dim clave As String = numero & "|" & empleado
            Dim bloque As modImpresionPorEmpleado.BloqueEmpleado = Nothing
            If Not porEmpleado.TryGetValue(clave, bloque) Then
                bloque = New modImpresionPorEmpleado.BloqueEmpleado With {
                    .Encabezado = If(numero = "", empleado, numero & "  ·  " & empleado),
                    .Detalle = Convert.ToString(fila("sucursal"))
                }
                porEmpleado(clave) = bloque
                bloques.Add(bloque)
            End If
            Dim resultado As String = Convert.ToString(fila("resultado"))
            ' Lost or non-applied concepts carry their result in lowercase as the note, for
            ' example "perdido"; concepts that took effect get an empty note.
            Dim sinEfecto As Boolean = resultado = "Perdido" OrElse resultado = "No aplicado"
            bloque.Conceptos.Add(New modImpresionPorEmpleado.ConceptoImpreso With {
                .Concepto = Convert.ToString(fila("concepto")),
                .EsBono = modConceptoNomina.EsPercepcion(Convert.ToString(fila("tipo"))),
                .Importe = ValorDecimal(fila("importe")),
                .Nota = If(sinEfecto, resultado.ToLowerInvariant(), "")
            })
        Next
        modImpresionPorEmpleado.Imprimir(bloques, "Bonos y deducciones por empleado", Subtitulo(), Me)
    End Sub

End Class
