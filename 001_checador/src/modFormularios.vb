Imports MySql.Data.MySqlClient

Public Class modFormularios
    ''' <summary>
    ''' Re-entry guard for ActualizarFormulario. A save can fire again while one is still running: a
    ''' message box or the combo refresh moves focus, which raises LostFocus on a text box. The flag
    ''' makes those nested calls return at once.
    ''' </summary>
    Private actualizando As Boolean = False
    Private Sub modFormularios_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CargarComboFormularios()
    End Sub

    ''' <summary>
    ''' Rebinds the combo to a fresh query on every call. Assigning DataSource and SelectedIndex
    ''' raises SelectedIndexChanged, which fills both text boxes from the chosen row. On a query
    ''' error only a message is shown, and the previous binding stays in place.
    ''' </summary>
    Private Sub CargarComboFormularios()
        Dim query As String = "SELECT id, nombre_formulario, descripcion FROM formularios ORDER BY nombre_formulario ASC"
        Using conexion As MySqlConnection = ObtenerConexion()
            Try
                conexion.Open()
                Dim adaptador As New MySqlDataAdapter(query, conexion)
                Dim tabla As New DataTable()
                adaptador.Fill(tabla)
                With ComboBox1
                    .DataSource = tabla
                    .DisplayMember = "nombre_formulario"
                    .ValueMember = "id"
                End With
                If ComboBox1.Items.Count > 0 Then
                    ' Picking the first row copies its name and description into the text boxes.
                    ' An empty table leaves them as they were.
                    ComboBox1.SelectedIndex = 0
                End If
            Catch ex As Exception
                MessageBox.Show("Error al cargar formularios: " & ex.Message)
            End Try
        End Using
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Only rows of the bound DataTable are copied. For any other item the text boxes keep
        ' their current contents.
        If TypeOf ComboBox1.SelectedItem Is DataRowView Then
            Dim row As DataRowView = CType(ComboBox1.SelectedItem, DataRowView)
            TextBox1.Text = row("nombre_formulario").ToString()
            TextBox2.Text = row("descripcion").ToString()
        End If
    End Sub

    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            ActualizarFormulario()
            e.Handled = True
            ' SuppressKeyPress keeps the Enter key from reaching the text box once the save has
            ' run.
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub TextBox2_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox2.KeyDown
        If e.KeyCode = Keys.Enter Then
            ActualizarFormulario()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub TextBox1_LostFocus(sender As Object, e As EventArgs) Handles TextBox1.LostFocus
        ' Leaving either box saves both fields. No comparison with the stored values is made, so
        ' each focus loss runs the UPDATE again.
        ActualizarFormulario()
    End Sub

    Private Sub TextBox2_LostFocus(sender As Object, e As EventArgs) Handles TextBox2.LostFocus
        ActualizarFormulario()
    End Sub

    Private Sub ActualizarFormulario()
        If actualizando Then Exit Sub
        actualizando = True
        Try
        ' Every Exit Sub from here on still passes through the Finally, so the guard flag is
        ' always cleared.
        If ComboBox1.SelectedValue Is Nothing Then Exit Sub

        Dim idSeleccionado As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
        Dim nuevoNombre As String = TextBox1.Text.Trim()
        Dim nuevaDescripcion As String = TextBox2.Text.Trim()

        ' Holds the stored name, which is put back in TextBox1 if the update hits a duplicate. It
        ' stays empty when the id no longer has a row.
        Dim nombreOriginal As String = ""

        Using conexion As MySqlConnection = ObtenerConexion()
            Try
                conexion.Open()

                ' Obtener el nombre original
                Dim consultaNombre As String = "SELECT nombre_formulario FROM formularios WHERE id = @id"
                Using cmdNom As New MySqlCommand(consultaNombre, conexion)
                    cmdNom.Parameters.AddWithValue("@id", idSeleccionado)
                    Dim resultado = cmdNom.ExecuteScalar()
                    If resultado IsNot Nothing Then nombreOriginal = resultado.ToString()
                End Using
            Catch ex As Exception
                MessageBox.Show("Error al obtener nombre original: " & ex.Message)
                ' A failed lookup stops the save; no UPDATE is attempted.
                Exit Sub
            End Try
        End Using

        ' Only checked after the lookup. An empty name aborts the save but leaves the blank text
        ' in the box.
        If String.IsNullOrWhiteSpace(nuevoNombre) Then
            MessageBox.Show("El nombre del formulario no puede estar vacío.")
            Exit Sub
        End If

        Using conexion As MySqlConnection = ObtenerConexion()
            Try
                conexion.Open()
                Dim actualizar As String = "UPDATE formularios SET nombre_formulario = @nombre, descripcion = @descripcion WHERE id = @id"
                Using cmd As New MySqlCommand(actualizar, conexion)
                    cmd.Parameters.AddWithValue("@nombre", nuevoNombre)
                    cmd.Parameters.AddWithValue("@descripcion", nuevaDescripcion)
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using

                ' Refrescar el combo y conservar selección
                CargarComboFormularios()
                ' Reloading the combo resets the selection to the first row, so the edited id is
                ' selected again. That selection change refreshes both text boxes from the saved
                ' data.
                ComboBox1.SelectedValue = idSeleccionado

            Catch ex As MySqlException When ex.Number = 1062
                ' MySQL error 1062 is a duplicate-key violation. The name read before the update
                ' is restored and selected so the user can retype it. Focus changes here are
                ' ignored while the guard is set.
                MessageBox.Show("Ya existe otro formulario con ese nombre. No se puede duplicar.", "Nombre duplicado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                TextBox1.Text = nombreOriginal
                TextBox1.Focus()
                TextBox1.SelectAll()
            Catch ex As Exception
                MessageBox.Show("Error al actualizar formulario: " & ex.Message)
            End Try
        End Using
        Finally
            ' Always reset, so later edits can save again even after an error or an early exit.
            actualizando = False
        End Try
    End Sub
End Class
