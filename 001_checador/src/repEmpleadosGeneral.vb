' Builds a searchable, printable employee report in a grid whose columns the user picks from a
' checklist beside it. Each reload starts in CargarGrid, which queries employees for the chosen
' branch, search text and active/inactive option, adds a seniority text column and, when asked,
' one column per payroll concept. ReconstruirColumnas then rebuilds the grid columns and the
' checklist from the shared campos list, whose order must match the checklist items index by
' index. The marcas dictionary keeps each column's checked state by key across reloads, and the
' cargando flag blocks reloads while the form or its columns are being set up. Money fields and
' the per-employee bonus printout exist only when the session has the salary permission.
Imports MySql.Data.MySqlClient

Public Class repEmpleadosGeneral

    ''' <summary>
    ''' Read once when the form is created; it decides whether money fields, the money query
    ''' columns, the per-concept option and the bonus printout button exist at all for this form
    ''' instance.
    ''' </summary>
    Private ReadOnly puedeVerSueldos As Boolean = Sesion.TienePermiso("verSueldosEmpleado")
    ''' <summary>
    ''' Starts True so that control events raised during Load (such as the branch combo getting its
    ''' data) do not reload the grid before the form is ready; CargarGrid returns at once while it
    ''' is set.
    ''' </summary>
    Private cargando As Boolean = True

    ''' <summary>
    ''' Rebuilt on every reload and extended with per-concept columns; its order is the order of
    ''' both the grid columns after "estado" and the checklist items, so index i in one is index i
    ''' in the other.
    ''' </summary>
    Private campos As New List(Of Campo)
    ''' <summary>
    ''' Checked state per column key, kept for the life of the form so a user's choice survives a
    ''' reload; keys seen for the first time take the field's PorDefecto value.
    ''' </summary>
    Private ReadOnly marcas As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Describes one optional report column: Clave is both the DataTable column name and the grid
    ''' column name, Formato is applied as the cell format, and Economico marks money-related
    ''' fields.
    ''' </summary>
    Private Class Campo
        Public Property Clave As String
        Public Property Titulo As String
        Public Property Ancho As Integer = 110
        Public Property Formato As String = ""
        Public Property Economico As Boolean = False
        Public Property PorDefecto As Boolean = False
        ''' <summary>
        ''' The checklist shows items by ToString, so each entry appears under its title.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Titulo
        End Function
    End Class

    '------------------------------------------------------------------------------------------
    '  Carga y preparación
    '------------------------------------------------------------------------------------------
    Private Sub repEmpleadosGeneral_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set before anything else so the SelectedIndexChanged raised while CargarSucursales binds
        ' the combo does not trigger a premature query.
        cargando = True

        PrepararFormulario()
        ' Hands CargarGrid to the search helper as the callback for the search box and grid.
        modBusquedaDinamica.Vincular(txtBuscar, dgvEmpleados, AddressOf CargarGrid)

        ' Branches must be loaded before the first query because IdSucursalFiltro reads the
        ' combo's selected value.
        CargarSucursales()
        ' Only now may reloads run; the explicit call below performs the single initial load.
        cargando = False
        CargarGrid()
    End Sub

    ''' <summary>
    ''' Lays out every control in code relative to a 1320 by 700 client area, with the grid on the
    ''' left and a 230-pixel column checklist on the right, then adds the controls to the form.
    ''' </summary>
    Private Sub PrepararFormulario()
        Text = "Reporte general de empleados"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1320, 700)
        MinimumSize = New Size(1000, 560)

        lblBuscar.Text = "Buscar"
        lblBuscar.AutoSize = True
        lblBuscar.Location = New Point(18, 19)
        txtBuscar.Location = New Point(75, 16)
        txtBuscar.Size = New Size(240, 23)

        lblSucursal.Text = "Sucursal"
        lblSucursal.AutoSize = True
        lblSucursal.Location = New Point(335, 19)
        cboSucursal.Location = New Point(400, 16)
        cboSucursal.Size = New Size(200, 23)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        chkBajas.Text = "Ver también los dados de baja"
        chkBajas.AutoSize = True
        chkBajas.Location = New Point(620, 18)

        chkPorConcepto.Text = "Una columna por concepto (Puntualidad, Eficacia...)"
        chkPorConcepto.AutoSize = True
        chkPorConcepto.Location = New Point(18, 50)
        ' The per-concept option is hidden without the salary permission; CargarGrid also checks
        ' the permission, so a hidden box has no effect.
        chkPorConcepto.Visible = puedeVerSueldos

        btnImprimir.Text = "Imprimir"
        btnImprimir.Font = New Font(Font, FontStyle.Bold)
        btnImprimir.Location = New Point(ClientSize.Width - 130, 14)
        btnImprimir.Size = New Size(112, 30)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        btnImprimirBonos.Text = "Bonos por empleado..."
        btnImprimirBonos.Location = New Point(ClientSize.Width - 300, 14)
        btnImprimirBonos.Size = New Size(160, 30)
        btnImprimirBonos.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnImprimirBonos.Visible = puedeVerSueldos

        lblConteo.AutoSize = True
        lblConteo.Location = New Point(360, 52)

        Const anchoPanel As Integer = 230
        PrepararGrid()
        dgvEmpleados.Location = New Point(18, 104)
        ' Grid width leaves 18-pixel margins, the panel and a 12-pixel gap: 1320 - 36 - 230 - 12 =
        ' 1042, so the grid ends at x 1060 and the panel starts at x 1072.
        dgvEmpleados.Size = New Size(ClientSize.Width - 36 - anchoPanel - 12, ClientSize.Height - 122)
        dgvEmpleados.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        lblQueImprimir.Text = "Qué imprimir"
        lblQueImprimir.AutoSize = True
        lblQueImprimir.Font = New Font(Font, FontStyle.Bold)
        lblQueImprimir.Location = New Point(ClientSize.Width - anchoPanel - 18, 82)
        lblQueImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        lstCampos.Location = New Point(ClientSize.Width - anchoPanel - 18, 104)
        lstCampos.Size = New Size(anchoPanel, ClientSize.Height - 158)
        lstCampos.CheckOnClick = True
        lstCampos.IntegralHeight = False
        lstCampos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right

        btnTodo.Text = "Todo"
        btnTodo.Size = New Size(anchoPanel \ 2 - 4, 26)
        btnTodo.Location = New Point(ClientSize.Width - anchoPanel - 18, ClientSize.Height - 46)
        btnTodo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right

        btnNada.Text = "Nada"
        btnNada.Size = New Size(anchoPanel \ 2 - 4, 26)
        btnNada.Location = New Point(ClientSize.Width - anchoPanel \ 2 - 14, ClientSize.Height - 46)
        btnNada.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right

        Controls.AddRange(New Control() {lblBuscar, txtBuscar, lblSucursal, cboSucursal, chkBajas,
            chkPorConcepto, btnImprimir, btnImprimirBonos, lblConteo, dgvEmpleados, lblQueImprimir,
            lstCampos, btnTodo, btnNada})
    End Sub

    ''' <summary>
    ''' Columns are never generated from the data source; only the columns built in
    ''' ReconstruirColumnas are shown, bound by DataPropertyName, so query columns such as "id" and
    ''' "antiguedad_meses" stay hidden.
    ''' </summary>
    Private Sub PrepararGrid()
        With dgvEmpleados
            .AutoGenerateColumns = False
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToOrderColumns = False
            .ReadOnly = True
            .MultiSelect = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .RowHeadersVisible = False
            .EnableHeadersVisualStyles = False
        End With
    End Sub

    ''' <summary>
    ''' Returns a fresh list of the fixed report fields each time, with money fields appended only
    ''' under the salary permission; every Clave here must match a column alias produced by
    ''' ConsultarEmpleados or AgregarAntiguedad.
    ''' </summary>
    Private Function CamposBase() As List(Of Campo)
        Dim lista As New List(Of Campo) From {
            New Campo With {.Clave = "numero_empleado", .Titulo = "Número", .Ancho = 70, .PorDefecto = True},
            New Campo With {.Clave = "nombre_completo", .Titulo = "Nombre", .Ancho = 200, .PorDefecto = True},
            New Campo With {.Clave = "sucursal", .Titulo = "Sucursal", .Ancho = 130, .PorDefecto = True},
            New Campo With {.Clave = "puesto", .Titulo = "Puesto", .Ancho = 130, .PorDefecto = True},
            New Campo With {.Clave = "tipo_contrato", .Titulo = "Contrato", .Ancho = 110},
            New Campo With {.Clave = "jefe", .Titulo = "Jefe", .Ancho = 160},
            New Campo With {.Clave = "fecha_ingreso", .Titulo = "Ingreso", .Ancho = 85, .Formato = "dd/MM/yyyy", .PorDefecto = True},
            New Campo With {.Clave = "antiguedad", .Titulo = "Antigüedad", .Ancho = 90},
            New Campo With {.Clave = "fecha_baja", .Titulo = "Baja", .Ancho = 85, .Formato = "dd/MM/yyyy"},
            New Campo With {.Clave = "horario", .Titulo = "Horario", .Ancho = 105},
            New Campo With {.Clave = "dia_descanso", .Titulo = "Descanso", .Ancho = 90},
            New Campo With {.Clave = "checa", .Titulo = "Checa", .Ancho = 60},
            New Campo With {.Clave = "telefono", .Titulo = "Teléfono", .Ancho = 100, .PorDefecto = True},
            New Campo With {.Clave = "telefono_emergencia", .Titulo = "Tel. de emergencia", .Ancho = 115},
            New Campo With {.Clave = "email", .Titulo = "Correo", .Ancho = 170},
            New Campo With {.Clave = "direccion", .Titulo = "Dirección", .Ancho = 220},
            New Campo With {.Clave = "curp", .Titulo = "CURP", .Ancho = 145},
            New Campo With {.Clave = "rfc", .Titulo = "RFC", .Ancho = 115},
            New Campo With {.Clave = "nss", .Titulo = "NSS", .Ancho = 105},
            New Campo With {.Clave = "fecha_nacimiento", .Titulo = "Nacimiento", .Ancho = 90, .Formato = "dd/MM/yyyy"},
            New Campo With {.Clave = "edad", .Titulo = "Edad", .Ancho = 55},
            New Campo With {.Clave = "genero", .Titulo = "Género", .Ancho = 80},
            New Campo With {.Clave = "tipo_pago", .Titulo = "Tipo de pago", .Ancho = 100},
            New Campo With {.Clave = "periodo", .Titulo = "Periodo", .Ancho = 100}
        }

        ' These keys exist in the query only under the same permission check, so the two lists
        ' stay in step.
        If puedeVerSueldos Then
            lista.AddRange(New Campo() {
                New Campo With {.Clave = "sueldo", .Titulo = "Sueldo", .Ancho = 90, .Formato = "C2", .Economico = True, .PorDefecto = True},
                New Campo With {.Clave = "banco", .Titulo = "Banco", .Ancho = 110, .Economico = True},
                New Campo With {.Clave = "cuenta_bancaria", .Titulo = "Cuenta", .Ancho = 130, .Economico = True},
                New Campo With {.Clave = "bonos", .Titulo = "Bonos", .Ancho = 90, .Formato = "C2", .Economico = True, .PorDefecto = True},
                New Campo With {.Clave = "deducciones", .Titulo = "Deducciones", .Ancho = 95, .Formato = "C2", .Economico = True, .PorDefecto = True},
                New Campo With {.Clave = "total_percepciones", .Titulo = "Total percepciones", .Ancho = 115, .Formato = "C2", .Economico = True, .PorDefecto = True},
                New Campo With {.Clave = "neto_conceptos", .Titulo = "Bonos - deducciones", .Ancho = 110, .Formato = "C2", .Economico = True},
                New Campo With {.Clave = "deuda", .Titulo = "Deuda", .Ancho = 90, .Formato = "C2", .Economico = True, .PorDefecto = True},
                New Campo With {.Clave = "saldo_prestamos", .Titulo = "Saldo de préstamos", .Ancho = 110, .Formato = "C2", .Economico = True},
                New Campo With {.Clave = "saldo_adelantos", .Titulo = "Saldo de adelantos", .Ancho = 110, .Formato = "C2", .Economico = True}
            })
        End If

        Return lista
    End Function

    ''' <summary>
    ''' Fills the branch combo with active branches allowed for the session, plus a leading "Todas"
    ''' row with id 0, and preselects the session's default branch.
    ''' </summary>
    Private Sub CargarSucursales()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' The session's branch restriction is appended before ORDER BY, so the user only
                ' sees branches the session allows.
                Dim filtro As String = Sesion.FiltroSucursalSql("id")
                Dim sql As String = "SELECT id, nombre, orden_importancia FROM sucursales " &
                                    "WHERE IFNULL(activo,1) = 1 " & filtro & "ORDER BY nombre"
                Using da As New MySqlDataAdapter(sql, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' The default is computed from the branches as read, before the "Todas" row is
                    ' inserted.
                    Dim idDefault As Integer = Sesion.SucursalDefault(dt)
                    ' Opción "Todas" al inicio; el usuario puede ver toda su operación de un vistazo.
                    Dim filaTodas As DataRow = dt.NewRow()
                    filaTodas("id") = 0
                    filaTodas("nombre") = "Todas"
                    filaTodas("orden_importancia") = DBNull.Value
                    ' Id 0 is the value IdSucursalFiltro treats as "no branch filter".
                    dt.Rows.InsertAt(filaTodas, 0)
                    cboSucursal.DisplayMember = "nombre"
                    cboSucursal.ValueMember = "id"
                    cboSucursal.DataSource = dt
                    ' This selection raises SelectedIndexChanged, but CargarGrid ignores it while
                    ' the form is still loading.
                    cboSucursal.SelectedValue = idDefault
                End Using
            End Using
        Catch ex As Exception
            ' On failure the combo stays unbound; IdSucursalFiltro then yields 0 and reports run
            ' without a branch filter.
            MessageBox.Show("No se pudieron cargar las sucursales: " & ex.Message,
                            "Reporte de empleados", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function IdSucursalFiltro() As Integer
        ' While binding is incomplete SelectedValue can be the whole DataRowView rather than the
        ' id, so that case counts as no filter.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then
            Return 0
        End If
        Dim id As Integer = 0
        ' A value that does not parse leaves id at 0, again meaning no filter.
        Integer.TryParse(cboSucursal.SelectedValue.ToString(), id)
        Return id
    End Function

    '------------------------------------------------------------------------------------------
    '  Datos
    '------------------------------------------------------------------------------------------
    Private Sub CargarGrid()
        ' Every trigger (load, search, branch, inactive option, per-concept option) goes through
        ' here, and it does nothing while the form or its columns are being built.
        If cargando Then Exit Sub

        Dim dt As DataTable
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' Seniority is added right after the query because it is derived from the query's
                ' antiguedad_meses column.
                dt = ConsultarEmpleados(cn)
                AgregarAntiguedad(dt)
                ' campos is reset before the per-concept step because that step appends its
                ' columns to this list.
                campos = CamposBase()
                ' Per-concept columns are built only with the salary permission and the option
                ' checked; otherwise the grid has just the base fields.
                If puedeVerSueldos AndAlso chkPorConcepto.Checked Then
                    AgregarColumnasPorConcepto(cn, dt)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el reporte: " & ex.Message,
                            "Reporte de empleados", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On any failure the previous grid, columns and count label are left as they were.
            Exit Sub
        End Try

        ' Columns are rebuilt before binding so the new DataTable binds to columns that match the
        ' current campos list.
        ReconstruirColumnas()
        dgvEmpleados.DataSource = dt
        ' Applies the checklist state to the freshly built columns, then refreshes the count
        ' label, which counts visible columns.
        AplicarVisibilidad()

        ActualizarConteo(dt)
    End Sub

    ''' <summary>
    ''' Runs the main employee query with the current search text, inactive option and branch,
    ''' returning one row per employee with display-ready text columns and, under the salary
    ''' permission, money totals.
    ''' </summary>
    Private Function ConsultarEmpleados(cn As MySqlConnection) As DataTable
        Dim busqueda As String = txtBuscar.Text.Trim()
        Dim soloId As Integer = 0
        ' A purely numeric search such as "123" is treated as an employee id or number; text such
        ' as "lopez" or "12a" goes to the name, CURP, RFC, position and phone search instead.
        Dim esId As Boolean = busqueda <> "" AndAlso Integer.TryParse(busqueda, soloId)

        ' Missing text values become empty strings; the hire date falls back to the registration
        ' date, and antiguedad_meses counts whole months from hire to the work exit date, the
        ' removal date or today. ELT maps rest day 0 to Domingo through 6 to Sábado and yields
        ' NULL outside that range.
        Dim sql As String =
            "SELECT e.id, " &
            "IFNULL(e.numero_empleado,'') AS numero_empleado, " &
            "TRIM(CONCAT(IFNULL(e.nombre,''),' ',IFNULL(e.apellido,''))) AS nombre_completo, " &
            "IFNULL(s.nombre,'') AS sucursal, " &
            "IFNULL(pu.descripcion, IFNULL(e.puesto,'')) AS puesto, " &
            "IF(IFNULL(e.activo,1)=1,'Activo','Baja') AS estado, " &
            "IFNULL(e.tipo_contrato,'') AS tipo_contrato, " &
            "IFNULL(TRIM(CONCAT(IFNULL(je.nombre,''),' ',IFNULL(je.apellido,''))),'') AS jefe, " &
            "IFNULL(e.fecha_ingreso, DATE(e.fecha_alta)) AS fecha_ingreso, " &
            "TIMESTAMPDIFF(MONTH, IFNULL(e.fecha_ingreso, DATE(e.fecha_alta)), " &
            "IFNULL(IFNULL(e.fecha_salida_laboral, DATE(e.fecha_baja)), CURDATE())) AS antiguedad_meses, " &
            "IFNULL(e.fecha_salida_laboral, DATE(e.fecha_baja)) AS fecha_baja, " &
            "CONCAT(TIME_FORMAT(e.hora_entrada,'%H:%i'),' - ',TIME_FORMAT(e.hora_salida,'%H:%i')) AS horario, " &
            "ELT(IFNULL(e.dia_descanso,0)+1,'Domingo','Lunes','Martes','Miércoles','Jueves','Viernes','Sábado') AS dia_descanso, " &
            "IF(IFNULL(e.checa,1)=1,'Sí','No') AS checa, " &
            "IFNULL(e.telefono,'') AS telefono, " &
            "IFNULL(e.telefono_emergencia,'') AS telefono_emergencia, " &
            "IFNULL(e.email,'') AS email, " &
            "IFNULL(e.direccion,'') AS direccion, " &
            "IFNULL(e.CURP,'') AS curp, " &
            "IFNULL(e.RFC,'') AS rfc, " &
            "IFNULL(e.NSS,'') AS nss, " &
            "e.fecha_nacimiento, " &
            "TIMESTAMPDIFF(YEAR, e.fecha_nacimiento, CURDATE()) AS edad, " &
            "CASE e.genero WHEN 'M' THEN 'Masculino' WHEN 'F' THEN 'Femenino' ELSE '' END AS genero, " &
            "IFNULL(e.tipo_pago,'') AS tipo_pago, " &
            "IFNULL(pe.descripcion,'') AS periodo "

        ' Totals are worked out in SQL: with sueldo 5000, bonos 300 and deducciones 100,
        ' total_percepciones is 5300, neto_conceptos is 200, and deuda is the active loan balance
        ' plus unapplied active advances.
        If puedeVerSueldos Then
            sql &= ", IFNULL(e.sueldo,0) AS sueldo, " &
                   "IFNULL(e.banco,'') AS banco, " &
                   "IFNULL(e.cuenta_bancaria,'') AS cuenta_bancaria, " &
                   "IFNULL(k.bonos,0) AS bonos, " &
                   "IFNULL(k.deducciones,0) AS deducciones, " &
                   "IFNULL(e.sueldo,0) + IFNULL(k.bonos,0) AS total_percepciones, " &
                   "IFNULL(k.bonos,0) - IFNULL(k.deducciones,0) AS neto_conceptos, " &
                   "IFNULL(pr.saldo,0) + IFNULL(ad.saldo,0) AS deuda, " &
                   "IFNULL(pr.saldo,0) AS saldo_prestamos, " &
                   "IFNULL(ad.saldo,0) AS saldo_adelantos "
        End If

        ' All joins are LEFT JOINs so employees without branch, position, period or boss still
        ' appear with empty text.
        sql &= "FROM empleadosreal e " &
               "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
               "LEFT JOIN puestos_empleado pu ON pu.id = e.id_puesto " &
               "LEFT JOIN periodos pe ON pe.id = e.id_periodo " &
               "LEFT JOIN empleadosreal je ON je.id = e.id_jefe "

        ' Each joined subquery is grouped by employee, so at most one row per employee joins from
        ' each and an employee with no concepts, loans or advances gets 0 through IFNULL.
        If puedeVerSueldos Then
            sql &= "LEFT JOIN (" & SubconsultaConceptos() & ") k ON k.id_empleado_real = e.id " &
                   "LEFT JOIN (SELECT id_empleado_real, SUM(IFNULL(saldo_pendiente,0)) AS saldo FROM prestamos_empleados " &
                   "WHERE estado = 'ACTIVO' GROUP BY id_empleado_real) pr ON pr.id_empleado_real = e.id " &
                   "LEFT JOIN (SELECT id_empleado_real, SUM(IFNULL(cantidad,0)) AS saldo FROM adelantos_empleados " &
                   "WHERE estado = 'ACTIVO' AND IFNULL(aplicado,0) = 0 GROUP BY id_empleado_real) ad ON ad.id_empleado_real = e.id "
        End If

        ' "WHERE 1 = 1" lets every later condition start with AND regardless of which ones apply.
        sql &= "WHERE 1 = 1 "
        If Not chkBajas.Checked Then
            sql &= "AND IFNULL(e.activo,1) = 1 "
        End If
        If busqueda <> "" Then
            ' The numeric path still uses @texto for a partial match on the employee number, and
            ' also matches the internal id exactly.
            If esId Then
                sql &= "AND (e.numero_empleado LIKE @texto OR e.id = @idBusqueda) "
            Else
                sql &= "AND (e.nombre LIKE @texto OR e.apellido LIKE @texto OR e.numero_empleado LIKE @texto " &
                       "OR e.CURP LIKE @texto OR e.RFC LIKE @texto " &
                       "OR IFNULL(pu.descripcion, e.puesto) LIKE @texto OR e.telefono LIKE @texto) "
            End If
        End If
        ' The session's branch restriction applies even when "Todas" is selected; the combo then
        ' only narrows it further.
        sql &= Sesion.FiltroSucursalSql("e.id_sucursal")
        If IdSucursalFiltro() > 0 Then
            sql &= "AND e.id_sucursal = @idSucursal "
        End If
        sql &= "ORDER BY e.nombre, e.apellido"

        Using cmd As New MySqlCommand(sql, cn)
            If busqueda <> "" Then
                ' The search text is wrapped in % so LIKE matches it anywhere in the field.
                cmd.Parameters.AddWithValue("@texto", "%" & busqueda & "%")
                If esId Then cmd.Parameters.AddWithValue("@idBusqueda", soloId)
            End If
            If IdSucursalFiltro() > 0 Then
                cmd.Parameters.AddWithValue("@idSucursal", IdSucursalFiltro())
            End If
            Dim dt As New DataTable()
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Shared condition for concept assignments in force today: assignment and concept both active
    ''' (NULL counts as active) and today inside the optional start and end dates. It begins with
    ''' WHERE, so callers append further conditions with AND.
    ''' </summary>
    Private Shared Function FiltroConceptosVigentes() As String
        Return "WHERE IFNULL(ecn.activo,1) = 1 AND IFNULL(c.activo,1) = 1 " &
               "AND (ecn.fecha_inicio IS NULL OR ecn.fecha_inicio <= CURDATE()) " &
               "AND (ecn.fecha_fin IS NULL OR ecn.fecha_fin >= CURDATE()) "
    End Function

    ''' <summary>
    ''' Sums each employee's current concepts into two totals: types BONO and VIAJE go to bonos,
    ''' DEDUCCION to deducciones, and any other type to neither; an assignment's valor_override
    ''' replaces the concept's own value.
    ''' </summary>
    Private Shared Function SubconsultaConceptos() As String
        Return "SELECT ecn.id_empleado_real, " &
               "SUM(CASE WHEN c.tipo IN ('BONO','VIAJE') THEN IFNULL(ecn.valor_override, IFNULL(c.valor,0)) ELSE 0 END) AS bonos, " &
               "SUM(CASE WHEN c.tipo='DEDUCCION' THEN IFNULL(ecn.valor_override, IFNULL(c.valor,0)) ELSE 0 END) AS deducciones " &
               "FROM empleadosreal_conceptos_nomina ecn " &
               "INNER JOIN conceptos_nomina c ON c.id = ecn.id_concepto_nomina " &
               FiltroConceptosVigentes() &
               "GROUP BY ecn.id_empleado_real"
    End Function

    ''' <summary>
    ''' Adds the "antiguedad" text column from antiguedad_meses: 14 months gives "1 año 2 meses", 24
    ''' gives "2 años", 1 gives "1 mes", 0 or a negative value gives "0 meses", and NULL gives an
    ''' empty string.
    ''' </summary>
    Private Sub AgregarAntiguedad(dt As DataTable)
        If dt Is Nothing Then Exit Sub
        dt.Columns.Add("antiguedad", GetType(String))
        For Each fila As DataRow In dt.Rows
            If IsDBNull(fila("antiguedad_meses")) Then
                fila("antiguedad") = ""
                Continue For
            End If
            Dim meses As Integer = Convert.ToInt32(fila("antiguedad_meses"))
            ' Negative months are shown as zero.
            If meses < 0 Then meses = 0
            Dim anios As Integer = meses \ 12
            Dim resto As Integer = meses Mod 12
            Dim texto As String = ""
            If anios > 0 Then texto = anios & If(anios = 1, " año", " años")
            ' Months are written when there is a remainder or when there are no years, so under a
            ' year always shows months and whole years show no "0 meses".
            If resto > 0 OrElse anios = 0 Then
                If texto <> "" Then texto &= " "
                texto &= resto & If(resto = 1, " mes", " meses")
            End If
            fila("antiguedad") = texto
        Next
    End Sub

    ' Agrega una columna por concepto con el importe vigente de cada empleado.
    Private Sub AgregarColumnasPorConcepto(cn As MySqlConnection, dt As DataTable)
        ' With no employees there is nothing to fill, and no concept columns are added to the grid
        ' or checklist.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub

        ' Reads current concept amounts for every employee in the session's branch scope and
        ' selected branch, not just the ones passing the search or active filter; rows for
        ' employees not in dt are skipped further down.
        Dim sql As String =
            "SELECT ecn.id_empleado_real, c.nombre AS concepto, IFNULL(c.tipo,'') AS tipo, " &
            "       SUM(IFNULL(ecn.valor_override, IFNULL(c.valor,0))) AS importe " &
            "FROM empleadosreal_conceptos_nomina ecn " &
            "INNER JOIN conceptos_nomina c ON c.id = ecn.id_concepto_nomina " &
            "INNER JOIN empleadosreal e ON e.id = ecn.id_empleado_real " &
            FiltroConceptosVigentes() &
            Sesion.FiltroSucursalSql("e.id_sucursal")
        ' The same branch filter as the main query, so concept rows line up with the employees
        ' that can appear.
        If IdSucursalFiltro() > 0 Then sql &= "AND e.id_sucursal = @idSucursal "
        sql &= "GROUP BY ecn.id_empleado_real, c.nombre, c.tipo " &
               "ORDER BY IF(c.tipo IN ('BONO','VIAJE'),0,1), c.nombre"

        Dim datos As New DataTable()
        Using cmd As New MySqlCommand(sql, cn)
            If IdSucursalFiltro() > 0 Then cmd.Parameters.AddWithValue("@idSucursal", IdSucursalFiltro())
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(datos)
            End Using
        End Using

        ' No concepts in force means no extra columns at all.
        If datos.Rows.Count = 0 Then Exit Sub

        ' Fila por empleado, para ir volcando cada concepto en su columna.
        Dim filas As New Dictionary(Of Integer, DataRow)
        ' Indexed by the employee id column, which the main query always returns.
        For Each f As DataRow In dt.Rows
            filas(Convert.ToInt32(f("id"))) = f
        Next

        ' Names are compared ignoring case, so "Puntualidad" and "puntualidad" share a column.
        Dim clavePorConcepto As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In datos.Rows
            Dim nombre As String = r("concepto").ToString().Trim()
            ' A concept with a blank name gets no column.
            If nombre = "" Then Continue For

            Dim clave As String = Nothing
            If Not clavePorConcepto.TryGetValue(nombre, clave) Then
                ' Keys are cpt_ followed by the trimmed concept name, so a saved check state stays
                ' with its concept. Columns appear in order of first appearance, with bonus types
                ' first, and the title uses the type of the first row seen for that name.
                clave = "cpt_" & nombre
                clavePorConcepto(nombre) = clave
                ' New concept columns start at 0 for every employee so those without that concept
                ' show a zero amount rather than an empty cell.
                dt.Columns.Add(clave, GetType(Decimal))
                For Each f As DataRow In dt.Rows
                    f(clave) = 0D
                Next
                ' Each concept column is checked by default unless marcas already holds a choice
                ' for its key.
                Dim esPercepcion As Boolean = modConceptoNomina.EsPercepcion(r("tipo").ToString())
                campos.Add(New Campo With {
                    .Clave = clave,
                    .Titulo = nombre & If(esPercepcion, " (bono)", " (deducción)"),
                    .Ancho = 105, .Formato = "C2", .Economico = True, .PorDefecto = True})
            End If

            Dim destino As DataRow = Nothing
            ' When one name appears under two types for the same employee, the later row's amount
            ' replaces the earlier one in the shared column.
            If filas.TryGetValue(Convert.ToInt32(r("id_empleado_real")), destino) Then
                destino(clave) = ValorDecimal(r("importe"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts a database value to Decimal, trying the current culture first and then the
    ''' invariant culture; null, DBNull and unparsable values all give 0.
    ''' </summary>
    Private Function ValorDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim resultado As Decimal
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, resultado) Then Return resultado
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, resultado) Then Return resultado
        Return 0D
    End Function

    '------------------------------------------------------------------------------------------
    '  Columnas y panel de selección
    '------------------------------------------------------------------------------------------
    Private Sub ReconstruirColumnas()
        ' Blocks reloads while columns and checklist items are replaced, then restores the
        ' previous flag value instead of forcing False, because during Load it must stay True.
        Dim previo As Boolean = cargando
        cargando = True
        Try
            ' Unbinding first lets the columns be cleared without the grid holding the old data
            ' source.
            dgvEmpleados.DataSource = Nothing
            dgvEmpleados.Columns.Clear()

            ' La de estado va primero; no está en el panel porque sólo tiene sentido
            ' cuando se incluye a los dados de baja.
            Dim colEstado As New DataGridViewTextBoxColumn() With {
                .Name = "estado", .DataPropertyName = "estado",
                .HeaderText = "Estado", .Width = 70, .Visible = chkBajas.Checked}
            ' "estado" is the only grid column outside campos, which is why grid column counts
            ' include it while the checklist does not.
            dgvEmpleados.Columns.Add(colEstado)

            ' One grid column per field in campos order; "C2" money columns are also
            ' right-aligned.
            For Each campo In campos
                Dim col As New DataGridViewTextBoxColumn() With {
                    .Name = campo.Clave, .DataPropertyName = campo.Clave,
                    .HeaderText = campo.Titulo, .Width = campo.Ancho}
                If campo.Formato <> "" Then
                    col.DefaultCellStyle.Format = campo.Formato
                    If campo.Formato = "C2" Then
                        col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    End If
                End If
                dgvEmpleados.Columns.Add(col)
            Next

            ' Panel "Qué imprimir": marca la elección del usuario cada vez que el
            ' reporte se reconstruye (cambia la sucursal, los bajas o la opción
            ' por concepto) para que al cargar sigan marcadas las que pusiste.
            lstCampos.Items.Clear()
            ' Items are added in campos order so checklist index i is campos(i), the mapping
            ' AplicarVisibilidad and lstCampos_ItemCheck rely on.
            For Each campo In campos
                Dim marcado As Boolean = campo.PorDefecto
                ' Stored choice wins over the default, and the result is written back so keys seen
                ' for the first time are remembered too; for example unchecking "Teléfono" and
                ' then changing branch keeps it unchecked.
                If marcas.ContainsKey(campo.Clave) Then marcado = marcas(campo.Clave)
                marcas(campo.Clave) = marcado
                lstCampos.Items.Add(campo, marcado)
            Next
        Finally
            cargando = previo
        End Try
    End Sub

    ''' <summary>
    ''' Copies each checklist state onto the matching grid column by index, then shows "estado" only
    ''' when inactive employees are included.
    ''' </summary>
    Private Sub AplicarVisibilidad()
        For i As Integer = 0 To campos.Count - 1
            Dim clave As String = campos(i).Clave
            If dgvEmpleados.Columns.Contains(clave) Then
                dgvEmpleados.Columns(clave).Visible = lstCampos.GetItemChecked(i)
            End If
        Next
        If dgvEmpleados.Columns.Contains("estado") Then
            dgvEmpleados.Columns("estado").Visible = chkBajas.Checked
        End If
    End Sub

    ''' <summary>
    ''' Writes the status line: rows shown, the overall count for the same branch and active scope,
    ''' which option is on, and how many columns are visible.
    ''' </summary>
    Private Sub ActualizarConteo(dt As DataTable)
        Dim mostrados As Integer = If(dt Is Nothing, 0, dt.Rows.Count)

        ' El "de un total de" sólo se muestra cuando difiere de lo mostrado,
        ' para no repetir el mismo número.
        Dim total As Integer = -1
        ' The total ignores the search text, so a search that shows 3 of 40 active employees gives
        ' "Mostrando: 3   De un total de: 40".
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' Uses a separate connection; any failure is swallowed and leaves total at -1,
                ' which hides the "De un total de" part.
                Dim sqlTotal As String = "SELECT COUNT(*) FROM empleadosreal e WHERE 1 = 1 "
                If Not chkBajas.Checked Then sqlTotal &= "AND IFNULL(e.activo,1) = 1 "
                sqlTotal &= Sesion.FiltroSucursalSql("e.id_sucursal")
                If IdSucursalFiltro() > 0 Then sqlTotal &= "AND e.id_sucursal = @idSucursal "
                Using cmd As New MySqlCommand(sqlTotal, cn)
                    If IdSucursalFiltro() > 0 Then cmd.Parameters.AddWithValue("@idSucursal", IdSucursalFiltro())
                    total = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
        End Try

        Dim texto As String = "Mostrando: " & mostrados
        If total >= 0 AndAlso total <> mostrados Then
            texto &= "   De un total de: " & total
        End If
        texto &= If(chkBajas.Checked, "   (activos y dados de baja)", "   (sólo activos)")
        ' The column count must stay last in the text because ActualizarEtiquetaColumnas cuts the
        ' label at this marker and appends a new count.
        texto &= "   ·   Columnas a imprimir: " & ColumnasVisibles()
        lblConteo.Text = texto
    End Sub

    ''' <summary>
    ''' Counts every visible grid column, including "estado"; printing is refused when this is 0.
    ''' </summary>
    Private Function ColumnasVisibles() As Integer
        Dim n As Integer = 0
        For Each col As DataGridViewColumn In dgvEmpleados.Columns
            If col.Visible Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' ItemCheck fires before the item's state changes, so the new state is read from e.NewValue
    ''' rather than from the list.
    ''' </summary>
    Private Sub lstCampos_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lstCampos.ItemCheck
        ' Guards against an index outside campos.
        If e.Index < 0 OrElse e.Index >= campos.Count Then Exit Sub
        Dim clave As String = campos(e.Index).Clave
        ' The choice is stored by key so it survives the next reload.
        Dim marcado As Boolean = (e.NewValue = CheckState.Checked)
        marcas(clave) = marcado
        If dgvEmpleados.Columns.Contains(clave) Then
            dgvEmpleados.Columns(clave).Visible = marcado
        End If
        ActualizarEtiquetaColumnas()
    End Sub

    ''' <summary>
    ''' Refreshes only the column count at the end of the status line, keeping the row counts
    ''' without running the count query again.
    ''' </summary>
    Private Sub ActualizarEtiquetaColumnas()
        ' Sólo actualizar el contador de columnas; el resto del texto queda igual.
        Dim texto As String = lblConteo.Text
        ' Without the marker the whole text is kept and the count is appended to it.
        Dim marca As Integer = texto.IndexOf("   ·   Columnas a imprimir:", StringComparison.Ordinal)
        If marca >= 0 Then texto = texto.Substring(0, marca)
        lblConteo.Text = texto & "   ·   Columnas a imprimir: " & ColumnasVisibles()
    End Sub

    ''' <summary>
    ''' SetItemChecked raises ItemCheck for each item, so every column's visibility and its marcas
    ''' entry are updated through lstCampos_ItemCheck.
    ''' </summary>
    Private Sub MarcarTodo(marcado As Boolean)
        For i As Integer = 0 To lstCampos.Items.Count - 1
            lstCampos.SetItemChecked(i, marcado)
        Next
    End Sub

    Private Sub btnTodo_Click(sender As Object, e As EventArgs) Handles btnTodo.Click
        MarcarTodo(True)
    End Sub

    Private Sub btnNada_Click(sender As Object, e As EventArgs) Handles btnNada.Click
        MarcarTodo(False)
    End Sub

    ''' <summary>
    ''' Branch, inactive-employee option and per-concept option each trigger a full reload, which
    ''' also rebuilds the columns and checklist.
    ''' </summary>
    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        CargarGrid()
    End Sub

    Private Sub chkBajas_CheckedChanged(sender As Object, e As EventArgs) Handles chkBajas.CheckedChanged
        CargarGrid()
    End Sub

    Private Sub chkPorConcepto_CheckedChanged(sender As Object, e As EventArgs) Handles chkPorConcepto.CheckedChanged
        CargarGrid()
    End Sub

    '------------------------------------------------------------------------------------------
    '  Impresión
    '------------------------------------------------------------------------------------------
    Private Sub btnImprimir_Click(sender As Object, e As EventArgs) Handles btnImprimir.Click
        ' Printing needs at least one visible column; "estado" counts toward this.
        If ColumnasVisibles() = 0 Then
            MessageBox.Show("No hay ninguna columna marcada en «Qué imprimir».",
                            "Reporte de empleados", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The header line records the branch, active scope and search filter the printout was made
        ' with.
        Dim filtros As String = cboSucursal.Text &
            If(chkBajas.Checked, "  |  activos y dados de baja", "  |  sólo activos")
        ' When bonus, deduction or concept columns are visible, the printout states today's date
        ' because those amounts reflect the assignments in force today.
        If puedeVerSueldos AndAlso ColumnaDeDineroVisible() Then
            filtros &= "  |  bonos y deducciones asignados al " &
                       Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        End If
        If txtBuscar.Text.Trim() <> "" Then filtros &= "  |  filtro: " & txtBuscar.Text.Trim()

        ' Prints the grid as it stands, with its visible columns and current rows.
        ReporteEncabezado.ImprimirDataGridView(dgvEmpleados, "Reporte general de empleados", True, filtros)
    End Sub

    ''' <summary>
    ''' Builds one print block per employee row currently bound to the grid, in grid order, then
    ''' attaches each employee's current concepts; when the concept query fails the blocks are still
    ''' returned, without concepts.
    ''' </summary>
    Private Function ArmarBloques() As List(Of modImpresionPorEmpleado.BloqueEmpleado)
        Dim bloques As New List(Of modImpresionPorEmpleado.BloqueEmpleado)
        ' Uses the grid's bound table, so the blocks follow the current search, branch and active
        ' filters.
        Dim dt As DataTable = TryCast(dgvEmpleados.DataSource, DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return bloques

        ' Un bloque por empleado, en el orden en que aparecen en el grid.
        Dim bloquePorId As New Dictionary(Of Integer, modImpresionPorEmpleado.BloqueEmpleado)
        ' Block headers read "número  ·  nombre", or just the name when the number is empty;
        ' details join the position and branch, leaving out blank ones, so position "Cajero" with
        ' no branch gives "Cajero".
        For Each fila As DataRow In dt.Rows
            Dim id As Integer = Convert.ToInt32(fila("id"))
            Dim numero As String = Convert.ToString(fila("numero_empleado"))
            Dim nombre As String = Convert.ToString(fila("nombre_completo"))
            Dim bloque As New modImpresionPorEmpleado.BloqueEmpleado With {
                .Encabezado = If(numero = "", nombre, numero & "  ·  " & nombre),
                .Detalle = String.Join("  ·  ",
                    {Convert.ToString(fila("puesto")), Convert.ToString(fila("sucursal"))}.Where(Function(t) Not String.IsNullOrWhiteSpace(t)).ToArray())
            }
            bloques.Add(bloque)
            bloquePorId(id) = bloque
        Next

        ' Conceptos asignados, agrupados por empleado y concepto.
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' Limits concepts to the employees in the grid by listing their integer ids; bonus
                ' types come first, then concepts by name. tipo_calculo is read so each printed
                ' line can be marked as fixed or variable.
                Dim sql As String =
                    "SELECT ecn.id_empleado_real, c.nombre AS concepto, IFNULL(c.tipo,'') AS tipo, " &
                    "       IFNULL(c.tipo_calculo,'') AS tipo_calculo, " &
                    "       SUM(IFNULL(ecn.valor_override, IFNULL(c.valor,0))) AS importe " &
                    "FROM empleadosreal_conceptos_nomina ecn " &
                    "INNER JOIN conceptos_nomina c ON c.id = ecn.id_concepto_nomina " &
                    "INNER JOIN empleadosreal e ON e.id = ecn.id_empleado_real " &
                    FiltroConceptosVigentes() &
                    "AND ecn.id_empleado_real IN (" & String.Join(",", bloquePorId.Keys) & ") " &
                    "GROUP BY ecn.id_empleado_real, c.nombre, c.tipo, c.tipo_calculo " &
                    "ORDER BY IF(c.tipo IN ('BONO','VIAJE'),0,1), c.nombre"
                Using cmd As New MySqlCommand(sql, cn)
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            Dim bloque As modImpresionPorEmpleado.BloqueEmpleado = Nothing
                            ' Anything other than MONTO_FIJO is marked variable, and amounts go
                            ' through ValorDecimal so NULL or unparsable values print as 0.
                            If bloquePorId.TryGetValue(Convert.ToInt32(dr("id_empleado_real")), bloque) Then
                                bloque.Conceptos.Add(New modImpresionPorEmpleado.ConceptoImpreso With {
                                    .Concepto = Convert.ToString(dr("concepto")),
                                    .EsBono = modConceptoNomina.EsPercepcion(Convert.ToString(dr("tipo"))),
                                    .Variable = Not Convert.ToString(dr("tipo_calculo")).Equals("MONTO_FIJO", StringComparison.OrdinalIgnoreCase),
                                    .Importe = ValorDecimal(dr("importe"))
                                })
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' After this message the blocks have no concepts, so the caller then reports that no
            ' employee has bonuses or deductions.
            MessageBox.Show("No se pudieron leer los conceptos: " & ex.Message,
                            "Reporte de empleados", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return bloques
    End Function

    Private Sub btnImprimirBonos_Click(sender As Object, e As EventArgs) Handles btnImprimirBonos.Click
        ' An empty list means the grid has no bound rows.
        Dim todos As List(Of modImpresionPorEmpleado.BloqueEmpleado) = ArmarBloques()
        If todos.Count = 0 Then
            MessageBox.Show("No hay empleados en la lista para imprimir.",
                            "Reporte de empleados", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Sólo salen los empleados con al menos un concepto asignado.
        Dim conConceptos As List(Of modImpresionPorEmpleado.BloqueEmpleado) =
            todos.Where(Function(b) b.Conceptos.Count > 0).ToList()
        ' For example 10 employees shown with 7 having concepts leaves 3, which the header line
        ' then reports as left out.
        Dim sinConceptos As Integer = todos.Count - conConceptos.Count
        If conConceptos.Count = 0 Then
            MessageBox.Show("Ninguno de los empleados que estás viendo tiene bonos ni deducciones asignados." &
                            Environment.NewLine & Environment.NewLine &
                            "Se asignan en la ficha del empleado, en el bloque de conceptos de nómina.",
                            "Reporte de empleados", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim filtros As String = cboSucursal.Text &
            If(chkBajas.Checked, "  |  activos y dados de baja", "  |  sólo activos")
        If txtBuscar.Text.Trim() <> "" Then filtros &= "  |  filtro: " & txtBuscar.Text.Trim()
        If sinConceptos > 0 Then
            filtros &= "  |  " & sinConceptos & " sin conceptos asignados (no salen)"
        End If

        ' Passes this form along with only the employees that have at least one concept.
        modImpresionPorEmpleado.Imprimir(conConceptos, "Bonos y deducciones por empleado", filtros, Me)
    End Sub

    ' Indica si hay visible alguna columna de bonos, deducciones o conceptos
    ' (no cuentan sueldo, datos bancarios ni saldos de deuda).
    Private Function ColumnaDeDineroVisible() As Boolean
        ' Only fields in campos are checked, so "estado" and other non-field columns never count;
        ' with the salary permission the qualifying keys are bonos, deducciones,
        ' total_percepciones, neto_conceptos and every cpt_ column.
        For Each campo In campos
            If campo.Economico AndAlso campo.Clave <> "sueldo" AndAlso
               campo.Clave <> "banco" AndAlso campo.Clave <> "cuenta_bancaria" AndAlso
               campo.Clave <> "saldo_prestamos" AndAlso campo.Clave <> "saldo_adelantos" AndAlso
               campo.Clave <> "deuda" AndAlso
               dgvEmpleados.Columns.Contains(campo.Clave) AndAlso dgvEmpleados.Columns(campo.Clave).Visible Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
