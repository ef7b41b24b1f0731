' Windows form that lets the user pick an active clock from the relojes table, read its enrolled
' users into an editable grid, save the grid into empleadosch, and push grid edits back to the
' device. Clocks with usa_adms = 1 are read through VpsSyncService and the checadas table. Other
' clocks go through the single shared zkemkeeper object, which each device path connects with
' retries and disconnects when done. The hidden text boxes hold the loaded IP, port, branch and
' machine number, and they pass that state from loading to every device call. The Bajar button
' chains several steps in a fixed order: download, database upsert, linking to empleadosreal,
' recomputing the multi-clock flags and, for direct clocks, photo download.
Imports MySql.Data.MySqlClient
Public Class syncEmpleadosChecador
    ''' <summary>
    ''' Shared SDK object used by every device operation in the form. Each operation connects it
    ''' through ConectarConReintento and disconnects it before returning, since the next operation
    ''' connects the same instance again.
    ''' </summary>
    Private zk As zkemkeeper.CZKEM = New zkemkeeper.CZKEMClass()
    ''' <summary>
    ''' Created in code instead of by the designer; WithEvents lets Button7_Click attach to its
    ''' Click event for a standalone photo download.
    ''' </summary>
    Private WithEvents Button7 As New Button()

    ''' <summary>
    ''' Row shape returned by ObtenerEmpleadosFotoChecador: the device PIN as trimmed text, next to
    ''' the id of the empleadosreal record it is linked to.
    ''' </summary>
    Private Class EmpleadoFotoChecador
        Public Property NumeroChecada As String
        Public Property IdEmpleadoReal As Integer
    End Class

    ''' <summary>
    ''' Tries Connect_Net up to intentos times, with a pause that grows between tries. With the
    ''' default of 3: attempt 1 fails and it waits 1500 ms, attempt 2 fails and it waits 3000 ms,
    ''' attempt 3 fails and it returns False with no further wait. That is about 4.5 s of sleeping
    ''' on the UI thread in the worst case. An intentos of 0 or less skips the loop and returns
    ''' False without trying.
    ''' </summary>
    Private Function ConectarConReintento(ip As String, puerto As Integer, Optional intentos As Integer = 3) As Boolean
        For intento As Integer = 1 To intentos
            If zk.Connect_Net(ip, puerto) Then Return True
            If intento < intentos Then System.Threading.Thread.Sleep(1500 * intento)
        Next
        Return False
    End Function

    ''' <summary>
    ''' PrepararFormulario must run first: it builds the grid columns and the control layout that
    ''' the combo's selection handler and every later step rely on.
    ''' </summary>
    Private Sub syncEmpleadosChecador_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        CargarChecadores()
    End Sub

    ''' <summary>
    ''' Rearranges the designer controls at run time. TextBox1 to TextBox4 are hidden but stay on
    ''' the form, because CargarDatosChecador fills them and every device call reads its IP, port
    ''' and machine number back from them. TextBox5 is the visible status line that long operations
    ''' update.
    ''' </summary>
    Private Sub PrepararFormulario()
        Me.Text = "Sincronizar Empleados por Checador"
        Label2.Visible = False
        TextBox1.Visible = False
        Label3.Visible = False
        TextBox2.Visible = False
        Label4.Visible = False
        TextBox3.Visible = False
        Label5.Visible = False
        TextBox4.Visible = False
        Button1.Visible = False
        Button2.Visible = False
        Button3.Visible = False
        Button5.Visible = False

        Label1.Text = "Checador:" : Label1.Location = New Point(20, 24) : Label1.AutoSize = True
        ComboBox1.Location = New Point(90, 20)
        ComboBox1.Size = New Size(220, 21)
        ComboBox1.DropDownStyle = ComboBoxStyle.DropDownList
        Label6.Text = "Estado:" : Label6.Location = New Point(330, 24) : Label6.AutoSize = True
        TextBox5.Location = New Point(385, 20) : TextBox5.Size = New Size(260, 20)
        TextBox5.ReadOnly = True : TextBox5.Text = "Selecciona un checador"
        TextBox5.BorderStyle = BorderStyle.FixedSingle

        ' Only Bajar (Button6) and Subir al checador (Button4) stay visible; Button1, 2, 3 and 5
        ' keep their handlers but are hidden above.
        Button6.Text = "Bajar" : Button6.Location = New Point(20, 55) : Button6.Size = New Size(130, 32)
        Button6.BackColor = Color.FromArgb(10, 113, 85) : Button6.ForeColor = Color.White : Button6.FlatStyle = FlatStyle.Flat
        Button4.Text = "Subir al checador" : Button4.Location = New Point(165, 55) : Button4.Size = New Size(130, 32)

        DataGridView1.Location = New Point(20, 100)
        DataGridView1.Size = New Size(DataGridView1.Width, DataGridView1.Height)
        DataGridView1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        PrepararGrid()
    End Sub

    ''' <summary>
    ''' Builds an unbound grid whose four columns are looked up by name throughout the form
    ''' (CellEndEdit, ActualizarSistemaDesdeGrid, Button4_Click), so renaming a column makes those
    ''' lookups throw at run time. Every value is held as text; Privilegio and Activo are normalized
    ''' after each edit.
    ''' </summary>
    Private Sub PrepararGrid()
        With DataGridView1
            .Columns.Clear()
            .AutoGenerateColumns = False
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .ReadOnly = False
            .SelectionMode = DataGridViewSelectionMode.CellSelect
            .MultiSelect = False
            .RowHeadersVisible = False
            ' EditOnEnter opens a cell for editing as soon as it is entered, which is why
            ' Button4_Click ends the edit and clears CurrentCell before reading values.
            .EditMode = DataGridViewEditMode.EditOnEnter

            .Columns.Add("NumeroChecada", "Número")
            .Columns.Add("NombreEmpleado", "Nombre")
            .Columns.Add("Privilegio", "Privilegio")
            .Columns.Add("Activo", "Activo")

            .Columns("NumeroChecada").Width = 120
            .Columns("NombreEmpleado").Width = 250
            .Columns("Privilegio").Width = 90
            .Columns("Activo").Width = 80

            ' The PIN is locked because it is the key for both the empleadosch upsert and
            ' SSR_SetUserInfo; a changed PIN would write to a different user than the one read.
            .Columns("NumeroChecada").ReadOnly = True
        End With
    End Sub

    ''' <summary>
    ''' Fills the checador list from active relojes rows sorted by name, with the fragment from
    ''' FiltroSucursalSql spliced into the WHERE clause. A failure while opening or filling is shown
    ''' in a message box before the combo is touched.
    ''' </summary>
    Private Sub CargarChecadores()
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()

                ' The fragment is concatenated between 'activo = 1 ' and 'ORDER BY' with no
                ' separator of its own, so whatever it returns has to carry its own connective and
                ' trailing space.
                Dim query As String = "SELECT id, nombre FROM relojes WHERE activo = 1 " & FiltroSucursalSql("id_sucursal") & "ORDER BY nombre"

                Using cmd As New MySqlCommand(query, cn)
                    Dim dt As New DataTable()
                    Dim da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)

                    ' The old binding is cleared before the new table is attached, so a reload
                    ' starts from an unbound combo.
                    ComboBox1.DataSource = Nothing
                    ComboBox1.DisplayMember = ""
                    ComboBox1.ValueMember = ""

                    ComboBox1.DataSource = dt
                    ComboBox1.DisplayMember = "nombre"
                    ComboBox1.ValueMember = "id"
                    ' No checador is preselected, so nothing loads until the user picks one; -1
                    ' also makes the SelectedIndexChanged guard skip loading.
                    ComboBox1.SelectedIndex = -1
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar checadores: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' While DataSource and the member names are being assigned, SelectedValue can briefly be
    ''' something other than the numeric id, such as the whole row object. Only a real selection
    ''' with a numeric value triggers loading.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        If ComboBox1.SelectedIndex <> -1 AndAlso ComboBox1.SelectedValue IsNot Nothing AndAlso IsNumeric(ComboBox1.SelectedValue) Then
            CargarDatosChecador()
        End If
    End Sub

    ''' <summary>
    ''' Loads the connection data for the selected clock into the hidden boxes, after a branch
    ''' permission check. The check uses the id_sucursal from ObtenerIdSucursalDelChecador, which
    ''' yields 0 when the lookup fails. A denial clears every field and the grid. The detail query
    ''' repeats the branch filter, so a row filtered out there also ends in 'Sin permiso'.
    ''' </summary>
    Private Sub CargarDatosChecador()
        Try
            Dim idChecador As Integer = CInt(ComboBox1.SelectedValue)

            If Not PuedeVerSucursal(ObtenerIdSucursalDelChecador(idChecador)) Then
                MessageBox.Show("No tienes permiso para consultar este checador.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                TextBox1.Clear() : TextBox2.Clear() : TextBox3.Clear() : TextBox4.Clear()
                TextBox5.Text = "Sin permiso"
                DataGridView1.Rows.Clear()
                Return
            End If

            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()

                ' The LEFT JOIN keeps clocks with no matching sucursales row; for those the branch
                ' box ends up blank instead of the row being lost.
                Dim query As String =
                "SELECT r.ip, r.puerto, r.machine_number, s.nombre AS sucursal " &
                "FROM relojes r " &
                "LEFT JOIN sucursales s ON s.id = r.id_sucursal " &
                "WHERE r.id = @id " & FiltroSucursalSql("r.id_sucursal")

                Using cmd As New MySqlCommand(query, cn)
                    cmd.Parameters.AddWithValue("@id", idChecador)

                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            TextBox1.Text = dr("ip").ToString()
                            TextBox2.Text = dr("puerto").ToString()
                            TextBox3.Text = dr("sucursal").ToString()
                            TextBox4.Text = dr("machine_number").ToString()
                            TextBox5.Text = "Datos cargados"
                        Else
                            TextBox5.Text = "Sin permiso"
                        End If
                    End Using
                End Using
            End Using

            ' The grid is emptied on every selection change, so rows read from the previous clock
            ' are never saved or uploaded against the newly selected one.
            DataGridView1.Rows.Clear()
        Catch ex As Exception
            MessageBox.Show("Error al cargar datos del checador: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Machine number for SDK calls: the value in TextBox4 when it is numeric, otherwise 1. For
    ''' example, '5' gives 5, and an empty box or 'abc' gives 1. '2.5' passes IsNumeric and CInt
    ''' rounds it to even, giving 2.
    ''' </summary>
    Private Function ObtenerMachineNumber() As Integer
        Dim machineNumber As Integer = 1

        If TextBox4.Text.Trim() <> "" AndAlso IsNumeric(TextBox4.Text.Trim()) Then
            machineNumber = CInt(TextBox4.Text.Trim())
        End If

        Return machineNumber
    End Function

    ''' <summary>
    ''' Reads a grid Activo value as a flag. The text is trimmed and upper-cased, so 'sí', ' Si ',
    ''' '1', 'true' and 'Activo' give True. Anything else, including 'yes', '0' or Nothing, gives
    ''' False. 'Sí' written by ConvertirEstadoATexto maps back to True, so grid values survive a
    ''' round trip.
    ''' </summary>
    Private Function ConvertirActivoAEstado(valor As Object) As Boolean
        If valor Is Nothing Then Return False

        Dim texto As String = valor.ToString().Trim().ToUpper()

        If texto = "SI" OrElse texto = "SÍ" OrElse texto = "1" OrElse texto = "TRUE" OrElse texto = "ACTIVO" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inverse of ConvertirActivoAEstado for display: True becomes 'Sí', False becomes 'No'.
    ''' </summary>
    Private Function ConvertirEstadoATexto(valor As Boolean) As String
        Return If(valor, "Sí", "No")
    End Function

    ''' <summary>
    ''' Returns the clock's id_sucursal, or 0 when there is no such clock, the column is NULL, or
    ''' any database error occurs. The error is swallowed, so callers see only the 0, and
    ''' ActualizarSistemaDesdeGrid treats 0 as an unknown branch and stops.
    ''' </summary>
    Private Function ObtenerIdSucursalDelChecador(idReloj As Integer) As Integer
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                Dim query As String = "SELECT id_sucursal FROM relojes WHERE id = @id LIMIT 1"
                Using cmd As New MySqlCommand(query, cn)
                    cmd.Parameters.AddWithValue("@id", idReloj)
                    Dim obj = cmd.ExecuteScalar()
                    If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then Return Convert.ToInt32(obj)
                End Using
            End Using
        Catch
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Guard run before device reads and downloads. The checks go from cheapest to most expensive:
    ''' a selection exists, its value is numeric, CargarDatosChecador has filled IP and port, and
    ''' finally a database round trip for the branch permission. Each failure shows its own warning
    ''' and returns False.
    ''' </summary>
    Private Function ValidarChecadorSeleccionado() As Boolean
        If ComboBox1.SelectedIndex = -1 Then
            MessageBox.Show("Selecciona un checador.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If ComboBox1.SelectedValue Is Nothing OrElse Not IsNumeric(ComboBox1.SelectedValue.ToString()) Then
            MessageBox.Show("El checador seleccionado no es válido.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If TextBox1.Text.Trim() = "" OrElse TextBox2.Text.Trim() = "" Then
            MessageBox.Show("Primero carga un checador.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If Not PuedeVerSucursal(ObtenerIdSucursalDelChecador(CInt(ComboBox1.SelectedValue))) Then
            MessageBox.Show("No tienes permiso para usar este checador.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Normalizes a cell right after it is edited, so later readers see consistent text. Privilegio
    ''' becomes '0' when blank or non-numeric, with a warning in the second case. Activo is
    ''' rewritten to 'Sí' or 'No' through ConvertirActivoAEstado, and the name is trimmed. For
    ''' example, typing 'activo' leaves 'Sí' and typing 'x' leaves 'No'.
    ''' </summary>
    Private Sub DataGridView1_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEndEdit
        Try
            ' Header cells report index -1 and are ignored.
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub

            Dim nombreColumna As String = DataGridView1.Columns(e.ColumnIndex).Name

            If nombreColumna = "Privilegio" Then
                Dim privilegio As String = ""

                If DataGridView1.Rows(e.RowIndex).Cells("Privilegio").Value IsNot Nothing Then
                    privilegio = DataGridView1.Rows(e.RowIndex).Cells("Privilegio").Value.ToString().Trim()
                End If

                ' Numeric text of any size, such as '999', is kept as typed; only blank or
                ' non-numeric values are replaced.
                If privilegio = "" Then
                    DataGridView1.Rows(e.RowIndex).Cells("Privilegio").Value = "0"
                ElseIf Not IsNumeric(privilegio) Then
                    MessageBox.Show("El privilegio debe ser numérico.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    DataGridView1.Rows(e.RowIndex).Cells("Privilegio").Value = "0"
                End If
            End If

            If nombreColumna = "Activo" Then
                Dim activoTexto As String = ""

                If DataGridView1.Rows(e.RowIndex).Cells("Activo").Value IsNot Nothing Then
                    activoTexto = DataGridView1.Rows(e.RowIndex).Cells("Activo").Value.ToString().Trim()
                End If

                If activoTexto = "" Then
                    DataGridView1.Rows(e.RowIndex).Cells("Activo").Value = "No"
                Else
                    If ConvertirActivoAEstado(activoTexto) Then
                        DataGridView1.Rows(e.RowIndex).Cells("Activo").Value = "Sí"
                    Else
                        DataGridView1.Rows(e.RowIndex).Cells("Activo").Value = "No"
                    End If
                End If
            End If

            If nombreColumna = "NombreEmpleado" Then
                If DataGridView1.Rows(e.RowIndex).Cells("NombreEmpleado").Value Is Nothing Then
                    DataGridView1.Rows(e.RowIndex).Cells("NombreEmpleado").Value = ""
                Else
                    DataGridView1.Rows(e.RowIndex).Cells("NombreEmpleado").Value = DataGridView1.Rows(e.RowIndex).Cells("NombreEmpleado").Value.ToString().Trim()
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Error al validar celda: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads every user from a directly connected clock into the grid. It returns -1 for a failed
    ''' validation, a failed connection or an exception, and otherwise the number of rows added,
    ''' which may be 0. Button6_Click relies on that difference to stop or continue. The grid is
    ''' cleared before connecting, so any failure leaves it empty.
    ''' </summary>
    Private Function BajarEmpleadosDelChecador(mostrarMensaje As Boolean) As Integer
        If Not ValidarChecadorSeleccionado() Then Return -1

        DataGridView1.Rows.Clear()

        Try
            TextBox5.Text = "Leyendo empleados..."
            ' DoEvents lets the status text repaint before the blocking device calls.
            Application.DoEvents()

            Dim machineNumber As Integer = ObtenerMachineNumber()

            If Not ConectarConReintento(TextBox1.Text.Trim(), CInt(TextBox2.Text.Trim()), 3) Then
                TextBox5.Text = "No se pudo conectar"
                MessageBox.Show("No se pudo conectar al checador.", "Conexión", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return -1
            End If

            ' These are passed by reference to SSR_GetAllUserInfo, which overwrites them with each
            ' user in turn.
            Dim dwEnrollNumber As String = ""
            Dim name As String = ""
            Dim password As String = ""
            Dim privilege As Integer = 0
            Dim enabled As Boolean = False
            Dim totalEmpleados As Integer = 0

            ' Loads the device's user list into its memory so it can be read below.
            zk.ReadAllUserID(machineNumber)

            ' Each successful call yields the next user, and the loop stops when the call returns
            ' False. The numeric privilege is stored as text and the enabled flag as 'Sí'/'No', so
            ' the grid matches what CellEndEdit produces.
            While zk.SSR_GetAllUserInfo(machineNumber, dwEnrollNumber, name, password, privilege, enabled)
                DataGridView1.Rows.Add(dwEnrollNumber, name, privilege.ToString(), ConvertirEstadoATexto(enabled))
                totalEmpleados += 1
            End While

            ' The device session is closed before the status update and the blocking message box.
            zk.Disconnect()

            TextBox5.Text = "Empleados cargados: " & totalEmpleados.ToString()

            If mostrarMensaje Then
                MessageBox.Show("Empleados leídos: " & totalEmpleados.ToString(), "Lectura", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            Return totalEmpleados

        Catch ex As Exception
            ' Best-effort disconnect: an error here is swallowed, so the original exception is the
            ' one reported.
            Try
                zk.Disconnect()
            Catch
            End Try

            TextBox5.Text = "Error al leer empleados"
            MessageBox.Show("Error al bajar empleados: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End Try
    End Function

    ' ── Bajar empleados desde el VPS (checadores con ADMS activo) ───────────
    ' Se lee el catálogo de usuarios ya guardado en el VPS y se carga en el grid.
    Private Function BajarEmpleadosDelChecadorAdms(mostrarMensaje As Boolean) As Integer
        ' Same contract as the direct version: -1 on validation failure or exception, otherwise
        ' the number of distinct PINs shown. Catalog rows from VpsSyncService come first and are
        ' all marked active. PINs that appear only in this clock's ADMS checadas, without a linked
        ' catalog row, are appended under the name 'Checador Online'.
        If Not ValidarChecadorSeleccionado() Then Return -1

        DataGridView1.Rows.Clear()

        Try
            TextBox5.Text = "Descargando empleados del VPS..."
            Application.DoEvents()

            Dim idReloj As Integer = CInt(ComboBox1.SelectedValue)
            Dim empleados As List(Of VpsSyncService.EmpleadoAdmsDto) = VpsSyncService.PullEmpleadosAdms(idReloj)

            ' Case-insensitive set of the PINs already in the grid. It keeps a checada PIN from
            ' being added twice, and its final size is the reported total. For example, catalog
            ' PINs 10, 11 and 12 plus checada PINs 11 and 20 give 4 rows, reported as 3 from the
            ' catalog and 1 from checadas.
            Dim piblocados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each emp In empleados
                ' A blank privilege from the VPS becomes '0', the same default CellEndEdit
                ' applies.
                DataGridView1.Rows.Add(emp.pin, emp.nombre, If(String.IsNullOrWhiteSpace(emp.privilegio), "0", emp.privilegio), ConvertirEstadoATexto(True))
                piblocados.Add(emp.pin)
            Next

            ' Se agregan también los PINs detectados en las checadas de este
            ' equipo que aún no tienen catálogo, para mostrar a todos los que
            ' ya checaron.
            Dim pinesDeChecadas As List(Of String) = ObtenerPinesAdmsSinCatalogar(idReloj)
            For Each pin In pinesDeChecadas
                If Not piblocados.Contains(pin) Then
                    DataGridView1.Rows.Add(pin, "Checador Online", "0", ConvertirEstadoATexto(True))
                    piblocados.Add(pin)
                End If
            Next

            Dim totalEmpleados As Integer = piblocados.Count

            TextBox5.Text = "Empleados cargados: " & totalEmpleados.ToString()

            If mostrarMensaje Then
                MessageBox.Show("Empleados leídos: " & totalEmpleados.ToString() &
                                vbCrLf & "Del catálogo del equipo: " & empleados.Count.ToString() &
                                vbCrLf & "Detectados solo por checadas (sin catálogo real): " & (totalEmpleados - empleados.Count).ToString(),
                                "Lectura", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            Return totalEmpleados

        Catch ex As Exception
            TextBox5.Text = "Error al leer empleados"
            MessageBox.Show("Error al bajar empleados (ADMS): " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End Try
    End Function

    ' PINs que aparecen en las checadas ADMS de este equipo pero que no están
    ' catalogados o no están vinculados a un empleado real.
    Private Function ObtenerPinesAdmsSinCatalogar(idReloj As Integer) As List(Of String)
        ' Lists the distinct PINs from ADMS-origin checadas of this clock whose empleadosch row on
        ' the same clock is missing or has no id_empleado_real. The join trims both sides, so '
        ' 15' and '15' match. There is no error handling here, so exceptions reach the caller's
        ' Catch.
        Dim pines As New List(Of String)
        Using cn As MySqlConnection = ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand(
                "SELECT DISTINCT c.numero_checada " &
                "FROM checadas c " &
                "LEFT JOIN empleadosch ech ON TRIM(ech.numero_checada)=TRIM(c.numero_checada) AND ech.id_reloj_origen=c.id_reloj " &
                "WHERE c.id_reloj=@rel AND c.origen_registro='ADMS' " &
                "AND (ech.id IS NULL OR ech.id_empleado_real IS NULL)", cn)
                cmd.Parameters.AddWithValue("@rel", idReloj)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        pines.Add(rdr(0).ToString())
                    End While
                End Using
            End Using
        End Using
        Return pines
    End Function

    ' ¿El equipo seleccionado opera por el VPS (modo ADMS)?
    Private Function EsChecadorAdmsSeleccionado() As Boolean
        ' Decides which path the buttons take. A NULL usa_adms reads as 0. A clock with no row
        ' makes ExecuteScalar return Nothing, which Convert.ToInt32 turns into 0. Any database
        ' error also gives False, so all of these cases use the direct device protocol.
        If ComboBox1.SelectedIndex = -1 Then Return False
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT IFNULL(usa_adms,0) FROM relojes WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", CInt(ComboBox1.SelectedValue))
                    Return Convert.ToInt32(cmd.ExecuteScalar()) = 1
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Upserts every grid row into empleadosch, keyed on (id_reloj_origen, numero_checada), and
    ''' stamps fecha_sync with NOW(). Rows are handled one at a time without a transaction, so an
    ''' exception midway keeps the rows already written and returns False. empleadosch rows whose
    ''' PIN is absent from the grid are left untouched.
    ''' </summary>
    Private Function ActualizarSistemaDesdeGrid(mostrarMensaje As Boolean) As Boolean
        If ComboBox1.SelectedIndex = -1 Then
            MessageBox.Show("Selecciona un checador.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If DataGridView1.Rows.Count = 0 Then
            MessageBox.Show("No hay empleados en el grid para actualizar.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Try
            Dim idReloj As Integer = CInt(ComboBox1.SelectedValue)
            Dim idSucursal As Integer = ObtenerIdSucursalDelChecador(idReloj)

            ' 0 is the failure value of ObtenerIdSucursalDelChecador, so nothing is written when
            ' the branch cannot be resolved.
            If idSucursal = 0 Then
                MessageBox.Show("No se pudo obtener la sucursal del checador.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' The column must exist before the loop, because both the INSERT and the UPDATE
                ' below set fecha_sync.
                AsegurarColumnaFechaSync(cn)

                Dim insertados As Integer = 0
                Dim actualizados As Integer = 0

                For Each row As DataGridViewRow In DataGridView1.Rows
                    If row.IsNewRow Then Continue For

                    Dim numeroChecada As Integer = 0
                    Dim nombre As String = ""
                    Dim activo As Integer = 0

                    ' The PIN is parsed as an integer, so leading zeros are lost: '007' is stored
                    ' as 7. Non-numeric text leaves 0.
                    If row.Cells("NumeroChecada").Value IsNot Nothing AndAlso IsNumeric(row.Cells("NumeroChecada").Value.ToString().Trim()) Then
                        numeroChecada = CInt(row.Cells("NumeroChecada").Value.ToString().Trim())
                    End If

                    ' Rows with a missing, non-numeric, zero or negative PIN are skipped silently
                    ' and counted in neither total.
                    If numeroChecada <= 0 Then Continue For

                    If row.Cells("NombreEmpleado").Value IsNot Nothing Then
                        nombre = row.Cells("NombreEmpleado").Value.ToString().Trim()
                    End If

                    ' An empty Activo cell keeps 0, which is stored as inactive.
                    If row.Cells("Activo").Value IsNot Nothing Then
                        activo = If(ConvertirActivoAEstado(row.Cells("Activo").Value), 1, 0)
                    End If

                    ' Check-then-write for each row: COUNT(*) decides between INSERT and UPDATE.
                    ' The UPDATE changes every row matching the key, so any duplicates already in
                    ' the table are all rewritten.
                    Dim existe As Integer = 0
                    Dim queryCount As String =
                    "SELECT COUNT(*) FROM empleadosch " &
                    "WHERE id_reloj_origen = @id_reloj_origen AND numero_checada = @numero_checada"

                    Using cmdCount As New MySqlCommand(queryCount, cn)
                        cmdCount.Parameters.AddWithValue("@id_reloj_origen", idReloj)
                        cmdCount.Parameters.AddWithValue("@numero_checada", numeroChecada)
                        existe = Convert.ToInt32(cmdCount.ExecuteScalar())
                    End Using

                    If existe = 0 Then
                        Dim queryInsert As String =
                        "INSERT INTO empleadosch (numero_checada, nombre, id_sucursal, activo, id_reloj_origen, fecha_sync) " &
                        "VALUES (@numero_checada, @nombre, @id_sucursal, @activo, @id_reloj_origen, NOW())"

                        Using cmdInsert As New MySqlCommand(queryInsert, cn)
                            cmdInsert.Parameters.AddWithValue("@numero_checada", numeroChecada)
                            cmdInsert.Parameters.AddWithValue("@nombre", nombre)
                            cmdInsert.Parameters.AddWithValue("@id_sucursal", idSucursal)
                            cmdInsert.Parameters.AddWithValue("@activo", activo)
                            cmdInsert.Parameters.AddWithValue("@id_reloj_origen", idReloj)
                            cmdInsert.ExecuteNonQuery()
                        End Using

                        insertados += 1
                    Else
                        Dim queryUpdate As String =
                        "UPDATE empleadosch SET " &
                        "nombre = @nombre, " &
                        "id_sucursal = @id_sucursal, " &
                        "activo = @activo, " &
                        "fecha_sync = NOW() " &
                        "WHERE id_reloj_origen = @id_reloj_origen AND numero_checada = @numero_checada"

                        Using cmdUpdate As New MySqlCommand(queryUpdate, cn)
                            cmdUpdate.Parameters.AddWithValue("@nombre", nombre)
                            cmdUpdate.Parameters.AddWithValue("@id_sucursal", idSucursal)
                            cmdUpdate.Parameters.AddWithValue("@activo", activo)
                            cmdUpdate.Parameters.AddWithValue("@id_reloj_origen", idReloj)
                            cmdUpdate.Parameters.AddWithValue("@numero_checada", numeroChecada)
                            cmdUpdate.ExecuteNonQuery()
                        End Using

                        actualizados += 1
                    End If
                Next

                TextBox5.Text = "Sistema actualizado"

                If mostrarMensaje Then
                    MessageBox.Show("Proceso terminado correctamente." & vbCrLf &
                                    "Insertados: " & insertados.ToString() & vbCrLf &
                                    "Actualizados: " & actualizados.ToString(), "Actualizar sistema", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using

            Return True

        Catch ex As Exception
            TextBox5.Text = "Error al actualizar sistema"
            MessageBox.Show("Error al actualizar sistema: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delegates to modEsquemaBD.AsegurarColumnaSiFalta, passing the table, the column and the
    ''' ALTER statement to run when fecha_sync is absent.
    ''' </summary>
    Private Sub AsegurarColumnaFechaSync(cn As MySqlConnection)
        modEsquemaBD.AsegurarColumnaSiFalta(cn, "empleadosch", "fecha_sync",
            "ALTER TABLE empleadosch ADD COLUMN fecha_sync DATETIME DEFAULT NULL")
    End Sub

    ''' <summary>
    ''' Recomputes the multi-clock flags from scratch on both tables; each flag is reset to 0 before
    ''' being set, so employees no longer on several clocks lose the mark. An employee counts when
    ''' the same id_empleado_real is linked from more than one distinct id_reloj_origen. Linked on
    ''' clocks 1 and 3 gives 1 on both empleadosch rows and on the empleadosreal row; linked twice
    ''' on clock 1 only gives 0. It must run after VincularEmpleadosChecadorConEmpleadosReal.
    ''' </summary>
    Private Sub RecalcularEmpleadosEnVariosChecadores()
        Using cn As MySqlConnection = ObtenerConexion()
            cn.Open()

            Dim queryResetCh As String =
            "UPDATE empleadosch SET existe_en_varios_checadores = 0"

            Using cmd As New MySqlCommand(queryResetCh, cn)
                cmd.ExecuteNonQuery()
            End Using

            Dim queryMarcarCh As String =
            "UPDATE empleadosch ech " &
            "INNER JOIN ( " &
            "   SELECT id_empleado_real " &
            "   FROM empleadosch " &
            "   WHERE id_empleado_real IS NOT NULL " &
            "   GROUP BY id_empleado_real " &
            "   HAVING COUNT(DISTINCT id_reloj_origen) > 1 " &
            ") x ON x.id_empleado_real = ech.id_empleado_real " &
            "SET ech.existe_en_varios_checadores = 1"

            Using cmd As New MySqlCommand(queryMarcarCh, cn)
                cmd.ExecuteNonQuery()
            End Using

            Dim queryResetReal As String =
                "UPDATE empleadosreal SET checa_en_varios_checadores = 0"

            Using cmd As New MySqlCommand(queryResetReal, cn)
                cmd.ExecuteNonQuery()
            End Using

            ' Same grouping as above, but joined on empleadosreal.id to mark the person instead of
            ' each clock entry.
            Dim queryMarcarReal As String =
                "UPDATE empleadosreal er " &
                "INNER JOIN ( " &
                "   SELECT id_empleado_real " &
                "   FROM empleadosch " &
                "   WHERE id_empleado_real IS NOT NULL " &
                "   GROUP BY id_empleado_real " &
                "   HAVING COUNT(DISTINCT id_reloj_origen) > 1 " &
                ") x ON x.id_empleado_real = er.id " &
                "SET er.checa_en_varios_checadores = 1"

            Using cmd As New MySqlCommand(queryMarcarReal, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the linked employees of one clock that are active, have checa set, and have
    ''' id_tipo_empleado_checada equal to 2. A NULL in any of those columns passes, because IFNULL
    ''' substitutes the passing value. Blank PINs are excluded after casting to text and trimming.
    ''' </summary>
    Private Function ObtenerEmpleadosFotoChecador(idReloj As Integer) As List(Of EmpleadoFotoChecador)
        Dim lista As New List(Of EmpleadoFotoChecador)

        Using cn As MySqlConnection = ObtenerConexion()
            cn.Open()

            Dim query As String =
            "SELECT ech.numero_checada, er.id AS id_empleado_real " &
            "FROM empleadosch ech " &
            "INNER JOIN empleadosreal er ON er.id = ech.id_empleado_real " &
            "WHERE ech.id_reloj_origen = @id_reloj " &
            "AND IFNULL(er.activo, 1) = 1 " &
            "AND IFNULL(er.checa, 1) = 1 " &
            "AND IFNULL(er.id_tipo_empleado_checada, 2) = 2 " &
            "AND ech.numero_checada IS NOT NULL " &
            "AND TRIM(CAST(ech.numero_checada AS CHAR)) <> ''"

            Using cmd As New MySqlCommand(query, cn)
                cmd.Parameters.AddWithValue("@id_reloj", idReloj)

                Using dr As MySqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New EmpleadoFotoChecador With {
                            .NumeroChecada = dr("numero_checada").ToString().Trim(),
                            .IdEmpleadoReal = CInt(dr("id_empleado_real"))
                        })
                    End While
                End Using
            End Using
        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Downloads photos through modFotosChecador.BajarFotos on the shared zk connection opened
    ''' here. It returns an empty result when no checador is selected, and a fixed text with no
    ''' message box when the connection fails. Otherwise it returns the module's message. The
    ''' Finally disconnects whether BajarFotos returns or throws, and an exception still reaches the
    ''' caller.
    ''' </summary>
    Private Function BajarFotosDelChecador(Optional mostrarMensaje As Boolean = True) As String
        If ComboBox1.SelectedIndex = -1 Then Return ""

        Dim idReloj As Integer = CInt(ComboBox1.SelectedValue)
        Dim machineNumber As Integer = ObtenerMachineNumber()

        If Not ConectarConReintento(TextBox1.Text.Trim(), CInt(TextBox2.Text.Trim()), 3) Then
            Return "Sin conexion para fotos"
        End If

        Try
            ' BajarFotos receives zk already connected by the call above, together with the clock
            ' id and the machine number.
            Dim res As modFotosChecador.ResultadoFotos = modFotosChecador.BajarFotos(zk, idReloj, machineNumber, False)
            TextBox5.Text = res.Mensaje
            If mostrarMensaje Then
                MessageBox.Show(res.Mensaje, "Fotos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return res.Mensaje
        Finally
            Try
                zk.Disconnect()
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Saves the current grid to empleadosch and shows the insert and update counts.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ActualizarSistemaDesdeGrid(True)
    End Sub

    ''' <summary>
    ''' Connection test. For ADMS clocks it asks VpsSyncService whether the device has registered.
    ''' Other clocks get a real Connect_Net with retries, followed by Disconnect on success.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If TextBox1.Text.Trim() = "" OrElse TextBox2.Text.Trim() = "" Then
            MessageBox.Show("Primero carga un checador.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Checadores con ADMS: verificar el registro en el VPS en vez del protocolo local
        If EsChecadorAdmsSeleccionado() Then
            Try
                TextBox5.Text = "Verificando registro en el VPS..."
                Application.DoEvents()
                If VpsSyncService.VerificarRegistroAdms(CInt(ComboBox1.SelectedValue)) Then
                    TextBox5.Text = "Registrado en el VPS"
                    MessageBox.Show("Este checador ya está registrado y conectando con el VPS (modo ADMS).", "Conexión", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    TextBox5.Text = "Sin registro en el VPS"
                    MessageBox.Show("Este checador (ADMS) aún no se ha registrado en el VPS. Verifica la configuración de red/servidor en el equipo físico.", "Conexión", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Catch ex As Exception
                TextBox5.Text = "Error"
                MessageBox.Show("Error al verificar el registro ADMS: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Return
        End If

        Try
            TextBox5.Text = "Probando conexión..."
            Application.DoEvents()

            If ConectarConReintento(TextBox1.Text.Trim(), CInt(TextBox2.Text.Trim()), 3) Then
                TextBox5.Text = "Conectado correctamente"
                MessageBox.Show("Conexión exitosa con el checador.", "Conexión", MessageBoxButtons.OK, MessageBoxIcon.Information)
                zk.Disconnect()
            Else
                TextBox5.Text = "No se pudo conectar"
                MessageBox.Show("No se pudo conectar al checador.", "Conexión", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            TextBox5.Text = "Error"
            MessageBox.Show("Error al probar conexión: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads employees into the grid only, choosing the VPS path or the direct device path; nothing
    ''' is saved to the database.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If EsChecadorAdmsSeleccionado() Then
            BajarEmpleadosDelChecadorAdms(True)
        Else
            BajarEmpleadosDelChecador(True)
        End If
    End Sub

    ''' <summary>
    ''' Pushes every grid row to the device. EndEdit and clearing CurrentCell first commit any open
    ''' cell, so CellEndEdit normalization has run before the values are read.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        DataGridView1.EndEdit()
        DataGridView1.CurrentCell = Nothing

        If ComboBox1.SelectedIndex = -1 Then
            MessageBox.Show("Selecciona un checador.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If DataGridView1.Rows.Count = 0 Then
            MessageBox.Show("No hay empleados en el grid para subir.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If TextBox1.Text.Trim() = "" OrElse TextBox2.Text.Trim() = "" Then
            MessageBox.Show("Primero carga un checador.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim machineNumber As Integer = ObtenerMachineNumber()

        Try
            TextBox5.Text = "Conectando al checador..."
            Application.DoEvents()

            If Not ConectarConReintento(TextBox1.Text.Trim(), CInt(TextBox2.Text.Trim()), 3) Then
                TextBox5.Text = "No se pudo conectar"
                MessageBox.Show("No se pudo conectar al checador.", "Conexión", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' The device is disabled while users are written and enabled again after RefreshData.
            ' The Catch also tries to enable it, so an error does not leave it disabled.
            zk.EnableDevice(machineNumber, False)
            Application.DoEvents()

            Dim actualizados As Integer = 0
            Dim errores As Integer = 0

            For Each row As DataGridViewRow In DataGridView1.Rows
                If row.IsNewRow Then Continue For

                Dim numeroChecada As String = ""
                Dim nombreEmpleado As String = ""
                Dim privilegio As Integer = 0
                ' Defaults for empty cells: privilege 0 and enabled True. Every user is sent with
                ' an empty password.
                Dim activoSeleccionado As Boolean = True
                Dim password As String = ""

                If row.Cells("NumeroChecada").Value IsNot Nothing Then
                    numeroChecada = row.Cells("NumeroChecada").Value.ToString().Trim()
                End If

                If row.Cells("NombreEmpleado").Value IsNot Nothing Then
                    nombreEmpleado = row.Cells("NombreEmpleado").Value.ToString().Trim()
                End If

                If row.Cells("Privilegio").Value IsNot Nothing Then
                    Dim privTexto As String = row.Cells("Privilegio").Value.ToString().Trim()
                    If privTexto <> "" AndAlso IsNumeric(privTexto) Then
                        privilegio = CInt(privTexto)
                    End If
                End If

                If row.Cells("Activo").Value IsNot Nothing Then
                    activoSeleccionado = ConvertirActivoAEstado(row.Cells("Activo").Value)
                End If

                ' A blank PIN cannot be written, so the row counts as an error without any device
                ' call.
                If numeroChecada = "" Then
                    errores += 1
                    Continue For
                End If

                ' A row counts as updated only when the SDK returns True; the PIN decides which
                ' device user is written.
                Dim resultadoSet As Boolean = zk.SSR_SetUserInfo(machineNumber, numeroChecada, nombreEmpleado, password, privilegio, activoSeleccionado)

                If resultadoSet Then
                    actualizados += 1
                Else
                    errores += 1
                End If
            Next

            ' RefreshData makes the device apply the written users before it is enabled again and
            ' disconnected.
            zk.RefreshData(machineNumber)
            zk.EnableDevice(machineNumber, True)
            zk.Disconnect()

            TextBox5.Text = "Subidos: " & actualizados.ToString() & " | Errores: " & errores.ToString()

            MessageBox.Show("Proceso terminado." & vbCrLf &
                            "Actualizados: " & actualizados.ToString() & vbCrLf &
                            "Errores: " & errores.ToString(), "Checador", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            Try
                zk.EnableDevice(machineNumber, True)
                zk.Disconnect()
            Catch
            End Try

            TextBox5.Text = "Error al subir cambios"
            MessageBox.Show("Error al actualizar el checador: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the form to no selection; SelectedIndex -1 does not trigger loading because of the
    ''' guard in SelectedIndexChanged.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ComboBox1.SelectedIndex = -1
        TextBox1.Clear()
        TextBox2.Clear()
        TextBox3.Clear()
        TextBox4.Clear()
        TextBox5.Text = "Sin probar"
        DataGridView1.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Full download pipeline, and the order matters. Rows are read into the grid, upserted into
    ''' empleadosch and linked to empleadosreal by number. Then the multi-clock flags are recomputed
    ''' from those links, and for direct clocks the photos come last. A negative count means the
    ''' download already reported its error, so the method just returns.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        If Not ValidarChecadorSeleccionado() Then Return

        ' ── Checador con ADMS: empleados salen del VPS (no del protocolo local)
        If EsChecadorAdmsSeleccionado() Then
            Try
                TextBox5.Text = "Descargando empleados del VPS..."
                Application.DoEvents()

                Dim totalAdms As Integer = BajarEmpleadosDelChecadorAdms(False)
                ' The ADMS download has already shown its own error when it returns -1; a 0 stops
                ' here because there is nothing to save.
                If totalAdms < 0 Then Return
                If totalAdms = 0 Then
                    TextBox5.Text = "Sin empleados nuevos"
                    MessageBox.Show("No hay catálogo real de este equipo (no empuja OPERLOG) ni PINs nuevos vistos en sus checadas todavía. Sincroniza checadas primero si esperas ver empleados aquí.", "Bajar", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                TextBox5.Text = "Actualizando base de datos..."
                Application.DoEvents()
                ' False means ActualizarSistemaDesdeGrid already showed why, so linking and the
                ' flag recomputation are skipped.
                If Not ActualizarSistemaDesdeGrid(False) Then Return

                VincularEmpleadosChecadorConEmpleadosReal()
                RecalcularEmpleadosEnVariosChecadores()

                ' Las fotos del checador no se leen por el VPS; solo se actualiza el catálogo.
                TextBox5.Text = "Listo — " & totalAdms & " empleados"
                MessageBox.Show("Descarga terminada." & vbCrLf &
                                "Empleados leídos del VPS: " & totalAdms & vbCrLf &
                                "Fotos: pendiente para checadores ADMS (aún no implementado).",
                                "Bajar (ADMS)", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                TextBox5.Text = "Error al bajar"
                MessageBox.Show("Error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Return
        End If

        Try
            TextBox5.Text = "Leyendo empleados del checador..."
            Application.DoEvents()

            Dim total As Integer = BajarEmpleadosDelChecador(False)
            If total < 0 Then Return
            ' For a direct clock with no users, nothing is written and no photos are requested;
            ' only the status line changes.
            If total = 0 Then
                TextBox5.Text = "Sin empleados en el checador"
                Return
            End If

            TextBox5.Text = "Actualizando base de datos..."
            Application.DoEvents()
            If Not ActualizarSistemaDesdeGrid(False) Then Return

            VincularEmpleadosChecadorConEmpleadosReal()
            RecalcularEmpleadosEnVariosChecadores()

            TextBox5.Text = "Descargando fotos..."
            Application.DoEvents()
            ' A failed photo connection comes back as text and is appended to the summary; an
            ' exception from the photo module goes to the Catch below.
            Dim msgFoto As String = BajarFotosDelChecador(False)

            TextBox5.Text = "Listo — " & total & " empleados"
            MessageBox.Show("Descarga terminada." & vbCrLf &
                            "Empleados leídos: " & total & vbCrLf &
                            If(msgFoto <> "", vbCrLf & msgFoto, ""),
                            "Bajar", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Disconnect is attempted in case the failure happened while a device session was
            ' open; its own errors are ignored.
            Try : zk.Disconnect() : Catch : End Try
            TextBox5.Text = "Error al bajar"
            MessageBox.Show("Error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        BajarFotosDelChecador(True)
    End Sub

    ''' <summary>
    ''' Sets empleadosch.id_empleado_real on every row whose numero_checada, cast to text, equals a
    ''' non-empty empleadosreal.numero_empleado. Only rows that are unlinked or linked to a
    ''' different id are touched. The comparison is textual, so PIN 7 matches '7' but not '007'. The
    ''' same open connection is then handed to VpsSyncService.BackfillChecadasIdEmpleado.
    ''' </summary>
    Private Sub VincularEmpleadosChecadorConEmpleadosReal()
        Using cn As MySqlConnection = ObtenerConexion()
            cn.Open()

            ' Vincula por numero_empleado = numero_checada
            Dim query As String =
                "UPDATE empleadosch ech " &
                "INNER JOIN empleadosreal er ON er.numero_empleado = CAST(ech.numero_checada AS CHAR) " &
                "SET ech.id_empleado_real = er.id " &
                "WHERE er.numero_empleado IS NOT NULL AND er.numero_empleado <> '' " &
                "AND (ech.id_empleado_real IS NULL OR ech.id_empleado_real <> er.id)"

            Using cmd As New MySqlCommand(query, cn)
                cmd.ExecuteNonQuery()
            End Using

            VpsSyncService.BackfillChecadasIdEmpleado(cn, Nothing)
        End Using
    End Sub
End Class
