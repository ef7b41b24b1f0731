''' <summary>
''' Lets the user keep a list of saved database connections and pick one, persisting everything
''' through modConexionesGuardadas. The grid lists each connection with the active one in bold.
''' Selecting a row copies that entry into the text boxes and records its name in nombreEditando and
''' NombreSeleccionado. Saving tests the connection with Probar, then adds a new entry or updates
''' the one being edited, saves the whole configuration and reloads the grid. Deleting removes the
''' edited entry but refuses to remove the last one. Both actions reload the configuration from
''' storage before changing it rather than using the copy already held in cfg.
''' </summary>
Public Class frmConexiones
    Private cfg As ConfiguracionConexiones
    ' Nombre de la conexión que se está editando ("" = nueva todavía).
    Private nombreEditando As String = ""

    ' La conexión elegida.
    Public Property NombreSeleccionado As String = ""

    Private Sub frmConexiones_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        TemaVisual.AplicarTema(Me)
        TemaVisual.EstilarGrid(grid)
        ' Starting with the active connection's name selects its row, which in turn fills the edit
        ' fields.
        CargarLista(modConexionesGuardadas.Cargar().Activa)
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Conexiones a la base de datos"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(660, 440)

        grid.Location = New Point(16, 16)
        grid.Size = New Size(628, 176)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AllowUserToResizeRows = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Columns.Add("nombre", "Nombre")
        grid.Columns.Add("base", "Base de datos")
        grid.Columns.Add("servidor", "Servidor")
        grid.Columns.Add("exito", "Última conexión")
        ' Fill mode shares width by weight; the other columns keep the default weight of 100, so
        ' this one gets a slightly smaller share.
        grid.Columns("exito").FillWeight = 80
        Me.Controls.Add(grid)

        grpDatos.Text = "Datos de la conexión"
        grpDatos.Location = New Point(16, 202)
        grpDatos.Size = New Size(628, 150)
        Me.Controls.Add(grpDatos)
        AgregarCampo(grpDatos, "Nombre", txtNombre, 16, 28, 250)
        AgregarCampo(grpDatos, "Servidor o IP", txtServidor, 290, 28, 200)
        AgregarCampo(grpDatos, "Puerto", txtPuerto, 510, 28, 90)
        AgregarCampo(grpDatos, "Usuario", txtUsuario, 16, 88, 250)
        AgregarCampo(grpDatos, "Contraseña", txtClave, 290, 88, 200)
        AgregarCampo(grpDatos, "Base de datos", txtBd, 510, 88, 90)
        txtClave.PasswordChar = "*"c
        txtBd.Width = 90
        txtBd.Anchor = AnchorStyles.Left Or AnchorStyles.Top

        lblEstado.Location = New Point(16, 360)
        lblEstado.Size = New Size(628, 34)
        lblEstado.ForeColor = SystemColors.GrayText
        Me.Controls.Add(lblEstado)

        btnNueva.Text = "Nueva"
        btnNueva.Location = New Point(16, 400)
        btnNueva.Size = New Size(100, 28)
        Me.Controls.Add(btnNueva)
        btnGuardar.Text = "Guardar y probar"
        btnGuardar.Location = New Point(124, 400)
        btnGuardar.Size = New Size(140, 28)
        Me.Controls.Add(btnGuardar)
        btnEliminar.Text = "Eliminar"
        btnEliminar.Location = New Point(272, 400)
        btnEliminar.Size = New Size(100, 28)
        Me.Controls.Add(btnEliminar)
        btnCerrar.Text = "Cerrar"
        btnCerrar.Location = New Point(544, 400)
        btnCerrar.Size = New Size(100, 28)
        Me.Controls.Add(btnCerrar)

        ' Enter runs save-and-test; Escape clicks Cerrar, so both ways out of the dialog end with
        ' DialogResult.OK.
        Me.AcceptButton = btnGuardar
        Me.CancelButton = btnCerrar
    End Sub

    Private Sub AgregarCampo(contenedor As GroupBox, titulo As String, caja As TextBox,
                             x As Integer, y As Integer, ancho As Integer)
        Dim lbl As New Label With {
            .Text = titulo,
            .AutoSize = True,
            .Location = New Point(x, y)
        }
        ' Each caption sits at (x, y) with its box 20 pixels below; for Nombre the label lands at
        ' (16, 28) and the box at (16, 48), 250 wide.
        caja.Location = New Point(x, y + 20)
        caja.Width = ancho
        contenedor.Controls.Add(lbl)
        contenedor.Controls.Add(caja)
    End Sub

    ' ---------- Lista ----------

    Private Sub CargarLista(Optional nombreAMostrar As String = "")
        ' The grid is rebuilt from what Guardar last wrote. Each row's Tag holds the name used for
        ' lookups, and names are matched ignoring case throughout the form.
        cfg = modConexionesGuardadas.Cargar()
        grid.Rows.Clear()
        For Each c In cfg.Conexiones
            Dim fila = grid.Rows.Add(c.Nombre, c.BaseDatos, c.Servidor, TextoUltimoExito(c))
            grid.Rows(fila).Tag = c.Nombre
            If String.Equals(c.Nombre, cfg.Activa, StringComparison.OrdinalIgnoreCase) Then
                grid.Rows(fila).DefaultCellStyle.Font = TemaVisual.FuenteNegrita
            End If
        Next
        ' With no explicit name, the row being edited is selected again, so a reload does not jump
        ' to another entry.
        SeleccionarPorNombre(If(nombreAMostrar <> "", nombreAMostrar, nombreEditando))
    End Sub

    Private Function TextoUltimoExito(c As DatosConexion) As String
        ' btnGuardar_Click writes stamps as yyyy-MM-dd HH:mm:ss and they are shown here as
        ' dd/MM/yyyy HH:mm; text that does not parse is shown unchanged.
        If Not c.Verificada Then Return "— sin probar —"
        Dim f As DateTime
        If DateTime.TryParse(c.UltimoExito, f) Then Return f.ToString("dd/MM/yyyy HH:mm")
        Return c.UltimoExito
    End Function

    Private Sub SeleccionarPorNombre(nombre As String)
        For Each fila As DataGridViewRow In grid.Rows
            If String.Equals(CStr(fila.Tag), nombre, StringComparison.OrdinalIgnoreCase) Then
                fila.Selected = True
                ' Selecting the row raises SelectionChanged, which fills the fields; setting
                ' CurrentCell also moves the focus cell to it.
                grid.CurrentCell = fila.Cells(0)
                Exit Sub
            End If
        Next
        ' An unknown name falls back to the first row; an empty grid leaves the fields at their
        ' new-connection defaults.
        If grid.Rows.Count > 0 Then
            grid.Rows(0).Selected = True
            grid.CurrentCell = grid.Rows(0).Cells(0)
        Else
            MostrarEnCampos(Nothing)
        End If
    End Sub

    Private Sub grid_SelectionChanged(sender As Object, e As EventArgs) Handles grid.SelectionChanged
        ' Rows.Clear in CargarLista can raise this event with nothing selected, hence the early
        ' exit.
        If grid.SelectedRows.Count = 0 Then Exit Sub
        Dim nombre = CStr(grid.SelectedRows(0).Tag)
        Dim c = cfg.Conexiones.FirstOrDefault(Function(x) String.Equals(x.Nombre, nombre, StringComparison.OrdinalIgnoreCase))
        MostrarEnCampos(c)
    End Sub

    Private Sub MostrarEnCampos(c As DatosConexion)
        ' Nothing means a new connection: clearing nombreEditando makes the next save add rather
        ' than update, and the boxes get defaults, while NombreSeleccionado is left unchanged.
        If c Is Nothing Then
            nombreEditando = ""
            txtNombre.Text = ""
            txtServidor.Text = "127.0.0.1"
            txtPuerto.Text = "3306"
            txtUsuario.Text = "root"
            txtClave.Text = ""
            txtBd.Text = "checador"
            Exit Sub
        End If
        nombreEditando = c.Nombre
        txtNombre.Text = c.Nombre
        txtServidor.Text = c.Servidor
        txtPuerto.Text = c.Puerto
        txtUsuario.Text = c.Usuario
        txtClave.Text = c.Clave
        txtBd.Text = c.BaseDatos
        NombreSeleccionado = c.Nombre
    End Sub

    ' ---------- Botones ----------

    Private Sub btnNueva_Click(sender As Object, e As EventArgs) Handles btnNueva.Click
        MostrarEnCampos(Nothing)
        lblEstado.Text = "Captura los datos y presiona «Guardar y probar»."
        txtNombre.Focus()
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        Dim d As New DatosConexion With {
            .Nombre = txtNombre.Text.Trim(),
            .Servidor = txtServidor.Text.Trim(),
            .Puerto = txtPuerto.Text.Trim(),
            .Usuario = txtUsuario.Text.Trim(),
            .Clave = txtClave.Text,
            .BaseDatos = txtBd.Text.Trim()
        }

        If d.Servidor = "" OrElse d.BaseDatos = "" Then
            MessageBox.Show("El servidor y la base de datos son obligatorios.", "Faltan datos",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' An empty port falls back to 3306 and an empty name to one from NombreSugerido, so only
        ' server and database are required.
        If d.Puerto = "" Then d.Puerto = "3306"
        If d.Nombre = "" Then d.Nombre = NombreSugerido(d)

        ' The test runs before anything is stored, and the entry is saved whether or not it
        ' connected; only a successful test records UltimoExito.
        cfg = modConexionesGuardadas.Cargar()
        Cursor = Cursors.WaitCursor
        Dim msg As String = ""
        Dim ok = modConexionesGuardadas.Probar(d, msg)
        Cursor = Cursors.Default

        ' nombreEditando decides the case: empty or not found in the list means add, otherwise the
        ' matching entry is updated in place.
        Dim existente = cfg.Conexiones.FirstOrDefault(Function(x) String.Equals(x.Nombre, nombreEditando, StringComparison.OrdinalIgnoreCase))

        If existente Is Nothing Then
            d.Nombre = NombreUnico(cfg, d.Nombre)
            If ok Then d.UltimoExito = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
            cfg.Conexiones.Add(d)
            ' The first connection saved into an empty list also becomes the active one.
            If cfg.Conexiones.Count = 1 Then cfg.Activa = d.Nombre
        Else
            Dim eraActiva = String.Equals(cfg.Activa, existente.Nombre, StringComparison.OrdinalIgnoreCase)
            ' A changed name goes through NombreUnico; keeping the name, even with different
            ' letter case, keeps the stored spelling.
            If Not String.Equals(existente.Nombre, d.Nombre, StringComparison.OrdinalIgnoreCase) Then
                d.Nombre = NombreUnico(cfg, d.Nombre)
            Else
                d.Nombre = existente.Nombre
            End If
            existente.Nombre = d.Nombre
            existente.Servidor = d.Servidor
            existente.Puerto = d.Puerto
            existente.Usuario = d.Usuario
            existente.Clave = d.Clave
            existente.BaseDatos = d.BaseDatos
            If ok Then existente.UltimoExito = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' If the edited entry was active, the active name follows any rename and the new
            ' settings go through AplicarConexion.
            If eraActiva Then
                cfg.Activa = existente.Nombre
                AplicarConexion(existente)
            End If
            ' From here d is the stored entry, so the selection and reload below use its final
            ' name.
            d = existente
        End If

        modConexionesGuardadas.Guardar(cfg)
        NombreSeleccionado = d.Nombre
        CargarLista(d.Nombre)
        lblEstado.Text = If(ok, "✔ " & msg, "⚠ Guardada, pero no conectó: " & msg)
        lblEstado.ForeColor = If(ok, Color.FromArgb(0, 120, 60), Color.FromArgb(170, 60, 0))
    End Sub

    Private Sub btnEliminar_Click(sender As Object, e As EventArgs) Handles btnEliminar.Click
        If nombreEditando = "" Then Exit Sub
        cfg = modConexionesGuardadas.Cargar()
        ' With at least two entries before removal, index 0 still exists after the edited one is
        ' removed below.
        If cfg.Conexiones.Count <= 1 Then
            MessageBox.Show("Es la única conexión guardada: sin ella el programa no sabría a qué base entrar.", "No se puede eliminar",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If MessageBox.Show($"¿Eliminar la conexión «{nombreEditando}»?" & vbCrLf & vbCrLf &
                           "Solo se borra de esta lista; la base de datos no se toca.",
                           "Eliminar conexión", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Exit Sub
        End If
        ' Only the list entry goes; if it was the active one, the first remaining connection
        ' becomes active and is applied.
        cfg.Conexiones.RemoveAll(Function(x) String.Equals(x.Nombre, nombreEditando, StringComparison.OrdinalIgnoreCase))
        If String.Equals(cfg.Activa, nombreEditando, StringComparison.OrdinalIgnoreCase) Then
            cfg.Activa = cfg.Conexiones(0).Nombre
            AplicarConexion(cfg.Conexiones(0))
        End If
        modConexionesGuardadas.Guardar(cfg)
        nombreEditando = ""
        NombreSeleccionado = cfg.Activa
        lblEstado.Text = "Conexión eliminada."
        lblEstado.ForeColor = SystemColors.GrayText
        CargarLista(cfg.Activa)
    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        ' OK is returned whether or not anything changed; NombreSeleccionado holds the last
        ' connection shown or saved.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
