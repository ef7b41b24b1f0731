' A modal dialog that lets the signed-in user change their own password. The constructor stacks
' three masked fields, a warning label and two buttons. Guardar checks the input locally, then
' compares the SHA-256 hash of the current password with the usuarios row for
' Sesion.UsuarioActualID before it writes the new hash. Validation failures and database errors
' appear in lblAviso and leave the dialog open. Only a successful save sets DialogResult.OK and
' closes the form, and user id 1 is turned away before any of this.
Imports MySql.Data.MySqlClient

Public Class cambiarMiPassword
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtActual As New TextBox
    Private ReadOnly txtNueva As New TextBox
    Private ReadOnly txtConfirmar As New TextBox
    Private ReadOnly lblAviso As New Label

    Sub New()
        Me.Text = "Cambiar mi contraseña"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(420, 240)

        ' y is passed ByRef, so each AgregarCampo call moves it down by 34. The fields land at 18,
        ' 52 and 86, leaving y at 120, so the warning label starts at 126.
        Dim y As Integer = 18
        AgregarCampo("Contraseña actual:", txtActual, y)
        AgregarCampo("Contraseña nueva:", txtNueva, y)
        AgregarCampo("Repetir contraseña nueva:", txtConfirmar, y)

        lblAviso.SetBounds(20, y + 6, 380, 34)
        lblAviso.ForeColor = Color.FromArgb(150, 40, 40)
        Me.Controls.Add(lblAviso)

        ' DialogResult.None stops this button from closing the form on its own, including when
        ' Enter fires it as AcceptButton. Guardar closes the form itself, and only after a
        ' successful save.
        Dim btnGuardar As New Button With {.Text = "Guardar", .DialogResult = DialogResult.None}
        btnGuardar.SetBounds(210, Me.ClientSize.Height - 46, 90, 30)
        AddHandler btnGuardar.Click, AddressOf Guardar
        Me.Controls.Add(btnGuardar)

        Dim btnCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}
        btnCancelar.SetBounds(310, Me.ClientSize.Height - 46, 90, 30)
        Me.Controls.Add(btnCancelar)

        Me.AcceptButton = btnGuardar
        Me.CancelButton = btnCancelar
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub AgregarCampo(etiqueta As String, caja As TextBox, ByRef y As Integer)
        Dim lbl As New Label With {.Text = etiqueta}
        lbl.SetBounds(20, y + 4, 180, 20)
        Me.Controls.Add(lbl)
        caja.SetBounds(200, y, 200, 22)
        caja.UseSystemPasswordChar = True
        Me.Controls.Add(caja)
        y += 34
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Clears the previous attempt's warning so only the current outcome is shown.
        lblAviso.Text = ""

        ' La contraseña de superadmin la administra el proveedor desde el
        ' portal y es la misma para todas las empresas — no se le cambia aquí.
        If Sesion.UsuarioActualID = 1 Then
            MessageBox.Show("La contraseña de 'superadmin' se administra desde el portal del proveedor, no desde aquí — es la misma para todas las empresas.",
                            "No aplica", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim nueva = txtNueva.Text
        ' Length is the only strength rule here; an empty new password fails it.
        If nueva.Length < 6 Then
            lblAviso.Text = "La contraseña nueva debe tener al menos 6 caracteres."
            Exit Sub
        End If
        If nueva <> txtConfirmar.Text Then
            lblAviso.Text = "Las dos contraseñas nuevas no coinciden."
            Exit Sub
        End If

        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' Verifica la contraseña actual antes de permitir cambiarla.
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM usuarios WHERE id=@id AND password_hash=@hash", cn)
                    cmd.Parameters.AddWithValue("@id", Sesion.UsuarioActualID)
                    cmd.Parameters.AddWithValue("@hash", variables.CifrarSHA256(txtActual.Text))
                    ' Exit Sub inside the Using blocks still disposes the command and the
                    ' connection.
                    If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                        lblAviso.Text = "La contraseña actual no es correcta."
                        Exit Sub
                    End If
                End Using
                ' Jamás tocar la contraseña de superadmin (id=1).
                Using cmd As New MySqlCommand("UPDATE usuarios SET password_hash=@hash WHERE id=@id AND id<>1", cn)
                    cmd.Parameters.AddWithValue("@hash", variables.CifrarSHA256(nueva))
                    cmd.Parameters.AddWithValue("@id", Sesion.UsuarioActualID)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            MessageBox.Show("Contraseña actualizada.", "Listo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ' Any exception from opening the connection or running either query ends up here; the
            ' form stays open for another try.
            lblAviso.Text = "No se pudo guardar: " & ex.Message
        End Try
    End Sub

End Class
