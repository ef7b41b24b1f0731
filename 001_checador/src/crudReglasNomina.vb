' Maintains rules stored as a header row in reglas_nomina plus one condition row and one action
' row, through a form whose layout is built entirely in code at load time. On load the variable
' list fills cboCampo, the grid is read from the database, and the editors are cleared into insert
' mode. Clicking a grid row copies its values into the editors and switches to edit mode by
' setting idSeleccionado, which Actualizar and CambiarActivo require to be non-zero. Guardar and
' Actualizar write header and details inside one transaction and share GuardarDetalleRegla for the
' detail inserts. Every successful write reloads the grid and clears the form back to insert mode.
Imports MySql.Data.MySqlClient

Partial Public Class crudReglasNomina
    Implements IFormAltaRapida

    ''' <summary>
    ''' Id of the rule loaded from the grid; 0 means insert mode, in which Actualizar and
    ''' CambiarActivo return without doing anything. LimpiarCampos resets it to 0.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Set only after Guardar commits, so it stays 0 until a rule is inserted; Actualizar never
    ''' changes it. Exposed through IFormAltaRapida.IdGuardado.
    ''' </summary>
    Private idUltimoGuardado As Integer = 0

    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return idUltimoGuardado
        End Get
    End Property

    ''' <summary>
    ''' LimpiarCampos runs last so that it undoes the automatic first-item selection that binding a
    ''' DataSource to cboCampo in CargarVariables produces, leaving every editor empty.
    ''' </summary>
    Private Sub crudReglasNomina_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        CargarVariables()
        CargarGrid()
        LimpiarCampos()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Reglas de nomina"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(980, 650)
        Me.MinimumSize = New Size(800, 600)
        Me.AutoScroll = True
        ' AutoScrollMinSize equals the design size, so when the window is shrunk toward
        ' MinimumSize (800x600) scroll bars appear instead of clipping the buttons at x=800 or the
        ' grid.
        Me.AutoScrollMinSize = New Size(980, 650)

        lblNombre.Text = "Nombre"
        lblNombre.AutoSize = True
        lblNombre.Location = New Point(24, 28)
        txtNombre.Location = New Point(125, 25)
        txtNombre.Size = New Size(340, 22)

        lblDescripcion.Text = "Descripcion"
        lblDescripcion.AutoSize = True
        lblDescripcion.Location = New Point(24, 68)
        txtDescripcion.Location = New Point(125, 65)
        txtDescripcion.Size = New Size(520, 22)

        lblCampo.Text = "Si campo"
        lblCampo.AutoSize = True
        lblCampo.Location = New Point(24, 118)
        cboCampo.Location = New Point(125, 115)
        cboCampo.Size = New Size(180, 22)
        cboCampo.DropDownStyle = ComboBoxStyle.DropDownList

        lblOperador.Text = "Operador"
        lblOperador.AutoSize = True
        lblOperador.Location = New Point(320, 118)
        cboOperador.Location = New Point(395, 115)
        cboOperador.Size = New Size(90, 22)
        cboOperador.DropDownStyle = ComboBoxStyle.DropDownList
        ' The chosen text is stored verbatim in the condition's operador column, and CargarDetalle
        ' selects it again by assigning Text, so these strings must match what is stored.
        cboOperador.Items.AddRange(New Object() {"=", "<>", ">", ">=", "<", "<="})

        lblValorCondicion.Text = "Valor"
        lblValorCondicion.AutoSize = True
        lblValorCondicion.Location = New Point(505, 118)
        txtValorCondicion.Location = New Point(555, 115)
        txtValorCondicion.Size = New Size(120, 22)

        lblAccion.Text = "Entonces"
        lblAccion.AutoSize = True
        lblAccion.Location = New Point(24, 158)
        cboAccion.Location = New Point(125, 155)
        cboAccion.Size = New Size(220, 22)
        cboAccion.DropDownStyle = ComboBoxStyle.DropDownList
        ' The selected text is saved as-is into reglas_nomina_acciones.accion; renaming an entry
        ' here leaves older stored rules unmatched when they are loaded back into this list.
        cboAccion.Items.AddRange(New Object() {"PAGAR_CONCEPTO", "NO_PAGAR_CONCEPTO", "MULTIPLICAR_FACTOR", "REQUERIR_APROBACION", "APLICAR_PRESTAMO"})

        lblValorAccion.Text = "Valor accion"
        lblValorAccion.AutoSize = True
        lblValorAccion.Location = New Point(365, 158)
        txtValorAccion.Location = New Point(455, 155)
        txtValorAccion.Size = New Size(120, 22)

        chkActivo.Text = "Activo"
        chkActivo.Location = New Point(610, 153)
        chkActivo.Size = New Size(90, 24)
        chkActivo.Checked = True

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(800, 25)
        btnNuevo.Size = New Size(120, 30)

        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(800, 65)
        btnGuardar.Size = New Size(120, 30)

        btnActualizar.Text = "Actualizar"
        btnActualizar.Location = New Point(800, 105)
        btnActualizar.Size = New Size(120, 30)

        btnDesactivar.Text = "Desactivar"
        btnDesactivar.Location = New Point(800, 145)
        btnDesactivar.Size = New Size(120, 30)

        btnActivar.Text = "Activar"
        btnActivar.Location = New Point(800, 185)
        btnActivar.Size = New Size(120, 30)

        dgvReglas.Location = New Point(24, 230)
        dgvReglas.Size = New Size(920, 380)
        dgvReglas.AllowUserToAddRows = False
        dgvReglas.AllowUserToDeleteRows = False
        dgvReglas.ReadOnly = True
        dgvReglas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvReglas.MultiSelect = False
        dgvReglas.RowHeadersVisible = False
        ' Turning off auto-generation keeps only the columns created in PrepararGrid, which bind
        ' to the DataTable through DataPropertyName.
        dgvReglas.AutoGenerateColumns = False
        PrepararGrid()

        ' The controls only appear once added to the form's collection; their positions are the
        ' fixed pixel values set above.
        Me.Controls.AddRange(New Control() {
            lblNombre, txtNombre,
            lblDescripcion, txtDescripcion,
            lblCampo, cboCampo,
            lblOperador, cboOperador,
            lblValorCondicion, txtValorCondicion,
            lblAccion, cboAccion,
            lblValorAccion, txtValorAccion,
            chkActivo,
            btnNuevo, btnGuardar, btnActualizar, btnDesactivar, btnActivar,
            dgvReglas
        })
    End Sub

    Private Sub PrepararGrid()
        dgvReglas.Columns.Clear()
        ' Each column name equals a column alias of the SELECT in CargarGrid, and CargarDetalle
        ' reads cells by these same names; the header is the name with underscores turned into
        ' spaces, e.g. "valor_condicion" becomes "valor condicion".
        For Each nombre As String In {"id", "nombre", "descripcion", "campo", "operador", "valor_condicion", "accion", "valor_accion", "activo", "activo_texto"}
            dgvReglas.Columns.Add(nombre, nombre.Replace("_", " "))
            dgvReglas.Columns(nombre).DataPropertyName = nombre
        Next
        dgvReglas.Columns("id").Width = 50
        dgvReglas.Columns("nombre").Width = 190
        dgvReglas.Columns("descripcion").Width = 220
        dgvReglas.Columns("campo").Width = 110
        dgvReglas.Columns("operador").Width = 70
        dgvReglas.Columns("valor_condicion").Width = 90
        dgvReglas.Columns("accion").Width = 160
        dgvReglas.Columns("valor_accion").Width = 90
        ' Hidden but still bound, because CargarDetalle reads the raw flag from it; users see the
        ' Si/No text from activo_texto instead.
        dgvReglas.Columns("activo").Visible = False
        dgvReglas.Columns("activo_texto").Width = 70
    End Sub

    Private Sub CargarGrid()
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' LEFT JOINs keep rules that have no active detail rows, and IFNULL turns their
                ' missing values into empty strings so CargarDetalle can call ToString safely.
                ' Only detail rows with orden=1 and activo=1 are joined; if a rule has several
                ' such rows it appears once per combination.
                Dim sql As String = "SELECT r.id, r.nombre, IFNULL(r.descripcion,'') AS descripcion, IFNULL(c.campo,'') AS campo, IFNULL(c.operador,'') AS operador, " &
                                    "IFNULL(c.valor,'') AS valor_condicion, IFNULL(a.accion,'') AS accion, IFNULL(a.valor,'') AS valor_accion, r.activo, " &
                                    "IF(r.activo=1,'Si','No') AS activo_texto " &
                                    "FROM reglas_nomina r " &
                                    "LEFT JOIN reglas_nomina_condiciones c ON c.id_regla=r.id AND c.activo=1 AND c.orden=1 " &
                                    "LEFT JOIN reglas_nomina_acciones a ON a.id_regla=r.id AND a.activo=1 AND a.orden=1 " &
                                    "ORDER BY r.nombre"
                Using da As New MySqlDataAdapter(sql, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' Replacing the DataSource on every reload drops the current grid selection,
                    ' which is why callers follow this with LimpiarCampos.
                    dgvReglas.DataSource = dt
                End Using
            End Using
        Catch ex As Exception
            ' On failure the grid keeps whatever DataSource it had before.
            MessageBox.Show("Error al cargar reglas: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CargarVariables()
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' ValueMember nombre is what gets stored as the condition field, while the list
                ' shows "nombre - descripcion"; in MySQL CONCAT returns NULL when descripcion is
                ' NULL, so such a variable shows blank text.
                Using da As New MySqlDataAdapter("SELECT nombre, CONCAT(nombre, ' - ', descripcion) AS texto FROM variables_nomina WHERE activo = 1 ORDER BY nombre", cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' DataSource is assigned before ValueMember, so for a moment SelectedValue can
                    ' be a DataRowView; ValorVariableSeleccionada guards against that case.
                    cboCampo.DataSource = dt
                    cboCampo.DisplayMember = "texto"
                    cboCampo.ValueMember = "nombre"
                End Using
            End Using
        Catch ex As Exception
            ' If loading fails the combo has no data source and no items, so SeleccionarVariable
            ' falls back to setting Text and Validar blocks saving because no item can be
            ' selected.
            MessageBox.Show("No se pudieron cargar variables de nomina: " & ex.Message, "Variables", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub LimpiarCampos()
        idSeleccionado = 0
        txtNombre.Clear()
        txtDescripcion.Clear()
        cboCampo.SelectedIndex = -1
        cboOperador.SelectedIndex = -1
        txtValorCondicion.Clear()
        cboAccion.SelectedIndex = -1
        txtValorAccion.Clear()
        chkActivo.Checked = True
        btnGuardar.Enabled = True
        btnActualizar.Enabled = False
        btnDesactivar.Enabled = False
        ' Activation buttons stay disabled until a row is chosen, since they act on
        ' idSeleccionado.
        btnActivar.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns the variable name used as the condition field: the bound ValueMember when it is
    ''' available, otherwise the combo's visible text.
    ''' </summary>
    Private Function ValorVariableSeleccionada() As String
        If cboCampo.SelectedValue Is Nothing OrElse TypeOf cboCampo.SelectedValue Is DataRowView Then
            Return cboCampo.Text
        End If

        Return cboCampo.SelectedValue.ToString()
    End Function

    Private Sub SeleccionarVariable(nombre As String)
        If cboCampo.DataSource Is Nothing Then
            cboCampo.Text = nombre
            Return
        End If

        ' Tries an exact match on the value first; if that leaves nothing selected, the loop below
        ' compares names ignoring case, e.g. a stored "sueldo" still selects the item "SUELDO".
        ' With no match at all the combo stays empty and Validar will demand a choice before
        ' updating.
        cboCampo.SelectedValue = nombre

        If cboCampo.SelectedIndex < 0 Then
            For i As Integer = 0 To cboCampo.Items.Count - 1
                Dim fila As DataRowView = TryCast(cboCampo.Items(i), DataRowView)
                If fila IsNot Nothing AndAlso String.Equals(fila("nombre").ToString(), nombre, StringComparison.OrdinalIgnoreCase) Then
                    cboCampo.SelectedIndex = i
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Name, field, operator, condition value and action are required; description and action value
    ''' are optional and are stored as NULL when blank.
    ''' </summary>
    Private Function Validar() As Boolean
        If txtNombre.Text.Trim() = "" Then
            MessageBox.Show("Captura el nombre de la regla.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If cboCampo.SelectedIndex < 0 OrElse cboOperador.SelectedIndex < 0 OrElse txtValorCondicion.Text.Trim() = "" OrElse cboAccion.SelectedIndex < 0 Then
            MessageBox.Show("Captura condicion y accion.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Return True
    End Function

    Private Sub Guardar()
        If Not Validar() Then
            Return
        End If

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Header and details are inserted in one transaction; if any statement throws, the
                ' transaction is disposed without Commit and none of the rows remain.
                Using tx As MySqlTransaction = cn.BeginTransaction()
                    Dim nuevoId As Integer
                    Using cmd As New MySqlCommand("INSERT INTO reglas_nomina(nombre, descripcion, activo) VALUES(@nombre,@descripcion,@activo)", cn, tx)
                        cmd.Parameters.AddWithValue("@nombre", txtNombre.Text.Trim())
                        cmd.Parameters.AddWithValue("@descripcion", If(txtDescripcion.Text.Trim() <> "", CType(txtDescripcion.Text.Trim(), Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))
                        cmd.ExecuteNonQuery()
                        ' LastInsertedId is a Long; CInt throws on ids above Integer.MaxValue,
                        ' which lands in the Catch with the transaction rolled back.
                        nuevoId = CInt(cmd.LastInsertedId)
                    End Using

                    GuardarDetalleRegla(cn, tx, nuevoId)
                    tx.Commit()
                    ' Assigned only after Commit, so a failed save never exposes an id.
                    idUltimoGuardado = nuevoId
                End Using
            End Using

            ' Reload and clear happen only on success; after an error the user's input stays in
            ' the editors for correction.
            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al guardar regla: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Actualizar()
        ' Requires a row loaded from the grid; with idSeleccionado = 0 it returns silently.
        If idSeleccionado = 0 OrElse Not Validar() Then
            Return
        End If

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using tx As MySqlTransaction = cn.BeginTransaction()
                    Using cmd As New MySqlCommand("UPDATE reglas_nomina SET nombre=@nombre, descripcion=@descripcion, activo=@activo WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@nombre", txtNombre.Text.Trim())
                        cmd.Parameters.AddWithValue("@descripcion", If(txtDescripcion.Text.Trim() <> "", CType(txtDescripcion.Text.Trim(), Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))
                        cmd.Parameters.AddWithValue("@id", idSeleccionado)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Deletes every condition and action of the rule, including inactive ones and
                    ' any with orden other than 1, then GuardarDetalleRegla inserts exactly one of
                    ' each, so after an update a rule has one condition and one action.
                    Using cmdC As New MySqlCommand("DELETE FROM reglas_nomina_condiciones WHERE id_regla=@id", cn, tx)
                        cmdC.Parameters.AddWithValue("@id", idSeleccionado)
                        cmdC.ExecuteNonQuery()
                    End Using

                    Using cmdA As New MySqlCommand("DELETE FROM reglas_nomina_acciones WHERE id_regla=@id", cn, tx)
                        cmdA.Parameters.AddWithValue("@id", idSeleccionado)
                        cmdA.ExecuteNonQuery()
                    End Using

                    GuardarDetalleRegla(cn, tx, idSeleccionado)
                    tx.Commit()
                End Using
            End Using

            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al actualizar regla: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Must run on the caller's connection and transaction so its inserts commit or roll back
    ''' together with the header. It reads the editors directly and fixes orden and activo at 1,
    ''' which is exactly what the joins in CargarGrid look for.
    ''' </summary>
    Private Sub GuardarDetalleRegla(cn As MySqlConnection, tx As MySqlTransaction, idRegla As Integer)
        Using cmdCondicion As New MySqlCommand("INSERT INTO reglas_nomina_condiciones(id_regla,campo,operador,valor,orden,activo) VALUES(@id,@campo,@operador,@valor,1,1)", cn, tx)
            cmdCondicion.Parameters.AddWithValue("@id", idRegla)
            cmdCondicion.Parameters.AddWithValue("@campo", ValorVariableSeleccionada())
            cmdCondicion.Parameters.AddWithValue("@operador", cboOperador.Text)
            cmdCondicion.Parameters.AddWithValue("@valor", txtValorCondicion.Text.Trim())
            cmdCondicion.ExecuteNonQuery()
        End Using

        Using cmdAccion As New MySqlCommand("INSERT INTO reglas_nomina_acciones(id_regla,accion,valor,orden,activo) VALUES(@id,@accion,@valor,1,1)", cn, tx)
            cmdAccion.Parameters.AddWithValue("@id", idRegla)
            cmdAccion.Parameters.AddWithValue("@accion", cboAccion.Text)
            ' A blank action value is stored as NULL, which CargarGrid reads back as an empty
            ' string.
            cmdAccion.Parameters.AddWithValue("@valor", If(txtValorAccion.Text.Trim() <> "", CType(txtValorAccion.Text.Trim(), Object), DBNull.Value))
            cmdAccion.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Changes only the header's activo flag, outside any transaction; condition and action rows
    ''' keep their own activo value. Desactivar passes 0, so the grid then shows "No" and
    ''' reselecting the row enables only Activar.
    ''' </summary>
    Private Sub CambiarActivo(activo As Integer)
        If idSeleccionado = 0 Then
            Return
        End If

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("UPDATE reglas_nomina SET activo=@activo WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@activo", activo)
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al cambiar estatus: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CargarDetalle(fila As DataGridViewRow)
        ' The id cell comes from r.id and is never empty, so CInt succeeds for any clicked data
        ' row.
        idSeleccionado = CInt(fila.Cells("id").Value)
        txtNombre.Text = fila.Cells("nombre").Value.ToString()
        txtDescripcion.Text = fila.Cells("descripcion").Value.ToString()
        SeleccionarVariable(fila.Cells("campo").Value.ToString())
        ' On a DropDownList, assigning Text selects the matching item; a stored operator or action
        ' not found in the list leaves it unselected.
        cboOperador.Text = fila.Cells("operador").Value.ToString()
        txtValorCondicion.Text = fila.Cells("valor_condicion").Value.ToString()
        cboAccion.Text = fila.Cells("accion").Value.ToString()
        txtValorAccion.Text = fila.Cells("valor_accion").Value.ToString()
        ' The hidden activo column holds the numeric flag; Convert.ToBoolean maps 0 to False and
        ' any other value to True, and the buttons below offer only the opposite state.
        chkActivo.Checked = Convert.ToBoolean(fila.Cells("activo").Value)
        btnGuardar.Enabled = False
        btnActualizar.Enabled = True
        btnDesactivar.Enabled = chkActivo.Checked
        btnActivar.Enabled = Not chkActivo.Checked
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        Guardar()
    End Sub

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        Actualizar()
    End Sub

    Private Sub btnDesactivar_Click(sender As Object, e As EventArgs) Handles btnDesactivar.Click
        CambiarActivo(0)
    End Sub

    Private Sub btnActivar_Click(sender As Object, e As EventArgs) Handles btnActivar.Click
        CambiarActivo(1)
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarCampos()
    End Sub

    Private Sub dgvReglas_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvReglas.CellClick
        ' A click on the column header arrives with RowIndex -1 and is ignored.
        If e.RowIndex >= 0 Then
            CargarDetalle(dgvReglas.Rows(e.RowIndex))
        End If
    End Sub
End Class
