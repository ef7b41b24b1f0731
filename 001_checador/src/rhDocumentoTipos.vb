' Maintains the catalogue of document types for the employee file, stored in the MySQL table
' rh_documento_tipos, through one Windows Forms screen where types are created, edited and
' switched between active and inactive. On load the form builds its layout, calls the seeding
' routine and fills a read-only grid. Picking a grid row re-reads that record by id into the edit
' fields and stores its id in idSeleccionado. The field idSeleccionado decides the mode: 0 means a
' new record (only Guardar enabled), any other value lets Actualizar, Desactivar and Activar act
' on that row. After every successful write the grid is reloaded and the fields are cleared, which
' returns the form to new-record mode.
Imports MySql.Data.MySqlClient

Public Class rhDocumentoTipos

    ''' <summary>
    ''' Holds the id of the row loaded into the fields, or 0 when none is. It is set only after a
    ''' record is read in dgv_SelectionChanged and reset in LimpiarCampos. Actualizar and the
    ''' activate/deactivate actions do nothing while it is 0.
    ''' </summary>
    Private idSeleccionado As Integer = 0

    Private Sub rhDocumentoTipos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Columns must exist before CargarGrid binds data. Seeding runs before the first grid load
        ' so the seeded rows appear in it. LimpiarCampos runs last: if binding selected a first
        ' row and filled the fields, this puts the form back in new-record mode.
        PrepararFormulario()
        TemaVisual.AplicarTema(Me)
        SembrarBase()
        CargarGrid()
        LimpiarCampos()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Tipos de documento del expediente"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(880, 520)
        Me.MinimumSize = New Size(880, 520)

        lblClave.Text = "Clave"
        lblClave.AutoSize = True
        lblClave.Location = New Point(24, 26)
        txtClave.Location = New Point(120, 23)
        txtClave.Size = New Size(150, 22)
        txtClave.MaxLength = 30
        ' Upper casing here plus ToUpperInvariant in AgregarParametros means the key is always
        ' stored in capitals.
        txtClave.CharacterCasing = CharacterCasing.Upper

        lblNombre.Text = "Nombre"
        lblNombre.AutoSize = True
        lblNombre.Location = New Point(300, 26)
        txtNombre.Location = New Point(370, 23)
        txtNombre.Size = New Size(280, 22)
        txtNombre.MaxLength = 120

        chkObligatorio.Text = "Obligatorio en el expediente"
        chkObligatorio.Location = New Point(120, 58)
        chkObligatorio.AutoSize = True

        chkVence.Text = "Vence"
        chkVence.Location = New Point(340, 58)
        chkVence.AutoSize = True

        lblDiasAlerta.Text = "Avisar con"
        lblDiasAlerta.AutoSize = True
        lblDiasAlerta.Location = New Point(430, 60)
        nudDiasAlerta.Location = New Point(510, 56)
        nudDiasAlerta.Size = New Size(60, 22)
        ' Allowed range is 1–365 days, with 30 as the default. Values read from the database are
        ' clamped to this range before they are shown, because Value rejects anything outside
        ' Minimum..Maximum.
        nudDiasAlerta.Minimum = 1
        nudDiasAlerta.Maximum = 365
        nudDiasAlerta.Value = 30

        chkActivo.Text = "Activo"
        chkActivo.Location = New Point(600, 58)
        chkActivo.AutoSize = True
        chkActivo.Checked = True

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(700, 20)
        btnNuevo.Size = New Size(150, 28)
        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(700, 54)
        btnGuardar.Size = New Size(150, 28)
        btnActualizar.Text = "Actualizar"
        btnActualizar.Location = New Point(700, 88)
        btnActualizar.Size = New Size(150, 28)
        btnDesactivar.Text = "Desactivar"
        btnDesactivar.Location = New Point(700, 122)
        btnDesactivar.Size = New Size(150, 28)
        btnActivar.Text = "Activar"
        btnActivar.Location = New Point(700, 156)
        btnActivar.Size = New Size(150, 28)

        dgv.Location = New Point(24, 100)
        dgv.Size = New Size(660, 390)
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
        ' With auto-generation off, only the six columns below are shown. Each column binds to the
        ' SQL alias of the same name through the loop that follows.
        dgv.AutoGenerateColumns = False
        dgv.Columns.Clear()
        dgv.Columns.Add("id", "ID")
        dgv.Columns.Add("clave", "Clave")
        dgv.Columns.Add("nombre", "Nombre")
        dgv.Columns.Add("obligatorio_texto", "Obligatorio")
        dgv.Columns.Add("vence_texto", "Vence")
        dgv.Columns.Add("activo_texto", "Activo")
        For Each c As DataGridViewColumn In dgv.Columns
            c.DataPropertyName = c.Name
        Next
        ' The id column is hidden but still bound, because dgv_SelectionChanged reads it to find
        ' the record.
        dgv.Columns("id").Visible = False
        dgv.Columns("clave").Width = 130
        dgv.Columns("nombre").Width = 260
        dgv.Columns("obligatorio_texto").Width = 85
        dgv.Columns("vence_texto").Width = 60
        dgv.Columns("activo_texto").Width = 60

        Me.Controls.AddRange({lblClave, txtClave, lblNombre, txtNombre, chkObligatorio, chkVence, lblDiasAlerta, nudDiasAlerta, chkActivo, dgv, btnNuevo, btnGuardar, btnActualizar, btnDesactivar, btnActivar})
    End Sub

    ''' <summary>
    ''' Any seeding failure, including a failed connection, is swallowed silently. A real connection
    ''' problem still surfaces through CargarGrid's own error message.
    ''' </summary>
    Private Sub SembrarBase()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                SembrarDocumentoTiposBase(cn)
            End Using
        Catch
        End Try
    End Sub

    Private Sub CargarGrid()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                ' Flags are turned into Sí/No text for display. Rows are ordered with active types
                ' first, then mandatory ones, then by name. dias_alerta is not listed; the detail
                ' query reads it when a row is picked.
                Dim sql = "SELECT id, clave, nombre, IF(obligatorio=1,'Sí','No') AS obligatorio_texto, " &
                          "IF(vence=1,'Sí','No') AS vence_texto, IF(activo=1,'Sí','No') AS activo_texto " &
                          "FROM rh_documento_tipos " &
                          "ORDER BY activo DESC, obligatorio DESC, nombre"
                Using da As New MySqlDataAdapter(sql, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' Rebinding replaces the previous DataTable completely, so each call shows the
                    ' current contents of the table.
                    dgv.DataSource = dt
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar los tipos de documento: " & ex.Message, "Expediente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the form in new-record mode: defaults in every field, only Guardar enabled, focus on
    ''' the key.
    ''' </summary>
    Private Sub LimpiarCampos()
        idSeleccionado = 0
        txtClave.Clear()
        txtNombre.Clear()
        chkObligatorio.Checked = False
        chkVence.Checked = False
        nudDiasAlerta.Value = 30
        chkActivo.Checked = True
        AplicarDependenciaVence()
        btnGuardar.Enabled = True
        btnActualizar.Enabled = False
        btnDesactivar.Enabled = False
        btnActivar.Enabled = False
        txtClave.Focus()
    End Sub

    ''' <summary>
    ''' The day count is only editable when the type expires. The value is still sent on save while
    ''' disabled, so a type without expiry is stored with whatever the control holds, 30 by default.
    ''' </summary>
    Private Sub AplicarDependenciaVence()
        nudDiasAlerta.Enabled = chkVence.Checked
        lblDiasAlerta.Enabled = chkVence.Checked
    End Sub

    Private Sub chkVence_CheckedChanged(sender As Object, e As EventArgs) Handles chkVence.CheckedChanged
        AplicarDependenciaVence()
    End Sub

    ''' <summary>
    ''' Only checks that key and name are not blank after trimming. Key uniqueness is left to the
    ''' database, which reports it as error 1062 on insert or update.
    ''' </summary>
    Private Function Validar() As Boolean
        If txtClave.Text.Trim() = "" Then
            MessageBox.Show("Captura la clave.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtClave.Focus()
            Return False
        End If
        If txtNombre.Text.Trim() = "" Then
            MessageBox.Show("Captura el nombre.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shared by the INSERT and the UPDATE so both write identical values. Check boxes become 1 or
    ''' 0 and the decimal day count becomes an Int32.
    ''' </summary>
    Private Sub AgregarParametros(cmd As MySqlCommand)
        cmd.Parameters.AddWithValue("@clave", txtClave.Text.Trim().ToUpperInvariant())
        cmd.Parameters.AddWithValue("@nombre", txtNombre.Text.Trim())
        cmd.Parameters.AddWithValue("@obligatorio", If(chkObligatorio.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@vence", If(chkVence.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@diasAlerta", Convert.ToInt32(nudDiasAlerta.Value))
        cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        If Not Validar() Then Return
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                ' The new row's id is not read back; after the insert the form is cleared rather
                ' than left on the new record.
                Using cmd As New MySqlCommand("INSERT INTO rh_documento_tipos(clave, nombre, obligatorio, vence, " &
                                            "dias_alerta, activo) VALUES(@clave, @nombre, @obligatorio, @vence, " &
                                            "@diasAlerta, @activo)", cn)
                    AgregarParametros(cmd)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarGrid()
            LimpiarCampos()
        Catch mysqlEx As MySqlException When mysqlEx.Number = 1062
            MessageBox.Show("Ya existe un tipo de documento con esa clave.", "Expediente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtClave.Focus()
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, "Expediente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        ' Without a loaded row there is nothing to update.
        If idSeleccionado = 0 Then Return
        If Not Validar() Then Return
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                ' Overwrites every editable column of the loaded row and stamps updated_at with
                ' the server's current time.
                Using cmd As New MySqlCommand("UPDATE rh_documento_tipos SET clave=@clave, nombre=@nombre, " &
                                            "obligatorio=@obligatorio, vence=@vence, dias_alerta=@diasAlerta, " &
                                            "activo=@activo, updated_at=NOW() WHERE id=@id", cn)
                    AgregarParametros(cmd)
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarGrid()
            LimpiarCampos()
        Catch mysqlEx As MySqlException When mysqlEx.Number = 1062
            MessageBox.Show("Ya existe otro tipo de documento con esa clave.", "Expediente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception
            MessageBox.Show("Error al actualizar: " & ex.Message, "Expediente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Changes only the activo flag of the loaded row. Any unsaved edits in the other fields are
    ''' discarded, since the form is cleared afterwards.
    ''' </summary>
    Private Sub CambiarActivo(activo As Boolean)
        If idSeleccionado = 0 Then Return
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("UPDATE rh_documento_tipos SET activo=@a, updated_at=NOW() " &
                                              "WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@a", If(activo, 1, 0))
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarGrid()
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al cambiar el estado: " & ex.Message, "Expediente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnDesactivar_Click(sender As Object, e As EventArgs) Handles btnDesactivar.Click
        CambiarActivo(False)
    End Sub

    Private Sub btnActivar_Click(sender As Object, e As EventArgs) Handles btnActivar.Click
        CambiarActivo(True)
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarCampos()
    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        ' Guards against selection changes with no current row, for example while the grid is
        ' being rebound, and against an empty id cell.
        If dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.Cells("id").Value Is Nothing Then Return
        Dim id As Integer
        If Not Integer.TryParse(dgv.CurrentRow.Cells("id").Value.ToString(), id) Then Return
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT * FROM rh_documento_tipos WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using r = cmd.ExecuteReader()
                        ' If the row no longer exists, idSeleccionado and the fields keep their
                        ' previous values. Leaving the Using blocks still closes the reader and
                        ' the connection.
                        If Not r.Read() Then Return
                        idSeleccionado = id
                        txtClave.Text = r("clave").ToString()
                        txtNombre.Text = r("nombre").ToString()
                        chkObligatorio.Checked = Convert.ToInt32(r("obligatorio")) = 1
                        chkVence.Checked = Convert.ToInt32(r("vence")) = 1
                        ' Clamps the stored value into 1..365 before assigning it. Example: a
                        ' stored 0 shows as 1 and 400 shows as 365, and saving the record would
                        ' then write that clamped number.
                        nudDiasAlerta.Value = Math.Max(nudDiasAlerta.Minimum, Math.Min(nudDiasAlerta.Maximum, Convert.ToDecimal(r("dias_alerta"))))
                        chkActivo.Checked = Convert.ToInt32(r("activo")) = 1
                    End Using
                End Using
            End Using
            ' Only one of Desactivar and Activar is enabled at a time, chosen by the record's
            ' current activo state.
            AplicarDependenciaVence()
            btnGuardar.Enabled = False
            btnActualizar.Enabled = True
            btnDesactivar.Enabled = chkActivo.Checked
            btnActivar.Enabled = Not chkActivo.Checked
        Catch ex As Exception
            MessageBox.Show("Error al cargar el detalle: " & ex.Message, "Expediente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
