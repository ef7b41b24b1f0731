Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

''' <summary>
''' Employee list: rows come from empleadosreal joined to branch, position and attendance type, with
''' optional face-profile and photo columns.
''' </summary>
Public Class catalogoEmpleados

    'Si la BD ya migró la tabla empleados_biometria la consultamos para mostrar
    'el estado del perfil facial (Sí / Pendiente / Sin foto). Si todavía no,
    'no rompemos el grid: la columna queda vacía.
    Private tablaBiometriaDisponible As Boolean = False
    'Columna empleadosreal.foto = blob con la foto de perfil del empleado.
    Private columnaFotoDisponible As Boolean = False
    'Evita que el SelectedIndexChanged del combo dispare una recarga múltiple
    'mientras se repuebla el grid.
    Private cargandoGrid As Boolean = False

    ''' <summary>
    ''' Reset at the start of every CargarGrid and shown by ActualizarConteo.
    ''' </summary>
    Private fueraDeSucursal As Integer = 0 'contador de filas fuera de la sucursal seleccionada

    Private Sub catalogoEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Both schema probes must run before the first CargarGrid, because the SELECT and the
        ' photo load depend on them.
        tablaBiometriaDisponible = ExisteTablaBiometria()

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                columnaFotoDisponible = modEsquemaBD.ExisteColumna(cn, "empleadosreal", "foto")
            End Using
        Catch
            columnaFotoDisponible = False
        End Try

        PrepararFormulario()
        'Búsqueda al teclear: se dispara sola cada vez que cambia el texto de la caja.
        'Las flechas saltan entre caja y grid. Ver modBusquedaDinamica.
        modBusquedaDinamica.Vincular(txtBuscar, dgvEmpleados, AddressOf CargarGrid)

        ' While the combo is bound cargandoGrid is still False, so binding can already reload the
        ' grid. The call below guarantees at least one load.
        CargarSucursalesFiltro()
        CargarGrid()

        'Refresco en vivo: si otro usuario cambia la lista de empleados en otra PC,
        'el grid se recarga solo (respetando la búsqueda y el filtro actuales).
        CambiosEnVivo.Vincular(Me, AddressOf CargarGrid, Nothing)
    End Sub

    'Los controles del toolbar y el PictureBox de foto se acomodan aquí en código
    'para que la pantalla quede consistente.
    Private Sub PrepararFormulario()
        Text = "Empleados"
        ClientSize = New Drawing.Size(1050, 600)
        MinimumSize = New Drawing.Size(700, 400)

        'Buscador dinámico (caja) y filtro de sucursal
        lblBuscar.Text = "Buscar"
        lblBuscar.AutoSize = True
        lblBuscar.Location = New Drawing.Point(18, 19)
        txtBuscar.Location = New Drawing.Point(75, 16)
        txtBuscar.Size = New Drawing.Size(280, 23)

        lblSucursal.Text = "Sucursal"
        lblSucursal.AutoSize = True
        lblSucursal.Location = New Drawing.Point(375, 19)
        cboSucursal.Location = New Drawing.Point(440, 16)
        cboSucursal.Size = New Drawing.Size(210, 23)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Drawing.Point(665, 13)
        btnRefrescar.Size = New Drawing.Size(100, 28)

        btnNuevo.Text = "Nuevo"
        btnNuevo.Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)
        btnNuevo.Location = New Drawing.Point(775, 13)
        btnNuevo.Size = New Drawing.Size(110, 28)

        'Foto del empleado seleccionado, esquina superior derecha fuera
        'del área del grid para no tapar columnas
        Dim anchoFotoPic As Integer = 130
        lblFoto.Text = "Foto"
        lblFoto.AutoSize = True
        ' With a 1050 client width the photo column starts at x 902, 18 px from the right edge.
        lblFoto.Location = New Drawing.Point(ClientSize.Width - anchoFotoPic - 18, 52)
        lblFoto.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        PictureBoxFoto.Location = New Drawing.Point(ClientSize.Width - anchoFotoPic - 18, 72)
        PictureBoxFoto.Size = New Drawing.Size(anchoFotoPic, anchoFotoPic)
        PictureBoxFoto.BorderStyle = BorderStyle.FixedSingle
        PictureBoxFoto.SizeMode = PictureBoxSizeMode.Zoom
        PictureBoxFoto.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        'Por defecto solo se muestran empleados activos; el check permite ver
        'también los dados de baja y la nota junto a él indica el alcance
        chkBajas.Text = "Ver también los dados de baja"
        chkBajas.AutoSize = True
        chkBajas.Location = New Drawing.Point(18, 50)
        lblConteo.AutoSize = True
        lblConteo.Location = New Drawing.Point(240, 50)

        PrepararGrid()
        'El grid cede su ancho dejando sitio a la foto a la derecha
        dgvEmpleados.Location = New Drawing.Point(18, 76)
        ' Width 1050-36-130-12 = 872, so the grid ends at x 890, 12 px left of the photo at 902;
        ' height 600-94 = 506.
        dgvEmpleados.Size = New Drawing.Size(ClientSize.Width - 36 - anchoFotoPic - 12, ClientSize.Height - 94)
        dgvEmpleados.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        Controls.AddRange(New Control() {lblBuscar, txtBuscar, lblSucursal, cboSucursal, btnRefrescar, btnNuevo, chkBajas, lblConteo, dgvEmpleados, lblFoto, PictureBoxFoto})
    End Sub

    Private Sub PrepararGrid()
        With dgvEmpleados
            .Columns.Clear()
            .AutoGenerateColumns = False
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .ReadOnly = True
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .RowHeadersVisible = False

            .Columns.Add("id", "ID")
            .Columns.Add("nombre_completo", "Nombre completo")
            .Columns.Add("numero_empleado", "Número")
            .Columns.Add("puesto", "Puesto")
            .Columns.Add("tipo_contrato", "Contrato")
            .Columns.Add("sucursal", "Sucursal")
            .Columns.Add("tipo_asistencia", "Tipo asistencia")
            .Columns.Add("checa", "Checa")
            .Columns.Add("perfil_biometrico", "Perfil facial")
            .Columns.Add("telefono", "Teléfono")
            .Columns.Add("activo", "Activo")

            .Columns("id").Width = 50
            .Columns("nombre_completo").Width = 220
            .Columns("numero_empleado").Width = 90
            .Columns("puesto").Width = 120
            .Columns("tipo_contrato").Width = 100
            .Columns("sucursal").Width = 120
            .Columns("tipo_asistencia").Width = 130
            .Columns("checa").Width = 60
            .Columns("perfil_biometrico").Width = 100
            .Columns("telefono").Width = 100
            .Columns("activo").Width = 60

            'Se oculta si el checador móvil no está habilitado; en ese modo no tiene caso mostrar el perfil biométrico
            .Columns("perfil_biometrico").Visible = EmpresaConfiguracion.MovilHabilitado()
        End With
    End Sub

    Private Sub CargarSucursalesFiltro()
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Dim qrs As String = "SELECT id, nombre, orden_importancia FROM sucursales WHERE IFNULL(activo,1) = 1 " & Sesion.FiltroSucursalSql("id") & "ORDER BY nombre"
                Using cmd As New MySqlCommand(qrs, cn)
                    Dim tbSrc As New DataTable
                    Dim dsrc As New MySqlDataAdapter(cmd)
                    dsrc.Fill(tbSrc)

                    'Se preselecciona la sucursal por default; al escribir en la caja de
                    'búsqueda el grid deja de acotarse por ella (ver AcotaPorSucursal).
                    Dim idSucursalDefault As Integer = Sesion.SucursalDefault(tbSrc)

                    Dim rowTodas As DataRow = tbSrc.NewRow
                    ' The id 0 marks "Todas"; the filters only narrow when the id is greater than
                    ' 0.
                    rowTodas("id") = 0 'no acota por sucursal
                    rowTodas("nombre") = "Todas"
                    rowTodas("orden_importancia") = DBNull.Value
                    tbSrc.Rows.InsertAt(rowTodas, 0)

                    ' DisplayMember and ValueMember are set before DataSource so SelectedValue
                    ' yields the id and not a DataRowView (see IdSucursalFiltro).
                    cboSucursal.DisplayMember = "nombre"
                    cboSucursal.ValueMember = "id"
                    cboSucursal.DataSource = tbSrc
                    cboSucursal.SelectedValue = idSucursalDefault
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar sucursales: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function IdSucursalFiltro() As Integer
        ' Returns 0 (no branch narrowing) when nothing is selected, the value is not bound yet, or
        ' it is not numeric.
        If cboSucursal.SelectedIndex = -1 OrElse cboSucursal.SelectedValue Is Nothing Then Return 0
        'Si el ValueMember no aplica, SelectedValue termina siendo el DataRowView
        'en vez del Integer esperado
        If TypeOf cboSucursal.SelectedValue Is DataRowView Then Return 0
        Dim strId As String = cboSucursal.SelectedValue.ToString()
        Dim idFiltro As Integer = 0
        Integer.TryParse(strId, idFiltro)
        Return idFiltro
    End Function

    'Señal de que el usuario tiene un empleado concreto en mente (no es un browse
    'amplio): se reconoce porque la caja de búsqueda tiene texto. Al escribir, el
    'grid deja de acotarse por la sucursal del combo — encontrar al empleado
    'importa más que la jerarquía.
    Private Function AcotaPorSucursal() As Boolean
        ' The session branch restriction still applies; only the combo choice is lifted.
        If txtBuscar.Text.Trim() <> "" Then Return False
        Return IdSucursalFiltro() > 0
    End Function

    'AND extra que acota por la sucursal del combo cuando AcotaPorSucursal vale True
    Private Function FiltroSucursalGridSql() As String
        ' The SQL fragment and the parameter in AgregarParametroSucursalFiltro use the same test.
        ' Both read the box and combo when called, so nothing may change between building the
        ' query and adding parameters.
        If AcotaPorSucursal() Then Return "AND e.id_sucursal = @idSucursalFiltro "
        Return ""
    End Function

    Private Sub AgregarParametroSucursalFiltro(cmd As MySqlCommand)
        If AcotaPorSucursal() Then
            cmd.Parameters.AddWithValue("@idSucursalFiltro", IdSucursalFiltro())
        End If
    End Sub

    Private Sub CargarGrid()
        Try
            ' While true, SelectionChanged skips photo loads during Clear/Add, and combo changes
            ' do not start a nested reload.
            cargandoGrid = True
            dgvEmpleados.Rows.Clear()
            fueraDeSucursal = 0

            Dim textoBusqueda As String = txtBuscar.Text.Trim()
            Dim idBusqueda As Integer = 0
            ' Only digit text takes the narrow branch: "0042" matches numero_empleado LIKE
            ' '%0042%' or id 42, but not phone or name. Digits beyond Integer range fail TryParse
            ' and fall back to the broad search.
            Dim esNumeroEmpleado As Boolean = (textoBusqueda <> "" AndAlso Integer.TryParse(textoBusqueda, idBusqueda))

            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()

                Dim qr As String = "SELECT e.id, " &
                                                    "CONCAT(e.nombre, ' ', IFNULL(e.apellido,'')) AS nombre_completo, " &
                                                    "IFNULL(e.numero_empleado,'') AS numero_empleado, " &
                                                    "IFNULL(p.descripcion, IFNULL(e.puesto,'')) AS puesto, " &
                                                    "IFNULL(e.tipo_contrato,'') AS tipo_contrato, " &
                                                    "IFNULL(s.nombre,'') AS sucursal, " &
                                                    "IFNULL(e.id_sucursal,0) AS id_sucursal, " &
                                                    "IFNULL(t.descripcion,'Checa') AS tipo_asistencia, " &
                                                    "IF(IFNULL(e.checa,1) = 1, 'Sí', 'No') AS checa, " &
                                                    ClausulaPerfilBiometrico() &
                                                    "IFNULL(e.telefono,'') AS telefono, " &
                                                    "IF(IFNULL(e.activo,1) = 1, 'Sí', 'No') AS activo " &
                                                    "FROM empleadosreal e " &
                                                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                                                    "LEFT JOIN puestos_empleado p ON p.id = e.id_puesto " &
                                                    "LEFT JOIN tipos_empleado_checada t ON t.id = IFNULL(e.id_tipo_empleado_checada, 2) " &
                                                    JoinPerfilBiometrico() &
                                                    "WHERE 1 = 1 "

                ' Rows with NULL activo count as active.
                If Not chkBajas.Checked Then
                    qr &= "AND IFNULL(e.activo,1) = 1 "
                End If

                If textoBusqueda <> "" Then
                    If esNumeroEmpleado Then
                        qr &= "AND (e.numero_empleado LIKE @texto OR e.id = @idBusqueda) "
                    Else
                        qr &= "AND (e.nombre LIKE @texto OR e.apellido LIKE @texto OR e.numero_empleado LIKE @texto OR e.CURP LIKE @texto OR e.RFC LIKE @texto OR IFNULL(p.descripcion, e.puesto) LIKE @texto OR e.telefono LIKE @texto ) "
                    End If
                End If

                ' Each fragment ends with a space so they chain before ORDER BY; the session
                ' branch filter applies even when the combo filter is off.
                qr &= Sesion.FiltroSucursalSql("e.id_sucursal") & FiltroSucursalGridSql() & "ORDER BY e.nombre, e.apellido"

                Using cmd As New MySqlCommand(qr, cn)
                    If textoBusqueda <> "" Then
                        cmd.Parameters.AddWithValue("@texto", "%" & textoBusqueda & "%")

                        If esNumeroEmpleado Then
                            cmd.Parameters.AddWithValue("@idBusqueda", idBusqueda)
                        End If
                    End If

                    AgregarParametroSucursalFiltro(cmd)

                    Dim idSuc As Integer = IdSucursalFiltro()

                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            ' Counts rows outside the combo's branch. SQL already narrows by
                            ' branch unless there is search text, so this is nonzero only while
                            ' searching. Employees with no branch (id_sucursal 0) count as
                            ' outside.
                            If idSuc > 0 AndAlso Convert.ToInt32(dr("id_sucursal")) <> idSuc Then fueraDeSucursal += 1
                            ' The argument order must match the column order added in
                            ' PrepararGrid.
                            dgvEmpleados.Rows.Add(dr("id"),
                                dr("nombre_completo").ToString().Trim(),
                                dr("numero_empleado").ToString(),
                                dr("puesto").ToString(),
                                dr("tipo_contrato").ToString(),
                                dr("sucursal").ToString(),
                                dr("tipo_asistencia").ToString(),
                                dr("checa").ToString(),
                                dr("perfil_biometrico").ToString(),
                                dr("telefono").ToString(),
                                dr("activo").ToString())
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar empleados: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs even on error, so later selections and combo changes are not blocked.
            cargandoGrid = False
        End Try

        ' Runs even when the load failed, showing whatever rows made it in.
        ActualizarConteo()

        'Al refrescar el grid, cargamos la foto de la fila actual (si la hay)
        'para que corresponda a un empleado real, no quede desfasada
        If dgvEmpleados.CurrentRow IsNot Nothing Then
            ' SelectionChanged was suppressed during the load, so the photo for the current row is
            ' loaded here explicitly.
            CargarFotoSeleccionada(CInt(dgvEmpleados.CurrentRow.Cells("id").Value))
        Else
            MostrarFoto(Nothing)
        End If
    End Sub

    Private Sub chkBajas_CheckedChanged(sender As Object, e As EventArgs) Handles chkBajas.CheckedChanged
        CargarGrid()
    End Sub

    Private Sub ActualizarConteo()
        ' A result of -1 means the count failed, and the "total" part is then left out. The total
        ' ignores the search text but applies the same active and branch filters. Example:
        ' "Mostrando: 3   De un total de: 250".
        Dim totalTabla As Integer = -1 'número de empleados en BD que cumplen el filtro sin aplicar la búsqueda

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()

                Dim qr As String = "SELECT COUNT(*) FROM empleadosreal e WHERE 1 = 1 "

                If Not chkBajas.Checked Then
                    qr &= "AND IFNULL(e.activo,1) = 1 "
                End If

                qr &= Sesion.FiltroSucursalSql("e.id_sucursal") & FiltroSucursalGridSql()

                Using cmd As New MySqlCommand(qr, cn)
                    AgregarParametroSucursalFiltro(cmd)
                    totalTabla = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
        End Try

        Dim txt As String = "Mostrando: " & CStr(dgvEmpleados.Rows.Count)

        If totalTabla >= 0 AndAlso totalTabla <> dgvEmpleados.Rows.Count Then
            txt &= "   De un total de: " & CStr(totalTabla)
        End If

        If fueraDeSucursal > 0 Then txt &= "   (" & CStr(fueraDeSucursal) & " de otras sucursales)"
        txt &= If(chkBajas.Checked, "   (activos y dados de baja)", "   (sólo activos)")
        lblConteo.Text = txt
    End Sub

    Private Function ExisteTablaBiometria() As Boolean
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Return modEsquemaBD.ExisteTabla(cn, "empleados_biometria")
            End Using
        Catch
            Return False
        End Try
    End Function

    'Columna "Perfil facial": "Sí" si tiene perfil activo en empleados_biometria,
    '"Pendiente" si está en biometria_pendientes a la espera de registro,
    '"Sin foto" si todavía no tiene foto, o "No" en otro caso. Si la BD aún no
    'migró la tabla, la columna queda vacía
    Private Function ClausulaPerfilBiometrico() As String
        ' The empty column keeps perfil_biometrico present in the reader, so the row fill does not
        ' fail without the table.
        If Not tablaBiometriaDisponible Then Return "'' AS perfil_biometrico, "
        ' The order sets precedence: an active profile beats pending, which beats missing photo.
        Return "CASE WHEN eb.id_empleado_real IS NOT NULL THEN 'Sí' " &
               "WHEN bp.id_empleado_real IS NOT NULL THEN 'Pendiente' " &
               If(columnaFotoDisponible, "WHEN e.foto IS NULL OR OCTET_LENGTH(e.foto) = 0 THEN 'Sin foto' ", "") &
               "ELSE 'No' END AS perfil_biometrico, "
    End Function

    Private Function JoinPerfilBiometrico() As String
        ' It must use the same flag as ClausulaPerfilBiometrico, or the CASE would reference eb/bp
        ' aliases that were never joined.
        If Not tablaBiometriaDisponible Then Return ""
        'LEFT JOIN: un empleado sin perfil biométrico (o inactivo) queda fuera del join
        'pero sigue apareciendo en el grid con la otra cláusula del CASE
        Return "LEFT JOIN empleados_biometria eb ON eb.id_empleado_real = e.id AND eb.activo = 1 " &
               "LEFT JOIN biometria_pendientes bp ON bp.id_empleado_real = e.id "
    End Function

    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        If Not cargandoGrid Then CargarGrid()
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        ' Clearing the box and resetting the combo can each reload the grid on their own. The
        ' final CargarGrid covers the case where neither changed.
        txtBuscar.Clear()
        If cboSucursal.Items.Count > 0 Then
            cboSucursal.SelectedValue = Sesion.SucursalDefault(TryCast(cboSucursal.DataSource, DataTable))
        End If
        CargarGrid()
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        AbrirCrud()
    End Sub

    Private Sub dgvEmpleados_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvEmpleados.CellDoubleClick
        If e.RowIndex >= 0 Then
            AbrirCrud(CInt(dgvEmpleados.Rows(e.RowIndex).Cells("id").Value))
        End If
    End Sub

    Private Sub dgvEmpleados_SelectionChanged(sender As Object, e As EventArgs) Handles dgvEmpleados.SelectionChanged
        ' Photo loads during CargarGrid are skipped; CargarGrid loads the final one itself.
        If cargandoGrid Then Return

        If dgvEmpleados.CurrentRow Is Nothing OrElse dgvEmpleados.CurrentRow.IsNewRow Then
            MostrarFoto(Nothing)
        Else
            CargarFotoSeleccionada(CInt(dgvEmpleados.CurrentRow.Cells("id").Value))
        End If
    End Sub

    Private Sub CargarFotoSeleccionada(idEmpleado As Integer)
        If Not columnaFotoDisponible Then
            MostrarFoto(Nothing)
            Return
        End If

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT foto FROM empleadosreal WHERE id = @id", cn)
                    cmd.Parameters.AddWithValue("@id", idEmpleado)
                    Dim resultado = cmd.ExecuteScalar()
                    ' Nothing means no row with that id; DBNull means the employee has no photo.
                    If resultado Is Nothing OrElse IsDBNull(resultado) Then
                        MostrarFoto(Nothing)
                    Else
                        MostrarFoto(CType(resultado, Byte()))
                    End If
                End Using
            End Using
        Catch
            MostrarFoto(Nothing)
        End Try
    End Sub

    Private Sub MostrarFoto(bytes As Byte())
        ' The old image is detached before disposing it, so the PictureBox never paints a disposed
        ' image, and each load releases the previous bitmap.
        If PictureBoxFoto.Image IsNot Nothing Then
            Dim anterior As Drawing.Image = PictureBoxFoto.Image
            PictureBoxFoto.Image = Nothing
            anterior.Dispose()
        End If

        ' An empty array leaves the placeholder, same as Nothing.
        If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
            Try
                PictureBoxFoto.Image = ImagenOrientacionService.CrearImagenOrientada(bytes)
            Catch
                'Bytes corruptos o formato no soportado: prefiero dejarlo en
                'placeholder antes que reventar la pantalla
            End Try
        End If
    End Sub

    Private Sub dgvEmpleados_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvEmpleados.KeyDown
        If e.KeyCode = Keys.Enter AndAlso dgvEmpleados.CurrentRow IsNot Nothing Then
            AbrirCrud(CInt(dgvEmpleados.CurrentRow.Cells("id").Value))
            ' Handled keeps the grid from also applying its default Enter move.
            e.Handled = True
        End If
    End Sub

    Private Sub AbrirCrud(Optional idEmpleado As Integer? = Nothing)
        ' The parent is read before Close because the form is closed right after.
        Dim formPadre As Form = Me.MdiParent
        ' The catalog closes and the editor opens under the same MDI parent. Nothing as id opens
        ' the editor for a new employee.
        Me.Close()

        Sesion.AbrirFormularioConPermiso(
            "catEmpleadosReal",
            New catEmpleadosReal(idEmpleado),
            formPadre,
            False
        )
    End Sub

End Class
