' Maintains the job-position catalogue in the puestos_empleado table through a grid and an edit
' panel. Load builds the layout and grid columns in code, fills the grid, then clears the panel.
' Clicking a row copies it into the panel and sets idSeleccionado, which switches the buttons from
' insert mode to edit mode; each successful write reloads the grid and returns to insert mode.
' Each operation opens its own connection from variables.ObtenerConexion and reports errors in a
' message box instead of throwing. The id of the last inserted row is exposed through IdGuardado.
Imports MySql.Data.MySqlClient

Public Class crudPuestosEmpleado
    Implements IFormAltaRapida

    ''' <summary>
    ''' Order matters: the columns must exist before CargarGrid binds data, and LimpiarCampos then
    ''' sets the button states for insert mode.
    ''' </summary>
    Private Sub crudPuestosEmpleado_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        CargarGrid()
        LimpiarCampos()
    End Sub

    Private Sub PrepararFormulario()
        Text = "CRUD de Puestos"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(760, 520)
        MinimumSize = New Size(760, 520)
        AutoScroll = True
        AutoScrollMinSize = New Size(760, 520)

        lblBuscar.Text = "Buscar"
        lblBuscar.AutoSize = True
        lblBuscar.Location = New Point(24, 24)

        txtBuscar.Location = New Point(120, 22)
        txtBuscar.Size = New Size(300, 22)

        btnBuscar.Text = "Buscar"
        btnBuscar.Location = New Point(440, 20)
        btnBuscar.Size = New Size(90, 28)

        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Point(540, 20)
        btnRefrescar.Size = New Size(90, 28)

        lblDescripcion.Text = "Puesto"
        lblDescripcion.AutoSize = True
        lblDescripcion.Location = New Point(24, 78)

        txtDescripcion.Location = New Point(120, 75)
        txtDescripcion.Size = New Size(360, 22)

        chkActivo.Text = "Activo"
        chkActivo.Location = New Point(510, 73)
        chkActivo.Size = New Size(100, 24)
        chkActivo.Checked = True

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(620, 70)
        btnNuevo.Size = New Size(100, 30)

        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(620, 110)
        btnGuardar.Size = New Size(100, 30)

        btnActualizar.Text = "Actualizar"
        btnActualizar.Location = New Point(620, 150)
        btnActualizar.Size = New Size(100, 30)

        btnDesactivar.Text = "Desactivar"
        btnDesactivar.Location = New Point(620, 190)
        btnDesactivar.Size = New Size(100, 30)

        btnActivar.Text = "Activar"
        btnActivar.Location = New Point(620, 230)
        btnActivar.Size = New Size(100, 30)

        btnPerfil.Text = "Perfil del puesto..."
        btnPerfil.Location = New Point(620, 270)
        btnPerfil.Size = New Size(100, 46)
        btnPerfil.Enabled = False
        ' Evaluated once at load: the profile button stays hidden when the form is shown modally,
        ' when RH is not enabled, or when the session lacks the rhPerfilPuesto permission; when
        ' visible it is enabled only while a row is selected.
        btnPerfil.Visible = (Not Modal) AndAlso EmpresaConfiguracion.RhHabilitado() AndAlso Sesion.TienePermiso("rhPerfilPuesto")

        dgvPuestos.Location = New Point(24, 130)
        dgvPuestos.Size = New Size(570, 350)
        dgvPuestos.AllowUserToAddRows = False
        dgvPuestos.AllowUserToDeleteRows = False
        dgvPuestos.ReadOnly = True
        dgvPuestos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvPuestos.MultiSelect = False
        dgvPuestos.RowHeadersVisible = False
        ' Columns are declared by hand so only these four appear; the loop below binds each one to
        ' the query column of the same name, so renaming a column here or an alias in the SELECT
        ' breaks the binding.
        dgvPuestos.AutoGenerateColumns = False
        dgvPuestos.Columns.Clear()
        dgvPuestos.Columns.Add("id", "ID")
        dgvPuestos.Columns.Add("descripcion", "Puesto")
        dgvPuestos.Columns.Add("activo", "activo")
        dgvPuestos.Columns.Add("activo_texto", "Activo")
        For Each col As DataGridViewColumn In dgvPuestos.Columns
            col.DataPropertyName = col.Name
        Next
        ' Kept but hidden so CargarDetalle can read the stored flag, while users see the Si/No
        ' text column instead.
        dgvPuestos.Columns("activo").Visible = False
        dgvPuestos.Columns("id").Width = 60
        dgvPuestos.Columns("descripcion").Width = 360
        dgvPuestos.Columns("activo_texto").Width = 90

        Controls.AddRange(New Control() {
            lblBuscar, txtBuscar, btnBuscar, btnRefrescar,
            lblDescripcion, txtDescripcion, chkActivo,
            btnNuevo, btnGuardar, btnActualizar, btnDesactivar, btnActivar, btnPerfil, dgvPuestos
        })
    End Sub

    Private Sub CargarGrid(Optional filtro As String = "")
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                ' An empty filter makes the first WHERE condition true and returns every row;
                ' otherwise only descriptions containing the text match, e.g. 'ven' matches any
                ' description with 'ven' inside it.
                Dim consulta As String = "SELECT id, descripcion, activo, IF(activo = 1, 'Si', 'No') AS activo_texto FROM puestos_empleado WHERE @filtro = '' OR descripcion LIKE CONCAT('%', @filtro, '%') ORDER BY descripcion"
                Using adapter As New MySqlDataAdapter(consulta, conn)
                    ' Trimming means a filter made only of spaces behaves like no filter.
                    adapter.SelectCommand.Parameters.AddWithValue("@filtro", filtro.Trim())
                    Dim dt As New DataTable()
                    adapter.Fill(dt)
                    dgvPuestos.DataSource = dt
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar puestos: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub LimpiarCampos()
        ' Zero marks insert mode: Actualizar, CambiarActivo and btnPerfil_Click all stop early
        ' while it is 0.
        idSeleccionado = 0
        txtDescripcion.Clear()
        chkActivo.Checked = True
        btnGuardar.Enabled = True
        btnActualizar.Enabled = False
        btnDesactivar.Enabled = False
        btnActivar.Enabled = False
        btnPerfil.Enabled = False
        txtDescripcion.Focus()
    End Sub

    ''' <summary>
    ''' The only rule enforced is a non-blank description; duplicates are not checked here.
    ''' </summary>
    Private Function Validar() As Boolean
        If txtDescripcion.Text.Trim() = "" Then
            MessageBox.Show("Captura el puesto.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDescripcion.Focus()
            Return False
        End If
        Return True
    End Function

    Private Sub Guardar()
        If Not Validar() Then Exit Sub
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                Using cmd As New MySqlCommand("INSERT INTO puestos_empleado(descripcion, activo) VALUES(@descripcion, @activo)", conn)
                    cmd.Parameters.AddWithValue("@descripcion", txtDescripcion.Text.Trim())
                    cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))
                    cmd.ExecuteNonQuery()
                    ' Kept for IdGuardado; it survives the LimpiarCampos call that follows, which
                    ' only resets idSeleccionado.
                    idUltimoGuardado = CInt(cmd.LastInsertedId)
                End Using
            End Using
            ' Reloads without the search text, so the grid shows all rows even if txtBuscar still
            ' holds a filter.
            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al guardar puesto: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Actualizar()
        If idSeleccionado = 0 Then Exit Sub
        If Not Validar() Then Exit Sub

        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()

                ' Unlike CambiarActivo, this writes both fields, so the checkbox state is saved
                ' here as well.
                Using cmd As New MySqlCommand("UPDATE puestos_empleado SET descripcion=@descripcion, activo=@activo WHERE id=@id", conn)
                    cmd.Parameters.AddWithValue("@descripcion", txtDescripcion.Text.Trim())
                    cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using

                ' Employee rows store the position name as text alongside id_puesto; this copies
                ' the new description to every employee linked to this id, using the same
                ' connection.
                Using cmdSync As New MySqlCommand("UPDATE empleadosreal SET puesto=@descripcion WHERE id_puesto=@id", conn)
                    cmdSync.Parameters.AddWithValue("@descripcion", txtDescripcion.Text.Trim())
                    cmdSync.Parameters.AddWithValue("@id", idSeleccionado)
                    cmdSync.ExecuteNonQuery()
                End Using
            End Using

            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al actualizar puesto: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' activo is 0 or 1, coming from the Desactivar and Activar buttons; only the flag is written,
    ''' and the following LimpiarCampos clears any unsaved edit in the description box.
    ''' </summary>
    Private Sub CambiarActivo(activo As Integer)
        If idSeleccionado = 0 Then Exit Sub
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                Using cmd As New MySqlCommand("UPDATE puestos_empleado SET activo=@activo WHERE id=@id", conn)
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
        ' Setting the id here is what moves the form from insert mode to edit mode.
        idSeleccionado = CInt(fila.Cells("id").Value)
        txtDescripcion.Text = fila.Cells("descripcion").Value.ToString()
        ' The hidden column holds the stored flag (TINYINT(1), read as Boolean). The buttons
        ' below follow the stored state, not later ticks of the checkbox.
        chkActivo.Checked = Convert.ToBoolean(fila.Cells("activo").Value)

        ' Guardar is disabled so a selected row cannot be inserted again, and only the button for
        ' the opposite state is enabled.
        btnGuardar.Enabled = False
        btnActualizar.Enabled = True
        btnDesactivar.Enabled = chkActivo.Checked
        btnActivar.Enabled = Not chkActivo.Checked
        btnPerfil.Enabled = True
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

    Private Sub btnPerfil_Click(sender As Object, e As EventArgs) Handles btnPerfil.Click
        ' Shown when no row has been chosen; the button itself is enabled only by CargarDetalle.
        If idSeleccionado = 0 Then
            MessageBox.Show("Elige primero un puesto de la lista.", "Perfil del puesto", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The dialog receives the selected id, gets the visual theme before it is shown, and is
        ' disposed once closed.
        Using perfil As New rhPerfilPuesto(idSeleccionado)
            TemaVisual.AplicarTema(perfil)
            perfil.ShowDialog(Me)
        End Using
    End Sub

    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        CargarGrid(txtBuscar.Text)
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        ' Clearing the search box first keeps it consistent with the unfiltered reload.
        txtBuscar.Clear()
        CargarGrid()
    End Sub

    Private Sub dgvPuestos_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvPuestos.CellClick
        ' RowIndex is -1 for header clicks, which must not load a row.
        If e.RowIndex >= 0 Then
            CargarDetalle(dgvPuestos.Rows(e.RowIndex))
        End If
    End Sub

    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Stays 0 until an insert succeeds on this form instance.
    ''' </summary>
    Private idUltimoGuardado As Integer = 0

    ''' <summary>
    ''' Lets a caller that opened this form through IFormAltaRapida pick up the id of the position
    ''' just created; 0 means nothing was saved.
    ''' </summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return idUltimoGuardado
        End Get
    End Property
End Class
