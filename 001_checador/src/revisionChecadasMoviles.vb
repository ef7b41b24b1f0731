' Shows mobile check-ins that carry a photo, with their employee, branch, supervisor, GPS position
' and biometric result, filtered by branch and by an optional local date range. The load handler
' builds the controls in code, fills the branch combo and then runs the first query. Each later
' change to a filter calls Cargar again, while the cargandoFiltros flag holds back reloads during
' combo binding. Cargar replaces the bound table and then calls MostrarSeleccion, which the grid's
' selection event also calls to swap the selfie, map link and detail text.
Imports MySql.Data.MySqlClient

Public Class revisionChecadasMoviles
    ''' <summary>
    ''' True only while CargarComboSucursales binds the combo, so the SelectedIndexChanged events
    ''' raised by that binding do not start a query.
    ''' </summary>
    Private cargandoFiltros As Boolean = False
    ''' <summary>
    ''' Replaced by each Cargar call; the grid binds to it, and MostrarSeleccion reads the hidden
    ''' fields of its rows through DataBoundItem.
    ''' </summary>
    Private dt As New DataTable()

    Private Sub revisionChecadasMoviles_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' When the module is disabled, the form closes before any control is set up or any query
        ' runs.
        If Not EmpresaConfiguracion.MovilHabilitado() Then
            MessageBox.Show("El modulo movil esta deshabilitado para esta empresa.", "Movil", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
            Return
        End If

        Me.Text = "Checadas móviles del día"
        Me.ClientSize = New System.Drawing.Size(1330, 690)

        Me.Controls.Add(New Label() With {.Text = "Sucursal:", .Location = New System.Drawing.Point(20, 24), .AutoSize = True})
        cboFiltroSucursal.Location = New System.Drawing.Point(85, 20)
        cboFiltroSucursal.Size = New System.Drawing.Size(230, 25)
        cboFiltroSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        chkFiltroFecha.Text = "Filtrar por fecha"
        chkFiltroFecha.Location = New System.Drawing.Point(335, 23)
        chkFiltroFecha.AutoSize = True

        dtpDesde.Location = New System.Drawing.Point(465, 20)
        dtpDesde.Size = New System.Drawing.Size(110, 25)
        dtpDesde.Format = DateTimePickerFormat.Short
        dtpDesde.Value = Date.Today

        Me.Controls.Add(New Label() With {.Text = "a", .Location = New System.Drawing.Point(583, 24), .AutoSize = True})
        dtpHasta.Location = New System.Drawing.Point(600, 20)
        dtpHasta.Size = New System.Drawing.Size(110, 25)
        dtpHasta.Format = DateTimePickerFormat.Short
        dtpHasta.Value = Date.Today

        ' The pickers stay disabled until the date checkbox is ticked; its CheckedChanged handler
        ' keeps them in step.
        dtpDesde.Enabled = False
        dtpHasta.Enabled = False

        lblUbicacion.Text = "Ubicación:"
        lblUbicacion.Location = New System.Drawing.Point(20, 60)
        lblUbicacion.AutoSize = True

        lnkUbicacion.Text = "(elige una checada)"
        lnkUbicacion.Location = New System.Drawing.Point(95, 60)
        lnkUbicacion.AutoSize = True

        grid.Location = New System.Drawing.Point(20, 92)
        grid.Size = New System.Drawing.Size(850, 563)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Only the six columns below are shown. The query returns many more fields (coordinates,
        ' photo bytes), and these stay in the DataRow for the detail panel.
        grid.AutoGenerateColumns = False
        grid.RowHeadersVisible = False
        grid.BorderStyle = BorderStyle.None
        grid.GridColor = Color.FromArgb(220, 220, 220)
        grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(10, 113, 85)
        grid.DefaultCellStyle.SelectionForeColor = Color.White

        Dim colEmpleado As New DataGridViewTextBoxColumn() With {
            .Name = "empleado",
            .DataPropertyName = "empleado",
            .HeaderText = "Empleado",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .MinimumWidth = 120
        }
        ' Bound to fecha_local, a column that Cargar adds after the fill, not one returned by the
        ' SQL.
        Dim colFecha As New DataGridViewTextBoxColumn() With {
            .Name = "fecha_local",
            .DataPropertyName = "fecha_local",
            .HeaderText = "Fecha/hora",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Format = "dd/MM/yyyy HH:mm"}
        }
        Dim colNumero As New DataGridViewTextBoxColumn() With {
            .Name = "numero_empleado",
            .DataPropertyName = "numero_empleado",
            .HeaderText = "Núm.",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleCenter}
        }
        Dim colSucursal As New DataGridViewTextBoxColumn() With {
            .Name = "sucursal",
            .DataPropertyName = "sucursal",
            .HeaderText = "Sucursal",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        }
        Dim colEstado As New DataGridViewTextBoxColumn() With {
            .Name = "estado_validacion",
            .DataPropertyName = "estado_validacion",
            .HeaderText = "Estado",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        }
        ' Format P1 shows a fraction as a percent with one decimal, so 0.875 displays as 87.5 %.
        Dim colPuntaje As New DataGridViewTextBoxColumn() With {
            .Name = "puntaje_biometrico",
            .DataPropertyName = "puntaje_biometrico",
            .HeaderText = "Puntaje",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleCenter, .Format = "P1"}
        }
        grid.Columns.AddRange(New DataGridViewColumn() {colEmpleado, colFecha, colNumero, colSucursal, colEstado, colPuntaje})

        ConfigurarFoto(fotoEvidencia, 895, 143)

        lblDetalle.Location = New System.Drawing.Point(895, 403)
        lblDetalle.Size = New System.Drawing.Size(405, 180)

        Me.Controls.AddRange({cboFiltroSucursal, chkFiltroFecha, dtpDesde, dtpHasta, lblUbicacion, lnkUbicacion, grid, fotoEvidencia, lblDetalle})
        Me.Controls.Add(New Label() With {.Text = "Selfie de checada", .Location = New System.Drawing.Point(895, 116), .AutoSize = True})

        ' The combo must be filled before Cargar runs, because Cargar reads its SelectedValue to
        ' decide on the branch filter.
        CargarComboSucursales()
        Cargar()
    End Sub

    Private Sub CargarComboSucursales()
        Dim dtSuc As New DataTable()
        dtSuc.Columns.Add("id", GetType(Integer))
        dtSuc.Columns.Add("nombre", GetType(String))
        ' Id 0 stands for all branches; Cargar adds a branch filter only for an id greater than 0.
        dtSuc.Rows.Add(0, "— Todas —")
        ' Any error while reading branches is swallowed, which leaves the combo with only the
        ' "Todas" entry.
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' A null activo counts as active. A null orden_importancia sorts as 9999, after
                ' ranked branches, with ties ordered by name.
                Using cmd = New MySqlCommand("SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 ORDER BY IFNULL(orden_importancia,9999), nombre", cn)
                    Using rd = cmd.ExecuteReader()
                        Do While rd.Read()
                            dtSuc.Rows.Add(rd.GetInt32(0), rd.GetString(1))
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try

        ' Assigning DataSource and SelectedIndex both raise SelectedIndexChanged, so the flag
        ' wraps the whole binding.
        cargandoFiltros = True
        cboFiltroSucursal.DisplayMember = "nombre"
        cboFiltroSucursal.ValueMember = "id"
        cboFiltroSucursal.DataSource = dtSuc
        cboFiltroSucursal.SelectedIndex = 0
        cargandoFiltros = False
    End Sub

    Private Sub chkFiltroFecha_CheckedChanged(sender As Object, e As EventArgs) Handles chkFiltroFecha.CheckedChanged
        dtpDesde.Enabled = chkFiltroFecha.Checked
        dtpHasta.Enabled = chkFiltroFecha.Checked
        ' Both checking and unchecking reload, because the date filter is either added to or
        ' dropped from the query.
        If Not cargandoFiltros Then Cargar()
    End Sub

    Private Sub cboFiltroSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFiltroSucursal.SelectedIndexChanged
        If Not cargandoFiltros Then Cargar()
    End Sub

    Private Sub dtpDesde_ValueChanged(sender As Object, e As EventArgs) Handles dtpDesde.ValueChanged
        ' A date change reloads only while the date filter is active.
        If chkFiltroFecha.Checked AndAlso Not cargandoFiltros Then Cargar()
    End Sub

    Private Sub dtpHasta_ValueChanged(sender As Object, e As EventArgs) Handles dtpHasta.ValueChanged
        If chkFiltroFecha.Checked AndAlso Not cargandoFiltros Then Cargar()
    End Sub

    Private Sub ConfigurarFoto(control As PictureBox, x As Integer, y As Integer)
        control.Location = New System.Drawing.Point(x, y)
        control.Size = New System.Drawing.Size(190, 240)
        control.BorderStyle = BorderStyle.FixedSingle
        control.SizeMode = PictureBoxSizeMode.Zoom
    End Sub

    Private Sub Cargar()
        dt = New DataTable()
        ' No Try here, so a connection or query failure propagates to the load handler or the
        ' filter event that called Cargar.
        Using cn = variables.ObtenerConexion()
            cn.Open()
            ' modEstructuraTablas.AsegurarTabla runs on this same open connection before every
            ' query.
            AsegurarCamposRevision(cn)
            ' The branch is taken from the check-in, falling back to the employee's branch. The
            ' LEFT JOINs keep check-ins with no matched employee ("Sin identificar"), branch or
            ' supervisor. Only rows whose foto_evidencia has at least one byte are kept.
            Dim sql As String = "SELECT cm.id,cm.id_cliente,cm.id_empleado_real,COALESCE(cm.id_sucursal,e.id_sucursal) AS id_sucursal,cm.fecha_hora_utc AS fecha_utc," &
                "CASE WHEN e.id IS NULL THEN 'Sin identificar' ELSE TRIM(CONCAT(e.nombre,' ',IFNULL(e.apellido,''))) END AS empleado," &
                "IFNULL(e.numero_empleado,'') AS numero_empleado,IFNULL(s.nombre,'Sin sucursal') AS sucursal,IFNULL(u.nombre,'(sin usuario)') AS supervisor," &
                "cm.latitud,cm.longitud,cm.precision_metros,cm.estado_validacion,cm.puntaje_biometrico,cm.resultado_biometrico,cm.foto_evidencia,cm.genero_detectado" &
                " FROM checadas_moviles cm" &
                " LEFT JOIN empleadosreal e ON e.id=cm.id_empleado_real" &
                " LEFT JOIN sucursales s ON s.id=COALESCE(cm.id_sucursal,e.id_sucursal)" &
                " LEFT JOIN usuarios u ON u.id=cm.usuario_supervisor_id" &
                " WHERE OCTET_LENGTH(cm.foto_evidencia)>0"

            Dim idSucFiltro As Integer = 0
            If cboFiltroSucursal.SelectedValue IsNot Nothing Then
                Integer.TryParse(cboFiltroSucursal.SelectedValue.ToString(), idSucFiltro)
            End If
            ' With id 0 ("Todas") or a value that does not parse, no branch filter is added. The
            ' filter uses the same COALESCE as the branch join.
            If idSucFiltro > 0 Then
                sql &= " AND COALESCE(cm.id_sucursal, e.id_sucursal) = @sucursalFiltro"
            End If

            If chkFiltroFecha.Checked Then
                sql &= " AND cm.fecha_hora_utc BETWEEN @desdeUtc AND @hastaUtc"
            End If

            ' Results run newest first by id and are capped at 1000 rows, whatever the filters.
            sql &= " ORDER BY cm.id DESC LIMIT 1000"

            Using da As New MySqlDataAdapter(sql, cn)
                If idSucFiltro > 0 Then
                    da.SelectCommand.Parameters.AddWithValue("@sucursalFiltro", idSucFiltro)
                End If
                If chkFiltroFecha.Checked Then
                    Dim fechaDesde As Date = dtpDesde.Value.Date
                    ' The end moves to the last second of its day, so picking the 5th gives the
                    ' 5th at 23:59:59 and the whole day is included.
                    Dim fechaHasta As Date = dtpHasta.Value.Date.AddDays(1).AddSeconds(-1)
                    ' An end before the start shrinks the range to the start day alone. For
                    ' example, from the 10th to the 8th becomes the 10th 00:00:00 to the 10th
                    ' 23:59:59.
                    If fechaHasta < fechaDesde Then fechaHasta = fechaDesde.AddDays(1).AddSeconds(-1)
                    ' Picker values are local, so they are converted to UTC to compare with
                    ' fecha_hora_utc. At UTC-6, local midnight becomes 06:00 UTC.
                    da.SelectCommand.Parameters.AddWithValue("@desdeUtc", DateTime.SpecifyKind(fechaDesde, DateTimeKind.Local).ToUniversalTime())
                    da.SelectCommand.Parameters.AddWithValue("@hastaUtc", DateTime.SpecifyKind(fechaHasta, DateTimeKind.Local).ToUniversalTime())
                End If
                da.Fill(dt)
            End Using
        End Using

        ' fecha_local is added after Fill. Rows with a null fecha_utc leave it null, which shows
        ' as a blank cell.
        dt.Columns.Add("fecha_local", GetType(DateTime))
        For Each row As DataRow In dt.Rows
            If Not IsDBNull(row.Item("fecha_utc")) Then
                ' The stored value is marked as UTC and then shifted to the machine's zone for
                ' display. At UTC-6, 18:30 UTC shows as 12:30.
                row.Item("fecha_local") = DateTime.SpecifyKind(Convert.ToDateTime(row.Item("fecha_utc")), DateTimeKind.Utc).ToLocalTime()
            End If
        Next

        grid.DataSource = dt
        ' Refreshes the panel for whichever row becomes current after rebinding, or clears it when
        ' the result is empty.
        MostrarSeleccion()
    End Sub

    Private Sub grid_SelectionChanged(sender As Object, e As EventArgs) Handles grid.SelectionChanged
        MostrarSeleccion()
    End Sub

    Private Sub lnkUbicacion_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkUbicacion.LinkClicked
        ' Does nothing when no bound row is current.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim row As DataRow = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
        If Not IsDBNull(row.Item("latitud")) AndAlso Not IsDBNull(row.Item("longitud")) Then
            ' Commas become dots, so coordinates printed with a comma decimal separator (for
            ' example "19,43" becomes "19.43") still form a valid map query. The link opens
            ' through the shell.
            Dim url As String = "https://www.google.com/maps?q=" & row.Item("latitud").ToString().Replace(",", ".") & "," & row.Item("longitud").ToString().Replace(",", ".")
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        End If
    End Sub

    Private Sub MostrarSeleccion()
        ' The previous image is disposed on every call, even when no row is selected, so the old
        ' bitmaps do not pile up.
        LiberarImagen(fotoEvidencia)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then
            lnkUbicacion.Text = "(elige una checada)"
            lnkUbicacion.Enabled = False
            lblDetalle.Text = ""
            Return
        End If

        Dim row As DataRow = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
        If IsDBNull(row.Item("latitud")) OrElse IsDBNull(row.Item("longitud")) Then
            lnkUbicacion.Text = "sin GPS"
            lnkUbicacion.Enabled = False
        Else
            lnkUbicacion.Text = row.Item("latitud").ToString() & ", " & row.Item("longitud").ToString() & "  (ver en mapa)"
            lnkUbicacion.Enabled = True
        End If

        ' Only puntaje and resultado are checked for DBNull here; the other fields are
        ' concatenated as they are.
        lblDetalle.Text = "Empleado: " & row.Item("empleado") & Environment.NewLine &
            "Supervisor: " & row.Item("supervisor") & Environment.NewLine &
            "GPS: " & row.Item("latitud") & ", " & row.Item("longitud") & Environment.NewLine &
            "Precisión: " & row.Item("precision_metros") & " m" & Environment.NewLine &
            "Estado: " & row.Item("estado_validacion") & Environment.NewLine &
            "Puntaje: " & If(IsDBNull(row.Item("puntaje_biometrico")), "", row.Item("puntaje_biometrico").ToString()) & Environment.NewLine &
            "Resultado: " & If(IsDBNull(row.Item("resultado_biometrico")), "", row.Item("resultado_biometrico").ToString())

        ' The image is rebuilt from the stored bytes by ImagenOrientacionService, and is Nothing
        ' when there are no bytes.
        fotoEvidencia.Image = CrearImagenCorregida(row.Item("foto_evidencia"))
    End Sub

    Private Function CrearImagenCorregida(valor As Object) As Image
        ' A missing or empty byte array returns Nothing, leaving the picture box blank. DirectCast
        ' requires the column to hold a Byte array.
        If valor Is Nothing OrElse IsDBNull(valor) OrElse DirectCast(valor, Byte()).Length = 0 Then Return Nothing
        Return ImagenOrientacionService.CrearImagenOrientada(DirectCast(valor, Byte()))
    End Function

    ''' <summary>
    ''' The image is detached from the control before Dispose, so the PictureBox never holds a
    ''' disposed image.
    ''' </summary>
    Private Sub LiberarImagen(control As PictureBox)
        If control.Image IsNot Nothing Then
            Dim anterior As Image = control.Image
            control.Image = Nothing
            anterior.Dispose()
        End If
    End Sub

    Private Sub AsegurarCamposRevision(cn As MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "checadas_moviles")
    End Sub

End Class
