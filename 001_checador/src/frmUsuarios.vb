Imports MySql.Data.MySqlClient

Public Class frmUsuarios
    ''' <summary>
    ''' Holds the id of the user being edited. -1 means no user is selected. Id 1 gets special
    ''' treatment throughout: ActualizarBotonesAccion disables delete and toggle for it, both button
    ''' handlers refuse ids of 1 or less, and the combo hides it unless the session user is 1.
    ''' </summary>
    Private idSeleccionado As Integer = -1
    ''' <summary>
    ''' True from the moment Nuevo is pressed until a save succeeds or another combo entry is
    ''' picked. It decides whether Guardar runs INSERT or UPDATE, and whether a password is
    ''' mandatory.
    ''' </summary>
    Private modoNuevo As Boolean = False
    ''' <summary>
    ''' Guard raised while the combo is rebound or reset in code, so
    ''' cmbUsuarios_SelectedIndexChanged ignores those changes and does not load or clear the form.
    ''' </summary>
    Private cargandoCombo As Boolean = False

    ' Clase auxiliar para CheckedListBox
    Private Class SucursalItem
        ''' <summary>
        ''' Pairs a branch id with its name. The CheckedListBox displays the name, and the id is
        ''' read back when checks are loaded from and written to usuario_sucursales.
        ''' </summary>
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Nombre As String
        Public Sub New(id As Integer, nombre As String)
            Me.Id = id
            Me.Nombre = nombre
        End Sub
        ''' <summary>
        ''' The CheckedListBox shows each item through ToString, so this is what makes the branch
        ''' name visible.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Nombre
        End Function
    End Class

#Region "Construcción de UI"

    ''' <summary>
    ''' Order matters. The controls must be laid out before data is bound to them, and the branch
    ''' list is filled before the user combo, so the checklist already has its items by the time any
    ''' user is loaded into it.
    ''' </summary>
    Private Sub frmUsuarios_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConstruirUI()
        CargarSucursales()
        CargarComboUsuarios()
    End Sub

    ''' <summary>
    ''' Places every control from top to bottom using a running y cursor. Each section adds its own
    ''' height to y, so inserting a section means shifting everything below it by that amount.
    ''' </summary>
    Private Sub ConstruirUI()
        Me.Text = "Usuarios"
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(640, 726)
        Me.MinimumSize = New Size(520, 656)
        Me.AutoScroll = True

        Dim x As Integer = 24
        ' With the 640-pixel client width and 24-pixel margins, w = 640 - 48 = 592. That value is
        ' the width of separators and the total that the rows below divide.
        Dim w As Integer = Me.ClientSize.Width - (x * 2)
        Dim y As Integer = 16

        ' ── Selector de usuario ──
        Me.Controls.Add(Titulo("Seleccionar usuario", x, y))
        y += 26
        ' The combo is w - 110 = 482 wide. That leaves a 10-pixel gap before the 100-wide Nuevo
        ' button, which starts at x + w - 100 = 516.
        cmbUsuarios.SetBounds(x, y, w - 110, 26)
        cmbUsuarios.DropDownStyle = ComboBoxStyle.DropDownList
        cmbUsuarios.Font = New Font("Segoe UI", 10)
        Me.Controls.Add(cmbUsuarios)
        Btn(btnNuevo, "＋ Nuevo", Color.FromArgb(41, 128, 185), x + w - 100, y, 100, 26)
        Me.Controls.Add(btnNuevo)
        y += 42

        Me.Controls.Add(Separador(x, y, w))
        y += 14

        ' ── Datos del usuario ──
        Me.Controls.Add(Titulo("Datos del usuario", x, y))
        y += 28
        ' Three columns with two 8-pixel gaps: (592 - 16) \ 3 = 192, and 3 × 192 + 16 = 592 fills
        ' the row exactly.
        Dim ancho3 As Integer = (w - 16) \ 3

        Me.Controls.Add(Etiqueta("Nombre *", x, y))
        ' Each input sits 18 pixels below its caption from Etiqueta, and y then advances 54 to
        ' clear both plus a gap.
        txtNombre.SetBounds(x, y + 18, ancho3, 24)
        Me.Controls.Add(txtNombre)

        Me.Controls.Add(Etiqueta("Apellido paterno", x + ancho3 + 8, y))
        txtPaterno.SetBounds(x + ancho3 + 8, y + 18, ancho3, 24)
        Me.Controls.Add(txtPaterno)

        Me.Controls.Add(Etiqueta("Apellido materno", x + (ancho3 + 8) * 2, y))
        txtMaterno.SetBounds(x + (ancho3 + 8) * 2, y + 18, ancho3, 24)
        Me.Controls.Add(txtMaterno)
        y += 54

        Me.Controls.Add(Etiqueta("Usuario de acceso *", x, y))
        txtUsuario.SetBounds(x, y + 18, 220, 24)
        ' Forces the typed login to lowercase, so the uniqueness check and the stored value both
        ' see the lowercase form.
        txtUsuario.CharacterCasing = CharacterCasing.Lower
        Me.Controls.Add(txtUsuario)
        y += 54

        Me.Controls.Add(Etiqueta("Sucursales con acceso", x, y))
        clbSucursales.SetBounds(x, y + 18, 280, 100)
        clbSucursales.CheckOnClick = True
        Me.Controls.Add(clbSucursales)
        ' 128 = 18 for the caption offset + 100 for the list height + 10 of spacing.
        y += 128

        chkTodasSucursales.Text = "Acceso a todas las sucursales"
        chkTodasSucursales.SetBounds(x, y, 240, 22)
        chkTodasSucursales.Font = New Font("Segoe UI", 9)
        Me.Controls.Add(chkTodasSucursales)

        chkActivo.Text = "Usuario activo"
        chkActivo.SetBounds(x + 260, y, 150, 22)
        chkActivo.Font = New Font("Segoe UI", 9)
        ' New users start active. LimpiarCampos restores this same default.
        chkActivo.Checked = True
        Me.Controls.Add(chkActivo)
        y += 36

        Me.Controls.Add(Separador(x, y, w))
        y += 14

        ' ── Contraseña ──
        Me.Controls.Add(Titulo("Contraseña", x, y))

        ' Nota informativa para modo edición
        Dim lblNota As New Label() With {
            .Text = "Dejar vacío para no cambiar la contraseña actual",
            .ForeColor = Color.Gray,
            .Font = New Font("Segoe UI", 8, FontStyle.Italic),
            .AutoSize = True, .Left = x, .Top = y + 22
        }
        Me.Controls.Add(lblNota)
        y += 40

        ' Two password columns with one 8-pixel gap: (592 - 8) \ 2 = 292 each.
        Dim ancho2 As Integer = (w - 8) \ 2
        Me.Controls.Add(Etiqueta("Nueva contraseña", x, y))
        txtPwd.SetBounds(x, y + 18, ancho2, 24)
        txtPwd.PasswordChar = "*"c
        Me.Controls.Add(txtPwd)

        Me.Controls.Add(Etiqueta("Confirmar contraseña", x + ancho2 + 8, y))
        txtPwdConfirm.SetBounds(x + ancho2 + 8, y + 18, ancho2, 24)
        txtPwdConfirm.PasswordChar = "*"c
        Me.Controls.Add(txtPwdConfirm)
        y += 54

        chkVerPwd.Text = "Ver contraseña"
        chkVerPwd.SetBounds(x, y, 160, 22)
        chkVerPwd.Font = New Font("Segoe UI", 9)
        Me.Controls.Add(chkVerPwd)
        y += 40

        Me.Controls.Add(Separador(x, y, w))
        y += 14

        ' ── Botones ──
        Btn(btnGuardar, "✔  Guardar", Color.FromArgb(39, 174, 96), x, y, 120, 34)
        Me.Controls.Add(btnGuardar)
        Btn(btnEliminar, "🗑  Eliminar", Color.FromArgb(192, 57, 43), x + 130, y, 120, 34)
        Me.Controls.Add(btnEliminar)
        Btn(btnToggle, "Desactivar", Color.FromArgb(211, 84, 0), x + 260, y, 120, 34)
        Me.Controls.Add(btnToggle)

        ' Editing stays locked until a user is picked or Nuevo is pressed.
        HabilitarCampos(False)
        Call variables.ActivarSeleccionTextoAlEntrar(Me)
    End Sub

    ''' <summary>
    ''' Small bold caption placed above an input. Callers put the input 18 pixels lower.
    ''' </summary>
    Private Function Etiqueta(texto As String, x As Integer, y As Integer) As Label
        Return New Label() With {
            .Text = texto,
            .Font = New Font("Segoe UI", 8.25, FontStyle.Bold),
            .ForeColor = Color.FromArgb(70, 70, 85),
            .AutoSize = True, .Left = x, .Top = y
        }
    End Function

    Private Function Titulo(texto As String, x As Integer, y As Integer) As Label
        Return New Label() With {
            .Text = texto,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .ForeColor = Color.FromArgb(44, 62, 80),
            .AutoSize = True, .Left = x, .Top = y
        }
    End Function

    ''' <summary>
    ''' A 1-pixel-tall label with a background colour, drawn as a horizontal rule.
    ''' </summary>
    Private Function Separador(x As Integer, y As Integer, ancho As Integer) As Label
        Return New Label() With {
            .Left = x, .Top = y, .Width = ancho, .Height = 1,
            .BackColor = Color.FromArgb(210, 210, 220)
        }
    End Function

    ''' <summary>
    ''' Only styles and positions the button it is given. The caller still has to add it to
    ''' Controls.
    ''' </summary>
    Private Sub Btn(b As Button, texto As String, color As Color, x As Integer, y As Integer, w As Integer, h As Integer)
        b.Text = texto
        b.SetBounds(x, y, w, h)
        b.FlatStyle = FlatStyle.Flat
        b.BackColor = color
        b.ForeColor = Color.White
        b.FlatAppearance.BorderSize = 0
        b.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        b.Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Enables or disables all editing controls together. It finishes by recomputing the delete and
    ''' toggle buttons, because their state depends on the current selection rather than only on
    ''' habilitar.
    ''' </summary>
    Private Sub HabilitarCampos(habilitar As Boolean)
        For Each c As Control In New Object() {txtNombre, txtPaterno, txtMaterno, txtUsuario, clbSucursales,
                                   chkTodasSucursales, chkActivo, txtPwd, txtPwdConfirm, chkVerPwd}
            c.Enabled = habilitar
        Next
        ' Si "todas las sucursales" está activo, deshabilitar el listbox
        If habilitar Then clbSucursales.Enabled = Not chkTodasSucursales.Checked
        btnGuardar.Enabled = habilitar
        ActualizarBotonesAccion()
    End Sub

    Private Sub ActualizarBotonesAccion()
        ' Only a saved user (positive id) outside new mode can be deleted or toggled. For example,
        ' right after Nuevo, idSeleccionado is -1, so both buttons stay off and the toggle shows
        ' grey "Desactivar".
        Dim usuarioExistente As Boolean = (idSeleccionado > 0 AndAlso Not modoNuevo)
        Dim esSuperAdmin = (idSeleccionado = 1)
        btnEliminar.Enabled = usuarioExistente AndAlso Not esSuperAdmin
        btnToggle.Enabled = usuarioExistente AndAlso Not esSuperAdmin
        If usuarioExistente Then
            ' The caption follows chkActivo, and btnToggle_Click flips from that same checkbox.
            ' Checked shows red "Desactivar", unchecked shows green "✔ Activar".
            Dim activo As Boolean = chkActivo.Checked
            btnToggle.Text = If(activo, "Desactivar", "✔ Activar")
            btnToggle.BackColor = If(activo, Color.FromArgb(192, 57, 43), Color.FromArgb(39, 174, 96))
        Else
            btnToggle.Text = "Desactivar"
            btnToggle.BackColor = Color.FromArgb(127, 140, 141)
        End If
    End Sub

#End Region

#Region "Carga de datos"

    ''' <summary>
    ''' Rebinds the whole combo and puts a placeholder row on top. The guard keeps binding and
    ''' SelectedIndex = 0 from loading a user, and Finally lowers it even when the query fails.
    ''' </summary>
    Private Sub CargarComboUsuarios()
        Try
            cargandoCombo = True
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                Dim dt As New DataTable()
                ' Only the session user with id 1 sees user 1 in the list. The clause is always
                ' one of two fixed strings.
                Dim whereClause As String = If(Sesion.UsuarioActualID = 1, "", "WHERE id <> 1")
                ' Builds "nombre paterno materno (usuario)" with missing parts treated as empty.
                ' TRIM removes only the outer spaces: nombre "Ana" with no surnames gives "Ana  "
                ' → "Ana", then "Ana (ana)". Active users sort first, then by name.
                Dim adapter As New MySqlDataAdapter(
                    "SELECT id, CONCAT(TRIM(CONCAT(COALESCE(nombre,''),' ',COALESCE(paterno,''),' ',COALESCE(materno,''))),' (',usuario,')') AS nombre_display, status " &
                    $"FROM usuarios {whereClause} ORDER BY status DESC, nombre", conn)
                adapter.Fill(dt)
                ' The placeholder gets id -1, which the selection handler treats as "no user"
                ' because it is 0 or less.
                Dim fila As DataRow = dt.NewRow()
                fila("id") = -1
                fila("nombre_display") = "— Selecciona un usuario —"
                fila("status") = 1
                dt.Rows.InsertAt(fila, 0)
                cmbUsuarios.DataSource = dt
                cmbUsuarios.DisplayMember = "nombre_display"
                cmbUsuarios.ValueMember = "id"
                cmbUsuarios.SelectedIndex = 0
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar usuarios: " & ex.Message)
        Finally
            cargandoCombo = False
        End Try
    End Sub

    ''' <summary>
    ''' Lists only active branches, alphabetically, replacing any previous items. Because saving
    ''' rewrites a user's assignments from these items alone, a link to a branch not listed here is
    ''' dropped when that user is saved.
    ''' </summary>
    Private Sub CargarSucursales()
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                Dim dt As New DataTable()
                Dim adapter As New MySqlDataAdapter(
                    "SELECT id, nombre FROM sucursales WHERE activo=1 ORDER BY nombre", conn)
                adapter.Fill(dt)
                clbSucursales.Items.Clear()
                For Each row As DataRow In dt.Rows
                    clbSucursales.Items.Add(New SucursalItem(CInt(row("id")), CStr(row("nombre"))))
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar sucursales: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the user's branch ids into a set, then checks the matching items. If the read fails,
    ''' it leaves the checks untouched and disables Guardar. Saving would otherwise delete the
    ''' user's assignments and rebuild them from checks that do not reflect the database.
    ''' </summary>
    Private Sub CargarSucursalesUsuario(usuarioId As Integer)
        Dim seleccionadas As New HashSet(Of Integer)
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                Using cmd As New MySqlCommand("SELECT sucursal_id FROM usuario_sucursales WHERE usuario_id=@uid", conn)
                    cmd.Parameters.AddWithValue("@uid", usuarioId)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            seleccionadas.Add(dr.GetInt32(0))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar sucursales del usuario: " & ex.Message)
            btnGuardar.Enabled = False
            Return
        End Try

        ' Every item is set explicitly, so checks left over from the previously shown user are
        ' cleared.
        For i As Integer = 0 To clbSucursales.Items.Count - 1
            Dim item = DirectCast(clbSucursales.Items(i), SucursalItem)
            clbSucursales.SetItemChecked(i, seleccionadas.Contains(item.Id))
        Next
    End Sub

    ''' <summary>
    ''' Runs on the caller's already-open connection. It deletes all of the user's rows and then
    ''' inserts one per checked item. Checks are saved even when "all branches" is on, since a
    ''' disabled list keeps its checks.
    ''' </summary>
    Private Sub GuardarSucursalesUsuario(conn As MySqlConnection, usuarioId As Integer)
        ' Borrar todas las asignaciones actuales
        Using cmdDel As New MySqlCommand("DELETE FROM usuario_sucursales WHERE usuario_id=@uid", conn)
            cmdDel.Parameters.AddWithValue("@uid", usuarioId)
            cmdDel.ExecuteNonQuery()
        End Using
        ' Insertar los checados
        For i As Integer = 0 To clbSucursales.Items.Count - 1
            ' INSERT IGNORE lets a duplicate-key error on a pair be skipped instead of aborting
            ' the loop.
            If clbSucursales.GetItemChecked(i) Then
                Dim item = DirectCast(clbSucursales.Items(i), SucursalItem)
                Using cmdIns As New MySqlCommand(
                    "INSERT IGNORE INTO usuario_sucursales (usuario_id, sucursal_id) VALUES (@uid, @sid)", conn)
                    cmdIns.Parameters.AddWithValue("@uid", usuarioId)
                    cmdIns.Parameters.AddWithValue("@sid", item.Id)
                    cmdIns.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' idSeleccionado is set first so the button logic reached through HabilitarCampos sees the new
    ''' user. If no row matches, the text fields keep whatever they held before.
    ''' </summary>
    Private Sub CargarUsuario(id As Integer)
        idSeleccionado = id
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                Using cmd As New MySqlCommand("SELECT * FROM usuarios WHERE id=@id", conn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then
                            txtNombre.Text = NullStr(dr("nombre"))
                            txtPaterno.Text = NullStr(dr("paterno"))
                            txtMaterno.Text = NullStr(dr("materno"))
                            txtUsuario.Text = NullStr(dr("usuario"))
                            ' A NULL status counts as inactive. Only exactly 1 is active.
                            chkActivo.Checked = (Not dr.IsDBNull(dr.GetOrdinal("status")) AndAlso Convert.ToInt32(dr("status")) = 1)
                            chkTodasSucursales.Checked = (Not dr.IsDBNull(dr.GetOrdinal("acceso_todas_sucursales")) AndAlso Convert.ToInt32(dr("acceso_todas_sucursales")) = 1)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar datos del usuario: " & ex.Message)
        End Try
        ' Blank password boxes tell Guardar to keep the stored password.
        txtPwd.Clear()
        txtPwdConfirm.Clear()
        ' Must run before CargarSucursalesUsuario. That method may disable Guardar on a read
        ' error, and calling HabilitarCampos afterwards would enable it again.
        HabilitarCampos(True)
        CargarSucursalesUsuario(id)
        ActualizarBotonesAccion()
    End Sub

    ''' <summary>
    ''' Turns DBNull or Nothing into an empty string so nullable columns can be assigned to
    ''' TextBox.Text.
    ''' </summary>
    Private Function NullStr(v As Object) As String
        If v Is DBNull.Value OrElse v Is Nothing Then Return ""
        Return v.ToString()
    End Function

#End Region

#Region "Eventos"

    Private Sub cmbUsuarios_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbUsuarios.SelectedIndexChanged
        ' Skips changes made in code while cargandoCombo is raised.
        If cargandoCombo Then Return
        Dim id As Integer = -1
        ' If parsing fails, TryParse leaves id at 0, which falls into the "no user" branch below,
        ' as does the -1 placeholder.
        If cmbUsuarios.SelectedValue IsNot Nothing Then Integer.TryParse(cmbUsuarios.SelectedValue.ToString(), id)
        If id <= 0 Then
            LimpiarCampos()
            HabilitarCampos(False)
            idSeleccionado = -1
            modoNuevo = False
        Else
            ' Picking a real user always leaves new mode, so Guardar will UPDATE.
            modoNuevo = False
            CargarUsuario(id)
        End If
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        ' modoNuevo is set before the combo is reset, and the reset runs under the guard. That way
        ' the selection handler cannot clear new mode or the fields.
        modoNuevo = True
        idSeleccionado = -1
        cargandoCombo = True
        cmbUsuarios.SelectedIndex = 0
        cargandoCombo = False
        LimpiarCampos()
        HabilitarCampos(True)
        btnEliminar.Enabled = False
        btnToggle.Enabled = False
        txtNombre.Focus()
    End Sub

    ''' <summary>
    ''' Returns the form to new-user defaults: empty texts, active checked, "all branches" off, and
    ''' no branch checked.
    ''' </summary>
    Private Sub LimpiarCampos()
        txtNombre.Clear()
        txtPaterno.Clear()
        txtMaterno.Clear()
        txtUsuario.Clear()
        txtPwd.Clear()
        txtPwdConfirm.Clear()
        chkActivo.Checked = True
        chkTodasSucursales.Checked = False
        For i As Integer = 0 To clbSucursales.Items.Count - 1
            clbSucursales.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        ' The checks run in order and stop at the first failure, focusing the field at fault.
        If String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("El nombre es obligatorio.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(txtUsuario.Text) Then
            MessageBox.Show("El usuario de acceso es obligatorio.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtUsuario.Focus()
            Exit Sub
        End If

        ' Only a new user must have a password. When editing, a blank password keeps the current
        ' one.
        If modoNuevo AndAlso String.IsNullOrWhiteSpace(txtPwd.Text) Then
            MessageBox.Show("Define una contraseña para el nuevo usuario.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtPwd.Focus()
            Exit Sub
        End If
        ' The confirmation is compared only when a password was typed, so leaving both boxes empty
        ' on an edit passes.
        If txtPwd.Text.Length > 0 AndAlso txtPwd.Text <> txtPwdConfirm.Text Then
            MessageBox.Show("Las contraseñas no coinciden.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtPwdConfirm.SelectAll()
            txtPwdConfirm.Focus()
            Exit Sub
        End If

        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()

                ' Verificar que el usuario sea único (excluir el actual si se está editando)
                Using cmdChk As New MySqlCommand("SELECT COUNT(*) FROM usuarios WHERE usuario=@u AND id<>@id", conn)
                    ' Compares the trimmed login, which is the same value that is stored.
                    cmdChk.Parameters.AddWithValue("@u", txtUsuario.Text.Trim())
                    cmdChk.Parameters.AddWithValue("@id", If(modoNuevo, -1, idSeleccionado))
                    Dim dup As Integer = Convert.ToInt32(cmdChk.ExecuteScalar())
                    If dup > 0 Then
                        MessageBox.Show("Ese nombre de usuario ya está en uso.", "Duplicado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        txtUsuario.Focus()
                        Exit Sub
                    End If
                End Using

                ' Determinar sucursal_id principal (primera sucursal checada)
                Dim sucursalPrincipal As Object = DBNull.Value
                ' The first checked item in list order, which is alphabetical by name, becomes
                ' sucursal_id. For example, with "Centro" and "Norte" both checked, Centro's id is
                ' stored. With none checked, DBNull stores NULL.
                For i As Integer = 0 To clbSucursales.Items.Count - 1
                    If clbSucursales.GetItemChecked(i) Then
                        Dim item = DirectCast(clbSucursales.Items(i), SucursalItem)
                        sucursalPrincipal = item.Id
                        Exit For
                    End If
                Next

                If modoNuevo Then
                    ' El limite de usuarios de la licencia, como en variables.CrearUsuarioConClavePersonalizada.
                    Dim msgLimite As String = ""
                    ' When this returns False, nothing is inserted and the text in msgLimite is
                    ' shown.
                    If Not EmpresaConfiguracion.PuedeAgregarUsuario(conn, msgLimite) Then
                        MessageBox.Show(msgLimite, "Limite de usuarios", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    Dim nuevoId As Integer
                    ' The INSERT writes status 1, so a new user is created active whatever
                    ' chkActivo shows.
                    Using cmd As New MySqlCommand(
                        "INSERT INTO usuarios (nombre,paterno,materno,usuario,password_hash,sucursal_id,acceso_todas_sucursales,status) " &
                        "VALUES (@n,@pat,@mat,@u,@pwd,@suc,@all,1)", conn)
                        cmd.Parameters.AddWithValue("@n", txtNombre.Text.Trim())
                        cmd.Parameters.AddWithValue("@pat", txtPaterno.Text.Trim())
                        cmd.Parameters.AddWithValue("@mat", txtMaterno.Text.Trim())
                        cmd.Parameters.AddWithValue("@u", txtUsuario.Text.Trim())
                        cmd.Parameters.AddWithValue("@pwd", variables.CifrarSHA256(txtPwd.Text))
                        cmd.Parameters.AddWithValue("@suc", sucursalPrincipal)
                        cmd.Parameters.AddWithValue("@all", If(chkTodasSucursales.Checked, 1, 0))
                        cmd.ExecuteNonQuery()
                    End Using
                    ' LAST_INSERT_ID is scoped to the MySQL connection, so it must run on the same
                    ' conn as the INSERT.
                    Using cmdId As New MySqlCommand("SELECT LAST_INSERT_ID()", conn)
                        nuevoId = Convert.ToInt32(cmdId.ExecuteScalar())
                    End Using

                    ' Asignar permisos por defecto para los formularios NO exclusivos del superadmin
                    Dim excluidos As String() = modSuperadmin.FormulariosExclusivosSuperadmin()
                    ' Generates one placeholder per excluded name. For example, two names give
                    ' "@ex0,@ex1", so the names themselves are passed as parameters.
                    Dim nombresExcluidos = String.Join(",", excluidos.Select(Function(f, idx) "@ex" & idx.ToString()))
                    ' Copies user 1's puede_abrir rows to the new user, skipping the forms named
                    ' in the exclusion list.
                    Using cmdPerm As New MySqlCommand(
                        "INSERT INTO permisos (formulario_id, usuario_id, puede_abrir) " &
                        "SELECT p.formulario_id, @nid, p.puede_abrir " &
                        "FROM permisos p " &
                        "JOIN formularios f ON f.id = p.formulario_id " &
                        "WHERE p.usuario_id = 1 AND f.nombre_formulario NOT IN (" & nombresExcluidos & ")", conn)
                        cmdPerm.Parameters.AddWithValue("@nid", nuevoId)
                        For idx As Integer = 0 To excluidos.Length - 1
                            cmdPerm.Parameters.AddWithValue("@ex" & idx.ToString(), excluidos(idx))
                        Next
                        cmdPerm.ExecuteNonQuery()
                    End Using

                    ' Branch links are written only after the user row exists, so nuevoId is
                    ' valid.
                    GuardarSucursalesUsuario(conn, nuevoId)
                    MessageBox.Show("Usuario creado correctamente.", "Listo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    ' Unlike the INSERT, the UPDATE writes status from chkActivo.
                    Dim sql As String = "UPDATE usuarios SET nombre=@n,paterno=@pat,materno=@mat,usuario=@u,sucursal_id=@suc,acceso_todas_sucursales=@all,status=@st"
                    ' The password clause and its @pwd parameter below are added under the same
                    ' condition, so they always appear together.
                    If txtPwd.Text.Length > 0 Then sql &= ",password_hash=@pwd"
                    sql &= " WHERE id=@id"
                    Using cmd As New MySqlCommand(sql, conn)
                        cmd.Parameters.AddWithValue("@n", txtNombre.Text.Trim())
                        cmd.Parameters.AddWithValue("@pat", txtPaterno.Text.Trim())
                        cmd.Parameters.AddWithValue("@mat", txtMaterno.Text.Trim())
                        cmd.Parameters.AddWithValue("@u", txtUsuario.Text.Trim())
                        cmd.Parameters.AddWithValue("@suc", sucursalPrincipal)
                        cmd.Parameters.AddWithValue("@all", If(chkTodasSucursales.Checked, 1, 0))
                        cmd.Parameters.AddWithValue("@st", If(chkActivo.Checked, 1, 0))
                        If txtPwd.Text.Length > 0 Then cmd.Parameters.AddWithValue("@pwd", variables.CifrarSHA256(txtPwd.Text))
                        cmd.Parameters.AddWithValue("@id", idSeleccionado)
                        cmd.ExecuteNonQuery()
                    End Using
                    GuardarSucursalesUsuario(conn, idSeleccionado)
                    MessageBox.Show("Usuario actualizado.", "Listo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
            ' Returns the form to its idle state. The combo reload selects the placeholder under
            ' the guard, so the clearing here is what empties the fields.
            modoNuevo = False
            CargarComboUsuarios()
            LimpiarCampos()
            HabilitarCampos(False)
            idSeleccionado = -1
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnEliminar_Click(sender As Object, e As EventArgs) Handles btnEliminar.Click
        ' Refuses both "no user" (-1) and id 1.
        If idSeleccionado <= 1 Then Exit Sub
        If MessageBox.Show($"¿Eliminar al usuario «{txtUsuario.Text}»? Esta acción no se puede deshacer.",
                           "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                ' Rows that reference the user in movil_supervisores and permisos are removed
                ' before the user row itself. The SQL also repeats the id 1 exclusion.
                Using cmd As New MySqlCommand("DELETE FROM movil_supervisores WHERE usuario_id=@id", conn)
                    cmd.Parameters.AddWithValue("@id", idSeleccionado) : cmd.ExecuteNonQuery()
                End Using
                Using cmd As New MySqlCommand("DELETE FROM permisos WHERE usuario_id=@id", conn)
                    cmd.Parameters.AddWithValue("@id", idSeleccionado) : cmd.ExecuteNonQuery()
                End Using
                Using cmd As New MySqlCommand("DELETE FROM usuarios WHERE id=@id AND id<>1", conn)
                    cmd.Parameters.AddWithValue("@id", idSeleccionado) : cmd.ExecuteNonQuery()
                End Using
            End Using
            idSeleccionado = -1 : modoNuevo = False
            CargarComboUsuarios()
            LimpiarCampos()
            HabilitarCampos(False)
        Catch ex As Exception
            MessageBox.Show("Error al eliminar: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnToggle_Click(sender As Object, e As EventArgs) Handles btnToggle.Click
        If idSeleccionado <= 1 Then Exit Sub
        ' The new status is the inverse of the checkbox. For example, checked (active) gives 0 and
        ' the prompt "desactivar".
        Dim nuevoStatus As Integer = If(chkActivo.Checked, 0, 1)
        Dim accion As String = If(nuevoStatus = 0, "desactivar", "activar")
        If MessageBox.Show($"¿Deseas {accion} a «{txtUsuario.Text}»?", "Confirmar", MessageBoxButtons.YesNo) <> DialogResult.Yes Then Exit Sub
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                Using cmd As New MySqlCommand("UPDATE usuarios SET status=@st WHERE id=@id", conn)
                    cmd.Parameters.AddWithValue("@st", nuevoStatus) : cmd.Parameters.AddWithValue("@id", idSeleccionado) : cmd.ExecuteNonQuery()
                End Using
            End Using
            ' The checkbox changes only after the UPDATE succeeds. Its CheckedChanged event
            ' refreshes the button, and the combo reload happens under the guard, so the loaded
            ' fields and idSeleccionado stay as they are.
            chkActivo.Checked = (nuevoStatus = 1)
            ActualizarBotonesAccion()
            CargarComboUsuarios()
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try
    End Sub

    Private Sub chkVerPwd_CheckedChanged(sender As Object, e As EventArgs) Handles chkVerPwd.CheckedChanged
        ' A PasswordChar of Chr(0) turns masking off in WinForms, so checking the box shows both
        ' passwords as plain text.
        Dim ch As Char = If(chkVerPwd.Checked, Chr(0), "*"c)
        txtPwd.PasswordChar = ch : txtPwdConfirm.PasswordChar = ch
    End Sub

    ''' <summary>
    ''' Keeps the toggle caption and colour in step with the checkbox, including when CargarUsuario
    ''' sets it.
    ''' </summary>
    Private Sub chkActivo_CheckedChanged(sender As Object, e As EventArgs) Handles chkActivo.CheckedChanged
        ActualizarBotonesAccion()
    End Sub

    Private Sub chkTodasSucursales_CheckedChanged(sender As Object, e As EventArgs) Handles chkTodasSucursales.CheckedChanged
        ' Acts only while the checkbox is enabled, so a locked form keeps the list locked.
        ' HabilitarCampos applies the same rule when it unlocks the form.
        If chkTodasSucursales.Enabled Then clbSucursales.Enabled = Not chkTodasSucursales.Checked
    End Sub

#End Region

End Class
