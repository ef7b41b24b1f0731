' Windows form that loads attendance punches from time clocks into the MySQL table checadas, then
' pushes and pulls data with the VPS when the mobile option is on. Button1_Click runs the whole
' job. It first downloads cloud punches for cellular and ADMS clocks through VpsSyncService, then
' reads each network clock over the zkemkeeper SDK into listaBruta, saving the clock's user roster
' and photos along the way. ProcesarRegistros compares listaBruta against rows already stored and
' marks each punch as inserted, duplicate or error, and three grids show the clocks, the raw
' punches and those results. Button2_Click reruns the processing on the same listaBruta. The
' hidden grid columns usa_adms and tipo_checador, filled by CargarRelojes, decide which phase
' handles each clock.
Imports MySql.Data.MySqlClient

Public Class sincronizarRelojes

    ''' <summary>
    ''' One raw punch as the SDK returned it. IdReloj and Checador are copied from the clock's grid
    ''' row, not from the device, and EstadoBruto is always "LEIDO" when LeerRelojEnBruto builds it.
    ''' </summary>
    Private Class RegistroBruto
        Public Property IdReloj As Integer
        Public Property Checador As String
        Public Property NumeroChecada As String
        Public Property FechaHora As DateTime
        Public Property TipoMarca As Integer
        Public Property VerifyMode As Integer
        Public Property WorkCode As Integer
        Public Property EstadoBruto As String
    End Class

    ''' <summary>
    ''' One enrolled user from a clock's roster. LeerRelojEnBruto only adds users with a non-blank
    ''' PIN and stores Pin and Nombre trimmed, so Nombre is "" rather than Nothing when the device
    ''' gave no name.
    ''' </summary>
    Private Class UsuarioReloj
        Public Property Pin As String
        Public Property Nombre As String
        Public Property Habilitado As Boolean
    End Class

    ''' <summary>
    ''' Outcome of one raw punch after ProcesarRegistros. Resultado is "INSERTADO", "DUPLICADO" or
    ''' "ERROR", and that string drives the counters, the DataGridView3 filter and
    ''' ActualizarResumenGrid1. Mensaje holds the exception text on errors.
    ''' </summary>
    Private Class RegistroProcesado
        Public Property FechaHora As DateTime
        Public Property Checador As String
        Public Property NumeroChecada As String
        Public Property EmpleadoChecador As String
        Public Property EmpleadoHomologado As String
        Public Property TipoMarca As Integer
        Public Property Resultado As String
        Public Property Mensaje As String
    End Class

    ''' <summary>
    ''' Raw punches from the last SDK read. Button1_Click clears it at the start of every run, and
    ''' Button2_Click reprocesses it as it stands, so reprocessing is refused while it is empty.
    ''' </summary>
    Private listaBruta As New List(Of RegistroBruto)

    ''' <summary>
    ''' Order matters here. The ultima_sync column must exist before CargarRelojes selects it, and
    ''' the grid columns must exist before CargarRelojes adds rows by position.
    ''' </summary>
    Private Sub sincronizarRelojes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Button1.Text = "Leer y Sincronizar"
        Button2.Text = "Reprocesar"
        Label1.Text = "Listo."

        ' The "desde" date becomes fechaCorte in Button1_Click, so punches older than ten days are
        ' skipped by default. For example, a run on the 20th reads from the 10th at 00:00.
        dtpDesde.Value = Date.Today.AddDays(-10)
        dtpHasta.Value = Date.Today

        AsegurarColumnaUltimaSync()
        ConfigurarGrids()
        CargarRelojes()
    End Sub

    Private Sub AsegurarColumnaUltimaSync()
        Try
            Using conGlobal = ObtenerConexion()
                conGlobal.Open()
                ' AsegurarColumnaSiFalta gets the table, the column and the ALTER TABLE statement
                ' to apply for it. A failure here is only a warning, and the form keeps loading;
                ' the SELECT in CargarRelojes would then fail and report its own error.
                AsegurarColumnaSiFalta(conGlobal, "relojes", "ultima_sync",
                    "ALTER TABLE relojes ADD COLUMN ultima_sync DATETIME NULL")
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo agregar columna ultima_sync: " & ex.Message,
                            "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Every Rows.Add in this form passes values by position, so the order of the columns added
    ''' here must match the argument order at each Rows.Add call. All three grids are read-only and
    ''' single-select.
    ''' </summary>
    Private Sub ConfigurarGrids()
        DataGridView1.Columns.Clear()
        DataGridView1.AutoGenerateColumns = False
        DataGridView1.AllowUserToAddRows = False
        DataGridView1.AllowUserToDeleteRows = False
        DataGridView1.ReadOnly = True
        DataGridView1.RowHeadersVisible = False
        DataGridView1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridView1.MultiSelect = False
        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' Cells are later read by these column names (for example "estado", "nuevos", "ult_sync"),
        ' so renaming one breaks lookups in Button1_Click and ActualizarResumenGrid1.
        DataGridView1.Columns.Add("id", "ID")
        DataGridView1.Columns.Add("nombre", "Checador")
        DataGridView1.Columns.Add("ip", "IP / Modo")
        DataGridView1.Columns.Add("puerto", "Puerto")
        DataGridView1.Columns.Add("machine_number", "Machine")
        DataGridView1.Columns.Add("estado", "Estado")
        DataGridView1.Columns.Add("leidos", "Leídos")
        DataGridView1.Columns.Add("nuevos", "Nuevos")
        DataGridView1.Columns.Add("ult_sync", "Ult. Sync")
        ' These two hidden columns carry the clock's mode for the sync phases. usa_adms holds "1"
        ' or "0", and tipo_checador holds "CELULAR", "ADMS" or "RED".
        Dim colAdms As New DataGridViewTextBoxColumn()
        colAdms.Name = "usa_adms"
        colAdms.Visible = False
        DataGridView1.Columns.Add(colAdms)
        Dim colTipo As New DataGridViewTextBoxColumn()
        colTipo.Name = "tipo_checador"
        colTipo.Visible = False
        DataGridView1.Columns.Add(colTipo)

        DataGridView2.Columns.Clear()
        DataGridView2.AutoGenerateColumns = False
        DataGridView2.AllowUserToAddRows = False
        DataGridView2.AllowUserToDeleteRows = False
        DataGridView2.ReadOnly = True
        DataGridView2.RowHeadersVisible = False
        DataGridView2.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridView2.MultiSelect = False
        DataGridView2.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' Raw punch grid, filled during the SDK read phase with one row per record added to
        ' listaBruta.
        DataGridView2.Columns.Add("id_reloj", "ID Reloj")
        DataGridView2.Columns.Add("checador", "Checador")
        DataGridView2.Columns.Add("numero_checada", "id Empleado Checador")
        DataGridView2.Columns.Add("fecha_hora", "Fecha/Hora")
        DataGridView2.Columns.Add("tipo_marca", "Tipo Marca")
        DataGridView2.Columns.Add("verify_mode", "Verify")
        DataGridView2.Columns.Add("work_code", "WorkCode")
        DataGridView2.Columns.Add("estado_bruto", "Estado Bruto")

        DataGridView3.Columns.Clear()
        DataGridView3.AutoGenerateColumns = False
        DataGridView3.AllowUserToAddRows = False
        DataGridView3.AllowUserToDeleteRows = False
        DataGridView3.ReadOnly = True
        DataGridView3.RowHeadersVisible = False
        DataGridView3.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridView3.MultiSelect = False
        DataGridView3.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' Result grid. Only non-duplicate results are shown here, newest first.
        DataGridView3.Columns.Add("fecha_hora", "Fecha/Hora")
        DataGridView3.Columns.Add("checador", "Checador")
        DataGridView3.Columns.Add("numero_checada", "Id Empleado Checador")
        DataGridView3.Columns.Add("empleado_checador", "Empleado Checador")
        DataGridView3.Columns.Add("empleado_homologado", "Empleado Homologado")
        DataGridView3.Columns.Add("tipo_marca", "Tipo Marca")
        DataGridView3.Columns.Add("resultado", "Resultado")
        DataGridView3.Columns.Add("mensaje", "Mensaje")
    End Sub

    ''' <summary>
    ''' Rebuilds DataGridView1 from the active clocks, ordered by name. leidos and nuevos start at
    ''' 0, and any database error is shown in a message box, leaving the grid empty.
    ''' </summary>
    Private Sub CargarRelojes()
        DataGridView1.Rows.Clear()

        Try
            Using cn = ObtenerConexion()
                cn.Open()

                ' IFNULL gives defaults when the mode columns are null: no ADMS and tipo_checador
                ' 'RED'. A clock with neither flag set is therefore read over the SDK.
                Dim sqlRelojes As String =
                    "SELECT id, nombre, ip, puerto, machine_number, ultima_sync, " &
                    "IFNULL(usa_adms,0) AS usa_adms, " &
                    "IFNULL(tipo_checador,'RED') AS tipo_checador " &
                    "FROM relojes WHERE activo = 1 ORDER BY nombre"

                Using cmd As New MySqlCommand(sqlRelojes, cn)
                    Using rs As MySqlDataReader = cmd.ExecuteReader()
                        While rs.Read()
                            ' A null ultima_sync shows as "Nunca"; otherwise the stored time is
                            ' shown in short day/month/year form.
                            Dim ultimaSync As String =
                                If(IsDBNull(rs("ultima_sync")), "Nunca",
                                   Convert.ToDateTime(rs("ultima_sync")).ToString("dd/MM/yy HH:mm"))
                            Dim esADMS As Boolean = (Convert.ToInt32(rs("usa_adms")) = 1)
                            ' The comparison ignores case, so "celular" and "Celular" both count
                            ' as cellular clocks.
                            Dim esCelular As Boolean = String.Equals(Convert.ToString(rs("tipo_checador")), "CELULAR", StringComparison.OrdinalIgnoreCase)

                            ' Cellular takes precedence over ADMS in the display and in
                            ' tipo_checador. The usa_adms cell, however, still reflects the stored
                            ' flag, so a cellular clock can carry usa_adms "1".
                            DataGridView1.Rows.Add(
                                rs("id"),
                                rs("nombre").ToString(),
                                If(esCelular, "Celular (Cloud)", If(esADMS, "ADMS (Cloud)", rs("ip").ToString())),
                                rs("puerto").ToString(),
                                rs("machine_number").ToString(),
                                If(esCelular, "Celular", If(esADMS, "ADMS", "Pendiente")),
                                0,
                                0,
                                ultimaSync,
                                If(esADMS, "1", "0"),
                                If(esCelular, "CELULAR", If(esADMS, "ADMS", "RED")))
                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            MessageBox.Show("Error al cargar relojes: " & ex.Message,
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the full sync in order: cellular pull, ADMS pull, SDK read, processing, automatic
    ''' matching of enrolled users, summary, and the optional VPS push and pull. Both buttons stay
    ''' disabled until the Finally block, so a second run cannot start while one is active.
    ''' </summary>
    Private Async Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Button1.Enabled = False
        Button2.Enabled = False
        Cursor = Cursors.WaitCursor

        ' Each run starts clean. Earlier raw punches and results are discarded, so Button2
        ' afterwards reprocesses only this run's records.
        listaBruta.Clear()
        DataGridView2.Rows.Clear()
        DataGridView3.Rows.Clear()

        ' Only the date part of the picker is used, so the cut-off is midnight of the chosen day.
        Dim fechaCorte As Date = dtpDesde.Value.Date
        Dim totalNuevos As Integer = 0
        Dim totalDuplicados As Integer = 0
        Dim totalErrores As Integer = 0
        Dim totalEnrolados As Integer = 0
        Dim totalFotos As Integer = 0

        Try
            ' ==================================================
            ' 0) Descargar checadas de celular del VPS (cloud)
            ' ==================================================
            If (From f As DataGridViewRow In DataGridView1.Rows
                Where Convert.ToString(f.Cells("tipo_checador").Value) = "CELULAR").Any() Then
                ' Phase 0 runs only when at least one clock row is cellular. Application.DoEvents
                ' lets the label repaint before the download starts.
                Label1.Text = "Descargando checadas de celulares desde el VPS…"
                Application.DoEvents()
                Try
                    ' The pull runs on a worker thread, and its progress callback marshals each
                    ' message back to the UI thread through Me.Invoke, because the label cannot be
                    ' touched from the worker.
                    Dim resCel = Await Task.Run(Function()
                        Return VpsSyncService.PullChecadasCelular(
                            Sub(msg)
                                Me.Invoke(Sub()
                                              Label1.Text = msg
                                              Label1.Refresh()
                                          End Sub)
                            End Sub)
                    End Function)
                    For Each f As DataGridViewRow In DataGridView1.Rows
                        If Convert.ToString(f.Cells("tipo_checador").Value) <> "CELULAR" Then Continue For
                        ' One download serves every cellular row, so a single error marks all of
                        ' them "ERROR VPS".
                        If resCel.Errores.Count > 0 Then
                            f.Cells("estado").Value = "ERROR VPS"
                        Else
                            f.Cells("estado").Value = "Registro celular OK"
                            ' The cellular count is shown in the row but not added to totalNuevos,
                            ' so the final "Nuevos" total leaves it out.
                            f.Cells("nuevos").Value = resCel.CheckadasNuevas
                            f.Cells("ult_sync").Value = Date.Now.ToString("dd/MM/yy HH:mm")
                        End If
                    Next
                    If resCel.Errores.Count > 0 Then
                        MessageBox.Show("Error al descargar checadas de celular:" & Environment.NewLine &
                            resCel.Errores(0), "Celular", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                Catch exCelular As Exception
                    Label1.Text = "Error celular: " & exCelular.Message
                End Try
            End If

            ' ==================================================
            ' 1) Descargar checadas ADMS del VPS antes de leer SDK
            ' ==================================================
            Dim usaADMS As Boolean = (From f As DataGridViewRow In DataGridView1.Rows
                                      Where f.Cells("usa_adms").Value?.ToString() = "1" AndAlso Convert.ToString(f.Cells("tipo_checador").Value) <> "CELULAR").Any()
            ' The ADMS test excludes cellular rows explicitly because a cellular clock may still
            ' carry usa_adms "1" (see CargarRelojes).
            If usaADMS Then
                Label1.Text = "Descargando checadas ADMS desde el VPS…"
                Application.DoEvents()
                Try
                    Dim resAdms = Await Task.Run(Function()
                        Return VpsSyncService.PullChecadasAdms(
                            Sub(msg)
                                Me.Invoke(Sub()
                                              Label1.Text = msg
                                              Label1.Refresh()
                                          End Sub)
                            End Sub)
                    End Function)
                    ' Punches still waiting for a local employee are not counted as new. For
                    ' example, 12 new with 3 pending gives nuevosAdms = 9.
                    Dim nuevosAdms = resAdms.CheckadasNuevas - resAdms.CheckadasPendientesHomologar
                    For Each f As DataGridViewRow In DataGridView1.Rows
                        If f.Cells("usa_adms").Value?.ToString() = "1" AndAlso Convert.ToString(f.Cells("tipo_checador").Value) <> "CELULAR" Then
                            If resAdms.Errores.Count > 0 Then
                                f.Cells("estado").Value = "ERROR VPS"
                            Else
                                f.Cells("estado").Value = If(resAdms.CheckadasPendientesHomologar > 0,
                                    "ADMS OK (" & resAdms.CheckadasPendientesHomologar & " pendientes de alta)",
                                    "ADMS OK")
                                f.Cells("nuevos").Value = nuevosAdms
                                ' The same nuevosAdms is added to totalNuevos once for each ADMS
                                ' row that matches.
                                totalNuevos += nuevosAdms
                                f.Cells("ult_sync").Value = Date.Now.ToString("dd/MM/yy HH:mm")
                            End If
                        End If
                    Next
                    If resAdms.Errores.Count > 0 Then
                        MessageBox.Show("Error al descargar ADMS:" & Environment.NewLine &
                                        resAdms.Errores(0), "ADMS", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ElseIf resAdms.CheckadasPendientesHomologar > 0 Then
                        Label1.Text = resAdms.CheckadasPendientesHomologar &
                            " checada(s) ADMS de empleados aún no locales; se homologan al bajar del VPS…"
                    End If
                Catch exAdms As Exception
                    ' An exception from the pull marks every ADMS row "ERROR ADMS", while errors
                    ' reported inside the result give "ERROR VPS" above.
                    Label1.Text = "Error ADMS: " & exAdms.Message
                    For Each f As DataGridViewRow In DataGridView1.Rows
                        If f.Cells("usa_adms").Value?.ToString() = "1" AndAlso Convert.ToString(f.Cells("tipo_checador").Value) <> "CELULAR" Then
                            f.Cells("estado").Value = "ERROR ADMS"
                        End If
                    Next
                End Try
            End If

            ' ==================================================
            ' 2) Leer relojes SDK
            ' ==================================================
            For Each fila As DataGridViewRow In DataGridView1.Rows
                ' Rows handled by the cloud phases are skipped here; only "RED" clocks without the
                ' ADMS flag are read over the SDK.
                If fila.Cells("usa_adms").Value?.ToString() = "1" OrElse Convert.ToString(fila.Cells("tipo_checador").Value) = "CELULAR" Then Continue For

                Dim idReloj As Integer = Convert.ToInt32(fila.Cells("id").Value)
                Dim nombreReloj As String = fila.Cells("nombre").Value.ToString()
                Dim ip As String = fila.Cells("ip").Value.ToString()
                Dim puerto As Integer = Convert.ToInt32(fila.Cells("puerto").Value)
                Dim machine As Integer = Convert.ToInt32(fila.Cells("machine_number").Value)

                Dim cantidadLeida As Integer = 0
                Label1.Text = "Leyendo " & nombreReloj & "..."
                Application.DoEvents()

                ' Bajamos padrón + bitácora en UNA sola conexión SDK.
                Dim padron As New List(Of UsuarioReloj)()

                ' padron is filled by LeerRelojEnBruto on the worker thread and read here only
                ' after the Await returns, so the two threads never use it at the same time.
                Try
                    Dim registros = Await Task.Run(Function()
                        Return LeerRelojEnBruto(idReloj, nombreReloj, ip, puerto, machine, fechaCorte, padron)
                    End Function)

                    ' The roster can only be non-empty after a successful connection, so a clock
                    ' that did not answer never reaches the roster or photo steps.
                    If padron.Count > 0 Then
                        Try
                            ' Only rows newly created in empleadosch are counted; roster errors
                            ' are swallowed so the punches are still processed.
                            totalEnrolados += GuardarPadronDelReloj(idReloj, padron)
                        Catch
                            ' No bloquea la lectura de checadas
                        End Try
                        ' ---- FOTOS DEL CHECADOR ----
                        Label1.Text = "Bajando fotos de " & nombreReloj & "…"
                        Application.DoEvents()
                        ' Photos use a second SDK connection, opened after LeerRelojEnBruto has
                        ' disconnected.
                        Dim resFotos = Await Task.Run(Function()
                            Return BajarFotosDelReloj(idReloj, ip, puerto, machine)
                        End Function)
                        totalFotos += resFotos.Actualizadas
                    End If

                    ' Nothing means Connect_Net failed. An empty list instead means the clock
                    ' answered with no punches from fechaCorte on, and that row ends as "LEIDO"
                    ' with 0.
                    If registros Is Nothing Then
                        fila.Cells("estado").Value = "SIN CONEXION"
                        fila.Cells("leidos").Value = 0
                        fila.Cells("nuevos").Value = 0
                        Continue For
                    End If

                    cantidadLeida = registros.Count

                    ' Each raw record goes both into listaBruta for processing and into
                    ' DataGridView2 for display, in the order the device returned them.
                    For Each r As RegistroBruto In registros
                        listaBruta.Add(r)

                        DataGridView2.Rows.Add(
                            r.IdReloj,
                            r.Checador,
                            r.NumeroChecada,
                            r.FechaHora.ToString("dd/MM/yyyy HH:mm:ss"),
                            r.TipoMarca,
                            r.VerifyMode,
                            r.WorkCode,
                            r.EstadoBruto)
                    Next

                    fila.Cells("estado").Value = "LEIDO"
                    fila.Cells("leidos").Value = cantidadLeida
                    fila.Cells("nuevos").Value = 0

                Catch ex As Exception
                    Dim msg As String = ex.Message
                    ' Long exception texts are cut to 60 characters to fit the estado cell.
                    ' Because the cell then holds neither "LEIDO" nor "PROCESADO",
                    ' ActualizarResumenGrid1 leaves the row alone.
                    If msg.Length > 60 Then msg = msg.Substring(0, 60)
                    fila.Cells("estado").Value = msg
                    fila.Cells("leidos").Value = cantidadLeida
                    fila.Cells("nuevos").Value = 0
                End Try
            Next

            ' With no raw punches there is nothing to process. When ADMS ran, its own message
            ' already sits in the label, so it is not overwritten.
            If listaBruta.Count = 0 Then
                If usaADMS Then
                    ' ADMS ya procesó y mostró el resultado más arriba
                Else
                    Label1.Text = "Relojes sin conexion o sin registros nuevos."
                End If
            Else

                Label1.Text = "Procesando " & listaBruta.Count & " registros..."
                Application.DoEvents()

                ' ProcesarRegistros opens its own connection and runs on a worker thread; an
                ' exception from it lands in the outer Catch, which ends the run after a message.
                Dim lista = Await Task.Run(Function()
                    Return ProcesarRegistros(listaBruta)
                End Function)

                ' Duplicates are left out of the result grid and only counted, so the grid shows
                ' what was inserted or failed, newest first.
                For Each r In lista.Where(Function(x) x.Resultado <> "DUPLICADO").OrderByDescending(Function(x) x.FechaHora)
                    DataGridView3.Rows.Add(
                        r.FechaHora.ToString("dd/MM/yyyy HH:mm:ss"),
                        r.Checador,
                        r.NumeroChecada,
                        r.EmpleadoChecador,
                        r.EmpleadoHomologado,
                        r.TipoMarca,
                        r.Resultado,
                        r.Mensaje)
                Next

                ' totalNuevos already holds the ADMS count and now also gets the SDK inserts.
                For Each r As RegistroProcesado In lista
                    Select Case r.Resultado
                        Case "INSERTADO"
                            totalNuevos += 1
                        Case "DUPLICADO"
                            totalDuplicados += 1
                        Case "ERROR"
                            totalErrores += 1
                    End Select
                Next

                ' This overwrites estado, leidos and nuevos on every SDK row that was read; the
                ' ADMS and cellular rows and an unreachable or failed clock keep theirs. Rows with
                ' no punches in lista get 0.
                ActualizarResumenGrid1(lista)

                ' ultima_sync is stored only for clocks that gave punches in this run. Cellular
                ' rows have no entries in listaBruta, so they are passed over as well.
                For Each f As DataGridViewRow In DataGridView1.Rows
                    If f.Cells("usa_adms").Value?.ToString() = "1" Then Continue For
                    Dim idR As Integer = Convert.ToInt32(f.Cells("id").Value)
                    Dim regsReloj = listaBruta.Where(Function(r) r.IdReloj = idR).ToList()
                    If regsReloj.Count > 0 Then
                        ' The stored value is the newest punch time read, not the current time.
                        ' For example, if a clock's latest punch was 18:42 yesterday, ultima_sync
                        ' becomes that moment.
                        Dim ultima = regsReloj.Max(Function(r) r.FechaHora)
                        ActualizarUltimaSync(idR, ultima)
                        f.Cells("ult_sync").Value = ultima.ToString("dd/MM/yy HH:mm")
                    End If
                Next

            End If

            ' ==================================================
            ' Resolver enrolamientos sin homologar de forma automática
            ' (enlace por número → alta conservadora en sucursal
            '  sin ambigüedad; se omiten el resto)
            ' ==================================================
            Dim resumenHomolog As String = ResolverEnrolamientos()

            ' This label is set before the summary box; the VPS steps below may replace it with
            ' their own progress.
            Label1.Text = "Terminado — Nuevos: " & totalNuevos & "   Duplicados: " & totalDuplicados & "   Errores: " & totalErrores

            MessageBox.Show(
                "Sincronización terminada." & Environment.NewLine &
                "Leídos SDK:   " & listaBruta.Count & Environment.NewLine &
                "Insertados:   " & totalNuevos & Environment.NewLine &
                "Duplicados:   " & totalDuplicados & Environment.NewLine &
                "Errores:      " & totalErrores &
                If(totalEnrolados > 0, Environment.NewLine & "Enrolados nuevos en los relojes: " & totalEnrolados, "") &
                If(totalFotos > 0, Environment.NewLine & "Fotos bajadas del reloj: " & totalFotos, "") &
                resumenHomolog & ResumenPadron() & ResumenChecadasSinDueno(),
                "Sincronización", MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' ==================================================
            ' VPS Sync automático tras local
            ' ==================================================
            If Not EmpresaConfiguracion.MovilHabilitado() Then
                ' Without the mobile option the run ends here with the local totals.
                Label1.Text = "Terminado — Nuevos: " & totalNuevos & "   Duplicados: " & totalDuplicados & "   Errores: " & totalErrores
            Else

                ' The push happens before the pull, and each has its own Try, so a failed push
                ' still lets the pull run.
                Label1.Text = "Conectando con el VPS…"
                Application.DoEvents()
                Try
                    Dim resVps = Await Task.Run(Function()
                        Return VpsSyncService.PushVps(
                            Sub(msg)
                                Me.Invoke(Sub()
                                              Label1.Text = msg
                                              Label1.Refresh()
                                          End Sub)
                            End Sub)
                    End Function)
                    ' Only the first error goes to the label; the box lists them all.
                    If resVps.Errores.Count > 0 Then
                        Label1.Text = "VPS: " & resVps.Errores(0)
                        MessageBox.Show(String.Join(Environment.NewLine, resVps.Errores),
                                        "Error sincronización VPS", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else
                        Label1.Text = "VPS OK — Empleados: " & resVps.EmpleadosEnviados &
                                    "   Checadas: " & resVps.CheckadasEnviadas
                        MessageBox.Show(
                            "Sincronización VPS completada." & Environment.NewLine &
                            "Empleados subidos: " & resVps.EmpleadosEnviados & Environment.NewLine &
                            "Checadas subidas:  " & resVps.CheckadasEnviadas,
                            "VPS", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Catch exVps As Exception
                    Label1.Text = "Error VPS: " & exVps.Message
                    MessageBox.Show("Error al conectar con el VPS:" & Environment.NewLine &
                                    exVps.Message, "Error VPS", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

                Label1.Text = "Bajando del VPS…"
                Application.DoEvents()
                Try
                    Dim resPull = Await Task.Run(Function()
                        Return VpsSyncService.PullCompleto(
                            Sub(msg)
                                Me.Invoke(Sub()
                                              Label1.Text = msg
                                              Label1.Refresh()
                                          End Sub)
                            End Sub)
                    End Function)
                    ' The pull result is summarised in one line and used both in the label and in
                    ' the message box.
                    Dim resumen As String =
                        "Checadas móviles: " & resPull.CheckadasNuevas & "   Asistencia resuelta: " & resPull.ChecadasIntegradas &
                        "   Empleados: " & resPull.EmpleadosActualizados &
                        "   Fotos: " & resPull.FotosActualizadas & "   Sucursales: " & resPull.SucursalesActualizadas &
                        "   Checadores: " & resPull.ChecadoresActualizados
                    If resPull.Errores.Count > 0 Then
                        Label1.Text = "Bajada con avisos"
                        MessageBox.Show(
                            "Se bajó lo que se pudo:" & Environment.NewLine & resumen & Environment.NewLine & Environment.NewLine &
                            "Avisos:" & Environment.NewLine & String.Join(Environment.NewLine, resPull.Errores),
                            "Bajar del VPS", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else
                        Label1.Text = "Bajada OK — " & resumen
                        Dim avisoHomolog As String = ""
                        ' Punches that could not yet be assigned to an employee get an extra note;
                        ' per the text, they are integrated on a later sync once the employees are
                        ' matched.
                        If resPull.ChecadasIntegradasPendientes > 0 Then
                            avisoHomolog = Environment.NewLine & Environment.NewLine &
                                "Pendientes de homologar: " & resPull.ChecadasIntegradasPendientes & Environment.NewLine &
                                "Baja los empleados del checador y homológalos; en la próxima sincronización entran solas."
                        End If
                        MessageBox.Show(
                            "Bajada del VPS completada." & Environment.NewLine & Environment.NewLine & resumen & avisoHomolog,
                            "Bajar del VPS", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Catch exPull As Exception
                    Label1.Text = "Error al bajar: " & exPull.Message
                    MessageBox.Show("Error al bajar del VPS:" & Environment.NewLine & exPull.Message,
                                    "Bajar del VPS", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            End If

        Catch ex As Exception
            MessageBox.Show("Error al procesar registros: " & ex.Message,
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Always runs, even after an error, so the cursor and both buttons come back.
            Cursor = Cursors.Default
            Button1.Enabled = True
            Button2.Enabled = True
        End Try
    End Sub

    ' ============================================================
    ' Lee el padrón y la bitácora del reloj en UNA sola conexión
    ' SDK. Devuelve Nothing si no pudo conectar.
    ' El padrón solo se rellena cuando el SDK lo entregó; si
    ' viene vacío, no se toca nada.
    ' ============================================================
    Private Function LeerRelojEnBruto(idReloj As Integer, nombreReloj As String, ip As String,
                        puerto As Integer, machine As Integer, fechaCorte As Date,
                        padron As List(Of UsuarioReloj)) As List(Of RegistroBruto)

        ' Runs on a worker thread. Only the roster is returned through the padron argument; the
        ' punches come back as the function's value.
        Dim registros As New List(Of RegistroBruto)()
        Dim sdk As zkemkeeper.CZKEM = New zkemkeeper.CZKEMClass()

        Try
            ' An exception thrown by the SDK here is not caught in this function and reaches
            ' Button1_Click's per-clock Catch; the Finally still disconnects.
            If Not sdk.Connect_Net(ip, puerto) Then Return Nothing

            ' ---------- PADRÓN (opcional) ----------
            Try
                ' ReadAllUserID loads the roster into the SDK buffer, and SSR_GetAllUserInfo then
                ' returns one user per call until it reports False.
                If sdk.ReadAllUserID(machine) Then
                    Dim pinU As String = "", nombre As String = "", pass As String = ""
                    Dim privU As Integer = 0, habil As Boolean = False
                    While sdk.SSR_GetAllUserInfo(machine, pinU, nombre, pass, privU, habil)
                        If Not String.IsNullOrWhiteSpace(pinU) Then
                            padron.Add(New UsuarioReloj() With {
                                .Pin = pinU.Trim(), .Nombre = If(nombre, "").Trim(), .Habilitado = habil})
                        End If
                    End While
                End If
            Catch
                ' Sin padrón, seguimos con la bitácora
            End Try

            ' ---------- BITÁCORA ----------
            If Not sdk.ReadGeneralLogData(machine) Then Return registros

            ' If ReadGeneralLogData fails, the function returns the empty list, not Nothing, so
            ' the row is treated as read with zero punches. These variables are refilled through
            ' ByRef on each SSR_GetGeneralLogData call.
            Dim numeroChecada As String = ""
            Dim verificando As Integer = 0, anio As Integer = 0, mes As Integer = 0, dia As Integer = 0
            Dim hora As Integer = 0, minuto As Integer = 0, segundo As Integer = 0
            Dim workCodeNum As Integer = 0, tipoMarcaNum As Integer = 0

            While sdk.SSR_GetGeneralLogData(machine, numeroChecada, verificando,
                                            tipoMarcaNum, anio, mes, dia,
                                            hora, minuto, segundo, workCodeNum)
                Try
                    ' A device field outside valid date ranges makes the DateTime constructor
                    ' throw; the Catch below drops just that record.
                    Dim fecha As New DateTime(anio, mes, dia, hora, minuto, segundo)
                    ' Punches before fechaCorte are skipped one by one, because the device returns
                    ' its whole log.
                    If fecha < fechaCorte Then Continue While

                    registros.Add(New RegistroBruto() With {
                        .IdReloj = idReloj,
                        .Checador = nombreReloj,
                        .NumeroChecada = numeroChecada,
                        .FechaHora = fecha,
                        .TipoMarca = tipoMarcaNum,
                        .VerifyMode = verificando,
                        .WorkCode = workCodeNum,
                        .EstadoBruto = "LEIDO"
                    })
                Catch
                    ' Fecha inválida o registro defectuoso
                End Try
            End While

        Finally
            ' Disconnect errors are ignored so they cannot hide the result or an earlier
            ' exception.
            Try : sdk.Disconnect() : Catch : End Try
        End Try

        Return registros
    End Function

    ''' <summary>
    ''' Turns raw punches into results on one open connection. It loads the stored keys per clock,
    ''' inserts each unseen punch, then recalculates branch openings and matches unmatched clock
    ''' employees. Records that fail one by one become ERROR, while a failure outside that loop
    ''' propagates to the caller.
    ''' </summary>
    Private Function ProcesarRegistros(registros As List(Of RegistroBruto)) As List(Of RegistroProcesado)
        Dim lista As New List(Of RegistroProcesado)()

        Using cn = ObtenerConexion()
            cn.Open()

            ' Keys have the form clock|number|yyyyMMddHHmmss|mark and are compared as exact
            ' strings, so both sides must be formatted identically.
            Dim existentes As New HashSet(Of String)

            For Each idReloj In registros.Select(Function(r) r.IdReloj).Distinct().ToList()
                ' The stored rows are queried only within this clock's time span in the batch. For
                ' example, punches from 09/03 07:58 to 12/03 18:10 fetch just that inclusive range
                ' for that clock.
                Dim desdeR = registros.Where(Function(r) r.IdReloj = idReloj).Min(Function(r) r.FechaHora)
                Dim hastaR = registros.Where(Function(r) r.IdReloj = idReloj).Max(Function(r) r.FechaHora)

                Dim sqlCheck = "SELECT numero_checada, fecha_hora, IFNULL(tipo_marca,0) " &
                               "FROM checadas " &
                               "WHERE id_reloj = @rel AND fecha_hora BETWEEN @desde AND @hasta"

                Using cmdCheck As New MySqlCommand(sqlCheck, cn)
                    cmdCheck.Parameters.AddWithValue("@rel", idReloj)
                    cmdCheck.Parameters.AddWithValue("@desde", desdeR)
                    cmdCheck.Parameters.AddWithValue("@hasta", hastaR)
                    Using rs = cmdCheck.ExecuteReader()
                        While rs.Read()
                            existentes.Add(
                                idReloj & "|" &
                                rs(0).ToString() & "|" &
                                Convert.ToDateTime(rs(1)).ToString("yyyyMMddHHmmss") & "|" &
                                rs(2).ToString()
                            )
                        End While
                    End Using
                End Using
            Next

            ' Records are handled in listaBruta order, one query set per record.
            For Each r In registros
                ' Names are looked up before the insert, so a number seen for the first time shows
                ' "SIN NOMBRE" and "NO HOMOLOGADO" even though InsertarRegistro may create its
                ' mapping row moments later.
                Dim nombreEmpleadoCh = ObtenerNombreEmpleadoCh(cn, r.NumeroChecada, r.IdReloj)
                Dim empleadoHomologado = ObtenerNombreEmpleadoHomologado(cn, r.NumeroChecada, r.IdReloj)

                Dim pr As New RegistroProcesado() With {
                    .FechaHora = r.FechaHora,
                    .Checador = r.Checador,
                    .NumeroChecada = r.NumeroChecada,
                    .TipoMarca = r.TipoMarca,
                    .EmpleadoChecador = nombreEmpleadoCh,
                    .EmpleadoHomologado = empleadoHomologado
                }

                Try
                    ' This key must be built exactly like the keys loaded above: clock id, number,
                    ' time to the second, mark type. For example, clock 3, number "025", mark 0
                    ' gives "3|25|<yyyyMMddHHmmss>|0". The stored side reads numero_checada from a
                    ' column written through Convert.ToInt32, so a numeric device text is taken as
                    ' that integer too.
                    Dim numero As Integer
                    Dim clave As String = r.IdReloj & "|" & If(Integer.TryParse(r.NumeroChecada, numero), numero.ToString(), r.NumeroChecada) & "|" &
                                          r.FechaHora.ToString("yyyyMMddHHmmss") & "|" & r.TipoMarca

                    If existentes.Contains(clave) Then
                        pr.Resultado = "DUPLICADO"
                        pr.Mensaje = "Ya existe en checadas"
                        lista.Add(pr)
                        Continue For
                    End If

                    ' Any failure inside InsertarRegistro (no branch for the clock, a non-numeric
                    ' number, a database error) becomes an ERROR result with its message, and the
                    ' loop goes on.
                    InsertarRegistro(cn, r.NumeroChecada, r.FechaHora, r.IdReloj, r.TipoMarca)
                    ' Adding the key right after the insert makes a repeated identical punch in
                    ' the same batch come back as DUPLICADO instead of inserting twice.
                    existentes.Add(clave)

                    pr.Resultado = "INSERTADO"
                    pr.Mensaje = "Guardado correctamente"

                Catch ex As Exception
                    ' The key is not added on error, so a later identical record in the batch
                    ' tries to insert again.
                    pr.Resultado = "ERROR"
                    pr.Mensaje = ex.Message
                End Try

                lista.Add(pr)
            Next

            ' ==================================================
            ' RECALCULAR APERTURAS AUTOMÁTICO
            ' ==================================================
            If registros.Count > 0 Then
                ' The recalculation covers whole days, from the first to the last punch date in
                ' the batch, and runs even when every record was a duplicate.
                Dim desdeApert = registros.Min(Function(r) r.FechaHora.Date)
                Dim hastaApert = registros.Max(Function(r) r.FechaHora.Date)
                AperturasSucursalService.RecalcularAperturas(cn, desdeApert, hastaApert, True)
            End If

            ' ==================================================
            ' HOMOLOGAR empleadosch sin id_empleado_real
            ' ==================================================
            Try
                ' Failures while matching are ignored, so the results already built are still
                ' returned.
                VpsSyncService.HomologarEmpleadosChPorNumero(cn, Nothing)
            Catch
            End Try

        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Inserts one punch with the clock's branch. It tries to resolve the real employee first and
    ''' leaves id_empleado out of the column list when none is found, so that column takes its
    ''' database default.
    ''' </summary>
    Private Sub InsertarRegistro(cn As MySqlConnection,
                                 numeroChecada As String,
                                 fecha As DateTime,
                                 idReloj As Integer,
                                 tipoMarca As Integer)

        ' ObtenerSucursalReloj throws when the clock has no branch, so no punch from such a clock
        ' is inserted.
        Dim idSucursalReloj As Integer = ObtenerSucursalReloj(cn, idReloj)
        Dim idEmpReal = ObtenerIdEmpleadoReal(cn, numeroChecada, idReloj)

        Dim sql As String = ""

        ' Two statements rather than one with a null parameter: the employee column and its
        ' parameter are present only when an employee was found.
        If idEmpReal Is Nothing Then
            sql = "INSERT INTO checadas (numero_checada, fecha_hora, tipo_marca, " &
                  "id_reloj, id_sucursal_reloj, es_excepcion, fecha_descarga) " &
                  "VALUES (@numero_checada, @fecha_hora, @tipo_marca, " &
                  "@id_reloj, @id_sucursal_reloj, 0, NOW())"
        Else
            sql = "INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, tipo_marca, " &
                  "id_reloj, id_sucursal_reloj, es_excepcion, fecha_descarga) " &
                  "VALUES (@numero_checada, @id_empleado, @fecha_hora, @tipo_marca, " &
                  "@id_reloj, @id_sucursal_reloj, 0, NOW())"
        End If

        Using cmd As New MySqlCommand(sql, cn)
            ' The number is stored as an integer, so "025" is saved as 25, and a non-numeric
            ' number throws here. The duplicate key in ProcesarRegistros relies on this
            ' conversion.
            cmd.Parameters.AddWithValue("@numero_checada", Convert.ToInt32(numeroChecada))
            cmd.Parameters.AddWithValue("@fecha_hora", fecha)
            cmd.Parameters.AddWithValue("@tipo_marca", tipoMarca)
            cmd.Parameters.AddWithValue("@id_reloj", idReloj)
            cmd.Parameters.AddWithValue("@id_sucursal_reloj", idSucursalReloj)
            If idEmpReal IsNot Nothing Then
                cmd.Parameters.AddWithValue("@id_empleado", idEmpReal)
            End If
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the branch id of the clock and throws when the clock is missing or its branch is
    ''' null.
    ''' </summary>
    Private Function ObtenerSucursalReloj(cn As MySqlConnection, idReloj As Integer) As Integer
        Dim sql As String = "SELECT id_sucursal FROM relojes WHERE id = @id"
        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@id", idReloj)
            Dim val = cmd.ExecuteScalar()
            If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                Return Convert.ToInt32(val)
            End If
        End Using
        Throw New Exception("El reloj no tiene sucursal válida.")
    End Function

    ' ============================================================
    ' FOTOS DEL CHECADOR — se bajan con su propia conexión SDK.
    ' Si no conecta o algo falla, devuelve un resultado vacío;
    ' nada bloquea la sincronización.
    ' ============================================================
    Private Function BajarFotosDelReloj(idReloj As Integer, ip As String,
                                         puerto As Integer, machine As Integer) _
        As modFotosChecador.ResultadoFotos
        ' Any connection or download failure gives an empty ResultadoFotos, so Button1_Click adds
        ' nothing to totalFotos for that clock.
        Dim sdk As zkemkeeper.CZKEM = New zkemkeeper.CZKEMClass()
        Try
            If Not sdk.Connect_Net(ip, puerto) Then Return New modFotosChecador.ResultadoFotos()
            Return modFotosChecador.BajarFotos(sdk, idReloj, machine, True)
        Catch
            Return New modFotosChecador.ResultadoFotos()
        Finally
            Try : sdk.Disconnect() : Catch : End Try
        End Try
    End Function

    ' Guarda el padrón en empleadosch:
    '   - Si ya existe el número → actualiza el nombre (no toca fotos).
    '   - Si no existe → crea fila mínima.
    '   - Al final homologa los empleados huérfanos por número.
    Private Function GuardarPadronDelReloj(idReloj As Integer, padron As List(Of UsuarioReloj)) As Integer
        ' Returns how many empleadosch rows were created. Name updates are not counted, and the
        ' matching step at the end can throw to the caller, which ignores it.
        Dim nuevos As Integer = 0

        Using cn = ObtenerConexion()
            cn.Open()

            ' Resolver sucursal del reloj (para insertados nuevos)
            Dim sucVal As Object = DBNull.Value
            ' The branch is read once per roster. When the clock has none, new rows get a null
            ' id_sucursal.
            Using cmdSuc As New MySqlCommand(
                "SELECT id_sucursal FROM relojes WHERE id=@id LIMIT 1", cn)
                cmdSuc.Parameters.AddWithValue("@id", idReloj)
                Dim v = cmdSuc.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then sucVal = v
            End Using

            For Each u In padron
                Dim pinNum As Integer
                ' PINs that are not whole numbers are skipped, because empleadosch stores the
                ' number as an integer. For example, "0042" is saved as 42, while "A12" is
                ' ignored.
                If Not Integer.TryParse(u.Pin, pinNum) Then Continue For

                Dim existe As Boolean
                Using cmdEx As New MySqlCommand(
                    "SELECT COUNT(*) FROM empleadosch " &
                    "WHERE id_reloj_origen=@rel AND numero_checada=@pin", cn)
                    cmdEx.Parameters.AddWithValue("@rel", idReloj)
                    cmdEx.Parameters.AddWithValue("@pin", pinNum)
                    ' The existence test is per clock, so the same PIN on two clocks gives two
                    ' separate empleadosch rows.
                    existe = Convert.ToInt32(cmdEx.ExecuteScalar()) > 0
                End Using

                If existe Then
                    ' An empty device name never overwrites a stored one, and in that case
                    ' fecha_sync is not refreshed either.
                    If u.Nombre <> "" Then
                        Using cmdUp As New MySqlCommand(
                            "UPDATE empleadosch SET nombre=@nom, fecha_sync=NOW() " &
                            "WHERE id_reloj_origen=@rel AND numero_checada=@pin", cn)
                            cmdUp.Parameters.AddWithValue("@nom", u.Nombre)
                            cmdUp.Parameters.AddWithValue("@rel", idReloj)
                            cmdUp.Parameters.AddWithValue("@pin", pinNum)
                            cmdUp.ExecuteNonQuery()
                        End Using
                    End If
                Else
                    Using cmdIns As New MySqlCommand(
                        "INSERT INTO empleadosch " &
                        "(numero_checada, nombre, id_sucursal, activo, id_reloj_origen, fecha_sync) " &
                        "VALUES (@pin, @nom, @suc, @act, @rel, NOW())", cn)
                        cmdIns.Parameters.AddWithValue("@pin", pinNum)
                        ' New users with no name get "SIN NOMBRE", and the device's enabled flag
                        ' becomes activo 1 or 0.
                        cmdIns.Parameters.AddWithValue("@nom", If(u.Nombre = "", "SIN NOMBRE", u.Nombre))
                        cmdIns.Parameters.AddWithValue("@suc", sucVal)
                        cmdIns.Parameters.AddWithValue("@act", If(u.Habilitado, 1, 0))
                        cmdIns.Parameters.AddWithValue("@rel", idReloj)
                        cmdIns.ExecuteNonQuery()
                    End Using
                    nuevos += 1
                End If
            Next

            ' Homologar empleadosch huérfanos por número.
            VpsSyncService.HomologarEmpleadosChPorNumero(cn, Nothing)
        End Using

        Return nuevos
    End Function

    ' Resuelve los enrolamientos sin homologar al cerrar la
    ' sincronización y arma el texto del resumen.
    Private Function ResolverEnrolamientos() As String
        ' Uses its own connection. Any exception yields "", so the summary box simply leaves this
        ' section out.
        Try
            Dim r As modHomologacionAutomatica.Resultado
            Using cn = ObtenerConexion()
                cn.Open()
                r = modHomologacionAutomatica.Resolver(cn)
            End Using

            Dim txt As String = ""
            ' HuboAlgo gates the counts block, but the released-references, decisions and
            ' unresolved sections below are checked on their own.
            If r.HuboAlgo Then
                txt &= Environment.NewLine & Environment.NewLine &
                       "EMPLEADOS DEL RELOJ, RESUELTOS SOLOS:" & Environment.NewLine &
                       "   • Enlazados con su ficha: " & r.Enlazados & Environment.NewLine &
                       "   • Dados de alta: " & r.Altas & Environment.NewLine &
                       "   • Checadas devueltas a su dueño: " & r.ChecadasRecuperadas
                If r.Altas > 0 Then
                    txt &= Environment.NewLine &
                           "   A los dados de alta les falta sueldo, puesto y periodo: se completan en Empleados."
                End If
            End If
            If r.ReferenciasSoltadas > 0 Then
                txt &= Environment.NewLine & Environment.NewLine &
                       "SE SOLTARON " & r.ReferenciasSoltadas & " REFERENCIAS A EMPLEADOS BORRADOS." & Environment.NewLine &
                       "   Colgaban de fichas que ya no existen, así que ni salían en reportes ni contaban" & Environment.NewLine &
                       "   como pendientes. Ahora vuelven a estar disponibles y se les busca dueño."
            End If
            ' Lists are capped at ten entries in the message, with a note giving the full count
            ' when more exist.
            If r.Decisiones.Count > 0 Then
                txt &= Environment.NewLine & Environment.NewLine &
                       "DOS RELOJES LO ESCRIBIERON DISTINTO Y SE TOMÓ COMO UNA SOLA PERSONA:" & Environment.NewLine &
                       String.Join(Environment.NewLine, r.Decisiones.Take(10).Select(Function(d) "   • " & d))
                If r.Decisiones.Count > 10 Then
                    txt &= Environment.NewLine & "   (se listan los primeros 10 de " & r.Decisiones.Count & ")"
                End If
            End If
            ' Only the first ten unresolved entries are listed, and the note adds no total beyond
            ' the count in the heading.
            If r.SinResolver.Count > 0 Then
                txt &= Environment.NewLine & Environment.NewLine &
                       "ENROLADOS QUE NADIE PUEDE RESOLVER SOLO: " & r.SinResolver.Count & Environment.NewLine &
                       "Captura el número en la ficha del empleado y al guardar se enlaza." & Environment.NewLine &
                       String.Join(Environment.NewLine, r.SinResolver.Take(10).Select(Function(s) "   • " & s))
                If r.SinResolver.Count > 10 Then
                    txt &= Environment.NewLine & "   (se listan los primeros 10)"
                End If
            End If
            Return txt
        Catch
            Return ""
        End Try
    End Function

    ' Resumen de relojes activos (sin ADMS) cuyo padrón no se ha
    ' sincronizado hoy. Solo lectura; no bloquea.
    Private Function ResumenPadron() As String
        Dim resultado As String = ""
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                ' The LEFT JOIN keeps clocks with no roster rows, whose MAX is null and shows as
                ' "nunca". A clock is listed when its newest fecha_sync is not from today. That
                ' timestamp moves only when a row for the clock is inserted or its name is
                ' updated.
                Dim retrasados As New List(Of String)()
                Using cmd As New MySqlCommand(
                    "SELECT r.nombre, MAX(ech.fecha_sync) AS ultimo " &
                    "FROM relojes r " &
                    "LEFT JOIN empleadosch ech ON ech.id_reloj_origen = r.id " &
                    "WHERE IFNULL(r.activo,1) = 1 AND IFNULL(r.usa_adms,0) = 0 " &
                    "GROUP BY r.id, r.nombre " &
                    "HAVING ultimo IS NULL OR DATE(ultimo) < CURDATE() " &
                    "ORDER BY r.nombre", cn)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            Dim ultimo As String = If(IsDBNull(rd("ultimo")), "nunca",
                                Convert.ToDateTime(rd("ultimo")).ToString("dd/MM/yyyy"))
                            retrasados.Add("   • " & rd("nombre").ToString() & " — último padrón: " & ultimo)
                        End While
                    End Using
                End Using
                ' Nothing is appended when every roster is current, and any database error leaves
                ' the result empty.
                If retrasados.Count > 0 Then
                    resultado = resultado & Environment.NewLine & Environment.NewLine &
                           "RELOJES QUE NO ENTREGARON SU PADRÓN AHORA:" & Environment.NewLine &
                           String.Join(Environment.NewLine, retrasados) & Environment.NewLine &
                           "De esos equipos no llega gente nueva ni sus fotos, aunque estén enrolados en el aparato."
                End If
            End Using
        Catch
        End Try
        Return resultado
    End Function

    ' Resumen de checadas guardadas sin id_empleado (números sin
    ' dueño). Solo lectura; no bloquea.
    Private Function ResumenChecadasSinDueno() As String
        ' Groups unowned punches by number and clock, largest groups first. n sums every group,
        ' while only the first ten groups are listed by line.
        Try
            Dim lineas As New List(Of String)()
            Dim n As Integer = 0
            Using cn = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand(
                    "SELECT c.numero_checada, IFNULL(r.nombre,'?') AS reloj, " &
                    "COUNT(*) AS n, MAX(c.fecha_hora) AS ult " &
                    "FROM checadas c LEFT JOIN relojes r ON r.id = c.id_reloj " &
                    "WHERE c.id_empleado IS NULL " &
                    "GROUP BY c.numero_checada, r.nombre " &
                    "ORDER BY n DESC", cn)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            ' The total covers all groups, not just the ten that are listed.
                            n += Convert.ToInt32(rd("n"))
                            If lineas.Count < 10 Then
                                lineas.Add("   • Número " & rd("numero_checada").ToString() &
                                    " en " & rd("reloj").ToString() &
                                    " — " & rd("n").ToString() & " checada(s), última " &
                                    Convert.ToDateTime(rd("ult")).ToString("dd/MM/yyyy"))
                            End If
                        End While
                    End Using
                End Using
            End Using
            If n = 0 Then Return ""
            Dim txt As String = Environment.NewLine & Environment.NewLine &
                   "SIN DUEÑO: " & n & " checada(s) de números que no son de nadie." & Environment.NewLine &
                   "Captura ese número en la ficha del empleado (y deja la casilla ""Checa"" encendida); al guardar se le devuelven solas." & Environment.NewLine &
                   String.Join(Environment.NewLine, lineas)
            ' The note is added whenever ten lines were listed, which includes the case of exactly
            ' ten groups.
            If n > 0 AndAlso lineas.Count = 10 Then txt &= Environment.NewLine & "   (se listan los 10 números con más checadas)"
            Return txt
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the real employee id as a boxed Integer, or Nothing. A mapping is only honoured if
    ''' its employee still exists in empleadosreal; otherwise the code falls back to an active
    ''' employee whose numero_empleado equals the punch number. Either way it makes sure a mapping
    ''' row exists for this clock and number.
    ''' </summary>
    Private Function ObtenerIdEmpleadoReal(cn As MySqlConnection, numeroChecada As String, idReloj As Integer) As Object

        ' 1) Mapeo existente por reloj
        Dim sql As String = "SELECT ech.id_empleado_real " &
                            "FROM empleadosch ech " &
                            "INNER JOIN empleadosreal er ON er.id = ech.id_empleado_real " &
                            "WHERE TRIM(ech.numero_checada) = TRIM(@numero_checada) " &
                            "AND ech.id_reloj_origen = @id_reloj " &
                            "LIMIT 1"

        ' The INNER JOIN drops mappings that point to a deleted employee, so those fall through to
        ' the direct lookup below.
        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@numero_checada", numeroChecada)
            cmd.Parameters.AddWithValue("@id_reloj", idReloj)
            Dim valor = cmd.ExecuteScalar()
            If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then
                Return Convert.ToInt32(valor)
            End If
        End Using

        ' 2) Homologación directa por numero_checada
        Dim idRealDirecto = ObtenerIdRealPorNumeroEmpleado(cn, numeroChecada)

        ' 3) Asegurar el mapeo en empleadosch (con o sin empleado)
        AsegurarMapeoEmpleadoCh(cn, numeroChecada, idReloj, idRealDirecto)

        ' This may be Nothing, in which case InsertarRegistro stores the punch without an
        ' employee.
        Return idRealDirecto
    End Function

    ''' <summary>
    ''' Matches only active employees (a null activo counts as active), comparing trimmed text, and
    ''' takes the first row found.
    ''' </summary>
    Private Function ObtenerIdRealPorNumeroEmpleado(cn As MySqlConnection, numeroEmpleado As String) As Object
        Using cmd As New MySqlCommand(
            "SELECT id FROM empleadosreal WHERE TRIM(numero_empleado)=TRIM(@n) AND IFNULL(activo,1)=1 LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@n", numeroEmpleado)
            Dim val = cmd.ExecuteScalar()
            If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                Return Convert.ToInt32(val)
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates or completes the empleadosch row for a clock and number; non-numeric numbers are
    ''' ignored.
    ''' </summary>
    Private Sub AsegurarMapeoEmpleadoCh(cn As MySqlConnection, numeroChecada As String, idReloj As Integer, idEmpleadoReal As Object)

        Dim numeroCh As Integer
        ' The number is parsed from the trimmed text, so " 25 " maps to 25.
        If Not Integer.TryParse(numeroChecada.Trim(), numeroCh) Then Exit Sub

        Dim existe As Boolean
        Using cmdEx As New MySqlCommand(
            "SELECT COUNT(*) FROM empleadosch WHERE id_reloj_origen=@rel AND numero_checada=@pin", cn)
            cmdEx.Parameters.AddWithValue("@rel", idReloj)
            cmdEx.Parameters.AddWithValue("@pin", numeroCh)
            existe = Convert.ToInt32(cmdEx.ExecuteScalar()) > 0
        End Using

        ' An existing row is only linked when it has no employee yet, so a row already linked to
        ' someone else is never overwritten.
        If existe Then
            ' Ya hay un mapeo previo sin homologar: enlazar al empleado si lo hay
            If idEmpleadoReal IsNot Nothing Then
                Using cmdUp As New MySqlCommand(
                    "UPDATE empleadosch SET id_empleado_real=@emp " &
                    "WHERE id_reloj_origen=@rel AND numero_checada=@pin AND id_empleado_real IS NULL", cn)
                    cmdUp.Parameters.AddWithValue("@emp", idEmpleadoReal)
                    cmdUp.Parameters.AddWithValue("@rel", idReloj)
                    cmdUp.Parameters.AddWithValue("@pin", numeroCh)
                    cmdUp.ExecuteNonQuery()
                End Using
            End If
        Else
            ' No hay mapeo: crear fila (nombre genérico si no hay empleado)
            Dim nombre As String = "Checador"
            ' Defaults for a number nobody owns: the name "Checador" and no branch. Both are
            ' replaced from the employee record when one was found.
            Dim sucVal As Object = DBNull.Value

            If idEmpleadoReal IsNot Nothing Then
                Using cmdN As New MySqlCommand(
                    "SELECT TRIM(CONCAT(IFNULL(nombre,''),' ',IFNULL(apellido,''))), id_sucursal " &
                    "FROM empleadosreal WHERE id=@id LIMIT 1", cn)
                    cmdN.Parameters.AddWithValue("@id", idEmpleadoReal)
                    Using rd = cmdN.ExecuteReader()
                        ' A blank full name keeps "Checador", and a null branch stays null.
                        If rd.Read() Then
                            Dim nomBD As String = rd(0).ToString().Trim()
                            If nomBD <> "" Then nombre = nomBD
                            sucVal = If(IsDBNull(rd(1)), DBNull.Value, rd(1))
                        End If
                    End Using
                End Using
            End If

            Using cmdIns As New MySqlCommand(
                "INSERT INTO empleadosch " &
                "(numero_checada, nombre, id_sucursal, activo, id_reloj_origen, id_empleado_real, fecha_sync) " &
                "VALUES (@pin, @nom, @suc, 1, @rel, @emp, NOW())", cn)
                cmdIns.Parameters.AddWithValue("@pin", numeroCh)
                cmdIns.Parameters.AddWithValue("@nom", nombre)
                cmdIns.Parameters.AddWithValue("@suc", sucVal)
                cmdIns.Parameters.AddWithValue("@rel", idReloj)
                ' The DirectCast to Object lets If() return either DBNull or the boxed id from the
                ' same expression.
                cmdIns.Parameters.AddWithValue("@emp", If(idEmpleadoReal Is Nothing, DirectCast(DBNull.Value, Object), DirectCast(idEmpleadoReal, Object)))
                cmdIns.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Display name from the clock's own roster. It returns "SIN NOMBRE" when this clock has no row
    ''' for the number.
    ''' </summary>
    Private Function ObtenerNombreEmpleadoCh(cn As MySqlConnection, numeroChecada As String, idReloj As Integer) As String
        Dim sql As String = "SELECT nombre FROM empleadosch " &
                            "WHERE TRIM(numero_checada) = TRIM(@numero_checada) " &
                            "AND id_reloj_origen = @id_reloj LIMIT 1"
        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@numero_checada", numeroChecada)
            cmd.Parameters.AddWithValue("@id_reloj", idReloj)
            Dim val = cmd.ExecuteScalar()
            If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                Return val.ToString()
            End If
        End Using
        Return "SIN NOMBRE"
    End Function

    ''' <summary>
    ''' Display name of the real employee linked to this clock and number, or "NO HOMOLOGADO" when
    ''' there is no link or the linked employee no longer exists.
    ''' </summary>
    Private Function ObtenerNombreEmpleadoHomologado(cn As MySqlConnection,
                                                     numeroChecada As String,
                                                     idReloj As Integer) As String

        ' A null apellido gives just the nombre, because CONCAT with NULL yields NULL and IFNULL
        ' turns that into "".
        Dim sql As String = "SELECT TRIM(CONCAT(er.nombre, IFNULL(CONCAT(' ', er.apellido), ''))) " &
                            "FROM empleadosch ech " &
                            "INNER JOIN empleadosreal er ON er.id = ech.id_empleado_real " &
                            "WHERE TRIM(ech.numero_checada) = TRIM(@numero_checada) " &
                            "AND ech.id_reloj_origen = @id_reloj LIMIT 1"

        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@numero_checada", numeroChecada)
            cmd.Parameters.AddWithValue("@id_reloj", idReloj)
            Dim val = cmd.ExecuteScalar()
            If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                Return val.ToString()
            End If
        End Using

        Return "NO HOMOLOGADO"
    End Function

    ''' <summary>
    ''' Stores the newest punch time for a clock. Errors are swallowed, so the grid may show a time
    ''' that was not saved.
    ''' </summary>
    Private Sub ActualizarUltimaSync(idReloj As Integer, fechaMax As DateTime)
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand(
                    "UPDATE relojes SET ultima_sync=@f WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@f", fechaMax)
                    cmd.Parameters.AddWithValue("@id", idReloj)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes leidos and nuevos per clock from a result list, keyed by the clock's display
    ''' name. leidos counts every result, duplicates and errors included.
    ''' </summary>
    Private Sub ActualizarResumenGrid1(resultados As List(Of RegistroProcesado))
        Dim leidosPorReloj As New Dictionary(Of String, Integer)
        Dim nuevosPorReloj As New Dictionary(Of String, Integer)

        For Each r In resultados
            ' For example, three results for "Entrada" (two INSERTADO and one DUPLICADO) give
            ' leidos 3 and nuevos 2.
            If Not leidosPorReloj.ContainsKey(r.Checador) Then leidosPorReloj(r.Checador) = 0
            leidosPorReloj(r.Checador) += 1

            If r.Resultado = "INSERTADO" Then
                If Not nuevosPorReloj.ContainsKey(r.Checador) Then nuevosPorReloj(r.Checador) = 0
                nuevosPorReloj(r.Checador) += 1
            End If
        Next

        For Each fila As DataGridViewRow In DataGridView1.Rows
            ' Only clocks read over the SDK are processed here. A clock that did not answer or
            ' failed, and the ADMS and cellular rows, keep the state and counts set above.
            Dim estado As String = Convert.ToString(fila.Cells("estado").Value)
            If estado <> "LEIDO" AndAlso estado <> "PROCESADO" Then Continue For
            Dim nombre As String = fila.Cells("nombre").Value.ToString()
            If leidosPorReloj.ContainsKey(nombre) Then
                fila.Cells("leidos").Value = leidosPorReloj(nombre)
            Else
                fila.Cells("leidos").Value = 0
            End If
            If nuevosPorReloj.ContainsKey(nombre) Then
                fila.Cells("nuevos").Value = nuevosPorReloj(nombre)
            Else
                fila.Cells("nuevos").Value = 0
            End If
            ' Marking the row "PROCESADO" lets a later Button2 run refresh it again, since both
            ' states pass the filter above.
            fila.Cells("estado").Value = "PROCESADO"
        Next
    End Sub

    ''' <summary>
    ''' Reprocesses the raw punches kept from the last read, without touching the clocks or the VPS.
    ''' Punches stored by the earlier pass come back as DUPLICADO, and ultima_sync is not updated
    ''' here.
    ''' </summary>
    Private Async Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If listaBruta.Count = 0 Then
            MessageBox.Show("Primero debes leer los relojes.", "Aviso",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Button1.Enabled = False
        Button2.Enabled = False
        Cursor = Cursors.WaitCursor

        DataGridView3.Rows.Clear()

        Try
            ' Runs on a worker thread, as in Button1_Click; listaBruta is not changed while both
            ' buttons are disabled.
            Dim lista = Await Task.Run(Function()
                Return ProcesarRegistros(listaBruta)
            End Function)

            Dim insertados As Integer = 0
            Dim duplicados As Integer = 0
            Dim errores As Integer = 0

            For Each r In lista.Where(Function(x) x.Resultado <> "DUPLICADO").OrderByDescending(Function(x) x.FechaHora)
                DataGridView3.Rows.Add(
                    r.FechaHora.ToString("dd/MM/yyyy HH:mm:ss"),
                    r.Checador,
                    r.NumeroChecada,
                    r.EmpleadoChecador,
                    r.EmpleadoHomologado,
                    r.TipoMarca,
                    r.Resultado,
                    r.Mensaje)
            Next

            For Each r In lista
                Select Case r.Resultado
                    Case "INSERTADO" : insertados += 1
                    Case "DUPLICADO" : duplicados += 1
                    Case "ERROR" : errores += 1
                End Select
            Next

            ActualizarResumenGrid1(lista)

            Label1.Text = "Procesamiento terminado."
            MessageBox.Show(
                "Proceso terminado." & Environment.NewLine &
                "Insertados: " & insertados & Environment.NewLine &
                "Duplicados: " & duplicados & Environment.NewLine &
                "Errores: " & errores,
                "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("Error al procesar registros: " & ex.Message,
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
            Button1.Enabled = True
            Button2.Enabled = True
        End Try
    End Sub

End Class
