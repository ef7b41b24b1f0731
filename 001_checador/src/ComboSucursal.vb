' Fills a branch combo from the sucursales table, narrowed by Sesion.FiltroSucursalSql, and puts a
' "Todas" entry with id 0 at the top. It then turns the selection into a SQL clause and a matching
' parameter. FiltroSql and AgregarParametro both test IdSeleccionado > 0, so they must be called
' on the same combo state for the placeholder and its value to agree. BuscarEmpleadoForm queries
' empleadosreal by text or number, by active state, by an optional branch and by the role filter,
' and hands back the chosen row's id. BuscarEnListaForm filters a caller's DataTable in memory
' through a DataView RowFilter and returns the id column of the chosen row.
Imports MySql.Data.MySqlClient

''' <summary>
''' Manejo centralizado del combo de Sucursal de los formularios de reporte. El combo
''' lista las sucursales activas permitidas al rol y antepone la opcion "Todas"; un
''' id &lt;= 0 significa consulta global. Estas funciones llenan el combo y arman el
''' filtro SQL por sucursal.
''' </summary>
Public Module modComboSucursal

    ''' <summary>Id que representa "Todas las sucursales".</summary>
    Public Const TodasLasSucursales As Integer = 0

    ''' <summary>
    ''' Llena el combo con las sucursales no bajas del rol, antepone la opcion "Todas",
    ''' y selecciona "Todas" (arrancarEnTodas=True, por defecto) o la sucursal por
    ''' defecto de la sesion. Devuelve la tabla cargada (o un DataTable vacio si falla).
    ''' </summary>
    Public Function CargarConTodas(cbo As ComboBox, Optional arrancarEnTodas As Boolean = True) As DataTable
        ' The table is created before the Try so that the failure path can return it empty. In
        ' that case the combo keeps its old DataSource, because the binding lines below are never
        ' reached.
        Dim dt As New DataTable()
        Try
            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()
                ' Rows with a NULL activo count as active. The role filter sits directly before
                ' ORDER BY with no space added, so its text must be empty or end in a space.
                Dim sql As String = "SELECT id, nombre, orden_importancia FROM sucursales " &
                                    "WHERE IFNULL(activo,1) = 1 " & Sesion.FiltroSucursalSql("id") &
                                    "ORDER BY nombre"
                Using da As New MySqlDataAdapter(sql, con)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar sucursales: " & ex.Message, "Sucursales", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return dt
        End Try

        ' The default is worked out before "Todas" is inserted, so SucursalDefault only sees real
        ' branch rows.
        Dim idSeleccionar As Integer = If(arrancarEnTodas, TodasLasSucursales, Sesion.SucursalDefault(dt))

        ' InsertAt(0) keeps "Todas" first whatever ORDER BY nombre returned. orden_importancia is
        ' null for it because it is not a real branch.
        Dim fila As DataRow = dt.NewRow()
        fila("id") = TodasLasSucursales
        fila("nombre") = "Todas"
        fila("orden_importancia") = DBNull.Value
        dt.Rows.InsertAt(fila, 0)

        ' DisplayMember and ValueMember are set before DataSource, and SelectedValue after it.
        ' SelectedValue can only match an id once the list is bound.
        cbo.DisplayMember = "nombre"
        cbo.ValueMember = "id"
        cbo.DataSource = dt
        cbo.SelectedValue = idSeleccionar
        Return dt
    End Function

    ''' <summary>Id elegido; 0 si esta en "Todas" o vacio.</summary>
    Public Function IdSeleccionado(cbo As ComboBox) As Integer
        If cbo.SelectedIndex = -1 OrElse cbo.SelectedValue Is Nothing Then Return TodasLasSucursales
        ' While binding is incomplete, SelectedValue can be the whole DataRowView rather than the
        ' id. That case is read as "Todas".
        If TypeOf cbo.SelectedValue Is DataRowView Then Return TodasLasSucursales
        Dim valor As Integer = 0
        ' Text that does not parse leaves valor at 0, which means "Todas". A SelectedValue of 7
        ' becomes "7" and then 7.
        Integer.TryParse(cbo.SelectedValue.ToString(), valor)
        Return valor
    End Function

    ''' <summary>
    ''' Clausula SQL para el historial: respeta el filtro por sucursal del rol
    ''' (Sesion.FiltroSucursalSql) y la restringe al id elegido si no es "Todas".
    ''' El parametro @sucursalFiltro (entero) se agrega con AgregarParametro.
    ''' </summary>
    Public Function FiltroSql(cbo As ComboBox, campoSucursal As String, Optional parametro As String = "@sucursalFiltro") As String
        ' The role filter always applies; a chosen branch only narrows it further.
        Dim clausula As String = Sesion.FiltroSucursalSql(campoSucursal)
        ' With campoSucursal "h.id_sucursal" and branch 3 selected, this appends " AND
        ' h.id_sucursal = @sucursalFiltro ". With "Todas" selected, only the role filter is
        ' returned, and AgregarParametro adds nothing.
        If IdSeleccionado(cbo) > 0 Then
            ' campoSucursal goes into the SQL text as is, so callers pass a column name here and
            ' never user input.
            clausula &= " AND " & campoSucursal & " = " & parametro & " "
        End If
        Return clausula
    End Function

    ''' <summary>Agrega el parametro de sucursal elegida (solo cuando IdSeleccionado > 0).</summary>
    Public Sub AgregarParametro(cmd As MySqlCommand, cbo As ComboBox, Optional parametro As String = "@sucursalFiltro")
        Dim idSucursal As Integer = IdSeleccionado(cbo)
        If idSucursal > 0 Then
            cmd.Parameters.AddWithValue(parametro, idSucursal)
        End If
    End Sub

    ''' <summary>
    ''' Hace que el combo sea coherente con la sucursal real del empleado elegido: si
    ''' su sucursal existe en el combo y no coincide con lo mostrado, la selecciona;
    ''' si ya coincide o no puede ser, no altera nada. Devuelve True solo cuando
    ''' cambia la seleccion.
    ''' </summary>
    Public Function SeguirAlEmpleado(cbo As ComboBox, idEmpleado As Integer) As Boolean
        If cbo Is Nothing OrElse idEmpleado <= 0 Then Return False
        ' A lookup failure comes back as 0, which the next line turns into a False return.
        Dim idSucEmpleado As Integer = SucursalDelEmpleado(idEmpleado)
        If idSucEmpleado <= 0 OrElse IdSeleccionado(cbo) = idSucEmpleado Then Return False

        ' This only works when the combo is bound to a DataTable with an id column, as
        ' CargarConTodas leaves it.
        Dim dt As DataTable = TryCast(cbo.DataSource, DataTable)
        If dt Is Nothing OrElse Not dt.Columns.Contains("id") Then Return False
        ' The invariant culture keeps the id as plain digits in the Select expression. If the
        ' employee's branch is not in the list (inactive, or outside the role), nothing changes.
        If dt.Select("id = " & idSucEmpleado.ToString(System.Globalization.CultureInfo.InvariantCulture)).Length = 0 Then Return False

        cbo.SelectedValue = idSucEmpleado
        ' The result is compared after assignment, so True means the combo really accepted the new
        ' value.
        Return IdSeleccionado(cbo) = idSucEmpleado
    End Function

    ''' <summary>
    ''' Returns the employee's id_sucursal. It returns 0 when the employee is missing, has no
    ''' branch, or when any exception occurs; exceptions are swallowed without a message.
    ''' </summary>
    Private Function SucursalDelEmpleado(idEmpleado As Integer) As Integer
        Try
            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()
                Using cmd As New MySqlCommand("SELECT IFNULL(id_sucursal,0) FROM empleadosreal WHERE id=@id LIMIT 1", con)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleado
                    Dim objeto As Object = cmd.ExecuteScalar()
                    If objeto IsNot Nothing AndAlso Not IsDBNull(objeto) Then Return Convert.ToInt32(objeto)
                End Using
            End Using
        Catch
        End Try
        Return 0
    End Function

End Module

''' <summary>
''' Buscador de empleados filtrado al rol (Sesion.FiltroSucursalSql): solo muestra
''' los de las sucursales permitidas.
''' Mismo esquema que BuscarEnListaForm/IFormBusqueda (SelectedId).
''' </summary>
Public Class BuscarEmpleadoForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly chkBajas As New CheckBox() With {.Text = "Ver también los dados de baja"}
    Private ReadOnly chkSoloSucursal As New CheckBox() With {.Text = "Sólo la sucursal activa", .Checked = True}
    Private ReadOnly lblConteo As New Label()
    ''' <summary>
    ''' Branch given to the constructor. A value of 0 or less means no branch limit and keeps
    ''' chkSoloSucursal hidden.
    ''' </summary>
    Private ReadOnly idSucursal As Integer

    Public Property SelectedEmpleadoId As Integer

    Public Property SelectedEmpleadoEtiqueta As String = ""

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedEmpleadoId
        End Get
    End Property

    ''' <summary>
    ''' Construir must run before Buscar, because Buscar reads the grid columns and both check
    ''' boxes. The initial filter text is set first so the first search uses it.
    ''' </summary>
    Public Sub New(Optional filtroInicial As String = "", Optional sucursal As Integer = 0)
        idSucursal = sucursal
        Text = "Buscar empleado"
        Width = 760
        Height = 520
        StartPosition = FormStartPosition.CenterParent
        Construir()
        txtFiltro.Text = filtroInicial
        Buscar()
    End Sub

    ''' <summary>Abre el buscador y devuelve el empleado elegido (Id) o 0 si cancela.</summary>
    Public Shared Function Elegir(propietario As IWin32Window, ByRef etiqueta As String, Optional sucursal As Integer = 0) As Integer
        Using frm As New BuscarEmpleadoForm("", sucursal)
            ' An OK result with no id set is treated like a cancel. etiqueta is only written on
            ' success, so otherwise it keeps the caller's value.
            If frm.ShowDialog(propietario) <> DialogResult.OK OrElse frm.SelectedEmpleadoId = 0 Then
                Return 0
            End If
            etiqueta = frm.SelectedEmpleadoEtiqueta
            Return frm.SelectedEmpleadoId
        End Using
    End Function

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Buscar (nombre, apellido o número de empleado)", .Left = 20, .Top = 18, .Width = 400, .AutoSize = True})
        txtFiltro.SetBounds(20, 42, 520, 26)
        Controls.Add(txtFiltro)
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btn As New Button() With {.Text = "Seleccionar", .Left = 645, .Top = 40, .Width = 90}
        Controls.Add(btn)
        AddHandler btn.Click, AddressOf Seleccionar

        chkBajas.SetBounds(20, 74, 230, 22)
        Controls.Add(chkBajas)
        AddHandler chkBajas.CheckedChanged, Sub() Buscar()

        chkSoloSucursal.SetBounds(258, 74, 190, 22)
        ' SucursalAcotada reads this visibility to decide whether the check box counts at all.
        chkSoloSucursal.Visible = idSucursal > 0
        Controls.Add(chkSoloSucursal)
        AddHandler chkSoloSucursal.CheckedChanged, Sub() Buscar()

        lblConteo.SetBounds(460, 76, 275, 20)
        Controls.Add(lblConteo)

        grid.SetBounds(20, 102, 715, 353)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' With auto-generation off, the loop below sets each column's DataPropertyName to its own
        ' name. The grid then binds by name to the same-named columns Consultar builds, so
        ' renaming one side breaks the binding.
        grid.AutoGenerateColumns = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grid.Columns.Add("id", "ID")
        grid.Columns("id").Width = 60
        ' The id column is hidden but still read by Seleccionar.
        grid.Columns("id").Visible = False
        grid.Columns.Add("nombre_completo", "Nombre completo")
        grid.Columns("nombre_completo").Width = 260
        grid.Columns.Add("numero_empleado", "Número")
        grid.Columns("numero_empleado").Width = 90
        grid.Columns.Add("puesto", "Puesto")
        grid.Columns("puesto").Width = 140
        grid.Columns.Add("sucursal", "Sucursal")
        grid.Columns("sucursal").Width = 140
        grid.Columns.Add("estado", "Estado")
        grid.Columns("estado").Width = 70
        grid.Columns("estado").Visible = False
        For Each col As DataGridViewColumn In grid.Columns
            col.DataPropertyName = col.Name
        Next
        Controls.Add(grid)

        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' RowIndex -1 is the header row, so double-clicking a
                                             ' header selects nothing.
                                             If e.RowIndex >= 0 Then Seleccionar(s, e)
                                         End Sub
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub
        ' AcceptButton makes Enter anywhere on the form run Seleccionar.
        AcceptButton = btn
    End Sub

    Private Sub Buscar()
        grid.DataSource = Consultar(txtFiltro.Text, SucursalAcotada(), chkBajas.Checked)
        ' Estado is only useful when inactive rows can appear. Sucursal is hidden when results are
        ' limited to one branch, because every row would show the same name.
        grid.Columns("estado").Visible = chkBajas.Checked
        grid.Columns("sucursal").Visible = (SucursalAcotada() = 0)
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
        ' For example, "Mostrando: 12  sólo activos, una sucursal".
        lblConteo.Text = "Mostrando: " & grid.Rows.Count & If(chkBajas.Checked, "  con bajas", "  sólo activos") &
                         If(SucursalAcotada() > 0, ", una sucursal", ", todas las sucursales")
    End Sub

    ''' <summary>Sucursal que acota la busqueda: la activa si el filtro la pide; todas (0, pero ya acotadas al rol) si no.</summary>
    Private Function SucursalAcotada() As Integer
        ' With idSucursal 5, the result is 5 when the box is checked and 0 when it is unchecked.
        ' Before the form is shown, Visible reads False, so this returns idSucursal, which matches
        ' the box's default Checked state.
        If chkSoloSucursal.Visible AndAlso Not chkSoloSucursal.Checked Then Return 0
        Return idSucursal
    End Function

    ''' <summary>
    ''' The output columns are defined up front, so the caller gets the grid's shape even with no
    ''' rows or a failed query.
    ''' </summary>
    Public Shared Function Consultar(filtro As String, sucursal As Integer, Optional incluirBajas As Boolean = False) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre_completo", GetType(String))
        dt.Columns.Add("numero_empleado", GetType(String))
        dt.Columns.Add("puesto", GetType(String))
        dt.Columns.Add("sucursal", GetType(String))
        dt.Columns.Add("estado", GetType(String))

        Dim texto As String = If(filtro, "").Trim()
        Dim idBusqueda As Integer = 0
        ' Text "42" searches numero_empleado LIKE '%42%' or an exact id of 42. Text "Ana" searches
        ' name, surname and number with LIKE.
        Dim esNumero As Boolean = (texto <> "" AndAlso Integer.TryParse(texto, idBusqueda))

        Try
            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()
                Dim sql As String =
                    "SELECT e.id, CONCAT(e.nombre, ' ', IFNULL(e.apellido,'')) AS nombre_completo, " &
                    "IFNULL(e.numero_empleado,'') AS numero_empleado, " &
                    "IFNULL(p.descripcion, IFNULL(e.puesto,'')) AS puesto, " &
                    "IFNULL(s.nombre,'') AS sucursal, " &
                    "IF(IFNULL(e.activo,1) = 1, 'Activo', 'Baja') AS estado " &
                    "FROM empleadosreal e " &
                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                    "LEFT JOIN puestos_empleado p ON p.id = e.id_puesto " &
                    "WHERE 1 = 1 "
                ' Rows with a NULL activo count as active here as well.
                If Not incluirBajas Then sql &= "AND IFNULL(e.activo,1) = 1 "
                If texto <> "" Then
                    If esNumero Then
                        sql &= "AND (e.numero_empleado LIKE @texto OR e.id = @idBusqueda) "
                    Else
                        sql &= "AND (e.nombre LIKE @texto OR e.apellido LIKE @texto OR e.numero_empleado LIKE @texto) "
                    End If
                End If
                If sucursal > 0 Then sql &= "AND e.id_sucursal = @suc "
                ' The optional branch condition and the role filter are both ANDed. The role text
                ' must leave a trailing space before ORDER BY.
                sql &= Sesion.FiltroSucursalSql("e.id_sucursal") &
                       "ORDER BY e.nombre, e.apellido"

                Using cmd As New MySqlCommand(sql, con)
                    If sucursal > 0 Then
                        cmd.Parameters.AddWithValue("@suc", sucursal)
                    End If
                    If texto <> "" Then
                        cmd.Parameters.AddWithValue("@texto", "%" & texto & "%")
                        If esNumero Then
                            cmd.Parameters.AddWithValue("@idBusqueda", idBusqueda)
                        End If
                    End If
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            ' Trim removes the trailing space CONCAT leaves when apellido is NULL,
                            ' for example "Ana " becomes "Ana".
                            dt.Rows.Add(dr("id"), dr("nombre_completo").ToString().Trim(),
                                        dr("numero_empleado").ToString(), dr("puesto").ToString(),
                                        dr("sucursal").ToString(), dr("estado").ToString())
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' After an error, the table returned holds whatever rows were read before it, which
            ' may be none.
            MessageBox.Show("Error al buscar empleados: " & ex.Message, "Buscar empleado", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return dt
    End Function

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedEmpleadoId = CInt(grid.CurrentRow.Cells("id").Value)
        ' The label is the number, " - ", then the full name. A null number gives an empty string
        ' before the dash.
        SelectedEmpleadoEtiqueta = grid.CurrentRow.Cells("numero_empleado").Value?.ToString() & " - " & grid.CurrentRow.Cells("nombre_completo").Value.ToString()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class

''' <summary>
''' A generic picker over a caller's DataTable. It shows every column, filters on columnaTexto, and
''' returns the value of columnaId through SelectedId.
''' </summary>
Public Class BuscarEnListaForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblConteo As New Label()
    ''' <summary>
    ''' The DataView wraps the caller's table, so filtering changes only what the grid shows, not
    ''' the rows in datos.
    ''' </summary>
    Private ReadOnly vista As DataView
    Private ReadOnly columnaId As String
    Private ReadOnly columnaTexto As String

    Public Property SelectedId As Integer Implements IFormBusqueda.SelectedId

    Public Sub New(titulo As String, datos As DataTable, colId As String, colTexto As String)
        columnaId = colId
        columnaTexto = colTexto
        vista = New DataView(datos)

        Text = titulo
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(520, 400)
        MinimizeBox = False
        MaximizeBox = False
        ' KeyPreview lets the form's KeyDown handler see Escape while focus is in the text box or
        ' the grid.
        KeyPreview = True

        txtFiltro.Location = New Point(12, 12)
        txtFiltro.Width = 496
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        grid.Location = New Point(12, 44)
        grid.Size = New Size(496, 320)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.DataSource = vista

        lblConteo.Location = New Point(12, 372)
        lblConteo.AutoSize = True
        lblConteo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left

        Controls.AddRange(New Control() {txtFiltro, grid, lblConteo})

        AddHandler txtFiltro.TextChanged, Sub() Filtrar()
        ' Down moves focus into the grid so the arrow keys walk the rows. Enter chooses the
        ' current row, and SuppressKeyPress stops the key going further.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Down AndAlso grid.Rows.Count > 0 Then
                                              grid.Focus()
                                              e.Handled = True
                                          End If
                                          If e.KeyCode = Keys.Enter Then
                                              Elegir()
                                              e.SuppressKeyPress = True
                                          End If
                                      End Sub

        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             If e.RowIndex >= 0 Then Elegir()
                                         End Sub
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then
                                         Elegir()
                                         e.SuppressKeyPress = True
                                     End If
                                 End Sub
        AddHandler Me.KeyDown, Sub(s, e)
                                   ' Setting DialogResult on a modal dialog closes it.
                                   If e.KeyCode = Keys.Escape Then DialogResult = DialogResult.Cancel
                               End Sub
        ' Column hiding waits for Load, once the bound columns exist. Filtrar runs here so the
        ' count label is filled before any typing.
        AddHandler Load, Sub()
                             TemaVisual.AplicarTema(Me)
                             If grid.Columns.Contains(columnaId) Then grid.Columns(columnaId).Visible = False
                             Filtrar()
                             txtFiltro.Focus()
                         End Sub
    End Sub

    Private Sub Filtrar()
        Dim texto As String = txtFiltro.Text.Trim()
        ' Quotes are doubled for the filter literal, and [, % and * are bracketed so they match
        ' literally. "[" is replaced first so the brackets added afterwards are not escaped again.
        ' For example, "50%" becomes "50[%]".
        Dim seguro As String = texto.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        ' CONVERT lets numeric columns match typed text too. An empty filter string removes the
        ' filter.
        vista.RowFilter = If(seguro = "", "", $"CONVERT([{columnaTexto}], 'System.String') LIKE '%{seguro}%'")
        ' When filtered, the label shows matches out of the total, for example "Mostrando: 3 de
        ' 40".
        lblConteo.Text = If(seguro = "", $"Mostrando: {vista.Count}", $"Mostrando: {vista.Count} de {vista.Table.Rows.Count}")
    End Sub

    Private Sub Elegir()
        If grid.CurrentRow Is Nothing Then Return
        ' Rows come from the DataView, so DataBoundItem is a DataRowView.
        Dim fila As DataRowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing Then Return
        SelectedId = Convert.ToInt32(fila(columnaId))
        ' Setting DialogResult closes the modal form. The caller then reads SelectedId through
        ' IFormBusqueda.
        DialogResult = DialogResult.OK
    End Sub

End Class
