' Shows a report of users with their latest successful login and, on clicking a user, that user's
' 50 most recent login attempts. On load the form builds its layout and grid columns in code, then
' fills the upper grid. Searching or refreshing reruns the user query, and a row click fills the
' lower grid. Both grids bind DataTables by column name, so each SQL alias must equal a grid
' column's Name. Each query opens its own connection from ObtenerConexion and releases it when its
' Using block ends.
Imports MySql.Data.MySqlClient

Public Class repUsuariosAccesos

    Private Sub repUsuariosAccesos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' PrepararFormulario has to run first because it creates the named columns and turns
        ' AutoGenerateColumns off; binding data before that would let the grid generate its own
        ' columns from the DataTable.
        PrepararFormulario()
        CargarUsuarios()
    End Sub

    Private Sub PrepararFormulario()

        Me.Text = "Usuarios y últimos accesos"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(980, 640)
        Me.MinimumSize = New Size(800, 600)
        Me.AutoScroll = True
        Me.AutoScrollMinSize = New Size(980, 640)

        grpBuscar.Text = "Buscar"
        grpBuscar.Location = New Point(20, 16)
        grpBuscar.Size = New Size(940, 70)

        lblBuscar.Text = "Usuario:"
        lblBuscar.Location = New Point(16, 32)
        lblBuscar.Size = New Size(70, 22)

        txtBuscar.Location = New Point(90, 29)
        txtBuscar.Size = New Size(300, 24)

        btnBuscar.Text = "Buscar"
        btnBuscar.Location = New Point(410, 27)
        btnBuscar.Size = New Size(100, 28)

        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Point(520, 27)
        btnRefrescar.Size = New Size(100, 28)

        grpBuscar.Controls.Add(lblBuscar)
        grpBuscar.Controls.Add(txtBuscar)
        grpBuscar.Controls.Add(btnBuscar)
        grpBuscar.Controls.Add(btnRefrescar)

        dgvUsuarios.Location = New Point(20, 96)
        dgvUsuarios.Size = New Size(940, 260)
        dgvUsuarios.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        dgvUsuarios.AllowUserToAddRows = False
        dgvUsuarios.AllowUserToDeleteRows = False
        dgvUsuarios.ReadOnly = True
        dgvUsuarios.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvUsuarios.MultiSelect = False
        dgvUsuarios.RowHeadersVisible = False
        dgvUsuarios.AutoGenerateColumns = False

        dgvUsuarios.Columns.Clear()
        dgvUsuarios.Columns.Add("usuario", "Usuario")
        dgvUsuarios.Columns.Add("nombre_completo", "Nombre")
        dgvUsuarios.Columns.Add("estado", "Estado")
        dgvUsuarios.Columns.Add("ultimo_acceso", "Último acceso")
        dgvUsuarios.Columns.Add("version_app", "Versión")
        dgvUsuarios.Columns.Add("ip_origen", "IP")
        dgvUsuarios.Columns.Add("dispositivo", "Dispositivo")

        ' Setting DataPropertyName to the column Name is what binds each column to the SQL alias
        ' of the same text, so renaming only the column or only the alias leaves that column
        ' empty.
        For Each c As DataGridViewColumn In dgvUsuarios.Columns
            c.DataPropertyName = c.Name
        Next

        dgvUsuarios.Columns("usuario").Width = 100
        dgvUsuarios.Columns("nombre_completo").Width = 200
        dgvUsuarios.Columns("estado").Width = 80
        dgvUsuarios.Columns("ultimo_acceso").Width = 140
        dgvUsuarios.Columns("version_app").Width = 70
        dgvUsuarios.Columns("ip_origen").Width = 110
        dgvUsuarios.Columns("dispositivo").Width = 280

        lblHistorial.Text = "Historial de accesos del usuario seleccionado"
        lblHistorial.Location = New Point(20, 366)
        lblHistorial.AutoSize = True
        lblHistorial.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        dgvHistorial.Location = New Point(20, 392)
        dgvHistorial.Size = New Size(940, 220)
        dgvHistorial.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvHistorial.AllowUserToAddRows = False
        dgvHistorial.AllowUserToDeleteRows = False
        dgvHistorial.ReadOnly = True
        dgvHistorial.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvHistorial.MultiSelect = False
        dgvHistorial.RowHeadersVisible = False
        dgvHistorial.AutoGenerateColumns = False

        dgvHistorial.Columns.Clear()
        dgvHistorial.Columns.Add("fecha", "Fecha")
        dgvHistorial.Columns.Add("exito_texto", "Éxito")
        dgvHistorial.Columns.Add("version_app", "Versión")
        dgvHistorial.Columns.Add("bd", "BD")
        dgvHistorial.Columns.Add("ip_origen", "IP")
        dgvHistorial.Columns.Add("dispositivo", "Dispositivo")
        dgvHistorial.Columns.Add("motivo_fallo", "Motivo de fallo")

        For Each c As DataGridViewColumn In dgvHistorial.Columns
            c.DataPropertyName = c.Name
        Next

        dgvHistorial.Columns("fecha").Width = 140
        dgvHistorial.Columns("exito_texto").Width = 60
        dgvHistorial.Columns("version_app").Width = 70
        dgvHistorial.Columns("bd").Width = 110
        dgvHistorial.Columns("ip_origen").Width = 110
        dgvHistorial.Columns("dispositivo").Width = 280
        dgvHistorial.Columns("motivo_fallo").Width = 200

        Me.Controls.Add(grpBuscar)
        Me.Controls.Add(dgvUsuarios)
        Me.Controls.Add(lblHistorial)
        Me.Controls.Add(dgvHistorial)
    End Sub

    ''' <summary>
    ''' An empty filter lists every user the session may see; a non-empty one narrows the list by
    ''' user name, first name or paternal surname.
    ''' </summary>
    Private Sub CargarUsuarios(Optional filtro As String = "")
        Try
            Using conn As MySqlConnection = ObtenerConexion()
                conn.Open()
                ' The derived table numbers each user's successful logins newest first with
                ' ROW_NUMBER, and the join keeps only number 1. The LEFT JOIN keeps users with no
                ' successful login, with empty access columns. The join is by user name, not by
                ' id. WHERE 1 = 1 lets each later condition be appended starting with AND.
                Dim sql As String = "
                    SELECT u.usuario,
                           TRIM(CONCAT(IFNULL(u.nombre,''), ' ', IFNULL(u.paterno,''), ' ', IFNULL(u.materno,''))) AS nombre_completo,
                           IF(IFNULL(u.status,1) = 1, 'Activo', 'Inactivo') AS estado,
                           ultimo.fecha AS ultimo_acceso,
                           IFNULL(ultimo.version_app, '') AS version_app,
                           ultimo.ip_origen,
                           ultimo.dispositivo
                    FROM usuarios u
                    LEFT JOIN (
                        SELECT usuario_nombre, fecha, ip_origen, dispositivo, version_app,
                               ROW_NUMBER() OVER (PARTITION BY usuario_nombre ORDER BY fecha DESC) AS rn
                        FROM log_login
                        WHERE exito = 1
                    ) ultimo ON ultimo.usuario_nombre = u.usuario AND ultimo.rn = 1
                    WHERE 1 = 1"

                ' Only the session user with id 1 sees the user row with id 1; every other session
                ' gets it excluded.
                If Sesion.UsuarioActualID <> 1 Then
                    sql &= " AND u.id <> 1 "
                End If

                ' A filter that is blank after trimming adds no condition. Otherwise the single
                ' @filtro parameter is used in three LIKE comparisons and is wrapped in % on both
                ' sides, so " ana " becomes "%ana%" and matches "Mariana" anywhere in the name.
                If filtro.Trim() <> "" Then
                    sql &= " AND (u.usuario LIKE @filtro OR u.nombre LIKE @filtro OR u.paterno LIKE @filtro) "
                End If
                ' MySQL treats NULL as the lowest value, so with DESC the users with no successful
                ' login sort after all the others, and ties are ordered by user name.
                sql &= " ORDER BY ultimo.fecha DESC, u.usuario;"

                Using cmd As New MySqlCommand(sql, conn)
                    If filtro.Trim() <> "" Then
                        cmd.Parameters.AddWithValue("@filtro", "%" & filtro.Trim() & "%")
                    End If
                    Using da As New MySqlDataAdapter(cmd)
                        Dim dt As New DataTable()
                        da.Fill(dt)
                        dgvUsuarios.DataSource = dt
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar usuarios: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CargarHistorial(usuario As String)
        Try
            Using conn As MySqlConnection = ObtenerConexion()
                conn.Open()
                ' Unlike the upper query this includes failed attempts, newest first, capped at
                ' 50. The bd column joins the stored database version with a schema note: version
                ' '2.1', esquema_bd 7 and esquema_requerido 9 give "2.1 (esq 7/9)"; without
                ' esquema_requerido it is "2.1 (esq 7)"; without esquema_bd it is just "2.1".
                Dim sql As String = "
                    SELECT fecha, IF(exito = 1, 'Sí', 'No') AS exito_texto, IFNULL(version_app,'') AS version_app, CONCAT(IFNULL(version_bd,''), IF(esquema_bd IS NULL,'',CONCAT(' (esq ',esquema_bd,IF(esquema_requerido IS NULL,'',CONCAT('/',esquema_requerido)),')'))) AS bd, ip_origen, dispositivo, IFNULL(motivo_fallo, '') AS motivo_fallo
                    FROM log_login
                    WHERE usuario_nombre = @usuario
                    ORDER BY fecha DESC
                    LIMIT 50;"
                Using cmd As New MySqlCommand(sql, conn)
                    ' History is matched by usuario_nombre, the same text key the upper query
                    ' joins on, so it follows the login name rather than the user id.
                    cmd.Parameters.AddWithValue("@usuario", usuario)
                    Using da As New MySqlDataAdapter(cmd)
                        Dim dt As New DataTable()
                        da.Fill(dt)
                        dgvHistorial.DataSource = dt
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar el historial: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub dgvUsuarios_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvUsuarios.CellClick
        ' RowIndex is -1 for the column header row, so clicking a header loads no history.
        If e.RowIndex >= 0 Then
            Dim row As DataGridViewRow = dgvUsuarios.Rows(e.RowIndex)
            If row.Cells("usuario").Value IsNot Nothing Then
                CargarHistorial(row.Cells("usuario").Value.ToString())
            End If
        End If
    End Sub

    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        CargarUsuarios(txtBuscar.Text)
    End Sub

    ''' <summary>
    ''' Refreshing clears the search box, reloads the full list and unbinds the history grid, so no
    ''' history stays visible for a user who is no longer selected.
    ''' </summary>
    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        txtBuscar.Clear()
        CargarUsuarios()
        dgvHistorial.DataSource = Nothing
    End Sub

End Class
