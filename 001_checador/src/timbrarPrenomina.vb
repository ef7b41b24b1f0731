' Lets the user pick a closed prenómina, lists each of its employees with net pay and latest
' fiscal stamping state, and then either checks or stamps the employees ticked in the grid.
' Changing the combo selection calls CargarEmpleados, which rebuilds the grid's DataTable from
' prenomina_detalle plus one nomina_fiscal_timbres lookup per employee. Both action buttons read
' the ticked rows from that same DataTable, so they do nothing until the grid is bound. Revisar
' only runs the fiscal calculation per employee and reports problems. Timbrar calls
' TimbrarYGuardar per employee, updates each row as it goes, then reloads the grid from the
' database.
Imports MySql.Data.MySqlClient

''' <summary>
''' Pantalla de timbrado fiscal de una prenómina ya cerrada.
'''
''' Flujo:
'''  1. Elegir una prenómina cerrada.
'''  2. Ver empleado por empleado el neto y el último estado fiscal.
'''  3. Marcar los que se van a timbrar (Marcar todos, o caso por caso).
'''  4. "Timbrar seleccionados" llama al PAC para los marcados.
''' </summary>
Partial Public Class timbrarPrenomina

    ''' <summary>
    ''' Builds the layout in code with fixed coordinates, then fills the combo. The employee grid is
    ''' loaded here only when at least one closed prenómina exists, so an empty list leaves the grid
    ''' unbound and every button handler exits early.
    ''' </summary>
    Private Sub timbrarPrenomina_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Timbrar prenómina"
        Me.ClientSize = New Size(1100, 620)
        Me.MinimumSize = New Size(900, 500)
        Me.StartPosition = FormStartPosition.CenterScreen

        Me.Controls.Add(New Label() With {.Text = "Prenómina cerrada:", .Left = 20, .Top = 20, .AutoSize = True})
        cboPrenomina.SetBounds(160, 17, 500, 24)
        Me.Controls.Add(cboPrenomina)

        dgvEmpleados.SetBounds(20, 56, 1060, 480)
        dgvEmpleados.AllowUserToAddRows = False
        dgvEmpleados.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvEmpleados.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.Controls.Add(dgvEmpleados)

        btnMarcarTodos.SetBounds(20, 546, 140, 34)
        btnRevisar.SetBounds(170, 546, 180, 34)
        btnTimbrarSeleccionados.SetBounds(360, 546, 200, 34)
        lblResumen.SetBounds(580, 556, 500, 24)
        Me.Controls.AddRange(New Control() {btnMarcarTodos, btnRevisar, btnTimbrarSeleccionados, lblResumen})

        CargarPrenominas()
        If cboPrenomina.Items.Count > 0 Then CargarEmpleados()
    End Sub

    ''' <summary>
    ''' Loads up to 100 closed prenóminas, newest end date first. The label shows the branch name,
    ''' or 'Todas' when the prenómina has no branch because the LEFT JOIN yields NULL. The start and
    ''' end dates follow in day/month/year form.
    ''' </summary>
    Private Sub CargarPrenominas()
        Dim dt As New DataTable()
        Using cn As MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand(
                "SELECT p.id, CONCAT(IFNULL(s.nombre,'Todas'), ' — ', DATE_FORMAT(p.fecha_inicio,'%d/%m/%Y'), ' al ', DATE_FORMAT(p.fecha_fin,'%d/%m/%Y')) AS etiqueta " &
                "FROM prenominas p LEFT JOIN sucursales s ON s.id = p.id_sucursal " &
                "WHERE p.estado='CERRADA' ORDER BY p.fecha_fin DESC LIMIT 100", cn)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        ' DisplayMember and ValueMember are set before DataSource so that SelectedValue is already
        ' the prenómina id when binding selects the first row.
        cboPrenomina.DisplayMember = "etiqueta"
        cboPrenomina.ValueMember = "id"
        cboPrenomina.DataSource = dt
    End Sub

    Private Sub cboPrenomina_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPrenomina.SelectedIndexChanged
        CargarEmpleados()
    End Sub

    ''' <summary>
    ''' Carga los empleados de la prenómina seleccionada y, para cada uno, el
    ''' último estado fiscal registrado, para saber cuáles ya se timbraron.
    ''' </summary>
    Private Sub CargarEmpleados()
        If cboPrenomina.SelectedValue Is Nothing Then Exit Sub

        Dim dt As New DataTable()
        dt.Columns.Add("Timbrar", GetType(Boolean))
        dt.Columns.Add("id_empleado_real", GetType(Integer))
        dt.Columns.Add("Empleado", GetType(String))
        dt.Columns.Add("Numero", GetType(String))
        dt.Columns.Add("Neto", GetType(Decimal))
        dt.Columns.Add("Estado fiscal", GetType(String))
        dt.Columns.Add("UUID", GetType(String))

        Using cn As MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            Dim idPre As Integer = CInt(cboPrenomina.SelectedValue)

            ' Employees are buffered into a list and the reader is closed before the per-employee
            ' status queries, because a MySQL connection allows only one open data reader at a
            ' time.
            Dim empleados As New List(Of (idE As Integer, nombre As String, numero As String, neto As Decimal))
            Using cmd As New MySqlCommand(
                "SELECT id_empleado_real, empleado, numero, neto FROM prenomina_detalle " &
                "WHERE id_prenomina=@id ORDER BY empleado", cn)
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPre
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        empleados.Add((rd.GetInt32("id_empleado_real"), rd.GetString("empleado"),
                            rd.GetString("numero"), rd.GetDecimal("neto")))
                    End While
                End Using
            End Using

            For Each emp In empleados
                ' These defaults are shown when the employee has no stamping record yet.
                Dim estado As String = "Sin timbrar"
                Dim uuid As String = ""
                ObtenerUltimoEstado(cn, idPre, emp.idE, estado, uuid)
                ' Every row starts unticked, so the Timbrar column never holds DBNull and the
                ' CBool filters in the button handlers can rely on it.
                dt.Rows.Add(False, emp.idE, emp.nombre, emp.numero, emp.neto, estado, uuid)
            Next
        End Using

        ' Replacing the DataSource discards any ticks and any error text written into rows. The id
        ' column stays in the table but is hidden, because the buttons read it.
        dgvEmpleados.DataSource = dt
        If dgvEmpleados.Columns.Contains("id_empleado_real") Then dgvEmpleados.Columns("id_empleado_real").Visible = False
        lblResumen.Text = ""
    End Sub

    ''' <summary>
    ''' Treats the row with the highest id for this prenómina and employee as the latest state. When
    ''' no row exists, the ByRef arguments keep the values the caller passed in. A NULL uuid becomes
    ''' an empty string.
    ''' </summary>
    Private Sub ObtenerUltimoEstado(cn As MySqlConnection, idPrenomina As Integer, idEmpleadoReal As Integer, ByRef estado As String, ByRef uuid As String)
        Using cmd As New MySqlCommand(
            "SELECT estado, uuid FROM nomina_fiscal_timbres " &
            "WHERE id_prenomina=@idP AND id_empleado_real=@idE ORDER BY id DESC LIMIT 1", cn)
            cmd.Parameters.Add("@idP", MySqlDbType.Int32).Value = idPrenomina
            cmd.Parameters.Add("@idE", MySqlDbType.Int32).Value = idEmpleadoReal
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                If rd.Read() Then
                    estado = rd.GetString("estado")
                    uuid = If(rd.Item("uuid") Is DBNull.Value, "", rd.GetString("uuid"))
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Ticks every row regardless of its fiscal state, including employees already stamped.
    ''' </summary>
    Private Sub btnMarcarTodos_Click(sender As Object, e As EventArgs) Handles btnMarcarTodos.Click
        Dim dt As DataTable = TryCast(dgvEmpleados.DataSource, DataTable)
        If dt Is Nothing Then Exit Sub
        For Each r As DataRow In dt.Rows
            r("Timbrar") = True
        Next
        dgvEmpleados.Refresh()
    End Sub

    ''' <summary>
    ''' Revisa el cálculo fiscal de todos los marcados sin timbrar todavía, para
    ''' que el usuario vea primero quién queda listo y quién tiene algún
    ''' problema. No llama al PAC: solo calcula y reporta.
    ''' </summary>
    Private Sub btnRevisar_Click(sender As Object, e As EventArgs) Handles btnRevisar.Click
        Dim dt As DataTable = TryCast(dgvEmpleados.DataSource, DataTable)
        If dt Is Nothing Then Exit Sub
        ' EndEdit commits a checkbox the user is still editing. Without it, the last click would
        ' not yet be in the DataTable when the ticked rows are filtered.
        dgvEmpleados.EndEdit()

        Dim marcados As List(Of DataRow) = dt.Rows.Cast(Of DataRow)().Where(Function(f) CBool(f("Timbrar"))).ToList()
        If marcados.Count = 0 Then
            MessageBox.Show("Marca al menos un empleado para revisar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim idPrenomina As Integer = CInt(cboPrenomina.SelectedValue)
        Dim listos As Integer = 0
        Dim problemas As New List(Of String)

        btnRevisar.Enabled = False
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                For Each fila As DataRow In marcados
                    Dim idEmpleadoReal As Integer = CInt(fila("id_empleado_real"))
                    Dim nombre As String = Convert.ToString(fila("empleado"))
                    ' Each employee's calculation runs on the shared connection. A failed result
                    ' adds one line per error, so one employee can appear several times in the
                    ' report.
                    Dim r As modCalculoFiscalNomina.ResultadoCalculoFiscal = modCalculoFiscalNomina.CalcularParaTimbrar(cn, idPrenomina, idEmpleadoReal)
                    If r.Exitoso Then
                        listos += 1
                    Else
                        For Each textoError As String In r.Errores
                            problemas.Add(nombre & ": " & textoError)
                        Next
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Any exception ends the whole review without a summary, and Finally still re-enables
            ' the button.
            MessageBox.Show("Error al revisar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Finally
            btnRevisar.Enabled = True
        End Try

        If problemas.Count = 0 Then
            lblResumen.Text = "Revisión: " & listos & " listo(s) para timbrar."
            MessageBox.Show(listos & " empleado(s) listos para timbrar, sin problemas de configuración." & Environment.NewLine & Environment.NewLine &
                            "El PAC sigue siendo el que valida al final: esta revisión solo confirma que el cálculo fiscal se puede armar completo.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' For example, with 10 ticked and 7 successful the label reads '7 listo(s), 3 con
            ' problemas'. The report title counts error lines instead, and that count can be
            ' higher than 3.
            lblResumen.Text = "Revisión: " & listos & " listo(s), " & (marcados.Count - listos) & " con problemas."
            Dim detalle As String = String.Join(Environment.NewLine & Environment.NewLine, problemas)
            ' The Using block disposes the report form once its modal dialog is closed.
            Using reporte As New Form()
                reporte.Text = "Revisión previa — " & problemas.Count & " problema(s)"
                reporte.ClientSize = New Size(900, 500)
                reporte.StartPosition = FormStartPosition.CenterParent
                Dim txt As New TextBox() With {
                    .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                    .Dock = DockStyle.Fill, .Text = detalle, .Font = New Font("Segoe UI", 9)}
                reporte.Controls.Add(txt)
                reporte.ShowDialog(Me)
            End Using
        End If
    End Sub

    Private Sub btnTimbrarSeleccionados_Click(sender As Object, e As EventArgs) Handles btnTimbrarSeleccionados.Click
        Dim dt As DataTable = TryCast(dgvEmpleados.DataSource, DataTable)
        If dt Is Nothing Then Exit Sub
        dgvEmpleados.EndEdit()

        Dim marcados As List(Of DataRow) = dt.Rows.Cast(Of DataRow)().Where(Function(f) CBool(f("Timbrar"))).ToList()
        If marcados.Count = 0 Then
            MessageBox.Show("Marca al menos un empleado para timbrar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim idPrenomina As Integer = CInt(cboPrenomina.SelectedValue)
        Dim usuario As String = Sesion.NombreUsuarioActual
        Dim listos As Integer = 0
        Dim errores As Integer = 0

        ' Disabling the button stops a second click from starting another run while DoEvents is
        ' processing messages inside the loop.
        btnTimbrarSeleccionados.Enabled = False
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                For Each fila As DataRow In marcados
                    Dim idEmpleadoReal As Integer = CInt(fila("id_empleado_real"))
                    ' Stamps and stores one employee at a time. A failed result is written into
                    ' that row and the loop continues with the next employee. An exception ends
                    ' the loop, and Finally still re-enables the button.
                    Dim resultado As modFacturamaHttp.ResultadoTimbrado = modFacturamaTimbres.TimbrarYGuardar(cn, idPrenomina, idEmpleadoReal, usuario)
                    If resultado.Exitoso Then
                        fila("Estado fiscal") = "TIMBRADO"
                        listos += 1
                    Else
                        fila("Estado fiscal") = "ERROR: " & resultado.MensajeError
                        errores += 1
                    End If
                    dgvEmpleados.Refresh()
                    ' DoEvents lets the grid repaint each new state after every PAC call, instead
                    ' of staying frozen until the whole batch finishes.
                    Application.DoEvents()
                Next
            End Using
        Finally
            btnTimbrarSeleccionados.Enabled = True
        End Try

        ' The reload replaces the temporary TIMBRADO and ERROR texts with the states stored in the
        ' database. It also clears lblResumen, which is why the counts are written after it.
        CargarEmpleados()
        lblResumen.Text = String.Format("Timbrados: {0}   Con error: {1}", listos, errores)
    End Sub

End Class
