' Lets an administrator grant or withdraw a user's mobile supervisor role, tied to an employee and
' a branch, in the movil_supervisores table. On load the form closes at once if the company's
' mobile module is off. Otherwise it builds its controls in code, makes sure the branch column
' exists, and fills the user and branch lists. Picking a branch reloads the employee list for that
' branch. Saving upserts the role row, pushes the user's login to the remote sync service in the
' background, and resets the form.
Imports MySql.Data.MySqlClient

Public Class rolesMoviles
    Private WithEvents cmbUsuario As New ComboBox
    Private WithEvents cmbSucursal As New ComboBox
    Private WithEvents btnNuevaSucursal As New Button
    Private WithEvents cmbEmpleado As New ComboBox
    Private WithEvents chkSupervisor As New CheckBox
    Private WithEvents btnGuardar As New Button

    Private Sub rolesMoviles_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Return is needed after Close, or the rest of the handler would still build controls and
        ' query the database on a closing form.
        If Not EmpresaConfiguracion.MovilHabilitado() Then
            MessageBox.Show("El modulo movil esta deshabilitado para esta empresa.", "Movil", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
            Return
        End If

        Me.Text = "Roles móviles"
        Me.ClientSize = New Size(560, 300)

        CrearEtiqueta("Usuario", 35, 35)
        cmbUsuario.Location = New Point(180, 30)
        cmbUsuario.Size = New Size(300, 24)
        CrearEtiqueta("Supervisor móvil", 35, 75)
        chkSupervisor.Location = New Point(180, 72)

        CrearEtiqueta("Sucursal", 35, 115)
        cmbSucursal.Location = New Point(180, 110)
        cmbSucursal.Size = New Size(300, 24)
        CrearEtiqueta("Empleado asociado", 35, 155)
        cmbEmpleado.Location = New Point(180, 150)
        cmbEmpleado.Size = New Size(300, 24)

        btnGuardar.Text = "Guardar rol móvil"
        btnGuardar.Location = New Point(180, 205)
        btnGuardar.Size = New Size(180, 36)
        ' The field is replaced by the button that CrearBotonAltaRapida returns, so the instance
        ' added to Controls below is that one, not the button from the field initializer.
        btnNuevaSucursal = CrearBotonAltaRapida("Agregar nueva sucursal")
        ' The button sits 4 pixels right of the branch combo, with a width of 26 and the combo's
        ' height.
        btnNuevaSucursal.Location = New Point(cmbSucursal.Right + 4, cmbSucursal.Top)
        btnNuevaSucursal.Size = New Size(26, cmbSucursal.Height)
        Me.Controls.AddRange({cmbUsuario, chkSupervisor, cmbSucursal, btnNuevaSucursal, cmbEmpleado, btnGuardar})
        ' DropDownList allows only listed rows, so SelectedValue is always a bound id or Nothing,
        ' never typed text.
        cmbUsuario.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        cmbEmpleado.DropDownStyle = ComboBoxStyle.DropDownList

        ' This runs before the user can press save, so the INSERT that names id_sucursal finds the
        ' column on older databases.
        AsegurarSucursalSupervisor()

        Cargar("SELECT id, CONCAT(nombre, ' (', usuario, ')') AS nombre FROM usuarios ORDER BY nombre", cmbUsuario)
        ' Binding the branch list selects its first row, and that raises SelectedIndexChanged,
        ' which fills the employee list for that branch.
        Cargar("SELECT id,nombre FROM sucursales WHERE IFNULL(activo,1)=1 ORDER BY nombre", cmbSucursal)
        ' The reload callback reruns the branch query, so a branch added from the quick-add form
        ' appears in the combo.
        VincularAltaRapida(btnNuevaSucursal, cmbSucursal, Function() New crudSucursales(), Sub()
                                                                                                      Cargar("SELECT id,nombre FROM sucursales WHERE IFNULL(activo,1)=1 ORDER BY nombre", cmbSucursal)
                                                                                                  End Sub)
    End Sub

    Private Sub CrearEtiqueta(texto As String, x As Integer, y As Integer)
        Dim etiqueta As New Label With {.Text = texto & ":", .AutoSize = True, .Location = New Point(x, y)}
        Me.Controls.Add(etiqueta)
    End Sub

    ''' <summary>
    ''' Cargar sets ValueMember before DataSource, so SelectedValue is the branch id, also for the
    ''' branch selected on binding.
    ''' </summary>
    Private Sub cmbSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSucursal.SelectedIndexChanged
        Dim sucursal As Integer
        If cmbSucursal.SelectedValue IsNot Nothing AndAlso Integer.TryParse(cmbSucursal.SelectedValue.ToString(), sucursal) Then
            ' Only the parsed integer is concatenated into the SQL. For example, branch 7 gives
            ' id_sucursal=7. A failed parse leaves the employee list as it was.
            Cargar("SELECT id, TRIM(CONCAT(IFNULL(numero_empleado,''), ' - ', IFNULL(nombre,''),' ',IFNULL(apellido,''))) AS nombre FROM empleadosreal WHERE IFNULL(activo,1)=1 AND id_sucursal=" & sucursal & " ORDER BY nombre", cmbEmpleado)
        End If
    End Sub

    ''' <summary>
    ''' Each call opens its own connection, fills a new DataTable and rebinds the combo, replacing
    ''' any earlier list. The table stays bound after the connection is disposed.
    ''' </summary>
    Private Sub Cargar(sql As String, combo As ComboBox)
        Using conn = ObtenerConexion()
            Dim dt As New DataTable()
            conn.Open()
            Using da As New MySqlDataAdapter(sql, conn)
                da.Fill(dt)
            End Using
            ' The members are set before the source, so the row selected on binding already
            ' reports its id.
            combo.DisplayMember = "nombre"
            combo.ValueMember = "id"
            combo.DataSource = dt
        End Using
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        Dim usuario As Integer
        ' Without a parsable user id, save returns silently with no message.
        If cmbUsuario.SelectedValue Is Nothing OrElse Not Integer.TryParse(cmbUsuario.SelectedValue.ToString(), usuario) Then Return

        Dim empleado As Integer
        ' Employee and branch are required only when the supervisor box is checked. When
        ' unchecked, both stay 0 and are sent as NULL.
        If chkSupervisor.Checked Then
            If cmbEmpleado.SelectedValue Is Nothing OrElse Not Integer.TryParse(cmbEmpleado.SelectedValue.ToString(), empleado) Then
                MessageBox.Show("Selecciona el empleado asociado.")
                Return
            End If
        End If

        Dim sucursal As Integer
        If chkSupervisor.Checked Then
            If cmbSucursal.SelectedValue Is Nothing OrElse Not Integer.TryParse(cmbSucursal.SelectedValue.ToString(), sucursal) Then
                MessageBox.Show("Selecciona la sucursal del supervisor.")
                Return
            End If
        End If

        Dim usuarioRemoto As String = ""

        Using conn = ObtenerConexion()
            conn.Open()
            ' A duplicate on a unique key updates the existing row in place of inserting a second
            ' one. Unchecking therefore deactivates the role with activo false and clears employee
            ' and branch, but keeps the row.
            Using cmd As New MySqlCommand("INSERT INTO movil_supervisores(usuario_id,id_empleado_real,id_sucursal,activo) VALUES(@usuario,@empleado,@sucursal,@activo) ON DUPLICATE KEY UPDATE id_empleado_real=VALUES(id_empleado_real),id_sucursal=VALUES(id_sucursal),activo=VALUES(activo)", conn)
                cmd.Parameters.AddWithValue("@usuario", usuario)
                cmd.Parameters.AddWithValue("@empleado", If(chkSupervisor.Checked, empleado, DBNull.Value))
                cmd.Parameters.AddWithValue("@sucursal", If(chkSupervisor.Checked, sucursal, DBNull.Value))
                cmd.Parameters.AddWithValue("@activo", chkSupervisor.Checked)
                cmd.ExecuteNonQuery()
            End Using
            ' The user's login is read on the same connection after the upsert, for the remote
            ' push.
            Using cmdUser As New MySqlCommand("SELECT usuario FROM usuarios WHERE id=@id", conn)
                cmdUser.Parameters.AddWithValue("@id", usuario)
                Dim valor = cmdUser.ExecuteScalar()
                If valor IsNot Nothing Then usuarioRemoto = valor.ToString()
            End Using
        End Using

        ' Task.Run does not wait, so the confirmation shows before the push ends. An empty login
        ' skips the push.
        If usuarioRemoto <> "" Then Task.Run(Sub() VpsSyncService.PushUsuarioVps(usuarioRemoto, Nothing))
        MessageBox.Show("Rol móvil actualizado.")
        cmbUsuario.SelectedIndex = -1
        ' The new index of -1 raises SelectedIndexChanged with a null SelectedValue, so no
        ' employee query runs. The employee list is cleared separately on the next line.
        cmbSucursal.SelectedIndex = -1
        cmbEmpleado.DataSource = Nothing
        chkSupervisor.Checked = False
        cmbUsuario.Focus()
    End Sub

    ''' <summary>
    ''' The check is scoped to DATABASE(). Once the column exists the count is 1, so the ALTER and
    ''' backfill run only the first time.
    ''' </summary>
    Private Sub AsegurarSucursalSupervisor()
        Using conn = ObtenerConexion()
            conn.Open()
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='movil_supervisores' AND COLUMN_NAME='id_sucursal'", conn)
                If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                    Using alter As New MySqlCommand("ALTER TABLE movil_supervisores ADD COLUMN id_sucursal INT NULL AFTER id_empleado_real", conn)
                        alter.ExecuteNonQuery()
                    End Using
                    ' The backfill copies each supervisor's employee branch into rows still NULL.
                    ' Rows whose employee has no match in empleadosreal stay NULL.
                    Using cmdCargar As New MySqlCommand("UPDATE movil_supervisores ms INNER JOIN empleadosreal e ON e.id=ms.id_empleado_real SET ms.id_sucursal=e.id_sucursal WHERE ms.id_sucursal IS NULL", conn)
                        cmdCargar.ExecuteNonQuery()
                    End Using
                End If
            End Using
        End Using
    End Sub
End Class
