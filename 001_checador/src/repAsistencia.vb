' Builds a per-employee attendance report from raw punch records and either shows it in a grid or
' prints it, for one employee or for every eligible employee of a branch. Committing a branch
' loads its employees and resets the date pickers. Committing an employee or changing a date
' reruns the query through ConsultarSiTodoEstaListo, and the cargando flag suppresses those reruns
' while code changes the controls. Each day in the range is classified against the employee's
' schedule, once in ConstruirReporte for the screen and again in ObtenerReporteAsistenciaEmpleado
' for batch printing. One PrintDocument serves both print modes: its PrintPage handler switches on
' imprimirTodo, and the cursors filaActual, indiceEmpleadoImprimir and resumenYaImpreso carry
' progress from one page call to the next.
Imports System.Drawing.Printing
Imports MySql.Data.MySqlClient

Public Class repAsistencia
    ''' <summary>
    ''' WithEvents wires BeginPrint, QueryPageSettings and PrintPage to the handlers below, so the
    ''' flags set before ShowDialog decide what each page renders.
    ''' </summary>
    Private WithEvents PrintDoc As New PrintDocument
    Private PrintPreview As New PrintPreviewDialog
    ''' <summary>
    ''' Index of the next grid row to print in single-employee mode; it persists between PrintPage
    ''' calls so each page resumes where the previous one stopped, and it is zeroed by Button2_Click
    ''' and by BeginPrint.
    ''' </summary>
    Private filaActual As Integer = 0
    ''' <summary>
    ''' Guard flag: while True, the picker and combo handlers return without querying, so filling
    ''' combos or setting dates from code never fires a report on a half-set selection.
    ''' </summary>
    Private cargando As Boolean = False
    ''' <summary>
    ''' Employees of the selected branch (id, numero_empleado, nombre) walked by the batch printout;
    ''' indiceEmpleadoImprimir points at the next one to draw.
    ''' </summary>
    Private empleadosImprimir As New DataTable()
    Private indiceEmpleadoImprimir As Integer = 0
    ''' <summary>
    ''' Per-day report of the employee being drawn on a batch page; it is replaced for each employee
    ''' and set back to Nothing once that employee is drawn.
    ''' </summary>
    Private dtReporteImprimir As DataTable = Nothing
    Private empleadoActualImprimir As String = ""
    Private sucursalActualImprimir As String = ""
    ''' <summary>
    ''' Counters filled ByRef by ObtenerReporteAsistenciaEmpleado for the employee being drawn, then
    ''' copied into resumenImprimir and into the footer of that employee's cell.
    ''' </summary>
    Private puntualesImprimir As Integer = 0
    Private retardosImprimir As Integer = 0
    Private faltasImprimir As Integer = 0
    Private filaImprimirTodo As Integer = 0
    ''' <summary>
    ''' Selects the print mode: True routes every PrintPage call to ImprimirTodoPorSucursal, False
    ''' prints the grid as shown on screen.
    ''' </summary>
    Private imprimirTodo As Boolean = False
    Private empleadosEnPagina As Integer = 0
    ''' <summary>
    ''' Gains one row per employee as batch pages are drawn; ImprimirResumenSucursal totals it on
    ''' the final page.
    ''' </summary>
    Private resumenImprimir As New DataTable()
    ''' <summary>
    ''' Set once the last employee has been drawn, so the following PrintPage call prints only the
    ''' branch summary and ends the document.
    ''' </summary>
    Private resumenYaImpreso As Boolean = False

    Private Const FiltroChecadasDelEmpleado As String = "(c.id_empleado = @idEmpleado  OR (c.id_empleado IS NULL      AND EXISTS (SELECT 1 FROM empleadosreal e WHERE e.id = @idEmpleado                  AND IFNULL(e.numero_empleado,'') <> ''                  AND TRIM(e.numero_empleado) = TRIM(CAST(c.numero_checada AS CHAR))))) "

    Private Sub repAsistencia_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Held True across setup so the ValueChanged events raised by
            ' ConfigurarFechasIniciales do not run a query; CargarSucursales clears it in its own
            ' Finally, and the Finally below clears it again if an earlier step throws.
            cargando = True
            ' Order matters: the combos are unbound and cleared before CargarSucursales binds
            ' them, and the grid columns must exist before ConstruirReporte binds data, because
            ' AutoGenerateColumns is off and the columns are matched by DataPropertyName.
            PrepararControles()
            ConfigurarFechasIniciales()
            ConfigurarGrid()
            CargarSucursales()

        Catch ex As Exception
            MessageBox.Show("Error al abrir el formulario: " & ex.Message, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Finally
            cargando = False
        End Try
    End Sub
    ''' <summary>
    ''' Returns the branch's active employees that pass the checa and tipo filters. A NULL in either
    ''' column defaults to the accepted value (1 and 2), so NULLs are included. The full name is
    ''' trimmed so a missing apellido leaves no trailing space. The filter matches CargarEmpleados,
    ''' so the batch printout covers the same people the employee combo lists; exceptions propagate
    ''' to the caller.
    ''' </summary>
    Private Function ObtenerEmpleadosSucursal(idSucursal As Integer) As DataTable
        Dim dt As New DataTable()

        ' Using closes the connection from variables.ObtenerConexion when the block ends,
        ' including when Fill throws.
        Using cn As MySqlConnection = variables.ObtenerConexion()
            cn.Open()

            Dim consulta As String =
            "SELECT id, IFNULL(numero_empleado,'') AS numero_empleado, TRIM(CONCAT(nombre, ' ', IFNULL(apellido,''))) AS nombre " &
            "FROM empleadosreal " &
            "WHERE activo = 1 AND IFNULL(checa, 1) = 1 AND IFNULL(id_tipo_empleado_checada, 2) = 2 AND id_sucursal = @idSucursal " &
            "ORDER BY nombre, apellido"

            Using cmd As New MySqlCommand(consulta, cn)
                cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using

        Return dt
    End Function
    ''' <summary>
    ''' Starts the batch printout for the selected branch: it loads the employees, resets the batch
    ''' cursors and the summary table, and opens the preview. PrintDoc_BeginPrint resets the same
    ''' state again, so a print run started from inside the preview also begins with the first
    ''' employee.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If ComboBox1.SelectedIndex = -1 Then
            MessageBox.Show("Selecciona una sucursal.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' SelectedValue holds the branch id because CargarSucursales set ValueMember to id.
        Dim idSucursal As Integer = CInt(ComboBox1.SelectedValue)
        empleadosImprimir = ObtenerEmpleadosSucursal(idSucursal)

        ' With no employees nothing is printed and imprimirTodo stays False.
        If empleadosImprimir.Rows.Count = 0 Then
            MessageBox.Show("No hay empleados activos en esta sucursal.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        resumenImprimir = New DataTable()
        resumenImprimir.Columns.Add("Numero", GetType(String))
        resumenImprimir.Columns.Add("Empleado", GetType(String))
        resumenImprimir.Columns.Add("Puntuales", GetType(Integer))
        resumenImprimir.Columns.Add("Retardos", GetType(Integer))
        resumenImprimir.Columns.Add("Faltas", GetType(Integer))
        resumenYaImpreso = False
        imprimirTodo = True
        indiceEmpleadoImprimir = 0
        dtReporteImprimir = Nothing

        ConfigurarImpresionCarta()
        PrintPreview.Document = PrintDoc
        PrintPreview.WindowState = FormWindowState.Maximized
        PrintPreview.ShowDialog()

        ' Cleared after the modal preview closes, so the flag is True only while the batch preview
        ' is open.
        imprimirTodo = False
    End Sub
    ''' <summary>
    ''' Sets fixed captions and combo behaviour; DropDownList limits the combos to the bound items,
    ''' and IntegralHeight False keeps the list at the 220-pixel DropDownHeight instead of resizing
    ''' it to whole items.
    ''' </summary>
    Private Sub PrepararControles()

        ComboBox1.DataSource = Nothing
        ComboBox1.Items.Clear()
        ComboBox1.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBox1.IntegralHeight = False
        ComboBox1.DropDownHeight = 220

        ComboBox2.DataSource = Nothing
        ComboBox2.Items.Clear()
        ComboBox2.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBox2.IntegralHeight = False
        ComboBox2.DropDownHeight = 220

        Label1.Text = "Sucursal"
        Label2.Text = "Empleado"
        Label3.Text = "Días puntuales"
        Label4.Text = "Días con retardo"
        Label5.Text = "Días con falta"

        Button1.Text = "Consultar"
        Button2.Text = "Imprimir"
        Button3.Text = "Imprimir todo"

        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox3.Text = ""

        ' Read-only because the counts are written only by ConstruirReporte.
        TextBox1.ReadOnly = True
        TextBox2.ReadOnly = True
        TextBox3.ReadOnly = True

    End Sub
    ''' <summary>
    ''' Sets the pickers to the whole week before the current one. The current week's start comes
    ''' from variables.InicioDeSemanaPara with diaInicio, which is 1 by default or the branch's
    ''' value from ObtenerDiaInicioSemana. If that start is day D, the range runs from D−7 to D−1,
    ''' seven days inclusive. Setting the pickers raises ValueChanged, so callers hold cargando True
    ''' around this call.
    ''' </summary>
    Private Sub ConfigurarFechasIniciales(Optional diaInicio As Integer = 1)
        Dim inicioSemanaActual As Date = variables.InicioDeSemanaPara(Date.Today, diaInicio)
        Dim inicioSemanaPasada As Date = inicioSemanaActual.AddDays(-7)
        Dim finSemanaPasada As Date = inicioSemanaPasada.AddDays(6)

        DateTimePicker1.Value = inicioSemanaPasada
        DateTimePicker2.Value = finSemanaPasada
    End Sub
    ''' <summary>
    ''' Defines the seven display columns by hand. Their DataPropertyName values must match the
    ''' column names of the table built in ConstruirReporte. Single-employee printing also reads
    ''' cells by position against its own array of seven widths.
    ''' </summary>
    Private Sub ConfigurarGrid()
        DataGridView1.AutoGenerateColumns = False
        DataGridView1.Columns.Clear()

        DataGridView1.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Dia",
            .HeaderText = "Día",
            .DataPropertyName = "Dia",
            .Width = 240
        })

        DataGridView1.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Entrada",
            .HeaderText = "Entrada",
            .DataPropertyName = "Entrada",
            .Width = 70,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleCenter}
        })

        DataGridView1.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Checo",
            .HeaderText = "Checó",
            .DataPropertyName = "Checo",
            .Width = 85,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleCenter}
        })

        DataGridView1.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Retardo",
            .HeaderText = "Retardo",
            .DataPropertyName = "Retardo",
            .Width = 75,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleCenter}
        })

        DataGridView1.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Salida",
            .HeaderText = "Salida",
            .DataPropertyName = "Salida",
            .Width = 70,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleCenter}
        })

        DataGridView1.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Salio",
            .HeaderText = "Salió",
            .DataPropertyName = "Salio",
            .Width = 85,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleCenter}
        })

        ' Fill mode gives this column whatever width the fixed columns leave, never under 120; the
        ' highlighting and print code look it up by the name Observacion.
        DataGridView1.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Observacion",
            .HeaderText = "Observación",
            .DataPropertyName = "Observacion",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .MinimumWidth = 120
        })

        DataGridView1.AllowUserToAddRows = False
        DataGridView1.ReadOnly = True
        DataGridView1.RowHeadersVisible = False
        DataGridView1.SelectionMode = DataGridViewSelectionMode.FullRowSelect

        ' Rows keep a fixed 24-pixel height instead of growing with their content.
        DataGridView1.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        DataGridView1.RowTemplate.Height = 24
        DataGridView1.ColumnHeadersHeight = 28
    End Sub
    ''' <summary>
    ''' Binds active branches to ComboBox1. The text from Sesion.FiltroSucursalSql is spliced
    ''' between the WHERE clause and ORDER BY to restrict ids. The DataSource and members are
    ''' cleared before rebinding, and SelectedIndex -1 leaves no branch chosen, so nothing is
    ''' queried until the user commits one.
    ''' </summary>
    Private Sub CargarSucursales()
        Try
            cargando = True
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Dim dtSucursales As New DataTable()

                Dim consulta As String =
            "SELECT id, nombre FROM sucursales WHERE activo = 1 " &
            Sesion.FiltroSucursalSql("id") & "ORDER BY id"

                Using da As New MySqlDataAdapter(consulta, cn)
                    da.Fill(dtSucursales)
                End Using

                ComboBox1.DataSource = Nothing
                ComboBox1.DisplayMember = ""
                ComboBox1.ValueMember = ""

                ComboBox1.DataSource = dtSucursales
                ComboBox1.DisplayMember = "nombre"
                ComboBox1.ValueMember = "id"
                ComboBox1.SelectedIndex = -1
            End Using

            ' The employee combo is emptied because its list belonged to the previously chosen
            ' branch.
            ComboBox2.DataSource = Nothing
            ComboBox2.DisplayMember = ""
            ComboBox2.ValueMember = ""

        Catch ex As Exception
            MessageBox.Show("Error al cargar sucursales: " & ex.Message, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargando = False
        End Try
    End Sub
    ''' <summary>
    ''' Silent counterpart of the checks in Button1_Click. It queries only when not loading, when a
    ''' branch and an employee are selected, when the employee value is numeric, and when the start
    ''' date is not after the end date. Otherwise it returns without any message.
    ''' </summary>
    Private Sub ConsultarSiTodoEstaListo()
        If cargando Then Exit Sub
        If ComboBox1.SelectedIndex = -1 Then Exit Sub
        If ComboBox2.SelectedIndex = -1 Then Exit Sub
        If ComboBox2.SelectedValue Is Nothing Then Exit Sub
        ' The numeric test keeps CInt below from throwing when SelectedValue is not an id.
        If Not IsNumeric(ComboBox2.SelectedValue.ToString()) Then Exit Sub

        Dim fechaInicio As Date = DateTimePicker1.Value.Date
        Dim fechaFin As Date = DateTimePicker2.Value.Date

        ' An inverted range is ignored here; Button1_Click is where it gets reported.
        If fechaInicio > fechaFin Then Exit Sub

        Dim idEmpleado As Integer = CInt(ComboBox2.SelectedValue)
        ConsultarAsistencia(idEmpleado, fechaInicio, fechaFin)
    End Sub

    ''' <summary>
    ''' SelectionChangeCommitted fires for user choices and not for changes made from code, so
    ''' rebinding the combo does not start a query.
    ''' </summary>
    Private Sub ComboBox2_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox2.SelectionChangeCommitted
        ConsultarSiTodoEstaListo()
    End Sub

    ''' <summary>
    ''' Fires on every picker change, including ones made from code, which is why
    ''' ConsultarSiTodoEstaListo checks cargando first.
    ''' </summary>
    Private Sub DateTimePicker1_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePicker1.ValueChanged
        ConsultarSiTodoEstaListo()
    End Sub

    Private Sub DateTimePicker2_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePicker2.ValueChanged
        ConsultarSiTodoEstaListo()
    End Sub
    ''' <summary>
    ''' Handles a user-chosen branch. It checks permission, clears the grid and counts, resets the
    ''' dates to the branch's previous week, then loads the employees. The employee combo is left
    ''' without a selection, so no report runs until an employee is committed.
    ''' </summary>
    Private Sub ComboBox1_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox1.SelectionChangeCommitted
        If cargando Then Exit Sub

        If ComboBox1.SelectedIndex = -1 Then Exit Sub
        If ComboBox1.SelectedValue Is Nothing Then Exit Sub
        If Not IsNumeric(ComboBox1.SelectedValue.ToString()) Then Exit Sub

        Dim idSucursal As Integer = CInt(ComboBox1.SelectedValue)
        ' Permission is checked here before touching the screen and again inside CargarEmpleados.
        If Not Sesion.PuedeVerSucursal(idSucursal) Then
            MessageBox.Show("No tienes permiso para consultar esta sucursal.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        DataGridView1.DataSource = Nothing
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox3.Text = ""
        Try
            ' cargando wraps only the date reset, so the picker events it raises are ignored; the
            ' Finally clears the flag even if the week-start lookup throws.
            cargando = True
            ConfigurarFechasIniciales(variables.ObtenerDiaInicioSemana(idSucursal))
        Finally
            cargando = False
        End Try
        CargarEmpleados(idSucursal)


    End Sub
    ''' <summary>
    ''' Fills ComboBox2 with the branch's employees, shown as number and name and keyed by id, using
    ''' the same WHERE filter as ObtenerEmpleadosSucursal. A NULL numero_empleado shows as ' -
    ''' nombre'. cargando stays True while binding and is cleared in the Finally, including on the
    ''' early exit for a branch with no employees, which leaves the combo unbound.
    ''' </summary>
    Private Sub CargarEmpleados(idSucursal As Integer)
        If Not Sesion.PuedeVerSucursal(idSucursal) Then
            MessageBox.Show("No tienes permiso para consultar esta sucursal.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            cargando = True

            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Dim dtEmpleados As New DataTable()

                Dim consulta As String =
            "SELECT id, CONCAT(IFNULL(numero_empleado,''), ' - ', nombre) AS nombre
                                     FROM empleadosreal
                                     WHERE activo = 1
                                       AND IFNULL(checa, 1) = 1
                                       AND IFNULL(id_tipo_empleado_checada, 2) = 2
                                       AND id_sucursal = @idSucursal
                                     ORDER BY nombre"

                Using cmd As New MySqlCommand(consulta, cn)
                    cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal

                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dtEmpleados)
                    End Using
                End Using

                ' Unbinding first drops the previous branch's list, so an empty branch leaves no
                ' stale employees to pick.
                ComboBox2.DataSource = Nothing
                ComboBox2.DisplayMember = ""
                ComboBox2.ValueMember = ""

                If dtEmpleados.Rows.Count = 0 Then
                    MessageBox.Show("La sucursal seleccionada no tiene empleados asignados.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ComboBox2.DataSource = dtEmpleados
                ComboBox2.DisplayMember = "nombre"
                ComboBox2.ValueMember = "id"
                ' No preselection: the user must commit a choice, and that commit is what runs the
                ' query.
                ComboBox2.SelectedIndex = -1

            End Using

        Catch ex As Exception
            MessageBox.Show("Error al cargar empleados: " & ex.Message, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargando = False
        End Try
    End Sub
    ''' <summary>
    ''' Manual query: the same checks as ConsultarSiTodoEstaListo, but each failure is reported and
    ''' focus moves to the combo that needs a value.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        If ComboBox1.SelectedIndex = -1 Then
            MessageBox.Show("Selecciona una sucursal.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ComboBox1.Focus()
            Exit Sub
        End If

        If ComboBox2.SelectedIndex = -1 Then
            MessageBox.Show("Selecciona un empleado.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ComboBox2.Focus()
            Exit Sub
        End If

        If ComboBox2.SelectedValue Is Nothing OrElse Not IsNumeric(ComboBox2.SelectedValue.ToString()) Then
            MessageBox.Show("El empleado seleccionado no es válido.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim fechaInicio As Date = DateTimePicker1.Value.Date
        Dim fechaFin As Date = DateTimePicker2.Value.Date

        If fechaInicio > fechaFin Then
            MessageBox.Show("La fecha inicial no puede ser mayor que la final.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim idEmpleado As Integer = CInt(ComboBox2.SelectedValue)

        ConsultarAsistencia(idEmpleado, fechaInicio, fechaFin)
    End Sub
    ''' <summary>
    ''' Screen query path. It fetches one row per day that has punches, holding that day's earliest
    ''' and latest punch time. It then reads the employee's schedule and passes both to
    ''' ConstruirReporte, which fills the grid and the counters. Days without punches are absent
    ''' from the query result and are produced later by iterating the dates. Any failure,
    ''' ConstruirReporte included, shows a warning and leaves the previous grid as it was, since the
    ''' grid is rebound only at the end.
    ''' </summary>
    Private Sub ConsultarAsistencia(idEmpleado As Integer, fechaInicio As Date, fechaFin As Date)
        Try
            Dim dtChecadas As New DataTable()

            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()

                ' Comparing DATE(c.fecha_hora) with BETWEEN strips the time of day first, so both
                ' end dates are included in full.
                Dim consulta As String =
            "SELECT DATE(c.fecha_hora) AS fecha, MIN(TIME(c.fecha_hora)) AS primera_checada, MAX(TIME(c.fecha_hora)) AS ultima_checada " &
            "FROM checadas c " &
            "WHERE " & FiltroChecadasDelEmpleado &
            "AND DATE(c.fecha_hora) BETWEEN @fechaInicio AND @fechaFin " &
            "GROUP BY DATE(c.fecha_hora) " &
            "ORDER BY DATE(c.fecha_hora)"

                Using cmd As New MySqlCommand(consulta, cn)
                    cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
                    cmd.Parameters.Add("@fechaInicio", MySqlDbType.Date).Value = fechaInicio
                    cmd.Parameters.Add("@fechaFin", MySqlDbType.Date).Value = fechaFin

                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dtChecadas)
                    End Using
                End Using

            End Using

            ' Valores base; el horario real de la persona se toma despues del join
            Dim horaEntradaDefault As TimeSpan = New TimeSpan(7, 30, 0)
            Dim horaSalidaDefault As TimeSpan = New TimeSpan(17, 0, 0)
            Dim diaDescanso As Integer = 0
            ' tiempoRetardo is the grace period in minutes added to the entry time; entradaValida
            ' is passed unchanged to modMarcasDelDia.Clasificar.
            Dim tiempoRetardo As Integer = 10
            Dim entradaValida As Integer = 30

            ' The five ByRef arguments go in holding these defaults and come back overwritten with
            ' whatever the database supplies.
            ObtenerHorarioEmpleado(idEmpleado, horaEntradaDefault, horaSalidaDefault, diaDescanso, tiempoRetardo, entradaValida)
            ConstruirReporte(dtChecadas, fechaInicio, fechaFin, horaEntradaDefault, horaSalidaDefault, diaDescanso, tiempoRetardo, entradaValida)

        Catch ex As Exception
            MessageBox.Show("Error al consultar asistencia: " & ex.Message, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the schedule into the ByRef arguments. Entry and exit times fall back from employee to
    ''' branch to literals inside the SQL. Rest day, grace minutes and entrada valida each come from
    ''' a single column with a literal fallback. The LEFT JOIN keeps the employee row even when it
    ''' has no branch. If no row comes back or anything throws, the caller's values stay as they
    ''' were. A value that reaches TryParse but does not parse sets that argument to zero, because
    ''' TryParse always writes its output.
    ''' </summary>
    Private Sub ObtenerHorarioEmpleado(idEmpleado As Integer,
                                   ByRef horaEntrada As TimeSpan,
                                   ByRef horaSalida As TimeSpan,
                                   ByRef diaDescanso As Integer,
                                   ByRef tiempoRetardo As Integer,
                                   ByRef entradaValida As Integer)
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()

                Dim consulta As String =
                    "SELECT IFNULL(e.hora_entrada, IFNULL(s.hora_entrada, '07:30:00')) AS hora_entrada, " &
                    "       IFNULL(e.hora_salida, IFNULL(s.hora_salida, '17:00:00')) AS hora_salida, " &
                    "       IFNULL(e.dia_descanso, 0) AS dia_descanso, " &
                    "       IFNULL(s.tiempo_retardo, 10) AS tiempo_retardo, " &
                    "       IFNULL(s.entrada_valida_min, 30) AS entrada_valida_min " &
                    "FROM empleadosreal e " &
                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                    "WHERE e.id = @idEmpleado"

                Using cmd As New MySqlCommand(consulta, cn)
                    cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado

                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        ' Only the first row is read.
                        If dr.Read() Then
                            If Not IsDBNull(dr("hora_entrada")) Then
                                TimeSpan.TryParse(dr("hora_entrada").ToString(), horaEntrada)
                            End If

                            If Not IsDBNull(dr("hora_salida")) Then
                                TimeSpan.TryParse(dr("hora_salida").ToString(), horaSalida)
                            End If

                            If Not IsDBNull(dr("dia_descanso")) Then
                                ' dia_descanso is later compared with CInt(DayOfWeek), where 0 is
                                ' Sunday and 6 Saturday; with the default 0, Sundays without
                                ' punches show as Descanso.
                                Integer.TryParse(dr("dia_descanso").ToString(), diaDescanso)
                            End If

                            If Not IsDBNull(dr("entrada_valida_min")) Then
                                Integer.TryParse(dr("entrada_valida_min").ToString(), entradaValida)
                            End If

                            If Not IsDBNull(dr("tiempo_retardo")) Then
                                Integer.TryParse(dr("tiempo_retardo").ToString(), tiempoRetardo)
                            End If
                        End If
                    End Using
                End Using
            End Using

        Catch
            ' Si falla, se quedan valores por defecto
        End Try
    End Sub
    ''' <summary>
    ''' Prints the grid as currently shown. filaActual restarts at row 0, and imprimirTodo is forced
    ''' False so PrintPage uses the single-employee layout. AllowUserToAddRows is off, so Rows.Count
    ''' counts only data rows.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If DataGridView1.Rows.Count = 0 Then
            MessageBox.Show("No hay información para imprimir.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        filaActual = 0
        imprimirTodo = False

        ConfigurarImpresionCarta()
        PrintPreview.Document = PrintDoc
        PrintPreview.WindowState = FormWindowState.Maximized
        PrintPreview.ShowDialog()
    End Sub
    ''' <summary>
    ''' Draws the branch summary from resumenImprimir at fixed coordinates starting at (40, 40)
    ''' instead of from MarginBounds. Each employee gets one 18-unit line, followed by totals summed
    ''' in this loop. Example: rows with puntuales 5, 4 and 0 give TOTAL PUNTUALES 9. The caller
    ''' sets HasMorePages False after this page.
    ''' </summary>
    Private Sub ImprimirResumenSucursal(e As PrintPageEventArgs)
        Dim fontNormal As New Font("Arial", 8)
        Dim fontTitulo As New Font("Arial", 11, FontStyle.Bold)

        Dim x As Integer = 40
        Dim y As Integer = 40

        e.Graphics.DrawString("RESUMEN DE ASISTENCIA POR SUCURSAL", fontTitulo, Brushes.Black, x, y)
        y += 25

        e.Graphics.DrawString("Sucursal: " & ComboBox1.Text, fontNormal, Brushes.Black, x, y)
        y += 18

        e.Graphics.DrawString("Impreso por: " & Sesion.NombreUsuarioActual, fontNormal, Brushes.Black, x, y)
        y += 18

        ' The period comes from the pickers, the same values ImprimirTodoPorSucursal used for each
        ' employee's query.
        e.Graphics.DrawString("Periodo: " & DateTimePicker1.Value.ToString("dd/MM/yyyy") & " - " & DateTimePicker2.Value.ToString("dd/MM/yyyy"), fontNormal, Brushes.Black, x, y)
        y += 30

        e.Graphics.DrawString("Numero", fontNormal, Brushes.Black, x, y)
        e.Graphics.DrawString("Empleado", fontNormal, Brushes.Black, x + 60, y)
        e.Graphics.DrawString("Puntuales", fontNormal, Brushes.Black, x + 320, y)
        e.Graphics.DrawString("Retardos", fontNormal, Brushes.Black, x + 400, y)
        e.Graphics.DrawString("Faltas", fontNormal, Brushes.Black, x + 480, y)
        y += 20

        Dim totalPuntuales As Integer = 0
        Dim totalRetardos As Integer = 0
        Dim totalFaltas As Integer = 0

        For i As Integer = 0 To resumenImprimir.Rows.Count - 1
            Dim numero As String = resumenImprimir.Rows(i)("Numero").ToString()
            Dim empleado As String = resumenImprimir.Rows(i)("Empleado").ToString()
            Dim puntuales As Integer = CInt(resumenImprimir.Rows(i)("Puntuales"))
            Dim retardos As Integer = CInt(resumenImprimir.Rows(i)("Retardos"))
            Dim faltas As Integer = CInt(resumenImprimir.Rows(i)("Faltas"))

            totalPuntuales += puntuales
            totalRetardos += retardos
            totalFaltas += faltas

            e.Graphics.DrawString(numero, fontNormal, Brushes.Black, x, y)
            e.Graphics.DrawString(empleado, fontNormal, Brushes.Black, x + 60, y)
            ' Counts are drawn 20 units right of their headings, e.g. the Puntuales heading at
            ' x+320 and its numbers at x+340.
            e.Graphics.DrawString(puntuales.ToString(), fontNormal, Brushes.Black, x + 340, y)
            e.Graphics.DrawString(retardos.ToString(), fontNormal, Brushes.Black, x + 420, y)
            e.Graphics.DrawString(faltas.ToString(), fontNormal, Brushes.Black, x + 500, y)
            y += 18
        Next

        y += 20
        e.Graphics.DrawString("TOTAL EMPLEADOS: " & resumenImprimir.Rows.Count.ToString(), fontTitulo, Brushes.Black, x, y)
        y += 20
        e.Graphics.DrawString("TOTAL PUNTUALES: " & totalPuntuales.ToString(), fontTitulo, Brushes.Black, x, y)
        y += 20
        e.Graphics.DrawString("TOTAL RETARDOS: " & totalRetardos.ToString(), fontTitulo, Brushes.Black, x, y)
        y += 20
        e.Graphics.DrawString("TOTAL FALTAS: " & totalFaltas.ToString(), fontTitulo, Brushes.Black, x, y)
    End Sub
    ''' <summary>
    ''' Turns a punch-time string into a nullable TimeSpan: blank or unparseable text gives Nothing,
    ''' so Clasificar receives no value instead of midnight. The strings are MySQL TIME values
    ''' converted with ToString, e.g. 07:52:00 parses to 7 h 52 min.
    ''' </summary>
    Private Function HoraOpcional(texto As String) As TimeSpan?
        Dim hora As TimeSpan

        If Not String.IsNullOrWhiteSpace(texto) AndAlso TimeSpan.TryParse(texto, hora) Then
            Return hora
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Shortens text to at most maximo characters, ending it with three dots when it has to cut.
    ''' Example: a 40-character name with maximo 28 keeps its first 25 characters plus the dots, 28
    ''' in all. With maximo of 3 or less the text is cut with no dots, and Nothing becomes an empty
    ''' string.
    ''' </summary>
    Private Function RecortarTexto(texto As String, maximo As Integer) As String
        If texto Is Nothing Then Return ""
        If texto.Length <= maximo Then Return texto
        If maximo <= 3 Then Return texto.Substring(0, maximo)
        Return texto.Substring(0, maximo - 3) & "..."
    End Function
    ''' <summary>
    ''' True only for the label Retardo, ignoring case and surrounding spaces; Nothing and DBNull
    ''' give False. The grid highlighting and both print layouts use it, so it has to match the
    ''' Observacion text the report builders write.
    ''' </summary>
    Private Function EsRetardo(valor As Object) As Boolean
        If valor Is Nothing OrElse IsDBNull(valor) Then Return False
        Return String.Equals(valor.ToString().Trim(), "Retardo", StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Colors late rows red and sets every other row back to the grid's default colors. It runs
    ''' after binding, because the rows it styles exist only once the DataSource is set.
    ''' </summary>
    Private Sub ResaltarRetardosPantalla()
        If Not DataGridView1.Columns.Contains("Observacion") Then Exit Sub

        For Each fila As DataGridViewRow In DataGridView1.Rows
            If fila.IsNewRow Then Continue For

            If EsRetardo(fila.Cells("Observacion").Value) Then
                fila.DefaultCellStyle.BackColor = Color.MistyRose
                fila.DefaultCellStyle.ForeColor = Color.DarkRed
                fila.DefaultCellStyle.SelectionBackColor = Color.IndianRed
                fila.DefaultCellStyle.SelectionForeColor = Color.White
            Else
                fila.DefaultCellStyle.BackColor = DataGridView1.DefaultCellStyle.BackColor
                fila.DefaultCellStyle.ForeColor = DataGridView1.DefaultCellStyle.ForeColor
                fila.DefaultCellStyle.SelectionBackColor = DataGridView1.DefaultCellStyle.SelectionBackColor
                fila.DefaultCellStyle.SelectionForeColor = DataGridView1.DefaultCellStyle.SelectionForeColor
            End If
        Next
    End Sub
    ''' <summary>
    ''' Renders one batch page: as many employees as fit, each in a full-width cell holding a
    ''' header, a day table and a totals line, querying each report as it is drawn. Progress across
    ''' calls lives in indiceEmpleadoImprimir and resumenYaImpreso, and each drawn employee adds a
    ''' row to resumenImprimir. After the last employee the page still requests one more, and on
    ''' that page only the summary is drawn.
    ''' </summary>
    Private Sub ImprimirTodoPorSucursal(e As PrintPageEventArgs)
        ' Dates are read from the pickers on every page, so all employees share the period chosen
        ' on screen.
        Dim fechaInicio As Date = DateTimePicker1.Value.Date
        Dim fechaFin As Date = DateTimePicker2.Value.Date

        ' Al terminar la última empleada se imprime la hoja de resumen de la sucursal
        If resumenYaImpreso Then
            ImprimirResumenSucursal(e)
            e.HasMorePages = False
            Exit Sub
        End If

        ' Fuentes más chicas para meter varios empleados por hoja
        Dim fontNormal As New Font("Arial", 7.2F, FontStyle.Regular)
        Dim fontTitulo As New Font("Arial", 8.2F, FontStyle.Bold)
        Dim fontEncabezadoTabla As New Font("Arial", 7.2F, FontStyle.Bold)

        ' Separación vertical entre líneas de texto
        Dim altoLinea As Integer = 11

        ' Márgenes reales de impresión
        Dim margenIzquierdo As Integer = e.MarginBounds.Left
        Dim margenSuperior As Integer = e.MarginBounds.Top
        Dim anchoPagina As Integer = e.MarginBounds.Width
        Dim altoPagina As Integer = e.MarginBounds.Height

        ' 1 columna ancha x hasta 6 filas; menos si el periodo no cabe en la celda
        Dim columnasPorPagina As Integer = 1
        ' Inclusive day count, never below 1; a seven-day range gives 7.
        Dim diasPeriodo As Integer = Math.Max(1, (fechaFin - fechaInicio).Days + 1)
        ' Each cell needs about 75 units for header and footer plus one altoLinea per day, and at
        ' most 6 cells fit on a page. Example for a 31-day range on the 1050-high area: 75 + 31 ×
        ' 11 = 416, and 1050 \ 416 = 2, so two employees per page in cells 525 high. Math.Max
        ' keeps at least one employee per page.
        Dim filasPorPagina As Integer = Math.Max(1, Math.Min(6, altoPagina \ (75 + diasPeriodo * altoLinea)))

        ' On letter paper with 25 margins, the area is 800 x 1050. So for one week a cell is 800
        ' wide and 1050 \ 6 = 175 high.
        Dim empleadosPorHoja As Integer = columnasPorPagina * filasPorPagina
        Dim anchoCelda As Integer = anchoPagina \ columnasPorPagina
        ' altoCelda divides the page height evenly by filasPorPagina even when fewer employees
        ' remain, so the last page keeps the same spacing.
        Dim altoCelda As Integer = altoPagina \ filasPorPagina

        Dim empleadosDibujadosEnPagina As Integer = 0

        ' Stops at the page's capacity or at the end of the list; indiceEmpleadoImprimir survives
        ' the call, so the next page continues with the next employee.
        Do While indiceEmpleadoImprimir < empleadosImprimir.Rows.Count AndAlso empleadosDibujadosEnPagina < empleadosPorHoja
            Dim columnaActual As Integer = empleadosDibujadosEnPagina Mod columnasPorPagina
            Dim filaCeldaActual As Integer = empleadosDibujadosEnPagina \ columnasPorPagina
            ' With one column, columnaActual is always 0, and each employee starts at the top of
            ' its row cell, 4 units in from the left and 3 down.
            Dim x As Integer = margenIzquierdo + (columnaActual * anchoCelda) + 4
            Dim y As Integer = margenSuperior + (filaCeldaActual * altoCelda) + 3
            Dim anchoContenido As Integer = anchoCelda - 10

            Dim idEmpleado As Integer = CInt(empleadosImprimir.Rows(indiceEmpleadoImprimir)("id"))
            Dim numeroEmpleado As String = empleadosImprimir.Rows(indiceEmpleadoImprimir)("numero_empleado").ToString()
            empleadoActualImprimir = empleadosImprimir.Rows(indiceEmpleadoImprimir)("nombre").ToString()
            sucursalActualImprimir = ComboBox1.Text

            ' One database round trip per employee, made while drawing; the ByRef counters are
            ' zeroed inside before counting.
            dtReporteImprimir = ObtenerReporteAsistenciaEmpleado(idEmpleado, fechaInicio, fechaFin, puntualesImprimir, retardosImprimir, faltasImprimir)

            ' Added as the employee is drawn, so the summary lists employees in the same order as
            ' the pages.
            resumenImprimir.Rows.Add(numeroEmpleado, empleadoActualImprimir, puntualesImprimir, retardosImprimir, faltasImprimir)

            ' Encabezado
            e.Graphics.DrawString("REPORTE DE ASISTENCIA", fontTitulo, Brushes.Black, x, y)
            y += 13
            e.Graphics.DrawString("Sucursal: " & RecortarTexto(sucursalActualImprimir, 90), fontNormal, Brushes.Black, x, y)
            y += altoLinea
            e.Graphics.DrawString("Empleado: " & numeroEmpleado & " - " & RecortarTexto(empleadoActualImprimir, 90), fontNormal, Brushes.Black, x, y)
            y += altoLinea
            e.Graphics.DrawString("Periodo: " & fechaInicio.ToString("dd/MM/yyyy") & " - " & fechaFin.ToString("dd/MM/yyyy"), fontNormal, Brushes.Black, x, y)
            y += 13

            ' Encabezados de la tabla
            Dim encabezadosTabla() As String = {"Día", "Ent.", "Checó", "Ret.", "Sal.", "Salió", "Obs."}
            ' The first six widths add up to 495, and Obs. gets the rest of the content width with
            ' a floor of 160. With an 800-wide area, anchoContenido is 790 and Obs. is 295.
            Dim anchosTabla() As Integer = {190, 55, 70, 55, 55, 70, Math.Max(160, anchoContenido - 495)}

            Dim xEncabezado As Integer = x

            For i As Integer = 0 To encabezadosTabla.Length - 1
                ' Drawing into a RectangleF keeps each heading inside its own column width instead
                ' of letting it run into the next one.
                e.Graphics.DrawString(encabezadosTabla(i), fontEncabezadoTabla, Brushes.Black, New RectangleF(xEncabezado, y, anchosTabla(i), altoLinea))
                xEncabezado += anchosTabla(i)
            Next

            y += altoLinea

            ' Filas de asistencia
            For fila As Integer = 0 To dtReporteImprimir.Rows.Count - 1
                Dim xColumna As Integer = x
                Dim filaConRetardo As Boolean = EsRetardo(dtReporteImprimir.Rows(fila)("Observacion"))

                If filaConRetardo Then
                    e.Graphics.FillRectangle(Brushes.MistyRose, New RectangleF(x, y, anchoContenido, altoLinea))
                End If

                For columna As Integer = 0 To encabezadosTabla.Length - 1
                    ' Columns are read by index, which relies on ObtenerReporteAsistenciaEmpleado
                    ' creating them in the same order as encabezadosTabla.
                    Dim valor As String = dtReporteImprimir.Rows(fila)(columna).ToString()

                    If columna = 0 Then
                        ' Shortens the long Spanish day text by turning its dd 'de' MMMM 'de' yyyy
                        ' part into dd/MMMM/yyyy before cutting it to 28 characters.
                        valor = valor.Replace(" de ", "/")
                        valor = RecortarTexto(valor, 28)
                    ElseIf columna = 6 Then
                        valor = RecortarTexto(valor, 28)
                    End If

                    Dim brochaTexto As Brush = If(filaConRetardo, Brushes.DarkRed, Brushes.Black)

                    e.Graphics.DrawString(valor, fontNormal, brochaTexto, New RectangleF(xColumna, y, anchosTabla(columna), altoLinea))
                    xColumna += anchosTabla(columna)
                Next

                y += altoLinea
            Next

            ' The totals line sits just below the last day row, inside the same cell.
            y += 2
            e.Graphics.DrawString("Puntuales: " & puntualesImprimir & "  Retardos: " & retardosImprimir & "  Faltas: " & faltasImprimir, fontEncabezadoTabla, Brushes.Black, x, y)

            indiceEmpleadoImprimir += 1
            empleadosDibujadosEnPagina += 1
            dtReporteImprimir = Nothing
        Loop

        ' HasMorePages is True in both branches: either employees remain, or the summary page is
        ' still to come, and the summary branch at the top then ends the document.
        If indiceEmpleadoImprimir < empleadosImprimir.Rows.Count Then
            e.HasMorePages = True
        Else
            resumenYaImpreso = True
            ' Avisa al motor que siguen más páginas (la del resumen)
            e.HasMorePages = True
        End If

        ' Fonts are disposed only on this path; the summary path returns before creating them.
        fontNormal.Dispose()
        fontTitulo.Dispose()
        fontEncabezadoTabla.Dispose()
    End Sub

    ''' <summary>
    ''' Batch counterpart of ConsultarAsistencia plus ConstruirReporte. It runs the same punch query
    ''' and the same per-day classification, but returns the table and the three counts instead of
    ''' touching the grid. Both copies must change together, or the screen and the batch printout
    ''' will disagree for the same employee and period. Exceptions are not caught here and surface
    ''' through the PrintPage call.
    ''' </summary>
    Private Function ObtenerReporteAsistenciaEmpleado(idEmpleado As Integer, fechaInicio As Date, fechaFin As Date, ByRef puntuales As Integer, ByRef conRetardo As Integer, ByRef faltas As Integer) As DataTable
        Dim dtChecadas As New DataTable()

        Using cn As MySqlConnection = variables.ObtenerConexion()
            cn.Open()

            Dim consulta As String =
                "SELECT DATE(c.fecha_hora) AS fecha, MIN(TIME(c.fecha_hora)) AS primera_checada, MAX(TIME(c.fecha_hora)) AS ultima_checada " &
                "FROM checadas c " &
                "WHERE " & FiltroChecadasDelEmpleado &
                "AND DATE(c.fecha_hora) BETWEEN @fechaInicio AND @fechaFin " &
                "GROUP BY DATE(c.fecha_hora) " &
                "ORDER BY DATE(c.fecha_hora)"

            Using cmd As New MySqlCommand(consulta, cn)
                cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
                cmd.Parameters.Add("@fechaInicio", MySqlDbType.Date).Value = fechaInicio
                cmd.Parameters.Add("@fechaFin", MySqlDbType.Date).Value = fechaFin

                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dtChecadas)
                End Using
            End Using
        End Using

        puntuales = 0
        conRetardo = 0
        faltas = 0

        Dim dtReporte As New DataTable()
        dtReporte.Columns.Add("Dia", GetType(String))
        dtReporte.Columns.Add("Entrada", GetType(String))
        dtReporte.Columns.Add("Checo", GetType(String))
        dtReporte.Columns.Add("Retardo", GetType(String))
        dtReporte.Columns.Add("Salida", GetType(String))
        dtReporte.Columns.Add("Salio", GetType(String))
        dtReporte.Columns.Add("Observacion", GetType(String))

        ' Horario real de la persona leido despues del join; valores por defecto de respaldo
        Dim horaEntradaDefault As TimeSpan = New TimeSpan(7, 30, 0)
        Dim horaSalidaDefault As TimeSpan = New TimeSpan(17, 0, 0)
        Dim diaDescanso As Integer = 0
        Dim tiempoRetardo As Integer = 10
        Dim entradaValida As Integer = 30

        ObtenerHorarioEmpleado(idEmpleado, horaEntradaDefault, horaSalidaDefault, diaDescanso, tiempoRetardo, entradaValida)

        ' Created once per call and used for every day's Spanish label.
        Dim culturaEs As New Globalization.CultureInfo("es-MX")

        ' Festivos del periodo
        Dim festivos As Dictionary(Of Date, String) = modDiasFestivos.Cargar(fechaInicio, fechaFin)

        Dim dia As Date = fechaInicio
        While dia <= fechaFin
            Dim fila As DataRow = dtReporte.NewRow()
            fila("Dia") = dia.ToString("dddd, dd 'de' MMMM 'de' yyyy", culturaEs)
            fila("Entrada") = horaEntradaDefault.ToString("hh\:mm")
            fila("Salida") = horaSalidaDefault.ToString("hh\:mm")

            ' DataTable.Select reads date literals between # signs in invariant culture, so the
            ' date is formatted MM/dd/yyyy to match the DATE column. GROUP BY returns at most one
            ' row per date, so only element 0 is used.
            Dim filaChecadas() As DataRow = dtChecadas.Select("fecha = #" & dia.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#")

            If filaChecadas.Length > 0 Then
                Dim primeraChecada As String = If(IsDBNull(filaChecadas(0)("primera_checada")), "", filaChecadas(0)("primera_checada").ToString())
                Dim ultimaChecada As String = If(IsDBNull(filaChecadas(0)("ultima_checada")), "", filaChecadas(0)("ultima_checada").ToString())
                ' The late threshold is the scheduled entry plus the grace minutes; 07:30 with 10
                ' minutes gives 07:40.
                Dim entradaMaxima As TimeSpan = horaEntradaDefault.Add(TimeSpan.FromMinutes(tiempoRetardo))
                Dim marcas As modMarcasDelDia.MarcasDelDia = modMarcasDelDia.Clasificar(HoraOpcional(primeraChecada), HoraOpcional(ultimaChecada), entradaMaxima, entradaValida)

                ' Entrada y Salió son independientes: lo que checó / lo que salió
                fila("Checo") = If(marcas.TieneEntrada, primeraChecada, "")
                fila("Salio") = If(marcas.TieneSalida, ultimaChecada, "")

                If marcas.TieneEntrada Then
                    Dim entradaEmpleado As TimeSpan = marcas.Entrada

                    If entradaEmpleado <= entradaMaxima Then
                        fila("Retardo") = "00:00"
                        fila("Observacion") = "Puntual"
                        puntuales = puntuales + 1
                    Else
                        ' Lateness is measured from the scheduled entry, not from the threshold:
                        ' an entry at 07:52 against 07:30 with 10 grace minutes passes 07:40, so
                        ' Retardo shows 00:22.
                        Dim tiempoRetardoReal As TimeSpan = entradaEmpleado.Subtract(horaEntradaDefault)
                        fila("Retardo") = tiempoRetardoReal.ToString("hh\:mm")
                        fila("Observacion") = "Retardo"
                        conRetardo = conRetardo + 1
                    End If
                Else
                    ' Checó pero no entró temprano: cuenta como falta
                    If primeraChecada <> "" Then
                        ' Reached when a first punch exists but Clasificar reports no entry; the
                        ' rest day is not considered on this path.
                        fila("Retardo") = ""
                        fila("Observacion") = "Sin entrada"
                        faltas = faltas + 1
                    Else
                        fila("Retardo") = ""
                        ' Reached only when primera_checada came back NULL; the rest day still
                        ' applies, but holidays are not checked here.
                        If CInt(dia.DayOfWeek) = diaDescanso Then
                            fila("Observacion") = "Descanso"
                        Else
                            fila("Observacion") = "Sin entrada"
                            faltas = faltas + 1
                        End If
                    End If
                End If
            Else
                fila("Checo") = ""
                fila("Salio") = ""
                fila("Retardo") = ""
                ' No punches at all: the rest day wins over a holiday, a holiday takes its label
                ' from modDiasFestivos.Etiqueta and counts as nothing, and any other day is a
                ' Falta.
                If CInt(dia.DayOfWeek) = diaDescanso Then
                    fila("Observacion") = "Descanso"
                ElseIf festivos.ContainsKey(dia.Date) Then
                    fila("Observacion") = modDiasFestivos.Etiqueta(festivos(dia.Date))
                Else
                    fila("Observacion") = "Falta"
                    faltas = faltas + 1
                End If
            End If

            dtReporte.Rows.Add(fila)
            dia = dia.AddDays(1)
        End While

        Return dtReporte
    End Function
    ''' <summary>
    ''' PaperSize units are hundredths of an inch, so 850 × 1100 is 8.5 × 11 inches and the 25
    ''' margins are a quarter inch, leaving an 800 × 1050 area. OriginAtMargins False keeps the
    ''' origin at the page corner, so the drawing code offsets itself by MarginBounds, except for
    ''' the summary, which uses fixed coordinates.
    ''' </summary>
    Private Sub ConfigurarImpresionCarta()
        Dim papelCarta As New PaperSize("Carta", 850, 1100)

        ' Orientación vertical y papel carta
        With PrintDoc.DefaultPageSettings
            .PaperSize = papelCarta
            .Landscape = False
            .Margins = New Margins(25, 25, 25, 25)
        End With

        PrintDoc.OriginAtMargins = False
    End Sub
    ''' <summary>
    ''' Runs at the start of every print run, both for the preview rendering and for printing from
    ''' inside the preview. Each run therefore restarts from the first row or the first employee
    ''' with an empty summary; without this, printing after previewing would begin where the preview
    ''' ended.
    ''' </summary>
    Private Sub PrintDoc_BeginPrint(sender As Object, e As PrintEventArgs) Handles PrintDoc.BeginPrint
        filaActual = 0
        If imprimirTodo Then
            indiceEmpleadoImprimir = 0
            dtReporteImprimir = Nothing
            resumenYaImpreso = False
            resumenImprimir = New DataTable()
            resumenImprimir.Columns.Add("Numero", GetType(String))
            resumenImprimir.Columns.Add("Empleado", GetType(String))
            resumenImprimir.Columns.Add("Puntuales", GetType(Integer))
            resumenImprimir.Columns.Add("Retardos", GetType(Integer))
            resumenImprimir.Columns.Add("Faltas", GetType(Integer))
        End If
    End Sub
    ''' <summary>
    ''' Applies the same letter size, portrait orientation and margins to every page, so
    ''' MarginBounds and the rows-per-page arithmetic stay the same on each page.
    ''' </summary>
    Private Sub PrintDoc_QueryPageSettings(sender As Object, e As QueryPageSettingsEventArgs) Handles PrintDoc.QueryPageSettings
        Dim papelCarta As New PaperSize("Carta", 850, 1100)

        e.PageSettings.PaperSize = papelCarta
        e.PageSettings.Landscape = False
        e.PageSettings.Margins = New Margins(25, 25, 25, 25)
    End Sub

    ''' <summary>
    ''' Sends batch printing to ImprimirTodoPorSucursal; otherwise it prints grid rows starting at
    ''' filaActual. The value returned by ReporteEncabezado.DibujarEncabezado is used as the y where
    ''' the body starts.
    ''' </summary>
    Private Sub PrintDoc_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintDoc.PrintPage
        If imprimirTodo Then
            ImprimirTodoPorSucursal(e)
            Exit Sub
        End If

        Dim fontNormal As New Font("Arial", 9)
        Dim xInicial As Integer = e.MarginBounds.Left
        Dim y As Integer = CInt(ReporteEncabezado.DibujarEncabezado(e.Graphics, e.MarginBounds, "REPORTE DE ASISTENCIA"))

        e.Graphics.DrawString("Sucursal: " & ComboBox1.Text, fontNormal, Brushes.Black, xInicial, y)
        y += 18
        e.Graphics.DrawString("Empleado: " & ComboBox2.Text, fontNormal, Brushes.Black, xInicial, y)
        y += 18
        e.Graphics.DrawString("Periodo: " & DateTimePicker1.Value.ToString("dd/MM/yyyy") & " al " & DateTimePicker2.Value.ToString("dd/MM/yyyy"), fontNormal, Brushes.Black, xInicial, y)
        y += 28

        Dim encabezadosTabla() As String = {
            "Día",
            "Entrada",
            "Checó",
            "Retardo",
            "Salida",
            "Salió",
            "Observación"
        }

        Dim anchosTabla() As Integer = {
            180,
            65,
            65,
            65,
            65,
            65,
            150
        }

        Dim xEncabezado As Integer = xInicial
        For i As Integer = 0 To encabezadosTabla.Length - 1
            e.Graphics.DrawString(encabezadosTabla(i), fontNormal, Brushes.Black, xEncabezado, y)
            xEncabezado += anchosTabla(i)
        Next

        y += 20

        ' Rows are 20 units apart. A page ends once y passes 100 units above the bottom margin,
        ' with HasMorePages True, so the next call resumes at filaActual under a redrawn header
        ' and headings. The totals are drawn only after the last row.
        While filaActual < DataGridView1.Rows.Count
            Dim xColumna As Integer = xInicial
            Dim filaConRetardo As Boolean = False

            If DataGridView1.Columns.Contains("Observacion") Then
                filaConRetardo = EsRetardo(DataGridView1.Rows(filaActual).Cells("Observacion").Value)
            End If

            If filaConRetardo Then
                ' The highlight spans the full margin width, 18 units high, behind the row's text.
                e.Graphics.FillRectangle(Brushes.MistyRose, New RectangleF(xInicial, y, e.MarginBounds.Width, 18))
            End If

            For columna As Integer = 0 To DataGridView1.Columns.Count - 1
                ' Cells are read by position and placed with the seven widths above, which matches
                ' the seven columns ConfigurarGrid creates.
                Dim valor As String = DataGridView1.Rows(filaActual).Cells(columna).Value.ToString()
                Dim brochaTexto As Brush = If(filaConRetardo, Brushes.DarkRed, Brushes.Black)

                e.Graphics.DrawString(valor, fontNormal, brochaTexto, xColumna, y)
                xColumna += anchosTabla(columna)
            Next

            y += 20
            filaActual += 1

            If y > e.MarginBounds.Bottom - 100 Then
                e.HasMorePages = True
                Exit Sub
            End If
        End While

        y += 20
        e.Graphics.DrawString("Días puntuales: " & TextBox1.Text, fontNormal, Brushes.Black, xInicial, y)
        y += 20
        e.Graphics.DrawString("Días con retardo: " & TextBox2.Text, fontNormal, Brushes.Black, xInicial, y)
        y += 20
        e.Graphics.DrawString("Días con falta: " & TextBox3.Text, fontNormal, Brushes.Black, xInicial, y)

        e.HasMorePages = False
    End Sub
    ''' <summary>
    ''' Walks every date from fechaInicio to fechaFin inclusive and builds one row per day. It then
    ''' binds the table to the grid and writes the three counts to the text boxes. Example: a
    ''' three-day range with no punches gives three rows, each marked Falta unless it is the rest
    ''' day or a holiday.
    ''' </summary>
    Private Sub ConstruirReporte(dtChecadas As DataTable,
                             fechaInicio As Date,
                             fechaFin As Date,
                             horaEntradaDefault As TimeSpan,
                             horaSalidaDefault As TimeSpan,
                             diaDescanso As Integer,
                             tiempoRetardo As Integer,
                             entradaValida As Integer)

        Dim dtResultado As New DataTable()
        dtResultado.Columns.Add("Dia", GetType(String))
        dtResultado.Columns.Add("Entrada", GetType(String))
        dtResultado.Columns.Add("Checo", GetType(String))
        dtResultado.Columns.Add("Retardo", GetType(String))
        dtResultado.Columns.Add("Salida", GetType(String))
        dtResultado.Columns.Add("Salio", GetType(String))
        dtResultado.Columns.Add("Observacion", GetType(String))

        Dim diasPuntuales As Integer = 0
        Dim diasConRetardo As Integer = 0
        Dim diasConFalta As Integer = 0

        ' Holidays for the whole range are loaded once, keyed by date, and looked up per day with
        ' dia.Date.
        Dim festivos As Dictionary(Of Date, String) = modDiasFestivos.Cargar(fechaInicio, fechaFin)

        Dim dia As Date = fechaInicio
        ' The comparison includes fechaFin; both dates arrive with the time stripped, so each
        ' AddDays(1) lands exactly on the next date.
        While dia <= fechaFin
            Dim nuevaFila As DataRow = dtResultado.NewRow()

            Dim culturaEs As New Globalization.CultureInfo("es-MX")
            ' The es-MX culture gives Spanish day and month names whatever the machine's culture
            ' is.
            nuevaFila("Dia") = dia.ToString("dddd, dd 'de' MMMM 'de' yyyy", culturaEs)
            nuevaFila("Entrada") = horaEntradaDefault.ToString("hh\:mm")
            nuevaFila("Salida") = horaSalidaDefault.ToString("hh\:mm")

            Dim filaChecadas() As DataRow = dtChecadas.Select("fecha = #" & dia.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#")

            If filaChecadas.Length > 0 Then
                Dim primeraChecada As String = If(IsDBNull(filaChecadas(0)("primera_checada")), "", filaChecadas(0)("primera_checada").ToString())
                Dim ultimaChecada As String = If(IsDBNull(filaChecadas(0)("ultima_checada")), "", filaChecadas(0)("ultima_checada").ToString())

                Dim entradaMaxima As TimeSpan = horaEntradaDefault.Add(TimeSpan.FromMinutes(tiempoRetardo))

                Dim marcas As modMarcasDelDia.MarcasDelDia = modMarcasDelDia.Clasificar(HoraOpcional(primeraChecada), HoraOpcional(ultimaChecada), entradaMaxima, entradaValida)

                ' Entrada y Salió son independientes: lo que checó / lo que salió
                nuevaFila("Checo") = If(marcas.TieneEntrada, primeraChecada, "")
                nuevaFila("Salio") = If(marcas.TieneSalida, ultimaChecada, "")

                If marcas.TieneEntrada Then
                    Dim entradaEmpleado As TimeSpan = marcas.Entrada

                    If entradaEmpleado <= entradaMaxima Then
                        nuevaFila("Retardo") = "00:00"
                        nuevaFila("Observacion") = "Puntual"
                        diasPuntuales += 1
                    Else
                        Dim tiempoRetardoReal As TimeSpan = entradaEmpleado.Subtract(horaEntradaDefault)
                        nuevaFila("Retardo") = tiempoRetardoReal.ToString("hh\:mm")
                        nuevaFila("Observacion") = "Retardo"
                        diasConRetardo += 1
                    End If
                Else
                    ' Checó pero no entró temprano: cuenta como falta
                    If primeraChecada <> "" Then
                        nuevaFila("Retardo") = ""
                        nuevaFila("Observacion") = "Sin entrada"
                        diasConFalta += 1
                    Else
                        nuevaFila("Retardo") = ""
                        ' Reached only when primera_checada came back NULL in a returned row, so
                        ' the rest day still applies.
                        If CInt(dia.DayOfWeek) = diaDescanso Then
                            nuevaFila("Observacion") = "Descanso"
                        Else
                            nuevaFila("Observacion") = "Sin entrada"
                            diasConFalta += 1
                        End If
                    End If
                End If
            Else
                nuevaFila("Checo") = ""
                nuevaFila("Salio") = ""
                nuevaFila("Retardo") = ""

                If CInt(dia.DayOfWeek) = diaDescanso Then
                    nuevaFila("Observacion") = "Descanso"
                ElseIf festivos.ContainsKey(dia.Date) Then
                    nuevaFila("Observacion") = modDiasFestivos.Etiqueta(festivos(dia.Date))
                Else
                    nuevaFila("Observacion") = "Falta"
                    diasConFalta += 1
                End If
            End If

            dtResultado.Rows.Add(nuevaFila)
            dia = dia.AddDays(1)
        End While

        ' Unbinding before rebinding makes the grid rebuild its rows from the new table.
        DataGridView1.DataSource = Nothing
        DataGridView1.DataSource = dtResultado
        ' Highlighting runs after binding because it styles the rows just created.
        ResaltarRetardosPantalla()

        TextBox1.Text = diasPuntuales.ToString()
        TextBox2.Text = diasConRetardo.ToString()
        TextBox3.Text = diasConFalta.ToString()

        ' Captions are rewritten to the same text PrepararControles sets.
        Label3.Text = "Días puntuales"
        Label4.Text = "Días con retardo"
        Label5.Text = "Días con falta"
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox2.SelectedIndexChanged

    End Sub
End Class
