' A Windows Forms screen that keeps each employee's payroll tax settings in the
' nomina_fiscal_empleados table. On load it builds its controls in code and fills every combo from
' nomina_fiscal_catalogos, filtered by catalog name. It fills the employee list from active rows
' of empleadosreal and lists the existing fiscal records in a grid. Picking a grid row reads that
' record into the detail controls, and Nuevo resets them to default codes. Guardar checks the
' input, writes with an insert-or-update, then reloads the grid. The combos must be bound before
' defaults or records are applied, because every selection is made by code through SelectedValue.
Imports MySql.Data.MySqlClient

Public Class catEmpleadosFiscal
    Inherits Form

    Private ReadOnly lblBuscar As New Label With {.Text = "Buscar empleado:", .AutoSize = True}
    Private WithEvents txtBuscar As New TextBox
    Private WithEvents btnBuscar As New Button With {.Text = "Buscar"}

    Private WithEvents dgvEmpleados As New DataGridView

    Private WithEvents cboEmpleado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents cboRegimenReceptor As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents cboRegimeType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents cboTipoJornada As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents cboRiesgoPuesto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents cboEntidadFederativa As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCodigoPostal As New TextBox
    Private WithEvents cboContratoTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkUnionizado As New CheckBox With {.Text = "Sindicalizado"}
    Private WithEvents cboCfdiUse As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}

    Private WithEvents btnNuevo As New Button With {.Text = "Nuevo"}
    Private WithEvents btnGuardar As New Button With {.Text = "Guardar"}

    ''' <summary>
    ''' Id of the fiscal record shown in the detail area; 0 means new-record mode. CargarDetalle
    ''' sets it and LimpiarDetalle resets it.
    ''' </summary>
    Private idSeleccionado As Integer = 0

    Private Sub catEmpleadosFiscal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "Catálogo fiscal de empleados"
        ClientSize = New Size(1100, 640)
        MinimumSize = New Size(900, 560)
        StartPosition = FormStartPosition.CenterScreen

        lblBuscar.Location = New Point(20, 18)
        txtBuscar.SetBounds(140, 15, 300, 24)
        btnBuscar.SetBounds(450, 14, 90, 26)
        Controls.AddRange(New Control() {lblBuscar, txtBuscar, btnBuscar})

        dgvEmpleados.SetBounds(20, 50, 1060, 260)
        dgvEmpleados.ReadOnly = True
        dgvEmpleados.AllowUserToAddRows = False
        dgvEmpleados.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvEmpleados.MultiSelect = False
        dgvEmpleados.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(dgvEmpleados)

        ' The detail rows start below the grid, which ends at 310, and each step down is 36
        ' pixels. The seventh row, the postal code, therefore lands at 330 + 6 × 36 = 546.
        ' Checkbox rows advance only 30.
        Dim y As Integer = 330
        AddRow("Empleado", cboEmpleado, y, 400) : y += 36
        AddRow("Régimen fiscal receptor", cboRegimenReceptor, y, 320) : y += 36
        AddRow("Tipo de régimen (nómina)", cboRegimeType, y, 320) : y += 36
        AddRow("Tipo de jornada", cboTipoJornada, y, 320) : y += 36
        AddRow("Riesgo de puesto", cboRiesgoPuesto, y, 320) : y += 36
        AddRow("Entidad federativa", cboEntidadFederativa, y, 320) : y += 36
        AddRow("Código postal (fiscal)", txtCodigoPostal, y, 100) : y += 36
        AddRow("Tipo de contrato", cboContratoTipo, y, 320) : y += 36
        chkUnionizado.SetBounds(200, y, 200, 24) : Controls.Add(chkUnionizado) : y += 30
        AddRow("Uso de CFDI", cboCfdiUse, y, 320) : y += 36
        chkActivo.SetBounds(200, y, 120, 24) : Controls.Add(chkActivo) : y += 40

        btnNuevo.SetBounds(20, y, 120, 34)
        btnGuardar.SetBounds(150, y, 120, 34)
        Controls.AddRange(New Control() {btnNuevo, btnGuardar})

        ' Catalogs and employees are bound before LimpiarDetalle so its default codes can match
        ' ValueMember entries. LimpiarDetalle runs last so the form ends in new-record mode even
        ' if binding the grid selected a row.
        CargarCatalogos()
        CargarEmpleados()
        CargarGrid()
        LimpiarDetalle()
    End Sub

    ''' <summary>
    ''' Places a label at x 20, nudged 4 pixels down to line up with the control, and the control at
    ''' x 200 with the given width. A control keeps its own height when it has one; otherwise it
    ''' gets 24.
    ''' </summary>
    Private Sub AddRow(etiqueta As String, ctrl As Control, y As Integer, ancho As Integer)
        Controls.Add(New Label With {.Text = etiqueta, .Left = 20, .Top = y + 4, .Width = 170})
        ctrl.SetBounds(200, y, ancho, If(ctrl.Height > 0, ctrl.Height, 24))
        Controls.Add(ctrl)
    End Sub

    Private Sub CargarCatalogos()
        ' One open connection is shared by all seven catalog queries.
        Using cn = variables.ObtenerConexion()
            cn.Open()
            CargarCombo(cn, cboRegimenReceptor, "FISCALREGIMENS")
            CargarCombo(cn, cboRegimeType, "REGIMENTYPES")
            CargarCombo(cn, cboTipoJornada, "TYPESOFJOURNEY")
            CargarCombo(cn, cboRiesgoPuesto, "POSITIONRISKS")
            CargarCombo(cn, cboEntidadFederativa, "STATES")
            CargarCombo(cn, cboContratoTipo, "CONTRACTTYPES")
            CargarCombo(cn, cboCfdiUse, "CFDIUSES")
        End Using
    End Sub

    ''' <summary>
    ''' Each active catalog row becomes one item, with codigo as the stored value and "codigo -
    ''' descripcion" as the visible label, ordered by code. The display and value members are set
    ''' before DataSource so the binding uses them at once. An empty catalog leaves the combo with
    ''' no items.
    ''' </summary>
    Private Sub CargarCombo(cn As MySqlConnection, combo As ComboBox, catalogo As String)
        Dim dt As New DataTable()
        Using cmd As New MySqlCommand("SELECT codigo, CONCAT(codigo, ' - ', descripcion) AS etiqueta FROM nomina_fiscal_catalogos WHERE catalogo=@catalogo AND activo=1 ORDER BY codigo", cn)
            cmd.Parameters.Add("@catalogo", MySqlDbType.String).Value = catalogo
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        combo.DisplayMember = "etiqueta"
        combo.ValueMember = "codigo"
        combo.DataSource = dt
    End Sub

    Private Sub CargarEmpleados()
        Dim dt As New DataTable()
        Using cn = variables.ObtenerConexion()
            cn.Open()
            ' IFNULL keeps the label from becoming NULL for an employee without a number, since
            ' MySQL CONCAT returns NULL if any argument is NULL. Only active employees are
            ' offered.
            Using cmd As New MySqlCommand("SELECT id, CONCAT(IFNULL(numero_empleado,''), ' - ', nombre, ' ', apellido) AS etiqueta FROM empleadosreal WHERE activo=1 ORDER BY nombre, apellido", cn)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        cboEmpleado.DisplayMember = "etiqueta"
        cboEmpleado.ValueMember = "id"
        cboEmpleado.DataSource = dt
    End Sub

    Private Sub CargarGrid(Optional filtro As String = "")
        Dim dt As New DataTable()
        Using cn = variables.ObtenerConexion()
            cn.Open()
            Dim sql = "SELECT nf.id, e.numero_empleado AS numero, CONCAT(e.nombre,' ',e.apellido) AS empleado, " &
                      "nf.regimen_fiscal_receptor, nf.regime_type, nf.tipo_jornada, nf.riesgo_puesto, nf.entidad_federativa, nf.codigo_postal, nf.cfdi_use, nf.activo " &
                      "FROM nomina_fiscal_empleados nf " &
                      "INNER JOIN empleadosreal e ON e.id = nf.id_empleado_real " &
                      "WHERE (@filtro = '' OR e.nombre LIKE CONCAT('%',@filtro,'%') OR e.apellido LIKE CONCAT('%',@filtro,'%') OR e.numero_empleado LIKE CONCAT('%',@filtro,'%')) " &
                      "ORDER BY e.nombre, e.apellido"
            Using cmd As New MySqlCommand(sql, cn)
                cmd.Parameters.Add("@filtro", MySqlDbType.String).Value = filtro
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        dgvEmpleados.DataSource = dt
        ' The id column stays in the bound table so SelectionChanged can read it, but it is hidden
        ' from the user. Contains guards the lookup by name.
        If dgvEmpleados.Columns.Contains("id") Then dgvEmpleados.Columns("id").Visible = False
    End Sub

    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        CargarGrid(txtBuscar.Text.Trim())
    End Sub

    Private Sub dgvEmpleados_SelectionChanged(sender As Object, e As EventArgs) Handles dgvEmpleados.SelectionChanged
        ' CurrentRow can be Nothing when the grid is empty or while it is being rebound.
        If dgvEmpleados.CurrentRow Is Nothing OrElse dgvEmpleados.CurrentRow.Cells("id").Value Is Nothing Then Return
        CargarDetalle(CInt(dgvEmpleados.CurrentRow.Cells("id").Value))
    End Sub

    ''' <summary>
    ''' Loads one record by its fiscal id. If no row comes back, it returns without touching the
    ''' controls or idSeleccionado.
    ''' </summary>
    Private Sub CargarDetalle(id As Integer)
        Using cn = variables.ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("SELECT * FROM nomina_fiscal_empleados WHERE id=@id", cn)
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = id
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return
                    idSeleccionado = id

                    ' The combo can only show values that are in its bound list. A record whose
                    ' employee is not active has no matching entry there.
                    cboEmpleado.SelectedValue = rd("id_empleado_real")
                    ' Locking the employee means a save after editing writes back the same
                    ' id_empleado_real that was loaded.
                    cboEmpleado.Enabled = False

                    cboRegimenReceptor.SelectedValue = rd("regimen_fiscal_receptor")
                    cboRegimeType.SelectedValue = rd("regime_type")
                    cboTipoJornada.SelectedValue = rd("tipo_jornada")
                    cboRiesgoPuesto.SelectedValue = rd("riesgo_puesto")
                    ' entidad_federativa may be NULL in the table, so DBNull clears the selection.
                    If rd("entidad_federativa") Is DBNull.Value Then cboEntidadFederativa.SelectedIndex = -1 Else cboEntidadFederativa.SelectedValue = rd("entidad_federativa")
                    ' A NULL postal code shows as empty text. Guardar will then refuse to save
                    ' until five characters are entered.
                    txtCodigoPostal.Text = If(rd("codigo_postal") Is DBNull.Value, "", rd("codigo_postal").ToString())
                    cboContratoTipo.SelectedValue = rd("contrato_tipo_sat")
                    ' The flag columns are read as numbers, and any nonzero value becomes True.
                    chkUnionizado.Checked = Convert.ToBoolean(rd("unionizado"))
                    cboCfdiUse.SelectedValue = rd("cfdi_use")
                    chkActivo.Checked = Convert.ToBoolean(rd("activo"))
                End Using
            End Using
        End Using
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarDetalle()
    End Sub

    ''' <summary>
    ''' Each default code is applied only when its combo has items. This avoids selecting into an
    ''' empty catalog.
    ''' </summary>
    Private Sub LimpiarDetalle()
        idSeleccionado = 0
        cboEmpleado.Enabled = True
        If cboEmpleado.Items.Count > 0 Then cboEmpleado.SelectedIndex = 0
        If cboRegimenReceptor.Items.Count > 0 Then cboRegimenReceptor.SelectedValue = "605"
        If cboRegimeType.Items.Count > 0 Then cboRegimeType.SelectedValue = "02"
        If cboTipoJornada.Items.Count > 0 Then cboTipoJornada.SelectedValue = "01"
        If cboRiesgoPuesto.Items.Count > 0 Then cboRiesgoPuesto.SelectedValue = "1"
        ' No state is preselected. With SelectedIndex at -1, SelectedValue is Nothing, and Guardar
        ' sends NULL for entidad_federativa.
        cboEntidadFederativa.SelectedIndex = -1
        txtCodigoPostal.Clear()
        If cboContratoTipo.Items.Count > 0 Then cboContratoTipo.SelectedValue = "01"
        chkUnionizado.Checked = False
        If cboCfdiUse.Items.Count > 0 Then cboCfdiUse.SelectedValue = "CN01"
        chkActivo.Checked = True
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        ' With an empty employee list, SelectedValue is Nothing and the save stops here.
        If cboEmpleado.SelectedValue Is Nothing Then
            MessageBox.Show("Selecciona el empleado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Only the trimmed length is tested. For example, " 01234 " passes as "01234", while
        ' "0123" is rejected.
        If String.IsNullOrWhiteSpace(txtCodigoPostal.Text) OrElse txtCodigoPostal.Text.Trim().Length <> 5 Then
            MessageBox.Show("Captura un código postal válido (5 dígitos) -- lo exige el CFDI 4.0 como código postal del receptor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' A new row is inserted unless it collides with a unique key of the table. In that
                ' case the existing row's settings and updated_at are overwritten instead.
                ' id_empleado_real is not in the update list, so a collision never changes which
                ' employee the row belongs to.
                Dim sql = "INSERT INTO nomina_fiscal_empleados " &
                          "(id_empleado_real, regimen_fiscal_receptor, regime_type, tipo_jornada, riesgo_puesto, entidad_federativa, " &
                          "codigo_postal, contrato_tipo_sat, unionizado, cfdi_use, activo, updated_at) " &
                          "VALUES (@idEmpleado, @regimen, @regimeType, @jornada, @riesgo, @entidad, @cp, @contrato, @unionizado, @cfdiUse, @activo, NOW()) " &
                          "ON DUPLICATE KEY UPDATE " &
                          "regimen_fiscal_receptor=@regimen, regime_type=@regimeType, tipo_jornada=@jornada, riesgo_puesto=@riesgo, " &
                          "entidad_federativa=@entidad, codigo_postal=@cp, contrato_tipo_sat=@contrato, unionizado=@unionizado, " &
                          "cfdi_use=@cfdiUse, activo=@activo, updated_at=NOW()"
                Using cmd As New MySqlCommand(sql, cn)
                    cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = CInt(cboEmpleado.SelectedValue)
                    cmd.Parameters.Add("@regimen", MySqlDbType.String).Value = cboRegimenReceptor.SelectedValue.ToString()
                    cmd.Parameters.Add("@regimeType", MySqlDbType.String).Value = cboRegimeType.SelectedValue.ToString()
                    cmd.Parameters.Add("@jornada", MySqlDbType.String).Value = cboTipoJornada.SelectedValue.ToString()
                    cmd.Parameters.Add("@riesgo", MySqlDbType.String).Value = cboRiesgoPuesto.SelectedValue.ToString()
                    ' The cast to Object gives both branches of If a common type, so the parameter
                    ' gets either DBNull or the state code string.
                    cmd.Parameters.Add("@entidad", MySqlDbType.String).Value = If(cboEntidadFederativa.SelectedValue Is Nothing, DBNull.Value, CType(cboEntidadFederativa.SelectedValue.ToString(), Object))
                    cmd.Parameters.Add("@cp", MySqlDbType.String).Value = txtCodigoPostal.Text.Trim()
                    cmd.Parameters.Add("@contrato", MySqlDbType.String).Value = cboContratoTipo.SelectedValue.ToString()
                    ' Checkbox states are stored as 1 or 0 integers, the same form CargarDetalle
                    ' reads back with Convert.ToBoolean.
                    cmd.Parameters.Add("@unionizado", MySqlDbType.Int32).Value = If(chkUnionizado.Checked, 1, 0)
                    cmd.Parameters.Add("@cfdiUse", MySqlDbType.String).Value = cboCfdiUse.SelectedValue.ToString()
                    cmd.Parameters.Add("@activo", MySqlDbType.Int32).Value = If(chkActivo.Checked, 1, 0)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' The grid reloads with the current search text, so a new record appears only if it
            ' matches that filter.
            CargarGrid(txtBuscar.Text.Trim())
            MessageBox.Show("Guardado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
