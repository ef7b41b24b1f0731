' A Windows Forms screen for maintaining the incidence types stored in the MySQL table
' rh_incidencia_tipos. It lists them in a grid with an optional text filter, and selecting a row
' loads it into the capture fields through CargarDetalle. From there the row can be inserted,
' updated or switched active/inactive. The fields idSeleccionado, claveOriginal and
' idConceptoCargado are set by CargarDetalle and reset by LimpiarCampos; idSeleccionado = 0 means
' the form is in new-entry mode. Keys listed in ClavesDelMotor are guarded in Validar,
' btnActualizar_Click and CambiarActivo, and CargarDetalle also locks their controls. Every
' successful write reloads the grid with the current search text and then clears the fields.
Imports MySql.Data.MySqlClient

Partial Public Class rhTiposIncidencia

    ''' <summary>
    ''' Id of the row currently loaded in the fields. With 0, Guardar inserts a new row and both
    ''' Actualizar and CambiarActivo return without doing anything.
    ''' </summary>
    Private idSeleccionado As Integer = 0

    ' Concepto con el que llegó el tipo cargado; 0 si no tiene o si no hay tipo cargado.
    Private idConceptoCargado As Integer = 0

    ' La clave con la que llegó el tipo. El motor de nómina busca algunos tipos por clave, así
    ' que a esos no se les puede cambiar ni desactivar.
    Private claveOriginal As String = ""

    ' Claves que usa el cálculo de nómina. Las comparaciones son sin distinguir mayúsculas porque
    ' MySQL tampoco las distingue al buscar por clave.
    Private Shared ReadOnly ClavesDelMotor As String() = {
        "RETARDO_JUSTIFICADO"
    }

    ''' <summary>
    ''' CargarConceptos must run before LimpiarCampos, which only sets the combo when it has items.
    ''' Binding the grid can select its first row and load it through SelectionChanged, so
    ''' LimpiarCampos runs last to open the form in new-entry mode.
    ''' </summary>
    Private Sub rhTiposIncidencia_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        TemaVisual.AplicarTema(Me)
        CargarConceptos()
        CargarGrid()
        LimpiarCampos()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Tipos de incidencia"
        Me.StartPosition = FormStartPosition.CenterScreen
        ' En pantallas chicas la forma usa scroll en vez de partir la captura.
        Me.ClientSize = New Size(980, 560)
        Me.MinimumSize = New Size(980, 560)
        Me.AutoScroll = True

        lblBuscar.Text = "Buscar"
        lblBuscar.AutoSize = True
        lblBuscar.Location = New Point(24, 24)

        txtBuscar.Location = New Point(120, 22)
        txtBuscar.Size = New Size(300, 22)

        btnBuscar.Text = "Buscar"
        btnBuscar.Location = New Point(440, 20)
        btnBuscar.Size = New Size(90, 28)

        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Point(540, 20)
        btnRefrescar.Size = New Size(90, 28)

        lblClave.Text = "Clave"
        lblClave.AutoSize = True
        lblClave.Location = New Point(24, 68)

        txtClave.Location = New Point(120, 65)
        txtClave.Size = New Size(140, 22)
        ' AgregarParametros upper-cases the key again with ToUpperInvariant before saving, so the
        ' stored key is upper case whatever the box holds.
        txtClave.MaxLength = 20
        txtClave.CharacterCasing = CharacterCasing.Upper

        lblNombre.Text = "Nombre"
        lblNombre.AutoSize = True
        lblNombre.Location = New Point(290, 68)

        txtNombre.Location = New Point(360, 65)
        txtNombre.Size = New Size(270, 22)
        txtNombre.MaxLength = 120

        lblConcepto.Text = "Concepto de nómina"
        lblConcepto.AutoSize = True
        lblConcepto.Location = New Point(24, 100)

        cboConcepto.Location = New Point(160, 97)
        cboConcepto.Size = New Size(470, 24)
        ' DropDownList allows only listed items, so the selected value is either a concept id or
        ' the 0 of "(ninguno)", or there is no selection at all.
        cboConcepto.DropDownStyle = ComboBoxStyle.DropDownList

        ' Las perillas que importan: qué hace la falta con la nómina y si afecta al IMSS.
        grpComportamiento.Text = "Comportamiento"
        grpComportamiento.Location = New Point(650, 60)
        grpComportamiento.Size = New Size(300, 240)

        chkAfectaAsistencia.Text = "Afecta la asistencia del día"
        chkAfectaAsistencia.Location = New Point(15, 25)
        chkAfectaAsistencia.AutoSize = True
        ' These starting check states match the defaults that LimpiarCampos restores for a new
        ' entry.
        chkAfectaAsistencia.Checked = True

        chkConGoce.Text = "Con goce de sueldo"
        chkConGoce.Location = New Point(15, 52)
        chkConGoce.AutoSize = True

        chkCuentaDiaLaborado.Text = "Cuenta como día laborado"
        chkCuentaDiaLaborado.Location = New Point(15, 79)
        chkCuentaDiaLaborado.AutoSize = True

        chkDescuentaSeptimo.Text = "Descuenta el séptimo día"
        chkDescuentaSeptimo.Location = New Point(15, 106)
        chkDescuentaSeptimo.AutoSize = True

        chkRequiereAutorizacion.Text = "Requiere autorización"
        chkRequiereAutorizacion.Location = New Point(15, 133)
        chkRequiereAutorizacion.AutoSize = True
        chkRequiereAutorizacion.Checked = True

        chkRequiereDocumento.Text = "Requiere documento"
        chkRequiereDocumento.Location = New Point(15, 160)
        chkRequiereDocumento.AutoSize = True

        chkAfectaImss.Text = "Afecta al IMSS (ausentismo)"
        chkAfectaImss.Location = New Point(15, 187)
        chkAfectaImss.AutoSize = True

        chkActivo.Text = "Activo"
        chkActivo.Location = New Point(15, 214)
        chkActivo.AutoSize = True
        chkActivo.Checked = True

        grpComportamiento.Controls.AddRange(New Control() {
            chkAfectaAsistencia, chkConGoce, chkCuentaDiaLaborado, chkDescuentaSeptimo,
            chkRequiereAutorizacion, chkRequiereDocumento, chkAfectaImss, chkActivo
        })

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(650, 315)
        btnNuevo.Size = New Size(140, 30)
        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(650, 353)
        btnGuardar.Size = New Size(140, 30)
        btnActualizar.Text = "Actualizar"
        btnActualizar.Location = New Point(650, 391)
        btnActualizar.Size = New Size(140, 30)
        btnDesactivar.Text = "Desactivar"
        btnDesactivar.Location = New Point(810, 353)
        btnDesactivar.Size = New Size(140, 30)
        btnActivar.Text = "Activar"
        btnActivar.Location = New Point(810, 391)
        btnActivar.Size = New Size(140, 30)

        dgvTipos.Location = New Point(24, 140)
        dgvTipos.Size = New Size(600, 380)
        dgvTipos.AllowUserToAddRows = False
        dgvTipos.AllowUserToDeleteRows = False
        dgvTipos.ReadOnly = True
        dgvTipos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvTipos.MultiSelect = False
        dgvTipos.RowHeadersVisible = False
        ' Only the five columns below are shown. Each one binds through a DataPropertyName equal
        ' to its Name, so every name must match an alias in CargarGrid's SELECT, or that column
        ' shows empty.
        dgvTipos.AutoGenerateColumns = False
        dgvTipos.Columns.Clear()
        ' dgvTipos_SelectionChanged reads the row id from this "id" column.
        dgvTipos.Columns.Add("id", "ID")
        dgvTipos.Columns.Add("clave", "Clave")
        dgvTipos.Columns.Add("nombre", "Nombre")
        dgvTipos.Columns.Add("goce_texto", "Goce")
        dgvTipos.Columns.Add("activo_texto", "Activo")
        For Each col As DataGridViewColumn In dgvTipos.Columns
            col.DataPropertyName = col.Name
        Next
        dgvTipos.Columns("id").Width = 50
        dgvTipos.Columns("clave").Width = 110
        dgvTipos.Columns("nombre").Width = 250
        dgvTipos.Columns("goce_texto").Width = 70
        dgvTipos.Columns("activo_texto").Width = 70

        Me.Controls.AddRange(New Control() {
            lblBuscar, txtBuscar, btnBuscar, btnRefrescar,
            lblClave, txtClave, lblNombre, txtNombre, lblConcepto, cboConcepto,
            grpComportamiento, dgvTipos,
            btnNuevo, btnGuardar, btnActualizar, btnDesactivar, btnActivar
        })
    End Sub

    ' El combo se llena con los conceptos de nómina activos. El renglón "(ninguno)" sirve de valor
    ' en blanco y deja el tipo sin ligar.
    Private Sub CargarConceptos()
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("descripcion", GetType(String))
        ' The "(ninguno)" row is added before the query, so the combo still gets this row if
        ' loading the concepts fails and the catch only warns.
        tabla.Rows.Add(0, "(ninguno)")

        Try
            Using conn = ObtenerConexion()
                conn.Open()
                ' Only active concepts are listed. A type linked to an inactive concept will find
                ' no matching item when CargarDetalle selects it. If nombre or tipo is NULL,
                ' CONCAT yields NULL and the description shows empty; otherwise nombre "X" with
                ' tipo "Y" shows "X (Y)".
                Using da As New MySqlDataAdapter("SELECT id, CONCAT(nombre, ' (', tipo, ')') AS descripcion FROM conceptos_nomina WHERE activo = 1 ORDER BY tipo, nombre", conn)
                    Dim tConceptos As New DataTable()
                    da.Fill(tConceptos)
                    For Each fila As DataRow In tConceptos.Rows
                        tabla.Rows.Add(Convert.ToInt32(fila("id")), fila("descripcion").ToString())
                    Next
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los conceptos de nómina: " & ex.Message, "Tipos de incidencia",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' DisplayMember and ValueMember are set before DataSource so the binding uses them as soon
        ' as the table is attached.
        cboConcepto.DisplayMember = "descripcion"
        cboConcepto.ValueMember = "id"
        cboConcepto.DataSource = tabla
    End Sub

    ''' <summary>
    ''' An empty filter lists every type. Any other text is trimmed and matched as a substring of
    ''' clave or nombre, so "  ret " searches for "ret".
    ''' </summary>
    Private Sub CargarGrid(Optional filtro As String = "")
        Try
            Using conn = ObtenerConexion()
                conn.Open()
                Dim sql As String = "SELECT id, clave, nombre, " &
                    "IF(con_goce_sueldo = 1, 'Si', 'No') AS goce_texto, " &
                    "IF(activo = 1, 'Si', 'No') AS activo_texto " &
                    "FROM rh_incidencia_tipos " &
                    "WHERE @filtro = '' " &
                    "OR clave LIKE CONCAT('%', @filtro, '%') " &
                    "OR nombre LIKE CONCAT('%', @filtro, '%') " &
                    "ORDER BY activo DESC, nombre"
                Using da As New MySqlDataAdapter(sql, conn)
                    da.SelectCommand.Parameters.AddWithValue("@filtro", filtro.Trim())
                    Dim tabla As New DataTable()
                    da.Fill(tabla)
                    ' Replacing the DataSource can raise SelectionChanged and load a row, which is
                    ' why the callers run LimpiarCampos after reloading.
                    dgvTipos.DataSource = tabla
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar los tipos de incidencia: " & ex.Message, "Tipos de incidencia",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Arranca un alta nueva con los valores que más se repiten. Activo por default.
    Private Sub LimpiarCampos()
        ' Clearing the three state fields here is what puts Guardar back into insert mode.
        idSeleccionado = 0
        claveOriginal = ""
        idConceptoCargado = 0
        txtClave.Clear()
        txtNombre.Clear()
        If cboConcepto.Items.Count > 0 Then
            ' SelectedValue 0 selects the "(ninguno)" row added in CargarConceptos.
            cboConcepto.SelectedValue = 0
        End If
        chkAfectaAsistencia.Checked = True
        chkConGoce.Checked = False
        chkCuentaDiaLaborado.Checked = False
        chkDescuentaSeptimo.Checked = False
        chkRequiereAutorizacion.Checked = True
        chkRequiereDocumento.Checked = False
        chkAfectaImss.Checked = False
        chkActivo.Checked = True
        ' In new-entry mode only Guardar is available. The key is editable again because
        ' CargarDetalle may have locked it for a protected type.
        btnGuardar.Enabled = True
        btnActualizar.Enabled = False
        btnDesactivar.Enabled = False
        btnActivar.Enabled = False
        txtClave.ReadOnly = False
        txtClave.Focus()
    End Sub

    Private Function EsClaveDelMotor(clave As String) As Boolean
        ' The comparison is ordinal and ignores case, so "retardo_justificado" matches. A key of
        ' Nothing never matches.
        Return ClavesDelMotor.Any(Function(c) String.Equals(c, clave, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function Validar() As Boolean
        ' La clave es la firma con la que el motor de nómina reconoce el tipo; por eso no se cambia.
        If idSeleccionado > 0 AndAlso EsClaveDelMotor(claveOriginal) AndAlso
           Not String.Equals(claveOriginal, txtClave.Text.Trim(), StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("La clave """ & claveOriginal & """ la usa el cálculo de nómina y no se puede cambiar." &
                            Environment.NewLine & Environment.NewLine &
                            "Sí puedes cambiarle el nombre y las demás casillas. Si necesitas un tipo distinto, da uno de alta con otra clave.",
                            "Tipos de incidencia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The original key is put back so the next attempt can pass this check without
            ' retyping it.
            txtClave.Text = claveOriginal
            Return False
        End If
        If txtClave.Text.Trim() = "" Then
            MessageBox.Show("Captura la clave.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtClave.Focus()
            Return False
        End If
        If txtNombre.Text.Trim() = "" Then
            MessageBox.Show("Captura el nombre.", "Validación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Return False
        End If
        Return True
    End Function

    ' Alta y actualización llevan exactamente los mismos campos; solo cambia la sentencia.
    Private Sub AgregarParametros(cmd As MySqlCommand)
        cmd.Parameters.AddWithValue("@clave", txtClave.Text.Trim().ToUpperInvariant())
        cmd.Parameters.AddWithValue("@nombre", txtNombre.Text.Trim())
        ' Each flag is sent as the integer 1 or 0, the same encoding CargarDetalle reads back by
        ' comparing the column with 1.
        cmd.Parameters.AddWithValue("@afectaAsistencia", If(chkAfectaAsistencia.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@conGoce", If(chkConGoce.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@cuentaDia", If(chkCuentaDiaLaborado.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@descuentaSeptimo", If(chkDescuentaSeptimo.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@requiereAut", If(chkRequiereAutorizacion.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@requiereDoc", If(chkRequiereDocumento.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@afectaImss", If(chkAfectaImss.Checked, 1, 0))
        cmd.Parameters.AddWithValue("@activo", If(chkActivo.Checked, 1, 0))

        ' A DBNull or unparsable selection stays 0. For example, SelectedValue 0 is sent
        ' as DBNull, and SelectedValue 7 is sent as 7. With no selection at all, a loaded type
        ' keeps the concept it already had.
        Dim idConcepto As Integer = 0
        If cboConcepto.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboConcepto.SelectedValue) Then
            Integer.TryParse(cboConcepto.SelectedValue.ToString(), idConcepto)
        ElseIf cboConcepto.SelectedIndex = -1 AndAlso idSeleccionado > 0 Then
            idConcepto = idConceptoCargado
        End If
        ' CObj gives both branches of If the common type Object, so the parameter can carry either
        ' the integer or DBNull.
        cmd.Parameters.AddWithValue("@idConcepto", If(idConcepto > 0, CObj(idConcepto), DBNull.Value))
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        ' Validation runs before any connection is opened, so a rejected form touches nothing in
        ' the database.
        If Not Validar() Then Exit Sub
        Try
            Using conn = ObtenerConexion()
                conn.Open()
                Using cmd As New MySqlCommand("INSERT INTO rh_incidencia_tipos(clave, nombre, afecta_asistencia, con_goce_sueldo, " &
                                              "cuenta_como_dia_laborado, descuenta_septimo_dia, requiere_autorizacion, " &
                                              "requiere_documento, afecta_imss, id_concepto_nomina, activo) " &
                                              "VALUES(@clave, @nombre, @afectaAsistencia, @conGoce, @cuentaDia, " &
                                              "@descuentaSeptimo, @requiereAut, @requiereDoc, @afectaImss, @idConcepto, @activo)",
                                              conn)
                    AgregarParametros(cmd)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' The grid is reloaded with the current search text, keeping the user's filter, and
            ' then the fields are reset for the next entry.
            CargarGrid(txtBuscar.Text)
            LimpiarCampos()
        Catch ex As MySqlException When ex.Number = 1062
            MessageBox.Show("Ya existe un tipo de incidencia con esa clave.", "Tipos de incidencia",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtClave.Focus()
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, "Tipos de incidencia",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        ' Updating needs a loaded row; without one the button does nothing.
        If idSeleccionado = 0 Then Exit Sub
        If Not Validar() Then Exit Sub
        ' Deactivation through the Activo checkbox is blocked here for protected keys. This
        ' mirrors the check in CambiarActivo, and the checkbox is set back to checked.
        If Not chkActivo.Checked AndAlso EsClaveDelMotor(claveOriginal) Then
            MessageBox.Show("El tipo """ & claveOriginal & """ lo usa el cálculo de nómina y no se puede desactivar.",
                            "Tipos de incidencia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            chkActivo.Checked = True
            Exit Sub
        End If
        Try
            Using conn = ObtenerConexion()
                conn.Open()
                ' Every editable column is rewritten from the form, and updated_at is stamped with
                ' the server's clock.
                Using cmd As New MySqlCommand("UPDATE rh_incidencia_tipos SET clave=@clave, nombre=@nombre, " &
                                              "afecta_asistencia=@afectaAsistencia, con_goce_sueldo=@conGoce, " &
                                              "cuenta_como_dia_laborado=@cuentaDia, descuenta_septimo_dia=@descuentaSeptimo, " &
                                              "requiere_autorizacion=@requiereAut, requiere_documento=@requiereDoc, " &
                                              "afecta_imss=@afectaImss, id_concepto_nomina=@idConcepto, " &
                                              "activo=@activo, updated_at=NOW() WHERE id=@id", conn)
                    AgregarParametros(cmd)
                    ' @id is added after the shared parameters because only the UPDATE statement
                    ' uses it.
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarGrid(txtBuscar.Text)
            LimpiarCampos()
        Catch ex As MySqlException When ex.Number = 1062
            MessageBox.Show("Ya existe otro tipo de incidencia con esa clave.", "Tipos de incidencia",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtClave.Focus()
        Catch ex As Exception
            MessageBox.Show("Error al actualizar: " & ex.Message, "Tipos de incidencia",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Only activo and updated_at change here. Other unsaved edits in the fields are lost when
    ''' LimpiarCampos runs after the reload.
    ''' </summary>
    Private Sub CambiarActivo(activo As Boolean)
        If idSeleccionado = 0 Then Exit Sub
        ' Only deactivation is blocked for protected keys; activating one is always allowed
        ' through.
        If Not activo AndAlso EsClaveDelMotor(claveOriginal) Then
            MessageBox.Show("El tipo """ & claveOriginal & """ lo usa el cálculo de nómina y no se puede desactivar." &
                            Environment.NewLine & Environment.NewLine &
                            "Si desapareciera de la lista, quien captura no tendría cómo registrar un retardo justificado y el motor dejaría de reconocerlo.",
                            "Tipos de incidencia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            Using conn = ObtenerConexion()
                conn.Open()
                ' The key is not written here, so no duplicate-key case is caught, unlike the
                ' insert and update paths.
                Using cmd As New MySqlCommand("UPDATE rh_incidencia_tipos SET activo=@activo, updated_at=NOW() WHERE id=@id", conn)
                    cmd.Parameters.AddWithValue("@activo", If(activo, 1, 0))
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarGrid(txtBuscar.Text)
            LimpiarCampos()
        Catch ex As Exception
            MessageBox.Show("Error al cambiar el estado: " & ex.Message, "Tipos de incidencia",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnDesactivar_Click(sender As Object, e As EventArgs) Handles btnDesactivar.Click
        CambiarActivo(False)
    End Sub

    Private Sub btnActivar_Click(sender As Object, e As EventArgs) Handles btnActivar.Click
        CambiarActivo(True)
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        LimpiarCampos()
    End Sub

    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        CargarGrid(txtBuscar.Text)
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        ' The search box is cleared before reloading, so the grid shows every type again.
        txtBuscar.Clear()
        CargarGrid()
        LimpiarCampos()
    End Sub

    Private Sub dgvTipos_SelectionChanged(sender As Object, e As EventArgs) Handles dgvTipos.SelectionChanged
        ' CurrentRow is Nothing when the grid is empty or being rebound.
        If dgvTipos.CurrentRow Is Nothing Then Exit Sub
        If dgvTipos.CurrentRow.Cells("id").Value Is Nothing Then Exit Sub
        Dim id As Integer
        ' TryParse skips rows whose id cell does not hold a number, for example a DBNull that
        ' converts to "".
        If Integer.TryParse(dgvTipos.CurrentRow.Cells("id").Value.ToString(), id) Then CargarDetalle(id)
    End Sub

    Private Sub CargarDetalle(id As Integer)
        Try
            Using conn = ObtenerConexion()
                conn.Open()
                ' Columns are read by name, so the order of columns returned by SELECT * does not
                ' matter.
                Using cmd As New MySqlCommand("SELECT * FROM rh_incidencia_tipos WHERE id=@id", conn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using dr = cmd.ExecuteReader()
                        ' If the row no longer exists, the method returns with the fields, state
                        ' and buttons left as they were.
                        If Not dr.Read() Then Exit Sub
                        ' idSeleccionado changes only once the row has been found, so a failed
                        ' lookup never switches the form to update mode.
                        idSeleccionado = id
                        txtClave.Text = dr("clave").ToString()
                        ' claveOriginal keeps the key as stored, before any edit. Validar,
                        ' btnActualizar_Click and CambiarActivo all judge protection by this
                        ' value, not by the text box.
                        claveOriginal = txtClave.Text
                        txtNombre.Text = dr("nombre").ToString()
                        ' If any of these columns is NULL, Convert.ToInt32 throws and the catch
                        ' shows the error. Fields already filled keep their new values, but the
                        ' buttons are not updated.
                        chkAfectaAsistencia.Checked = (Convert.ToInt32(dr("afecta_asistencia")) = 1)
                        chkConGoce.Checked = (Convert.ToInt32(dr("con_goce_sueldo")) = 1)
                        chkCuentaDiaLaborado.Checked = (Convert.ToInt32(dr("cuenta_como_dia_laborado")) = 1)
                        chkDescuentaSeptimo.Checked = (Convert.ToInt32(dr("descuenta_septimo_dia")) = 1)
                        chkRequiereAutorizacion.Checked = (Convert.ToInt32(dr("requiere_autorizacion")) = 1)
                        chkRequiereDocumento.Checked = (Convert.ToInt32(dr("requiere_documento")) = 1)
                        chkAfectaImss.Checked = (Convert.ToInt32(dr("afecta_imss")) = 1)
                        chkActivo.Checked = (Convert.ToInt32(dr("activo")) = 1)
                        ' A NULL concept becomes 0, which selects "(ninguno)". A concept missing
                        ' from the combo, such as an inactive one, leaves no item selected, and
                        ' AgregarParametros then falls back to idConceptoCargado.
                        idConceptoCargado = If(IsDBNull(dr("id_concepto_nomina")), 0,
                                               Convert.ToInt32(dr("id_concepto_nomina")))
                        cboConcepto.SelectedValue = idConceptoCargado
                    End Using
                End Using
            End Using
            ' In update mode Guardar is off. Desactivar is offered only for active, unprotected
            ' types and Activar only for inactive ones. The key is read-only for protected types.
            btnGuardar.Enabled = False
            btnActualizar.Enabled = True
            btnDesactivar.Enabled = chkActivo.Checked AndAlso Not EsClaveDelMotor(claveOriginal)
            btnActivar.Enabled = Not chkActivo.Checked
            txtClave.ReadOnly = EsClaveDelMotor(claveOriginal)
        Catch ex As Exception
            MessageBox.Show("Error al cargar el detalle: " & ex.Message, "Tipos de incidencia",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
