Imports MySql.Data.MySqlClient

''' <summary>
''' Form that lists clock punches filtered by clock and date range, re-querying whenever the clock,
''' either date or the Consultar button changes.
''' </summary>
Public Class repChecadasPorChecador
    ''' <summary>
    ''' Set only during Load so that events fired while the controls are being set up do not run the
    ''' query. Setting the date values and binding the clock list both raise change events that call
    ''' CargarReporte.
    ''' </summary>
    Private cargando As Boolean = False

    Private Sub repChecadasPorChecador_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cargando = True
        PrepararFormulario()
        CargarChecadores()
        cargando = False
        CargarReporte()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Checadas por checador"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1150, 650)
        Me.MinimumSize = New Size(700, 450)

        Dim lblChecador As New Label() With { _
            .Text = "Checador", _
            .Location = New Point(20, 22), _
            .AutoSize = True _
        }
        cboChecador.Location = New Point(90, 18)
        cboChecador.Size = New Size(280, 24)
        ' DropDownList blocks typed text, so SelectedValue can only be an id from the loaded
        ' table.
        cboChecador.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblInicio As New Label() With { _
            .Text = "Desde", _
            .Location = New Point(390, 22), _
            .AutoSize = True _
        }
        dtpInicio.Location = New Point(435, 18)
        dtpInicio.Size = New Size(115, 24)
        dtpInicio.Format = DateTimePickerFormat.[Short]
        ' The default range covers seven days including today: six days ago through today.
        dtpInicio.Value = DateTime.Today.AddDays(-6)

        Dim lblFin As New Label() With { _
            .Text = "Hasta", _
            .Location = New Point(565, 22), _
            .AutoSize = True _
        }
        dtpFin.Location = New Point(610, 18)
        dtpFin.Size = New Size(115, 24)
        dtpFin.Format = DateTimePickerFormat.[Short]
        dtpFin.Value = DateTime.Today

        btnConsultar.Text = "Consultar"
        btnConsultar.Location = New Point(745, 15)
        btnConsultar.Size = New Size(100, 30)

        lblResumen.Location = New Point(860, 20)
        lblResumen.Size = New Size(270, 22)
        lblResumen.Font = New Font(lblResumen.Font, FontStyle.Bold)

        dgvChecadas.Location = New Point(20, 60)
        dgvChecadas.Size = New Size(1110, 570)
        dgvChecadas.AllowUserToAddRows = False
        dgvChecadas.AllowUserToDeleteRows = False
        dgvChecadas.ReadOnly = True
        dgvChecadas.MultiSelect = False
        dgvChecadas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvChecadas.RowHeadersVisible = False
        ' Only the eight columns from PrepararGrid are shown. Each one is filled from the query
        ' column whose alias equals its DataPropertyName.
        dgvChecadas.AutoGenerateColumns = False
        ' Only the grid is anchored on all sides, so it alone grows or shrinks with the form; the
        ' filter controls keep fixed positions.
        dgvChecadas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid()

        Me.Controls.AddRange(New Control() {lblChecador, cboChecador, lblInicio, dtpInicio, lblFin, dtpFin, btnConsultar, lblResumen, dgvChecadas})
    End Sub

    Private Sub PrepararGrid()
        ' Clearing first means a repeated call rebuilds the eight columns instead of adding
        ' duplicates.
        dgvChecadas.Columns.Clear()

        ' These names must match the aliases in CargarReporte's SELECT. A name with no matching
        ' alias leaves its column blank rather than raising an error.
        AgregarColumna("fecha_hora", "Fecha/Hora", 160)
        AgregarColumna("checador", "Checador", 180)
        AgregarColumna("numero_checada", "PIN", 80)
        AgregarColumna("empleado", "Empleado", 260)
        AgregarColumna("homologado", "Homologado", 90)
        AgregarColumna("tipo_marca", "Tipo marca", 90)
        AgregarColumna("origen_registro", "Origen", 80)
        AgregarColumna("fecha_descarga", "Descargado", 155)

        ' This format takes effect only when the cell value is a DateTime.
        dgvChecadas.Columns("fecha_hora").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm:ss"
        dgvChecadas.Columns("fecha_descarga").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm:ss"
        dgvChecadas.Columns("empleado").MinimumWidth = 200
    End Sub

    ''' <summary>
    ''' Name and DataPropertyName are the same string, so the Columns(nombre) lookups in
    ''' PrepararGrid reach the column bound to that query field.
    ''' </summary>
    Private Sub AgregarColumna(nombre As String, titulo As String, ancho As Integer)
        Dim col As New DataGridViewTextBoxColumn()
        col.Name = nombre
        col.HeaderText = titulo
        col.DataPropertyName = nombre
        col.Width = ancho
        dgvChecadas.Columns.Add(col)
    End Sub

    ''' <summary>
    ''' Fills the clock combo with a synthetic row of id 0 plus the active clocks allowed by the
    ''' session's branch filter.
    ''' </summary>
    Private Sub CargarChecadores()
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()

                Dim sql As String = "SELECT 0 AS id, 'Todos' AS nombre " & _
                                    "UNION ALL " & _
                                    "SELECT id, nombre FROM relojes WHERE IFNULL(activo,1)=1 " & _
                                    Sesion.FiltroSucursalSql("id_sucursal") & _
                                    "ORDER BY id"

                Using da As New MySqlDataAdapter(sql, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)

                    cboChecador.DataSource = dt
                    cboChecador.DisplayMember = "nombre"
                    cboChecador.ValueMember = "id"
                    cboChecador.SelectedValue = 0
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los checadores: " & ex.Message, "Checadas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarReporte()
        ' During Load this returns at once; the explicit call after cargando is cleared runs the
        ' first query.
        If cargando Then Exit Sub
        ' Binding the DataSource before ValueMember is set can make SelectedValue a DataRowView,
        ' and it stays Nothing if the clock list failed to load; the query waits for a real id.
        If cboChecador.SelectedValue Is Nothing OrElse TypeOf cboChecador.SelectedValue Is DataRowView Then Exit Sub

        ' Only the dates are compared, so a later time of day on the same date is allowed.
        If dtpInicio.Value.Date > dtpFin.Value.Date Then
            ' Each change that leaves Desde after Hasta shows this warning, and the grid keeps its
            ' previous rows.
            MessageBox.Show("La fecha inicial no puede ser mayor a la fecha final.", "Checadas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                ' Punches from the same PIN on different clocks stay separate, because the
                ' empleadosch join needs both the trimmed PIN text and the same clock. A missing
                ' origen_registro is shown as "Reloj".
                cn.Open()

                ' The employee is the matched employee's full name; if that is blank, the name
                ' stored with the clock's PIN; otherwise an empty string. "Sí" only when
                ' id_empleado finds an employee.
                Dim sqlChecadas As String = "SELECT c.fecha_hora, " & _
                                            "IFNULL(r.nombre,'(sin checador)') AS checador, " & _
                                            "c.numero_checada, " & _
                                            "IFNULL(NULLIF(TRIM(CONCAT(IFNULL(er.nombre,''), ' ', IFNULL(er.apellido,''))), ''), " & _
                                            "IFNULL(ech.nombre, '')) AS empleado, " & _
                                            "IF(er.id IS NOT NULL, 'Sí', 'No') AS homologado, " & _
                                            "IFNULL(c.tipo_marca,0) AS tipo_marca, " & _
                                            "CASE IFNULL(c.origen_registro,'RELOJ') " & _
                                            "WHEN 'MOVIL' THEN 'Móvil' " & _
                                            "WHEN 'ADMS' THEN 'ADMS' " & _
                                            "ELSE 'Reloj' END AS origen_registro, " & _
                                            "c.fecha_descarga " & _
                                            "FROM checadas c " & _
                                            "LEFT JOIN relojes r ON r.id = c.id_reloj " & _
                                            "LEFT JOIN empleadosreal er ON er.id = c.id_empleado " & _
                                            "LEFT JOIN empleadosch ech ON TRIM(ech.numero_checada) = TRIM(CAST(c.numero_checada AS CHAR)) " & _
                                            "AND ech.id_reloj_origen = c.id_reloj " & _
                                            "WHERE DATE(c.fecha_hora) BETWEEN @inicio AND @fin " & _
                                            Sesion.FiltroSucursalSql("c.id_sucursal_reloj")

                If CInt(cboChecador.SelectedValue) > 0 Then
                    sqlChecadas &= " AND c.id_reloj = @idReloj "
                End If

                ' Newest punches come first.
                sqlChecadas &= " ORDER BY c.fecha_hora DESC"

                Using cm As New MySqlCommand(sqlChecadas, cn)
                    ' DATE(c.fecha_hora) is compared inclusively at both ends. For example, Desde
                    ' 01/03 and Hasta 07/03 includes punches up to 23:59:59 on 07/03.
                    cm.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                    cm.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                    ' The same test as above, so @idReloj is added only when the SQL contains its
                    ' placeholder.
                    If CInt(cboChecador.SelectedValue) > 0 Then
                        cm.Parameters.Add("@idReloj", MySqlDbType.Int32).Value = CInt(cboChecador.SelectedValue)
                    End If

                    Dim dt As New DataTable()
                    Using da As New MySqlDataAdapter(cm)
                        da.Fill(dt)
                    End Using
                    ' Each call replaces the grid's table. The columns already exist, so binding
                    ' only fills their rows.
                    dgvChecadas.DataSource = dt

                    ' Counts every row the query returned, one row for each joined result.
                    lblResumen.Text = "Registros: " & dt.Rows.Count.ToString()
                End Using
            End Using
        Catch ex As Exception
            ' On failure the grid and the count keep the last successful result.
            MessageBox.Show("Error al cargar checadas: " & ex.Message, "Checadas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Every change of selection re-runs the report immediately, with no need to press Consultar.
    ''' </summary>
    Private Sub cboChecador_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboChecador.SelectedIndexChanged
        CargarReporte()
    End Sub

    Private Sub dtpInicio_ValueChanged(sender As Object, e As EventArgs) Handles dtpInicio.ValueChanged
        CargarReporte()
    End Sub

    Private Sub dtpFin_ValueChanged(sender As Object, e As EventArgs) Handles dtpFin.ValueChanged
        CargarReporte()
    End Sub

    ''' <summary>
    ''' Re-runs the query with the current filters, for example to show punches downloaded since the
    ''' last load.
    ''' </summary>
    Private Sub btnConsultar_Click(sender As Object, e As EventArgs) Handles btnConsultar.Click
        CargarReporte()
    End Sub
End Class
