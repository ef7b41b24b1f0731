' Reports, for each active branch over a date range, whether its daily opening was on time, late
' or missing, in a read-only grid with a summary line and row colors. On load the form builds its
' controls, binds the state and branch combos, and only then runs the report, with the cargando
' flag holding back the report while the combos are being bound. CargarReporte is the single entry
' point that every filter change and button reaches. It recalculates the opening history through
' AperturasSucursalService and then reads the branches. For each branch it adds one row per
' recorded opening plus a "Sin apertura" row for each uncovered day. Finally it filters the rows
' by state in a DataView, binds the view, counts it and colors it.
Imports MySql.Data.MySqlClient

Public Class repAperturasSucursal

    ''' <summary>
    ''' Set while the combos are bound, because assigning DataSource, SelectedValue or a picker
    ''' Value raises the change events handled by Filtros_Changed, which would otherwise run the
    ''' report against half-bound controls.
    ''' </summary>
    Private cargando As Boolean = False

    Private Sub repAperturasSucursal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cargando = True
        PrepararFormulario()
        CargarEstados()
        CargarSucursales()
        cargando = False
        ' Runs once here, after cargando is cleared, so the first report uses the final default
        ' filters.
        CargarReporte()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Reporte de aperturas"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1240, 640)
        Me.MinimumSize = New Size(800, 600)
        Me.AutoScroll = True
        Me.AutoScrollMinSize = New Size(1240, 640)

        Dim lblSucursal As New Label() With {.Text = "Sucursal", .Location = New Point(20, 22), .AutoSize = True}
        cboSucursal.Location = New Point(80, 18)
        cboSucursal.Size = New Size(230, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblInicio As New Label() With {.Text = "Inicio", .Location = New Point(330, 22), .AutoSize = True}
        dtpInicio.Location = New Point(380, 18)
        dtpInicio.Size = New Size(120, 24)
        dtpInicio.Format = DateTimePickerFormat.Short
        ' The default range covers the last 30 days up to today, both ends included by the day
        ' loop in AgregarFilasSucursal.
        dtpInicio.Value = Date.Today.AddDays(-30)

        Dim lblFin As New Label() With {.Text = "Fin", .Location = New Point(520, 22), .AutoSize = True}
        dtpFin.Location = New Point(555, 18)
        dtpFin.Size = New Size(120, 24)
        dtpFin.Format = DateTimePickerFormat.Short
        dtpFin.Value = Date.Today

        Dim lblEstado As New Label() With {.Text = "Estado", .Location = New Point(700, 22), .AutoSize = True}
        cboEstado.Location = New Point(755, 18)
        cboEstado.Size = New Size(130, 24)
        cboEstado.DropDownStyle = ComboBoxStyle.DropDownList

        btnConsultar.Text = "Consultar"
        btnConsultar.Location = New Point(905, 15)
        btnConsultar.Size = New Size(90, 30)

        btnActualizarHistorico.Text = "Actualizar historico"
        btnActualizarHistorico.Location = New Point(1005, 15)
        btnActualizarHistorico.Size = New Size(105, 30)

        btnImprimir.Text = "Imprimir"
        btnImprimir.Location = New Point(1120, 15)
        btnImprimir.Size = New Size(110, 30)

        lblResumen.Location = New Point(20, 55)
        lblResumen.Size = New Size(1190, 22)
        lblResumen.Font = New Font(lblResumen.Font, FontStyle.Bold)

        dgvAperturas.Location = New Point(20, 85)
        dgvAperturas.Size = New Size(1190, 515)
        dgvAperturas.AllowUserToAddRows = False
        dgvAperturas.AllowUserToDeleteRows = False
        dgvAperturas.ReadOnly = True
        dgvAperturas.MultiSelect = False
        dgvAperturas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvAperturas.RowHeadersVisible = False
        ' Only the columns added by PrepararGrid are shown; each finds its data through
        ' DataPropertyName, which must match a column name in CrearTabla.
        dgvAperturas.AutoGenerateColumns = False
        dgvAperturas.EnableHeadersVisualStyles = False

        PrepararGrid()

        Me.Controls.AddRange(New Control() {lblSucursal, cboSucursal, lblInicio, dtpInicio, lblFin, dtpFin, _
                              lblEstado, cboEstado, btnConsultar, btnActualizarHistorico, btnImprimir, _
                              lblResumen, dgvAperturas})
    End Sub

    Private Sub PrepararGrid()
        dgvAperturas.Columns.Clear()
        AgregarColumna("numero_empleado", "Numero", 70)
        AgregarColumna("id_sucursal", "ID", 45)
        AgregarColumna("sucursal", "Sucursal", 150)
        AgregarColumna("fecha", "Fecha", 135)
        AgregarColumna("hora_programada", "Hora prog.", 80)
        AgregarColumna("hora_apertura", "Hora apertura", 95)
        AgregarColumna("minutos_tarde", "Min. tarde", 75)
        AgregarColumna("tolerancia", "Tol.", 50)
        AgregarColumna("hora_limite_personal", "Limite personal", 100)
        AgregarColumna("encargado", "Encargado", 190)
        AgregarColumna("estado", "Estado", 90)
        AgregarColumna("origen", "Origen", 90)

        dgvAperturas.Columns("encargado").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        ' The weekday name is shown because Sundays are treated specially, as closed days, unless
        ' the branch opens on Sundays.
        dgvAperturas.Columns("fecha").DefaultCellStyle.Format = "dddd dd/MM/yyyy"
    End Sub

    Private Sub AgregarColumna(nombre As String, titulo As String, ancho As Integer)
        Dim columna As New DataGridViewTextBoxColumn()
        columna.Name = nombre
        columna.HeaderText = titulo
        ' Name and DataPropertyName are the same, so Columns("estado") and row.Cells("estado") can
        ' be looked up by the table's column names.
        columna.DataPropertyName = nombre
        columna.Width = ancho
        dgvAperturas.Columns.Add(columna)
    End Sub

    Private Sub CargarEstados()
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(String))
        dt.Columns.Add("descripcion", GetType(String))
        dt.Rows.Add("TODOS", "Todos")
        dt.Rows.Add("EN_TIEMPO", "En tiempo")
        dt.Rows.Add("DENTRO_TOLERANCIA", "Dentro tolerancia")
        dt.Rows.Add("TARDE", "Tarde")
        dt.Rows.Add("SIN_APERTURA", "Sin apertura")

        cboEstado.DataSource = dt
        cboEstado.DisplayMember = "descripcion"
        cboEstado.ValueMember = "id"
        cboEstado.SelectedValue = "TODOS"
    End Sub

    Private Sub CargarSucursales()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' The extra row with id 0 ("Todas") stands for all branches; CargarReporte treats
                ' any id at or below 0 as no branch filter. The Sesion fragment sits between the
                ' active filter and ORDER BY, as in ObtenerSucursales, so both lists are
                ' restricted in the same way.
                Dim q = "SELECT 0 AS id, 'Todas' AS nombre " & _
                        "UNION ALL SELECT id, nombre FROM sucursales " & _
                        "WHERE IFNULL(activo,1)=1 " & Sesion.FiltroSucursalSql("id") & "ORDER BY id"
                Using da As New MySqlDataAdapter(q, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    cboSucursal.DataSource = dt
                    cboSucursal.DisplayMember = "nombre"
                    cboSucursal.ValueMember = "id"
                    cboSucursal.SelectedValue = 0
                End Using
            End Using
        Catch ex As Exception
            ' If this fails the combo stays unbound, its SelectedValue is Nothing, and
            ' CargarReporte then returns without querying.
            MessageBox.Show("No se pudieron cargar sucursales: " & ex.Message, "Aperturas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarReporte()
        ' During binding, SelectedValue can be a DataRowView before ValueMember is set, so the
        ' report waits until both combos hold plain ids.
        If cargando OrElse cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView OrElse cboEstado.SelectedValue Is Nothing OrElse TypeOf cboEstado.SelectedValue Is DataRowView Then Return
        If dtpInicio.Value.Date > dtpFin.Value.Date Then
            MessageBox.Show("La fecha inicial no puede ser mayor a la fecha final.", "Aperturas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            Dim dt As DataTable = CrearTabla()
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' The history is recalculated on every report, on the same connection and before
                ' the openings are read, so the rows reflect the current range.
                ActualizarHistorico(cn, dtpInicio.Value.Date, dtpFin.Value.Date)
                Dim sucursales As DataTable = ObtenerSucursales(cn)
                For Each sucursal As DataRow In sucursales.Rows
                    Dim idSucursal As Integer = CInt(sucursal("id"))
                    ' All permitted branches are always fetched; the branch combo only decides, in
                    ' memory, which of them get rows.
                    If CInt(cboSucursal.SelectedValue) <= 0 OrElse idSucursal = CInt(cboSucursal.SelectedValue) Then
                        AgregarFilasSucursal(cn, dt, sucursal)
                    End If
                Next
            End Using

            Dim vista As New DataView(dt)
            ' The state filter applies after every row, including the synthetic ones, has been
            ' built, so summary counts and colors follow the filtered view.
            vista.RowFilter = FiltroEstado()
            vista.Sort = "fecha DESC, sucursal ASC"
            dgvAperturas.DataSource = vista

            ActualizarResumen(vista)
            ' DataBindingComplete also calls ResaltarEstados; this call colors the grid again once
            ' the view is assigned.
            ResaltarEstados()
        Catch ex As Exception
            MessageBox.Show("Error al cargar reporte de aperturas: " & ex.Message, "Aperturas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The column order matters because AgregarFilasSucursal adds rows positionally in this exact
    ''' order; the grid shows them in the different order set by PrepararGrid.
    ''' </summary>
    Private Function CrearTabla() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id_sucursal", GetType(Integer))
        dt.Columns.Add("sucursal", GetType(String))
        dt.Columns.Add("fecha", GetType(Date))
        dt.Columns.Add("hora_programada", GetType(String))
        dt.Columns.Add("hora_apertura", GetType(String))
        dt.Columns.Add("minutos_tarde", GetType(Integer))
        dt.Columns.Add("tolerancia", GetType(Integer))
        dt.Columns.Add("hora_limite_personal", GetType(String))
        dt.Columns.Add("encargado", GetType(String))
        dt.Columns.Add("numero_empleado", GetType(String))
        dt.Columns.Add("estado", GetType(String))
        dt.Columns.Add("origen", GetType(String))
        Return dt
    End Function

    Private Function ObtenerSucursales(cn As MySqlConnection) As DataTable
        ' NULL settings fall back to a 07:30 start, 10 minutes of delay allowance, a 3-minute
        ' tolerance and no Sunday opening.
        Dim q = "SELECT id, nombre, IFNULL(hora_entrada,'07:30:00') AS hora_entrada, " & _
                "IFNULL(tiempo_retardo,10) AS tiempo_retardo, " & _
                "IFNULL(apertura_tolerancia_min,3) AS apertura_tolerancia_min, " & _
                "IFNULL(abre_domingo,0) AS abre_domingo FROM sucursales WHERE IFNULL(activo,1)=1 " & Sesion.FiltroSucursalSql("id") & "ORDER BY id"
        Dim dt As New DataTable()
        Using da As New MySqlDataAdapter(q, cn)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Private Sub AgregarFilasSucursal(cn As MySqlConnection, dt As DataTable, sucursal As DataRow)
        Dim idSucursal As Integer = CInt(sucursal("id"))
        Dim horaEntrada As TimeSpan = ObtenerHora(sucursal("hora_entrada"), New TimeSpan(7, 30, 0))
        Dim tiempoRetardo As Integer = Math.Max(0, ValorEntero(sucursal("tiempo_retardo"), 10))
        ' The tolerance is at least 1 and the delay allowance at least 0, so negative or
        ' unparseable settings cannot move the limits backwards.
        Dim tolerancia As Integer = Math.Max(1, ValorEntero(sucursal("apertura_tolerancia_min"), 3))
        Dim abreDomingo As Boolean = ValorEntero(sucursal("abre_domingo"), 0) = 1
        Dim aperturas As DataTable = ObtenerAperturas(cn, idSucursal)
        ' Records which dates already have an opening, so the gap loop below does not add a "Sin
        ' apertura" row for them.
        Dim fechasConApertura As New HashSet(Of Date)()

        For Each apertura As DataRow In aperturas.Rows
            Dim fecha As Date = CDate(apertura("fecha"))
            ' A closed Sunday is skipped even when an opening was recorded for it.
            If EsDomingoCerrado(fecha, abreDomingo) Then Continue For
            Dim horaApertura As TimeSpan = ObtenerHora(apertura("hora_apertura"), TimeSpan.Zero)
            ' Example: start 07:30 and opening 07:42:50 give 12.83 minutes, floored to 12. The
            ' limit is 07:40, so the state is Tarde and the personal limit is 07:42:50 plus 3
            ' minutes, shown as 07:45. An opening at 07:35 gives 5 minutes, "En tiempo" and a
            ' personal limit of 07:40. Openings before 07:30 clamp to 0.
            Dim minutosTarde As Integer = Math.Max(0, CInt(Math.Floor((horaApertura - horaEntrada).TotalMinutes)))
            Dim horaLimite As TimeSpan = horaEntrada.Add(TimeSpan.FromMinutes(tiempoRetardo))
            Dim estado As String = If(horaApertura >= horaLimite, "Tarde", "En tiempo")
            Dim horaLimitePersonal As TimeSpan = If(horaApertura >= horaLimite, horaApertura.Add(TimeSpan.FromMinutes(tolerancia)), horaLimite)

            ' The "tolerancia" column receives tiempoRetardo; apertura_tolerancia_min only affects
            ' the personal limit. Colons are escaped because custom TimeSpan formats require it.
            dt.Rows.Add(idSucursal, sucursal("nombre").ToString(), fecha, horaEntrada.ToString("hh\:mm"), _
                        horaApertura.ToString("hh\:mm\:ss"), minutosTarde, tiempoRetardo, horaLimitePersonal.ToString("hh\:mm"), _
                        apertura("encargado").ToString(), apertura("numero_empleado").ToString(), estado, "Checada")
            ' Several openings on one date each produce a row; the set keeps the date once.
            fechasConApertura.Add(fecha)
        Next

        ' Walks every day from start to end inclusive and fills the gaps for this branch with
        ' minutes 0 and empty time and employee fields.
        Dim fechaActual As Date = dtpInicio.Value.Date
        While fechaActual <= dtpFin.Value.Date
            If Not EsDomingoCerrado(fechaActual, abreDomingo) AndAlso Not fechasConApertura.Contains(fechaActual) Then
                dt.Rows.Add(idSucursal, sucursal("nombre").ToString(), fechaActual, horaEntrada.ToString("hh\:mm"), _
                            "", 0, tiempoRetardo, "", "", "", "Sin apertura", "Sin checada")
            End If
            fechaActual = fechaActual.AddDays(1)
        End While
    End Sub

    Private Function EsDomingoCerrado(fecha As Date, abreDomingo As Boolean) As Boolean
        Return fecha.DayOfWeek = DayOfWeek.Sunday AndAlso Not abreDomingo
    End Function

    Private Function ObtenerAperturas(cn As MySqlConnection, idSucursal As Integer) As DataTable
        ' The LEFT JOIN keeps openings with no matching employee, whose number and name come back
        ' as empty strings.
        Dim q = "SELECT sad.fecha, sad.hora_apertura, " & _
                "IFNULL(e.numero_empleado,'') AS numero_empleado, " & _
                "TRIM(CONCAT(IFNULL(e.nombre,''),' ',IFNULL(e.apellido,''))) AS encargado " & _
                "FROM sucursales_aperturas_diarias sad " & _
                "LEFT JOIN empleadosreal e ON e.id = sad.id_empleado_real " & _
                "WHERE sad.id_sucursal = @idSucursal " & _
                "AND sad.fecha BETWEEN @inicio AND @fin " & _
                "ORDER BY sad.fecha"
        Dim dt As New DataTable()
        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Private Sub ActualizarHistorico(cn As MySqlConnection, inicio As Date, fin As Date)
        ' Delegates to the service with the open connection and the date range.
        AperturasSucursalService.RecalcularAperturas(cn, inicio, fin, True)
    End Sub

    Private Function FiltroEstado() As String
        Select Case cboEstado.SelectedValue.ToString()
            Case "EN_TIEMPO"
                ' "En tiempo" rows are split by minutes late. 0 means exactly on time, and 1 or
                ' more means still inside the delay allowance; for example 5 minutes against a
                ' 10-minute allowance is "Dentro tolerancia".
                Return "estado = 'En tiempo' AND minutos_tarde = 0"
            Case "DENTRO_TOLERANCIA"
                Return "estado = 'En tiempo' AND minutos_tarde >= 1"
            Case "TARDE"
                Return "estado = 'Tarde'"
            Case "SIN_APERTURA"
                Return "estado = 'Sin apertura'"
            Case Else
                Return ""
        End Select
    End Function

    Private Sub ActualizarResumen(vista As DataView)
        ' Counts come from the filtered view, so with a state filter the other counters read 0.
        Dim registros As Integer = vista.Count
        Dim dentroTolerancia As Integer = 0
        Dim tardes As Integer = 0
        Dim sinApertura As Integer = 0

        For Each row As DataRowView In vista
            If row("estado").ToString() = "En tiempo" AndAlso ValorEntero(row("minutos_tarde"), 0) >= 1 Then
                dentroTolerancia += 1
            End If
            If row("estado").ToString() = "Tarde" Then tardes += 1
            If row("estado").ToString() = "Sin apertura" Then sinApertura += 1
        Next

        lblResumen.Text = "Registros: " & registros & "    Dentro tolerancia: " & dentroTolerancia & _
                          "    Tardes: " & tardes & "    Sin apertura: " & sinApertura
    End Sub

    Private Sub ResaltarEstados()
        For Each row As DataGridViewRow In dgvAperturas.Rows
            If row.IsNewRow Then Continue For
            Dim estado As String = row.Cells("estado").Value.ToString()
            Dim minutos As Integer = ValorEntero(row.Cells("minutos_tarde").Value, 0)
            ' Red marks late or missing openings, yellow marks "En tiempo" rows with minutes late,
            ' and green marks exactly on-time ones. Missing rows have 0 minutes, so testing their
            ' state first keeps them red.
            If estado = "Sin apertura" OrElse estado = "Tarde" Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 230, 230)
                row.DefaultCellStyle.ForeColor = Color.Maroon
                row.DefaultCellStyle.SelectionBackColor = Color.FromArgb(245, 190, 190)
                row.DefaultCellStyle.SelectionForeColor = Color.Maroon
            ElseIf minutos >= 1 Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 249, 196)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(120, 90, 0)
                row.DefaultCellStyle.SelectionBackColor = Color.FromArgb(255, 235, 130)
                row.DefaultCellStyle.SelectionForeColor = Color.FromArgb(120, 90, 0)
            ElseIf estado = "En tiempo" Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
                row.DefaultCellStyle.ForeColor = Color.DarkGreen
                row.DefaultCellStyle.SelectionBackColor = Color.FromArgb(190, 230, 190)
                row.DefaultCellStyle.SelectionForeColor = Color.DarkGreen
            End If
        Next
    End Sub

    Private Function ObtenerHora(valor As Object, horaDefault As TimeSpan) As TimeSpan
        Dim hora As TimeSpan = horaDefault
        If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then
            ' TryParse overwrites its output with TimeSpan.Zero when the text does not parse, so
            ' only a null or DBNull value keeps horaDefault.
            TimeSpan.TryParse(valor.ToString(), hora)
        End If
        Return hora
    End Function

    Private Function ValorEntero(valor As Object, Optional defaultValue As Integer = 0) As Integer
        If valor Is Nothing OrElse IsDBNull(valor) Then Return defaultValue
        Dim numero As Integer
        ' Only whole-number text parses; values such as "3.5" return the default.
        If Integer.TryParse(valor.ToString(), numero) Then Return numero
        Return defaultValue
    End Function

    ''' <summary>
    ''' Any filter change reruns the whole report, including the history recalculation.
    ''' </summary>
    Private Sub Filtros_Changed(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged, cboEstado.SelectedIndexChanged, dtpInicio.ValueChanged, dtpFin.ValueChanged
        CargarReporte()
    End Sub

    Private Sub btnConsultar_Click(sender As Object, e As EventArgs) Handles btnConsultar.Click
        CargarReporte()
    End Sub

    Private Sub btnActualizarHistorico_Click(sender As Object, e As EventArgs) Handles btnActualizarHistorico.Click
        ' The "Actualizar historico" button does its work through CargarReporte, which always
        ' recalculates before reading.
        CargarReporte()
        MessageBox.Show("Historico de aperturas actualizado.", "Aperturas", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub dgvAperturas_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgvAperturas.DataBindingComplete
        ' Colors are reapplied after every rebind, for example after sorting by a column header,
        ' since the grid rebuilds its rows.
        ResaltarEstados()
    End Sub

    Private Sub btnImprimir_Click(sender As Object, e As EventArgs) Handles btnImprimir.Click
        ' The subtitle combines the shown branch name with the selected dates in day/month/year
        ' form.
        ReporteEncabezado.ImprimirDataGridView(dgvAperturas, "Reporte de aperturas", True, _
            cboSucursal.Text & "  |  " & dtpInicio.Value.ToString("dd/MM/yyyy") & " al " & dtpFin.Value.ToString("dd/MM/yyyy"))
    End Sub

End Class
