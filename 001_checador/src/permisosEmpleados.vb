' A Windows form for registering and cancelling employee leave permits per branch, stored in
' permisos_empleados with an audit row in bitacora for each change. On load it ensures both tables
' exist, fills the branch combo, lists the permits of the selected branch and resets the capture
' fields. Permit types come from the active rows of rh_incidencia_tipos when the RH module is on,
' and from a built-in list otherwise. Choosing a type or an employee refreshes the
' supporting-record combo, which lists that employee's active rh_minutas rows only when the type
' requires a document. Saving and cancelling each run in one transaction together with their
' bitacora insert, then reload the grid, and idSeleccionado (set from the grid selection) is the
' permit that Cancelar acts on.
Imports MySql.Data.MySqlClient

Public Class permisosEmpleados
    ''' <summary>
    ''' Id of the permit row selected in the grid; 0 means none, which keeps btnCancelar disabled
    ''' through ActualizarBotones.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Wraps txtEmpleado; its Id is the chosen employee (0 or less when none), read both when
    ''' saving and when looking up supporting records.
    ''' </summary>
    Private campoEmpleado As CampoEmpleado

    ''' <summary>
    ''' One selectable permit type; the combo shows Etiqueta and uses Codigo as value, and Codigo is
    ''' what gets stored in permisos_empleados.tipo.
    ''' </summary>
    Private Class TipoPermisoInfo
        Public Property Codigo As String
        Public Property Etiqueta As String
        Public Property ConGoceSueldo As Boolean
        ' Id, si vino del catálogo de tipos de incidencia. 0 = no hay id (vino del combo de
        ' respaldo codificado), y entonces no hay nada que enlazar en rh_incidencia_tipos.
        Public Property Id As Integer
        ''' <summary>
        ''' Only set from the catalog table; the built-in list leaves it False, so fallback types
        ''' never ask for a supporting record.
        ''' </summary>
        Public Property RequiereDocumento As Boolean
    End Class

    ' Catálogo de respaldo, usado si el módulo de RH no está habilitado o si la tabla
    ' rh_incidencia_tipos no tiene nada (migración sin correr, o tabla vacía).
    Private Shared ReadOnly TiposPermiso() As TipoPermisoInfo = {
        New TipoPermisoInfo With {.Codigo = "RETARDO_JUSTIFICADO", .Etiqueta = "Retardo justificado", .ConGoceSueldo = True},
        New TipoPermisoInfo With {.Codigo = "CUMPLEANOS", .Etiqueta = "Día de cumpleaños", .ConGoceSueldo = True},
        New TipoPermisoInfo With {.Codigo = "FALTA_CON_GOCE", .Etiqueta = "Falta con goce de sueldo", .ConGoceSueldo = True},
        New TipoPermisoInfo With {.Codigo = "FALTA_SIN_GOCE", .Etiqueta = "Falta sin goce de sueldo", .ConGoceSueldo = False},
        New TipoPermisoInfo With {.Codigo = "INCAPACIDAD_CON_GOCE", .Etiqueta = "Incapacidad con goce de sueldo", .ConGoceSueldo = True},
        New TipoPermisoInfo With {.Codigo = "INCAPACIDAD_SIN_GOCE", .Etiqueta = "Incapacidad sin goce de sueldo", .ConGoceSueldo = False}
    }

    ''' <summary>
    ''' Order matters: the tables must exist before anything reads them, and branches must be loaded
    ''' before CargarPermisos, which returns early while no branch is selected.
    ''' </summary>
    Private Sub permisosEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        AsegurarTabla()
        AsegurarTablaBitacora()
        CargarSucursales()
        CargarPermisos()
        LimpiarCaptura()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Permisos de empleados"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1280, 720)
        Me.MinimumSize = New Size(1180, 680)

        lblSucursal.Text = "Sucursal"
        lblSucursal.Location = New Point(24, 28)
        lblSucursal.AutoSize = True

        cboSucursal.Location = New Point(110, 25)
        cboSucursal.Size = New Size(270, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        ' Quick-add button beside the branch combo; CargarSucursales is handed over as the reload
        ' step after a branch is added through crudSucursales.
        btnNuevaSucursal = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar nueva sucursal")
        btnNuevaSucursal.Location = New Point(cboSucursal.Right + 4, cboSucursal.Top)
        btnNuevaSucursal.Size = New Size(26, cboSucursal.Height)
        modAltaRapidaCombo.VincularAltaRapida(btnNuevaSucursal, cboSucursal, Function() New crudSucursales, AddressOf CargarSucursales)

        lblEmpleado.Text = "Empleado"
        lblEmpleado.Location = New Point(430, 28)
        lblEmpleado.AutoSize = True

        txtEmpleado.Location = New Point(505, 25)
        txtEmpleado.Size = New Size(400, 22)

        ' Created before cboTipo gets its DataSource below, because binding the type list can
        ' raise SelectedIndexChanged, whose handler reaches ActualizarActasDisponibles and reads
        ' campoEmpleado.Id. IdSucursalSeleccionada gives the field the current branch, and
        ' RefrescarActa is its callback once an employee is chosen.
        campoEmpleado = New CampoEmpleado(Me, txtEmpleado, AddressOf IdSucursalSeleccionada,
                                          AddressOf RefrescarActa,
                                          Sub(idSuc) modComboSucursal.SeguirAlEmpleado(cboSucursal, idSuc))

        lblInicio.Text = "Inicio"
        lblInicio.Location = New Point(24, 70)
        lblInicio.AutoSize = True
        dtpInicio.Location = New Point(110, 67)
        dtpInicio.Size = New Size(130, 22)
        dtpInicio.Format = DateTimePickerFormat.Short

        lblFin.Text = "Fin"
        lblFin.Location = New Point(270, 70)
        lblFin.AutoSize = True
        dtpFin.Location = New Point(350, 67)
        dtpFin.Size = New Size(130, 22)
        dtpFin.Format = DateTimePickerFormat.Short

        lblTipo.Text = "Tipo"
        lblTipo.Location = New Point(505, 70)
        lblTipo.AutoSize = True
        cboTipo.Location = New Point(550, 67)
        cboTipo.Size = New Size(260, 22)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' DisplayMember and ValueMember are set before DataSource so labels show from the start;
        ' the items stay TipoPermisoInfo objects, which TipoSeleccionado and EtiquetaTipo rely on.
        cboTipo.DisplayMember = "Etiqueta"
        cboTipo.ValueMember = "Codigo"
        cboTipo.DataSource = CargarTiposDisponibles()

        lblActa.Text = "Acta que lo respalda"
        lblActa.Location = New Point(15, 100)
        lblActa.AutoSize = True
        cboActa.Location = New Point(150, 97)
        cboActa.Size = New Size(660, 22)
        cboActa.DropDownStyle = ComboBoxStyle.DropDownList
        ' Starts disabled; ActualizarActasDisponibles enables it only for types that require a
        ' document.
        cboActa.Enabled = False

        lblGoce.Text = "Con goce de sueldo"
        lblGoce.Location = New Point(825, 70)
        lblGoce.AutoSize = True
        lblGoce.Font = New Font(lblGoce.Font, FontStyle.Bold)

        lblObservaciones.Text = "Observaciones"
        lblObservaciones.Location = New Point(24, 112)
        lblObservaciones.AutoSize = True
        txtObservaciones.Location = New Point(110, 109)
        txtObservaciones.Size = New Size(825, 22)
        txtObservaciones.MaxLength = 255

        lblFiltro.Text = "Ver"
        lblFiltro.Location = New Point(24, 154)
        lblFiltro.AutoSize = True
        cboFiltro.Location = New Point(110, 151)
        cboFiltro.Size = New Size(160, 22)
        cboFiltro.DropDownStyle = ComboBoxStyle.DropDownList
        cboFiltro.Items.AddRange(New Object() {"ACTIVOS", "CANCELADOS", "TODOS"})
        ' Selecting ACTIVOS here fires cboFiltro_SelectedIndexChanged before any branch is loaded;
        ' CargarPermisos returns early in that case, so no query runs yet.
        cboFiltro.SelectedIndex = 0

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(1085, 24)
        btnNuevo.Size = New Size(150, 30)
        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(1085, 64)
        btnGuardar.Size = New Size(150, 30)
        btnCancelar.Text = "Cancelar"
        btnCancelar.Location = New Point(1085, 104)
        btnCancelar.Size = New Size(150, 30)
        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Point(1085, 144)
        btnRefrescar.Size = New Size(150, 30)

        dgvPermisos.Location = New Point(24, 270)
        dgvPermisos.Size = New Size(1210, 390)
        dgvPermisos.AllowUserToAddRows = False
        dgvPermisos.AllowUserToDeleteRows = False
        dgvPermisos.ReadOnly = True
        dgvPermisos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvPermisos.MultiSelect = False
        dgvPermisos.RowHeadersVisible = False
        dgvPermisos.AutoGenerateColumns = False
        PrepararGrid()

        Me.Controls.AddRange(New Control() {
            lblSucursal, cboSucursal, btnNuevaSucursal, lblEmpleado, txtEmpleado, lblInicio, dtpInicio, lblFin, dtpFin,
            lblTipo, cboTipo, lblActa, cboActa, lblGoce, lblObservaciones, txtObservaciones, lblFiltro, cboFiltro, btnNuevo,
            btnGuardar, btnCancelar, btnRefrescar, dgvPermisos
        })
        ' Fills the pay label for whichever type the combo selected while binding.
        ActualizarEtiquetaGoce()
    End Sub

    ''' <summary>
    ''' Column names equal the SQL aliases of CargarPermisos, and ValorCelda and
    ''' dgvPermisos_SelectionChanged look cells up by these names, so renaming one means changing
    ''' the query and those lookups too. tipo_texto is not a query column; CargarPermisos adds it
    ''' after filling.
    ''' </summary>
    Private Sub PrepararGrid()
        dgvPermisos.Columns.Clear()
        AgregarColumna("id", "ID", 55)
        AgregarColumna("sucursal", "Sucursal", 130)
        AgregarColumna("empleado", "Empleado", 230)
        AgregarColumna("numero_empleado", "Numero", 70)
        AgregarColumna("fecha_inicio", "Inicio", 85)
        AgregarColumna("fecha_fin", "Fin", 85)
        AgregarColumna("dias", "Dias", 50)
        AgregarColumna("tipo_texto", "Tipo", 190)
        AgregarColumna("goce_texto", "Goce sueldo", 90)
        AgregarColumna("estado", "Estado", 90)
        AgregarColumna("motivo_cancelacion", "Motivo cancelacion", 190)
        AgregarColumna("observaciones", "Observaciones", 200)
    End Sub

    Private Sub AgregarColumna(nombre As String, titulo As String, ancho As Integer)
        Dim columna As New DataGridViewTextBoxColumn()
        columna.Name = nombre
        ' Name and DataPropertyName are the same string, so the grid binds the table column of
        ' that name and code can find the cell by it.
        columna.DataPropertyName = nombre
        columna.HeaderText = titulo
        columna.Width = ancho
        dgvPermisos.Columns.Add(columna)
    End Sub

    ''' <summary>
    ''' Delegates to modEstructuraTablas so permisos_empleados exists before the first query or
    ''' insert.
    ''' </summary>
    Private Sub AsegurarTabla()
        Using conexion As MySqlConnection = variables.ObtenerConexion()
            conexion.Open()
            modEstructuraTablas.AsegurarTabla(conexion, "permisos_empleados")
        End Using
    End Sub

    ''' <summary>
    ''' bitacora must exist because every save and cancel writes an audit row inside its
    ''' transaction.
    ''' </summary>
    Private Sub AsegurarTablaBitacora()
        Using conexion As MySqlConnection = variables.ObtenerConexion()
            conexion.Open()
            modEstructuraTablas.AsegurarTabla(conexion, "bitacora")
        End Using
    End Sub

    Private Sub CargarSucursales()
        Using conexion As MySqlConnection = variables.ObtenerConexion()
            conexion.Open()
            ' Only active branches (NULL activo counts as active), narrowed further by the
            ' session's branch filter on the id column, sorted by name.
            Dim sql As String = "SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 " & Sesion.FiltroSucursalSql("id") & " ORDER BY nombre"
            Using adaptador As New MySqlDataAdapter(sql, conexion)
                Dim tabla As New DataTable()
                adaptador.Fill(tabla)
                ' DataSource is assigned before ValueMember, so while binding SelectedValue can
                ' briefly be a DataRowView; IdSucursalSeleccionada and CargarPermisos check for
                ' that case.
                cboSucursal.DataSource = tabla
                cboSucursal.DisplayMember = "nombre"
                cboSucursal.ValueMember = "id"
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing is selected or when the combo is still mid-binding and yields a
    ''' DataRowView instead of the id.
    ''' </summary>
    Private Function IdSucursalSeleccionada() As Integer
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return 0
        Return CInt(cboSucursal.SelectedValue)
    End Function

    ''' <summary>
    ''' Falls back to the built-in TiposPermiso when the RH module is off, when the query throws, or
    ''' when it returns no active rows; otherwise only the catalog rows are offered, sorted by name.
    ''' </summary>
    Private Function CargarTiposDisponibles() As TipoPermisoInfo()
        If Not EmpresaConfiguracion.RhHabilitado() Then Return TiposPermiso

        Try
            Dim lista As New List(Of TipoPermisoInfo)()
            Using conexion As MySqlConnection = variables.ObtenerConexion()
                conexion.Open()
                Using cmd As New MySqlCommand("SELECT id, clave, nombre, con_goce_sueldo, IFNULL(requiere_documento,0) AS requiere_documento FROM rh_incidencia_tipos WHERE activo = 1 ORDER BY nombre", conexion)
                    Using lector As MySqlDataReader = cmd.ExecuteReader()
                        While lector.Read()
                            lista.Add(New TipoPermisoInfo With {
                                .Id = Convert.ToInt32(lector("id")),
                                .Codigo = lector("clave").ToString(),
                                .Etiqueta = lector("nombre").ToString(),
                                .ConGoceSueldo = Convert.ToInt32(lector("con_goce_sueldo")) = 1,
                                .RequiereDocumento = Convert.ToInt32(lector("requiere_documento")) = 1
                            })
                        End While
                    End Using
                End Using
            End Using
            If lista.Count > 0 Then Return lista.ToArray()
        Catch
            ' Sin tablas todavía — caemos al catálogo de respaldo.
        End Try
        Return TiposPermiso
    End Function

    ''' <summary>
    ''' Looks the code up in the current combo list first, then in the built-in list, and finally
    ''' returns the code itself. For example, a stored FALTA_SIN_GOCE shows as "Falta sin goce de
    ''' sueldo" even when the catalog lacks it, while an unknown code shows as written.
    ''' </summary>
    Private Function EtiquetaTipo(codigo As String) As String
        Dim lista As TipoPermisoInfo() = TryCast(cboTipo.DataSource, TipoPermisoInfo())
        If lista IsNot Nothing Then
            Dim enLista = lista.FirstOrDefault(Function(t) t.Codigo = codigo)
            If enLista IsNot Nothing Then Return enLista.Etiqueta
        End If
        Dim respaldo = TiposPermiso.FirstOrDefault(Function(t) t.Codigo = codigo)
        Return If(respaldo Is Nothing, codigo, respaldo.Etiqueta)
    End Function

    Private Sub CargarPermisos()
        Try
            ' Nothing is loaded without a real branch id, which also covers the calls made during
            ' form setup and branch binding.
            If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return
            Using conexion As MySqlConnection = variables.ObtenerConexion()
                conexion.Open()
                Dim filtroEstado As String = ""
                If cboFiltro.Text = "ACTIVOS" OrElse String.IsNullOrWhiteSpace(cboFiltro.Text) Then filtroEstado = " AND p.estado='ACTIVO'"
                If cboFiltro.Text = "CANCELADOS" Then filtroEstado = " AND p.estado='CANCELADO'"

                ' Only the selected branch is listed, and permits whose employee row is missing
                ' drop out because of the inner join. A NULL con_goce_sueldo shows as Si. Sorting
                ' by estado puts ACTIVO rows before CANCELADO ones, each group with the newest
                ' start date first.
                Dim sql As String = "SELECT p.id, s.nombre AS sucursal, TRIM(CONCAT(IFNULL(e.nombre,''),' ',IFNULL(e.apellido,''))) AS empleado, e.numero_empleado, p.fecha_inicio, p.fecha_fin, p.dias, p.tipo, CASE WHEN IFNULL(p.con_goce_sueldo,1)=1 THEN 'Si' ELSE 'No' END AS goce_texto, p.estado, IFNULL(p.motivo_cancelacion,'') AS motivo_cancelacion, IFNULL(p.observaciones,'') AS observaciones FROM permisos_empleados p INNER JOIN empleadosreal e ON e.id=p.id_empleado_real LEFT JOIN sucursales s ON s.id=p.id_sucursal WHERE p.id_sucursal=@sucursal " & filtroEstado & " ORDER BY p.estado, p.fecha_inicio DESC, empleado"
                Using adaptador As New MySqlDataAdapter(sql, conexion)
                    adaptador.SelectCommand.Parameters.Add("@sucursal", MySqlDbType.Int32).Value = CInt(cboSucursal.SelectedValue)
                    Dim tabla As New DataTable()
                    adaptador.Fill(tabla)
                    ' Added after Fill and filled row by row, translating each stored type code to
                    ' its label through EtiquetaTipo.
                    tabla.Columns.Add("tipo_texto", GetType(String))
                    For Each fila As DataRow In tabla.Rows
                        fila("tipo_texto") = EtiquetaTipo(fila("tipo").ToString())
                    Next
                    dgvPermisos.DataSource = tabla
                End Using
            End Using
            ' Re-evaluates the Cancel button against the freshly bound current row.
            ActualizarBotones()
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los permisos: " & ex.Message, "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets idSeleccionado, the dates to today, the type to the first entry and the observations;
    ''' the employee field, branch and grid are left as they are.
    ''' </summary>
    Private Sub LimpiarCaptura()
        idSeleccionado = 0
        dtpInicio.Value = Date.Today
        dtpFin.Value = Date.Today
        ' When the index actually changes, this raises cboTipo.SelectedIndexChanged, which also
        ' refreshes the supporting-record combo.
        If cboTipo.Items.Count > 0 Then cboTipo.SelectedIndex = 0
        txtObservaciones.Clear()
        ActualizarEtiquetaGoce()
        ActualizarBotones()
    End Sub

    ''' <summary>
    ''' Returns Nothing when no item is selected; the items are TipoPermisoInfo objects because the
    ''' DataSource is that array.
    ''' </summary>
    Private Function TipoSeleccionado() As TipoPermisoInfo
        Return TryCast(cboTipo.SelectedItem, TipoPermisoInfo)
    End Function

    ' El acta respalda al empleado en el asunto, así que se proponen sólo las suyas: las
    ' minutas y actas registradas a su nombre.
    Private Sub ActualizarActasDisponibles()
        ' Rebuilds cboActa from scratch on every call. It shows a placeholder line when the type
        ' needs no document, stays empty when no employee is chosen yet, and otherwise lists that
        ' employee's records from rh_minutas.
        Dim tipo = TipoSeleccionado()
        Dim requiereActa As Boolean = tipo IsNot Nothing AndAlso tipo.RequiereDocumento
        cboActa.Enabled = requiereActa
        lblActa.ForeColor = If(requiereActa, SystemColors.ControlText, SystemColors.GrayText)
        ' DataSource is cleared before Items.Clear because a bound ComboBox does not allow editing
        ' its Items collection.
        cboActa.DataSource = Nothing
        cboActa.Items.Clear()
        If Not requiereActa Then
            cboActa.Items.Add("(este tipo no requiere acta)")
            cboActa.SelectedIndex = 0
            Return
        End If
        ' With a document-requiring type but no employee, the combo stays enabled and empty, so
        ' ActaSeleccionadaId returns 0 and saving is blocked.
        If campoEmpleado.Id <= 0 Then Return
        Try
            Dim tabla As New DataTable()
            Using conexion As MySqlConnection = variables.ObtenerConexion()
                conexion.Open()
                modEstructuraTablas.AsegurarTabla(conexion, "rh_minutas")
                ' Labels combine the date as day/month/year, the type, the subject and whether the
                ' record is signed. Inactive records are excluded (NULL activo counts as active),
                ' newest first.
                Using adaptador As New MySqlDataAdapter("SELECT id, CONCAT(DATE_FORMAT(fecha,'%d/%m/%Y'), '  ', tipo, '  -  ', asunto, IF(firmada=1,'  [firmada]','  [SIN FIRMAR]')) AS etiqueta FROM rh_minutas WHERE id_empleado_real = @emp AND IFNULL(activo,1) = 1 ORDER BY fecha DESC, id DESC", conexion)
                    adaptador.SelectCommand.Parameters.AddWithValue("@emp", campoEmpleado.Id)
                    adaptador.Fill(tabla)
                End Using
            End Using
            ' A placeholder text replaces the empty list and tells the user where to create a
            ' record; being a plain item it gives no id, so saving still stops.
            If tabla.Rows.Count = 0 Then
                cboActa.Items.Add("(este empleado no tiene actas: levántala en Minutas y actas)")
                cboActa.SelectedIndex = 0
                Return
            End If
            cboActa.DisplayMember = "etiqueta"
            cboActa.ValueMember = "id"
            cboActa.DataSource = tabla
        Catch ex As Exception
            cboActa.Items.Clear()
            ' Shows the error text inside the combo instead of a message box; the placeholder
            ' leaves no selectable id.
            cboActa.Items.Add("(no fue posible leer las actas: " & ex.Message & ")")
            cboActa.SelectedIndex = 0
        End Try
    End Sub

    ''' <summary>
    ''' Yields 0 when the combo is disabled, holds a placeholder or is mid-binding, and any value
    ''' that is not an integer also gives 0. GuardarPermiso treats 0 as no record and stores NULL.
    ''' </summary>
    Private Function ActaSeleccionadaId() As Integer
        If Not cboActa.Enabled Then Return 0
        If cboActa.SelectedValue Is Nothing OrElse TypeOf cboActa.SelectedValue Is DataRowView Then Return 0
        Dim id As Integer
        If Integer.TryParse(cboActa.SelectedValue.ToString(), id) Then Return id
        Return 0
    End Function

    ''' <summary>
    ''' A second handler of cboTipo.SelectedIndexChanged alongside cboTipo_SelectedIndexChanged;
    ''' both run on every type change, one for the record combo and one for the pay label.
    ''' </summary>
    Private Sub cboActa_Refrescar(sender As Object, e As EventArgs) Handles cboTipo.SelectedIndexChanged
        ActualizarActasDisponibles()
    End Sub

    ' Lo llama el campo del empleado: ya tiene empleado, ya se puede proponer su acta.
    Private Sub RefrescarActa()
        ActualizarActasDisponibles()
    End Sub

    Private Sub ActualizarEtiquetaGoce()
        Dim tipo As TipoPermisoInfo = TipoSeleccionado()
        If tipo Is Nothing Then
            lblGoce.Text = ""
            Return
        End If
        lblGoce.Text = "Con goce de sueldo: " & If(tipo.ConGoceSueldo, "SI (no descuenta)", "NO (descuenta el dia)")
        ' Green for paid, red for unpaid.
        lblGoce.ForeColor = If(tipo.ConGoceSueldo, Color.FromArgb(30, 120, 30), Color.FromArgb(160, 40, 20))
    End Sub

    ''' <summary>
    ''' Checks run in order: employee, type, date range, then supporting record. The first that
    ''' fails shows a message and nothing is written.
    ''' </summary>
    Private Sub GuardarPermiso()
        If campoEmpleado.Id <= 0 Then
            MessageBox.Show("Selecciona un empleado.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim tipo As TipoPermisoInfo = TipoSeleccionado()
        If tipo Is Nothing Then
            MessageBox.Show("Selecciona el tipo de permiso.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If dtpInicio.Value.Date > dtpFin.Value.Date Then
            MessageBox.Show("La fecha inicial no puede ser mayor a la fecha final.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim idMinuta As Integer = ActaSeleccionadaId()
        ' Only catalog types can require a record, since fallback entries leave RequiereDocumento
        ' False.
        If tipo.RequiereDocumento AndAlso idMinuta = 0 Then
            MessageBox.Show("El tipo '" & tipo.Etiqueta & "' exige un acta o minuta que lo respalde, y no hay ninguna seleccionada." & Environment.NewLine & Environment.NewLine &
                            "Levántala primero en Recursos Humanos → Minutas y actas (con su escaneo firmado si ya se firmó) y vuelve aquí a elegirla." & Environment.NewLine & Environment.NewLine &
                            "Es a propósito: una sanción sin documento que la respalde es la que no se puede sostener después.",
                            "Falta el acta que lo respalda", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Both ends count: the 3rd to the 5th gives TotalDays 2, plus 1 = 3 days, and equal dates
        ' give 1.
        Dim dias As Integer = CInt((dtpFin.Value.Date - dtpInicio.Value.Date).TotalDays) + 1

        Try
            Using conexion As MySqlConnection = variables.ObtenerConexion()
                conexion.Open()
                ' The insert, the id lookup and the audit row share one transaction. If any step
                ' throws, the transaction is disposed without Commit and rolled back, so no permit
                ' exists without its bitacora entry.
                Using transaccion As MySqlTransaction = conexion.BeginTransaction()
                    Dim sqlInsert As String = "INSERT INTO permisos_empleados(id_empleado_real, id_sucursal, tipo, id_tipo_incidencia, id_minuta, con_goce_sueldo, fecha_inicio, fecha_fin, dias, estado, observaciones, usuario_id, usuario) VALUES(@empleado, @sucursal, @tipo, @idTipo, @idMinuta, @goce, @inicio, @fin, @dias, 'ACTIVO', @observaciones, @usuario_id, @usuario)"
                    Dim idInsertado As Integer
                    Using cmd As New MySqlCommand(sqlInsert, conexion, transaccion)
                        cmd.Parameters.Add("@empleado", MySqlDbType.Int32).Value = campoEmpleado.Id
                        cmd.Parameters.Add("@sucursal", MySqlDbType.Int32).Value = CInt(cboSucursal.SelectedValue)
                        cmd.Parameters.Add("@tipo", MySqlDbType.VarChar).Value = tipo.Codigo
                        ' Fallback types have Id 0 and are stored with a NULL id_tipo_incidencia,
                        ' keeping only the code.
                        cmd.Parameters.Add("@idTipo", MySqlDbType.Int32).Value = If(tipo.Id > 0, CType(tipo.Id, Object), DBNull.Value)
                        cmd.Parameters.Add("@idMinuta", MySqlDbType.Int32).Value = If(idMinuta > 0, CType(idMinuta, Object), DBNull.Value)
                        cmd.Parameters.Add("@goce", MySqlDbType.Int32).Value = If(tipo.ConGoceSueldo, 1, 0)
                        cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                        cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                        cmd.Parameters.Add("@dias", MySqlDbType.Int32).Value = dias
                        ' Blank observations are stored as NULL; others are trimmed.
                        cmd.Parameters.Add("@observaciones", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(txtObservaciones.Text), CType(DBNull.Value, Object), CType(txtObservaciones.Text.Trim(), Object))
                        ' Without a logged-in user id the column gets NULL, and the name falls
                        ' back to an empty string.
                        cmd.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
                        cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' LAST_INSERT_ID is per connection, so it must run on this same connection
                    ' right after the insert to get the new permit's id for the audit row.
                    idInsertado = CInt(New MySqlCommand("SELECT LAST_INSERT_ID()", conexion, transaccion).ExecuteScalar())
                    RegistrarBitacora(conexion, transaccion, "REGISTRAR_PERMISO", idInsertado, "Registro de permiso. Empleado: " & txtEmpleado.Text & ", tipo: " & tipo.Etiqueta & ", periodo: " & dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy") & " (" & dias & " dia(s))")
                    transaccion.Commit()
                End Using
            End Using
            ' The reload happens only after Commit, so the grid shows the new row; LimpiarCaptura
            ' then resets the form for the next capture.
            CargarPermisos()
            LimpiarCaptura()
            MessageBox.Show("Permiso registrado (" & dias & " dia(s)).", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el permiso: " & ex.Message, "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Acts on idSeleccionado. InputBox returns an empty string when dismissed, so the blank check
    ''' also covers pressing Cancel.
    ''' </summary>
    Private Sub CancelarPermiso()
        If idSeleccionado <= 0 Then Return
        Dim motivo As String = InputBox("Motivo de cancelacion:", "Cancelar permiso")
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Captura el motivo para cancelar.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Using conexion As MySqlConnection = variables.ObtenerConexion()
                conexion.Open()
                Using transaccion As MySqlTransaction = conexion.BeginTransaction()
                    ' estado='ACTIVO' in the WHERE makes an already cancelled permit, including
                    ' one cancelled meanwhile from elsewhere, match no rows.
                    Using cmd As New MySqlCommand("UPDATE permisos_empleados SET estado='CANCELADO', motivo_cancelacion=@motivo, updated_at=NOW() WHERE id=@id AND estado='ACTIVO'", conexion, transaccion)
                        cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idSeleccionado
                        cmd.Parameters.Add("@motivo", MySqlDbType.VarChar).Value = motivo.Trim()
                        ' Zero affected rows means the permit was not active; the transaction is
                        ' rolled back and no audit row is written.
                        If cmd.ExecuteNonQuery() = 0 Then
                            MessageBox.Show("Solo se pueden cancelar permisos activos.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            transaccion.Rollback()
                            Return
                        End If
                    End Using
                    RegistrarBitacora(conexion, transaccion, "CANCELAR_PERMISO", idSeleccionado, "Cancelacion de permiso. Motivo: " & motivo)
                    transaccion.Commit()
                End Using
            End Using
            CargarPermisos()
            MessageBox.Show("Permiso cancelado.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo cancelar el permiso: " & ex.Message, "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the caller's connection and transaction so the audit row commits or rolls back with
    ''' the change it describes; tabla is always permisos_empleados.
    ''' </summary>
    Private Sub RegistrarBitacora(cn As MySqlConnection, tx As MySqlTransaction, accion As String, registroId As Integer, descripcion As String)
        Using cmd As New MySqlCommand("INSERT INTO bitacora(usuario_id, usuario, accion, tabla, registro_id, descripcion) VALUES(@usuario_id, @usuario, @accion, 'permisos_empleados', @registro_id, @descripcion)", cn, tx)
            cmd.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
            cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
            cmd.Parameters.Add("@accion", MySqlDbType.VarChar).Value = accion
            cmd.Parameters.Add("@registro_id", MySqlDbType.Int32).Value = registroId
            cmd.Parameters.Add("@descripcion", MySqlDbType.Text).Value = descripcion
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Cancel is enabled only when a permit id is held and the current grid row's estado is ACTIVO,
    ''' compared ignoring case.
    ''' </summary>
    Private Sub ActualizarBotones()
        Dim activo As Boolean = False
        If dgvPermisos.CurrentRow IsNot Nothing Then activo = String.Equals(ValorCelda("estado"), "ACTIVO", StringComparison.OrdinalIgnoreCase)
        btnCancelar.Enabled = If(idSeleccionado <= 0, False, activo)
    End Sub

    ''' <summary>
    ''' Returns an empty string when there is no current row, the column is missing, or the cell is
    ''' NULL.
    ''' </summary>
    Private Function ValorCelda(nombreColumna As String) As String
        If dgvPermisos.CurrentRow Is Nothing OrElse Not dgvPermisos.Columns.Contains(nombreColumna) Then Return ""
        Dim valor = dgvPermisos.CurrentRow.Cells(nombreColumna).Value
        Return If(valor Is Nothing OrElse IsDBNull(valor), "", valor.ToString())
    End Function

    ''' <summary>
    ''' A new branch clears the chosen employee and reloads the list for that branch.
    ''' </summary>
    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        campoEmpleado.Limpiar()
        CargarPermisos()
    End Sub

    Private Sub cboFiltro_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFiltro.SelectedIndexChanged
        CargarPermisos()
    End Sub

    Private Sub cboTipo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTipo.SelectedIndexChanged
        ActualizarEtiquetaGoce()
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarCaptura()
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        GuardarPermiso()
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        CancelarPermiso()
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        CargarPermisos()
    End Sub

    Private Sub dgvPermisos_SelectionChanged(sender As Object, e As EventArgs) Handles dgvPermisos.SelectionChanged
        ' No current row or an empty id cell resets the selection to 0, which disables Cancel.
        If dgvPermisos.CurrentRow Is Nothing OrElse dgvPermisos.CurrentRow.Cells("id").Value Is Nothing Then
            idSeleccionado = 0
        Else
            idSeleccionado = CInt(dgvPermisos.CurrentRow.Cells("id").Value)
        End If
        ActualizarBotones()
    End Sub
End Class
