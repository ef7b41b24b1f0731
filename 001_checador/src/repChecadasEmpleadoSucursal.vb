Imports MySql.Data.MySqlClient

''' <summary>Checadas de un empleado en una sucursal dentro de un rango de fechas.</summary>
Public Class repChecadasEmpleadoSucursal
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
    Private ReadOnly cboEmpleado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 280}
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Private ReadOnly btnConsultar As New Button() With {.Text = "Consultar", .Width = 100}
    Private ReadOnly btnImprimir As New Button() With {.Text = "Imprimir", .Width = 100}
    Friend ReadOnly dgvChecadas As New DataGridView()
    Private ReadOnly lblResumen As New Label() With {.AutoSize = True}
    ''' <summary>
    ''' Holds the branch and employee chosen before the form opens. PrecargarFiltros sets it, and
    ''' OnLoad uses it to pick both combos and run the query at once. Nothing means the form opens
    ''' normally.
    ''' </summary>
    Private precarga As (Sucursal As Integer, Empleado As Integer)? = Nothing

    ''' <summary>Deja elegidos sucursal, empleado y rango; al abrir se consulta de inmediato.</summary>
    Public Sub PrecargarFiltros(idSucursal As Integer, idEmpleado As Integer, desde As Date, hasta As Date)
        precarga = (idSucursal, idEmpleado)
        ' The pickers already exist when this runs, so the dates can be set here. OnLoad only
        ' overwrites dtpDesde when nothing was preloaded, so this range survives the load.
        dtpDesde.Value = desde.Date : dtpHasta.Value = hasta.Date
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        Text = "Checadas por empleado" : ClientSize = New Size(900, 600)
        ' Without a preload, the range runs from seven days back up to the dtpHasta default, which
        ' is the current date.
        If precarga Is Nothing Then dtpDesde.Value = Date.Today.AddDays(-7)
        Dim barra As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(8)}
        barra.Controls.AddRange({New Label() With {.Text = "Sucursal", .AutoSize = True}, cboSucursal,
                                 New Label() With {.Text = "Empleado", .AutoSize = True}, cboEmpleado,
                                 New Label() With {.Text = "Del", .AutoSize = True}, dtpDesde,
                                 New Label() With {.Text = "al", .AutoSize = True}, dtpHasta, btnConsultar, btnImprimir, lblResumen})
        dgvChecadas.Dock = DockStyle.Fill : dgvChecadas.ReadOnly = True : dgvChecadas.AllowUserToAddRows = False : dgvChecadas.RowHeadersVisible = False
        Controls.Add(dgvChecadas) : Controls.Add(barra)
        cboSucursal.DisplayMember = "nombre" : cboSucursal.ValueMember = "id"
        ' Tabla always binds @s, @e, @d and @h, and this query simply ignores them. The branch id
        ' of 0 is unused here.
        cboSucursal.DataSource = Tabla("SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 ORDER BY nombre", 0)
        AddHandler cboSucursal.SelectedIndexChanged, Sub() CargarEmpleados()
        AddHandler btnConsultar.Click, Sub() Consultar()
        AddHandler btnImprimir.Click, Sub() ReporteEncabezado.ImprimirDataGridView(dgvChecadas, "Checadas por empleado", False,
            cboEmpleado.Text & "  |  " & cboSucursal.Text & "  |  " & dtpDesde.Value.ToString("dd/MM/yyyy") & " al " & dtpHasta.Value.ToString("dd/MM/yyyy"))
        ' The branch has to be chosen before CargarEmpleados so the employee list is filtered by
        ' it. The SelectedIndexChanged handler is already attached, so this assignment can trigger
        ' one extra CargarEmpleados before the explicit call below.
        If precarga IsNot Nothing Then cboSucursal.SelectedValue = precarga.Value.Sucursal
        CargarEmpleados()
        If precarga IsNot Nothing Then
            ' Reloading the employees replaces the combo's DataSource, so the employee can only be
            ' selected after that reload.
            cboEmpleado.SelectedValue = precarga.Value.Empleado
            Consultar()
        End If
        TemaVisual.AplicarTema(Me)
        MyBase.OnLoad(e)
    End Sub

    Private Function Tabla(sql As String, idSucursal As Integer) As DataTable
        Using cn = ObtenerConexion()
            cn.Open()
            Using da As New MySqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@s", idSucursal)
                ' @e is read from the employee combo each time Tabla runs and becomes 0 when
                ' nothing is selected.
                da.SelectCommand.Parameters.AddWithValue("@e", If(cboEmpleado.SelectedValue, 0))
                da.SelectCommand.Parameters.AddWithValue("@d", dtpDesde.Value.Date)
                ' The upper bound is the start of the day after dtpHasta, and Consultar compares
                ' it with <. A range ending on 10/03 therefore takes every mark before 11/03
                ' 00:00, including all of 10/03.
                da.SelectCommand.Parameters.AddWithValue("@h", dtpHasta.Value.Date.AddDays(1))
                Dim dt As New DataTable()
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function

    Private Function SucursalElegida() As Integer
        ' SelectedValue is not an Integer while nothing is selected or bound. In that case the
        ' value is 0 and the branch filters match only branch 0.
        Return If(TypeOf cboSucursal.SelectedValue Is Integer, CInt(cboSucursal.SelectedValue), 0)
    End Function

    Private Sub CargarEmpleados()
        cboEmpleado.DisplayMember = "nombre" : cboEmpleado.ValueMember = "id"
        cboEmpleado.DataSource = Tabla("SELECT id, TRIM(CONCAT(nombre,' ',IFNULL(apellido,''))) AS nombre FROM empleadosreal WHERE id_sucursal=@s ORDER BY nombre", SucursalElegida())
    End Sub

    Friend Sub Consultar()
        ' The branch stored on the mark wins. Only when it is NULL is the clock's current branch
        ' used. tipo_marca NULL counts as 0, which shows as Entrada; 1 shows as Salida, and any
        ' other value n shows as "Marca n".
        dgvChecadas.DataSource = Tabla(
            "SELECT c.fecha_hora AS `Fecha y hora`, c.numero_checada AS `Numero`, IFNULL(r.nombre,'(sin checador)') AS `Checador`, " &
            "CASE IFNULL(c.tipo_marca,0) WHEN 0 THEN 'Entrada' WHEN 1 THEN 'Salida' ELSE CONCAT('Marca ', c.tipo_marca) END AS `Tipo`, " &
            "IF(IFNULL(c.es_excepcion,0)=1,'Si','') AS `Excepcion` " &
            "FROM checadas c LEFT JOIN relojes r ON r.id = c.id_reloj " &
            "WHERE c.id_empleado=@e AND IFNULL(c.id_sucursal_reloj, r.id_sucursal)=@s AND c.fecha_hora >= @d AND c.fecha_hora < @h " &
            "ORDER BY c.fecha_hora", SucursalElegida())
        ' AllowUserToAddRows is off, so Rows.Count equals the number of rows returned, with no
        ' blank new-row line.
        lblResumen.Text = dgvChecadas.Rows.Count & " checada(s)"
    End Sub
End Class
