' Shows a read-only report of employee advances from MySQL, filtered by branch, employee, status
' and date range, with a count and a money total. Load lays the form out in code, fills the three
' combos while the cargando flag holds back cascading reloads, and then runs the query once.
' Changing the branch reloads the employee list, Consultar reruns the query, and every grid
' binding recolours the rows by status. In both the branch and employee combos, an id of 0 marks
' the "all" row, and each query adds a filter only for ids above 0.
Imports MySql.Data.MySqlClient
Public Class repAdelantosEmpleados
    ''' <summary>
    ''' True only inside Load; it makes the branch SelectedIndexChanged handler skip reloading
    ''' employees and makes CargarReporte exit, since binding the combos raises change events before
    ''' every list is ready.
    ''' </summary>
    Private cargando As Boolean = False

    Private Sub repAdelantosEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Branches must load before employees, because CargarEmpleados reads
        ' cboSucursal.SelectedValue. The report runs only after cargando is cleared, or its first
        ' check would exit.
        cargando = True
        PrepararFormulario()
        CargarEstados()
        CargarSucursales()
        CargarEmpleados()
        cargando = False
        CargarReporte()
    End Sub

    Private Sub PrepararFormulario()

        Me.Text = "Reporte de adelantos"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1220, 720)
        Me.MinimumSize = New Size(1120, 650)

        Dim lblSucursal As New Label With {.Text = "Sucursal", .Location = New Point(20, 22), .AutoSize = True}
        cboSucursal.Location = New Point(85, 18)
        cboSucursal.Size = New Size(250, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblEmpleado As New Label With {.Text = "Empleado", .Location = New Point(355, 22), .AutoSize = True}
        cboEmpleado.Location = New Point(425, 18)
        cboEmpleado.Size = New Size(330, 24)
        cboEmpleado.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblEstado As New Label With {.Text = "Ver", .Location = New Point(775, 22), .AutoSize = True}
        cboEstado.Location = New Point(810, 18)
        cboEstado.Size = New Size(150, 24)
        cboEstado.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblInicio As New Label With {.Text = "Inicio", .Location = New Point(20, 58), .AutoSize = True}
        dtpInicio.Location = New Point(85, 54)
        dtpInicio.Size = New Size(115, 24)
        dtpInicio.Format = DateTimePickerFormat.Short
        ' The default range runs from one month ago to today.
        dtpInicio.Value = Date.Today.AddMonths(-1)

        Dim lblFin As New Label With {.Text = "Fin", .Location = New Point(220, 58), .AutoSize = True}
        dtpFin.Location = New Point(255, 54)
        dtpFin.Size = New Size(115, 24)
        dtpFin.Format = DateTimePickerFormat.Short
        dtpFin.Value = Date.Today

        btnConsultar.Text = "Consultar"
        btnConsultar.Location = New Point(980, 15)
        btnConsultar.Size = New Size(105, 30)

        btnImprimir.Text = "Imprimir"
        btnImprimir.Location = New Point(1095, 15)
        btnImprimir.Size = New Size(115, 30)

        lblResumen.Location = New Point(400, 58)
        lblResumen.Size = New Size(760, 24)
        lblResumen.Font = New Font(lblResumen.Font, FontStyle.Bold)

        dgvAdelantos.Location = New Point(20, 95)
        dgvAdelantos.Size = New Size(1160, 560)
        dgvAdelantos.AllowUserToAddRows = False
        dgvAdelantos.AllowUserToDeleteRows = False
        dgvAdelantos.ReadOnly = True
        dgvAdelantos.MultiSelect = False
        dgvAdelantos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvAdelantos.RowHeadersVisible = False
        ' With generation off, only the columns from PrepararGrid appear. Each binds to the query
        ' alias that matches its DataPropertyName.
        dgvAdelantos.AutoGenerateColumns = False
        dgvAdelantos.EnableHeadersVisualStyles = False

        PrepararGrid()

        Me.Controls.AddRange(New Control() {
            lblSucursal, cboSucursal, lblEmpleado, cboEmpleado,
            lblEstado, cboEstado, lblInicio, dtpInicio, lblFin, dtpFin,
            btnConsultar, btnImprimir, lblResumen, dgvAdelantos
        })

    End Sub

    Private Sub PrepararGrid()

        ' Clearing first keeps a repeated call from adding a second set of columns.
        dgvAdelantos.Columns.Clear()

        AgregarColumna("numero_empleado", "Numero", 75)
        AgregarColumna("id", "ID", 55)
        AgregarColumna("fecha", "Fecha", 95, "dd/MM/yyyy")
        AgregarColumna("sucursal", "Sucursal", 150)
        AgregarColumna("empleado", "Empleado", 280)
        AgregarColumna("cantidad", "Cantidad", 100, "C2")
        AgregarColumna("estado", "Estado", 95)
        AgregarColumna("aplicado_texto", "Descontado", 90)
        AgregarColumna("nomina", "Nomina", 165)
        AgregarColumna("observaciones", "Observaciones", 230)

    End Sub

    ''' <summary>
    ''' Name and DataPropertyName are both set to the SQL alias, so Resaltar can read cells by that
    ''' alias. An empty formato leaves the cell unformatted, and "C2" also right-aligns the
    ''' currency.
    ''' </summary>
    Private Sub AgregarColumna(nombre As String, titulo As String, ancho As Integer, Optional formato As String = "")
        Dim c As New DataGridViewTextBoxColumn
        c.Name = nombre
        c.DataPropertyName = nombre
        c.HeaderText = titulo
        c.Width = ancho
        If formato <> "" Then
            c.DefaultCellStyle.Format = formato
            If formato = "C2" Then c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        dgvAdelantos.Columns.Add(c)
    End Sub

    Private Sub CargarEstados()
        cboEstado.Items.Clear()
        ' CargarReporte compares these exact texts through cboEstado.Text, so a renamed item must
        ' be renamed there as well.
        cboEstado.Items.AddRange(New Object() {"TODOS", "PENDIENTES", "APLICADOS", "CANCELADOS"})
        cboEstado.SelectedIndex = 0
    End Sub

    Private Sub CargarSucursales()
        Try
            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()
                ' A fixed row with id 0, "Todas", is united with the active branches, where a null
                ' activo counts as active. ORDER BY id puts the 0 row ahead of any positive id,
                ' and the session filter is appended to the second SELECT's WHERE clause.
                Dim sql As String = "SELECT 0 AS id, 'Todas' AS nombre UNION ALL SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 " & Sesion.FiltroSucursalSql("id") & " ORDER BY id"
                Using da As New MySqlDataAdapter(sql, con)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    cboSucursal.DataSource = dt
                    cboSucursal.DisplayMember = "nombre"
                    cboSucursal.ValueMember = "id"
                    ' Selecting 0 picks "Todas". The SelectedIndexChanged this raises is ignored
                    ' while cargando is true.
                    cboSucursal.SelectedValue = 0
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar sucursales: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarEmpleados()
        ' While a DataSource is being bound before ValueMember is set, SelectedValue can be the
        ' DataRowView itself, which CInt could not convert, so the method leaves early.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Exit Sub

        Try
            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()
                Dim sql As String =
                    "SELECT 0 AS id, 'Todos' AS empleado, '' AS orden_nombre " &
                    "UNION ALL " &
                    "SELECT e.id, CONCAT(IFNULL(e.numero_empleado,''), ' - ', TRIM(CONCAT(IFNULL(e.nombre,''), ' ', IFNULL(e.apellido,'')))) AS empleado, TRIM(CONCAT(IFNULL(e.nombre,''), ' ', IFNULL(e.apellido,''))) AS orden_nombre " &
                    "FROM empleadosreal e WHERE IFNULL(e.activo,1)=1 " & Sesion.FiltroSucursalSql("e.id_sucursal")

                ' A branch of 0 means every branch the session filter allows, so no id_sucursal
                ' condition is added.
                If CInt(cboSucursal.SelectedValue) > 0 Then
                    sql &= " AND e.id_sucursal=@idSucursal "
                End If
                sql &= " ORDER BY orden_nombre"

                Using cmd As New MySqlCommand(sql, con)
                    ' The parameter is added under the same test as the SQL clause, so the
                    ' placeholder and its value always appear together.
                    If CInt(cboSucursal.SelectedValue) > 0 Then cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = CInt(cboSucursal.SelectedValue)
                    Dim dt As New DataTable
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    cboEmpleado.DataSource = dt
                    cboEmpleado.DisplayMember = "empleado"
                    cboEmpleado.ValueMember = "id"
                    cboEmpleado.SelectedValue = 0
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar empleados: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarReporte()
        If cargando Then Exit Sub
        ' Either combo can still be unbound if its load failed and showed a warning.
        If cboSucursal.SelectedValue Is Nothing OrElse cboEmpleado.SelectedValue Is Nothing Then Exit Sub

        Try
            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()

                ' An advance counts as applied when aplicado is 1 or its estado is 'DESCONTADO' in
                ' any case. The same test drives Descontado, Nomina and the APLICADOS filter. The
                ' INNER JOIN drops advances with no matching employee, while the LEFT JOIN keeps
                ' those with no branch and shows an empty name.
                Dim sql As String =
                    "SELECT a.id, a.fecha, IFNULL(s.nombre,'') AS sucursal, " &
                    "TRIM(CONCAT(IFNULL(e.nombre,''), ' ', IFNULL(e.apellido,''))) AS empleado, " &
                    "IFNULL(e.numero_empleado,'') AS numero_empleado, a.cantidad, a.estado, " &
                    "IF(IFNULL(a.aplicado,0)=1 OR UPPER(IFNULL(a.estado,''))='DESCONTADO', 'Si', 'No') AS aplicado_texto, " &
                    "CASE WHEN IFNULL(a.aplicado,0)=1 OR UPPER(IFNULL(a.estado,''))='DESCONTADO' " &
                    "THEN CONCAT(DATE_FORMAT(a.fecha_nomina_inicio, '%d/%m/%Y'), ' - ', DATE_FORMAT(a.fecha_nomina_fin, '%d/%m/%Y')) " &
                    "ELSE '' END AS nomina, IFNULL(a.observaciones,'') AS observaciones " &
                    "FROM adelantos_empleados a " &
                    "INNER JOIN empleadosreal e ON e.id = a.id_empleado_real " &
                    "LEFT JOIN sucursales s ON s.id = a.id_sucursal " &
                    "WHERE a.fecha BETWEEN @inicio AND @fin " & Sesion.FiltroSucursalSql("a.id_sucursal")

                If CInt(cboSucursal.SelectedValue) > 0 Then
                    sql &= " AND a.id_sucursal=@idSucursal "
                End If

                If CInt(cboEmpleado.SelectedValue) > 0 Then
                    sql &= " AND e.id=@idEmpleado "
                End If

                If cboEstado.Text = "PENDIENTES" Then
                    sql &= " AND a.estado='ACTIVO' AND IFNULL(a.aplicado,0)=0 AND UPPER(IFNULL(a.estado,''))<>'DESCONTADO' "
                ElseIf cboEstado.Text = "APLICADOS" Then
                    sql &= " AND (IFNULL(a.aplicado,0)=1 OR UPPER(IFNULL(a.estado,''))='DESCONTADO') "
                ElseIf cboEstado.Text = "CANCELADOS" Then
                    sql &= " AND a.estado='CANCELADO' "
                End If

                sql &= " ORDER BY a.fecha DESC, s.nombre, empleado"

                Using cmd As New MySqlCommand(sql, con)
                    ' Taking .Date drops the time, and BETWEEN includes both ends, so advances on
                    ' the start and end days both count. A start later than the end returns no
                    ' rows.
                    cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date

                    If CInt(cboSucursal.SelectedValue) > 0 Then
                        cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = CInt(cboSucursal.SelectedValue)
                    End If

                    If CInt(cboEmpleado.SelectedValue) > 0 Then
                        cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = CInt(cboEmpleado.SelectedValue)
                    End If

                    Dim dt As New DataTable
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    dgvAdelantos.DataSource = dt

                    ' The total adds every loaded row, cancelled advances included, and is
                    ' formatted as currency in the current culture.
                    lblResumen.Text = "Adelantos: " & CStr(dt.Rows.Count) & "    Total: " & Sumar(dt, "cantidad").ToString("C2")
                End Using
            End Using

            ' The colouring also runs from DataBindingComplete, so calling it here repaints rows
            ' that were already bound.
            Resaltar()
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el reporte de adelantos: " & ex.Message, "Adelantos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Colours come in priority order: a cancelled row is grey even if it was applied, an applied
    ''' row is green, and anything else is yellow. Unlike the SQL, the check for "CANCELADO" here is
    ''' case-sensitive.
    ''' </summary>
    Private Sub Resaltar()
        For Each row As DataGridViewRow In dgvAdelantos.Rows
            If row.IsNewRow Then Continue For

            Dim estado As String = (If(row.Cells("estado").Value, "")).ToString()
            Dim aplicado As String = (If(row.Cells("aplicado_texto").Value, "")).ToString()

            If estado = "CANCELADO" Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240)
                row.DefaultCellStyle.ForeColor = Color.DimGray
            ElseIf aplicado = "Si" Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
            Else
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 210)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A null value or text that cannot be parsed adds 0, so one bad row cannot stop the summary.
    ''' </summary>
    Private Function Sumar(dt As DataTable, columna As String) As Decimal
        Dim total As Decimal = 0D
        For Each r As DataRow In dt.Rows
            total += ValorDecimal(r(columna))
        Next
        Return total
    End Function

    Private Function ValorDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim d As Decimal
        ' A DECIMAL from the reader is turned into text with the current culture, so this first
        ' parse is the usual path. The invariant culture is a fallback for text written with '.'
        ' as the decimal point, and anything neither culture accepts counts as 0.
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, d) Then Return d
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return 0D
    End Function

    Private Sub btnConsultar_Click(sender As Object, e As EventArgs) Handles btnConsultar.Click
        CargarReporte()
    End Sub

    Private Sub dgvAdelantos_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgvAdelantos.DataBindingComplete
        ' The rows are rebuilt when the grid is shown or sorted, so the colours are applied again.
        Resaltar()
    End Sub

    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        If Not cargando Then CargarEmpleados()
    End Sub

    Private Sub btnImprimir_Click(sender As Object, e As EventArgs) Handles btnImprimir.Click
        ' The subtitle joins the branch shown in the combo with both dates formatted as
        ' dd/MM/yyyy, whatever the culture. Printing uses the grid as it stands, even if the
        ' filters changed after the last query.
        ReporteEncabezado.ImprimirDataGridView(dgvAdelantos, "Adelantos de empleados", True, cboSucursal.Text & "  |  " & dtpInicio.Value.ToString("dd/MM/yyyy") & " al " & dtpFin.Value.ToString("dd/MM/yyyy"))
    End Sub

End Class
