' Shows one employee's payroll receipt for a date range: a header with identity and totals, money
' grids for earnings and deductions, and a day-by-day attendance grid read from MySQL. The
' constructor stores the summary row, detail table and dates, lays out the controls, then fills
' every grid. Totals come only from the summary row. The money grids mix summary fields with
' detail rows and skip detail rows whose origin is ASISTENCIA. The outstanding loan balance is
' queried once and cached for the form's lifetime, and printing and preview pass the same summary
' and detail to recibosNominaPrinter together with the checkbox state.
Imports MySql.Data.MySqlClient

Public Class reciboNominaEmpleado

    ''' <summary>
    ''' Summary row for the employee; the code reads empleado, numero, sucursal, id_empleado,
    ''' sueldo_base, bonos, descuento_faltas, deducciones, prestamos, adelantos, faltas, neto and,
    ''' if present, viajes.
    ''' </summary>
    Private ReadOnly empleadoResumen As DataRow
    ''' <summary>
    ''' Concept lines for this employee, each read through its tipo, origen, concepto, importe and
    ''' observacion columns.
    ''' </summary>
    Private ReadOnly detalleConceptos As DataTable
    ''' <summary>
    ''' Both dates are truncated to midnight in the constructor, so day-by-day comparisons and
    ''' dictionary lookups against DATE() results match by calendar day.
    ''' </summary>
    Private ReadOnly fechaInicio As Date
    Private ReadOnly fechaFin As Date

    ''' <summary>
    ''' Nothing means the balance has not been queried yet. After the first query, even a failed one
    ''' that stored 0, the cached value is reused.
    ''' </summary>
    Private saldoPrestamosCache As Decimal? = Nothing

    Public Sub New(ByVal resumenEmpleado As DataRow, ByVal detalle As DataTable, ByVal inicio As Date, ByVal fin As Date)
        empleadoResumen = resumenEmpleado
        detalleConceptos = detalle
        fechaInicio = inicio.Date
        fechaFin = fin.Date
        ' Layout must run first: the grids do not auto-generate columns, so their columns must
        ' exist before CargarRecibo assigns data sources. CrearPercepciones also reads the
        ' checkbox that PrepararFormulario sets to False.
        PrepararFormulario()
        CargarRecibo()
    End Sub

    ''' <summary>
    ''' Places every control at fixed pixel positions. The three section labels are created here and
    ''' are reachable only through Controls.
    ''' </summary>
    Private Sub PrepararFormulario()
        Text = "Recibo de nomina"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New System.Drawing.Size(1180, 760)
        MinimumSize = New System.Drawing.Size(1040, 700)

        lblTitulo.Location = New System.Drawing.Point(18, 16)
        lblTitulo.Size = New System.Drawing.Size(1120, 24)
        lblTitulo.Font = New System.Drawing.Font(lblTitulo.Font, FontStyle.Bold)

        lblTotales.Location = New System.Drawing.Point(18, 45)
        lblTotales.Size = New System.Drawing.Size(1120, 24)
        lblTotales.Font = New System.Drawing.Font(lblTotales.Font, FontStyle.Bold)

        Dim lblPercepciones As New Label() With {
            .Text = "Dinero - Percepciones",
            .Location = New System.Drawing.Point(18, 82),
            .AutoSize = True,
            .Font = New System.Drawing.Font(Font, FontStyle.Bold)
        }

        dgvPercepciones.Location = New System.Drawing.Point(18, 108)
        dgvPercepciones.Size = New System.Drawing.Size(560, 235)
        PrepararGridDinero(dgvPercepciones)

        Dim lblDeducciones As New Label() With {
            .Text = "Dinero - Deducciones",
            .Location = New System.Drawing.Point(600, 82),
            .AutoSize = True,
            .Font = New System.Drawing.Font(Font, FontStyle.Bold)
        }

        dgvDeducciones.Location = New System.Drawing.Point(600, 108)
        dgvDeducciones.Size = New System.Drawing.Size(560, 235)
        PrepararGridDinero(dgvDeducciones)

        Dim lblChecadas As New Label() With {
            .Text = "Checadas del periodo",
            .Location = New System.Drawing.Point(18, 365),
            .AutoSize = True,
            .Font = New System.Drawing.Font(Font, FontStyle.Bold)
        }

        dgvChecadas.Location = New System.Drawing.Point(18, 390)
        dgvChecadas.Size = New System.Drawing.Size(1142, 300)
        PrepararGridChecadas()

        chkQuienAutorizo.Text = "Mostrar quien autorizo"
        chkQuienAutorizo.Location = New System.Drawing.Point(18, 716)
        chkQuienAutorizo.Size = New System.Drawing.Size(220, 24)
        chkQuienAutorizo.Checked = False

        btnVistaPrevia.Text = "Vista previa"
        btnVistaPrevia.Location = New System.Drawing.Point(810, 710)
        btnVistaPrevia.Size = New System.Drawing.Size(105, 32)

        btnImprimir.Text = "Imprimir"
        btnImprimir.Location = New System.Drawing.Point(930, 710)
        btnImprimir.Size = New System.Drawing.Size(105, 32)

        btnCerrar.Text = "Cerrar"
        btnCerrar.Location = New System.Drawing.Point(1055, 710)
        btnCerrar.Size = New System.Drawing.Size(105, 32)
        ' With DialogResult set, clicking Cerrar closes the form when it is shown as a dialog;
        ' AcceptButton lets Enter trigger it too.
        btnCerrar.DialogResult = DialogResult.OK
        AcceptButton = btnCerrar

        Controls.AddRange(New Control() {lblTitulo, lblTotales, lblPercepciones, dgvPercepciones, lblDeducciones, dgvDeducciones, lblChecadas, dgvChecadas, chkQuienAutorizo, btnVistaPrevia, btnImprimir, btnCerrar})
    End Sub

    ''' <summary>
    ''' Money grids bind by column name to the table built by CrearTablaDinero; the observation
    ''' column takes the remaining width.
    ''' </summary>
    Private Sub PrepararGridDinero(ByVal grid As DataGridView)
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.ReadOnly = True
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.RowHeadersVisible = False
        grid.AutoGenerateColumns = False
        AgregarColumna(grid, "concepto", "Concepto", 230)
        ' "C2" formats as current-culture currency with two decimals, and AgregarColumna
        ' right-aligns any column given a format.
        AgregarColumna(grid, "importe", "Importe", 100, "C2")
        AgregarColumna(grid, "observacion", "Observacion", 220)
        grid.Columns("observacion").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    Private Sub PrepararGridChecadas()
        dgvChecadas.AllowUserToAddRows = False
        dgvChecadas.AllowUserToDeleteRows = False
        dgvChecadas.ReadOnly = True
        dgvChecadas.MultiSelect = False
        dgvChecadas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvChecadas.RowHeadersVisible = False
        dgvChecadas.AutoGenerateColumns = False
        AgregarColumna(dgvChecadas, "fecha", "Fecha", 150)
        AgregarColumna(dgvChecadas, "hora_entrada", "Hora entrada", 105)
        AgregarColumna(dgvChecadas, "hora_salida", "Hora salida", 105)
        AgregarColumna(dgvChecadas, "estado", "Estado", 130)
        ' Hidden column carrying a fixed state code (CHECADA, FALTA, FESTIVO), so coloring does
        ' not depend on the visible state text.
        AgregarColumna(dgvChecadas, "estado_filtro", "estado_filtro", 80)
        AgregarColumna(dgvChecadas, "checador", "Checador", 160)
        AgregarColumna(dgvChecadas, "observacion", "Observacion", 170)
        dgvChecadas.Columns("estado_filtro").Visible = False
    End Sub

    ''' <summary>
    ''' Name and DataPropertyName are the same, so grid.Columns(name) lookups work and binding picks
    ''' the DataTable column of that name.
    ''' </summary>
    Private Sub AgregarColumna(ByVal grid As DataGridView, ByVal nombre As String, ByVal titulo As String, ByVal ancho As Integer, Optional ByVal formato As String = "")
        Dim columna As New DataGridViewTextBoxColumn()
        columna.Name = nombre
        columna.DataPropertyName = nombre
        columna.HeaderText = titulo
        columna.Width = ancho
        If formato <> "" Then
            columna.DefaultCellStyle.Format = formato
            columna.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        grid.Columns.Add(columna)
    End Sub

    Private Sub CargarRecibo()
        Dim empleado As String = empleadoResumen("empleado").ToString()
        Dim numero As String = empleadoResumen("numero").ToString()
        Dim sucursal As String = empleadoResumen("sucursal").ToString()
        lblTitulo.Text = "Empleado: " & numero & " - " & empleado & "    Sucursal: " & sucursal & "    Periodo: " & fechaInicio.ToString("dd/MM/yyyy") & " - " & fechaFin.ToString("dd/MM/yyyy")

        ' Earnings total = sueldo_base + bonos + viajes, where viajes counts as 0 when the column
        ' is missing; e.g. 3000 + 500 + 0 = 3500. Deductions add the four summary fields. Neto is
        ' shown as stored in the row, not computed from the two sums.
        Dim totalPercepciones = ValorDecimal(empleadoResumen("sueldo_base")) + ValorDecimal(empleadoResumen("bonos")) + ValorDecimalColumna(empleadoResumen, "viajes")
        Dim totalDeducciones = ValorDecimal(empleadoResumen("descuento_faltas")) + ValorDecimal(empleadoResumen("deducciones")) + ValorDecimal(empleadoResumen("prestamos")) + ValorDecimal(empleadoResumen("adelantos"))
        Dim neto = ValorDecimal(empleadoResumen("neto"))
        lblTotales.Text = "Percepciones: " & totalPercepciones.ToString("C2") & "    Deducciones: " & totalDeducciones.ToString("C2") & "    Neto: " & neto.ToString("C2")

        dgvPercepciones.DataSource = CrearPercepciones()
        dgvDeducciones.DataSource = CrearDeducciones()
        dgvChecadas.DataSource = CargarChecadas()

        ' Row colors are applied here and again from the DataBindingComplete handler.
        ResaltarChecadas()
    End Sub

    ''' <summary>
    ''' Lets the summary omit a column: a missing column or a null value yields 0 instead of an
    ''' exception.
    ''' </summary>
    Private Function ValorDecimalColumna(ByVal fila As DataRow, ByVal columna As String) As Decimal
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return 0D
        Return ValorDecimal(fila(columna))
    End Function

    ''' <summary>
    ''' Shared schema for both money grids; importe is typed Decimal so the grid's "C2" format
    ''' applies.
    ''' </summary>
    Private Function CrearTablaDinero() As DataTable
        Dim tabla As New DataTable()
        tabla.Columns.Add("concepto", GetType(String))
        tabla.Columns.Add("importe", GetType(Decimal))
        tabla.Columns.Add("observacion", GetType(String))
        Return tabla
    End Function

    ''' <summary>
    ''' The first row is always the summary's base salary. Detail rows follow when
    ''' modConceptoNomina.EsPercepcion accepts their tipo and their origin is not ASISTENCIA. Their
    ''' observation is filtered according to the checkbox, so this table is rebuilt whenever the
    ''' checkbox changes.
    ''' </summary>
    Private Function CrearPercepciones() As DataTable
        Dim tabla = CrearTablaDinero()
        tabla.Rows.Add("Sueldo base", ValorDecimal(empleadoResumen("sueldo_base")), "")

        For Each fila As DataRow In detalleConceptos.Rows
            If modConceptoNomina.EsPercepcion(fila("tipo").ToString()) AndAlso Not fila("origen").ToString().Equals("ASISTENCIA", StringComparison.OrdinalIgnoreCase) Then
                tabla.Rows.Add(fila("concepto").ToString(), ValorDecimal(fila("importe")), modObservacionRecibo.ParaReciboPercepcion(fila("observacion").ToString(), chkQuienAutorizo.Checked))
            End If
        Next
        Return tabla
    End Function

    ''' <summary>
    ''' Detail rows count as deductions only when tipo is literally DEDUCCION, ignoring case and
    ''' excluding ASISTENCIA origin. Summary amounts for absences, loans and advances are then added
    ''' as extra rows, and hayPrestamoNomina keeps a loan already present in the detail from being
    ''' listed twice.
    ''' </summary>
    Private Function CrearDeducciones() As DataTable
        Dim tabla = CrearTablaDinero()
        Dim hayPrestamoNomina As Boolean = False
        For Each fila As DataRow In detalleConceptos.Rows
            If fila("tipo").ToString().Equals("DEDUCCION", StringComparison.OrdinalIgnoreCase) AndAlso Not fila("origen").ToString().Equals("ASISTENCIA", StringComparison.OrdinalIgnoreCase) Then
                Dim origen As String = fila("origen").ToString()
                Dim concepto As String = fila("concepto").ToString()
                Dim observacion As String = modObservacionRecibo.ParaRecibo(fila("observacion").ToString())
                ' A row is a loan payment if its origin is PRESTAMO or its concept contains
                ' "prestamo" anywhere. It is renamed to "Prestamo", and its observation is
                ' replaced by the balance remaining after this payroll.
                If origen.Equals("PRESTAMO", StringComparison.OrdinalIgnoreCase) OrElse concepto.IndexOf("prestamo", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    hayPrestamoNomina = True
                    concepto = "Prestamo"
                    observacion = "Saldo: " & ObtenerSaldoPrestamosDespuesNomina().ToString("C2")
                End If
                tabla.Rows.Add(concepto, ValorDecimal(fila("importe")), observacion)
            End If
        Next

        If ValorDecimal(empleadoResumen("descuento_faltas")) > 0D Then
            ' The observation shows the absence count from the summary; e.g. faltas = 2 gives "2
            ' falta(s)".
            tabla.Rows.Add("Descuento por faltas", ValorDecimal(empleadoResumen("descuento_faltas")), ValorEntero(empleadoResumen("faltas")) & " falta(s)")
        End If

        ' Fallback loan row taken from the summary amount when no detail row was recognized as a
        ' loan.
        If ValorDecimal(empleadoResumen("prestamos")) > 0D AndAlso Not hayPrestamoNomina Then
            tabla.Rows.Add("Prestamo", ValorDecimal(empleadoResumen("prestamos")), "Saldo: " & ObtenerSaldoPrestamosDespuesNomina().ToString("C2"))
        End If

        If ValorDecimal(empleadoResumen("adelantos")) > 0D Then
            tabla.Rows.Add("Adelantos", ValorDecimal(empleadoResumen("adelantos")), "")
        End If

        ' With no loan deduction at all this period, any outstanding balance is still listed as a
        ' zero-amount row. No row is added when the balance is 0.
        If Not hayPrestamoNomina AndAlso ValorDecimal(empleadoResumen("prestamos")) = 0D Then
            Dim saldoTotal = ObtenerSaldoPrestamos()
            If saldoTotal > 0D Then
                tabla.Rows.Add("Prestamo (sin descuento este periodo)", 0D, "Saldo: " & saldoTotal.ToString("C2"))
            End If
        End If

        Return tabla
    End Function

    ''' <summary>
    ''' If a PRENOMINA payment movement already exists within the period, the stored balance is
    ''' taken as already reduced and returned unchanged. Otherwise the summary loan amount is
    ''' subtracted, with a floor at 0: balance 1200 and prestamos 300 give 900, and balance 200 and
    ''' prestamos 300 give 0. Only the balance is cached, so the movement check queries the database
    ''' on every call.
    ''' </summary>
    Private Function ObtenerSaldoPrestamosDespuesNomina() As Decimal
        Dim saldoActual = ObtenerSaldoPrestamos()
        If YaExisteDescuentoPrestamoNomina() Then
            Return saldoActual
        End If

        Return Math.Max(0D, saldoActual - ValorDecimal(empleadoResumen("prestamos")))
    End Function

    ''' <summary>
    ''' Sums the pending balance of the employee's ACTIVO loans that still owe money. Any exception
    ''' yields 0, and that 0 is cached like a real result.
    ''' </summary>
    Private Function ObtenerSaldoPrestamos() As Decimal
        If saldoPrestamosCache.HasValue Then
            Return saldoPrestamosCache.Value
        End If

        Dim saldo As Decimal = 0D
        Try
            Using cnn = variables.ObtenerConexion()
                cnn.Open()
                Using cmd As New MySqlCommand("SELECT IFNULL(SUM(saldo_pendiente),0) FROM prestamos_empleados WHERE id_empleado_real=@id AND estado='ACTIVO' AND saldo_pendiente > 0", cnn)
                    ' The id comes from the summary through ValorEntero, so an unparseable id
                    ' queries employee 0.
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = ValorEntero(empleadoResumen("id_empleado"))
                    saldo = ValorDecimal(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
            saldo = 0D
        End Try

        saldoPrestamosCache = saldo
        Return saldo
    End Function

    Private Function YaExisteDescuentoPrestamoNomina() As Boolean
        Try
            Using cnn = variables.ObtenerConexion()
                cnn.Open()
                ' Counts PAGO movements on the employee's loans whose reference starts with
                ' PRENOMINA- and whose date falls inside the period, both ends inclusive. Any
                ' error reports False, which makes the caller subtract the summary amount.
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM prestamos_empleados_movimientos m INNER JOIN prestamos_empleados p ON p.id = m.id_prestamo WHERE p.id_empleado_real=@id AND m.tipo='PAGO' AND m.fecha_movimiento BETWEEN @inicio AND @fin AND IFNULL(m.referencia,'') LIKE 'PRENOMINA-%'", cnn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = ValorEntero(empleadoResumen("id_empleado"))
                    cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = fechaInicio
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fechaFin
                    Return ValorEntero(cmd.ExecuteScalar()) > 0
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works in three steps on one connection: read the rest day, collect each day's first and last
    ''' punch, then walk the calendar days marking each as punched, holiday or absence.
    ''' </summary>
    Private Function CargarChecadas() As DataTable
        Dim tabla = CrearTablaChecadas()
        Dim idEmpleado = ValorEntero(empleadoResumen("id_empleado"))
        Dim numero = empleadoResumen("numero").ToString().Trim()
        Dim idSucursal = ValorEntero(empleadoResumen("id_sucursal"))

        Try
            Using cnn = variables.ObtenerConexion()
                cnn.Open()

                Dim diaDescanso As Integer = 0

                Using cmd As New MySqlCommand("SELECT IFNULL(dia_descanso,0) FROM empleadosreal WHERE id=@id", cnn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleado
                    ' The result is compared with DayOfWeek as an integer (Sunday = 0 through
                    ' Saturday = 6). A null dia_descanso becomes 0, so Sunday is then skipped.
                    diaDescanso = ValorEntero(cmd.ExecuteScalar())
                End Using

                ' Cut-off time separating entry punches from exit punches in the query below.
                Dim tope = modMarcasDelDia.TopeEntradaEmpleado(cnn, idEmpleado)

                ' Pasar las checadas a diccionario por fecha
                Dim checadas As New Dictionary(Of Date, DataRow)

                ' Groups punches by day. The earliest time is the entry only if it is at or before
                ' the cut-off, and the latest is the exit only if it is after it. With a 12:00
                ' cut-off, 08:55 and 17:02 give both times, while a lone 14:10 gives only an exit.
                ' Punches match by employee id or by punch number compared as trimmed text, and
                ' the clock shown is the smallest name that day.
                Dim sq As String = "SELECT DATE(c.fecha_hora) AS fecha, " &
                                   " CASE WHEN MIN(TIME(c.fecha_hora)) <= @tope THEN MIN(TIME(c.fecha_hora)) ELSE NULL END AS entrada, " &
                                   " CASE WHEN MAX(TIME(c.fecha_hora)) >  @tope THEN MAX(TIME(c.fecha_hora)) ELSE NULL END AS salida, " &
                                   "MIN(IFNULL(r.nombre,'')) AS reloj " &
                                   "FROM checadas c " &
                                   "LEFT JOIN relojes r ON r.id = c.id_reloj " &
                                   "WHERE DATE(c.fecha_hora) BETWEEN @inicio AND @fin " &
                                   "AND (c.id_empleado=@idEmpleado OR TRIM(CAST(c.numero_checada AS CHAR))=@numero) " &
                                   "GROUP BY DATE(c.fecha_hora) ORDER BY DATE(c.fecha_hora)"

                Using cmd As New MySqlCommand(sq, cnn)
                    cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = fechaInicio
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fechaFin
                    cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
                    cmd.Parameters.Add("@numero", MySqlDbType.VarChar).Value = numero
                    cmd.Parameters.Add("@tope", MySqlDbType.Time).Value = tope

                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        While dr.Read()

                            Dim row As DataRow = tabla.NewRow()

                            ' DATE() comes back as a midnight date, the same form as
                            ' fechaRecorrido, so the dictionary lookup below matches.
                            Dim fecha As Date = CDate(dr("fecha"))

                            row("fecha") = fecha.ToString("dddd dd/MM/yyyy", System.Globalization.CultureInfo.CurrentCulture)
                            row("hora_entrada") = FormatearHora(dr("entrada"))
                            row("hora_salida") = FormatearHora(dr("salida"))
                            row("estado") = "Checada"
                            row("estado_filtro") = "CHECADA"
                            row("checador") = dr("reloj").ToString()
                            row("observacion") = ""

                            ' Rows are built here but added to the table only during the walk
                            ' below, so punches on the rest day or outside the walked range are
                            ' not shown.
                            checadas(fecha) = row

                        End While
                    End Using

                End Using

                Dim inicio = fechaInicio
                ' The walk stops at today, so future days in the period are not marked as
                ' absences; holidays are loaded only up to that same end.
                Dim fin = If(fechaFin > Date.Today, Date.Today, fechaFin)
                Dim festivos = modDiasFestivos.Cargar(cnn, fechaInicio, fin)
                Dim fechaRecorrido As Date = inicio

                While fechaRecorrido <= fin

                    ' Rest days produce no row at all, whether or not they have punches.
                    If CInt(fechaRecorrido.DayOfWeek) = diaDescanso Then
                        fechaRecorrido = fechaRecorrido.AddDays(1)
                        Continue While
                    End If

                    If checadas.ContainsKey(fechaRecorrido) Then

                        tabla.Rows.Add(checadas(fechaRecorrido))

                    Else

                        Dim row As DataRow = tabla.NewRow()
                        Dim esFestivo As Boolean = festivos.ContainsKey(fechaRecorrido)

                        row("fecha") = fechaRecorrido.ToString("dddd dd/MM/yyyy", System.Globalization.CultureInfo.CurrentCulture)
                        row("hora_entrada") = ""
                        row("hora_salida") = ""
                        ' A day without punches is a holiday if festivos has it, with the holiday
                        ' text as observation, and otherwise an absence.
                        row("estado") = If(esFestivo, "Festivo", "Falta")
                        row("estado_filtro") = If(esFestivo, "FESTIVO", "FALTA")
                        row("checador") = ""
                        row("observacion") = If(esFestivo, festivos(fechaRecorrido), "Sin checada")

                        tabla.Rows.Add(row)

                    End If

                    fechaRecorrido = fechaRecorrido.AddDays(1)

                End While

            End Using

        Catch ex As Exception
            ' On any failure, the rows added so far stay and one error row is appended. Its FALTA
            ' code makes it render in red.
            tabla.Rows.Add("Error", "", "", "Error", "FALTA", "", ex.Message)
        End Try

        Return tabla
    End Function

    Private Function CrearTablaChecadas() As DataTable
        Dim tabla As New DataTable()
        tabla.Columns.Add("fecha", GetType(String))
        tabla.Columns.Add("hora_entrada", GetType(String))
        tabla.Columns.Add("hora_salida", GetType(String))
        tabla.Columns.Add("estado", GetType(String))
        tabla.Columns.Add("estado_filtro", GetType(String))
        tabla.Columns.Add("checador", GetType(String))
        tabla.Columns.Add("observacion", GetType(String))
        Return tabla
    End Function

    ''' <summary>
    ''' MySQL TIME values arrive as TimeSpan, so their text parses back and is shown as hours and
    ''' minutes, e.g. 08:05. Unparseable text is returned as is, and null becomes an empty string.
    ''' </summary>
    Private Function FormatearHora(ByVal valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Dim ts As TimeSpan
        If TimeSpan.TryParse(valor.ToString(), ts) Then
            Return ts.ToString("hh\:mm")
        End If
        Return valor.ToString()
    End Function

    ''' <summary>
    ''' Only FALTA rows, including the error row, are red; checked and holiday days are green.
    ''' </summary>
    Private Sub ResaltarChecadas()
        For Each fila As DataGridViewRow In dgvChecadas.Rows
            If fila.IsNewRow Then Continue For
            If If(fila.Cells("estado_filtro").Value, "").ToString() = "FALTA" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 225, 225)
                fila.DefaultCellStyle.ForeColor = Color.Maroon
            Else
                fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
                fila.DefaultCellStyle.ForeColor = Color.DarkGreen
            End If
        Next
    End Sub

    ''' <summary>
    ''' Re-applies colors after each rebind, since rebinding rebuilds the grid rows and their
    ''' per-row styles.
    ''' </summary>
    Private Sub dgvChecadas_DataBindingComplete(ByVal sender As System.Object, ByVal e As DataGridViewBindingCompleteEventArgs) Handles dgvChecadas.DataBindingComplete
        ResaltarChecadas()
    End Sub

    ''' <summary>
    ''' Cloning the schema and importing the one row gives the printer a single-row table with the
    ''' summary's columns. The detail is keyed by the same employee id, and the current checkbox
    ''' state is passed along.
    ''' </summary>
    Private Function CrearImpresor() As recibosNominaPrinter
        Dim resumen As DataTable = empleadoResumen.Table.Clone()
        resumen.ImportRow(empleadoResumen)

        Dim detallePorEmpleado As New Dictionary(Of Integer, DataTable)()
        detallePorEmpleado(ValorEntero(empleadoResumen("id_empleado"))) = detalleConceptos

        Return New recibosNominaPrinter(resumen, detallePorEmpleado, fechaInicio, fechaFin, False, chkQuienAutorizo.Checked)
    End Function

    ''' <summary>
    ''' Only the earnings observations depend on the checkbox, so only that grid is rebuilt.
    ''' </summary>
    Private Sub chkQuienAutorizo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkQuienAutorizo.CheckedChanged
        dgvPercepciones.DataSource = CrearPercepciones()
    End Sub

    ''' <summary>
    ''' Printer errors are reported in a message box instead of escaping the click handler.
    ''' </summary>
    Private Sub btnImprimir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImprimir.Click
        Try
            CrearImpresor().Imprimir(Me)
        Catch ex As Exception
            MessageBox.Show("No se pudo imprimir el recibo: " & ex.Message, "Recibo", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnVistaPrevia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnVistaPrevia.Click
        Try
            CrearImpresor().MostrarVistaPrevia(Me)
        Catch ex As Exception
            MessageBox.Show("No se pudo mostrar la vista previa: " & ex.Message, "Recibo", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Tries the current culture first, then the invariant culture, accepting any number style,
    ''' such as currency symbols and group separators. Null or text neither culture parses returns
    ''' 0.
    ''' </summary>
    Private Function ValorDecimal(ByVal valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim resultado As Decimal
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, resultado) Then
            Return resultado
        End If
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, resultado) Then
            Return resultado
        End If
        Return 0D
    End Function

    ''' <summary>
    ''' Uses the default integer parse, so decimal text such as "12.5", null and unparseable values
    ''' all return 0.
    ''' </summary>
    Private Function ValorEntero(ByVal valor As Object) As Integer
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Dim resultado As Integer
        If Integer.TryParse(valor.ToString(), resultado) Then Return resultado
        Return 0
    End Function
End Class
