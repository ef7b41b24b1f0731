Imports MySql.Data.MySqlClient

''' <summary>
''' Administration form for one user at a time: which desktop forms they may open and which branches
''' they may access. Every checkbox change is written to the database at once; there is no save
''' button.
''' </summary>
Public Class permisos
    Private WithEvents CheckBoxTodasSucursales As New CheckBox()
    Private WithEvents DataGridViewSucursales As New DataGridView()
    Private LabelSucursales As New Label()
    Private cargandoSucursales As Boolean = False
    Private cargandoPermisos As Boolean = False
    Private WithEvents cboModulo As New ComboBox()
    Private lblModuloFiltro As New Label()
    Private cargandoModulos As Boolean = False

    Private Sub permisos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararControlesSucursales()
        ' Runs after PrepararControlesSucursales, so the controls added in code are already on the
        ' form when the theme is applied.
        TemaVisual.AplicarTema(Me)
        CargarComboUsuarios()
        CargarComboModulos()      ' filtro por modulo de la lista de formularios
        ' Loads the selected user a second time, now with cboModulo filled. The first load
        ' happened during CargarComboUsuarios, when the module combo was still empty.
        CargarPermisosUsuarioSeleccionado()
    End Sub

    Private Sub PrepararControlesSucursales()
        ' Se acomodan en codigo los controles del diseñador y se agregan los controles
        ' del filtro por modulo y de sucursales.
        Me.Text = "Permisos de usuario"
        ' The form is enlarged to fit the branch grid. That grid starts at y=664 and is 150 high,
        ' so it ends at 814, which is within the 848-pixel client height.
        Me.ClientSize = New Size(1120, 848)

        ' Filtro por modulo: ComboBox1 lista los usuarios; se agrega un combo aparte con
        ' su etiqueta para filtrar los formularios por modulo.
        lblModuloFiltro.Text = "Módulo:"
        lblModuloFiltro.AutoSize = True
        lblModuloFiltro.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        lblModuloFiltro.Location = New Point(500, 62)
        cboModulo.DropDownStyle = ComboBoxStyle.DropDownList
        cboModulo.Location = New Point(565, 58)
        cboModulo.Size = New Size(240, 24)
        ' Each control is added only once, so running this method again does not duplicate it.
        If Not Me.Controls.Contains(lblModuloFiltro) Then Me.Controls.Add(lblModuloFiltro)
        If Not Me.Controls.Contains(cboModulo) Then Me.Controls.Add(cboModulo)

        ' Permisos de formularios. Se ensancha para usar el ancho disponible y deja espacio
        ' a la grilla de sucursales debajo.
        DataGridView1.Location = New Point(48, 92)
        ' This grid spans 48+1010=1058 of the 1120-pixel width and ends at y=592, just above the
        ' checkbox at 606.
        DataGridView1.Size = New Size(1010, 500)
        DataGridView1.AllowUserToAddRows = False

        ' Sección de sucursales
        CheckBoxTodasSucursales.Text = "Acceso sin restricción a todas las sucursales"
        CheckBoxTodasSucursales.Location = New Point(48, 606)
        CheckBoxTodasSucursales.Size = New Size(420, 24)

        LabelSucursales.Text = "Sucursales permitidas"
        LabelSucursales.Location = New Point(48, 640)
        LabelSucursales.Size = New Size(260, 22)

        With DataGridViewSucursales
            .Location = New Point(48, 664)
            .Size = New Size(1010, 150)
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AutoGenerateColumns = False
            .RowHeadersVisible = False
        End With

        If Not Me.Controls.Contains(CheckBoxTodasSucursales) Then Me.Controls.Add(CheckBoxTodasSucursales)
        If Not Me.Controls.Contains(LabelSucursales) Then Me.Controls.Add(LabelSucursales)
        If Not Me.Controls.Contains(DataGridViewSucursales) Then Me.Controls.Add(DataGridViewSucursales)
    End Sub

    Private Sub CargarPermisosUsuarioSeleccionado()
        ' SelectedValue is only an Integer after the users combo is bound with ValueMember set.
        ' Events raised while it is still a DataRowView or Nothing are ignored.
        If TypeOf ComboBox1.SelectedValue Is Integer Then
            Dim idUsuario As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
            CargarFormulariosConPermisos(idUsuario)
            CargarSucursalesUsuario(idUsuario)
        End If
    End Sub

    ' Llena cboModulo con las categorías (módulos) que existen en `formularios`, para
    ' filtrar la lista de formularios por módulo.
    Private Sub CargarComboModulos()
        ' Setting DataSource and SelectedIndex below both raise SelectedIndexChanged. This flag
        ' keeps those events from reloading the form list.
        cargandoModulos = True
        Dim lista As New List(Of String) From {"— Todos —"}

        Try
            Using conn As MySqlConnection = ObtenerConexion()
                conn.Open()
                ' Uses the same defaults as the form list: a NULL activo counts as active, and a
                ' NULL tipo_acceso counts as ESCRITORIO. Modules with a NULL or empty categoria
                ' are not offered.
                Using cmd As New MySqlCommand("SELECT DISTINCT categoria FROM formularios WHERE IFNULL(activo,1)=1 AND IFNULL(tipo_acceso,'ESCRITORIO')='ESCRITORIO' AND IFNULL(categoria,'')<>'' ORDER BY categoria", conn)
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            lista.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End Using
        Catch
            ' Si falla, queda el combo solo con "— Todos —" y no filtra.
        End Try

        cboModulo.DataSource = lista
        cboModulo.SelectedIndex = 0
        cargandoModulos = False
    End Sub

    Private Sub cboModulo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboModulo.SelectedIndexChanged
        ' Ignores selection changes caused by filling the combo.
        If cargandoModulos Then Exit Sub
        If TypeOf ComboBox1.SelectedValue Is Integer Then
            CargarFormulariosConPermisos(Convert.ToInt32(ComboBox1.SelectedValue))
        End If
    End Sub

    Private Sub CargarFormulariosConPermisos(idUsuario As Integer)
        ' Keeps CellValueChanged from saving while the grid is rebound. Finally clears the flag
        ' even when loading fails.
        cargandoPermisos = True
        Using conn As MySqlConnection = ObtenerConexion()
            Try
                conn.Open()

                ' Verifica si existe la columna `categoria` y repite la expresion completa en el
                ' ORDER BY, de modo que la consulta funciona aunque la columna falte.
                Dim tieneCategoria As Boolean = False
                Using cmdCheck As New MySqlCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'formularios' AND COLUMN_NAME = 'categoria'", conn)
                    tieneCategoria = Convert.ToInt32(cmdCheck.ExecuteScalar()) > 0
                End Using
                Dim catExpr As String = If(tieneCategoria, "IFNULL(f.categoria, '')", "''")
                ' A NULL categoria sorts as 'ZZ', which places it after most named modules.
                Dim orderBy As String = If(tieneCategoria, "IFNULL(f.categoria, 'ZZ'), f.descripcion", "f.descripcion")

                ' Formularios de sistema: se excluyen de la lista para que no se concedan
                ' ni se quiten desde aqui.
                Dim formsSistema As String() = modSuperadmin.FormulariosDeSistema()
                Dim pSist As New List(Of String)
                For i As Integer = 0 To formsSistema.Length - 1
                    ' One parameter per system form. With none, the NOT IN clause is left out
                    ' entirely, because "NOT IN ()" is not valid SQL.
                    pSist.Add("@sis" & i.ToString())
                Next
                Dim filtroSistema As String = If(pSist.Count = 0, "", " AND f.nombre_formulario NOT IN (" & String.Join(", ", pSist) & ")")

                ' Filtro opcional por módulo (categoría). Con "— Todos —" no se agrega y se ven
                ' todos los formularios; si se elige un módulo, la lista se acota a ese módulo.
                Dim moduloSel As String = ""
                If tieneCategoria AndAlso cboModulo.SelectedIndex > 0 Then
                    moduloSel = cboModulo.Text
                End If
                ' IFNULL makes forms with a NULL categoria never match a chosen module.
                Dim filtroModulo As String = If(moduloSel = "", "", " AND IFNULL(f.categoria, '') = @modulo")

                Dim query As String = $"
        SELECT f.id, f.nombre_formulario, f.descripcion,
               {catExpr} AS categoria,
               IF(p.puede_abrir IS NULL, 0, 1) AS tiene_permiso
        FROM formularios f
        LEFT JOIN permisos p ON f.id = p.formulario_id AND p.usuario_id = @idUsuario
        WHERE IFNULL(f.activo, 1) = 1
          AND IFNULL(f.tipo_acceso, 'ESCRITORIO') = 'ESCRITORIO'{filtroSistema}{filtroModulo}
        ORDER BY {orderBy};"

                Dim cmd As New MySqlCommand(query, conn)
                cmd.Parameters.AddWithValue("@idUsuario", idUsuario)
                ' @modulo is only bound when the filter text is part of the query.
                If moduloSel <> "" Then cmd.Parameters.AddWithValue("@modulo", moduloSel)
                For i As Integer = 0 To formsSistema.Length - 1
                    cmd.Parameters.AddWithValue("@sis" & i.ToString(), formsSistema(i))
                Next
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                ' El permiso llega como 0/1 entero: la columna se declara booleana antes de llenar,
                ' para que la casilla se vea marcada.
                dt.Columns.Add("tiene_permiso", GetType(Boolean))
                adapter.Fill(dt)

                With DataGridView1
                    ' Columns are cleared and regenerated on every reload. Only the two columns
                    ' added here are shown. The current cell goes first: Mono's Clear would leave it
                    ' after its row is gone (Index was out of range).
                    .CurrentCell = Nothing
                    .Columns.Clear()
                    .AutoGenerateColumns = False
                    .DataSource = dt

                    ' Checkbox de permiso con el estilo del sistema.
                    Dim colPermiso As New DataGridViewCheckBoxColumn()
                    colPermiso.Name = "chkPermiso"
                    colPermiso.HeaderText = "Permiso"
                    colPermiso.DataPropertyName = "tiene_permiso"
                    colPermiso.Width = 80
                    TemaVisual.EstilarColumnaCheck(colPermiso)
                    .Columns.Add(colPermiso)

                    ' Columna de descripción (nombre visible)
                    Dim colDescripcion As New DataGridViewTextBoxColumn()
                    colDescripcion.DataPropertyName = "descripcion"
                    colDescripcion.HeaderText = "Descripción"
                    colDescripcion.ReadOnly = True
                    colDescripcion.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    .Columns.Add(colDescripcion)

                    ' Tinte suave por categoría para distinguir visualmente a qué módulo
                    ' pertenece cada formulario de la lista.
                    Dim coloresCat As New Dictionary(Of String, Color) From {
                        {"Checadores", Color.FromArgb(255, 235, 200)},
                        {"Móvil", Color.FromArgb(255, 215, 235)},
                        {"Nómina", Color.FromArgb(255, 252, 195)},
                        {"Fiscal", Color.FromArgb(215, 245, 215)},
                        {"Recursos Humanos", Color.FromArgb(220, 230, 255)},
                        {"Sistema", Color.FromArgb(200, 245, 255)}
                    }
                    ' Keys must match categoria exactly, including accents. Any other category, or
                    ' an unbound row, stays white.
                    For Each fila As DataGridViewRow In .Rows
                        Dim drv = TryCast(fila.DataBoundItem, DataRowView)
                        Dim catFila As String = If(drv Is Nothing, "", Convert.ToString(drv("categoria")))
                        Dim col As Color = Color.White
                        If coloresCat.ContainsKey(catFila) Then col = coloresCat(catFila)
                        fila.DefaultCellStyle.BackColor = col
                    Next
                End With
            Catch ex As Exception
                MessageBox.Show("Error al cargar permisos: " & ex.Message)
            Finally
                cargandoPermisos = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Fills the user combo. Setting the selection here raises SelectedIndexChanged, which loads
    ''' that user's forms and branches.
    ''' </summary>
    Private Sub CargarComboUsuarios()
        ' El usuario con id 1 solo aparece en la lista cuando es el propio usuario
        ' con id 1 quien abre la ventana.
        Dim soloAdmin As Boolean = (Sesion.UsuarioActualID = 1)
        Dim soloEquipo As String = If(soloAdmin, "", "WHERE id <> 1")
        Dim query As String = $"SELECT id, nombre FROM usuarios {soloEquipo} ORDER BY nombre"

        Using conn As MySqlConnection = ObtenerConexion()
            Try

                conn.Open()
                Dim adapter As New MySqlDataAdapter(query, conn)
                Dim dt As New DataTable()
                adapter.Fill(dt)

                With ComboBox1
                    .DataSource = dt
                    .DisplayMember = "nombre"
                    .ValueMember = "id"

                End With

                If soloAdmin Then
                    ' User 1 sees themself preselected. Everyone else gets the first user by name.
                    ComboBox1.SelectedValue = 1
                ElseIf ComboBox1.Items.Count > 0 Then
                    ComboBox1.SelectedIndex = 0
                End If

            Catch ex As Exception
                MessageBox.Show("Error al cargar usuarios: " & ex.Message)
            End Try
        End Using
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        CargarPermisosUsuarioSeleccionado()
    End Sub
    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        If cargandoPermisos Then Exit Sub
        ' Only changes in the permission column are saved. The Contains check covers events raised
        ' before the columns exist.
        If e.RowIndex >= 0 AndAlso DataGridView1.Columns.Contains("chkPermiso") AndAlso e.ColumnIndex = DataGridView1.Columns("chkPermiso").Index Then
            If TypeOf ComboBox1.SelectedValue Is Integer Then
                Dim row As DataGridViewRow = DataGridView1.Rows(e.RowIndex)
                Dim drv = TryCast(row.DataBoundItem, DataRowView)
                ' A row without a bound item or id cannot be mapped to a form, so nothing is
                ' saved.
                If drv Is Nothing OrElse IsDBNull(drv("id")) Then Exit Sub
                Dim idUsuario As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
                Dim idFormulario As Integer = Convert.ToInt32(drv("id"))
                Dim valorCelda = row.Cells("chkPermiso").Value
                Dim tienePermiso As Boolean = (Not IsDBNull(valorCelda)) AndAlso Convert.ToBoolean(valorCelda)
                GuardarPermiso(idUsuario, idFormulario, tienePermiso)
            End If
        End If
    End Sub

    Private Sub DataGridView1_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView1.CurrentCellDirtyStateChanged
        If DataGridView1.IsCurrentCellDirty Then
            ' Commits the checkbox edit at once, so CellValueChanged fires on the click rather
            ' than when the cell loses focus.
            DataGridView1.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ' Mono cambia la casilla sin marcar la celda como sucia: se confirma en el mismo clic.
    Private Sub Casilla_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick, DataGridViewSucursales.CellContentClick
        DirectCast(sender, DataGridView).CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    ''' <summary>
    ''' Grants or revokes one form for one user. A grant inserts a row only if none exists for the
    ''' pair, so repeated clicks never add a second row. A revoke deletes every row for the pair.
    ''' </summary>
    Private Sub GuardarPermiso(idUsuario As Integer, idFormulario As Integer, tienePermiso As Boolean)
        Using conn As MySqlConnection = ObtenerConexion()
            Try
                conn.Open()
                Dim cmd As New MySqlCommand()
                cmd.Connection = conn

                If tienePermiso Then
                    cmd.CommandText = "
                    INSERT INTO permisos (usuario_id, formulario_id, puede_abrir)
                    SELECT @idUsuario, @idFormulario, 1
                    FROM DUAL
                    WHERE NOT EXISTS (
                        SELECT 1 FROM permisos WHERE usuario_id = @idUsuario AND formulario_id = @idFormulario
                    );"
                Else
                    cmd.CommandText = "
                    DELETE FROM permisos
                    WHERE usuario_id = @idUsuario AND formulario_id = @idFormulario;"
                End If

                cmd.Parameters.AddWithValue("@idUsuario", idUsuario)
                cmd.Parameters.AddWithValue("@idFormulario", idFormulario)

                cmd.ExecuteNonQuery()

            Catch ex As Exception
                ' Se registra el fallo en la bitacora (accion PERMISO_ERROR) y se avisa al usuario.
                RegistrarFalloPermiso(idUsuario, idFormulario, tienePermiso, ex)
                MessageBox.Show("Error al guardar permiso: " & ex.Message & Environment.NewLine & Environment.NewLine &
                                "Tipo: " & ex.GetType().Name & "   Version: 3.698" & Environment.NewLine &
                                "Usuario " & CStr(idUsuario) & ", formulario " & CStr(idFormulario) & "." & Environment.NewLine &
                                "Quedo registrado en la bitacora (accion PERMISO_ERROR).",
                                "Error al guardar permiso", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
        End Using
        ' Recarga la grilla con el estado real de la base de datos, tanto si se guardo
        ' como si hubo un error.
        CargarFormulariosConPermisos(idUsuario)
    End Sub

    ' Registro best-effort del fallo al guardar un permiso: escribe en `bitacora` con accion
    ' 'PERMISO_ERROR' el usuario afectado, el formulario y el tipo y mensaje de la excepcion.
    Private Sub RegistrarFalloPermiso(idUsuario As Integer, idFormulario As Integer, concediendo As Boolean, ex As Exception)
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                AsegurarTabla(cn, "bitacora")
                Using cmd As New MySqlCommand("INSERT INTO bitacora(usuario_id, usuario, accion, tabla, registro_id, descripcion) VALUES(@uid, @usr, 'PERMISO_ERROR', 'permisos', @reg, @desc)", cn)
                    ' A session id of zero or less is stored as NULL. registro_id holds the
                    ' affected user, not the session user.
                    cmd.Parameters.Add("@uid", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
                    cmd.Parameters.Add("@usr", MySqlDbType.VarString).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                    cmd.Parameters.Add("@reg", MySqlDbType.Int32).Value = idUsuario
                    cmd.Parameters.Add("@desc", MySqlDbType.Text).Value =
                        "v3.698 | " & If(concediendo, "CONCEDER", "QUITAR") & " | usuario_id=" & CStr(idUsuario) & " formulario_id=" & CStr(idFormulario) &
                        " | " & ex.GetType().FullName & ": " & ex.Message &
                        If(ex.InnerException Is Nothing, "", " | INNER: " & ex.InnerException.Message)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
            ' best-effort: no tirar al usuario si la bitacora no esta disponible
        End Try
    End Sub

    ''' <summary>
    ''' Loads the active branches and the all-branches flag for one user into the checkbox and the
    ''' branch grid.
    ''' </summary>
    Private Sub CargarSucursalesUsuario(idUsuario As Integer)
        ' Evita que los eventos de la grilla y del checkbox guarden cambios mientras se carga.
        cargandoSucursales = True

        ' Una fila por sucursal activa, marcada si el usuario la tiene asignada en
        ' usuario_sucursales; acceso_todas_sucursales se repite en cada fila.
        Dim query As String = "
            SELECT s.id, s.nombre,
                   IF(us.sucursal_id IS NULL, 0, 1) AS tiene_permiso,
                   IFNULL(u.acceso_todas_sucursales, 0) AS acceso_todas_sucursales
            FROM sucursales s
            CROSS JOIN usuarios u
            LEFT JOIN usuario_sucursales us ON us.sucursal_id = s.id AND us.usuario_id = u.id
            WHERE u.id = @idUsuario
              AND s.activo = 1
            ORDER BY s.nombre;"

        Using conn As MySqlConnection = ObtenerConexion()
            Try
                conn.Open()

                Dim cmd As New MySqlCommand(query, conn)
                cmd.Parameters.AddWithValue("@idUsuario", idUsuario)

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                dt.Columns.Add("tiene_permiso", GetType(Boolean))
                adapter.Fill(dt)

                Dim todasSucursalesUsuario As Boolean = False
                If dt.Rows.Count > 0 Then
                    ' The flag is repeated on every row, so the first row is enough. With no
                    ' active branches there are no rows, and the checkbox shows unchecked whatever
                    ' the stored flag is.
                    todasSucursalesUsuario = Convert.ToBoolean(dt.Rows(0)("acceso_todas_sucursales"))
                End If

                ' Set while cargandoSucursales is true, so CheckedChanged does not write the
                ' loaded value back.
                CheckBoxTodasSucursales.Checked = todasSucursalesUsuario
                ' Con acceso a todas las sucursales la grilla se desactiva.
                DataGridViewSucursales.Enabled = Not todasSucursalesUsuario

                With DataGridViewSucursales
                    .Columns.Clear()
                    .DataSource = dt

                    Dim colChk As New DataGridViewCheckBoxColumn()
                    colChk.Name = "chkSucursal"
                    colChk.HeaderText = "Permiso"
                    colChk.DataPropertyName = "tiene_permiso"
                    colChk.Width = 80
                    ' Checkbox con el estilo del sistema.
                    TemaVisual.EstilarColumnaCheck(colChk)
                    .Columns.Add(colChk)

                    Dim colNombre As New DataGridViewTextBoxColumn()
                    colNombre.DataPropertyName = "nombre"
                    colNombre.HeaderText = "Sucursal"
                    colNombre.ReadOnly = True
                    colNombre.Width = 300
                    .Columns.Add(colNombre)

                    ' Columna oculta del id se agrega al final para no interferir con las visibles.
                    Dim colId As New DataGridViewTextBoxColumn()
                    colId.DataPropertyName = "id"
                    colId.Name = "id"
                    colId.Visible = False
                    .Columns.Add(colId)
                End With

            Catch ex As Exception
                MessageBox.Show("Error al cargar sucursales: " & ex.Message)
            Finally
                ' Reactivar los manejadores.
                cargandoSucursales = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Saves the all-branches flag as 1 or 0, then reloads. The reload also returns the checkbox to
    ''' the stored value when the update failed.
    ''' </summary>
    Private Sub CheckBoxTodasSucursales_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxTodasSucursales.CheckedChanged
        If cargandoSucursales Then Exit Sub
        If TypeOf ComboBox1.SelectedValue Is Integer Then
            Dim idUsuario As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
            Using conn As MySqlConnection = ObtenerConexion()
                Try
                    conn.Open()
                    Using cmd As New MySqlCommand("UPDATE usuarios SET acceso_todas_sucursales = @acceso WHERE id = @idUsuario", conn)
                        cmd.Parameters.AddWithValue("@acceso", If(CheckBoxTodasSucursales.Checked, 1, 0))
                        cmd.Parameters.AddWithValue("@idUsuario", idUsuario)
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    MessageBox.Show("Error al guardar alcance de sucursales: " & ex.Message)
                End Try
            End Using
            CargarSucursalesUsuario(idUsuario)
        End If
    End Sub

    ''' <summary>
    ''' Saves one branch tick for the selected user.
    ''' </summary>
    Private Sub DataGridViewSucursales_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewSucursales.CellValueChanged
        If cargandoSucursales Then Exit Sub
        If e.RowIndex < 0 Then Exit Sub
        ' Before the first load there is no chkSucursal column, and looking it up would fail.
        If DataGridViewSucursales.Columns.Count = 0 Then Exit Sub
        If e.ColumnIndex <> DataGridViewSucursales.Columns("chkSucursal").Index Then Exit Sub
        If TypeOf ComboBox1.SelectedValue IsNot Integer Then Exit Sub

        Dim row As DataGridViewRow = DataGridViewSucursales.Rows(e.RowIndex)
        Dim idUsuario As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
        ' The branch id is read from the hidden id column, which is not shown in the grid.
        Dim idSucursal As Integer = Convert.ToInt32(row.Cells("id").Value)
        Dim valorCelda = row.Cells("chkSucursal").Value
        Dim tienePermiso As Boolean = (Not IsDBNull(valorCelda)) AndAlso Convert.ToBoolean(valorCelda)

        GuardarSucursalUsuario(idUsuario, idSucursal, tienePermiso)
    End Sub

    Private Sub DataGridViewSucursales_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridViewSucursales.CurrentCellDirtyStateChanged
        ' Forzar el commit para que el cambio del checkbox dispare CellValueChanged de inmediato.
        If DataGridViewSucursales.IsCurrentCellDirty Then
            DataGridViewSucursales.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' Grants or revokes one branch for one user. Nothing is reloaded afterwards, so after a failed
    ''' save the tick stays as clicked while the database is unchanged.
    ''' </summary>
    Private Sub GuardarSucursalUsuario(idUsuario As Integer, idSucursal As Integer, tienePermiso As Boolean)
        Using conn As MySqlConnection = ObtenerConexion()
            Try
                conn.Open()
                Dim sql As String
                If tienePermiso Then
                    ' INSERT IGNORE turns errors such as a duplicate key into warnings, so a
                    ' repeated grant does not raise an error.
                    sql = "INSERT IGNORE INTO usuario_sucursales (usuario_id, sucursal_id) VALUES (@idUsuario, @idSucursal)"
                Else
                    sql = "DELETE FROM usuario_sucursales WHERE usuario_id = @idUsuario AND sucursal_id = @idSucursal"
                End If
                Using cmd As New MySqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@idUsuario", idUsuario)
                    cmd.Parameters.AddWithValue("@idSucursal", idSucursal)
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                MessageBox.Show("Error al guardar sucursal: " & ex.Message)
            End Try
        End Using
    End Sub

End Class
