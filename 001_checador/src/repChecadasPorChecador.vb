' A form lists clock punches from the checadas table for a date range, either for one clock device
' or for all of them. On load it builds its controls and grid in code, fills the device combo from
' relojes, and then runs the report once. After that, every change to the combo or either date,
' and every click of Consultar, reruns CargarReporte, which queries the database and rebinds the
' grid. The cargando flag holds back reports while the form is still being set up.
Imports MySql.Data.MySqlClient

Partial Public Class repChecadasPorChecador
    ''' <summary>
    ''' CargarReporte exits while this is True, so events raised during setup cannot query against
    ''' controls that are only half ready.
    ''' </summary>
    Private cargando As Boolean = False

    Private Sub repChecadasPorChecador_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Setting the date values and the combo's DataSource fires their change handlers, and this
        ' flag makes those calls return at once.
        cargando = True
        PrepararFormulario()
        CargarChecadores()
        cargando = False
        ' This explicit call is needed because the calls made by events during setup were
        ' suppressed.
        CargarReporte()
    End Sub

    Private Sub PrepararFormulario()
        Text = "Checadas por checador"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1150, 650)
        MinimumSize = New Size(700, 450)

        Dim lblChecador As New Label() With {.Text = "Checador", .Location = New Point(20, 22), .AutoSize = True}
        cboChecador.Location = New Point(90, 18)
        cboChecador.Size = New Size(280, 24)
        cboChecador.DropDownStyle = ComboBoxStyle.DropDownList

        Dim lblDesde As New Label() With {.Text = "Desde", .Location = New Point(390, 22), .AutoSize = True}
        dtpInicio.Location = New Point(435, 18)
        dtpInicio.Size = New Size(115, 24)
        dtpInicio.Format = DateTimePickerFormat.Short
        ' The default range covers seven days including today: today minus 6 through today.
        dtpInicio.Value = Date.Today.AddDays(-6)

        Dim lblHasta As New Label() With {.Text = "Hasta", .Location = New Point(565, 22), .AutoSize = True}
        dtpFin.Location = New Point(610, 18)
        dtpFin.Size = New Size(115, 24)
        dtpFin.Format = DateTimePickerFormat.Short
        dtpFin.Value = Date.Today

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
        ' The grid shows only the eight columns defined in PrepararGrid, and each is bound by its
        ' DataPropertyName.
        dgvChecadas.AutoGenerateColumns = False
        dgvChecadas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid()

        Controls.AddRange(New Control() {
            lblChecador, cboChecador, lblDesde, dtpInicio, lblHasta, dtpFin,
            btnConsultar, lblResumen, dgvChecadas
        })
    End Sub

    Private Sub PrepararGrid()
        dgvChecadas.Columns.Clear()
        AgregarColumna("fecha_hora", "Fecha/Hora", 160)
        AgregarColumna("checador", "Checador", 180)
        AgregarColumna("numero_checada", "PIN", 80)
        AgregarColumna("empleado", "Empleado", 260)
        AgregarColumna("homologado", "Homologado", 90)
        AgregarColumna("tipo_marca", "Tipo marca", 90)
        AgregarColumna("origen_registro", "Origen", 80)
        AgregarColumna("fecha_descarga", "Descargado", 155)

        dgvChecadas.Columns("fecha_hora").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm:ss"
        dgvChecadas.Columns("fecha_descarga").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm:ss"
        dgvChecadas.Columns("empleado").MinimumWidth = 200
    End Sub

    Private Sub AgregarColumna(nombre As String, titulo As String, ancho As Integer)
        Dim cmd As New DataGridViewTextBoxColumn()
        cmd.Name = nombre
        cmd.HeaderText = titulo
        ' The name must match a column alias in CargarReporte's SELECT, or the column stays empty.
        cmd.DataPropertyName = nombre
        cmd.Width = ancho
        dgvChecadas.Columns.Add(cmd)
    End Sub

    Private Sub CargarChecadores()
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                Dim sql As String = "SELECT 0 AS id, 'Todos' AS nombre " &
                                    "UNION ALL " &
                                    "SELECT id, nombre FROM relojes WHERE IFNULL(activo,1)=1 " &
                                    Sesion.FiltroSucursalSql("id_sucursal") &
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
            ' If this load fails, the combo has no data and SelectedValue stays Nothing, so
            ' CargarReporte does nothing.
            MessageBox.Show("No se pudieron cargar los checadores: " & ex.Message, "Checadas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarReporte()
        ' While DataSource is set before ValueMember, SelectedValue can briefly be a DataRowView
        ' instead of an id, and CInt below would fail on it.
        If cargando OrElse cboChecador.SelectedValue Is Nothing OrElse TypeOf cboChecador.SelectedValue Is DataRowView Then Exit Sub

        ' Only the dates are compared, so a start and end on the same day is allowed.
        If dtpInicio.Value.Date > dtpFin.Value.Date Then
            MessageBox.Show("La fecha inicial no puede ser mayor a la fecha final.", "Checadas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' empleado uses the full name from empleadosreal. With no match, CONCAT gives ' ',
                ' TRIM turns that into '', and NULLIF turns it into NULL, so the name falls back
                ' to empleadosch, matched by trimmed PIN text on the same clock, and then to ''. A
                ' NULL origen_registro, or any value other than MOVIL or ADMS, shows as 'Reloj'.
                Dim sql As String =
                    "SELECT c.fecha_hora, " &
                    "IFNULL(r.nombre,'(sin checador)') AS checador, " &
                    "c.numero_checada, " &
                    "       IFNULL(NULLIF(TRIM(CONCAT(IFNULL(er.nombre,''), ' ', IFNULL(er.apellido,''))), ''), IFNULL(ech.nombre, '')) AS empleado, " &
                    "       IF(er.id IS NOT NULL, 'Sí', 'No') AS homologado, " &
                    "       IFNULL(c.tipo_marca,0) AS tipo_marca, " &
                    "       CASE IFNULL(c.origen_registro,'RELOJ') " &
                    "WHEN 'MOVIL' THEN 'Móvil' " &
                    "WHEN 'ADMS' THEN 'ADMS' " &
                    "ELSE 'Reloj' END AS origen_registro, " &
                    "       c.fecha_descarga " &
                    "FROM checadas c " &
                    "LEFT JOIN relojes r ON r.id = c.id_reloj " &
                    "LEFT JOIN empleadosreal er ON er.id = c.id_empleado " &
                    "LEFT JOIN empleadosch ech ON TRIM(ech.numero_checada) = TRIM(CAST(c.numero_checada AS CHAR)) " &
                    "AND ech.id_reloj_origen = c.id_reloj " &
                    "WHERE DATE(c.fecha_hora) BETWEEN @inicio AND @fin " &
                    Sesion.FiltroSucursalSql("c.id_sucursal_reloj")

                If CInt(cboChecador.SelectedValue) > 0 Then
                    sql &= " AND c.id_reloj = @idReloj "
                End If

                ' Newest punches come first.
                sql &= " ORDER BY c.fecha_hora DESC"

                Using cmd As New MySqlCommand(sql, cn)
                    ' Both bounds are plain dates compared against DATE(fecha_hora), so BETWEEN
                    ' includes both ends. For example, an end date of the 10th still includes
                    ' 23:59:59 on the 10th.
                    cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                    If CInt(cboChecador.SelectedValue) > 0 Then
                        cmd.Parameters.Add("@idReloj", MySqlDbType.Int32).Value = CInt(cboChecador.SelectedValue)
                    End If

                    Dim dt As New DataTable()
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using

                    ' Binding the new table replaces the earlier results, and the summary shows
                    ' the row count.
                    dgvChecadas.DataSource = dt
                    lblResumen.Text = "Registros: " & dt.Rows.Count.ToString()
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar checadas: " & ex.Message, "Checadas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Each filter change reruns the query at once, with no separate confirmation step.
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
    ''' Repeats the query with the current filters, which picks up punches added since the last
    ''' load.
    ''' </summary>
    Private Sub btnConsultar_Click(sender As Object, e As EventArgs) Handles btnConsultar.Click
        CargarReporte()
    End Sub

End Class
