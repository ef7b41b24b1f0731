' Windows form that adds one row to the formularios table from two text boxes. Clicking Guardar
' trims both inputs and requires each to be non-blank. It then asks for confirmation and inserts
' the values through a connection from variables.ObtenerConexion. On success the boxes are
' cleared; on any exception an error dialog appears and the typed text stays.
Imports MySql.Data.MySqlClient

Public Class altaFormularios
    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        GuardarFormulario()
    End Sub

    Private Sub GuardarFormulario()

        ' Trimming makes whitespace-only input count as empty, so "   " becomes "" and fails the
        ' check below.
        Dim nombre As String = TextBox1.Text.Trim()
        Dim descripcion As String = TextBox2.Text.Trim()

        ' 1. Validación de campos vacíos
        If nombre = "" Then
            MessageBox.Show("El campo 'Nombre del Formulario' no puede estar vacío.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Focus goes to the box that failed so the user can correct it; nothing is written.
            TextBox1.Focus()
            Return
        End If

        If descripcion = "" Then
            MessageBox.Show("El campo 'Descripción' no puede estar vacío.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            TextBox2.Focus()
            Return
        End If

        ' 2. Confirmación
        If MessageBox.Show("¿Estás seguro de que deseas guardar estos datos?", "Confirmar Alta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
            Return
        End If

        ' 3. Intento de guardado
        Using conexion As MySqlConnection = variables.ObtenerConexion()
            Try
                ' Open sits inside Try so connection failures reach the same error dialog, and
                ' Using disposes the connection on every path.
                conexion.Open()

                Dim query As String = "INSERT INTO formularios(nombre_formulario, descripcion) VALUES (@nombre, @descripcion)"

                Using cmd As New MySqlCommand(query, conexion)
                    ' Values are bound as parameters rather than joined into the SQL text.
                    cmd.Parameters.AddWithValue("@nombre", nombre)
                    cmd.Parameters.AddWithValue("@descripcion", descripcion)
                    cmd.ExecuteNonQuery()
                End Using

                ' This runs only if ExecuteNonQuery did not throw.
                MessageBox.Show("Datos guardados correctamente.", "Éxito", MessageBoxButtons.OK, MessageBoxIcon.Information)

                ' Limpiar campos para siguiente alta
                TextBox1.Text = ""
                TextBox2.Text = ""

            Catch ex As Exception
                MessageBox.Show("Error al guardar los datos: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub altaFormularios_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
