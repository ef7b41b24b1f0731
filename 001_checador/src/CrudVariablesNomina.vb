''' <summary>
''' A Windows Forms screen for maintaining the variables_nomina table in MySQL: it lays out its
''' controls in code, lists every row in a read-only grid, and inserts, edits or toggles the activo
''' flag of one row at a time. The field idSeleccionado ties the flow together: clicking a grid row
''' loads that row into the fields and stores its id, which Actualizar and CambiarActivo then
''' target, while LimpiarCampos resets it to 0 to return to new-record mode. Every successful write
''' reloads the whole grid and clears the fields, and each database step opens its own connection
''' from variables.ObtenerConexion inside Using blocks.
''' </summary>
Public Class crudVariablesNomina
    ''' <summary>
    ''' Id of the row loaded from the grid; 0 means no row is selected, so updates and status
    ''' changes do nothing, and only Guardar is enabled.
    ''' </summary>
    Private idSeleccionado As Integer = 0

    ''' <summary>
    ''' Order matters: the grid columns must exist before CargarGrid binds data, and LimpiarCampos
    ''' relies on the combo items that PrepararFormulario adds.
    ''' </summary>
    Private Sub crudVariablesNomina_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        CargarGrid()
        LimpiarCampos()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Variables de nomina"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(900, 560)
        Me.MinimumSize = New Size(800, 560)
        Me.AutoScroll = True
        Me.AutoScrollMinSize = New Size(900, 560)

        lblNombre.Text = "Nombre"
        lblNombre.AutoSize = True
        lblNombre.Location = New Point(24, 28)
        txtNombre.Location = New Point(130, 25)
        txtNombre.Size = New Size(230, 22)

        lblDescripcion.Text = "Descripcion"
        lblDescripcion.AutoSize = True
        lblDescripcion.Location = New Point(24, 68)
        txtDescripcion.Location = New Point(130, 65)
        txtDescripcion.Size = New Size(420, 22)

        lblTipoDato.Text = "Tipo dato"
        lblTipoDato.AutoSize = True
        lblTipoDato.Location = New Point(24, 108)
        cboTipoDato.Location = New Point(130, 105)
        cboTipoDato.Size = New Size(180, 22)
        cboTipoDato.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoDato.Items.AddRange(New Object() {"NUMERO", "TEXTO", "BOOLEANO", "FECHA"})

        lblOrigen.Text = "Origen"
        lblOrigen.AutoSize = True
        lblOrigen.Location = New Point(340, 108)
        cboOrigen.Location = New Point(400, 105)
        cboOrigen.Size = New Size(210, 22)
        cboOrigen.DropDownStyle = ComboBoxStyle.DropDownList
        cboOrigen.Items.AddRange(New Object() {"CALCULADA_ASISTENCIA", "DATO_EMPLEADO", "CAPTURA_NOMINA", "PRESTAMO"})

        chkActivo.Text = "Activo"
        chkActivo.Location = New Point(640, 103)
        chkActivo.Size = New Size(90, 24)
        chkActivo.Checked = True

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(740, 25)
        btnNuevo.Size = New Size(110, 30)

        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(740, 65)
        btnGuardar.Size = New Size(110, 30)

        btnActualizar.Text = "Actualizar"
        btnActualizar.Location = New Point(740, 105)
        btnActualizar.Size = New Size(110, 30)

        btnDesactivar.Text = "Desactivar"
        btnDesactivar.Location = New Point(740, 145)
        btnDesactivar.Size = New Size(110, 30)

        btnActivar.Text = "Activar"
        btnActivar.Location = New Point(740, 185)
        btnActivar.Size = New Size(110, 30)

        dgvVariables.Location = New Point(24, 160)
        dgvVariables.Size = New Size(690, 360)
        dgvVariables.AllowUserToAddRows = False
        dgvVariables.AllowUserToDeleteRows = False
        dgvVariables.ReadOnly = True
        dgvVariables.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvVariables.MultiSelect = False
        dgvVariables.RowHeadersVisible = False
        dgvVariables.AutoGenerateColumns = False

        ' Columns are built before the controls are added and before any data is bound.
        PrepararGrid()

        Me.Controls.AddRange(New Control() {lblNombre, txtNombre, lblDescripcion, txtDescripcion, lblTipoDato, cboTipoDato, lblOrigen, cboOrigen, chkActivo, btnNuevo, btnGuardar, btnActualizar, btnDesactivar, btnActivar, dgvVariables})
    End Sub

    Private Sub PrepararGrid()
        ' Clearing first lets this run again without duplicating columns.
        dgvVariables.Columns.Clear()

        ' With AutoGenerateColumns off, only these seven columns are shown, and each
        ' DataPropertyName must equal a column alias from the SELECT in CargarGrid; headers swap
        ' underscores for spaces, so "tipo_dato" shows as "tipo dato".
        For Each nombreColumna In New String() {"id", "nombre", "descripcion", "tipo_dato", "origen", "activo", "activo_texto"}
            dgvVariables.Columns.Add(nombreColumna, nombreColumna.Replace("_", " "))
            dgvVariables.Columns(nombreColumna).DataPropertyName = nombreColumna
        Next

        dgvVariables.Columns("id").Width = 50
        dgvVariables.Columns("nombre").Width = 150
        dgvVariables.Columns("descripcion").Width = 250
        dgvVariables.Columns("tipo_dato").Width = 90
        dgvVariables.Columns("origen").Width = 150
        ' Hidden but kept, because CargarDetalle reads the raw activo value from this cell.
        dgvVariables.Columns("activo").Visible = False
        dgvVariables.Columns("activo_texto").Width = 70
    End Sub

    ''' <summary>
    ''' Replaces the grid's DataSource with a fresh DataTable of all rows sorted by nombre; if the
    ''' query fails, a message is shown and the previous data stays bound.
    ''' </summary>
    Private Sub CargarGrid()
        Try
            Using conex = variables.ObtenerConexion()
                conex.Open()

                ' activo_texto is computed in SQL: activo 1 gives 'Si', any other value gives
                ' 'No'.
                Using adapter As New MySql.Data.MySqlClient.MySqlDataAdapter("SELECT id, nombre, descripcion, tipo_dato, origen, activo, IF(activo=1,'Si','No') AS activo_texto FROM variables_nomina ORDER BY nombre", conex)
                    Dim tabla As New DataTable()
                    adapter.Fill(tabla)
                    dgvVariables.DataSource = tabla
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar variables: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the form to new-record mode: with the item lists from PrepararFormulario, index 0
    ''' selects "NUMERO" and index 2 selects "CAPTURA_NOMINA", and only Guardar stays enabled.
    ''' </summary>
    Private Sub LimpiarCampos()
        idSeleccionado = 0
        txtNombre.Clear()
        txtDescripcion.Clear()
        If cboTipoDato.Items.Count > 0 Then cboTipoDato.SelectedIndex = 0
        If cboOrigen.Items.Count > 0 Then cboOrigen.SelectedIndex = 2
        chkActivo.Checked = True
        btnGuardar.Enabled = True
        btnActualizar.Enabled = False
        btnDesactivar.Enabled = False
        btnActivar.Enabled = False
    End Sub

    ''' <summary>
    ''' Trim makes whitespace-only input count as empty; the combos are DropDownList, so
    ''' SelectedIndex is -1 only when nothing is selected.
    ''' </summary>
    Private Function Validar() As Boolean
        If txtNombre.Text.Trim() = "" OrElse txtDescripcion.Text.Trim() = "" Then
            MessageBox.Show("Captura nombre y descripcion.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If cboTipoDato.SelectedIndex < 0 OrElse cboOrigen.SelectedIndex < 0 Then
            MessageBox.Show("Selecciona tipo de dato y origen.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Inserts a new row from the fields; the grid reload and clearing run only after
    ''' ExecuteNonQuery succeeds, so a failed insert leaves the typed values in place for another
    ''' try.
    ''' </summary>
    Private Sub Guardar()
        If Not Validar() Then Exit Sub

        Try
            Using conex = variables.ObtenerConexion()
                conex.Open()

                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("INSERT INTO variables_nomina(nombre, descripcion, tipo_dato, origen, activo) VALUES(@nombre,@descripcion,@tipo,@origen,@activo)", conex)
                    AgregarParametros(cmd)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al guardar variable: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Exits silently when no row is loaded; otherwise it overwrites all five columns of that row
    ''' with the current field values.
    ''' </summary>
    Private Sub Actualizar()
        If idSeleccionado = 0 OrElse Not Validar() Then Exit Sub

        Try
            Using conex = variables.ObtenerConexion()
                conex.Open()

                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("UPDATE variables_nomina SET nombre=@nombre, descripcion=@descripcion, tipo_dato=@tipo, origen=@origen, activo=@activo WHERE id=@id", conex)
                    AgregarParametros(cmd)
                    ' @id is added after the shared parameters; it is the only one not supplied by
                    ' AgregarParametros.
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al actualizar variable: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the INSERT and the full UPDATE, so both store the same normalised values.
    ''' </summary>
    Private Sub AgregarParametros(cmd As MySql.Data.MySqlClient.MySqlCommand)
        ' The name is trimmed and lower-cased, e.g. "  SueldoBase " is stored as "sueldobase"; the
        ' description is only trimmed and keeps its case.
        cmd.Parameters.AddWithValue("@nombre", txtNombre.Text.Trim().ToLower())
        cmd.Parameters.AddWithValue("@descripcion", txtDescripcion.Text.Trim())
        cmd.Parameters.AddWithValue("@tipo", cboTipoDato.Text)
        cmd.Parameters.AddWithValue("@origen", cboOrigen.Text)
        ' The checkbox is stored as the integer 1 or 0, matching the activo=1 test in CargarGrid.
        cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))
    End Sub

    ''' <summary>
    ''' Changes only the activo column of the loaded row; unsaved edits in the other fields are not
    ''' written and are discarded by the LimpiarCampos that follows.
    ''' </summary>
    Private Sub CambiarActivo(activo As Integer)
        If idSeleccionado = 0 Then Exit Sub

        Try
            Using conex = variables.ObtenerConexion()
                conex.Open()

                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("UPDATE variables_nomina SET activo=@activo WHERE id=@id", conex)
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

    ''' <summary>
    ''' Copies one grid row into the fields and stores its id; it reads the cells by the column
    ''' names set in PrepararGrid.
    ''' </summary>
    Private Sub CargarDetalle(fila As DataGridViewRow)
        idSeleccionado = CInt(fila.Cells("id").Value)
        txtNombre.Text = fila.Cells("nombre").Value.ToString()
        txtDescripcion.Text = fila.Cells("descripcion").Value.ToString()
        cboTipoDato.Text = fila.Cells("tipo_dato").Value.ToString()
        cboOrigen.Text = fila.Cells("origen").Value.ToString()
        ' The stored integer becomes the checkbox state: 1 gives True, 0 gives False.
        chkActivo.Checked = Convert.ToBoolean(fila.Cells("activo").Value)
        ' Guardar is turned off so a loaded row is saved through Actualizar instead of being
        ' inserted as a new row.
        btnGuardar.Enabled = False
        btnActualizar.Enabled = True
        ' Only the status change that applies is offered: an active row enables Desactivar, an
        ' inactive one enables Activar.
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
        ' 0 is written to activo, which CargarGrid then shows as "No".
        CambiarActivo(0)
    End Sub

    Private Sub btnActivar_Click(sender As Object, e As EventArgs) Handles btnActivar.Click
        CambiarActivo(1)
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarCampos()
    End Sub

    Private Sub dgvVariables_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvVariables.CellClick
        ' Clicks on the header row report RowIndex -1 and are ignored.
        If e.RowIndex >= 0 Then
            CargarDetalle(dgvVariables.Rows(e.RowIndex))
        End If
    End Sub
End Class
