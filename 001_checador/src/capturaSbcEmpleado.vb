' Keeps a per-employee history of daily SBC amounts and their effective dates in
' nomina_fiscal_sbc_historico. The user picks an employee through a search button, which calls
' SeleccionarEmpleado; that fills the read-only employee box and then CargarHistorial loads the
' grid. Adding inserts a new row, and deactivating sets activo=0 on the selected row; both then
' reload the grid. idEmpleadoSeleccionado is the state they share, and nothing can be inserted
' until it has a value.
Imports MySql.Data.MySqlClient

Public Class capturaSbcEmpleado
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Nullable so that "no employee chosen yet" is distinct from any real id; only
    ''' SeleccionarEmpleado assigns it.
    ''' </summary>
    Private idEmpleadoSeleccionado As Integer?

    Private ReadOnly txtEmpleado As New TextBox() With {.ReadOnly = True}
    Private WithEvents btnNuevoEmpleado As New Button()
    Private WithEvents dgvHistorial As New DataGridView()
    ''' <summary>
    ''' Zero is allowed here only as the empty state: btnAgregar_Click rejects it, and the field is
    ''' reset to 0 after each successful insert.
    ''' </summary>
    Private ReadOnly numSbc As New NumericUpDown() With {.DecimalPlaces = 2, .Maximum = 999999, .Minimum = 0}
    Private ReadOnly dtpVigenteDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private WithEvents btnAgregar As New Button() With {.Text = "Agregar vigencia"}
    Private WithEvents btnDesactivar As New Button() With {.Text = "Desactivar seleccionada"}

    Private Sub capturaSbcEmpleado_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Captura de SBC por empleado"
        Me.ClientSize = New System.Drawing.Size(760, 520)
        Me.MinimumSize = New System.Drawing.Size(700, 460)
        Me.StartPosition = FormStartPosition.CenterScreen

        Me.Controls.Add(New Label() With {.Text = "Empleado:", .Left = 20, .Top = 20, .AutoSize = True})
        txtEmpleado.SetBounds(110, 17, 300, 24)
        Me.Controls.Add(txtEmpleado)

        ' The declared button is replaced by the one CrearBotonAltaRapida returns; because the
        ' field is WithEvents, the Handles clause on btnNuevoEmpleado_Click attaches to the new
        ' instance.
        btnNuevoEmpleado = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar nuevo empleado")
        btnNuevoEmpleado.Location = New System.Drawing.Point(txtEmpleado.Right + 4, txtEmpleado.Top)
        btnNuevoEmpleado.Size = New System.Drawing.Size(26, txtEmpleado.Height)
        Me.Controls.Add(btnNuevoEmpleado)

        ' SeleccionarEmpleado is handed over as the callback that receives the chosen employee id.
        AgregarBotonBusqueda(Me, txtEmpleado, "Buscar empleado (F9)", Function() New BuscarEmpleadoForm("", 0), AddressOf SeleccionarEmpleado, btnNuevoEmpleado)

        dgvHistorial.SetBounds(20, 56, 720, 300)
        ' Rows are changed only through the two buttons below, never by editing cells.
        dgvHistorial.ReadOnly = True
        dgvHistorial.AllowUserToAddRows = False
        dgvHistorial.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvHistorial.MultiSelect = False
        dgvHistorial.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(dgvHistorial)

        Dim y As Integer = 372
        Me.Controls.Add(New Label() With {.Text = "SBC diario:", .Left = 20, .Top = y + 4, .AutoSize = True})
        numSbc.SetBounds(110, y, 120, 24)
        Me.Controls.Add(numSbc)
        Me.Controls.Add(New Label() With {.Text = "Vigente desde:", .Left = 260, .Top = y + 4, .AutoSize = True})
        dtpVigenteDesde.SetBounds(370, y, 130, 24)
        Me.Controls.Add(dtpVigenteDesde)

        y += 40
        btnAgregar.SetBounds(20, y, 160, 34)
        btnDesactivar.SetBounds(190, y, 180, 34)
        Me.Controls.AddRange(New Control() {btnAgregar, btnDesactivar})
    End Sub

    Private Sub btnNuevoEmpleado_Click(sender As Object, e As EventArgs) Handles btnNuevoEmpleado.Click
        ' The catalog opens modally, and nothing is selected or refreshed afterwards, so a newly
        ' created employee still has to be picked with the search.
        Using f As New catEmpleadosReal(Nothing)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub SeleccionarEmpleado(ByVal id As Integer)
        ' The id is stored before any query runs, so the history and later inserts use it even if
        ' the name lookup fails.
        idEmpleadoSeleccionado = id
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT CONCAT(IFNULL(numero_empleado,''), ' - ', nombre, ' ', apellido) FROM empleadosreal WHERE id=@id", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = id
                    ' A missing employee makes ExecuteScalar return Nothing, and If turns that
                    ' into empty text; IFNULL keeps a NULL numero_empleado from nulling the whole
                    ' string, giving e.g. " - Ana López".
                    txtEmpleado.Text = If(cmd.ExecuteScalar(), "").ToString()
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar el empleado: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' A separate Try lets the history load even when the name lookup failed, and each failure
        ' gets its own message.
        Try
            CargarHistorial()
        Catch ex As Exception
            MessageBox.Show("Error al cargar el historial: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CargarHistorial()
        ' Without an employee the grid is left unchanged.
        If Not idEmpleadoSeleccionado.HasValue Then Exit Sub
        Dim dt As New DataTable()
        Using cn As MySqlConnection = ObtenerConexion()
            cn.Open()
            ' Inactive rows are listed too, and the newest vigente_desde comes first, so the top
            ' row is the latest effective date.
            Using cmd As New MySqlCommand("SELECT id, sbc, vigente_desde, activo, usuario, created_at FROM nomina_fiscal_sbc_historico WHERE id_empleado_real=@id ORDER BY vigente_desde DESC", cn)
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleadoSeleccionado.Value
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        dgvHistorial.DataSource = dt
        ' The id column stays in the DataTable but is hidden; btnDesactivar_Click reads it from
        ' Cells("id").
        If dgvHistorial.Columns.Contains("id") Then dgvHistorial.Columns("id").Visible = False
    End Sub

    Private Sub btnAgregar_Click(sender As Object, e As EventArgs) Handles btnAgregar.Click
        If Not idEmpleadoSeleccionado.HasValue Then
            MessageBox.Show("Selecciona el empleado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If numSbc.Value <= 0 Then
            MessageBox.Show("Captura el SBC diario real (el que se declara al IMSS).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' activo and created_at are not sent, so their values come from the table itself.
                Using cmd As New MySqlCommand("INSERT INTO nomina_fiscal_sbc_historico (id_empleado_real, sbc, vigente_desde, usuario) VALUES (@id, @sbc, @vigente, @usuario)", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleadoSeleccionado.Value
                    cmd.Parameters.Add("@sbc", MySqlDbType.Decimal).Value = numSbc.Value
                    ' .Date drops the time of day, so only the calendar day is stored.
                    cmd.Parameters.Add("@vigente", MySqlDbType.Date).Value = dtpVigenteDesde.Value.Date
                    ' A blank or whitespace user name is stored as NULL; the CType to Object gives
                    ' both branches of If a common type.
                    cmd.Parameters.Add("@usuario", MySqlDbType.VarString).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), DBNull.Value, CType(Sesion.NombreUsuarioActual, Object))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' The date picker keeps its value, but the amount must be typed again before another
            ' insert is accepted.
            numSbc.Value = 0
            CargarHistorial()
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnDesactivar_Click(sender As Object, e As EventArgs) Handles btnDesactivar.Click
        ' CurrentRow is Nothing when the grid is empty or no employee has been loaded yet.
        If dgvHistorial.CurrentRow Is Nothing OrElse dgvHistorial.CurrentRow.Cells("id").Value Is Nothing Then
            MessageBox.Show("Selecciona una fila del historial.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' This is a soft delete: the row remains in the history with activo=0.
        If MessageBox.Show("¿Desactivar esta vigencia de SBC? (útil si se capturó mal -- no se borra, queda como historial inactivo)",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("UPDATE nomina_fiscal_sbc_historico SET activo=0 WHERE id=@id", cn)
                    ' The row id is sent as Int64, while the employee id elsewhere is Int32.
                    cmd.Parameters.Add("@id", MySqlDbType.Int64).Value = CLng(dgvHistorial.CurrentRow.Cells("id").Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Reloading shows the row's new activo value.
            CargarHistorial()
        Catch ex As Exception
            MessageBox.Show("Error al desactivar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
