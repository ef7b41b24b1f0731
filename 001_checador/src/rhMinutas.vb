' Runs a human-resources screen for meeting minutes and administrative records about employees,
' stored in the MySQL table rh_minutas. The top panel lists up to 500 active minutes, filtered by
' branch, search text and a "not yet signed" flag. Selecting a row loads that minute into the
' lower capture panel, and "Nueva minuta" clears the panel for an employee picked from a search
' dialog. The form-level fields idEmpleadoActual, idMinutaSeleccionada and the pending scan bytes
' carry state between these steps. Guardar inserts or updates the record and optionally stores a
' signed scan in the row itself; Imprimir builds a printable form, and Dar de baja marks the
' record inactive and writes a log entry.
Imports System.IO
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient

Public Class rhMinutas
    ''' <summary>
    ''' Employee the capture panel is working on; 0 means none chosen, and Guardar refuses to save
    ''' in that state.
    ''' </summary>
    Private idEmpleadoActual As Integer = 0
    Private nombreEmpleadoActual As String = ""
    ''' <summary>
    ''' Id of the minute loaded into the capture panel; 0 means a new minute, which makes Guardar
    ''' run an INSERT instead of an UPDATE.
    ''' </summary>
    Private idMinutaSeleccionada As Integer = 0
    ''' <summary>
    ''' Suppression flag: while it is True, the combo, checkbox and grid-selection handlers return
    ''' at once, so programmatic changes (filling the branch combo, rebinding or clearing the grid)
    ''' don't trigger a reload or load a minute into the capture panel.
    ''' </summary>
    Private cargando As Boolean = False
    ''' <summary>
    ''' Count of every active minute under the session's branch filter, from ContarTodas; only used
    ''' in the summary label.
    ''' </summary>
    Private totalMinutas As Integer = 0

    ''' <summary>
    ''' Maximum rows the board query returns; ActualizarResumen also compares against it to warn
    ''' that the list may be cut short.
    ''' </summary>
    Private Const TopeTablero As Integer = 500

    ''' <summary>
    ''' Tope de tamaño de un escaneo. El archivo se guarda dentro de la base de datos (LONGBLOB) para
    ''' viajar en el respaldo que la empresa guarda del servidor. 10 MB alcanza para varias páginas de
    ''' un PDF o escaneo ordinario, y mantiene el respaldo manejable.
    ''' </summary>
    Private Const MaxBytesArchivo As Integer = 10 * 1024 * 1024

    ' Archivo elegido, aún no guardado
    Private bytesFirmada As Byte() = Nothing
    ''' <summary>
    ''' File name of the pending scan; goes with bytesFirmada and is cleared at the same points.
    ''' </summary>
    Private nombreFirmada As String = ""

    ''' <summary>
    ''' Order matters: controls and grid columns must exist before anything is bound, the table must
    ''' exist before the first query, and the theme is applied last so it reaches every control
    ''' added in code.
    ''' </summary>
    Private Sub rhMinutas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        AsegurarTablaUnaVez()
        ' The flag is raised while the branch combo is filled so its SelectedIndexChanged doesn't
        ' query early; the board is then loaded once, explicitly.
        cargando = True
        modComboSucursal.CargarConTodas(cboSucursal, True)
        cargando = False
        CargarTablero()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Arma la pantalla en código, al estilo del resto del sistema.
    ''' </summary>
    Private Sub PrepararFormulario()
        ' Every control is positioned and sized here rather than in the designer, so layout
        ' changes belong in this method.
        Text = "Minutas de reuniones y actas"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1170, 770)
        MinimumSize = New Size(1020, 700)

        '----- TABLERO -----
        grpTablero.Text = "Minutas levantadas"
        grpTablero.Location = New Point(12, 10)
        grpTablero.Size = New Size(1146, 340)
        grpTablero.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        lblSucursal.Text = "Sucursal"
        lblSucursal.AutoSize = True
        lblSucursal.Location = New Point(15, 28)
        cboSucursal.Location = New Point(75, 24)
        cboSucursal.Size = New Size(200, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        lblBuscar.Text = "Buscar"
        lblBuscar.AutoSize = True
        lblBuscar.Location = New Point(295, 28)
        txtBuscar.Location = New Point(345, 24)
        txtBuscar.Size = New Size(300, 22)
        Dim tip As New ToolTip()
        tip.SetToolTip(txtBuscar, "Empleado, asunto, tipo o lugar. Filtra conforme escribes.")

        chkSoloSinFirmar.Text = "Solo las que faltan de firmar"
        chkSoloSinFirmar.AutoSize = True
        chkSoloSinFirmar.Location = New Point(665, 26)

        btnNueva.Text = "Nueva minuta"
        btnNueva.Location = New Point(985, 20)
        btnNueva.Size = New Size(146, 30)
        btnNueva.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        lblResumen.AutoSize = True
        lblResumen.Location = New Point(15, 58)
        lblResumen.Font = New Font(Font, FontStyle.Bold)

        dgv.Location = New Point(15, 80)
        dgv.Size = New Size(1116, 245)
        dgv.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
        ' With auto-generation off, only the columns added below appear, and each binds to the
        ' query column of the same name.
        dgv.AutoGenerateColumns = False

        dgv.Columns.Add("id", "id")
        dgv.Columns.Add("id_empleado", "id_empleado")
        dgv.Columns.Add("fecha", "Fecha")
        dgv.Columns.Add("empleado", "Empleado")
        dgv.Columns.Add("sucursal", "Sucursal")
        dgv.Columns.Add("tipo", "Tipo")
        dgv.Columns.Add("asunto", "Asunto")
        dgv.Columns.Add("compromiso_fecha", "Compromiso")
        dgv.Columns.Add("firmada_texto", "Firmada")
        dgv.Columns.Add("archivo_en", "Escaneo")

        ' DataPropertyName is set to each column's Name, so every alias in the CargarTablero
        ' SELECT must match one of these column names exactly or that column stays empty.
        For Each col As DataGridViewColumn In dgv.Columns
            col.DataPropertyName = col.Name
        Next
        ' The two id columns stay hidden but are read by the selection handler and by
        ' SeleccionarEnTablero.
        dgv.Columns("id").Visible = False
        dgv.Columns("id_empleado").Visible = False
        dgv.Columns("fecha").DefaultCellStyle.Format = "dd/MM/yyyy"
        dgv.Columns("compromiso_fecha").DefaultCellStyle.Format = "dd/MM/yyyy"
        dgv.Columns("fecha").Width = 85
        dgv.Columns("empleado").Width = 230
        dgv.Columns("sucursal").Width = 140
        dgv.Columns("tipo").Width = 145
        dgv.Columns("asunto").Width = 300
        dgv.Columns("compromiso_fecha").Width = 95
        dgv.Columns("firmada_texto").Width = 70
        dgv.Columns("archivo_en").Width = 95

        grpTablero.Controls.AddRange(New Control() {lblSucursal, cboSucursal, lblBuscar, txtBuscar,
            chkSoloSinFirmar, btnNueva, lblResumen, dgv})
        ' Passes the search box, the grid and CargarTablero to modBusquedaDinamica as the routine
        ' for reloading the list.
        modBusquedaDinamica.Vincular(txtBuscar, dgv, AddressOf CargarTablero)

        '----- CAPTURA -----
        grpCaptura.Text = "Minuta"
        grpCaptura.Location = New Point(12, 358)
        grpCaptura.Size = New Size(1146, 400)
        grpCaptura.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The capture panel stays disabled until a row is selected or a new minute is started.
        grpCaptura.Enabled = False

        lblEmpleado.Text = "Empleado"
        lblEmpleado.AutoSize = True
        lblEmpleado.Location = New Point(15, 28)
        txtEmpleado.Location = New Point(85, 24)
        txtEmpleado.Size = New Size(300, 22)
        txtEmpleado.ReadOnly = True

        lblTipo.Text = "Tipo"
        lblTipo.AutoSize = True
        lblTipo.Location = New Point(440, 28)
        cboTipo.Location = New Point(480, 24)
        cboTipo.Size = New Size(190, 24)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' These item texts are stored verbatim in the tipo column, and btnImprimir compares
        ' against "ACTA ADMINISTRATIVA" literally, so renaming an item changes both storage and
        ' printing.
        cboTipo.Items.AddRange(New Object() {"REUNION", "ENTREVISTA", "CONCILIACION", "ACTA ADMINISTRATIVA"})
        cboTipo.SelectedIndex = 0

        lblFecha.Text = "Fecha"
        lblFecha.AutoSize = True
        lblFecha.Location = New Point(690, 28)
        dtpFecha.Location = New Point(735, 24)
        dtpFecha.Size = New Size(110, 24)
        dtpFecha.Format = DateTimePickerFormat.Short

        lblHora.Text = "Hora"
        lblHora.AutoSize = True
        lblHora.Location = New Point(860, 28)
        dtpHora.Location = New Point(900, 24)
        dtpHora.Size = New Size(90, 24)
        dtpHora.Format = DateTimePickerFormat.Time
        dtpHora.ShowUpDown = True

        lblLugar.Text = "Lugar"
        lblLugar.AutoSize = True
        lblLugar.Location = New Point(15, 60)
        txtLugar.Location = New Point(85, 56)
        txtLugar.Size = New Size(300, 22)
        txtLugar.MaxLength = 150

        lblAsunto.Text = "Asunto"
        lblAsunto.AutoSize = True
        lblAsunto.Location = New Point(440, 60)
        txtAsunto.Location = New Point(495, 56)
        txtAsunto.Size = New Size(636, 22)
        txtAsunto.MaxLength = 200
        txtAsunto.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        lblAsistentes.Text = "Asistentes"
        lblAsistentes.AutoSize = True
        lblAsistentes.Location = New Point(15, 94)
        txtAsistentes.Location = New Point(110, 90)
        txtAsistentes.Size = New Size(1021, 40)
        txtAsistentes.Multiline = True
        txtAsistentes.ScrollBars = ScrollBars.Vertical
        txtAsistentes.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        lblAntecedentes.Text = "Antecedentes"
        lblAntecedentes.AutoSize = True
        lblAntecedentes.Location = New Point(15, 140)
        txtAntecedentes.Location = New Point(110, 136)
        txtAntecedentes.Size = New Size(1021, 46)
        txtAntecedentes.Multiline = True
        txtAntecedentes.ScrollBars = ScrollBars.Vertical
        txtAntecedentes.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        lblDesarrollo.Text = "Desarrollo"
        lblDesarrollo.AutoSize = True
        lblDesarrollo.Location = New Point(15, 192)
        txtDesarrollo.Location = New Point(110, 188)
        txtDesarrollo.Size = New Size(1021, 56)
        txtDesarrollo.Multiline = True
        txtDesarrollo.ScrollBars = ScrollBars.Vertical
        txtDesarrollo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        lblAcuerdos.Text = "Acuerdos"
        lblAcuerdos.AutoSize = True
        lblAcuerdos.Location = New Point(15, 254)
        txtAcuerdos.Location = New Point(110, 250)
        txtAcuerdos.Size = New Size(1021, 56)
        txtAcuerdos.Multiline = True
        txtAcuerdos.ScrollBars = ScrollBars.Vertical
        txtAcuerdos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        chkCompromiso.Text = "Compromiso con fecha:"
        chkCompromiso.AutoSize = True
        chkCompromiso.Location = New Point(110, 318)
        dtpCompromiso.Location = New Point(280, 314)
        dtpCompromiso.Size = New Size(120, 24)
        dtpCompromiso.Format = DateTimePickerFormat.Short

        chkFirmada.Text = "Ya está firmada"
        chkFirmada.AutoSize = True
        chkFirmada.Location = New Point(430, 318)

        lblArchivo.Text = "Escaneo firmado"
        lblArchivo.AutoSize = True
        lblArchivo.Location = New Point(560, 318)
        txtArchivo.Location = New Point(680, 314)
        txtArchivo.Size = New Size(255, 22)
        txtArchivo.ReadOnly = True

        btnAdjuntar.Text = "Adjuntar..."
        btnAdjuntar.Location = New Point(945, 312)
        btnAdjuntar.Size = New Size(110, 26)
        btnVerFirmada.Text = "Ver"
        btnVerFirmada.Location = New Point(1061, 312)
        btnVerFirmada.Size = New Size(70, 26)

        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(110, 352)
        btnGuardar.Size = New Size(150, 32)
        btnImprimir.Text = "Imprimir para firma..."
        btnImprimir.Location = New Point(270, 352)
        btnImprimir.Size = New Size(190, 32)
        btnBaja.Text = "Dar de baja..."
        btnBaja.Location = New Point(470, 352)
        btnBaja.Size = New Size(150, 32)
        btnCerrarCaptura.Text = "Cancelar"
        btnCerrarCaptura.Location = New Point(630, 352)
        btnCerrarCaptura.Size = New Size(120, 32)

        grpCaptura.Controls.AddRange(New Control() {lblEmpleado, txtEmpleado, lblTipo, cboTipo,
            lblFecha, dtpFecha, lblHora, dtpHora, lblLugar, txtLugar, lblAsunto, txtAsunto,
            lblAsistentes, txtAsistentes, lblAntecedentes, txtAntecedentes, lblDesarrollo,
            txtDesarrollo, lblAcuerdos, txtAcuerdos, chkCompromiso, dtpCompromiso, chkFirmada,
            lblArchivo, txtArchivo, btnAdjuntar, btnVerFirmada, btnGuardar, btnImprimir,
            btnBaja, btnCerrarCaptura})

        Controls.AddRange(New Control() {grpTablero, grpCaptura})

        ' The lambda reads the branch combo each time it runs, so the employee search opens on
        ' whatever branch is selected at that moment; the chosen id goes to
        ' AsignarEmpleadoDesdeBusqueda.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtEmpleado, "Buscar empleado (F9)",
            Function() New BuscarEmpleadoForm("", modComboSucursal.IdSeleccionado(cboSucursal)),
            AddressOf AsignarEmpleadoDesdeBusqueda, Nothing)
    End Sub

    ''' <summary>
    ''' Crea la tabla si no existe.
    ''' </summary>
    Private Sub AsegurarTablaUnaVez()
        ' Runs once at load; a failure is only reported, and the form still opens, with later
        ' queries raising their own errors.
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                modEstructuraTablas.AsegurarTabla(cn, "rh_minutas")
            End Using
        Catch ex As Exception
            MessageBox.Show("No fue posible preparar la tabla de minutas: " & ex.Message, "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Tablero de las minutas. Trae las últimas 500 respetando la sucursal elegida; escribir en
    ''' Buscar o marcar "Solo las que faltan de firmar" afina la lista.
    ''' </summary>
    Private Sub CargarTablero()
        ' Returns while a programmatic change is in progress so a reload isn't started from inside
        ' another.
        If cargando Then Return
        Dim textoBuscar As String = txtBuscar.Text.Trim()
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Minutes are joined to employees and branches with LEFT JOIN so missing name or
                ' branch data shows as blank text instead of dropping the row; IFNULL(m.activo,1)
                ' treats a NULL activo as active, so only rows explicitly set to 0 by Dar de baja
                ' are hidden.
                Dim sql As String = "SELECT m.id, m.id_empleado_real AS id_empleado, m.fecha, " &
                    "TRIM(CONCAT(IFNULL(e.nombre,''),' ',IFNULL(e.apellido,''))) AS empleado, " &
                    "IFNULL(s.nombre,'') AS sucursal, m.tipo, m.asunto, m.compromiso_fecha, " &
                    "IF(m.firmada=1,'Sí','No') AS firmada_texto, " &
                    "IF(m.archivo_blob IS NULL,'','En la base') AS archivo_en " &
                    "FROM rh_minutas m LEFT JOIN empleadosreal e ON e.id = m.id_empleado_real " &
                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                    "WHERE IFNULL(m.activo,1) = 1 " & modComboSucursal.FiltroSql(cboSucursal, "e.id_sucursal", "@sucursalFiltro")
                If textoBuscar <> "" Then
                    sql &= "AND (e.nombre LIKE @texto OR e.apellido LIKE @texto OR m.asunto LIKE @texto " &
                        "OR m.tipo LIKE @texto OR m.lugar LIKE @texto) "
                End If
                If chkSoloSinFirmar.Checked Then
                    sql &= "AND IFNULL(m.firmada,0) = 0 "
                End If
                ' Newest first; id DESC breaks ties so that of several minutes on the same date
                ' the most recently created one comes first.
                sql &= "ORDER BY m.fecha DESC, m.id DESC LIMIT " & TopeTablero
                Dim dt As New DataTable()
                Using da As New MySqlDataAdapter(sql, cn)
                    modComboSucursal.AgregarParametro(da.SelectCommand, cboSucursal, "@sucursalFiltro")
                    ' The search text is wrapped in wildcards on both sides, so typing "ana"
                    ' becomes "%ana%" and matches it anywhere in name, surname, subject, type or
                    ' place.
                    If textoBuscar <> "" Then da.SelectCommand.Parameters.AddWithValue("@texto", "%" & textoBuscar & "%")
                    da.Fill(dt)
                End Using
                ' The total is counted on the same open connection, before the grid is rebound.
                totalMinutas = ContarTodas(cn)
                ' Binding the table raises SelectionChanged; the flag keeps that from loading the
                ' first row into the capture panel, and ClearSelection leaves no row highlighted.
                cargando = True
                dgv.DataSource = dt
                dgv.ClearSelection()
                cargando = False
                ' Colouring has to run after binding, because the styles apply to the grid rows
                ' the new DataSource just created.
                PintarSinFirmar()
                ActualizarResumen(dt)
            End Using
        Catch ex As Exception
            ' Resets the flag in case the failure happened during binding, otherwise every later
            ' handler would keep returning early.
            cargando = False
            MessageBox.Show("Error al cargar las minutas: " & ex.Message, "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Counts active minutes under the session's branch filter only; the search text, the unsigned
    ''' checkbox and the branch combo are not applied, so the figure reads as the overall total. Any
    ''' error yields 0 so the summary can still be written.
    ''' </summary>
    Private Function ContarTodas(cn As MySqlConnection) As Integer
        Try
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM rh_minutas m " &
                "LEFT JOIN empleadosreal e ON e.id = m.id_empleado_real " &
                "WHERE IFNULL(m.activo,1) = 1 " & Sesion.FiltroSucursalSql("e.id_sucursal"), cn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Builds the summary line from the rows actually loaded, so "Sin firmar" counts only rows in
    ''' the list; for example 500 rows with 3 unsigned give a red label with the cap note appended,
    ''' while 40 rows all signed give a green label without it.
    ''' </summary>
    Private Sub ActualizarResumen(dt As DataTable)
        Dim sinFirmar As Integer = 0
        Dim texto As String
        For Each r As DataRow In dt.Rows
            If Convert.ToString(r("firmada_texto")) = "No" Then sinFirmar += 1
        Next
        texto = "Mostrando: " & dt.Rows.Count.ToString() &
            "    De un total de: " & totalMinutas.ToString() &
            "    Sin firmar: " & sinFirmar.ToString()
        ' Reaching the cap means older matching minutes may exist beyond the 500 shown, so the
        ' user is told to narrow the filter.
        If dt.Rows.Count >= TopeTablero Then
            texto &= "    (tope: las " & TopeTablero.ToString() & " más recientes — filtra para ver el resto)"
        End If
        lblResumen.Text = texto
        lblResumen.ForeColor = If(sinFirmar > 0, Color.Firebrick, Color.ForestGreen)
    End Sub

    ''' <summary>
    ''' Pinta en rojo las que todavía no se firman: es lo pendiente para el área y lo más importante
    ''' del tablero.
    ''' </summary>
    Private Sub PintarSinFirmar()
        ' Only the Firmada cell turns red, and only when its text is "No", the value the query's
        ' IF produces for firmada other than 1.
        For Each fila As DataGridViewRow In dgv.Rows
            ' The If(...,"") guard turns an empty cell value into an empty string before
            ' comparing.
            If Convert.ToString(If(fila.Cells("firmada_texto").Value, "")) = "No" Then
                fila.Cells("firmada_texto").Style.ForeColor = Color.Firebrick
            End If
        Next
    End Sub

    ''' <summary>
    ''' Changing the branch reruns the query unless the change came from code.
    ''' </summary>
    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        If cargando Then Return
        CargarTablero()
    End Sub

    Private Sub chkSoloSinFirmar_CheckedChanged(sender As Object, e As EventArgs) Handles chkSoloSinFirmar.CheckedChanged
        If cargando Then Return
        CargarTablero()
    End Sub

    ''' <summary>
    ''' Each user selection of a row copies the employee from the grid into the form state and then
    ''' loads the full minute from the database by id.
    ''' </summary>
    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        If cargando Then Return
        If dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.Cells("id").Value Is Nothing OrElse
           IsDBNull(dgv.CurrentRow.Cells("id").Value) Then Return
        Dim valorEmpleado = dgv.CurrentRow.Cells("id_empleado").Value
        ' A NULL employee id in the row becomes 0, which Guardar later treats as "no employee
        ' chosen".
        idEmpleadoActual = If(valorEmpleado Is Nothing OrElse IsDBNull(valorEmpleado), 0, Convert.ToInt32(valorEmpleado))
        nombreEmpleadoActual = Convert.ToString(dgv.CurrentRow.Cells("empleado").Value)
        txtEmpleado.Text = nombreEmpleadoActual
        grpCaptura.Enabled = True
        CargarMinuta(Convert.ToInt32(dgv.CurrentRow.Cells("id").Value))
    End Sub

    ''' <summary>
    ''' Starts a blank minute: Elegir returns 0 when the dialog is cancelled, and in that case
    ''' nothing in the form changes.
    ''' </summary>
    Private Sub btnNueva_Click(sender As Object, e As EventArgs) Handles btnNueva.Click
        Dim nombre As String = ""
        Dim idElegido As Integer = BuscarEmpleadoForm.Elegir(Me, nombre, modComboSucursal.IdSeleccionado(cboSucursal))
        If idElegido = 0 Then Return
        ' The chosen employee id is passed to modComboSucursal with the branch combo before the
        ' grid is touched.
        modComboSucursal.SeguirAlEmpleado(cboSucursal, idElegido)
        ' Clearing the selection with the flag raised keeps the old row from being loaded back
        ' over the blank form.
        cargando = True
        dgv.ClearSelection()
        cargando = False
        ' LimpiarCaptura resets idMinutaSeleccionada to 0, which is what makes the next Guardar an
        ' INSERT.
        LimpiarCaptura()
        idEmpleadoActual = idElegido
        nombreEmpleadoActual = nombre
        txtEmpleado.Text = nombre
        grpCaptura.Enabled = True
        grpCaptura.Text = "Minuta nueva"
        txtAsunto.Focus()
    End Sub

    ''' <summary>
    ''' Callback of the F9 search button; it changes only the employee and leaves
    ''' idMinutaSeleccionada alone, so saving an existing minute afterwards moves that minute to the
    ''' newly chosen employee.
    ''' </summary>
    Private Sub AsignarEmpleadoDesdeBusqueda(id As Integer)
        If id = 0 Then Return
        modComboSucursal.SeguirAlEmpleado(cboSucursal, id)
        idEmpleadoActual = id
        nombreEmpleadoActual = NombreDeEmpleado(id)
        txtEmpleado.Text = nombreEmpleadoActual
    End Sub

    ''' <summary>
    ''' Returns the trimmed "name surname" of the employee, or an empty string when the id doesn't
    ''' exist or the query fails.
    ''' </summary>
    Private Function NombreDeEmpleado(id As Integer) As String
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT TRIM(CONCAT(IFNULL(nombre,''),' ',IFNULL(apellido,''))) FROM empleadosreal WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Dim valor As Object = cmd.ExecuteScalar()
                    Return If(valor Is Nothing OrElse IsDBNull(valor), "", valor.ToString())
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Fills the capture panel from one row; the reader is read by position, so indexes 0 to 12
    ''' must follow the order of the SELECT list.
    ''' </summary>
    Private Sub CargarMinuta(id As Integer)
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT tipo, fecha, hora, IFNULL(lugar,''), asunto, IFNULL(asistentes,''), " &
                    "IFNULL(antecedentes,''), IFNULL(desarrollo,''), IFNULL(acuerdos,''), compromiso_fecha, firmada, " &
                    "IFNULL(archivo_nombre,''), archivo_bytes FROM rh_minutas WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd As MySqlDataReader = cmd.ExecuteReader()
                        ' An id with no row leaves the panel and idMinutaSeleccionada as they
                        ' were.
                        If Not rd.Read() Then Return
                        idMinutaSeleccionada = id
                        ' Any pending, unsaved scan is discarded so that Ver and Guardar refer to
                        ' the loaded record.
                        bytesFirmada = Nothing
                        nombreFirmada = ""
                        grpCaptura.Text = "Minuta"
                        cboTipo.Text = rd.GetString(0)
                        dtpFecha.Value = rd.GetDateTime(1)
                        ' A NULL hour leaves the picker at its previous value; otherwise the
                        ' stored TIME is added to today's date because the picker needs a full
                        ' date.
                        If Not IsDBNull(rd(2)) Then
                            Dim hora As TimeSpan = CType(rd(2), TimeSpan)
                            dtpHora.Value = Date.Today.Add(hora)
                        End If
                        txtLugar.Text = rd.GetString(3)
                        txtAsunto.Text = rd.GetString(4)
                        txtAsistentes.Text = rd.GetString(5)
                        txtAntecedentes.Text = rd.GetString(6)
                        txtDesarrollo.Text = rd.GetString(7)
                        txtAcuerdos.Text = rd.GetString(8)
                        ' A NULL commitment date unchecks the box; the date picker keeps its old
                        ' value in that case.
                        chkCompromiso.Checked = Not IsDBNull(rd(9))
                        If Not IsDBNull(rd(9)) Then dtpCompromiso.Value = rd.GetDateTime(9)
                        chkFirmada.Checked = Convert.ToBoolean(rd(10))
                        ' Shows the stored file name plus its size from archivo_bytes; for example
                        ' 153,600 bytes gives 153,600 / 1024 = 150, shown as "(150 KB)". No file
                        ' name shows "(sin escaneo)".
                        txtArchivo.Text = If(rd.GetString(11) = "", "(sin escaneo)",
                            rd.GetString(11) & If(IsDBNull(rd(12)), "",
                            "  (" & CStr(Math.Round(Convert.ToInt64(rd(12)) / 1024, 0)) & " KB)"))
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al leer la minuta: " & ex.Message, "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the minute fields only; the employee, the hour picker and the commitment date value
    ''' are left as they are, and callers set the employee themselves.
    ''' </summary>
    Private Sub LimpiarCaptura()
        idMinutaSeleccionada = 0
        bytesFirmada = Nothing
        nombreFirmada = ""
        cboTipo.SelectedIndex = 0
        dtpFecha.Value = Date.Today
        txtLugar.Text = ""
        txtAsunto.Text = ""
        txtAsistentes.Text = ""
        txtAntecedentes.Text = ""
        txtDesarrollo.Text = ""
        txtAcuerdos.Text = ""
        chkCompromiso.Checked = False
        chkFirmada.Checked = False
        txtArchivo.Text = ""
    End Sub

    ''' <summary>
    ''' Leaves the panel empty and disabled, with no employee and no minute selected; Dar de baja
    ''' reuses it after a successful deactivation.
    ''' </summary>
    Private Sub btnCerrarCaptura_Click(sender As Object, e As EventArgs) Handles btnCerrarCaptura.Click
        LimpiarCaptura()
        idEmpleadoActual = 0
        nombreEmpleadoActual = ""
        txtEmpleado.Text = ""
        grpCaptura.Text = "Minuta"
        grpCaptura.Enabled = False
        ' The selection is cleared with the flag raised so the handler doesn't reload a minute
        ' into the panel just emptied.
        cargando = True
        dgv.ClearSelection()
        cargando = False
    End Sub

    ''' <summary>
    ''' Validates, then inserts or updates the minute depending on idMinutaSeleccionada, and finally
    ''' reloads the board and reselects the saved row.
    ''' </summary>
    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        If idEmpleadoActual = 0 Then
            MessageBox.Show("Elige primero al empleado con ""Nueva minuta"" o con la lupa (F9).", "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If txtAsunto.Text.Trim() = "" Then
            MessageBox.Show("El asunto es obligatorio: es lo que permite reconocer la minuta en la lista.", "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtAsunto.Focus()
            Return
        End If
        If chkCompromiso.Checked Then
            ' Only dates are compared: a commitment on the same day as the meeting is accepted,
            ' the day before is refused.
            If dtpCompromiso.Value.Date < dtpFecha.Value.Date Then
                MessageBox.Show("La fecha de compromiso no puede ser anterior a la de la reunión.", "Minutas",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End If
        Try
            Dim idGuardado As Integer
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' The table is ensured again before writing, on the same connection used for the
                ' save.
                modEstructuraTablas.AsegurarTabla(cn, "rh_minutas")
                ' A pending scan exists only after Adjuntar in this session; it decides whether
                ' the file columns are written.
                Dim hayArchivo As Boolean = bytesFirmada IsNot Nothing
                Dim sql As String
                ' On UPDATE the file columns appear only when a new scan is pending, so editing
                ' the text of a minute keeps the scan already stored.
                If idMinutaSeleccionada > 0 Then
                    sql = "UPDATE rh_minutas SET id_empleado_real=@emp, tipo=@tipo, fecha=@fecha, hora=@hora, " &
                        "lugar=@lugar, asunto=@asunto, asistentes=@asis, antecedentes=@ante, desarrollo=@des, " &
                        "acuerdos=@acu, compromiso_fecha=@comp, firmada=@firmada, " &
                        If(hayArchivo, "archivo_blob=@blob, archivo_nombre=@nombre, archivo_bytes=@bytes, hash_sha256=@hash, ", "") &
                        "usuario_id=@uid, usuario=@usr, updated_at=NOW() WHERE id=@id"
                Else
                    ' The INSERT always lists the file columns, so their parameters must be
                    ' supplied even when there is no scan.
                    sql = "INSERT INTO rh_minutas(id_empleado_real, tipo, fecha, hora, lugar, asunto, asistentes, " &
                        "antecedentes, desarrollo, acuerdos, compromiso_fecha, firmada, archivo_blob, archivo_nombre, " &
                        "archivo_bytes, hash_sha256, usuario_id, usuario) VALUES(@emp, @tipo, @fecha, @hora, @lugar, " &
                        "@asunto, @asis, @ante, @des, @acu, @comp, @firmada, @blob, @nombre, @bytes, @hash, @uid, @usr)"
                End If
                Using cmd As New MySqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@emp", idEmpleadoActual)
                    cmd.Parameters.AddWithValue("@tipo", cboTipo.Text)
                    cmd.Parameters.AddWithValue("@fecha", dtpFecha.Value.Date)
                    cmd.Parameters.AddWithValue("@hora", dtpHora.Value.TimeOfDay)
                    ' TextoONulo stores blank optional fields as NULL, which the IFNULL(...,'')
                    ' calls in CargarMinuta turn back into empty text.
                    cmd.Parameters.AddWithValue("@lugar", TextoONulo(txtLugar.Text))
                    cmd.Parameters.AddWithValue("@asunto", txtAsunto.Text.Trim())
                    cmd.Parameters.AddWithValue("@asis", TextoONulo(txtAsistentes.Text))
                    cmd.Parameters.AddWithValue("@ante", TextoONulo(txtAntecedentes.Text))
                    cmd.Parameters.AddWithValue("@des", TextoONulo(txtDesarrollo.Text))
                    cmd.Parameters.AddWithValue("@acu", TextoONulo(txtAcuerdos.Text))
                    ' The commitment date is NULL when the box is unchecked, which is how
                    ' CargarMinuta decides the box's state.
                    cmd.Parameters.AddWithValue("@comp", If(chkCompromiso.Checked, CObj(dtpCompromiso.Value.Date), DBNull.Value))
                    cmd.Parameters.AddWithValue("@firmada", If(chkFirmada.Checked, 1, 0))
                    ' File parameters are added exactly when the SQL contains their placeholders:
                    ' always for an INSERT, and for an UPDATE only with a pending scan, where they
                    ' carry the bytes, name, length and hash.
                    If hayArchivo OrElse idMinutaSeleccionada = 0 Then
                        Dim pBlob As MySqlParameter = cmd.Parameters.Add("@blob", MySqlDbType.LongBlob)
                        pBlob.Value = If(hayArchivo, CObj(bytesFirmada), DBNull.Value)
                        cmd.Parameters.AddWithValue("@nombre", If(hayArchivo, CObj(nombreFirmada), DBNull.Value))
                        cmd.Parameters.AddWithValue("@bytes", If(hayArchivo, CObj(bytesFirmada.Length), DBNull.Value))
                        cmd.Parameters.AddWithValue("@hash", If(hayArchivo, HashBytes(bytesFirmada), DBNull.Value))
                    End If
                    ' A session user id of 0 or less is stored as NULL.
                    cmd.Parameters.AddWithValue("@uid", If(Sesion.UsuarioActualID > 0, CObj(Sesion.UsuarioActualID), DBNull.Value))
                    cmd.Parameters.AddWithValue("@usr", If(Sesion.NombreUsuarioActual, ""))
                    ' @id exists only in the UPDATE text, so it is added only in that case.
                    If idMinutaSeleccionada > 0 Then
                        cmd.Parameters.AddWithValue("@id", idMinutaSeleccionada)
                    End If
                    cmd.ExecuteNonQuery()
                    If idMinutaSeleccionada = 0 Then
                        ' After an INSERT, the generated id becomes the selected minute, so a
                        ' second Guardar updates this record instead of creating another.
                        idMinutaSeleccionada = CInt(cmd.LastInsertedId)
                    End If
                End Using
            End Using
            ' The pending scan is cleared only after a successful write; on an error the catch
            ' leaves it in place so the user can retry.
            bytesFirmada = Nothing
            nombreFirmada = ""
            ' The id is copied into a local before the reload, because reselecting the row raises
            ' SelectionChanged, which reloads the minute and rewrites the form state.
            idGuardado = idMinutaSeleccionada
            CargarTablero()
            SeleccionarEnTablero(idGuardado)
        Catch ex As Exception
            MessageBox.Show("Error al guardar la minuta: " & ex.Message, "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Setting CurrentCell on the matching row raises SelectionChanged, so the saved minute is read
    ''' back from the database into the panel.
    ''' </summary>
    Private Sub SeleccionarEnTablero(id As Integer)
        For Each fila As DataGridViewRow In dgv.Rows
            If Convert.ToInt32(fila.Cells("id").Value) = id Then
                fila.Selected = True
                dgv.CurrentCell = fila.Cells("fecha")
                Return
            End If
        Next
        ' Reached when no loaded row has the id, for example when the search text or the unsigned
        ' filter excludes the minute just saved.
        MessageBox.Show("La minuta se guardó, pero el filtro de arriba la deja fuera de la lista.", "Minutas",
            MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Trims the text and returns DBNull for Nothing, empty or whitespace-only input.
    ''' </summary>
    Private Function TextoONulo(valor As String) As Object
        Dim limpio As String = If(valor, "").Trim()
        If limpio = "" Then
            Return DBNull.Value
        Else
            Return limpio
        End If
    End Function

    ''' <summary>
    ''' Returns the SHA-256 digest as lowercase hex with the dashes removed: 32 bytes become 64
    ''' characters. Nothing or empty input, and any error, give NULL.
    ''' </summary>
    Private Function HashBytes(datos As Byte()) As Object
        Try
            If datos Is Nothing OrElse datos.Length = 0 Then Return DBNull.Value
            Using sha As SHA256 = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(datos)).Replace("-", "").ToLowerInvariant()
            End Using
        Catch
            Return DBNull.Value
        End Try
    End Function

    ''' <summary>
    ''' Reads the chosen file into memory as the pending scan; nothing reaches the database until
    ''' Guardar.
    ''' </summary>
    Private Sub btnAdjuntar_Click(sender As Object, e As EventArgs) Handles btnAdjuntar.Click
        Using dlg As New OpenFileDialog()
            dlg.Title = "Selecciona el escaneo de la minuta FIRMADA"
            dlg.Filter = "Documentos|*.pdf;*.jpg;*.jpeg;*.png;*.tif;*.tiff|Todos los archivos|*.*"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim info As New FileInfo(dlg.FileName)
                ' The size is checked from FileInfo before reading, so a file over the cap is
                ' never loaded; empty files are refused too.
                If info.Length > MaxBytesArchivo OrElse info.Length = 0 Then
                    ' For a 12,582,912-byte file the message reads 12 MB against a limit of
                    ' 10,485,760 bytes, shown as 10 MB.
                    MessageBox.Show("El archivo pesa " & CStr(Math.Round(info.Length / 1024 / 1024, 1)) &
                        " MB y el límite es " & CStr(MaxBytesArchivo \ 1024 \ 1024) & " MB." &
                        Environment.NewLine & Environment.NewLine &
                        "El escaneo se guarda DENTRO de la base, así que engorda el respaldo de la empresa. " &
                        "Escanéalo en blanco y negro o a menor resolución.", "Archivo demasiado grande",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                bytesFirmada = File.ReadAllBytes(dlg.FileName)
                nombreFirmada = Path.GetFileName(dlg.FileName)
                txtArchivo.Text = nombreFirmada & "  (" & CStr(Math.Round(info.Length / 1024, 0)) & " KB, se guardará al Guardar)"
                ' Attaching a signed scan marks the minute as signed.
                chkFirmada.Checked = True
            Catch ex As Exception
                ' A failed read leaves no pending bytes, so Guardar won't write a partial file.
                bytesFirmada = Nothing
                MessageBox.Show("No fue posible leer el archivo: " & ex.Message, "Minutas",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A pending, unsaved scan is shown first; otherwise the stored one is read from the database
    ''' for the selected minute.
    ''' </summary>
    Private Sub btnVerFirmada_Click(sender As Object, e As EventArgs) Handles btnVerFirmada.Click
        If bytesFirmada IsNot Nothing Then
            AbrirBytes(bytesFirmada, nombreFirmada)
            Return
        End If
        If idMinutaSeleccionada = 0 Then Return
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT archivo_blob, IFNULL(archivo_nombre,'minuta.pdf') FROM rh_minutas WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", idMinutaSeleccionada)
                    Using rd As MySqlDataReader = cmd.ExecuteReader()
                        If rd.Read() AndAlso Not IsDBNull(rd(0)) Then
                            Dim datos As Byte() = CType(rd(0), Byte())
                            Dim nombre As String = rd.GetString(1)
                            ' The reader is closed before the file is written to disk and the
                            ' viewer launched.
                            rd.Close()
                            AbrirBytes(datos, nombre)
                        Else
                            MessageBox.Show("Esta minuta todavía no tiene el escaneo firmado adjunto.", "Minutas",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No fue posible abrir el escaneo: " & ex.Message, "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the bytes to a temporary folder and opens them with the program Windows associates
    ''' with the extension.
    ''' </summary>
    Private Sub AbrirBytes(datos As Byte(), nombre As String)
        Try
            ' Whitespace-only names fall back to "minuta"; characters not allowed in file names
            ' are then replaced with "_", so "acta:3.pdf" becomes "acta_3.pdf".
            Dim limpio As String = If(String.IsNullOrWhiteSpace(nombre), "minuta", nombre)
            Dim ruta As String
            For Each ch As Char In Path.GetInvalidFileNameChars()
                limpio = limpio.Replace(ch, "_"c)
            Next
            Dim extension As String = Path.GetExtension(limpio).ToLowerInvariant()
            ' Only names whose extension is in this list are opened, because the shell picks the
            ' program from the extension; any other name is refused before anything is written.
            If Array.IndexOf(New String() {".pdf", ".jpg", ".jpeg", ".png", ".tif", ".tiff"}, extension) < 0 Then
                MessageBox.Show("Solo se pueden abrir escaneos en PDF o imagen (pdf, jpg, png, tif).", "Minutas",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Dim carpeta As String = Path.Combine(Path.GetTempPath(), "checador_minutas")
            ' CreateDirectory does nothing if the folder exists; a file with the same name there
            ' is overwritten by the write below.
            Directory.CreateDirectory(carpeta)
            ruta = Path.Combine(carpeta, limpio)
            File.WriteAllBytes(ruta, datos)
            ' UseShellExecute is set explicitly so the path is opened through the file association
            ' instead of being run as a program.
            Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("No fue posible abrir el archivo: " & ex.Message, "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Prints from what is on screen, not from the stored record, so unsaved edits appear on paper;
    ''' only the subject is required.
    ''' </summary>
    Private Sub btnImprimir_Click(sender As Object, e As EventArgs) Handles btnImprimir.Click
        If txtAsunto.Text.Trim() = "" Then
            MessageBox.Show("Captura al menos el asunto antes de imprimir.", "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Tipo decides the title: "ACTA ADMINISTRATIVA" prints as is, any other type as "MINUTA DE
        ' " plus the type, for example "MINUTA DE ENTREVISTA".
        Dim esActa As Boolean = cboTipo.Text = "ACTA ADMINISTRATIVA"
        Dim titulo As String = If(esActa, "ACTA ADMINISTRATIVA", "MINUTA DE " & cboTipo.Text)
        Dim datos As DatosTrabajadorImpresion = DatosTrabajadorImpresion.Obtener(idEmpleadoActual)
        Dim levanta As String = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
        Dim fechaHora As String = dtpFecha.Value.ToString("dd/MM/yyyy") & " " & dtpHora.Value.ToString("HH:mm")

        Dim formato As New FormatoImpreso(titulo)
        formato.NombreDocumento = titulo & " - " & nombreEmpleadoActual
        ' A minute not yet saved prints without a number, with a note that the folio is assigned
        ' on saving.
        formato.Folio = If(idMinutaSeleccionada > 0, "Folio " & idMinutaSeleccionada.ToString(), "Folio: se asigna al guardar")
        formato.Identificacion = "Trabajador: " & nombreEmpleadoActual & "    Fecha: " & fechaHora
        formato.AgregarGenerales(New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Trabajador", nombreEmpleadoActual),
            Tuple.Create("No. de empleado", datos.Numero),
            Tuple.Create("Puesto", datos.Puesto),
            Tuple.Create("Centro de trabajo", datos.Sucursal),
            Tuple.Create("Fecha de ingreso", datos.IngresoTexto),
            Tuple.Create("Antigüedad", datos.AntiguedadTexto),
            Tuple.Create("Fecha", dtpFecha.Value.ToString("dd/MM/yyyy")),
            Tuple.Create("Hora", dtpHora.Value.ToString("HH:mm")),
            Tuple.Create("Lugar", txtLugar.Text.Trim()),
            Tuple.Create("Levanta", levanta)})
        formato.AgregarCampo("Asunto", txtAsunto.Text.Trim())
        formato.AgregarSeccion("Quienes intervienen", txtAsistentes.Text.Trim())
        formato.AgregarSeccion("Antecedentes", txtAntecedentes.Text.Trim())
        ' For an administrative record the Desarrollo text is printed under the heading for facts;
        ' the other sections keep their names.
        formato.AgregarSeccion(If(esActa, "Hechos (modo, tiempo y lugar)", "Desarrollo"), txtDesarrollo.Text.Trim())
        formato.AgregarSeccion("Acuerdos", txtAcuerdos.Text.Trim())
        If chkCompromiso.Checked Then
            formato.AgregarCampo("Fecha de cumplimiento", dtpCompromiso.Value.ToString("dd/MM/yyyy"))
        End If
        If esActa Then
            ' Administrative records get five blank lines for the employee's own statement and,
            ' further down, a note on how a refusal to sign is recorded.
            formato.AgregarRenglonesParaEscribir("Manifestación del trabajador (lo que a su derecho convenga)", 5)
        End If
        formato.AgregarParrafo("Leído lo asentado por quienes en el presente documento intervienen, y estando de acuerdo con su contenido, lo firman de conformidad en la fecha y lugar señalados.")
        ' Signature blocks: the employee, the session user for the company, and two witnesses with
        ' blank names.
        formato.AgregarFirmas(New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Trabajador", nombreEmpleadoActual),
            Tuple.Create("Por la empresa", levanta),
            Tuple.Create("Testigo", ""),
            Tuple.Create("Testigo", "")})
        If esActa Then
            formato.AgregarNota("Si el trabajador se niega a firmar, se hace constar en este mismo documento con el nombre y la firma de los dos testigos: la negativa a firmar no invalida el acta, pero tiene que quedar asentada.")
        End If
        formato.AgregarNota("Se imprime en original para el expediente del trabajador y copia para el interesado. El documento firmado se escanea y se adjunta a este mismo registro con el botón ""Adjuntar...""")
        formato.VistaPrevia(Me)
    End Sub

    ''' <summary>
    ''' Soft delete: the row is kept and marked inactive with a reason, user and time, then the
    ''' action is logged.
    ''' </summary>
    Private Sub btnBaja_Click(sender As Object, e As EventArgs) Handles btnBaja.Click
        If idMinutaSeleccionada = 0 Then Return
        ' Without the "rhBajaExpediente" permission the user is told to correct and save instead.
        If Not Sesion.TienePermiso("rhBajaExpediente") Then
            MessageBox.Show("No tienes permiso para dar de baja minutas." & Environment.NewLine & Environment.NewLine &
                "Es un permiso reservado al proveedor del sistema, a propósito: una minuta no debe poder desaparecer por decisión de una sola persona." &
                Environment.NewLine & Environment.NewLine &
                "Si hay un error en el contenido, corrígelo y guarda: el historial no se pierde.", "Baja de minuta",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' InputBox returns an empty string when cancelled, so cancelling ends up in the "reason
        ' required" branch and nothing is changed.
        Dim motivo As String = InputBox("Motivo de la baja (obligatorio). Queda registrado con tu usuario y la fecha:" &
            Environment.NewLine & Environment.NewLine &
            "La minuta NO se borra: se marca como dada de baja y su contenido se conserva.", "Baja de minuta", "").Trim()
        If motivo = "" Then
            MessageBox.Show("La baja no se hizo: el motivo es obligatorio.", "Baja de minuta",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' The IFNULL(activo,1)=1 condition makes a repeated deactivation match no row, so
                ' the first reason, user and time are kept.
                Using cmd As New MySqlCommand("UPDATE rh_minutas SET activo=0, baja_motivo=@motivo, baja_usuario=@usr, " &
                    "baja_at=NOW(), updated_at=NOW() WHERE id=@id AND IFNULL(activo,1)=1", cn)
                    cmd.Parameters.AddWithValue("@motivo", motivo)
                    cmd.Parameters.AddWithValue("@usr", If(Sesion.NombreUsuarioActual, ""))
                    cmd.Parameters.AddWithValue("@id", idMinutaSeleccionada)
                    cmd.ExecuteNonQuery()
                End Using
                ' The log entry has its own Try, so a logging failure doesn't turn a completed
                ' deactivation into an error message.
                Try
                    modEstructuraTablas.AsegurarTabla(cn, "bitacora")
                    Using cmdBitacora As New MySqlCommand("INSERT INTO bitacora(usuario_id, usuario, accion, tabla, registro_id, descripcion) " &
                        "VALUES(@uid, @usr, 'BAJA_MINUTA', 'rh_minutas', @reg, @desc)", cn)
                        cmdBitacora.Parameters.Add("@uid", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CObj(Sesion.UsuarioActualID), DBNull.Value)
                        cmdBitacora.Parameters.Add("@usr", MySqlDbType.VarChar).Value = If(Sesion.NombreUsuarioActual, "")
                        cmdBitacora.Parameters.AddWithValue("@reg", idMinutaSeleccionada)
                        cmdBitacora.Parameters.Add("@desc", MySqlDbType.Text).Value = "Minuta id=" & CStr(idMinutaSeleccionada) &
                            " del empleado " & CStr(idEmpleadoActual) & " dada de baja. Motivo: " & motivo
                        cmdBitacora.ExecuteNonQuery()
                    End Using
                Catch
                    ' Si la bitácora falla, la baja ya quedó hecha.
                End Try
            End Using
            ' The capture panel is reset through the Cancel handler and the board reloaded; the
            ' minute no longer appears because the board query shows only active rows.
            btnCerrarCaptura_Click(Nothing, EventArgs.Empty)
            CargarTablero()
        Catch ex As Exception
            MessageBox.Show("Error al dar de baja la minuta: " & ex.Message, "Minutas",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
