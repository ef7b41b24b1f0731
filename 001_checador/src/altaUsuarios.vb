''' <summary>
''' Creates application users. Save trims the name and login but not the password, so surrounding
''' spaces are kept, while an all-blank field is rejected with a message. The values go to
''' CrearUsuarioConClavePersonalizada, and only when it returns True are the three boxes cleared and
''' focus returned to the name. On load the password is masked with asterisks, and a show-password
''' checkbox is added below it once. Checking the box sets PasswordChar to the null character, which
''' shows plain text, and unchecking it restores the mask.
''' </summary>
Public Class altaUsuarios
    Private WithEvents chkVerContrasena As New CheckBox

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim nombre = txtNombre.Text.Trim()
        Dim usuario = txtUsuario.Text.Trim()
        Dim clave = txtContraseña.Text

        If String.IsNullOrWhiteSpace(nombre) OrElse
           String.IsNullOrWhiteSpace(usuario) OrElse
           String.IsNullOrWhiteSpace(clave) Then
            MessageBox.Show("Por favor completa todos los campos.")
            Return
        End If

        If CrearUsuarioConClavePersonalizada(nombre, usuario, clave) Then
            txtNombre.Clear()
            txtUsuario.Clear()
            txtContraseña.Clear()
            txtNombre.Focus()
        End If
    End Sub

    Private Sub altaUsuarios_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Alta de usuarios"
        Button1.Text = "Guardar"
        txtContraseña.PasswordChar = "*"
        PrepararVerContrasena()
        ActivarSeleccionTextoAlEntrar(Me)
    End Sub

    Private Sub PrepararVerContrasena()
        chkVerContrasena.Text = "Ver contraseña"
        chkVerContrasena.AutoSize = True
        chkVerContrasena.Checked = False
        chkVerContrasena.Location = New Point(txtContraseña.Left, txtContraseña.Bottom + 8)
        If Not Me.Controls.Contains(chkVerContrasena) Then
            Me.Controls.Add(chkVerContrasena)
        End If
    End Sub

    Private Sub chkVerContrasena_CheckedChanged(sender As Object, e As EventArgs) Handles chkVerContrasena.CheckedChanged
        txtContraseña.PasswordChar = If(chkVerContrasena.Checked, ControlChars.NullChar, "*"c)
    End Sub
End Class
