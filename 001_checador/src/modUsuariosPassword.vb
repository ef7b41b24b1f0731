Imports MySql.Data.MySqlClient

Public Class modUsuariosPassword
    ''' <summary>
    ''' Controls are created in code rather than the designer. WithEvents lets the Handles clauses
    ''' below attach to them.
    ''' </summary>
    Private WithEvents cmbUsuarios As New ComboBox()
    Private WithEvents txtNuevaContrasena As New TextBox()
    Private WithEvents txtConfirmarContrasena As New TextBox()
    Private WithEvents chkVerContrasena As New CheckBox()
    Private WithEvents btnGuardar As New Button()

    Private lblUsuario As New Label()
    Private lblNuevaContrasena As New Label()
    Private lblConfirmarContrasena As New Label()

    Private Sub modUsuariosPassword_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        ' The controls must already be on the form before the users are bound to the combo and
        ' before the form is passed on.
        CargarUsuarios()
        ActivarSeleccionTextoAlEntrar(Me)
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Modificar contraseña de usuario"
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Labels start at x=48 and are 140 wide. Inputs start at x=190 and are 290 wide, ending at
        ' x=480, which leaves a 40-pixel right margin in the 520-wide client area. Rows are 44
        ' pixels apart (35, 79, 123).
        Me.ClientSize = New Size(520, 250)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False

        lblUsuario.Text = "Usuario:"
        lblUsuario.Location = New Point(48, 38)
        lblUsuario.Size = New Size(140, 22)

        cmbUsuarios.Location = New Point(190, 35)
        cmbUsuarios.Size = New Size(290, 24)
        ' DropDownList blocks free typing, so the selection is either a bound row or nothing.
        cmbUsuarios.DropDownStyle = ComboBoxStyle.DropDownList

        lblNuevaContrasena.Text = "Nueva contraseña:"
        lblNuevaContrasena.Location = New Point(48, 82)
        lblNuevaContrasena.Size = New Size(140, 22)

        txtNuevaContrasena.Location = New Point(190, 79)
        txtNuevaContrasena.Size = New Size(290, 24)
        txtNuevaContrasena.PasswordChar = "*"c

        lblConfirmarContrasena.Text = "Confirmar contraseña:"
        lblConfirmarContrasena.Location = New Point(48, 126)
        lblConfirmarContrasena.Size = New Size(140, 22)

        txtConfirmarContrasena.Location = New Point(190, 123)
        txtConfirmarContrasena.Size = New Size(290, 24)
        txtConfirmarContrasena.PasswordChar = "*"c

        chkVerContrasena.Text = "Ver contraseña"
        chkVerContrasena.AutoSize = True
        chkVerContrasena.Location = New Point(190, 157)

        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(190, 190)
        btnGuardar.Size = New Size(130, 34)

        Me.Controls.Add(lblUsuario)
        Me.Controls.Add(cmbUsuarios)
        Me.Controls.Add(lblNuevaContrasena)
        Me.Controls.Add(txtNuevaContrasena)
        Me.Controls.Add(lblConfirmarContrasena)
        Me.Controls.Add(txtConfirmarContrasena)
        Me.Controls.Add(chkVerContrasena)
        Me.Controls.Add(btnGuardar)
    End Sub

    Private Sub CargarUsuarios()
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                ' Each entry reads as "nombre (usuario)". In MySQL, CONCAT yields NULL if either
                ' column is NULL, so such a row shows no text.
                Dim sql As String = "SELECT id, CONCAT(nombre, ' (', usuario, ')') AS nombre_usuario FROM usuarios ORDER BY nombre"
                Dim adaptador As New MySqlDataAdapter(sql, conexion)
                Dim tabla As New DataTable()
                adaptador.Fill(tabla)
                ' DataSource is assigned before ValueMember. Until ValueMember is set,
                ' SelectedValue can be the row object rather than the id, which the save check
                ' rejects.
                cmbUsuarios.DataSource = tabla
                cmbUsuarios.DisplayMember = "nombre_usuario"
                cmbUsuarios.ValueMember = "id"
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar usuarios: " & ex.Message)
        End Try
    End Sub

    Private Sub chkVerContrasena_CheckedChanged(sender As Object, e As EventArgs) Handles chkVerContrasena.CheckedChanged
        ' Char.MinValue as PasswordChar shows the text in plain form. Both boxes are switched
        ' together so they always match.
        Dim tipoCaracter As Char = If(chkVerContrasena.Checked, Char.MinValue, "*"c)
        txtNuevaContrasena.PasswordChar = tipoCaracter
        txtConfirmarContrasena.PasswordChar = tipoCaracter
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        ' Only an Integer id counts as a selection. Nothing selected, or a value of any other
        ' type, stops the save here.
        If cmbUsuarios.SelectedValue Is Nothing OrElse Not TypeOf cmbUsuarios.SelectedValue Is Integer Then
            MessageBox.Show("Selecciona un usuario.")
            Return
        End If

        ' Passwords are not trimmed. Leading and trailing spaces are kept and compared, and only
        ' entirely blank input is rejected below.
        Dim nuevaContrasena As String = txtNuevaContrasena.Text
        Dim confirmarContrasena As String = txtConfirmarContrasena.Text

        If String.IsNullOrWhiteSpace(nuevaContrasena) OrElse String.IsNullOrWhiteSpace(confirmarContrasena) Then
            MessageBox.Show("Captura y confirma la nueva contraseña.")
            Return
        End If

        ' Both entries must be identical. On a mismatch, focus goes to the confirmation box for
        ' retyping.
        If nuevaContrasena <> confirmarContrasena Then
            MessageBox.Show("Las contraseñas no coinciden.")
            txtConfirmarContrasena.Focus()
            Return
        End If

        If MessageBox.Show("¿Deseas cambiar la contraseña de este usuario?", "Confirmar cambio", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        ' The Integer type check above guarantees this conversion succeeds.
        ActualizarContrasenaUsuario(Convert.ToInt32(cmbUsuarios.SelectedValue), nuevaContrasena)
    End Sub

    Private Sub ActualizarContrasenaUsuario(idUsuario As Integer, nuevaContrasena As String)
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()

                ' password_hash receives the value returned by CifrarSHA256, never the typed text.
                ' The row is chosen by id alone.
                Using cmd As New MySqlCommand("UPDATE usuarios SET password_hash = @password WHERE id = @id", conexion)
                    cmd.Parameters.AddWithValue("@password", CifrarSHA256(nuevaContrasena))
                    cmd.Parameters.AddWithValue("@id", idUsuario)
                    ' The number of affected rows is ignored. Success is reported whenever no
                    ' exception occurs, even if no row matched the id.
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ' Inputs are cleared only after a successful update. On an error they are kept for a
            ' retry.
            txtNuevaContrasena.Clear()
            txtConfirmarContrasena.Clear()
            ' Unchecking raises CheckedChanged, which masks both boxes with '*' again.
            chkVerContrasena.Checked = False

            MessageBox.Show("Contraseña actualizada correctamente.")
        Catch ex As Exception
            MessageBox.Show("Error al actualizar contraseña: " & ex.Message)
        End Try
    End Sub

End Class
