' A Windows form that finds the payroll week holding the picked date, queries the cashier bonus
' week tied to it, and shows one summary row per cashier with the selected cashier's shifts
' underneath. From there the user can link cashiers to employees, mark shifts whose shortage is
' not the cashier's, export to Excel and send the ticked cashiers to payroll. A successful query
' stores the report in informe, with the week and branch it was run for, and Excel and sending
' reuse those saved values rather than the current controls. PintarResumen redraws the summary
' from informe plus the links loaded by CargarVinculos, then calls PintarDetalle, with pintando
' silencing grid events meanwhile.
Imports ClosedXML.Excel
Imports MySql.Data.MySqlClient

Partial Public Class frmBonoCajeros

    ' Día en que empieza la semana de nómina.
    Private diaInicioNomina As Integer = 1

    ' Para no entrar en ciclo cuando la pantalla acomoda el día al inicio del periodo.
    Private ajustandoFecha As Boolean

    ''' <summary>
    ''' Stays Nothing until a query succeeds and is reset to Nothing when one fails; the Excel,
    ''' apply and linking paths all check it before doing anything.
    ''' </summary>
    Private informe As InformeBono
    ' La semana por la que se consultó, para que el Excel lleve el nombre correcto.
    Private consultadoIni As Date, consultadoFin As Date

    ' Por qué sucursal se consultó. "" significa todas.
    Private consultadoSuc As String = ""

    ' Cajera de Kepler -> empleado del sistema.
    Private vinculos As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Employee id to "first last" name, cleared and refilled by every CargarVinculos call;
    ''' empleado ids missing here show as "(empleado N)".
    ''' </summary>
    Private ReadOnly nombresEmpleado As New Dictionary(Of Integer, String)

    ' Durante el pintado no hay que reaccionar a los cambios de celda.
    Private pintando As Boolean

#Region "Construcción de la pantalla"

    Private Sub frmBonoCajeros_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = "Kepler · Bono de cajeros"
        ClientSize = New Size(1240, 740)
        MinimumSize = New Size(960, 580)
        ' Needed so F9 reaches frmBonoCajeros_KeyDown while the summary grid has focus.
        KeyPreview = True

        ' Reads the database once, so a change to branch start days needs the form reopened.
        diaInicioNomina = LeerDiaInicioNomina()

        lblNominaFin.Location = New Point(196, 17)
        lblNominaFin.AutoSize = True
        lblBono.Location = New Point(672, 17)
        lblBono.AutoSize = True

        Etiqueta("Nómina", 12, 17)
        ' The picker starts on the second date UltimaSemanaCerrada gives for today;
        ' dtpNomina_ValueChanged then snaps it to the start of its payroll week.
        Fecha(dtpNomina, 70, UltimaSemanaCerrada(Date.Today).Item2)

        Etiqueta("Sucursal", 300, 17)
        cboSucursal.Location = New Point(362, 13)
        cboSucursal.Width = 90
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        cboSucursal.Items.Add("Todas")
        cboSucursal.SelectedIndex = 0

        Boton(btnConsultar, "Consultar", 464, 110)
        Boton(btnExcel, "Excel", 580, 80)
        btnExcel.Enabled = False
        Boton(btnVinculos, "Vínculos...", 1010, 104)
        Boton(btnConexion, "Conexión...", 1122, 106)
        btnVinculos.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnConexion.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The two admin buttons are hidden, not disabled, for users without the permission;
        ' LigarCajera checks the linking permission again because double click and F9 bypass the
        ' button.
        btnVinculos.Visible = Sesion.TienePermiso("keplerVinculos")
        btnConexion.Visible = Sesion.TienePermiso("keplerConexion")

        lblConexion.Location = New Point(12, 48)
        lblConexion.AutoSize = True
        lblConteo.Location = New Point(12, 68)
        lblConteo.AutoSize = True

        ' ---- Resumen: un renglón por cajera, todo lo que decide el bono.
        ArmarGrid(gridResumen, New Point(12, 92), New Size(1216, 300),
                  AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right)
        gridResumen.ReadOnly = False
        ' Solo esta columna queda abierta: para mandar, entre todas las cajeras de la
        ' sucursal elegida arriba, solo las que palomee. Lo demás se mira, no se teclea.
        gridResumen.Columns.Add(New DataGridViewCheckBoxColumn With {
            .Name = "enviar", .HeaderText = "Enviar", .FillWeight = 42})
        ' Columnas marks every text column ReadOnly, which together with the grid-level ReadOnly =
        ' False leaves the "enviar" checkbox as the only editable cell.
        Columnas(gridResumen, {
            ("cajera", "Cajera", 82), ("nombre", "Nombre en Kepler", 100),
            ("empleado", "Empleado", 130), ("dias", "Días", 34),
            ("devoluciones", "Devoluciones", 80), ("falsob", "Falt./sobr.", 74),
            ("clientes", "Clientes", 52), ("promedio_partidas", "Prom. partidas", 58), ("venta", "Venta", 92),
            ("bono_devoluciones", "Bono devol.", 66), ("bono_falsob", "Bono falt.", 66),
            ("bono_partidas", "Bono partidas", 66), ("total", "Total bono", 66),
            ("desc_kepler", "Desc. Kepler", 80), ("descontar", "Descontar", 72),
            ("porque", "Por qué", 150), ("revisar", "Revisar con supervisor", 170),
            ("en_nomina", "En nómina hoy", 140),
            ("antecedente", "Antecedente 8 sem.", 120)})
        ' These names must match columns added above; Formato indexes them by name and an unknown
        ' name throws.
        Formato(gridResumen, "devoluciones", "falsob", "venta", "bono_devoluciones",
                "bono_falsob", "bono_partidas", "total", "desc_kepler", "descontar",
                "promedio_partidas")

        ' ---- Turnos de la cajera que está seleccionada arriba.
        lblDetalle.Location = New Point(12, 400)
        lblDetalle.AutoSize = True
        lblDetalle.Text = "Turnos: elige una cajera arriba"

        ArmarGrid(gridDetalle, New Point(12, 422), New Size(1216, 262),
                  AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right)
        gridDetalle.ReadOnly = False
        Columnas(gridDetalle, {
            ("fecha", "Fecha", 70), ("sucursal", "Suc.", 40), ("caja", "Caja", 60),
            ("apertura", "Apertura", 55),
            ("devoluciones", "Devoluciones", 78), ("falsob", "Falt./sobr.", 75),
            ("clientes", "Clientes", 52), ("renglones", "Renglones", 58),
            ("partidas", "Partidas", 52), ("venta", "Venta", 88),
            ("descontar", "Descontar", 70), ("dev", "Lo que lo explica (no es faltante de la cajera)", 330)})
        ' Added after Columnas, so it is the last column and not locked per column; PintarDetalle
        ' locks it row by row instead.
        gridDetalle.Columns.Add(New DataGridViewCheckBoxColumn With {
            .Name = "es_devolucion", .HeaderText = "No es faltante", .FillWeight = 60})
        Formato(gridDetalle, "devoluciones", "falsob", "venta", "descontar")
        gridDetalle.Columns("fecha").DefaultCellStyle.Format = "dd/MM/yyyy"

        lblResultado.Location = New Point(12, 698)
        lblResultado.Size = New Size(820, 34)
        lblResultado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        btnAplicar.Location = New Point(844, 696)
        btnAplicar.Size = New Size(384, 34)
        btnAplicar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnAplicar.Enabled = False
        btnAplicar.Text = "Aplicar a la nómina"

        Controls.AddRange({dtpNomina, lblNominaFin, lblBono, cboSucursal, btnConsultar,
            btnExcel, btnVinculos, btnConexion, lblConexion, lblConteo,
            gridResumen, lblDetalle, gridDetalle, lblResultado, btnAplicar})

        TemaVisual.AplicarTema(Me)
        lblConexion.ForeColor = TemaVisual.TextoSuave
        ' Disables Consultar until the connection loaded by modKepler.Cargar reports it is
        ' configured.
        MostrarConexion()
    End Sub

    Private Sub Etiqueta(texto As String, x As Integer, y As Integer)
        Controls.Add(New Label With {.Text = texto, .AutoSize = True, .Location = New Point(x, y)})
    End Sub

    Private Sub Fecha(d As DateTimePicker, x As Integer, valor As Date)
        d.Format = DateTimePickerFormat.Custom
        d.CustomFormat = "dd/MM/yyyy"
        d.Location = New Point(x, 13)
        d.Width = 120
        d.Value = valor
    End Sub

    Private Sub Boton(b As Button, texto As String, x As Integer, ancho As Integer)
        b.Text = texto
        b.Location = New Point(x, 11)
        b.Size = New Size(ancho, 28)
    End Sub

    Private Sub ArmarGrid(g As DataGridView, p As Point, s As Size, ancla As AnchorStyles)
        g.Location = p
        g.Size = s
        g.Anchor = ancla
        g.ReadOnly = True
        g.AllowUserToAddRows = False
        g.AllowUserToDeleteRows = False
        g.MultiSelect = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    End Sub

    Private Sub Columnas(g As DataGridView,
                         cols As IEnumerable(Of (nombre As String, titulo As String, ancho As Integer)))
        For Each c In cols
            ' Columns.Add returns the new column's index, which is used to fetch the column and
            ' set its weight and lock.
            Dim col = g.Columns(g.Columns.Add(c.nombre, c.titulo))
            col.FillWeight = c.ancho
            col.ReadOnly = True
        Next
    End Sub

    ' Estas columnas se alinean a la derecha con formato de dos decimales.
    Private Sub Formato(g As DataGridView, ParamArray columnas() As String)
        ' "N2" shows, for example, 1234.5 as 1,234.50 in the current culture's separators.
        For Each c In columnas
            g.Columns(c).DefaultCellStyle.Format = "N2"
            g.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
    End Sub

#End Region

#Region "Consultar"

    ' El selector se acomoda al inicio de la semana de nómina; lo que se consulta es
    ' la semana de bono que corresponde a esa nómina.
    Private Sub dtpNomina_ValueChanged(sender As Object, e As EventArgs) _
            Handles dtpNomina.ValueChanged
        ' Assigning the value below raises ValueChanged again; the flag makes that nested call
        ' return at once instead of recomputing.
        If ajustandoFecha Then Exit Sub
        Dim nom = NominaSeleccionada()
        ' If the user picks a Wednesday and the payroll week starts Monday, the picker is moved
        ' back to that Monday before the labels are filled.
        If dtpNomina.Value.Date <> nom.Item1 Then
            ajustandoFecha = True
            dtpNomina.Value = nom.Item1
            ajustandoFecha = False
        End If
        Dim semana = SemanaDeBonoParaNomina(nom.Item1, nom.Item2)
        lblNominaFin.Text = $"al {nom.Item2:dd/MM/yyyy}"
        ' The warning appears when the bonus week ends today or later, meaning its data may still
        ' change.
        lblBono.Text = $"Bono Kepler: del {semana.Item1:dd/MM/yyyy} al {semana.Item2:dd/MM/yyyy}" &
            If(semana.Item2 >= Date.Today, "  (todavía no cierra)", "")
    End Sub

    Private Function NominaSeleccionada() As (Inicio As Date, Fin As Date)
        ' Every branch is treated as weekly with the single start day read at load.
        Return NominaSucursalService.PeriodoQueContiene(
            dtpNomina.Value.Date, "SEMANAL", diaInicioNomina)
    End Function

    ' Se toma el día de inicio que más usan las sucursales.
    Private Function LeerDiaInicioNomina() As Integer
        ' Any failure, an empty table or a NULL result falls back to 1.
        Try
            Using conn = ObtenerConexion()
                conn.Open()
                Using cmd As New MySqlCommand(
                    "SELECT IFNULL(dia_inicio_semana,1) AS d FROM sucursales " &
                    "GROUP BY d ORDER BY COUNT(*) DESC LIMIT 1", conn)
                    ' Grouping by start day and ordering by count picks the most common day; with
                    ' two days tied, LIMIT 1 keeps whichever MySQL returns first.
                    Dim v = cmd.ExecuteScalar()
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return Convert.ToInt32(v)
                End Using
            End Using
        Catch
        End Try
        Return 1
    End Function

    Private Sub MostrarConexion()
        Dim c = modKepler.Cargar()
        lblConexion.Text = c.Etiqueta
        btnConsultar.Enabled = c.Configurada
    End Sub

    Private Sub btnConsultar_Click(sender As Object, e As EventArgs) Handles btnConsultar.Click
        Dim c = modKepler.Cargar()
        ' Index 0 is "Todas" and -1 is no selection; both become the empty string that means all
        ' branches.
        Dim sucursal = If(cboSucursal.SelectedIndex <= 0, "", cboSucursal.SelectedItem.ToString())
        Cursor = Cursors.WaitCursor
        lblResultado.Text = ""
        Try
            Dim nomina = NominaSeleccionada()
            Dim semana = SemanaDeBonoParaNomina(nomina.Item1, nomina.Item2)
            ' The week is derived from the picker only here; every later action uses the
            ' consultado* fields set just after a successful query.
            informe = ConsultarBono(c, semana.Item1, semana.Item2, sucursal, "")
            consultadoIni = semana.Item1
            consultadoFin = semana.Item2
            consultadoSuc = sucursal
            ' The branch list is fetched only while it still holds just "Todas", so it fills on
            ' the first successful query and never again.
            If cboSucursal.Items.Count = 1 Then LlenarSucursales(c)
            CargarVinculos()
            PintarResumen()
        Catch ex As Exception
            ' Clearing informe here makes the Finally block disable Excel and the apply button.
            informe = Nothing
            gridResumen.Rows.Clear()
            gridDetalle.Rows.Clear()
            lblConteo.Text = ""
            lblResultado.ForeColor = TemaVisual.Peligro
            ' ArgumentException messages are shown as they are; any other error goes through
            ' DescribirError.
            lblResultado.Text = If(TypeOf ex Is ArgumentException, ex.Message, DescribirError(ex))
        Finally
            Cursor = Cursors.Default
            btnExcel.Enabled = informe IsNot Nothing
            ActualizarBotonAplicar()
        End Try
    End Sub

    Private Sub LlenarSucursales(c As ConexionKepler)
        ' A failed branch list is ignored and leaves only "Todas", while the query result is still
        ' shown.
        Try
            For Each s In ListarSucursales(c)
                cboSucursal.Items.Add(s)
            Next
        Catch
        End Try
    End Sub

    Private Sub CargarVinculos()
        Using conn = ObtenerConexion()
            conn.Open()
            AsegurarTablas(conn)
            ' The links dictionary is replaced, not merged, so links removed elsewhere disappear
            ' here.
            vinculos = VinculosCajeros(conn)
            nombresEmpleado.Clear()
            Using cmd As New MySqlCommand(
                "SELECT id, TRIM(CONCAT(IFNULL(nombre,''),' ',IFNULL(apellido,''))) FROM empleadosreal",
                conn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        nombresEmpleado(dr.GetInt32(0)) = dr.GetString(1)
                    End While
                End Using
            End Using
        End Using
    End Sub

#End Region

#Region "Pintar"

    Private Function CajeraActual() As String
        ' Rows carry the trimmed cashier code in Tag; no current row or an empty Tag gives "".
        Return If(gridResumen.CurrentRow Is Nothing, "", (If(gridResumen.CurrentRow.Tag, "")).ToString())
    End Function

    ' Antes de borrar y volver a pintar se anota qué está palomeado, porque
    ' "Consultar" puede repetirse con la misma semana y esos tildes no se pierden.
    Private Sub PintarResumen()
        Dim cajera = CajeraActual()
        ' Ticks are keyed case-insensitively by cashier code, so a cashier keeps its tick across
        ' repaints even if Kepler changes the letter case.
        Dim tildes = gridResumen.Rows.Cast(Of DataGridViewRow)().
            ToDictionary(Function(r) r.Tag.ToString(),
                         Function(r) CBool(If(r.Cells("enviar").Value, False)), StringComparer.OrdinalIgnoreCase)

        ' Rows.Clear and Rows.Add raise CurrentCellChanged and CellValueChanged; the flag stops
        ' those handlers from repainting the detail or refreshing the button for each row.
        pintando = True
        gridResumen.Rows.Clear()
        Dim cajerasSinEmpleado = 0, conRevision = 0, descuentosDistintos = 0

        ' Lo que la nómina en revisión ya tiene capturado, por cajera, para poder
        ' poner al lado "en nómina hoy".
        Dim enNomina As New Dictionary(Of String, (Hay As Boolean, Bonos As Decimal, Descontar As Decimal))(StringComparer.OrdinalIgnoreCase)
        ' Uses one connection for all cashiers; any failure leaves the dictionary partly or fully
        ' empty and the "En nómina hoy" column blank for those cashiers.
        Try
            Using conn = ObtenerConexion()
                conn.Open()
                For Each r As DataRow In informe.Resumen.Rows
                    Dim empleado As Integer
                    ' Only linked cashiers are looked up, since the payroll lookup needs an
                    ' employee id.
                    If vinculos.TryGetValue(r("cajera").ToString().Trim(), empleado) Then
                        enNomina(r("cajera").ToString().Trim()) = CapturadoEnNomina(conn, empleado, consultadoFin)
                    End If
                Next
            End Using
        Catch
        End Try

        For Each r As DataRow In informe.Resumen.Rows
            Dim cajera0 = r("cajera").ToString().Trim()
            Dim empleado As Integer
            ' The trimmed code is the key for links, ticks and Tag; unlinked cashiers are counted
            ' for the status line.
            Dim ligada = vinculos.TryGetValue(cajera0, empleado)
            If Not ligada Then cajerasSinEmpleado += 1

            Dim empleadoTxt As String =
                If(ligada, If(nombresEmpleado.ContainsKey(empleado), nombresEmpleado(empleado), $"(empleado {empleado})"),
                   "(sin ligar: doble clic o F9)")
            ' A non-null "revisar" value means the cashier needs a supervisor check.
            Dim porRevisar = Not IsDBNull(r("revisar"))
            If porRevisar Then conRevision += 1

            ' Initial tick: unlinked cashiers are always unticked. Linked ones keep their earlier
            ' tick, and otherwise start ticked unless flagged for review, so a new linked cashier
            ' with a review note starts unticked.
            Dim idx = gridResumen.Rows.Add(
                If(ligada, (If(tildes.ContainsKey(cajera0), tildes(cajera0), Not porRevisar)), False),
                cajera0, r("nombre"), empleadoTxt, r("dias"),
                r("devoluciones"), r("falsob"), r("clientes"), r("promedio_partidas"), r("venta"),
                r("bono_devoluciones"), r("bono_falsob"), r("bono_partidas"), r("total"),
                r("desc_kepler"), r("descontar"), r("porque"),
                If(porRevisar, r("revisar").ToString(), ""),
                If(enNomina.ContainsKey(cajera0) AndAlso enNomina(cajera0).Hay,
                   $"bonos {enNomina(cajera0).Bonos:N2} · desc. {enNomina(cajera0).Descontar:N2}", ""),
                r("antecedente"))
            Dim rn = gridResumen.Rows(idx)
            rn.Tag = cajera0
            ' Unlinked rows cannot be ticked, so CajerasElegidas only ever returns linked
            ' cashiers.
            rn.Cells("enviar").ReadOnly = Not ligada
            If Not ligada Then rn.Cells("empleado").Style.ForeColor = TemaVisual.TextoSuave
            If Dec(r("descontar")) > 0 Then rn.Cells("descontar").Style.ForeColor = TemaVisual.Peligro
            If Dec(r("falsob")) < 0 Then rn.Cells("falsob").Style.ForeColor = TemaVisual.Peligro
            If Dec(r("total")) = 0 Then rn.Cells("total").Style.ForeColor = TemaVisual.TextoSuave
            If porRevisar Then
                rn.Cells("revisar").Style.ForeColor = TemaVisual.Alerta
                ' El aviso entero, porque la columna es angosta y corta el texto.
                rn.Cells("revisar").ToolTipText = r("revisar").ToString()
            End If
            ' Highlights when the amount to deduct differs from Kepler's, for example Kepler
            ' 150.00 against 100.00 after a 50.00 shortage marked as not the cashier's; the
            ' tooltip lists those excused amounts.
            If Dec(r("desc_kepler")) <> Dec(r("descontar")) Then
                ' El descuento de Kepler no coincide con lo que se va a descontar.
                rn.Cells("descontar").Style.BackColor = Color.FromArgb(254, 243, 199)
                rn.Cells("descontar").ToolTipText = "Sin los faltantes que no son de la cajera: " & r("devoluciones_excusadas").ToString()
                descuentosDistintos += 1
            End If
            If enNomina.ContainsKey(cajera0) AndAlso enNomina(cajera0).Hay Then
                ' The payroll value is compared with what would be sent now, so a cashier already
                ' applied and later recalculated is flagged.
                If enNomina(cajera0).Bonos <> Dec(r("total")) OrElse enNomina(cajera0).Descontar <> Dec(r("descontar")) Then
                    rn.Cells("en_nomina").Style.ForeColor = TemaVisual.Alerta
                    rn.Cells("en_nomina").ToolTipText = "Lo capturado en esa nómina es distinto de lo que se va a enviar."
                End If
            End If
        Next

        ' Cleared before restoring focus so that setting CurrentCell redraws the detail grid for
        ' that cashier.
        pintando = False

        ' Si la cajera de antes sigue en la tabla, se le vuelve a poner el foco.
        For Each rn As DataGridViewRow In gridResumen.Rows
            ' Match is case-insensitive on Tag; if the cashier is gone, the grid keeps the current
            ' row it landed on.
            If String.Equals(rn.Tag.ToString(), cajera, StringComparison.OrdinalIgnoreCase) Then gridResumen.CurrentCell = rn.Cells("cajera")
        Next

        Dim donde = If(consultadoSuc = "", "todas las sucursales", "sucursal " & consultadoSuc)
        lblConteo.Text = $"Mostrando: {informe.Resumen.Rows.Count} cajeras · {informe.Detalle.Rows.Count} turnos · {cajerasSinEmpleado} sin ligar a un empleado · " &
            $"{descuentosDistintos} con faltantes que no son de la cajera · {conRevision} por revisar con supervisor · " &
            $"bono del {consultadoIni:dd/MM/yyyy} al {consultadoFin:dd/MM/yyyy}, {donde}"
        ' Called explicitly because the focus loop may not change the current cell, and the detail
        ' must match the new data anyway.
        PintarDetalle()
        ActualizarBotonAplicar()
    End Sub

    Private Sub PintarDetalle()
        ' Clears under the flag, then leaves without drawing when there is no report or no
        ' selected row.
        pintando = True
        gridDetalle.Rows.Clear()
        pintando = False
        If informe Is Nothing OrElse gridResumen.CurrentRow Is Nothing Then Exit Sub

        Dim cajera = CajeraActual()
        pintando = True
        Dim n = 0
        ' The tolerance comes from the report's own parameters, so the lock rule below follows
        ' whatever the query used.
        Dim tolFalt = informe.Parametro("TOL_FALT")
        For Each r As DataRow In informe.Detalle.Rows
            If String.Equals(r("cajera").ToString().Trim(), cajera, StringComparison.OrdinalIgnoreCase) Then
                n += 1
                ' The text shown comes from "explica" if present, else the review note with its
                ' prefix, else nothing.
                Dim explica As String = If(Not IsDBNull(r("explica")), r("explica").ToString(),
                                    If(IsDBNull(r("revisar")), "", "REVISAR CON SUPERVISOR: " & r("revisar").ToString()))
                Dim ir = gridDetalle.Rows.Add(
                    r("fecha"), r("sucursal"), r("caja"), r("apertura"),
                    r("devoluciones"), r("falsob"), r("clientes"), r("renglones"),
                    r("partidas"), r("venta"), r("descontar"), explica, CBool(r("es_devolucion")))
                Dim rn = gridDetalle.Rows(ir)
                ' The Tag keeps the source DataRow so that ticking writes straight into
                ' informe.Detalle.
                rn.Tag = r
                ' Only shortages beyond the tolerance can be excused: with TOL_FALT 5, a shift at
                ' -3 is locked (-3 >= -5) and one at -10 is editable.
                rn.Cells("es_devolucion").ReadOnly = (Dec(r("falsob")) >= -tolFalt)
                ' An excused deduction is greyed rather than red, since the cashier is not charged
                ' for it.
                If Dec(r("descontar")) > 0 Then rn.Cells("descontar").Style.ForeColor = If(CBool(r("es_devolucion")), TemaVisual.TextoSuave, TemaVisual.Peligro)
                If Dec(r("falsob")) < 0 Then rn.Cells("falsob").Style.ForeColor = TemaVisual.Peligro
                If IsDBNull(r("explica")) AndAlso Not IsDBNull(r("revisar")) Then rn.Cells("dev").Style.ForeColor = TemaVisual.Alerta
            End If
        Next
        pintando = False
        lblDetalle.Text = $"Turnos de {cajera}: {n}"
    End Sub

    Private Sub gridResumen_CurrentCellChanged(sender As Object, e As EventArgs) Handles gridResumen.CurrentCellChanged
        ' Selecting another cashier redraws the shifts, but not while a repaint is adding rows.
        If Not pintando Then PintarDetalle()
    End Sub

    Private Sub gridResumen_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles gridResumen.CurrentCellDirtyStateChanged
        ' A checkbox change counts as only a pending edit until committed; committing at once
        ' makes CellValueChanged fire on the click itself.
        If gridResumen.IsCurrentCellDirty Then gridResumen.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    ' Tildar o destildar actualiza el botón de aplicar.
    Private Sub gridResumen_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles gridResumen.CellValueChanged
        ' Reacts only to real user changes in the "enviar" column, not to rows added during
        ' repaint or to header cells.
        If pintando OrElse e.RowIndex < 0 OrElse gridResumen.Columns(e.ColumnIndex).Name <> "enviar" Then Exit Sub
        ActualizarBotonAplicar()
    End Sub

    Private Sub gridDetalle_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles gridDetalle.CurrentCellDirtyStateChanged
        If gridDetalle.IsCurrentCellDirty Then gridDetalle.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    ' El supervisor palomea que el faltante no es responsabilidad de la cajera y
    ' se recalcula el bono.
    Private Sub gridDetalle_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles gridDetalle.CellValueChanged
        ' Locked rows cannot reach here, so only shifts over the shortage tolerance get through.
        If pintando OrElse e.RowIndex < 0 OrElse gridDetalle.Columns(e.ColumnIndex).Name <> "es_devolucion" Then Exit Sub
        Dim r = TryCast(gridDetalle.Rows(e.RowIndex).Tag, DataRow)
        If r Is Nothing Then Exit Sub
        ' A Nothing cell value is taken as unticked.
        r("es_devolucion") = CBool(If(gridDetalle.Rows(e.RowIndex).Cells("es_devolucion").Value, False))
        ' Recalcular gets the whole report after the row changes, and the summary is redrawn from
        ' its result.
        Recalcular(informe)
        ' BeginInvoke delays the repaint until this event has returned, because PintarResumen
        ' clears gridDetalle, the grid raising this event.
        BeginInvoke(New Action(AddressOf PintarResumen))
    End Sub

    ' Doble clic o F9: liga la cajera de Kepler con un empleado del sistema.
    Private Sub gridResumen_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles gridResumen.CellDoubleClick
        ' Clicks on headers, the row-header column or the tick column do nothing, so ticking a box
        ' never opens the search dialog.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse gridResumen.Columns(e.ColumnIndex).Name = "enviar" Then Exit Sub
        LigarCajera()
    End Sub

    Private Sub frmBonoCajeros_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F9 AndAlso gridResumen.Focused Then
            ' Stops the key from also reaching the grid.
            e.SuppressKeyPress = True
            LigarCajera()
        End If
    End Sub

    Private Sub LigarCajera()
        If gridResumen.CurrentRow Is Nothing OrElse informe Is Nothing OrElse
           Not Sesion.TienePermiso("keplerVinculos") Then Exit Sub
        Dim cajera = CajeraActual()
        ' The Kepler name shown in the row is stored with the link, and its first word seeds the
        ' employee search.
        Dim nombre = gridResumen.CurrentRow.Cells("nombre").Value.ToString()
        Using f As New BuscarEmpleadoForm(If(Palabras(nombre).FirstOrDefault(), ""), 0)
            ' Cancelling or returning a non-positive id saves nothing.
            If f.ShowDialog(Me) <> DialogResult.OK OrElse f.SelectedId <= 0 Then Exit Sub
            Using conn = ObtenerConexion()
                conn.Open()
                AsegurarTablas(conn)
                GuardarVinculoCajero(conn, cajera, nombre, f.SelectedId)
            End Using
        End Using
        ' Reloading and repainting shows the new employee name and unlocks the tick; existing
        ' ticks survive because PintarResumen saves them first.
        CargarVinculos()
        PintarResumen()
    End Sub

#End Region

#Region "Nómina"

    Private Function CajerasElegidas() As List(Of String)
        ' Returns the Tag code of each ticked row; unlinked rows stay unticked because their cell
        ' is locked.
        Return gridResumen.Rows.Cast(Of DataGridViewRow)().
            Where(Function(r) CBool(If(r.Cells("enviar").Value, False))).
            Select(Function(r) r.Tag.ToString()).ToList()
    End Function

    ' El botón dice a qué semana de nómina va.
    Private Sub ActualizarBotonAplicar()
        ' With no report or nothing ticked, the button goes back to its default text and disabled
        ' state.
        Dim elegidas = If(informe Is Nothing, New List(Of String)(), CajerasElegidas())
        If informe Is Nothing OrElse elegidas.Count = 0 Then
            btnAplicar.Enabled = False
            btnAplicar.Text = "Aplicar a la nómina"
            Exit Sub
        End If
        ' Cada empleado puede caer en un periodo distinto, así que se juntan las
        ' semanas en una lista.
        Dim semanas As New SortedSet(Of String)
        ' Database errors are ignored, leaving the set empty, so the text then reads "(0
        ' periodos)".
        Try
            Using conn = ObtenerConexion()
                conn.Open()
                For Each c In elegidas
                    Dim empleado As Integer
                    If vinculos.TryGetValue(c, empleado) Then
                        ' Periods are found per employee from the bonus week's end date; the
                        ' SortedSet drops repeats, so three cashiers in one period give a single
                        ' entry.
                        Dim sem = PeriodoDeNomina(conn, empleado, consultadoFin)
                        semanas.Add($"{sem.Item1:dd/MM/yyyy} al {sem.Item2:dd/MM/yyyy}")
                    End If
                Next
            End Using
        Catch
        End Try
        ' Enabling depends only on the payroll permission once at least one cashier is ticked.
        btnAplicar.Enabled = Sesion.TienePermiso("preNomina")
        ' For example, three ticked cashiers in two different periods give "Aplicar 3 a la nómina
        ' (2 periodos)".
        btnAplicar.Text = If(semanas.Count = 1,
                $"Aplicar {elegidas.Count} a la nómina del {semanas.First()}",
                $"Aplicar {elegidas.Count} a la nómina ({semanas.Count} periodos)")
    End Sub

    Private Sub btnAplicar_Click(sender As Object, e As EventArgs) Handles btnAplicar.Click
        If informe Is Nothing Then Exit Sub
        Cursor = Cursors.WaitCursor
        Try
            Dim res As ResultadoEnvio
            Using conn = ObtenerConexion()
                conn.Open()
                ' Sends the full summary table, the ticked codes and the queried bonus week, not
                ' the picker's current week.
                res = EnviarANomina(conn, informe.Resumen, CajerasElegidas(), consultadoIni, consultadoFin)
            End Using
            ' Accent colour when nothing was skipped, alert colour when some cashiers were left
            ' out.
            lblResultado.ForeColor = If(res.Omitidos.Count = 0, TemaVisual.Acento, TemaVisual.Alerta)
            ' The status line shows only the first non-empty line of the result text; the full
            ' text appears in the message box below.
            lblResultado.Text = res.Describir().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0) &
                If(res.Omitidos.Count > 0, $" · {res.Omitidos.Count} sin enviar (detalle en el aviso)", "")
            ' Si algo no se envió, el detalle va en el aviso.
            If res.Omitidos.Count > 0 Then
                MessageBox.Show(res.Describir(), "Bono de cajeros",
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' The repaint refreshes "En nómina hoy" with what was just written and keeps the
            ' ticks.
            PintarResumen()
        Catch ex As Exception
            lblResultado.ForeColor = TemaVisual.Peligro
            lblResultado.Text = "No se envió nada: " & ex.Message
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region "Excel y vínculos"

    ' El resumen lleva el nombre del empleado ligado, para entregarlo tal cual.
    Private Sub btnExcel_Click(sender As Object, e As EventArgs) Handles btnExcel.Click
        If informe Is Nothing Then Exit Sub
        Using dlg As New SaveFileDialog()
            dlg.Filter = "Libro de Excel (*.xlsx)|*.xlsx"
            ' Dashes replace the slashes used on screen, since slashes are not allowed in file
            ' names.
            dlg.FileName = $"Bono de cajeros {consultadoIni:dd-MM-yyyy} al {consultadoFin:dd-MM-yyyy}.xlsx"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                Using wb As New XLWorkbook()
                    ' The summary goes out with employee names added, while the shifts table is
                    ' exported as it is.
                    Dim ws = wb.Worksheets.Add(ConEmpleado(informe.Resumen), "Resumen")
                    Dim wt = wb.Worksheets.Add(informe.Detalle, "Turnos")
                    ' ClosedXML columns are 1-based, hence Ordinal + 1; in Excel's date code "mm"
                    ' after "dd" means month.
                    wt.Column(informe.Detalle.Columns("fecha").Ordinal + 1).Style.DateFormat.Format = "dd/mm/yyyy"
                    ws.Columns().AdjustToContents()
                    wt.Columns().AdjustToContents()
                    wb.SaveAs(dlg.FileName)
                End Using
                lblResultado.ForeColor = TemaVisual.Acento
                lblResultado.Text = "Guardado: " & dlg.FileName
            Catch ex As Exception
                lblResultado.ForeColor = TemaVisual.Peligro
                lblResultado.Text = "No se pudo guardar el Excel: " & ex.Message
            End Try
        End Using
    End Sub

    Private Function ConEmpleado(origen As DataTable) As DataTable
        ' Works on a copy so the added column never enters informe.Resumen, which painting and
        ' sending read by column name.
        Dim t = origen.Copy()
        ' The column is placed at position 2, third in the sheet; rows without a linked, known
        ' employee keep it empty.
        t.Columns.Add("empleado", GetType(String)).SetOrdinal(2)
        For Each r As DataRow In t.Rows
            Dim empleado As Integer
            If vinculos.TryGetValue(r("cajera").ToString().Trim(), empleado) AndAlso
               nombresEmpleado.ContainsKey(empleado) Then
                r("empleado") = nombresEmpleado(empleado)
            End If
        Next
        Return t
    End Function

    Private Sub btnVinculos_Click(sender As Object, e As EventArgs) Handles btnVinculos.Click
        Using f As New frmVinculosKepler()
            f.ShowDialog(Me)
        End Using
        ' Links may have changed in the dialog; without a report there is nothing to redraw.
        If informe IsNot Nothing Then
            CargarVinculos()
            PintarResumen()
        End If
    End Sub

    Private Sub btnConexion_Click(sender As Object, e As EventArgs) Handles btnConexion.Click
        Using f As New frmConexionKepler()
            f.ShowDialog(Me)
        End Using
        ' The connection may have been changed, so the label and whether Consultar is enabled are
        ' refreshed.
        MostrarConexion()
    End Sub

#End Region

End Class
