' Maintains a "jefes" table linking an employee to a branch with an active flag, through one form
' that lists, adds, edits and toggles these rows in MySQL. Employee and branch combos and the grid
' are loaded from the database, each narrowed by the session's branch filter. A grid click copies
' the row into the editor and switches Guardar into update mode through idSeleccionado.
' GuardarOActualizar runs validation and then a duplicate check before writing, and afterwards
' reloads the grid filtered to the saved employee. idFiltroGrid remembers the last grid filter so
' that reloads after a status toggle keep it.
Imports MySql.Data.MySqlClient

Public Class crudJefes
    Implements IFormAltaRapida

    ''' <summary>
    ''' Id of the jefes row being edited, or 0 in insert mode; GuardarOActualizar chooses INSERT or
    ''' UPDATE from this value.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Set only after an INSERT, and to the employee id rather than the new jefes row id; exposed
    ''' through IdGuardado.
    ''' </summary>
    Private idUltimoGuardado As Integer = 0
    ''' <summary>
    ''' Employee filter of the most recent CargarGrid call, where 0 means no filter.
    ''' </summary>
    Private idFiltroGrid As Integer = 0

    ''' <summary>
    ''' The layout must exist before the combos and grid are filled, and LimpiarCampos must run last
    ''' because each loader leaves its combo with no selection but does not reset the edit state.
    ''' </summary>
    Private Sub crudJefes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        CargarEmpleados()
        CargarSucursales()
        CargarGrid()
        LimpiarCampos()
        ActivarSeleccionTextoAlEntrar(Me)
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "CRUD de Jefes"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(940, 560)

        grpBuscar.Text = "Buscar" : grpBuscar.Location = New Point(20, 16) : grpBuscar.Size = New Size(900, 70)
        lblEmpleado.Text = "Empleado:" : lblEmpleado.Location = New Point(16, 32) : lblEmpleado.Size = New Size(70, 22)
        cmbEmpleado.Location = New Point(90, 29) : cmbEmpleado.Size = New Size(400, 24) : cmbEmpleado.DropDownStyle = ComboBoxStyle.DropDownList
        btnBuscar.Text = "Buscar" : btnBuscar.Location = New Point(510, 27) : btnBuscar.Size = New Size(100, 28)
        btnRefrescar.Text = "Refrescar" : btnRefrescar.Location = New Point(620, 27) : btnRefrescar.Size = New Size(100, 28)
        grpBuscar.Controls.Add(lblEmpleado)
        grpBuscar.Controls.Add(cmbEmpleado)
        grpBuscar.Controls.Add(btnBuscar)
        grpBuscar.Controls.Add(btnRefrescar)

        grpDatos.Text = "Datos del jefe" : grpDatos.Location = New Point(20, 96) : grpDatos.Size = New Size(900, 70)
        lblSucursal.Text = "Sucursal:" : lblSucursal.Location = New Point(16, 32) : lblSucursal.Size = New Size(70, 22)
        cmbSucursal.Location = New Point(90, 29) : cmbSucursal.Size = New Size(370, 24) : cmbSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        ' VincularAltaRapida receives a factory for a crudSucursales form and CargarSucursales as
        ' the routine that reloads this combo.
        btnNuevaSucursal = CrearBotonAltaRapida("Agregar nueva sucursal")
        btnNuevaSucursal.Location = New Point(cmbSucursal.Right + 4, cmbSucursal.Top)
        btnNuevaSucursal.Size = New Size(26, cmbSucursal.Height)
        VincularAltaRapida(btnNuevaSucursal, cmbSucursal, Function() New crudSucursales(), AddressOf CargarSucursales)
        chkActivo.Text = "Activo" : chkActivo.Location = New Point(510, 31) : chkActivo.Size = New Size(90, 24) : chkActivo.Checked = True
        btnGuardar.Text = "Guardar" : btnGuardar.Location = New Point(620, 27) : btnGuardar.Size = New Size(100, 28)
        grpDatos.Controls.Add(lblSucursal)
        grpDatos.Controls.Add(cmbSucursal)
        grpDatos.Controls.Add(btnNuevaSucursal)
        grpDatos.Controls.Add(chkActivo)
        grpDatos.Controls.Add(btnGuardar)

        dgvJefes.Location = New Point(20, 176) : dgvJefes.Size = New Size(900, 370)
        dgvJefes.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvJefes.AllowUserToAddRows = False
        dgvJefes.AllowUserToDeleteRows = False
        dgvJefes.ReadOnly = True
        dgvJefes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvJefes.MultiSelect = False
        dgvJefes.RowHeadersVisible = False
        ' Columns are declared by hand, and each DataPropertyName matches an alias in CargarGrid's
        ' SELECT, so the grid binds to the DataTable by column name.
        dgvJefes.AutoGenerateColumns = False
        dgvJefes.Columns.Clear()
        dgvJefes.Columns.Add("id", "ID")
        dgvJefes.Columns.Add("id_empleado", "id_empleado")
        dgvJefes.Columns.Add("empleado", "Empleado")
        dgvJefes.Columns.Add("numero_empleado", "Numero")
        dgvJefes.Columns.Add("id_sucursal", "id_sucursal")
        dgvJefes.Columns.Add("sucursal", "Sucursal")
        Dim colActivo As New DataGridViewCheckBoxColumn()
        colActivo.Name = "activo" : colActivo.HeaderText = "Activo" : colActivo.DataPropertyName = "activo"
        dgvJefes.Columns.Add(colActivo)
        dgvJefes.Columns.Add("fecha_alta", "Fecha alta")
        dgvJefes.Columns("id").DataPropertyName = "id"
        dgvJefes.Columns("id_empleado").DataPropertyName = "id_empleado"
        dgvJefes.Columns("empleado").DataPropertyName = "empleado"
        dgvJefes.Columns("numero_empleado").DataPropertyName = "numero_empleado"
        dgvJefes.Columns("id_sucursal").DataPropertyName = "id_sucursal"
        dgvJefes.Columns("sucursal").DataPropertyName = "sucursal"
        dgvJefes.Columns("fecha_alta").DataPropertyName = "fecha_alta"
        ' Both id columns stay in the grid while hidden, because CargarDetalle reads them to set
        ' the combos' SelectedValue.
        dgvJefes.Columns("id_empleado").Visible = False
        dgvJefes.Columns("id_sucursal").Visible = False
        dgvJefes.Columns("id").Width = 60
        dgvJefes.Columns("empleado").Width = 280
        dgvJefes.Columns("numero_empleado").Width = 100
        dgvJefes.Columns("sucursal").Width = 200
        dgvJefes.Columns("activo").Width = 70
        dgvJefes.Columns("fecha_alta").Width = 140

        Me.Controls.Add(grpBuscar)
        Me.Controls.Add(grpDatos)
        Me.Controls.Add(dgvJefes)
    End Sub

    ''' <summary>
    ''' Setting idSeleccionado to 0 returns the form to insert mode, and the button text follows
    ''' that mode.
    ''' </summary>
    Private Sub LimpiarCampos()
        idSeleccionado = 0
        If cmbEmpleado.Items.Count > 0 Then cmbEmpleado.SelectedIndex = -1
        If cmbSucursal.Items.Count > 0 Then cmbSucursal.SelectedIndex = -1
        chkActivo.Checked = True
        btnGuardar.Text = "Guardar"
    End Sub

    ''' <summary>
    ''' Matches combo items by id, so a row whose employee or branch is missing from a filtered or
    ''' inactive-only combo list may leave that combo without the expected selection.
    ''' </summary>
    Private Sub CargarDetalle(fila As DataGridViewRow)
        idSeleccionado = Convert.ToInt32(fila.Cells("id").Value)
        cmbEmpleado.SelectedValue = Convert.ToInt32(fila.Cells("id_empleado").Value)
        cmbSucursal.SelectedValue = Convert.ToInt32(fila.Cells("id_sucursal").Value)
        ' The active flag is read as an integer and compared with 1, so any other stored value
        ' shows as unchecked.
        chkActivo.Checked = Convert.ToInt32(fila.Cells("activo").Value) = 1
        btnGuardar.Text = "Actualizar"
    End Sub

    ''' <summary>
    ''' Returns the selected id, or 0 when nothing usable is selected; callers treat 0 as "none"
    ''' because every check tests for values above 0.
    ''' </summary>
    Private Function ValorEnteroCombo(combo As ComboBox) As Integer
        If combo.SelectedIndex = -1 OrElse combo.SelectedValue Is Nothing Then Return 0
        ' While DataSource is being bound and before ValueMember is set, SelectedValue can be the
        ' row object itself, so this case is reported as 0 and not parsed.
        If TypeOf combo.SelectedValue Is DataRowView Then Return 0
        Dim valor As Integer
        If Integer.TryParse(combo.SelectedValue.ToString(), valor) Then Return valor
        Return 0
    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure, moving focus to the combo at fault.
    ''' </summary>
    Private Function ValidarDatos() As Boolean
        If ValorEnteroCombo(cmbEmpleado) <= 0 Then
            MessageBox.Show("Selecciona un empleado.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbEmpleado.Focus()
            Return False
        End If
        If ValorEnteroCombo(cmbSucursal) <= 0 Then
            MessageBox.Show("Selecciona una sucursal.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbSucursal.Focus()
            Return False
        End If

        ' Even with a list already filtered by session, the chosen branch is checked again against
        ' the session's branch permission before saving.
        If Not Sesion.PuedeVerSucursal(ValorEnteroCombo(cmbSucursal)) Then
            MessageBox.Show("No tienes permiso para asignar jefes en esta sucursal.", "Permiso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cmbSucursal.Focus()
            Return False
        End If

        Return True
    End Function

    Private Sub CargarEmpleados()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                ' The display text is "number - first last". IFNULL keeps a missing part from
                ' turning the whole CONCAT into NULL, and TRIM removes the space left when a name
                ' part is empty.
                Dim sql As String =
                    "
                    SELECT id,
                           CONCAT(IFNULL(numero_empleado,''), ' - ', TRIM(CONCAT(IFNULL(nombre,''), ' ', IFNULL(apellido,'')))) AS empleado
                    FROM empleadosreal
                    WHERE activo = 1 " & Sesion.FiltroSucursalSql("id_sucursal") & "
                    ORDER BY nombre, apellido;"
                Using da As New MySqlDataAdapter(sql, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    cmbEmpleado.DataSource = dt
                    cmbEmpleado.DisplayMember = "empleado"
                    cmbEmpleado.ValueMember = "id"
                    cmbEmpleado.SelectedIndex = -1
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar empleados: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CargarSucursales()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                ' Only active branches are listed, so an existing jefes row pointing at an
                ' inactive branch cannot be selected here when edited.
                Dim sql As String = "SELECT id, nombre FROM sucursales WHERE activo = 1 " & Sesion.FiltroSucursalSql("id") & " ORDER BY nombre;"
                Using da As New MySqlDataAdapter(sql, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    cmbSucursal.DataSource = dt
                    cmbSucursal.DisplayMember = "nombre"
                    cmbSucursal.ValueMember = "id"
                    cmbSucursal.SelectedIndex = -1
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar sucursales: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The filter is stored before the query runs, so idFiltroGrid holds the requested filter even
    ''' when loading fails.
    ''' </summary>
    Private Sub CargarGrid(Optional idEmpleadoFiltro As Integer = 0)
        idFiltroGrid = idEmpleadoFiltro
        Try
            Using cn = ObtenerConexion()
                cn.Open()

                Dim sql As String =
                    "
                    SELECT j.id,
                           j.id_empleado,
                           j.id_sucursal,
                           TRIM(CONCAT(IFNULL(e.nombre,''), ' ', IFNULL(e.apellido,''))) AS empleado,
                           IFNULL(e.numero_empleado,'') AS numero_empleado,
                           s.nombre AS sucursal,
                           j.activo,
                           j.fecha_alta
                    FROM jefes j
                    INNER JOIN empleadosreal e ON e.id = j.id_empleado
                    INNER JOIN sucursales s ON s.id = j.id_sucursal
                    WHERE 1 = 1 " & Sesion.FiltroSucursalSql("j.id_sucursal")

                ' The @idEmpleado condition and its parameter are added under the same test, so
                ' the SQL and the parameter list stay in step; a filter of 0 lists every row
                ' allowed by the session.
                If idEmpleadoFiltro > 0 Then
                    sql &= " AND j.id_empleado = @idEmpleado "
                End If

                sql &= " ORDER BY s.nombre, e.nombre, e.apellido;"

                Using cmd As New MySqlCommand(sql, cn)
                    If idEmpleadoFiltro > 0 Then
                        cmd.Parameters.AddWithValue("@idEmpleado", idEmpleadoFiltro)
                    End If

                    Using da As New MySqlDataAdapter(cmd)
                        Dim dt As New DataTable()
                        da.Fill(dt)
                        dgvJefes.DataSource = dt
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar jefes: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Counts other active rows for the same employee and branch. idExcluir keeps the edited row
    ''' from matching itself: editing row 8 (employee 15, branch 3) ignores row 8, while a new
    ''' record passes 0. Inactive rows never count, so an inactive duplicate does not block a save.
    ''' </summary>
    Private Function ExisteJefe(idEmpleado As Integer, idSucursal As Integer, idExcluir As Integer) As Boolean
        Try
            Using cn = ObtenerConexion()
                cn.Open()

                Dim sql As String =
                    "
                    SELECT COUNT(*)
                    FROM jefes
                    WHERE id_empleado = @idEmpleado
                      AND id_sucursal = @idSucursal
                      AND id <> @idExcluir
                      AND activo = 1;"

                Using cmd As New MySqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@idEmpleado", idEmpleado)
                    cmd.Parameters.AddWithValue("@idSucursal", idSucursal)
                    cmd.Parameters.AddWithValue("@idExcluir", idExcluir)
                    Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al validar duplicados: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On a query error this reports a duplicate, so GuardarOActualizar stops without
            ' writing.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Order matters: field validation, then the duplicate check, then the write. The later steps
    ''' rely on both combos holding ids above 0.
    ''' </summary>
    Private Sub GuardarOActualizar()
        If Not ValidarDatos() Then Return

        Dim idEmpleado = ValorEnteroCombo(cmbEmpleado)
        Dim idSucursal = ValorEnteroCombo(cmbSucursal)

        If ExisteJefe(idEmpleado, idSucursal, idSeleccionado) Then
            MessageBox.Show("Este empleado ya esta registrado como jefe activo en esa sucursal.", "Validacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            Dim idRecargar As Integer
            Using cn = ObtenerConexion()
                cn.Open()
                ' A new row sends no fecha_alta, so that column gets whatever the database
                ' supplies.
                If idSeleccionado = 0 Then
                    Using cmd As New MySqlCommand(
                        "INSERT INTO jefes (id_empleado, id_sucursal, activo) VALUES (@idEmpleado, @idSucursal, @activo);", cn)
                        cmd.Parameters.AddWithValue("@idEmpleado", idEmpleado)
                        cmd.Parameters.AddWithValue("@idSucursal", idSucursal)
                        cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))
                        cmd.ExecuteNonQuery()
                        idUltimoGuardado = idEmpleado
                    End Using
                    MessageBox.Show("Jefe guardado correctamente.", "Jefes", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    Using cmd As New MySqlCommand(
                        "UPDATE jefes SET id_empleado = @idEmpleado, id_sucursal = @idSucursal, activo = @activo WHERE id = @id;", cn)
                        cmd.Parameters.AddWithValue("@idEmpleado", idEmpleado)
                        cmd.Parameters.AddWithValue("@idSucursal", idSucursal)
                        cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))
                        cmd.Parameters.AddWithValue("@id", idSeleccionado)
                        cmd.ExecuteNonQuery()
                    End Using
                    MessageBox.Show("Jefe actualizado correctamente.", "Jefes", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using

            ' After a save the employee combo keeps its value while the branch is cleared. The
            ' grid reloads filtered to that employee. For example, saving employee 15 leaves only
            ' employee 15's rows visible, ready to assign another branch.
            idRecargar = idEmpleado
            idSeleccionado = 0
            ' This partial reset does not call LimpiarCampos because that would also clear the
            ' employee combo.
            cmbSucursal.SelectedIndex = -1
            chkActivo.Checked = True
            btnGuardar.Text = "Guardar"
            CargarGrid(idRecargar)
        Catch ex As Exception
            MessageBox.Show("Error al guardar jefe: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Changes only the flag, leaving employee and branch as they were, and ends by clearing the
    ''' editor so a stale idSeleccionado cannot turn the next save into an update.
    ''' </summary>
    Private Sub CambiarActivo(id As Integer, activo As Boolean)
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("UPDATE jefes SET activo = @activo WHERE id = @id", cn)
                    cmd.Parameters.AddWithValue("@activo", If(activo, 1, 0))
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' The reload reuses the employee filter the grid was last loaded with, so it keeps the
            ' current filter even though a row click changed the employee combo.
            CargarGrid(idFiltroGrid)
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al cambiar estatus: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub dgvJefes_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvJefes.CellClick
        ' Clicks on the column header arrive with RowIndex -1 and are ignored.
        If e.RowIndex < 0 Then Return
        Dim fila = dgvJefes.Rows(e.RowIndex)
        If fila Is Nothing OrElse fila.Cells("id").Value Is Nothing Then Return
        CargarDetalle(fila)
    End Sub

    ''' <summary>
    ''' The first click of a double-click also raises CellClick and loads the row into the editor;
    ''' if the toggle is confirmed, CambiarActivo's LimpiarCampos clears it again.
    ''' </summary>
    Private Sub dgvJefes_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvJefes.CellDoubleClick
        If e.RowIndex < 0 Then Return
        Dim fila = dgvJefes.Rows(e.RowIndex)
        If fila Is Nothing OrElse fila.Cells("id").Value Is Nothing Then Return
        Dim id = Convert.ToInt32(fila.Cells("id").Value)
        Dim activo = Convert.ToInt32(fila.Cells("activo").Value) = 1
        ' The prompt offers the opposite of the current state. A row with activo 1 asks to
        ' deactivate and passes False to CambiarActivo.
        Dim accion = If(activo, "desactivar", "activar")
        ' Choosing No changes nothing in the database.
        If MessageBox.Show("¿Deseas " & accion & " este jefe?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            CambiarActivo(id, Not activo)
        End If
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        GuardarOActualizar()
    End Sub

    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        ' With no employee selected, ValorEnteroCombo returns 0, so Buscar lists every row the
        ' session may see.
        CargarGrid(ValorEnteroCombo(cmbEmpleado))
    End Sub

    ''' <summary>
    ''' Reloads the combos before the grid, and calls CargarGrid with its default of 0, so the
    ''' employee filter stored in idFiltroGrid is dropped.
    ''' </summary>
    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        CargarEmpleados()
        CargarSucursales()
        CargarGrid()
        LimpiarCampos()
    End Sub

    ''' <summary>
    ''' Read by the quick-add mechanism behind IFormAltaRapida. Its value is 0 until this form
    ''' inserts a row, and it holds the employee id of the last insert.
    ''' </summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return idUltimoGuardado
        End Get
    End Property
End Class
