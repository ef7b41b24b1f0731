' A Windows Forms screen that maintains rows of nomina_fiscal_conceptos_mapeo, linking either an
' active payroll concept or a typed special origin and concept to a fiscal treatment and, for
' PERCEPCION_SAT or DEDUCCION_SAT, to a SAT catalog and code. The controls are laid out in code at
' load time, after which lists, grid and detail are filled. Choosing a treatment selects the
' matching catalog, which reloads the code list, which in turn reads the exemption rule into
' lblRegla; picking a grid row drives the same chain. Saving validates the form, may ask for
' confirmation based on lblRegla's text, upserts the row and reloads the grid.
Imports MySql.Data.MySqlClient

Partial Public Class mapeoConceptosFiscal
    'Mapeo entre los conceptos de nómina y los códigos SAT que se usan para
    'timbrar. Un mapeo puede ligarse a un concepto del catálogo o a un
    'concepto especial (origen_especial y concepto_especial).
    Private idSeleccionado As Integer = 0

    ''' <summary>
    ''' The order of the final calls matters: concepts must be loaded before LimpiarDetalle selects
    ''' index 0, and LimpiarDetalle runs after the grid is bound, so any row loaded by a
    ''' SelectionChanged during binding is reset to a blank, NO_TIMBRAR detail.
    ''' </summary>
    Private Sub mapeoConceptosFiscal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Mapeo de conceptos a códigos SAT"
        Me.ClientSize = New Size(1080, 660)
        Me.MinimumSize = New Size(900, 560)
        Me.StartPosition = FormStartPosition.CenterScreen

        dgvMapeos.SetBounds(20, 16, 1040, 260)
        dgvMapeos.ReadOnly = True
        dgvMapeos.AllowUserToAddRows = False
        dgvMapeos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvMapeos.MultiSelect = False
        dgvMapeos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(dgvMapeos)

        ' y is a running top coordinate; each labelled row below advances it by 36 pixels, with
        ' wider gaps for the rule label and checkboxes.
        Dim y As Integer = 290
        rbCatalogo.SetBounds(20, y, 220, 24) : rbEspecial.SetBounds(250, y, 260, 24)
        Me.Controls.AddRange(New Control() {rbCatalogo, rbEspecial})
        y += 32

        AddRow("Concepto (catálogo)", cboConcepto, y, 400) : y += 36
        AddRow("Origen especial", txtOrigenEspecial, y, 200) : y += 36
        AddRow("Concepto especial", txtConceptoEspecial, y, 300) : y += 36

        cboTratamiento.Items.AddRange(New Object() {"PERCEPCION_SAT", "DEDUCCION_SAT", "AJUSTA_PERCEPCION_BASE", "NO_TIMBRAR"})
        AddRow("Tratamiento fiscal", cboTratamiento, y, 250) : y += 36
        AddRow("Catálogo SAT", cboCatalogoSat, y, 200) : y += 36
        AddRow("Código SAT", cboCodigoSat, y, 500) : y += 36

        lblRegla.SetBounds(200, y, 820, 40) : lblRegla.Font = New Font(Me.Font, FontStyle.Regular)
        Me.Controls.Add(New Label() With {.Text = "Tratamiento (ley)", .Left = 20, .Top = y + 4, .Width = 170})
        Me.Controls.Add(lblRegla) : y += 46

        chkFormaGeneral.SetBounds(200, y, 260, 24) : Me.Controls.Add(chkFormaGeneral) : y += 30
        chkActivo.SetBounds(200, y, 120, 24) : Me.Controls.Add(chkActivo) : y += 40

        btnNuevo.SetBounds(20, y, 120, 34) : btnGuardar.SetBounds(150, y, 120, 34)
        Me.Controls.AddRange(New Control() {btnNuevo, btnGuardar})

        CargarConceptos()
        CargarCatalogosSat()
        CargarGrid()
        LimpiarDetalle()
        ActualizarModoOrigen()
    End Sub

    Private Sub AddRow(etiqueta As String, ctrl As Control, y As Integer, ancho As Integer)
        Me.Controls.Add(New Label() With {.Text = etiqueta, .Left = 20, .Top = y + 4, .Width = 170})
        ' Keeps the control's own height when it has one, otherwise uses 24 pixels, so combos and
        ' text boxes keep their natural height.
        ctrl.SetBounds(200, y, ancho, If(ctrl.Height > 0, ctrl.Height, 24))
        Me.Controls.Add(ctrl)
    End Sub

    Private Sub CargarConceptos()
        Dim dt As New DataTable()
        Using cn = variables.ObtenerConexion()
            cn.Open()
            ' Only active concepts are listed, each labelled "nombre (tipo)"; the id becomes the
            ' combo's SelectedValue used when saving a catalog mapping.
            Using cmd As New MySqlCommand("SELECT id, CONCAT(nombre, ' (', tipo, ')') AS etiqueta FROM conceptos_nomina WHERE activo=1 ORDER BY nombre", cn)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        cboConcepto.DisplayMember = "etiqueta"
        cboConcepto.ValueMember = "id"
        cboConcepto.DataSource = dt
    End Sub

    Private Sub CargarCatalogosSat()
        cboCatalogoSat.Items.Clear()
        ' These two literals must match the catalogo values in nomina_fiscal_catalogos and the
        ' strings compared in MostrarReglaExencion, the treatment handler and btnGuardar_Click.
        cboCatalogoSat.Items.AddRange(New Object() {"PERCEPTIONS", "DEDUCTIONS"})
    End Sub

    Private Sub cboCatalogoSat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCatalogoSat.SelectedIndexChanged
        CargarCodigosSat()
    End Sub

    Private Sub cboCodigoSat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCodigoSat.SelectedIndexChanged
        MostrarReglaExencion()
    End Sub

    ''' <summary>
    ''' The texts placed in lblRegla are not only for display: btnGuardar_Click checks whether they
    ''' start with "REQUIERE REVISIÓN" or "SIN REGLA", so rewording those messages changes which
    ''' saves ask for confirmation.
    ''' </summary>
    Private Sub MostrarReglaExencion()
        'Lee la fila vigente de nomina_fiscal_exenciones para la clave SAT elegida y la
        'traduce a una línea legible para el operador de RH; el checkbox de
        '"Se otorga en forma general" solo se habilita si la regla lo requiere.
        chkFormaGeneral.Enabled = False
        lblRegla.Text = ""
        ' Clearing the code list sets DataSource to Nothing, which fires this path with no value;
        ' the label then stays empty and the checkbox disabled.
        If cboCodigoSat.SelectedValue Is Nothing Then Return

        Const PERCEPTIONS As String = "PERCEPTIONS"
        ' With a deductions catalog, or none, no exemption lookup is done and the checkbox stays
        ' disabled.
        If cboCatalogoSat.SelectedItem Is Nothing OrElse cboCatalogoSat.SelectedItem.ToString() <> PERCEPTIONS Then
            lblRegla.Text = "Las deducciones no llevan corte gravado/exento."
            Return
        End If

        Dim claveSat As String = cboCodigoSat.SelectedValue.ToString()

        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' Among active rules that have not expired, the one with the latest vigente_desde
                ' wins; LIMIT 1 keeps only that row.
                Using cmd As New MySqlCommand("SELECT tipo_regla, porcentaje_exento, veces_uma_diaria, periodo_tope, requiere_forma_general, fundamento FROM nomina_fiscal_exenciones WHERE clave_sat=@c AND activo=1 AND (vigente_hasta IS NULL OR vigente_hasta >= CURDATE()) ORDER BY vigente_desde DESC LIMIT 1", cn)
                    cmd.Parameters.Add("@c", MySqlDbType.VarChar).Value = claveSat
                    Using rd = cmd.ExecuteReader()
                        If Not rd.Read() Then
                            lblRegla.Text = "SIN REGLA DE EXENCIÓN para esta clave: no se podrá timbrar hasta que exista en nomina_fiscal_exenciones."
                            Return
                        End If

                        Dim tipoRegla As String = rd.GetString("tipo_regla")
                        Dim fundamento As String = rd.GetString("fundamento")
                        ' Any nonzero value counts as requiring the general-grant flag.
                        Dim requiereFormaGeneral As Boolean = rd.GetInt32("requiere_forma_general") <> 0

                        ' Only the enabled state depends on the rule; chkFormaGeneral.Checked is
                        ' saved as is either way.
                        chkFormaGeneral.Enabled = requiereFormaGeneral

                        Select Case tipoRegla
                            Case "SIN_EXENCION"
                                lblRegla.Text = "Gravado al 100% — no está listado en el art. 93. (" & fundamento & ")"
                            Case "EXENTO_TOTAL"
                                lblRegla.Text = "Exento al 100%, sin tope. (" & fundamento & ")"
                            Case "REQUIERE_REVISION"
                                lblRegla.Text = "REQUIERE REVISIÓN — la exención depende de condiciones que el sistema no puede verificar. El timbrado se detendrá en este concepto. (" & fundamento & ")"
                            Case "TOPE_UMA"
                                ' Worked case: veces_uma_diaria 30 and periodo_tope "ANUAL" give
                                ' "Exento hasta 30 UMA (anual)"; the "0.##" format drops trailing
                                ' zeros, so 15.00 prints as 15 and 1.50 as 1.5.
                                lblRegla.Text = "Exento hasta " & rd.GetDecimal("veces_uma_diaria").ToString("0.##") & " UMA (" & rd.GetString("periodo_tope").ToLower() & "). (" & fundamento & ")"
                            Case "PORCENTAJE_TOPE_UMA"
                                ' For example, porcentaje_exento 50 and veces_uma_diaria 15 read
                                ' "Exento el 50% con tope de 15 UMA (...)", followed by the
                                ' lowercased period and fundamento.
                                lblRegla.Text = "Exento el " & rd.GetDecimal("porcentaje_exento").ToString("0.##") & "% con tope de " & rd.GetDecimal("veces_uma_diaria").ToString("0.##") & " UMA (" & rd.GetString("periodo_tope").ToLower() & "). (" & fundamento & ")"
                            Case Else
                                ' Unrecognised rule types are shown raw with their fundamento
                                ' rather than rejected.
                                lblRegla.Text = tipoRegla & " — " & fundamento
                        End Select
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Connection errors and NULL values in columns read with GetString or GetDecimal both
            ' end here, leaving the checkbox disabled and the error text in the label.
            lblRegla.Text = "No se pudo leer la regla de exención: " & ex.Message
        End Try
    End Sub

    Private Sub CargarCodigosSat()
        ' Unbinding first removes codes from the previous catalog; with no catalog selected the
        ' list simply stays empty.
        cboCodigoSat.DataSource = Nothing
        If cboCatalogoSat.SelectedItem Is Nothing Then Return
        Dim dt As New DataTable()
        Using cn = variables.ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("SELECT codigo, CONCAT(codigo, ' - ', descripcion) AS etiqueta FROM nomina_fiscal_catalogos WHERE catalogo=@catalogo AND activo=1 ORDER BY codigo", cn)
                cmd.Parameters.Add("@catalogo", MySqlDbType.VarChar).Value = cboCatalogoSat.SelectedItem.ToString()
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        cboCodigoSat.DisplayMember = "etiqueta"
        cboCodigoSat.ValueMember = "codigo"
        ' Binding a non-empty table selects its first code, which raises SelectedIndexChanged and
        ' so refreshes the exemption rule shown.
        cboCodigoSat.DataSource = dt
    End Sub

    ''' <summary>
    ''' Both radio buttons share this handler, so one switch fires it twice; that is harmless
    ''' because ActualizarModoOrigen only recomputes enabled states.
    ''' </summary>
    Private Sub rbOrigen_CheckedChanged(sender As Object, e As EventArgs) Handles rbCatalogo.CheckedChanged, rbEspecial.CheckedChanged
        ActualizarModoOrigen()
    End Sub

    Private Sub ActualizarModoOrigen()
        cboConcepto.Enabled = rbCatalogo.Checked
        txtOrigenEspecial.Enabled = rbEspecial.Checked
        txtConceptoEspecial.Enabled = rbEspecial.Checked
    End Sub

    Private Sub cboTratamiento_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTratamiento.SelectedIndexChanged
        ' Only PERCEPCION_SAT and DEDUCCION_SAT carry a SAT code; AJUSTA_PERCEPCION_BASE and
        ' NO_TIMBRAR leave both SAT combos disabled.
        Dim requiereCodigo = cboTratamiento.SelectedItem IsNot Nothing AndAlso (cboTratamiento.SelectedItem.ToString() = "PERCEPCION_SAT" OrElse cboTratamiento.SelectedItem.ToString() = "DEDUCCION_SAT")
        cboCatalogoSat.Enabled = requiereCodigo : cboCodigoSat.Enabled = requiereCodigo

        If Not requiereCodigo Then
            ' Clearing both combos here is what makes a later save send NULL catalog and code for
            ' those treatments.
            cboCatalogoSat.SelectedIndex = -1 : cboCodigoSat.DataSource = Nothing
            Return
        End If

        Const CATALOGO_PERCEPCIONES As String = "PERCEPTIONS"
        Const CATALOGO_DEDUCCIONES As String = "DEDUCTIONS"

        If cboTratamiento.SelectedItem.ToString() = "PERCEPCION_SAT" Then
            ' Setting the item raises cboCatalogoSat_SelectedIndexChanged, which loads the codes
            ' for that catalog; if it was already selected no event fires and the current list is
            ' kept.
            cboCatalogoSat.SelectedItem = CATALOGO_PERCEPCIONES
        Else
            cboCatalogoSat.SelectedItem = CATALOGO_DEDUCCIONES
        End If
    End Sub

    Private Sub CargarGrid()
        Dim dt As New DataTable()
        Using cn = variables.ObtenerConexion()
            cn.Open()
            ' NULLs are turned into empty strings only for display in the grid.
            Using cmd As New MySqlCommand("SELECT id, nombre_referencia, IFNULL(origen_especial,'') AS origen_especial, tratamiento, IFNULL(catalogo_sat,'') AS catalogo_sat, IFNULL(codigo_sat,'') AS codigo_sat, activo FROM nomina_fiscal_conceptos_mapeo ORDER BY nombre_referencia", cn)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        dgvMapeos.DataSource = dt
        ' The id column stays in the data, hidden, because SelectionChanged reads it to load the
        ' detail.
        If dgvMapeos.Columns.Contains("id") Then dgvMapeos.Columns("id").Visible = False
    End Sub

    Private Sub dgvMapeos_SelectionChanged(sender As Object, e As EventArgs) Handles dgvMapeos.SelectionChanged
        ' CurrentRow is Nothing when the grid is empty, so nothing is loaded.
        If dgvMapeos.CurrentRow Is Nothing OrElse dgvMapeos.CurrentRow.Cells("id").Value Is Nothing Then Return
        CargarDetalle(CInt(dgvMapeos.CurrentRow.Cells("id").Value))
    End Sub

    ''' <summary>
    ''' Setting the treatment first lets its handler pick the catalog and enable the combos; the
    ''' stored catalog is then applied and the codes reloaded explicitly so codigo_sat exists in the
    ''' list before it is selected. Example: a DEDUCCION_SAT row selects DEDUCTIONS via the handler,
    ''' reloads codes and then selects its stored code, which refreshes the rule label.
    ''' </summary>
    Private Sub CargarDetalle(id As Integer)
        Using cn = variables.ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("SELECT * FROM nomina_fiscal_conceptos_mapeo WHERE id=@id", cn)
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = id
                Using rd = cmd.ExecuteReader()
                    ' If the id no longer exists, the form keeps whatever detail it already
                    ' showed.
                    If Not rd.Read() Then Return
                    idSeleccionado = id
                    If rd("id_concepto_nomina") IsNot DBNull.Value Then
                        rbCatalogo.Checked = True
                        cboConcepto.SelectedValue = rd("id_concepto_nomina")
                    Else
                        rbEspecial.Checked = True
                        txtOrigenEspecial.Text = If(rd("origen_especial") Is DBNull.Value, "", rd("origen_especial").ToString())
                        txtConceptoEspecial.Text = If(rd("concepto_especial") Is DBNull.Value, "", rd("concepto_especial").ToString())
                    End If
                    cboTratamiento.SelectedItem = rd("tratamiento").ToString()
                    If rd("catalogo_sat") IsNot DBNull.Value Then
                        cboCatalogoSat.SelectedItem = rd("catalogo_sat").ToString()
                        CargarCodigosSat()
                        cboCodigoSat.SelectedValue = rd("codigo_sat")
                    End If
                    ' A NULL otorgado_forma_general is shown as checked, the same default
                    ' LimpiarDetalle uses.
                    chkFormaGeneral.Checked = rd("otorgado_forma_general") Is DBNull.Value OrElse Convert.ToBoolean(rd("otorgado_forma_general"))
                    ' Convert.ToBoolean accepts activo whether it arrives as a number or a
                    ' boolean.
                    chkActivo.Checked = Convert.ToBoolean(rd("activo"))
                End Using
            End Using
        End Using
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarDetalle()
    End Sub

    Private Sub LimpiarDetalle()
        idSeleccionado = 0
        rbCatalogo.Checked = True
        ' Guards against an empty concepts list, where index 0 would be out of range.
        If cboConcepto.Items.Count > 0 Then cboConcepto.SelectedIndex = 0
        txtOrigenEspecial.Clear() : txtConceptoEspecial.Clear()
        ' Selecting NO_TIMBRAR, when it changes the selection, runs the treatment handler, which
        ' disables and clears both SAT combos.
        cboTratamiento.SelectedItem = "NO_TIMBRAR" : chkFormaGeneral.Checked = True : chkActivo.Checked = True
        lblRegla.Text = ""
    End Sub

    ''' <summary>
    ''' Checks run in order and each failure shows a warning and returns before any database access.
    ''' </summary>
    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        If cboTratamiento.SelectedItem Is Nothing Then
            MessageBox.Show("Selecciona el tratamiento fiscal.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim tratamiento = cboTratamiento.SelectedItem.ToString()
        Dim requiereCodigo = (tratamiento = "PERCEPCION_SAT" OrElse tratamiento = "DEDUCCION_SAT")
        If requiereCodigo AndAlso (cboCatalogoSat.SelectedItem Is Nothing OrElse cboCodigoSat.SelectedValue Is Nothing) Then
            MessageBox.Show("Este tratamiento requiere catálogo y código SAT.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Rejects a catalog that no longer matches the treatment, for example DEDUCTIONS left
        ' selected with PERCEPCION_SAT.
        If requiereCodigo AndAlso cboCatalogoSat.SelectedItem.ToString() <> If(tratamiento = "PERCEPCION_SAT", "PERCEPTIONS", "DEDUCTIONS") Then
            MessageBox.Show("El catálogo SAT no corresponde al tratamiento fiscal.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If rbCatalogo.Checked AndAlso cboConcepto.SelectedValue Is Nothing Then
            MessageBox.Show("Selecciona el concepto del catálogo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If rbEspecial.Checked AndAlso (String.IsNullOrWhiteSpace(txtOrigenEspecial.Text) OrElse String.IsNullOrWhiteSpace(txtConceptoEspecial.Text)) Then
            MessageBox.Show("Captura origen y concepto especial.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        'Si la regla vigente pide revisión manual del contador, avisar antes de guardar para
        'no dejar silenciosamente un concepto cuya exención depende de condiciones
        'que el sistema no puede verificar.
        If tratamiento = "PERCEPCION_SAT" AndAlso lblRegla.Text.StartsWith("REQUIERE REVISIÓN") Then
            Dim confirmar = MessageBox.Show(
                "La clave SAT seleccionada tiene una exención condicionada que el sistema no puede verificar por su cuenta, así que el timbrado se DETENDRÁ en este concepto." & Environment.NewLine & Environment.NewLine &
                lblRegla.Text & Environment.NewLine & Environment.NewLine &
                "Puedes guardar el mapeo de todas formas, pero habrá que resolverlo con el contador antes de timbrar." & Environment.NewLine & Environment.NewLine &
                "¿Guardar así?",
                Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If confirmar <> DialogResult.Yes Then Return
        ElseIf tratamiento = "PERCEPCION_SAT" AndAlso lblRegla.Text.StartsWith("SIN REGLA") Then
            Dim confirmar = MessageBox.Show(
                "No hay regla de exención vigente para esta clave SAT, así que no se podrá timbrar ningún empleado que traiga este concepto." & Environment.NewLine & Environment.NewLine &
                "¿Guardar de todas formas?",
                Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If confirmar <> DialogResult.Yes Then Return
        End If

        ' For catalog mappings the reference name is the combo's display text, "nombre (tipo)";
        ' for special ones it is the trimmed concept text.
        Dim nombre = If(rbCatalogo.Checked, cboConcepto.Text, txtConceptoEspecial.Text.Trim())
        ' The stored SAT description is the displayed "codigo - descripcion" text, or NULL when no
        ' code applies.
        Dim descripcionSat As String = If(requiereCodigo, cboCodigoSat.Text, Nothing)

        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                If rbCatalogo.Checked Then
                    ' ON DUPLICATE KEY UPDATE makes this an upsert: whether a new row is inserted
                    ' or an existing one is overwritten depends on the table's unique keys, not on
                    ' the row selected in the grid.
                    Using cmd As New MySqlCommand("INSERT INTO nomina_fiscal_conceptos_mapeo (id_concepto_nomina, nombre_referencia, tratamiento, catalogo_sat, codigo_sat, descripcion_sat, otorgado_forma_general, activo, updated_at) VALUES (@idConcepto, @nombre, @tratamiento, @catalogo, @codigo, @descripcion, @formaGeneral, @activo, NOW()) ON DUPLICATE KEY UPDATE nombre_referencia=@nombre, tratamiento=@tratamiento, catalogo_sat=@catalogo, codigo_sat=@codigo, descripcion_sat=@descripcion, otorgado_forma_general=@formaGeneral, activo=@activo, updated_at=NOW()", cn)
                        cmd.Parameters.Add("@idConcepto", MySqlDbType.Int32).Value = CInt(cboConcepto.SelectedValue)
                        AgregarParametrosComunes(cmd, nombre, tratamiento, requiereCodigo, descripcionSat)
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    Using cmd As New MySqlCommand("INSERT INTO nomina_fiscal_conceptos_mapeo (origen_especial, concepto_especial, nombre_referencia, tratamiento, catalogo_sat, codigo_sat, descripcion_sat, otorgado_forma_general, activo, updated_at) VALUES (@origen, @concepto, @nombre, @tratamiento, @catalogo, @codigo, @descripcion, @formaGeneral, @activo, NOW()) ON DUPLICATE KEY UPDATE nombre_referencia=@nombre, tratamiento=@tratamiento, catalogo_sat=@catalogo, codigo_sat=@codigo, descripcion_sat=@descripcion, otorgado_forma_general=@formaGeneral, activo=@activo, updated_at=NOW()", cn)
                        cmd.Parameters.Add("@origen", MySqlDbType.VarChar).Value = txtOrigenEspecial.Text.Trim()
                        cmd.Parameters.Add("@concepto", MySqlDbType.VarChar).Value = txtConceptoEspecial.Text.Trim()
                        AgregarParametrosComunes(cmd, nombre, tratamiento, requiereCodigo, descripcionSat)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            End Using
            ' The grid reload sits inside the Try, so a failure while reloading is also reported
            ' as a save error; rebinding may also reload the first row into the detail.
            CargarGrid()
            MessageBox.Show("Guardado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Called only after btnGuardar_Click has validated the form, so when requiereCodigo is True
    ''' the catalog item and code value are not Nothing; If() evaluates only the chosen branch, so
    ''' ToString is not reached otherwise.
    ''' </summary>
    Private Sub AgregarParametrosComunes(cmd As MySqlCommand, nombre As String, tratamiento As String, requiereCodigo As Boolean, descripcionSat As String)
        cmd.Parameters.Add("@nombre", MySqlDbType.VarChar).Value = nombre
        cmd.Parameters.Add("@tratamiento", MySqlDbType.VarChar).Value = tratamiento
        ' CType to Object gives both If branches one type so a string or DBNull.Value can be
        ' returned.
        cmd.Parameters.Add("@catalogo", MySqlDbType.VarChar).Value = If(requiereCodigo, CType(cboCatalogoSat.SelectedItem.ToString(), Object), DBNull.Value)
        cmd.Parameters.Add("@codigo", MySqlDbType.VarChar).Value = If(requiereCodigo, CType(cboCodigoSat.SelectedValue.ToString(), Object), DBNull.Value)
        cmd.Parameters.Add("@descripcion", MySqlDbType.VarChar).Value = If(descripcionSat Is Nothing, CType(DBNull.Value, Object), CType(descripcionSat, Object))
        ' Checkbox states are written as 1 or 0 integers.
        cmd.Parameters.Add("@formaGeneral", MySqlDbType.Int32).Value = If(chkFormaGeneral.Checked, 1, 0)
        cmd.Parameters.Add("@activo", MySqlDbType.Int32).Value = If(chkActivo.Checked, 1, 0)
    End Sub
End Class
