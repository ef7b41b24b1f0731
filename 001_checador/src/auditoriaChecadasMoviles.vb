' Lists mobile clock-ins within a date range and, for the selected one, shows the employee's
' stored photo beside the selfie sent at check-in, along with its validation details. On load it
' builds every control in code, then calls Buscar. Buscar queries MySQL into the form-level
' DataTable and binds it to the grid. Each selection change reads the bound DataRow to fill the
' two picture boxes and the detail labels. Images are decoded from BLOB columns and turned upright
' using their EXIF orientation. They are disposed through LiberarFoto before each replacement and
' when the form closes.
Imports MySql.Data.MySqlClient

Public Class auditoriaChecadasMoviles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Replaced by a fresh table on every search; the grid binds to it, and the selection handler
    ''' reaches its rows through DataRowView.
    ''' </summary>
    Private dt As New DataTable

    ' ── Load ─────────────────────────────────────────────────────────────────

    Private Sub auditoriaChecadasMoviles_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' When the mobile module is off, the form closes before any control is built or any query
        ' runs.
        If Not EmpresaConfiguracion.MovilHabilitado() Then
            MessageBox.Show("El módulo móvil está deshabilitado.", "Móvil",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Close() : Return
        End If

        Text = "Auditoría de checadas móviles"
        ClientSize = New Size(1440, 720)

        ' ── Fila de filtros ───────────────────────────────────────────────────
        Controls.Add(New Label() With {
            .Text = "Desde:", .Location = New Point(20, 22), .AutoSize = True})

        dtpDesde.Format = DateTimePickerFormat.Short
        ' The default range is the last seven days through today; opened on the 15th, Desde starts
        ' on the 8th.
        dtpDesde.Value = Date.Today.AddDays(-7)
        dtpDesde.Location = New Point(68, 18)
        dtpDesde.Size = New Size(130, 26)

        Controls.Add(New Label() With {
            .Text = "Hasta:", .Location = New Point(215, 22), .AutoSize = True})

        dtpHasta.Format = DateTimePickerFormat.Short
        dtpHasta.Value = Date.Today
        dtpHasta.Location = New Point(260, 18)
        dtpHasta.Size = New Size(130, 26)

        btnBuscar.Text = "Buscar"
        btnBuscar.Location = New Point(406, 16)
        btnBuscar.Size = New Size(90, 30)
        btnBuscar.BackColor = Color.FromArgb(10, 113, 85)
        btnBuscar.ForeColor = Color.White
        btnBuscar.FlatStyle = FlatStyle.Flat

        Dim btnRec = New Button() With {
            .Text     = "↺ Recargar",
            .Location = New Point(508, 16),
            .Size     = New Size(100, 30),
            .FlatStyle = FlatStyle.Flat}
        ' Recargar runs the same search as Buscar, using whatever dates the pickers currently
        ' hold.
        AddHandler btnRec.Click, Sub(s, ev) Buscar()

        lblTotalVal.Location  = New Point(622, 22)
        lblTotalVal.AutoSize  = True
        lblTotalVal.ForeColor = Color.DimGray

        Controls.AddRange({dtpDesde, dtpHasta, btnBuscar, btnRec, lblTotalVal})

        ' ── Grilla ────────────────────────────────────────────────────────────
        grid.Location             = New Point(20, 56)
        grid.Size                 = New Size(1050, 646)
        grid.ReadOnly             = True
        grid.AllowUserToAddRows   = False
        grid.SelectionMode        = DataGridViewSelectionMode.FullRowSelect
        ' With auto-generation off, only the five columns added below appear, while id, the BLOBs
        ' and the raw validation fields stay in each DataRow for the detail pane.
        grid.AutoGenerateColumns  = False
        grid.RowHeadersVisible    = False
        grid.BorderStyle          = BorderStyle.None
        grid.GridColor            = Color.FromArgb(220, 220, 220)
        grid.DefaultCellStyle.SelectionBackColor =
            Color.FromArgb(10, 113, 85)
        grid.DefaultCellStyle.SelectionForeColor = Color.White

        ' The first argument becomes both the column Name and its DataPropertyName, so it must
        ' match a SQL alias; the colouring loop in Buscar also looks up Cells("metodo") by that
        ' name.
        AgregarColumna("empleado",    "Empleado",    DataGridViewAutoSizeColumnMode.Fill,       DataGridViewContentAlignment.MiddleLeft, 130)
        AgregarColumna("fecha_hora",  "Fecha y hora",DataGridViewAutoSizeColumnMode.AllCells,   DataGridViewContentAlignment.MiddleLeft, 50)
        AgregarColumna("sucursal",    "Sucursal",    DataGridViewAutoSizeColumnMode.AllCells,   DataGridViewContentAlignment.MiddleLeft, 50)
        AgregarColumna("metodo",      "Método",      DataGridViewAutoSizeColumnMode.AllCells,   DataGridViewContentAlignment.MiddleLeft, 50)
        AgregarColumna("puntaje_fmt", "Puntaje",     DataGridViewAutoSizeColumnMode.AllCells,   DataGridViewContentAlignment.MiddleCenter, 50)

        Controls.Add(grid)

        ' ── Fotos (una al lado de la otra, a la derecha de la grilla) ──────────

        ' Foto 1 — Foto de archivo del empleado
        Controls.Add(New Label() With {
            .Text      = "Foto de archivo",
            .Location  = New Point(1082, 58),
            .Size      = New Size(172, 18),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font      = New Font(Font, FontStyle.Bold),
            .ForeColor = Color.DimGray})
        fotoArchivo.Location    = New Point(1082, 78)
        fotoArchivo.Size        = New Size(172, 225)
        fotoArchivo.BorderStyle = BorderStyle.FixedSingle
        fotoArchivo.SizeMode    = PictureBoxSizeMode.Zoom
        fotoArchivo.BackColor   = Color.FromArgb(235, 240, 235)

        ' Foto 2 — Selfie del momento de checar
        Controls.Add(New Label() With {
            .Text      = "Selfie de checada",
            .Location  = New Point(1262, 58),
            .Size      = New Size(172, 18),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font      = New Font(Font, FontStyle.Bold),
            .ForeColor = Color.DimGray})
        fotoPanel.Location    = New Point(1262, 78)
        fotoPanel.Size        = New Size(172, 225)
        fotoPanel.BorderStyle = BorderStyle.FixedSingle
        fotoPanel.SizeMode    = PictureBoxSizeMode.Zoom
        fotoPanel.BackColor   = Color.FromArgb(240, 240, 240)
        Controls.AddRange({fotoArchivo, fotoPanel})

        ' ── Detalle (debajo de las fotos, alineado a la derecha) ────────────────
        ' Columnas izquierda (labels fijos): X=1082, W=106 → Label ends at 1188
        ' Columnas derecha (labels dinámicos): X=1192, W=242 → fits to 1434
        Dim detY As Integer = 317   ' justo debajo de ambas fotos
        ' The five captions stack at 26 px steps from y=317, landing at 317, 343, 369, 395 and
        ' 421.
        For Each txt In {"Método:", "Puntaje:", "Resultado:", "Validado por:", "Fecha/hora:"}
            Controls.Add(New Label() With {
                .Text = txt, .Location = New Point(1082, detY), .Size = New Size(106, 20),
                .Font = New Font(Font, FontStyle.Bold), .ForeColor = Color.DimGray})
            detY += 26
        Next

        Dim vX As Integer = 1192, vW As Integer = 242
        detY = 317
        lblMetodoVal.Location = New Point(vX, detY) : lblMetodoVal.Size = New Size(vW, 20) : detY += 26
        lblPuntajeVal.Location = New Point(vX, detY) : lblPuntajeVal.Size = New Size(vW, 20) : detY += 26
        ' Resultado is 40 px tall so longer biometric text can wrap onto a second line.
        lblResultadoVal.Location = New Point(vX, detY) : lblResultadoVal.Size = New Size(vW, 40) : detY += 26
        ' Usuario is placed at 395+14=409, and detY then jumps by 40 to 435 for Fecha, leaving
        ' room below the taller Resultado label.
        lblUsuarioVal.Location = New Point(vX, detY + 14) : lblUsuarioVal.Size = New Size(vW, 20) : detY += 40
        lblFechaVal.Location = New Point(vX, detY) : lblFechaVal.Size = New Size(vW, 20)
        Controls.AddRange({lblMetodoVal, lblPuntajeVal, lblResultadoVal,
            lblUsuarioVal, lblFechaVal})

        ' Details start empty; Buscar then fills them itself for the first current row.
        LimpiarDetalle()
        Buscar()
    End Sub

    ''' <summary>
    ''' Builds one read-only text column that binds by field name, with its own alignment and a
    ''' minimum width, and appends it to the grid in call order.
    ''' </summary>
    Private Sub AgregarColumna(ByVal dataField As String,
                                ByVal header As String,
                                ByVal autoSize As DataGridViewAutoSizeColumnMode,
                                ByVal align As DataGridViewContentAlignment,
                                Optional ByVal minWidth As Integer = 50)
        Dim col As New DataGridViewTextBoxColumn()
        col.Name              = dataField
        col.DataPropertyName  = dataField
        col.HeaderText        = header
        col.AutoSizeMode      = autoSize
        col.MinimumWidth      = minWidth
        col.DefaultCellStyle  = New DataGridViewCellStyle() With {.Alignment = align}
        grid.Columns.Add(col)
    End Sub

    ' ── Buscar ───────────────────────────────────────────────────────────────

    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        Buscar()
    End Sub

    Private Sub Buscar()
        Try
            Dim fechaDesde As Date = dtpDesde.Value.Date
            ' Adding a day and subtracting one second ends the range at 23:59:59 of the Hasta day;
            ' with Hasta set to the 10th, BETWEEN covers up to the 10th at 23:59:59, so the whole
            ' last day is included.
            Dim fechaHasta As Date = dtpHasta.Value.Date.AddDays(1).AddSeconds(-1)

            ' A new table on each search keeps columns or rows from an earlier result out of the
            ' new one.
            dt = New DataTable()

            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' The schema check runs before the SELECT because the query reads
                ' c.foto_evidencia_movil.
                AsegurarColumnaFoto(cn)

                ' The INNER JOINs keep only clock-ins that have a checadas_moviles record and a
                ' matching employee, and the LEFT JOIN keeps those without a branch as 'Sin
                ' sucursal'. In the CASE the first match wins: a score of 0.873 with a non-empty
                ' validado_usuario gives '◐ Biométrico + revisión' and puntaje_fmt '87.3%'. The
                ' leading glyph is what the row and label colouring key on. The newest 1000 rows
                ' are returned.
                Dim sql As String =
                    "SELECT c.id," &
                    "        TRIM(CONCAT(e.nombre, ' ', IFNULL(e.apellido,''))) AS empleado," &
                    "        c.fecha_hora," &
                    "        IFNULL(s.nombre,'Sin sucursal') AS sucursal," &
                    "        IFNULL(cm.estado_validacion,'') AS estado_validacion," &
                    "        cm.puntaje_biometrico," &
                    "        IFNULL(cm.resultado_biometrico,'') AS resultado_biometrico," &
                    "        IFNULL(cm.validado_usuario,'') AS validado_usuario," &
                    "        c.foto_evidencia_movil," &
                    "        CASE" &
                    "          WHEN cm.estado_validacion='COINCIDENCIA_ALTA'" &
                    "             THEN '● Biométrico automático'" &
                    "          WHEN cm.puntaje_biometrico IS NOT NULL AND cm.validado_usuario <> '' THEN '◐ Biométrico + revisión'" &
                    "          WHEN cm.puntaje_biometrico IS NOT NULL                   THEN '◐ Biométrico'" &
                    "          WHEN cm.validado_usuario IS NOT NULL AND cm.validado_usuario <> '' THEN '○ Asignado manualmente'" &
                    "          ELSE '○ Validado'" &
                    "        END AS metodo," &
                    "        CASE WHEN cm.puntaje_biometrico IS NOT NULL THEN CONCAT(FORMAT(cm.puntaje_biometrico*100,1),'%') ELSE '' END AS puntaje_fmt," &
                    "        e.foto AS foto_archivo" &
                    " FROM checadas c" &
                    " INNER JOIN empleadosreal e   ON e.id = c.id_empleado" &
                    " LEFT  JOIN sucursales s      ON s.id = c.id_sucursal_reloj" &
                    " INNER JOIN checadas_moviles cm ON cm.id_checada = c.id" &
                    " WHERE c.fecha_hora BETWEEN @desde AND @hasta" &
                    " ORDER BY c.fecha_hora DESC" &
                    " LIMIT 1000"

                Using da As New MySqlDataAdapter(sql, cn)
                    ' Dates travel as parameters rather than being concatenated into the SQL text.
                    da.SelectCommand.Parameters.AddWithValue("@desde", fechaDesde)
                    da.SelectCommand.Parameters.AddWithValue("@hasta", fechaHasta)
                    da.Fill(dt)
                End Using
            End Using

            ' The old binding is cleared before the new table is attached.
            grid.DataSource = Nothing
            grid.DataSource = dt
            lblTotalVal.Text = dt.Rows.Count.ToString() & " registros"
            ' The handler is called directly so the detail pane matches the current row after
            ' rebinding, or clears when no row is current.
            grid_SelectionChanged(grid, EventArgs.Empty)

            ' Colorear filas según el método
            For Each gridRow As DataGridViewRow In grid.Rows
                ' Colour follows the glyph that the SQL CASE puts first: ● green, ◐ blue, ○ amber.
                ' A value without one of these glyphs keeps the default colour.
                Dim metodo As String = If(gridRow.Cells("metodo").Value IsNot Nothing,
                                          gridRow.Cells("metodo").Value.ToString(), "")
                If metodo.StartsWith("●") Then
                    gridRow.DefaultCellStyle.ForeColor = Color.FromArgb(10, 113, 85)
                ElseIf metodo.StartsWith("◐") Then
                    gridRow.DefaultCellStyle.ForeColor = Color.FromArgb(40, 100, 160)
                ElseIf metodo.StartsWith("○") Then
                    gridRow.DefaultCellStyle.ForeColor = Color.FromArgb(160, 100, 10)
                End If
            Next

        Catch ex As Exception
            ' Any connection, schema or query error lands here. Because rebinding happens only
            ' after Fill, the grid keeps showing its previous rows.
            MessageBox.Show("Error al cargar: " & ex.Message, "Auditoría",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ── Selección de fila ────────────────────────────────────────────────────

    Private Sub grid_SelectionChanged(sender As Object, e As EventArgs) Handles grid.SelectionChanged
        ' An empty result or no current row leaves nothing to show, so the pane is cleared.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then
            LimpiarDetalle() : Return
        End If

        Dim fila As DataRow = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row

        ' Foto 1: foto de archivo del sistema
        ' Foto 2: selfie enviada por el celular al momento de checar
        LiberarFoto()

        ' fotoPanel shows the check-in selfie and fotoArchivo the stored employee photo; each is
        ' Nothing when its BLOB is null, empty or cannot be decoded.
        fotoPanel.Image   = CargarFotoDesdeBytes(fila, "foto_evidencia_movil")
        fotoArchivo.Image  = CargarFotoDesdeBytes(fila, "foto_archivo")

        lblMetodoVal.Text    = fila("metodo").ToString()
        lblPuntajeVal.Text   = fila("puntaje_fmt").ToString()
        lblResultadoVal.Text = fila("resultado_biometrico").ToString()
        lblUsuarioVal.Text   = fila("validado_usuario").ToString()
        ' A null timestamp shows as blank; otherwise it is shown day-first in 24-hour time.
        lblFechaVal.Text     = If(IsDBNull(fila("fecha_hora")), "",
                                  Convert.ToDateTime(fila("fecha_hora")).ToString("dd/MM/yyyy HH:mm"))

        Dim metodoTxt As String = fila("metodo").ToString()
        ' This uses the same glyph scheme as the grid, except that any other text, including an
        ' empty one, falls through to amber.
        If metodoTxt.StartsWith("●") Then
            lblMetodoVal.ForeColor = Color.FromArgb(10, 113, 85)
        ElseIf metodoTxt.StartsWith("◐") Then
            lblMetodoVal.ForeColor = Color.FromArgb(40, 100, 160)
        Else
            lblMetodoVal.ForeColor = Color.FromArgb(160, 100, 10)
        End If
    End Sub

    ''' <summary>
    ''' Disposes both images and blanks every value label, then resets the method colour to the
    ''' system default.
    ''' </summary>
    Private Sub LimpiarDetalle()
        LiberarFoto()
        lblMetodoVal.Text    = ""
        lblPuntajeVal.Text   = ""
        lblResultadoVal.Text = ""
        lblUsuarioVal.Text   = ""
        lblFechaVal.Text     = ""
        lblMetodoVal.ForeColor = SystemColors.ControlText
    End Sub

    ''' <summary>Dispose de imágenes cargadas para liberar memoria.</summary>
    Private Sub LiberarFoto()
        For Each pb In {fotoPanel, fotoArchivo}
            If pb.Image IsNot Nothing Then
                ' The image is detached from its PictureBox before Dispose, so the control never
                ' holds a disposed image.
                Dim tmp = pb.Image : pb.Image = Nothing : tmp.Dispose()
            End If
        Next
    End Sub

    ' ── Helper: carga imagen desde cualquier columna BLOB del DataRow ────────
    Private Function CargarFotoDesdeBytes(fila As DataRow, columna As String) As Image
        Try
            ' A missing column or a DBNull yields Nothing, and any decode error is swallowed by
            ' the empty Catch, leaving the box blank.
            If fila.Table.Columns.Contains(columna) AndAlso Not IsDBNull(fila(columna)) Then
                Dim bytes() As Byte = CType(fila(columna), Byte())
                If bytes.Length > 0 Then
                    ' The MemoryStream is not closed here because GDI+ needs the source stream for
                    ' as long as the Image lives.
                    Dim ms As New IO.MemoryStream(bytes)
                    Return CorregirOrientacionExif(Image.FromStream(ms))
                End If
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ' ── Corrección EXIF: Android guarda la rotación en metadatos, no en el pixel grid ──
    Private Function CorregirOrientacionExif(img As Image) As Image
        Try
            ' &H112 is the standard EXIF Orientation tag. When an image lacks it, GetPropertyItem
            ' throws, and the Catch returns the image unchanged.
            Dim pi As Imaging.PropertyItem = img.GetPropertyItem(&H112)
            If pi Is Nothing Then Return img

            ' EXIF orientation runs from 1 to 8. Value 1 and any value not listed below leave flip
            ' as no transform, and the image is returned as is.
            Dim orientation As Integer = pi.Value(0)

            Dim flip As RotateFlipType = RotateFlipType.RotateNoneFlipNone
            Select Case orientation
                Case 2 : flip = RotateFlipType.RotateNoneFlipX
                Case 3 : flip = RotateFlipType.Rotate180FlipNone
                Case 4 : flip = RotateFlipType.Rotate180FlipX
                Case 5 : flip = RotateFlipType.Rotate90FlipX
                Case 6 : flip = RotateFlipType.Rotate90FlipNone
                Case 7 : flip = RotateFlipType.Rotate270FlipX
                Case 8 : flip = RotateFlipType.Rotate270FlipNone
            End Select

            If flip <> RotateFlipType.RotateNoneFlipNone Then
                img.RotateFlip(flip)
                ' Removing the tag after rotating keeps the metadata consistent with the pixels,
                ' so the image is not rotated again if it passes through here a second time.
                img.RemovePropertyItem(&H112)
            End If
        Catch
        End Try
        Return img
    End Function

    Private Sub AsegurarColumnaFoto(cn As MySqlConnection)
        ' Adds foto_evidencia_movil to checadas as a nullable LONGBLOB, through the shared schema
        ' helper, when the column is missing.
        modEsquemaBD.AsegurarColumnaSiFalta(cn, "checadas",
            "foto_evidencia_movil",
            "ALTER TABLE checadas ADD COLUMN foto_evidencia_movil LONGBLOB NULL")
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Disposes the images still shown in both boxes as the form closes.
        LiberarFoto()
        MyBase.OnFormClosed(e)
    End Sub

End Class
