''' <summary>
''' Maintains a bank of interview questions in a Windows Forms screen: list and filter them, edit
''' one at a time in a side panel, and link each to job positions. On load it builds every control
''' in code, seeds catalogs, fills the checked list of positions, caches all questions in a
''' DataTable and clears the panel. Filter changes repaint the grid from that cache without querying
''' again. Picking a grid row reads that question and its position links from the database into the
''' panel. Saving writes the question and replaces its links in one transaction, then reloads the
''' cache and reselects the row. idPreguntaActual decides between insert and update, and
''' cargandoFicha stops the position list from being checked automatically while the panel is filled
''' by code.
''' </summary>
Public Class rhBancoPreguntas

    ''' <summary>Renglón que se muestra en la lista de puestos (id + nombre).</summary>
    Private Class ItemPuesto
        Public ReadOnly Id As Integer
        Public ReadOnly Nombre As String
        Public Sub New(id As Integer, nombre As String)
            Me.Id = id : Me.Nombre = nombre
        End Sub
        ''' <summary>
        ''' The CheckedListBox shows each item through ToString, so the user sees only the name,
        ''' while Id stays available for matching links and for saving.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Nombre
        End Function
    End Class

    ''' <summary>
    ''' CargarFicha sets it to the loaded id and LimpiarFicha sets it to zero. After an insert it
    ''' takes the new id from LastInsertedId, so a second save of the same panel becomes an update.
    ''' </summary>
    Private idPreguntaActual As Integer = 0    ' 0 = pregunta nueva
    ''' <summary>
    ''' While it is true, AplicarEstadoGeneral only locks the list when chkGeneral turns on and does
    ''' not check every position, so the links read from the database stay as stored.
    ''' </summary>
    Private cargandoFicha As Boolean = False   ' evita marcar los puestos mientras se llena la ficha
    ''' <summary>
    ''' Filled by CargarPreguntas and read by Pintar. It also holds a count of linked positions per
    ''' question. It stays Nothing until the first load runs, and Pintar does nothing until then.
    ''' </summary>
    Private todas As DataTable = Nothing       ' caché del banco para filtrar sin reconsultar

    ''' <summary>
    ''' Order matters here. Controls must exist before the theme is applied. Seeding runs before the
    ''' loads so anything it adds shows up. Positions are loaded before the panel is cleared,
    ''' because LimpiarFicha loops over the position list.
    ''' </summary>
    Private Sub rhBancoPreguntas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        TemaVisual.AplicarTema(Me)
        SembrarSiHaceFalta()
        CargarPuestos()
        CargarPreguntas()
        LimpiarFicha()
    End Sub

    ''' <summary>Arma los controles en tiempo de ejecución.</summary>
    Private Sub PrepararFormulario()
        Me.Text = "Banco de preguntas de entrevista"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(980, 640)
        Me.MinimumSize = New Size(860, 560)

        ' --- Filtros ---
        lblBuscar.Text = "Buscar:"
        lblBuscar.SetBounds(18, 20, 55, 20)
        lblBuscar.AutoSize = True

        txtBuscar.SetBounds(72, 16, 240, 24)

        cboCategoria.DropDownStyle = ComboBoxStyle.DropDownList
        cboCategoria.Items.Add("(todas las categorías)")
        ' Index 0 is the "all categories" entry, so real categories start at index 1; Pintar
        ' treats SelectedIndex 0 or -1 as no category filter. Items are cast to Object because
        ' AddRange takes an Object array.
        cboCategoria.Items.AddRange(modRhReclutamiento.CategoriasPregunta.Select(Function(x) CType(x, Object)).ToArray())
        ' This fires SelectedIndexChanged and so Filtro_Cambio. Pintar returns at once here,
        ' because the cache has not been loaded yet.
        cboCategoria.SelectedIndex = 0
        cboCategoria.SetBounds(322, 16, 190, 24)

        chkSoloGenerales.Text = "Sólo las que se hacen a todos"
        chkSoloGenerales.SetBounds(524, 17, 200, 22)

        chkVerInactivas.Text = "Ver también las apagadas"
        chkVerInactivas.SetBounds(730, 17, 190, 22)

        lblConteo.SetBounds(18, 46, 600, 18)
        lblConteo.AutoSize = True
        lblConteo.ForeColor = SystemColors.GrayText

        ' --- Grid ---
        dgv.SetBounds(18, 68, 944, 250)
        dgv.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.RowHeadersVisible = False
        ' The grid only lists and selects rows; all editing happens in the panel below it.
        dgv.ReadOnly = True
        dgv.MultiSelect = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' The hidden "id" column is what dgv_SelectionChanged and SeleccionarEnGrid read to find a
        ' question. Pintar adds values in this same column order.
        dgv.Columns.AddRange(New DataGridViewColumn() {
            New DataGridViewTextBoxColumn() With {.Name = "id", .Visible = False},
            New DataGridViewTextBoxColumn() With {.Name = "texto", .HeaderText = "Pregunta", .Width = 560},
            New DataGridViewTextBoxColumn() With {.Name = "alcance", .HeaderText = "Se le hace a", .Width = 140},
            New DataGridViewTextBoxColumn() With {.Name = "categoria", .HeaderText = "Categoría", .Width = 110},
            New DataGridViewTextBoxColumn() With {.Name = "estado", .HeaderText = "Estado", .Width = 80}
        })

        ' --- Ficha ---
        ArmarFicha()

        ' --- Botones ---
        btnNueva.Text = "Nueva"
        btnNueva.SetBounds(672, 600, 90, 30)
        btnNueva.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnGuardar.Text = "Guardar"
        btnGuardar.SetBounds(772, 600, 90, 30)
        btnGuardar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCerrar.Text = "Cerrar"
        btnCerrar.SetBounds(872, 600, 90, 30)
        btnCerrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right

        ' The panel's own controls are added to grpFicha by ArmarFicha, so only top-level controls
        ' go here.
        Me.Controls.AddRange(New Control() {
            lblBuscar, txtBuscar, cboCategoria, chkSoloGenerales, chkVerInactivas,
            lblConteo, dgv, grpFicha, btnNueva, btnGuardar, btnCerrar
        })
    End Sub

    ''' <summary> Arma la ficha de la pregunta. </summary>
    Private Sub ArmarFicha()
        grpFicha.Text = "La pregunta"
        grpFicha.SetBounds(18, 328, 944, 262)
        grpFicha.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        ' Texto
        Dim lblTexto As Label = New Label() With {.Text = "Texto", .AutoSize = True}
        lblTexto.SetBounds(14, 28, 60, 18)
        txtTexto.Multiline = True
        txtTexto.ScrollBars = ScrollBars.Vertical
        txtTexto.MaxLength = 500
        txtTexto.SetBounds(100, 24, 520, 52)
        txtTexto.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        ' Tipo
        Dim lblTipo As Label = New Label() With {.Text = "Tipo", .AutoSize = True}
        lblTipo.SetBounds(14, 90, 60, 18)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' These strings are saved as-is in the tipo column. CargarFicha matches them back by exact
        ' text, and any value not in this list falls back to index 0.
        cboTipo.Items.AddRange(New Object() {"ABIERTA", "SI_NO", "ESCALA", "OPCION"})
        cboTipo.SelectedIndex = 0
        cboTipo.SetBounds(100, 86, 150, 24)

        ' Categoría
        Dim lblCategoria As Label = New Label() With {.Text = "Categoría", .AutoSize = True}
        lblCategoria.SetBounds(266, 90, 70, 18)
        cboCategoriaFicha.DropDownStyle = ComboBoxStyle.DropDownList
        cboCategoriaFicha.Items.AddRange(modRhReclutamiento.CategoriasPregunta.Select(Function(x) CType(x, Object)).ToArray())
        cboCategoriaFicha.SelectedIndex = 0
        cboCategoriaFicha.SetBounds(336, 86, 150, 24)

        ' Renglones
        Dim lblRenglones As Label = New Label() With {.Text = "Renglones", .AutoSize = True}
        lblRenglones.SetBounds(502, 90, 70, 18)
        ' The range is 1 to 10, so CargarFicha clamps the stored value before assigning it. A
        ' NumericUpDown throws when given a Value outside Minimum and Maximum.
        numRenglones.Minimum = 1
        numRenglones.Maximum = 10
        numRenglones.Value = 2
        numRenglones.SetBounds(578, 86, 50, 24)
        Dim lblRenglonesAyuda As Label = New Label() With {.Text = "espacio que deja el papel para contestarla", .AutoSize = True}
        lblRenglonesAyuda.SetBounds(100, 116, 400, 18)
        lblRenglonesAyuda.ForeColor = SystemColors.GrayText

        ' Aplica a todos
        chkGeneral.Text = "Se le hace a TODOS los puestos"
        chkGeneral.SetBounds(100, 142, 240, 22)
        chkActiva.Text = "Activa"
        chkActiva.Checked = True
        chkActiva.SetBounds(346, 142, 100, 22)

        Dim lblGeneralAyuda As Label = New Label() With {
            .Text = "Una pregunta general sale en toda entrevista y no se asigna por puesto." & Environment.NewLine &
                    "Para dejar de hacerla, se apaga aquí — no se le quita a cada puesto.",
            .AutoSize = True
        }
        lblGeneralAyuda.SetBounds(100, 168, 520, 34)
        lblGeneralAyuda.ForeColor = SystemColors.GrayText

        ' Puestos
        lblPuestos.Text = "Puestos en los que se hace:"
        lblPuestos.SetBounds(650, 24, 200, 18)
        lblPuestos.AutoSize = True
        clbPuestos.SetBounds(650, 46, 280, 200)
        clbPuestos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        clbPuestos.CheckOnClick = True

        grpFicha.Controls.AddRange(New Control() {
            lblTexto, txtTexto,
            lblTipo, cboTipo, lblCategoria, cboCategoriaFicha, lblRenglones, numRenglones, lblRenglonesAyuda,
            chkGeneral, chkActiva, lblGeneralAyuda,
            lblPuestos, clbPuestos
        })
    End Sub

    ''' <summary> Deja el banco con sus catálogos iniciales si hace falta. </summary>
    Private Sub SembrarSiHaceFalta()
        Try
            ' Each database operation opens its own connection, and Using closes it even when an
            ' exception is thrown.
            Using cnx As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cnx.Open()
                modRhReclutamiento.SembrarCatalogos(cnx)
            End Using
        Catch
            ' Que alguna vez falle no debe impedir abrir la pantalla.
        End Try
    End Sub

    ''' <summary> Llena la lista de puestos donde se pueden hacer las preguntas. </summary>
    Private Sub CargarPuestos()
        Try
            Using cnx As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cnx.Open()
                Dim tabla As DataTable
                tabla = New DataTable()
                Using da As New MySql.Data.MySqlClient.MySqlDataAdapter(
                    "SELECT id, descripcion FROM puestos_empleado WHERE IFNULL(activo,1)=1 ORDER BY descripcion", cnx)
                    da.Fill(tabla)
                End Using
                ' Cleared first so a later reload would not duplicate the entries.
                clbPuestos.Items.Clear()
                For Each fila As DataRow In tabla.Rows
                    clbPuestos.Items.Add(New ItemPuesto(Convert.ToInt32(fila("id")), Convert.ToString(fila("descripcion"))))
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar los puestos: " & ex.Message, "Banco de preguntas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary> Trae todas las preguntas y las acomoda en el grid, arriba las generales. </summary>
    Private Sub CargarPreguntas()
        Try
            Using cnx As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cnx.Open()
                ' A new table replaces the cache before the fill. If the query fails, Pintar is
                ' skipped and the grid keeps its previous rows.
                todas = New DataTable()
                Using da As New MySql.Data.MySqlClient.MySqlDataAdapter(
                    "SELECT p.id, p.texto, p.tipo, p.categoria, p.general, p.renglones, p.activo, " &
                    "       (SELECT COUNT(*) FROM rh_puesto_pregunta pp WHERE pp.id_pregunta = p.id) AS puestos " &
                    "FROM rh_preguntas p ORDER BY p.general DESC, p.orden, p.id", cnx)
                    da.Fill(todas)
                End Using
            End Using
            Pintar()
        Catch ex As Exception
            MessageBox.Show("Error al cargar el banco: " & ex.Message, "Banco de preguntas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary> Aplica los filtros sobre el banco y llena el grid. </summary>
    Private Sub Pintar()
        If todas Is Nothing Then Exit Sub
        dgv.Rows.Clear()

        Dim buscar As String = txtBuscar.Text.Trim().ToLowerInvariant()
        ' Index 0 is the "all" entry and -1 means nothing is selected; both give an empty string,
        ' which disables the category test below.
        Dim categoria As String = If(cboCategoria.SelectedIndex <= 0, "", Convert.ToString(cboCategoria.SelectedItem))
        Dim mostradas As Integer = 0

        For Each fila As DataRow In todas.Rows
            ' Each row must pass every filter in turn. For example, with "equipo" typed and one
            ' category chosen, a row shows only if it is active (or inactive rows are allowed), is
            ' general when that box is checked, has exactly that category, and contains "equipo"
            ' ignoring case.
            Dim activa As Boolean = (Convert.ToInt32(fila("activo")) = 1)

            ' Las apagadas salen sólo si se pide verlas.
            If Not activa AndAlso Not chkVerInactivas.Checked Then Continue For

            Dim general As Boolean = (Convert.ToInt32(fila("general")) = 1)

            If chkSoloGenerales.Checked AndAlso Not general Then Continue For

            If categoria <> "" AndAlso Convert.ToString(fila("categoria")) <> categoria Then Continue For

            If buscar <> "" AndAlso Not Convert.ToString(fila("texto")).ToLowerInvariant().Contains(buscar) Then Continue For

            Dim alcance As String = If(general, "todos los puestos", Convert.ToInt32(fila("puestos")) & " puesto(s)")
            dgv.Rows.Add(Convert.ToInt32(fila("id")),
                         Convert.ToString(fila("texto")),
                         alcance,
                         Convert.ToString(fila("categoria")),
                         If(activa, "Activa", "Apagada"))
            mostradas += 1
        Next

        ' The total counts every cached row, including inactive ones. For example: "Mostrando: 5 ·
        ' De un total de: 12 (sólo activas)".
        lblConteo.Text = $"Mostrando: {mostradas}   ·   De un total de: {todas.Rows.Count}   {If(chkVerInactivas.Checked, "(activas y apagadas)", "(sólo activas)")}"
    End Sub

    Private Sub Filtro_Cambio(sender As Object, e As EventArgs) Handles txtBuscar.TextChanged, cboCategoria.SelectedIndexChanged, chkSoloGenerales.CheckedChanged, chkVerInactivas.CheckedChanged
        ' Clearing and refilling rows moves the current cell. With the handler attached, that
        ' would load whatever row lands first and overwrite what the user is editing in the panel.
        RemoveHandler dgv.SelectionChanged, AddressOf dgv_SelectionChanged
        Pintar()
        ' Leaves no row current, so the panel keeps its contents after a filter change.
        dgv.CurrentCell = Nothing
        AddHandler dgv.SelectionChanged, AddressOf dgv_SelectionChanged
    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        ' CurrentRow is Nothing while the grid is empty or right after it is cleared.
        If dgv.CurrentRow IsNot Nothing Then
            CargarFicha(Convert.ToInt32(dgv.CurrentRow.Cells("id").Value))
        End If
    End Sub

    ''' <summary> Muestra la ficha de la pregunta elegida. </summary>
    Private Sub CargarFicha(id As Integer)
        Try
            ' Set before any control changes, so the chkGeneral assignment below does not check
            ' every position. The Finally resets it even on the early Exit Sub or on an error.
            cargandoFicha = True
            idPreguntaActual = id
            Using cnx As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cnx.Open()

                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT texto, tipo, categoria, general, renglones, activo FROM rh_preguntas WHERE id = @id", cnx)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                        If Not rd.Read() Then Exit Sub
                        txtTexto.Text = Convert.ToString(rd("texto"))
                        SeleccionarEn(cboTipo, Convert.ToString(rd("tipo")))
                        SeleccionarEn(cboCategoriaFicha, Convert.ToString(rd("categoria")))
                        ' Changing this fires chkGeneral_CheckedChanged, which only enables or
                        ' disables the list while cargandoFicha is true.
                        chkGeneral.Checked = (Convert.ToInt32(rd("general")) = 1)
                        ' Clamped into the control's range. A stored 0 becomes 1 and a stored 15
                        ' becomes 10.
                        numRenglones.Value = Math.Max(1D, Math.Min(10D, CDec(Convert.ToInt32(rd("renglones")))))
                        chkActiva.Checked = (Convert.ToInt32(rd("activo")) = 1)
                    End Using
                End Using

                ' Prende los puestos en los que se hace.
                Dim asignadas As HashSet(Of Integer) = New HashSet(Of Integer)
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT id_puesto FROM rh_puesto_pregunta WHERE id_pregunta = @id", cnx)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                        Do While rd.Read()
                            asignadas.Add(rd.GetInt32(0))
                        Loop
                    End Using
                End Using
                ' Each listed position is checked only if its Id is among the links just read.
                ' Linked positions not in the list are ignored.
                For i As Integer = 0 To clbPuestos.Items.Count - 1
                    Dim item As ItemPuesto = DirectCast(clbPuestos.Items(i), ItemPuesto)
                    clbPuestos.SetItemChecked(i, asignadas.Contains(item.Id))
                Next
            End Using
            ' Called directly because, if chkGeneral already held the loaded value, no
            ' CheckedChanged event fires to update the label and the list's enabled state.
            AplicarEstadoGeneral()
        Catch ex As Exception
            MessageBox.Show("Error al cargar la pregunta: " & ex.Message, "Banco de preguntas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cargandoFicha = False
        End Try
    End Sub

    Private Shared Sub SeleccionarEn(cbo As ComboBox, valor As String)
        ' IndexOf compares by Equals, so the stored text must match exactly, including case. A
        ' value not found selects the first entry.
        Dim i As Integer = cbo.Items.IndexOf(valor)
        cbo.SelectedIndex = If(i >= 0, i, 0)
    End Sub

    Private Sub chkGeneral_CheckedChanged(sender As Object, e As EventArgs) Handles chkGeneral.CheckedChanged
        AplicarEstadoGeneral()
    End Sub

    ''' <summary> Apaga la lista de puestos si la pregunta ya sale en todos. </summary>
    Private Sub AplicarEstadoGeneral()
        ' For a general question the list is locked, because its links are deleted on save
        ' regardless of what is checked.
        clbPuestos.Enabled = Not chkGeneral.Checked
        lblPuestos.Text = If(chkGeneral.Checked, "Se hace en TODOS los puestos:", "Puestos en los que se hace:")
        ' Only a change the user makes checks every position, as a visual cue. Unchecking general
        ' leaves the checks as they are.
        If chkGeneral.Checked AndAlso Not cargandoFicha Then
            For i As Integer = 0 To clbPuestos.Items.Count - 1
                clbPuestos.SetItemChecked(i, True)
            Next
        End If
    End Sub

    Private Sub LimpiarFicha()
        ' Held true while resetting, so setting chkGeneral to False here triggers no automatic
        ' checking. The flag is cleared before AplicarEstadoGeneral so the list is re-enabled
        ' normally.
        cargandoFicha = True
        idPreguntaActual = 0
        txtTexto.Text = ""
        cboTipo.SelectedIndex = 0
        cboCategoriaFicha.SelectedIndex = 0
        chkGeneral.Checked = False
        numRenglones.Value = 2
        chkActiva.Checked = True
        For i As Integer = 0 To clbPuestos.Items.Count - 1
            clbPuestos.SetItemChecked(i, False)
        Next
        cargandoFicha = False
        AplicarEstadoGeneral()
    End Sub

    Private Sub btnNueva_Click(sender As Object, e As EventArgs) Handles btnNueva.Click
        LimpiarFicha()
        txtTexto.Focus()
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        ' Only whitespace counts as empty; the saved text is trimmed the same way in
        ' LlenarParametrosFicha.
        If txtTexto.Text.Trim() = "" Then
            MessageBox.Show("Captura el texto de la pregunta.", "Banco de preguntas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtTexto.Focus()
            Exit Sub
        End If

        ' Remembers the id from before the transaction. If anything fails after the insert has set
        ' a new id, the catch restores it, so an uncommitted new question is still treated as new.
        Dim idYaExistente As Integer = idPreguntaActual
        Try
            Using cnx As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cnx.Open()

                ' If Commit is never reached, disposing the transaction rolls back both the
                ' question and its links.
                Using tran As MySql.Data.MySqlClient.MySqlTransaction = cnx.BeginTransaction()
                    ' 1) La pregunta en sí.
                    If idPreguntaActual = 0 Then
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                            "INSERT INTO rh_preguntas (texto, tipo, categoria, general, renglones, orden, activo) " &
                            "VALUES (@t, @ti, @c, @g, @r, " &
                            "        (SELECT * FROM (SELECT IFNULL(MAX(orden),0) + 10 FROM rh_preguntas) x), @a)", cnx, tran)
                            LlenarParametrosFicha(cmd)
                            cmd.ExecuteNonQuery()
                            ' The link rows below need this id. Updates keep their existing orden,
                            ' so editing does not move a question in the list.
                            idPreguntaActual = CInt(cmd.LastInsertedId)
                        End Using
                    Else
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                            "UPDATE rh_preguntas SET texto=@t, tipo=@ti, categoria=@c, general=@g, renglones=@r, activo=@a, updated_at=NOW() WHERE id=@id", cnx, tran)
                            LlenarParametrosFicha(cmd)
                            cmd.Parameters.AddWithValue("@id", idPreguntaActual)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' 2) Los puestos en los que se hace. Borro y vuelvo a crear
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "DELETE FROM rh_puesto_pregunta WHERE id_pregunta = @id", cnx, tran)
                        cmd.Parameters.AddWithValue("@id", idPreguntaActual)
                        cmd.ExecuteNonQuery()
                    End Using
                    If Not chkGeneral.Checked Then
                        Dim orden As Integer = 0
                        For i As Integer = 0 To clbPuestos.Items.Count - 1
                            If clbPuestos.GetItemChecked(i) Then
                                ' Links are numbered in steps of 10 in list order. If only the 2nd
                                ' and 5th positions are checked, they get 10 and 20.
                                orden += 10
                                Dim item As ItemPuesto = DirectCast(clbPuestos.Items(i), ItemPuesto)
                                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                                    "INSERT IGNORE INTO rh_puesto_pregunta (id_puesto, id_pregunta, orden) " &
                                    "VALUES (@p, @q, @o)", cnx, tran)
                                    cmd.Parameters.AddWithValue("@p", item.Id)
                                    cmd.Parameters.AddWithValue("@q", idPreguntaActual)
                                    cmd.Parameters.AddWithValue("@o", orden)
                                    cmd.ExecuteNonQuery()
                                End Using
                            End If
                        Next
                    End If
                    tran.Commit()
                End Using
            End Using
            ' Keeps the committed id, including a newly assigned one, for selecting the row after
            ' the reload.
            idYaExistente = idPreguntaActual
            CargarPreguntas()
            ' Selecting the row fires SelectionChanged, which reloads the panel from the database
            ' with what was just saved.
            SeleccionarEnGrid(idYaExistente)
        Catch ex As Exception
            idPreguntaActual = idYaExistente
            MessageBox.Show("Error al guardar: " & ex.Message, "Banco de preguntas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the insert and the update so both write identical values. Check boxes are stored
    ''' as 1 or 0, matching the "= 1" tests used when reading.
    ''' </summary>
    Private Sub LlenarParametrosFicha(cmd As MySql.Data.MySqlClient.MySqlCommand)
        cmd.Parameters.AddWithValue("@t", txtTexto.Text.Trim())
        cmd.Parameters.AddWithValue("@ti", Convert.ToString(cboTipo.SelectedItem))
        cmd.Parameters.AddWithValue("@c", Convert.ToString(cboCategoriaFicha.SelectedItem))
        cmd.Parameters.AddWithValue("@g", If(chkGeneral.Checked, 1, 0))
        ' NumericUpDown.Value is Decimal, and the control limits it to whole numbers from 1 to 10.
        cmd.Parameters.AddWithValue("@r", CInt(numRenglones.Value))
        cmd.Parameters.AddWithValue("@a", If(chkActiva.Checked, 1, 0))
    End Sub

    Private Sub SeleccionarEnGrid(id As Integer)
        ' Only rows that passed the current filters exist in the grid. A question hidden by a
        ' filter is not found, and the message below is shown instead.
        For Each fila As DataGridViewRow In dgv.Rows
            If Convert.ToInt32(fila.Cells("id").Value) = id Then
                fila.Selected = True
                ' Setting CurrentCell makes it the current row, which fires dgv_SelectionChanged
                ' and loads that question into the panel.
                dgv.CurrentCell = fila.Cells("texto")
                Exit Sub
            End If
        Next
        ' Si no la encuentra es porque el filtro se la está escondiendo.
        MessageBox.Show("Se guardó, pero el filtro de arriba la deja fuera de la lista.", "Banco de preguntas", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        ' Closing does not save; any unsaved changes in the panel are discarded.
        Me.Close()
    End Sub

End Class
