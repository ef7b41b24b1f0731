' Builds a one-day attendance report for one branch: the user picks a branch, a date and a status
' filter, and every change reloads the grid. Each load first reads the branch's lateness settings,
' the day's holiday label and the branch opening record, then queries active employees with their
' earliest check of that day. Each employee gets an entry deadline and a status, is kept or
' dropped by the filter, and the rows are sorted and coloured by status. The branch-setting fields
' and the holiday label are rewritten on every load and read by the per-row helpers, so they must
' be filled before the reader loop runs.
Imports MySql.Data.MySqlClient

Partial Public Class repAsistenciaSucursal
    Inherits Form

    ''' <summary>
    ''' While True, CargarAsistencia returns at once. Binding the combo boxes and setting the picker
    ''' value raise the events handled by Filtros_Changed, so without this flag Load would run the
    ''' report query several times on half-bound controls.
    ''' </summary>
    Private cargando As Boolean = False

    ''' <summary>
    ''' Minutes added to an employee's entry time to get the on-time deadline.
    ''' CargarConfiguracionRetardosSucursal overwrites this and the fields below for each branch,
    ''' resetting them to these same defaults first.
    ''' </summary>
    Private tiempoRetardoSucursal As Integer = 10
    Private retardo2Sucursal As Integer = 2
    ''' <summary>
    ''' Entry time used when an employee's hora_entrada is NULL or cannot be parsed.
    ''' </summary>
    Private horaEntradaSucursal As TimeSpan = New TimeSpan(7, 30, 0)
    Private horaSalidaSucursal As TimeSpan = New TimeSpan(17, 0, 0)
    ''' <summary>
    ''' Minutes added to the branch opening time when that opening, rather than the employee's own
    ''' entry time, sets the deadline.
    ''' </summary>
    Private aperturaToleranciaSucursal As Integer = 3
    ''' <summary>
    ''' Width in minutes of the Retardo window after the deadline; a check later than this is
    ''' reported as Sin entrada.
    ''' </summary>
    Private entradaValidaSucursal As Integer = 30
    ''' <summary>
    ''' Holiday label for the selected date, or empty when the date has none; it only labels
    ''' employees who have no check and are not on their rest day.
    ''' </summary>
    Private festivoDelDia As String = ""

    ''' <summary>
    ''' With TieneApertura left False, no opening was recorded for the date, and
    ''' ObtenerEntradaLimite ignores HoraApertura.
    ''' </summary>
    Private Class AperturaSucursal
        Public Property TieneApertura As Boolean
        Public Property HoraApertura As TimeSpan
        Public Property IdEmpleado As Integer
    End Class

    ''' <summary>
    ''' The combos must be bound under the cargando guard before the single explicit load at the
    ''' end. Otherwise the first query would run before a branch and a filter are selected.
    ''' </summary>
    Private Sub repAsistenciaSucursal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cargando = True
        PrepararFormulario()
        CargarEstados()
        CargarSucursales()
        cargando = False
        CargarAsistencia()
    End Sub

    ''' <summary>
    ''' Each DataPropertyName here has to match a column name of the DataTable built in
    ''' CargarAsistencia. The extra sin_checada and hora_sort columns get no grid column because
    ''' AutoGenerateColumns is off.
    ''' </summary>
    Private Sub PrepararFormulario()
        Me.Text = "Asistencia por sucursal"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(1060, 580)

        Dim lblSucursal As New Label()
        lblSucursal.Text = "Sucursal"
        lblSucursal.Location = New Point(20, 22)
        lblSucursal.AutoSize = True

        ComboBoxSucursales.Location = New Point(85, 18)
        ComboBoxSucursales.Size = New Size(260, 24)
        ComboBoxSucursales.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblFecha As New Label()
        lblFecha.Text = "Fecha"
        lblFecha.Location = New Point(370, 22)
        lblFecha.AutoSize = True

        DateTimePickerFecha.Location = New Point(420, 18)
        DateTimePickerFecha.Size = New Size(170, 24)
        DateTimePickerFecha.Format = DateTimePickerFormat.Short
        ' Setting the value raises ValueChanged, which is harmless only because Load has already
        ' set cargando.
        DateTimePickerFecha.Value = Date.Today

        Dim lblEstado As New Label()
        lblEstado.Text = "Mostrar"
        lblEstado.Location = New Point(620, 22)
        lblEstado.AutoSize = True

        ComboBoxEstado.Location = New Point(680, 18)
        ComboBoxEstado.Size = New Size(180, 24)
        ComboBoxEstado.DropDownStyle = ComboBoxStyle.DropDownList

        btnImprimir.Text = "Imprimir"
        btnImprimir.Location = New Point(874, 15)
        btnImprimir.Size = New Size(160, 30)

        DataGridViewEmpleados.Location = New Point(20, 60)
        DataGridViewEmpleados.Size = New Size(1000, 460)
        DataGridViewEmpleados.AllowUserToAddRows = False
        DataGridViewEmpleados.AllowUserToDeleteRows = False
        DataGridViewEmpleados.ReadOnly = True
        DataGridViewEmpleados.MultiSelect = False
        DataGridViewEmpleados.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridViewEmpleados.RowHeadersVisible = False
        DataGridViewEmpleados.AutoGenerateColumns = False
        DataGridViewEmpleados.EnableHeadersVisualStyles = False
        DataGridViewEmpleados.Columns.Clear()
        DataGridViewEmpleados.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "numero_empleado",
            .HeaderText = "Numero",
            .DataPropertyName = "numero_empleado",
            .Width = 75
        })
        DataGridViewEmpleados.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "nombre_completo",
            .HeaderText = "Nombre completo",
            .DataPropertyName = "nombre_completo",
            .Width = 290
        })
        DataGridViewEmpleados.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "fecha",
            .HeaderText = "Fecha",
            .DataPropertyName = "fecha",
            .Width = 110
        })
        DataGridViewEmpleados.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "hora_checada",
            .HeaderText = "Hora checada",
            .DataPropertyName = "hora_checada",
            .Width = 120
        })
        DataGridViewEmpleados.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "entrada",
            .HeaderText = "Entrada",
            .DataPropertyName = "entrada",
            .Width = 90
        })
        ' The last column fills whatever width the fixed-width columns leave over.
        DataGridViewEmpleados.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "estado",
            .HeaderText = "Estado",
            .DataPropertyName = "estado",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        })

        Me.Controls.Add(lblSucursal)
        Me.Controls.Add(ComboBoxSucursales)
        Me.Controls.Add(lblFecha)
        Me.Controls.Add(DateTimePickerFecha)
        Me.Controls.Add(lblEstado)
        Me.Controls.Add(ComboBoxEstado)
        Me.Controls.Add(btnImprimir)
        Me.Controls.Add(DataGridViewEmpleados)
    End Sub

    ''' <summary>
    ''' The id values are the keys that DebeMostrarEstado compares; only the descriptions are shown
    ''' to the user.
    ''' </summary>
    Private Sub CargarEstados()
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(String))
        tabla.Columns.Add("descripcion", GetType(String))

        tabla.Rows.Add("TODOS", "Todos")
        tabla.Rows.Add("ASISTIERON", "Asistieron")
        tabla.Rows.Add("FALTARON", "Faltaron")
        tabla.Rows.Add("SIN_ENTRADA", "Sin entrada")

        ComboBoxEstado.DataSource = tabla
        ComboBoxEstado.DisplayMember = "descripcion"
        ComboBoxEstado.ValueMember = "id"
        ComboBoxEstado.SelectedValue = "TODOS"
    End Sub

    Private Sub CargarSucursales()
        Try
            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()
                ' The session filter text is placed directly between the WHERE condition and ORDER
                ' BY, so whatever it returns has to fit in that spot.
                Dim sql As String = "SELECT id, nombre FROM sucursales " &
                                    "WHERE IFNULL(activo, 1) = 1 " &
                                    Sesion.FiltroSucursalSql("id") &
                                    "ORDER BY id"

                Using com As New MySqlCommand(sql, con)
                    Dim tabla As New DataTable()
                    Using da As New MySqlDataAdapter(com)
                        da.Fill(tabla)
                    End Using

                    ComboBoxSucursales.DataSource = tabla
                    ComboBoxSucursales.DisplayMember = "nombre"
                    ComboBoxSucursales.ValueMember = "id"

                    ' Branch id 1 is preselected when the session can see it, otherwise the first
                    ' row. With an empty table nothing is selected, and CargarAsistencia stops at
                    ' its SelectedValue check.
                    If tabla.Select("id = 1").Length > 0 Then
                        ComboBoxSucursales.SelectedValue = 1
                    ElseIf tabla.Rows.Count > 0 Then
                        ComboBoxSucursales.SelectedIndex = 0
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' On failure the combo stays unbound and the report simply does not load.
            MessageBox.Show("Error al cargar sucursales: " & ex.Message, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole grid for the selected branch and date on each call. It reads the branch
    ''' settings, the holiday and the opening, then computes each employee's deadline and status in
    ''' turn.
    ''' </summary>
    Private Sub CargarAsistencia()
        If cargando Then Exit Sub
        ' While a DataSource is being bound, SelectedValue can briefly be a DataRowView or a
        ' non-numeric value. Such calls return before CInt could throw.
        If ComboBoxSucursales.SelectedValue Is Nothing OrElse TypeOf ComboBoxSucursales.SelectedValue Is DataRowView OrElse Not IsNumeric(ComboBoxSucursales.SelectedValue.ToString()) Then Exit Sub

        Dim idSucursal As Integer = CInt(ComboBoxSucursales.SelectedValue)
        ' The permission check comes before any query, so a refused branch leaves the previous
        ' grid contents in place.
        If Not Sesion.PuedeVerSucursal(idSucursal) Then
            MessageBox.Show("No tienes permiso para consultar esta sucursal.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            Dim tabla As New DataTable()
            tabla.Columns.Add("numero_empleado", GetType(String))
            tabla.Columns.Add("nombre_completo", GetType(String))
            tabla.Columns.Add("fecha", GetType(String))
            tabla.Columns.Add("hora_checada", GetType(String))
            tabla.Columns.Add("entrada", GetType(String))
            tabla.Columns.Add("estado", GetType(String))
            ' sin_checada and hora_sort are hidden sort keys used only by the DataView below.
            tabla.Columns.Add("sin_checada", GetType(Integer))
            tabla.Columns.Add("hora_sort", GetType(TimeSpan))

            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()

                ' Runs first because ObtenerHora, ObtenerEntradaLimite and ObtenerEstadoAsistencia
                ' read the fields it sets.
                CargarConfiguracionRetardosSucursal(con, idSucursal)

                ' The holiday range is the single selected day. When any entry comes back, the
                ' label of the first one becomes the status text for absent employees.
                Dim festivos = modDiasFestivos.Cargar(con, DateTimePickerFecha.Value.Date, DateTimePickerFecha.Value.Date)
                festivoDelDia = If(festivos.Count > 0, modDiasFestivos.Etiqueta(festivos.Values.First()), "")

                Dim aperturaSucursal As AperturaSucursal = ObtenerAperturaSucursal(con, idSucursal, DateTimePickerFecha.Value.Date)

                ' Gets one row per active employee of the branch. The LEFT JOIN links a check to
                ' an employee either by id or by numero_checada matching numero_empleado as
                ' trimmed text. MIN(TIME) keeps the earliest check of the date, so an employee
                ' with no check gets NULL in hora_checada and still appears.
                Dim sql As String = "SELECT e.id, " &
                                    "       TRIM(CONCAT(IFNULL(e.nombre, ''), ' ', IFNULL(e.apellido, ''))) AS nombre_completo, " &
                                    "       e.numero_empleado, " &
                                    "       e.hora_entrada, " &
                                    "       e.hora_salida, " &
                                    "       IFNULL(e.tipo_pago, '') AS tipo_pago, " &
                                    "       IFNULL(e.dia_descanso, 0) AS dia_descanso, " &
                                    "       IFNULL(e.checa, 1) AS checa, " &
                                    "       IFNULL(e.id_tipo_empleado_checada, 2) AS id_tipo_empleado_checada, " &
                                    "       IFNULL(t.descripcion, 'Checa') AS tipo_asistencia, " &
                                    "       IF(EXISTS(SELECT 1 FROM sucursales_encargados_apertura sea WHERE sea.id_sucursal = @idSucursal AND sea.id_empleado_real = e.id AND sea.activo = 1), 1, 0) AS es_encargado_apertura, " &
                                    "       MIN(TIME(c.fecha_hora)) AS hora_checada " &
                                    "FROM empleadosreal e " &
                                    "LEFT JOIN tipos_empleado_checada t ON t.id = IFNULL(e.id_tipo_empleado_checada, 2) " &
                                    "LEFT JOIN checadas c ON DATE(c.fecha_hora) = @fecha " &
                                    "   AND (c.id_empleado = e.id OR TRIM(CAST(c.numero_checada AS CHAR)) = TRIM(e.numero_empleado)) " &
                                    "WHERE e.activo = 1 " &
                                    "  AND IFNULL(e.checa, 1) = 1 " &
                                    "  AND IFNULL(e.id_tipo_empleado_checada, 2) = 2 " &
                                    "  AND e.id_sucursal = @idSucursal " &
                                    Sesion.FiltroSucursalSql("e.id_sucursal") &
                                    "GROUP BY e.id, e.nombre, e.apellido, e.numero_empleado, e.hora_entrada, e.hora_salida, " &
                                    "e.tipo_pago, e.dia_descanso, e.checa, e.id_tipo_empleado_checada, t.descripcion " &
                                    "ORDER BY e.nombre, e.apellido"

                Using com As New MySqlCommand(sql, con)
                    com.Parameters.Add("@fecha", MySqlDbType.Date).Value = DateTimePickerFecha.Value.Date
                    com.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal

                    Using dr As MySqlDataReader = com.ExecuteReader()
                        While dr.Read()
                            ' A NULL or unparsable personal entry time falls back to the branch
                            ' entry time.
                            Dim entradaBase As TimeSpan = ObtenerHora(dr("hora_entrada"), horaEntradaSucursal)
                            Dim esEncargadoApertura As Boolean = CInt(dr("es_encargado_apertura")) = 1
                            ' Opening-shift employees keep their own deadline; the others may have
                            ' theirs pushed back by a late branch opening.
                            Dim entradaLimite As TimeSpan = ObtenerEntradaLimite(entradaBase, esEncargadoApertura, aperturaSucursal)

                            Dim estado As String = ObtenerEstadoAsistencia(dr("hora_checada"), entradaLimite,
                                                                            CInt(dr("dia_descanso")),
                                                                            CInt(dr("checa")),
                                                                            CInt(dr("id_tipo_empleado_checada")),
                                                                            dr("tipo_asistencia").ToString())

                            Dim horaChecada As String = ObtenerHoraChecadaTexto(dr("hora_checada"))

                            ' Employees whose tipo_pago is Diario and who have no check are left
                            ' out of the report entirely, whatever the filter is.
                            If String.Equals(dr("tipo_pago").ToString().Trim(), "Diario", StringComparison.OrdinalIgnoreCase) AndAlso horaChecada.Trim() = "" Then Continue While

                            Dim sinChecada As Integer = If(horaChecada.Trim() = "", 1, 0)
                            ' A row with no check sorts with TimeSpan.MaxValue, after every real
                            ' check time.
                            Dim horaSort As TimeSpan = ObtenerHora(dr("hora_checada"), TimeSpan.MaxValue)

                            ' Only this filter decides which rows are added; the estado text
                            ' itself is the same under every filter.
                            If DebeMostrarEstado(estado) Then
                                tabla.Rows.Add(
                                    dr("numero_empleado").ToString().Trim(),
                                    dr("nombre_completo").ToString().Trim(),
                                    DateTimePickerFecha.Value.ToString("dd/MM/yyyy"),
                                    horaChecada,
                                    entradaLimite.ToString("hh\:mm"),
                                    estado,
                                    sinChecada,
                                    horaSort
                                )
                            End If
                        End While
                    End Using
                End Using
            End Using

            Dim vista As New DataView(tabla)
            ' Employees with a check come first, ordered by earliest check and then by name. Those
            ' without a check follow, ordered by name, since they all share the same sin_checada
            ' and hora_sort values.
            vista.Sort = "sin_checada ASC, hora_sort ASC, nombre_completo ASC"
            DataGridViewEmpleados.DataSource = vista
            ' Also called from DataBindingComplete, so the colours are applied again whenever the
            ' grid rebinds.
            ResaltarEstados()
        Catch ex As Exception
            MessageBox.Show("Error al cargar asistencia: " & ex.Message, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' A failed parse also returns horaDefault: TryParse writes TimeSpan.Zero into resultado
    ''' when it fails, so the default is restored after it. An unreadable hora_entrada
    ''' therefore gives the branch start time, not 00:00.
    ''' </summary>
    Private Function ObtenerHora(valor As Object, horaDefault As TimeSpan) As TimeSpan
        Dim resultado As TimeSpan = horaDefault
        ' Nothing and DBNull skip parsing, so a missing check time returns the caller's default,
        ' for example TimeSpan.MaxValue for hora_sort.
        If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then
            If Not TimeSpan.TryParse(valor.ToString(), resultado) Then resultado = horaDefault
        End If
        Return resultado
    End Function

    Private Function ObtenerHoraChecadaTexto(valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) OrElse valor.ToString().Trim() = "" Then Return ""
        Dim horaChecada As TimeSpan
        ' A parsable value is shown as hh:mm:ss; any other non-empty text is shown unchanged.
        If TimeSpan.TryParse(valor.ToString(), horaChecada) Then
            Return horaChecada.ToString("hh\:mm\:ss")
        End If
        Return valor.ToString()
    End Function

    ''' <summary>
    ''' The deadline is the entry time plus tiempoRetardoSucursal. Example: entry 07:30 with 10
    ''' minutes gives 07:40. If the branch opened at 07:55, which is at or after 07:40, a
    ''' non-opening employee gets 07:55 plus 3 minutes, so 07:58, while the opening employee keeps
    ''' 07:40. An opening at 07:35 changes nothing.
    ''' </summary>
    Private Function ObtenerEntradaLimite(entradaBase As TimeSpan, esEncargadoApertura As Boolean, apertura As AperturaSucursal) As TimeSpan
        Dim entradaLimite As TimeSpan = entradaBase.Add(TimeSpan.FromMinutes(tiempoRetardoSucursal))
        If apertura.TieneApertura AndAlso Not esEncargadoApertura AndAlso apertura.HoraApertura >= entradaLimite Then
            Return apertura.HoraApertura.Add(TimeSpan.FromMinutes(aperturaToleranciaSucursal))
        End If
        Return entradaLimite
    End Function

    ''' <summary>
    ''' The status is picked in order: employees who do not check or have another type, then no
    ''' check (Descanso, holiday or Falta), then a comparison of the check time with the deadline.
    ''' </summary>
    Private Function ObtenerEstadoAsistencia(horaChecadaValor As Object, horaEntradaLimite As TimeSpan, diaDescanso As Integer, checa As Integer, idTipo As Integer, tipoDescripcion As String) As String
        If checa = 0 OrElse idTipo <> 2 Then
            Return If(tipoDescripcion.Trim() <> "", tipoDescripcion, "No checa")
        End If

        If horaChecadaValor Is Nothing OrElse IsDBNull(horaChecadaValor) OrElse horaChecadaValor.ToString().Trim() = "" Then
            ' DayOfWeek is compared as a number, Sunday being 0 and Saturday 6. The IFNULL default
            ' of 0 for dia_descanso therefore matches Sunday.
            If DateTimePickerFecha.Value.DayOfWeek = diaDescanso Then
                Return "Descanso"
            ElseIf festivoDelDia <> "" Then
                Return festivoDelDia
            End If
            Return "Falta"
        End If

        Dim horaChecada As TimeSpan
        ' A non-empty check value that cannot be parsed is counted as En tiempo.
        If Not TimeSpan.TryParse(horaChecadaValor.ToString(), horaChecada) Then Return "En tiempo"

        ' With a deadline of 07:40 and a window of 30: 07:40 is En tiempo, 07:41 to 08:10 is
        ' Retardo, and 08:10:01 or later is Sin entrada.
        If horaChecada <= horaEntradaLimite Then
            Return "En tiempo"
        ElseIf horaChecada > horaEntradaLimite.Add(TimeSpan.FromMinutes(entradaValidaSucursal)) Then
            Return "Sin entrada"
        End If
        Return "Retardo"
    End Function

    ''' <summary>
    ''' The fields are reset first, so that a branch with no settings row does not inherit the
    ''' values of the branch loaded before it.
    ''' </summary>
    Private Sub CargarConfiguracionRetardosSucursal(cn As MySqlConnection, idSucursal As Integer)
        tiempoRetardoSucursal = 10
        retardo2Sucursal = 2
        aperturaToleranciaSucursal = 3
        entradaValidaSucursal = 30
        horaEntradaSucursal = New TimeSpan(7, 30, 0)
        horaSalidaSucursal = New TimeSpan(17, 0, 0)

        ' IFNULL supplies the same defaults as the field initialisers for any NULL column.
        Dim sql As String = "SELECT IFNULL(tiempo_retardo, 10) AS tiempo_retardo, " &
                            "       IFNULL(retardo2, 2) AS retardo2, " &
                            "       IFNULL(hora_entrada, '07:30:00') AS hora_entrada, " &
                            "       IFNULL(hora_salida, '17:00:00') AS hora_salida, " &
                            "       IFNULL(apertura_tolerancia_min, 3) AS apertura_tolerancia_min, " &
                            "       IFNULL(entrada_valida_min, 30) AS entrada_valida_min " &
                            "FROM sucursales WHERE id = @idSucursal LIMIT 1"

        Using com As New MySqlCommand(sql, cn)
            com.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            Using dr As MySqlDataReader = com.ExecuteReader()
                If dr.Read() Then
                    ' A failed Integer.TryParse writes 0 into the field. The guards after the
                    ' reader then restore the defaults for zero or negative values.
                    Integer.TryParse(dr("tiempo_retardo").ToString(), tiempoRetardoSucursal)
                    Integer.TryParse(dr("retardo2").ToString(), retardo2Sucursal)
                    Integer.TryParse(dr("apertura_tolerancia_min").ToString(), aperturaToleranciaSucursal)
                    Integer.TryParse(dr("entrada_valida_min").ToString(), entradaValidaSucursal)
                    TimeSpan.TryParse(dr("hora_entrada").ToString(), horaEntradaSucursal)
                    TimeSpan.TryParse(dr("hora_salida").ToString(), horaSalidaSucursal)
                End If
            End Using
        End Using

        If tiempoRetardoSucursal <= 0 Then tiempoRetardoSucursal = 10
        If retardo2Sucursal <= 0 Then retardo2Sucursal = 2
        If aperturaToleranciaSucursal <= 0 Then aperturaToleranciaSucursal = 3
        ' Zero is allowed here, unlike the fields above. With 0, any check after the deadline is
        ' reported as Sin entrada and never as Retardo.
        If entradaValidaSucursal < 0 Then entradaValidaSucursal = 30
    End Sub

    ''' <summary>
    ''' Returns the recorded opening for the branch on the date, or a result with TieneApertura
    ''' False when there is no row or hora_apertura is NULL.
    ''' </summary>
    Private Function ObtenerAperturaSucursal(cn As MySqlConnection, idSucursal As Integer, fecha As Date) As AperturaSucursal
        Dim resultado As New AperturaSucursal()

        ' Runs on the same open connection for a range of just this date, before the daily opening
        ' row is read.
        AperturasSucursalService.RecalcularAperturas(cn, fecha, fecha, False)

        Using com As New MySqlCommand("SELECT hora_apertura, id_empleado_real FROM sucursales_aperturas_diarias WHERE id_sucursal = @idSucursal AND fecha = @fecha LIMIT 1", cn)
            com.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            com.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha
            Using dr As MySqlDataReader = com.ExecuteReader()
                ' Only the first matching row counts, because of LIMIT 1.
                If dr.Read() AndAlso Not IsDBNull(dr("hora_apertura")) Then
                    resultado.TieneApertura = True
                    resultado.HoraApertura = ObtenerHora(dr("hora_apertura"), TimeSpan.Zero)
                    If Not IsDBNull(dr("id_empleado_real")) Then resultado.IdEmpleado = CInt(dr("id_empleado_real"))
                End If
            End Using
        End Using

        Return resultado
    End Function

    Private Function DebeMostrarEstado(estado As String) As Boolean
        Dim filtro As String = If(ComboBoxEstado.SelectedValue Is Nothing, "TODOS", ComboBoxEstado.SelectedValue.ToString())
        If filtro = "ASISTIERON" Then Return estado = "En tiempo" OrElse estado = "Retardo"
        If filtro = "FALTARON" Then Return estado = "Falta"
        If filtro = "SIN_ENTRADA" Then Return estado = "Sin entrada"
        Return True
    End Function

    ''' <summary>
    ''' Colours each row by its status text and also sets the selection colours, so a selected row
    ''' keeps its status hue. Statuses not listed keep the grid's default style.
    ''' </summary>
    Private Sub ResaltarEstados()
        For Each fila As DataGridViewRow In DataGridViewEmpleados.Rows
            If fila.IsNewRow Then Continue For
            Dim estado As String = fila.Cells("estado").Value.ToString()
            If estado = "En tiempo" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
                fila.DefaultCellStyle.ForeColor = Color.DarkGreen
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(190, 230, 190)
                fila.DefaultCellStyle.SelectionForeColor = Color.DarkGreen
            ElseIf estado = "Retardo" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 249, 196)
                fila.DefaultCellStyle.ForeColor = Color.FromArgb(120, 90, 0)
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(255, 235, 130)
                fila.DefaultCellStyle.SelectionForeColor = Color.FromArgb(120, 90, 0)
            ElseIf estado = "Falta" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 230, 230)
                fila.DefaultCellStyle.ForeColor = Color.Maroon
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(245, 190, 190)
                fila.DefaultCellStyle.SelectionForeColor = Color.Maroon
            ElseIf estado.StartsWith("Festivo") Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(221, 235, 250)
                fila.DefaultCellStyle.ForeColor = Color.FromArgb(20, 70, 130)
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(170, 200, 235)
                fila.DefaultCellStyle.SelectionForeColor = Color.FromArgb(20, 50, 100)
            ElseIf estado = "Sin entrada" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(232, 232, 232)
                fila.DefaultCellStyle.ForeColor = Color.FromArgb(70, 70, 70)
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(190, 190, 190)
                fila.DefaultCellStyle.SelectionForeColor = Color.FromArgb(40, 40, 40)
            ElseIf estado = "Descanso" Then
                fila.DefaultCellStyle.BackColor = Color.AliceBlue
                fila.DefaultCellStyle.ForeColor = Color.Navy
                fila.DefaultCellStyle.SelectionBackColor = Color.LightSteelBlue
                fila.DefaultCellStyle.SelectionForeColor = Color.Navy
            ElseIf estado = "No checa" OrElse estado = "Destajo" Then
                fila.DefaultCellStyle.BackColor = Color.WhiteSmoke
                fila.DefaultCellStyle.ForeColor = Color.DimGray
                fila.DefaultCellStyle.SelectionBackColor = Color.Gainsboro
                fila.DefaultCellStyle.SelectionForeColor = Color.DimGray
            End If
        Next

        ' Clears the automatic selection of the first row, which would otherwise show its
        ' selection colour instead of its status colour.
        DataGridViewEmpleados.ClearSelection()
    End Sub

    ''' <summary>
    ''' The same reload serves all three filters. Load has to finish, clearing cargando, before
    ''' these events can trigger queries.
    ''' </summary>
    Private Sub Filtros_Changed(sender As Object, e As EventArgs) Handles ComboBoxSucursales.SelectedIndexChanged, ComboBoxEstado.SelectedIndexChanged, DateTimePickerFecha.ValueChanged
        CargarAsistencia()
    End Sub

    ''' <summary>
    ''' DataBindingComplete fires again when the grid rebinds, for example after sorting, and those
    ''' rebinds would otherwise leave rows uncoloured.
    ''' </summary>
    Private Sub DataGridViewEmpleados_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles DataGridViewEmpleados.DataBindingComplete
        ResaltarEstados()
    End Sub

    Private Sub btnImprimir_Click(sender As Object, e As EventArgs) Handles btnImprimir.Click
        ' The print subtitle combines the branch name shown in the combo with the selected date,
        ' using the same dd/MM/yyyy format as the fecha column.
        ReporteEncabezado.ImprimirDataGridView(DataGridViewEmpleados, "Asistencia por sucursal", True, ComboBoxSucursales.Text & "  |  " & DateTimePickerFecha.Value.ToString("dd/MM/yyyy"))
    End Sub

End Class
