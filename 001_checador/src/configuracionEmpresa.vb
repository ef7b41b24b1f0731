' Edits the single company configuration row (id=1 in empresa_configuracion), the licence values
' stored in it, the mobile sync server settings and, when the fiscal module is on, the employer
' tax data and the digital seal upload. On load the form lays out its controls in code.
' CargarConfiguracion then fills the general and licence fields, and CargarDatosPatronales fills
' the fiscal group. Licence fields cannot be edited on screen: they change only when
' AplicarLicencia imports a .lic file into private fields and then runs the same save as the save
' button. Saving writes the row, the loan-eligibility days, the sync settings and the employer
' data, then hands the logo to a background upload. The seal files stay in memory only until they
' are sent.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports MySql.Data.MySqlClient

Partial Public Class configuracionEmpresa

    ''' <summary>
    ''' Raw contents of the chosen .cer file, kept from selection until btnCargarSello_Click sends
    ''' it, then set back to Nothing. Nothing means no certificate has been picked yet.
    ''' </summary>
    Private selloCerBytes As Byte() = Nothing
    ''' <summary>
    ''' Same lifecycle as selloCerBytes, but for the private key file. The upload is refused unless
    ''' both arrays are set.
    ''' </summary>
    Private selloKeyBytes As Byte() = Nothing
    ''' <summary>
    ''' A value of 0 means no emitter row is known yet, and btnCargarSello_Click refuses to upload
    ''' while it stays at 0 or below.
    ''' </summary>
    Private idEmisorFiscal As Integer = 0   'PK de nomina_fiscal_config vinculada al RFC de la empresa

    ''' <summary>
    ''' Container for the sync URL, key and test button. Its visibility is decided once, in the Load
    ''' handler.
    ''' </summary>
    Private pnlVps As New Panel
    Private logo As New PictureBox
    Private lblEmpleados As New Label
    ''' <summary>
    ''' Logo exactly as read from the chosen file or from the database, and saved unchanged to the
    ''' logo column. Nothing is saved as NULL, which clears the stored logo.
    ''' </summary>
    Private logoBytes As Byte() = Nothing
    ''' <summary>
    ''' Machine and signature values from the stored row or an imported licence. Empty strings are
    ''' written back as NULL, and an empty signature blocks saving an ACTIVO state.
    ''' </summary>
    Private licenciaEquipo As String = ""
    Private licenciaFirma As String = ""
    ''' <summary>
    ''' Stays 1 until the stored row or an imported licence supplies another format number.
    ''' </summary>
    Private licenciaFormato As Integer = 1
    ''' <summary>
    ''' Licence dates are kept as yyyy-MM-dd text so ActualizarEtiquetaVigencia can ParseExact them.
    ''' An empty string means no date and is saved as NULL.
    ''' </summary>
    Private fechaInicioLicencia As String = ""
    Private fechaVencimientoLicencia As String = ""
    ''' <summary>
    ''' A value of 0 or less is shown as "Sin limite". The two duration and limit fields come only
    ''' from the row or a licence and are written back unchanged on save.
    ''' </summary>
    Private limiteUsuariosLic As Integer = 0
    Private duracionDiasLic As Integer = 0
    Private lblVigencia As New Label
    Private lblMaxUsuarios As New Label

    Private Sub configuracionEmpresa_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Datos generales de la empresa"
        Me.ClientSize = New Size(1160, 625)
        Me.MinimumSize = New Size(1160, 625)
        StartPosition = FormStartPosition.CenterParent
        AllowDrop = True

        ' Each row pairs a caption from CrearEtiqueta with its input at x=180. The caption sits 4
        ' px below the input's top edge, so both share one visual line.
        CrearEtiqueta("Nombre de la empresa", 25, 30) : txtNombre.Location = New Point(180, 26) : txtNombre.Size = New Size(330, 24)
        CrearEtiqueta("Direccion", 25, 70) : txtDireccion.Location = New Point(180, 66) : txtDireccion.Size = New Size(330, 65) : txtDireccion.Multiline = True
        CrearEtiqueta("Telefono", 25, 150) : txtTelefono.Location = New Point(180, 146) : txtTelefono.Size = New Size(180, 24)
        CrearEtiqueta("RFC", 25, 190) : txtRfc.Location = New Point(180, 186) : txtRfc.Size = New Size(180, 24) : txtRfc.CharacterCasing = CharacterCasing.Upper
        ' The order of this list matters: CargarConfiguracion falls back to index 0, so an unknown
        ' stored edition shows, and is later saved, as ESCRITORIO.
        CrearEtiqueta("Edicion", 25, 235) : cboVersion.Location = New Point(180, 231) : cboVersion.Size = New Size(180, 24) : cboVersion.DropDownStyle = ComboBoxStyle.DropDownList : cboVersion.Items.AddRange(New Object() {"ESCRITORIO", "MOVIL", "FISCAL", "RH", "EMPRESARIAL"})
        CrearEtiqueta("Version sistema", 380, 235) : txtVersionSistema.Location = New Point(490, 231) : txtVersionSistema.Size = New Size(115, 24)
        ' The same index-0 fallback in CargarConfiguracion turns any unlisted stored state into
        ' EVALUACION.
        CrearEtiqueta("Estado", 25, 275) : cboEstadoLicencia.Location = New Point(180, 271) : cboEstadoLicencia.Size = New Size(180, 24) : cboEstadoLicencia.DropDownStyle = ComboBoxStyle.DropDownList : cboEstadoLicencia.Items.AddRange(New Object() {"EVALUACION", "ACTIVO", "REVOCADA"})
        CrearEtiqueta("Serie de licencia", 25, 315) : txtSerie.Location = New Point(180, 311) : txtSerie.Size = New Size(300, 24) : txtSerie.ReadOnly = True

        pnlVps.Location = New Point(0, 450) : pnlVps.Size = New Size(640, 72) : pnlVps.BorderStyle = BorderStyle.None
        Dim lblVpsUrl As New Label With {.Text = "URL del VPS:", .Location = New Point(25, 8), .AutoSize = True}
        txtVpsUrl.Location = New Point(180, 4) : txtVpsUrl.Size = New Size(420, 24)
        Dim lblVpsKey As New Label With {.Text = "Clave de sync:", .Location = New Point(25, 42), .AutoSize = True}
        txtVpsKey.Location = New Point(180, 38) : txtVpsKey.Size = New Size(310, 24)
        btnProbarVps.Text = "Probar conexion" : btnProbarVps.Location = New Point(500, 36) : btnProbarVps.Size = New Size(115, 28)
        pnlVps.Controls.AddRange(New Control() {lblVpsUrl, txtVpsUrl, lblVpsKey, txtVpsKey, btnProbarVps})
        ' This form sets the panel's visibility here and nowhere else, so a licence imported later
        ' does not show or hide it while the form stays open.
        pnlVps.Visible = EmpresaConfiguracion.MovilHabilitado()

        btnGenerarSerie.Text = "Exportar solicitud" : btnGenerarSerie.Location = New Point(25, 532) : btnGenerarSerie.Size = New Size(130, 30)
        btnImportarLicencia.Text = "Importar licencia" : btnImportarLicencia.Location = New Point(165, 532) : btnImportarLicencia.Size = New Size(130, 30)
        btnRevocarLicencia.Text = "Revocar licencia" : btnRevocarLicencia.Location = New Point(310, 532) : btnRevocarLicencia.Size = New Size(140, 30)
        btnRevocarLicencia.ForeColor = Color.Firebrick
        ' Only the user with ID 1 sees the revoke button. For everyone else the handler cannot be
        ' reached from the UI.
        btnRevocarLicencia.Visible = (Sesion.UsuarioActualID = 1)
        ' The hint refers to the form-level DragEnter/DragDrop handlers, which need AllowDrop set
        ' above.
        Dim lblHintLic As New Label With {.Text = "(o arrastra aqui el archivo .lic)", .Location = New Point(25, 567), .AutoSize = True, .ForeColor = Color.Gray}
        Me.Controls.Add(lblHintLic)
        ' The range is 0 to 100000. Values from the database or a licence are clamped into it
        ' before assignment, because NumericUpDown rejects values outside its range.
        CrearEtiqueta("Maximo de empleados", 25, 350) : nudLimite.Location = New Point(180, 346) : nudLimite.Size = New Size(100, 24) : nudLimite.Minimum = 0 : nudLimite.Maximum = 100000
        lblEmpleados.Location = New Point(300, 350) : lblEmpleados.AutoSize = True
        CrearEtiqueta("Modulos", 25, 385)
        chkMovil.Text = "Movil" : chkMovil.Location = New Point(180, 385) : chkMovil.AutoSize = True
        chkFiscal.Text = "Fiscal" : chkFiscal.Location = New Point(280, 385) : chkFiscal.AutoSize = True
        chkRh.Text = "Recursos Humanos" : chkRh.Location = New Point(390, 385) : chkRh.AutoSize = True
        CrearEtiqueta("Max. usuarios sistema", 25, 414) : lblMaxUsuarios.Location = New Point(210, 410) : lblMaxUsuarios.AutoSize = True : lblMaxUsuarios.ForeColor = Color.DimGray
        CrearEtiqueta("Vigencia", 25, 435) : lblVigencia.Location = New Point(210, 431) : lblVigencia.AutoSize = True
        CrearEtiqueta("Prestamos y adelantos", 25, 470)
        ' Loaded values are clamped to this 3650-day maximum. The value is written through
        ' modElegibilidadPrestamo.GuardarDias when the form is saved.
        CrearEtiqueta("Dias de bonos ganados", 45, 495) : nudDiasElegibilidad.Location = New Point(210, 491) : nudDiasElegibilidad.Size = New Size(80, 24) : nudDiasElegibilidad.Minimum = 0 : nudDiasElegibilidad.Maximum = 3650
        lblElegibilidadAyuda.Location = New Point(300, 495) : lblElegibilidadAyuda.AutoSize = True : lblElegibilidadAyuda.ForeColor = Color.DimGray
        lblElegibilidadAyuda.Text = "0 = sin requisito. Con 28, solo recibe quien gano Puntualidad y Asistencia" & Environment.NewLine &
                                     "en todas las nominas cerradas de los ultimos 28 dias (4 semanas)."

        CrearEtiqueta("Logo", 650, 30) : logo.Location = New Point(650, 55) : logo.Size = New Size(160, 160) : logo.BorderStyle = BorderStyle.FixedSingle : logo.SizeMode = PictureBoxSizeMode.Zoom
        btnLogo.Text = "Seleccionar logo" : btnLogo.Location = New Point(650, 230) : btnLogo.Size = New Size(160, 28)
        btnQuitarLogo.Text = "Quitar logo" : btnQuitarLogo.Location = New Point(650, 268) : btnQuitarLogo.Size = New Size(160, 28)
        btnGuardar.Text = "Guardar configuracion" : btnGuardar.Location = New Point(650, 532) : btnGuardar.Size = New Size(160, 38)

        ' Licence-derived controls are locked, so edition, state, limit and modules change only
        ' through AplicarLicencia, never by hand.
        cboVersion.Enabled = False
        txtVersionSistema.ReadOnly = True
        cboEstadoLicencia.Enabled = False
        nudLimite.Enabled = False
        chkMovil.Enabled = False
        chkFiscal.Enabled = False
        chkRh.Enabled = False

        ' Must run before the AddRange below, which adds grpFiscal to the form. It also sets
        ' grpFiscal.Visible, which CargarDatosPatronales and GuardarDatosPatronales check.
        ConstruirDatosPatronales()

        Me.Controls.AddRange(New Control() {txtNombre, txtDireccion, txtTelefono, txtRfc, cboVersion, txtVersionSistema, cboEstadoLicencia, txtSerie,
                            nudLimite, chkMovil, chkFiscal, chkRh, lblEmpleados, lblMaxUsuarios, lblVigencia, pnlVps, logo, btnLogo, btnQuitarLogo, btnGenerarSerie, btnImportarLicencia, btnRevocarLicencia, btnGuardar, grpFiscal, nudDiasElegibilidad, lblElegibilidadAyuda})
        ' General settings load first, then the fiscal data. Each opens its own connection and
        ' handles its own errors, so one can fail while the other still fills its controls.
        CargarConfiguracion()
        CargarDatosPatronales()
    End Sub

    ''' <summary>
    ''' Lays out the fiscal group with a running y cursor: each caption goes at y, its input 20 px
    ''' lower, and the next caption 34 px below that. Example: the regime caption is at 28, its box
    ''' at 48, the CURP caption at 82 and its box at 102.
    ''' </summary>
    Private Sub ConstruirDatosPatronales()
        grpFiscal.Text = "Datos patronales y sello digital (CSD)"
        grpFiscal.Location = New Point(865, 20)
        grpFiscal.Size = New Size(275, 560)

        Dim y As Integer = 28

        ' Helper that adds a gray caption to the group at the given top. The returned label is not
        ' used by any caller here.
        Dim enc As Func(Of String, Integer, Label) = Function(texto As String, top As Integer) As Label
                                                         Dim l As New Label With {.Text = texto, .Location = New Point(14, top), .AutoSize = True, .ForeColor = Color.DimGray}
                                                         grpFiscal.Controls.Add(l)
                                                         Return l
                                                     End Function

        enc("Régimen fiscal (ej. 601)", y) : y += 20
        txtRegimenFiscalEmisor.SetBounds(14, y, 80, 24) : grpFiscal.Controls.Add(txtRegimenFiscalEmisor) : y += 34

        enc("CURP (solo si el RFC es persona física)", y) : y += 20
        txtCurpEmisor.SetBounds(14, y, 200, 24) : txtCurpEmisor.CharacterCasing = CharacterCasing.Upper : grpFiscal.Controls.Add(txtCurpEmisor) : y += 34

        enc("Registro patronal IMSS", y) : y += 20
        txtRegistroPatronal.SetBounds(14, y, 160, 24) : txtRegistroPatronal.CharacterCasing = CharacterCasing.Upper : grpFiscal.Controls.Add(txtRegistroPatronal) : y += 34

        enc("C.P. de expedición", y) : y += 20
        txtCpExpedicion.SetBounds(14, y, 80, 24) : grpFiscal.Controls.Add(txtCpExpedicion) : y += 34

        enc("Serie del CFDI (opcional)", y) : y += 20
        txtSerieCfdi.SetBounds(14, y, 100, 24) : grpFiscal.Controls.Add(txtSerieCfdi) : y += 40

        Dim lblSello As New Label With {.Text = "Sello digital (CSD)", .Location = New Point(14, y), .AutoSize = True, .Font = New Font(Me.Font, FontStyle.Bold)}
        grpFiscal.Controls.Add(lblSello) : y += 26

        Dim lblSeguridad As New Label With {.Text = "El certificado y la llave NO se guardan en el sistema: se envían al PAC y se descartan.",
            .Location = New Point(14, y), .Size = New Size(245, 46), .ForeColor = Color.DimGray}
        grpFiscal.Controls.Add(lblSeguridad) : y += 52

        btnSelloCer.Text = "Seleccionar sello (.cer)" : btnSelloCer.SetBounds(14, y, 200, 28) : grpFiscal.Controls.Add(btnSelloCer) : y += 34
        btnSelloKey.Text = "Seleccionar clave (.key)" : btnSelloKey.SetBounds(14, y, 200, 28) : grpFiscal.Controls.Add(btnSelloKey) : y += 38

        enc("Contraseña de la clave privada", y) : y += 20
        ' The password is masked on screen and cleared by btnCargarSello_Click once the upload
        ' call returns.
        txtSelloPassword.SetBounds(14, y, 200, 24) : txtSelloPassword.UseSystemPasswordChar = True : grpFiscal.Controls.Add(txtSelloPassword) : y += 34

        btnCargarSello.Text = "Cargar sello al PAC" : btnCargarSello.SetBounds(14, y, 200, 30) : grpFiscal.Controls.Add(btnCargarSello) : y += 36

        lblSelloEstatus.Text = "Sello: sin cargar" : lblSelloEstatus.SetBounds(14, y, 245, 40) : grpFiscal.Controls.Add(lblSelloEstatus)

        ' When the fiscal module is off, the group stays hidden and both the load and save of
        ' employer data return at once, so nothing in this group is read or written.
        grpFiscal.Visible = EmpresaConfiguracion.FiscalHabilitado()
    End Sub

    ''' <summary>
    ''' Fills the group from whatever modFacturamaEmisor.ObtenerEmisorDefault returns, not from a
    ''' lookup by the RFC typed in the form.
    ''' </summary>
    Private Sub CargarDatosPatronales()
        If Not grpFiscal.Visible Then Return
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                Dim emisor As modFacturamaEmisor.DatosEmisor = modFacturamaEmisor.ObtenerEmisorDefault(conn)
                ' With no default emitter the id is reset to 0. A later seal upload then has to
                ' create the row through GuardarDatosPatronales first.
                If emisor Is Nothing Then
                    idEmisorFiscal = 0
                    lblSelloEstatus.Text = "Sello: sin cargar"
                    Return
                End If
                idEmisorFiscal = emisor.Id
                txtRegimenFiscalEmisor.Text = emisor.RegimenFiscal
                txtCurpEmisor.Text = emisor.CurpEmisor
                txtRegistroPatronal.Text = emisor.RegistroPatronal
                txtCpExpedicion.Text = emisor.CodigoPostalExpedicion
                txtSerieCfdi.Text = emisor.Serie
                ' The status shows the stored upload timestamp when there is one, formatted to the
                ' minute.
                lblSelloEstatus.Text = If(emisor.CsdCargadoFecha.HasValue,
                                          "Sello: cargado " & emisor.CsdCargadoFecha.Value.ToString("yyyy-MM-dd HH:mm"),
                                          "Sello: sin cargar")
            End Using
        Catch ex As Exception
            ' Read errors go to the status label rather than a dialog, so the form still opens
            ' normally.
            lblSelloEstatus.Text = "No se pudieron leer los datos patronales: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Upserts the employer data under the RFC in the form, reads back that row's id into
    ''' idEmisorFiscal, and marks it as default when no default exists yet.
    ''' </summary>
    Private Sub GuardarDatosPatronales()
        If Not grpFiscal.Visible Then Return

        Dim rfc As String = txtRfc.Text.Trim().ToUpperInvariant()
        ' After trimming and upper-casing, the RFC must be 12 or 13 characters long. Any other
        ' length returns quietly without writing, and idEmisorFiscal keeps whatever value it had.
        ' Example: an 11-character RFC saves nothing here.
        If rfc.Length <> 12 AndAlso rfc.Length <> 13 Then Return

        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                ' A new RFC inserts a row with activo=1. A collision on a unique key updates the
                ' name, tax fields and audit columns instead, and leaves activo as it was.
                Using cmd As New MySqlCommand("INSERT INTO nomina_fiscal_config (rfc_emisor, nombre_emisor, regimen_fiscal_emisor, curp_emisor, " &
                        "codigo_postal_expedicion, registro_patronal, serie, activo, updated_at, updated_by) " &
                        "VALUES (@rfc, @nombre, @regimen, @curp, @cp, @patronal, @serie, 1, NOW(), @usuario) " &
                        "ON DUPLICATE KEY UPDATE nombre_emisor=@nombre, regimen_fiscal_emisor=@regimen, curp_emisor=@curp, " &
                        "codigo_postal_expedicion=@cp, registro_patronal=@patronal, serie=@serie, updated_at=NOW(), updated_by=@usuario", conn)
                    cmd.Parameters.Add("@rfc", MySqlDbType.VarString).Value = rfc
                    cmd.Parameters.Add("@nombre", MySqlDbType.VarString).Value = txtNombre.Text.Trim()
                    cmd.Parameters.Add("@regimen", MySqlDbType.VarString).Value = txtRegimenFiscalEmisor.Text.Trim()
                    ' Only the CURP becomes NULL when empty. The other blank fields are stored as
                    ' empty strings.
                    cmd.Parameters.Add("@curp", MySqlDbType.VarString).Value = If(txtCurpEmisor.Text.Trim() <> "", txtCurpEmisor.Text.Trim(), CObj(DBNull.Value))
                    cmd.Parameters.Add("@cp", MySqlDbType.VarString).Value = txtCpExpedicion.Text.Trim()
                    cmd.Parameters.Add("@patronal", MySqlDbType.VarString).Value = txtRegistroPatronal.Text.Trim()
                    cmd.Parameters.Add("@serie", MySqlDbType.VarString).Value = txtSerieCfdi.Text.Trim()
                    ' A blank session user name is stored as an empty string rather than NULL.
                    cmd.Parameters.Add("@usuario", MySqlDbType.VarString).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                    cmd.ExecuteNonQuery()
                End Using

                ' The id is read back by RFC because the update path of the upsert creates no new
                ' row. If no row matches, ExecuteScalar gives Nothing and Convert.ToInt32 turns it
                ' into 0.
                Using cmd2 As New MySqlCommand("SELECT id FROM nomina_fiscal_config WHERE rfc_emisor=@rfc", conn)
                    cmd2.Parameters.Add("@rfc", MySqlDbType.VarString).Value = rfc
                    idEmisorFiscal = Convert.ToInt32(cmd2.ExecuteScalar())
                End Using

                ' Hace default solo si todavía no existe ningún emisor default
                If modFacturamaEmisor.ObtenerEmisorDefault(conn) Is Nothing Then modFacturamaEmisor.MarcarComoDefault(conn, idEmisorFiscal)
            End Using
        Catch ex As Exception
            ' Errors are reported here and swallowed, so btnGuardar_Click goes on to show its own
            ' success message after this warning.
            MessageBox.Show("No se pudieron guardar los datos patronales: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling keeps any earlier selection. A confirmed pick replaces the bytes and shows the
    ''' file name on the button as feedback.
    ''' </summary>
    Private Sub btnSelloCer_Click(sender As Object, e As EventArgs) Handles btnSelloCer.Click
        Using ofdCer As New OpenFileDialog With {.Filter = "Certificado (*.cer)|*.cer", .Title = "Selecciona el sello digital (.cer)"}
            If ofdCer.ShowDialog(Me) <> DialogResult.OK Then Return
            selloCerBytes = File.ReadAllBytes(ofdCer.FileName)
            btnSelloCer.Text = "Sello: " & Path.GetFileName(ofdCer.FileName)
        End Using
    End Sub

    Private Sub btnSelloKey_Click(sender As Object, e As EventArgs) Handles btnSelloKey.Click
        Using ofdKey As New OpenFileDialog With {.Filter = "Llave privada (*.key)|*.key", .Title = "Selecciona la clave privada (.key)"}
            If ofdKey.ShowDialog(Me) <> DialogResult.OK Then Return
            selloKeyBytes = File.ReadAllBytes(ofdKey.FileName)
            btnSelloKey.Text = "Clave: " & Path.GetFileName(ofdKey.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Uploads the seal in this order: both files and a password are required, the employer data is
    ''' saved to get an id, then the emitter is re-read and sent with the seal.
    ''' </summary>
    Private Sub btnCargarSello_Click(sender As Object, e As EventArgs) Handles btnCargarSello.Click
        If selloCerBytes Is Nothing OrElse selloKeyBytes Is Nothing Then
            MessageBox.Show("Selecciona el sello (.cer) y la clave privada (.key).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtSelloPassword.Text) Then
            MessageBox.Show("Captura la contraseña de la clave privada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        GuardarDatosPatronales()  'Garantiza id_emisor antes de cargar el sello
        ' This is reached with 0 when the RFC length was invalid and no emitter had been loaded
        ' before. With an invalid RFC but an emitter loaded earlier, the earlier id is used.
        If idEmisorFiscal <= 0 Then
            MessageBox.Show("Captura primero el RFC de la empresa para poder asociar el sello.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                ' Re-reading by id makes the upload use the values just saved by
                ' GuardarDatosPatronales.
                Dim emisor As modFacturamaEmisor.DatosEmisor = modFacturamaEmisor.ObtenerEmisorPorId(conn, idEmisorFiscal)
                Dim res As modFacturamaHttp.ResultadoCsd = modFacturamaHttp.CargarCsdFacturama(conn, selloCerBytes, selloKeyBytes, txtSelloPassword.Text, emisor)
                ' Once the call returns, the password and both file buffers are dropped whatever
                ' the result, so a retry needs both files and the password again.
                txtSelloPassword.Clear()
                selloCerBytes = Nothing
                selloKeyBytes = Nothing
                btnSelloCer.Text = "Seleccionar sello (.cer)"
                btnSelloKey.Text = "Seleccionar clave (.key)"

                If res.Exitoso Then
                    ' The label uses the local clock. The next load shows the timestamp stored
                    ' with the emitter instead.
                    lblSelloEstatus.Text = "Sello: cargado " & DateTime.Now.ToString("yyyy-MM-dd HH:mm")
                    MessageBox.Show("Sello digital cargado correctamente.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("No se pudo cargar el sello: " & res.MensajeError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar el sello: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a caption with a trailing colon straight onto the form, not into a group, at the given
    ''' position.
    ''' </summary>
    Private Sub CrearEtiqueta(texto As String, x As Integer, y As Integer)
        Me.Controls.Add(New Label With {.Text = texto & ":", .Location = New Point(x, y), .AutoSize = True})
    End Sub

    ''' <summary>
    ''' Copies row id=1 of empresa_configuracion into the controls and private fields, then reads
    ''' the eligibility days and the active employee count on the same connection. The validity
    ''' label is refreshed after the Try, even when loading failed.
    ''' </summary>
    Private Sub CargarConfiguracion()
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                ' Called on the open connection before the SELECT, as in the save and revoke
                ' paths.
                EmpresaConfiguracion.AsegurarEstructura(conn)
                Using cmd As New MySqlCommand("SELECT * FROM empresa_configuracion WHERE id=1", conn)
                    Using reader = cmd.ExecuteReader()
                        ' With no row, the controls keep their empty defaults and the private
                        ' fields keep their initial values.
                        If reader.Read() Then
                            txtNombre.Text = reader("nombre").ToString()
                            txtDireccion.Text = reader("direccion").ToString()
                            txtTelefono.Text = reader("telefono").ToString()
                            txtRfc.Text = reader("rfc").ToString()
                            ' Assigning a string that is not in the list leaves SelectedIndex at
                            ' -1, which the next line replaces with index 0.
                            cboVersion.SelectedItem = reader("version_licencia").ToString()
                            If cboVersion.SelectedIndex < 0 Then cboVersion.SelectedIndex = 0
                            txtVersionSistema.Text = reader("version_sistema").ToString()
                            cboEstadoLicencia.SelectedItem = reader("estado_licencia").ToString()
                            ' REVOCADA, written by btnRevocarLicencia, is listed too, so saving
                            ' this screen keeps it. Any other stored state shows EVALUACION.
                            If cboEstadoLicencia.SelectedIndex < 0 Then cboEstadoLicencia.SelectedIndex = 0
                            txtSerie.Text = reader("serie_licencia").ToString()
                            ' A NULL becomes an empty string here, and btnGuardar_Click writes an
                            ' empty string back as NULL, so a NULL survives a load-and-save round
                            ' trip.
                            licenciaEquipo = If(IsDBNull(reader("licencia_equipo")), "", reader("licencia_equipo").ToString())
                            licenciaFirma = If(IsDBNull(reader("licencia_firma")), "", reader("licencia_firma").ToString())
                            ' Clamped before assignment. Example: a stored 250000 shows as 100000,
                            ' and a negative value shows as 0.
                            nudLimite.Value = Math.Min(nudLimite.Maximum, Math.Max(nudLimite.Minimum, Convert.ToDecimal(reader("limite_empleados"))))
                            ' Module flags are stored as integers: only 1 checks the box, and any
                            ' other value leaves it unchecked.
                            chkMovil.Checked = Convert.ToInt32(reader("permite_movil")) = 1
                            chkFiscal.Checked = Convert.ToInt32(reader("permite_fiscal")) = 1
                            chkRh.Checked = Convert.ToInt32(reader("permite_rh")) = 1
                            licenciaFormato = Convert.ToInt32(reader("licencia_formato"))
                            ' The logo is shown only when the column is not NULL. Otherwise
                            ' logoBytes stays Nothing and a save keeps the column NULL.
                            If Not IsDBNull(reader("logo")) Then logoBytes = DirectCast(reader("logo"), Byte()) : MostrarLogo()
                            ' Both dates are normalised to yyyy-MM-dd text, the format
                            ' ActualizarEtiquetaVigencia parses.
                            fechaInicioLicencia = If(IsDBNull(reader("fecha_inicio_licencia")), "", Convert.ToDateTime(reader("fecha_inicio_licencia")).ToString("yyyy-MM-dd"))
                            fechaVencimientoLicencia = If(IsDBNull(reader("fecha_vencimiento_licencia")), "", Convert.ToDateTime(reader("fecha_vencimiento_licencia")).ToString("yyyy-MM-dd"))
                            limiteUsuariosLic = If(IsDBNull(reader("limite_usuarios")), 0, Convert.ToInt32(reader("limite_usuarios")))
                            duracionDiasLic = If(IsDBNull(reader("duracion_dias_licencia")), 0, Convert.ToInt32(reader("duracion_dias_licencia")))
                            txtVpsUrl.Text = If(IsDBNull(reader("vps_url")), "", reader("vps_url").ToString())
                            txtVpsKey.Text = If(IsDBNull(reader("vps_sync_key")), "", reader("vps_sync_key").ToString())
                        End If
                    End Using
                End Using
                ' Read once the reader above is closed: the connection allows one open reader.
                ' Only the upper bound is applied here. The control's minimum is 0.
                nudDiasElegibilidad.Value = Math.Min(nudDiasElegibilidad.Maximum,
                                            CDec(modElegibilidadPrestamo.DiasConfigurados(conn)))
                ' Counts active employees, treating a NULL activo as active. This is only
                ' informational text next to the limit.
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM empleadosreal WHERE IFNULL(activo,1)=1", conn)
                    lblEmpleados.Text = "Activos actuales: " & Convert.ToInt32(cmd.ExecuteScalar()).ToString()
                End Using
            End Using
        Catch ex As Exception
            ' The form stays open with whatever fields were filled before the failure.
            MessageBox.Show("No fue posible cargar la configuracion: " & ex.Message, "Empresa", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ActualizarEtiquetaVigencia()
    End Sub

    ''' <summary>
    ''' Chooses the validity text and colour from the selected state and the two date fields. Every
    ''' state other than ACTIVO, including REVOCADA, takes the evaluation branch.
    ''' </summary>
    Private Sub ActualizarEtiquetaVigencia()
        ' With no selection the label is built as for EVALUACION.
        Dim estado As String = If(cboEstadoLicencia.SelectedItem?.ToString(), "EVALUACION")
        If estado = "ACTIVO" Then
            If String.IsNullOrWhiteSpace(fechaVencimientoLicencia) Then
                lblVigencia.Text = "Licencia activa — Sin vencimiento"
                lblVigencia.ForeColor = Color.FromArgb(0, 130, 50)
            Else
                Dim ven As Date = Date.ParseExact(fechaVencimientoLicencia, "yyyy-MM-dd", Nothing)
                ' The difference is taken in whole days and clamped at 0, so an expiry date of
                ' today and one already past both give 0 and show as expired. Example: 12 days
                ' left gives orange "Vence en 12", and 31 days gives green text.
                Dim venDias As Integer = Math.Max(0, CInt((ven - Date.Today).TotalDays))
                If venDias = 0 Then
                    lblVigencia.Text = "Licencia VENCIDA (" & ven.ToString("dd/MM/yyyy") & ")"
                    lblVigencia.ForeColor = Color.Red
                ElseIf venDias <= 30 Then
                    lblVigencia.Text = "Vence en " & venDias.ToString() & " día(s) — " & ven.ToString("dd/MM/yyyy")
                    lblVigencia.ForeColor = Color.DarkOrange
                Else
                    lblVigencia.Text = "Licencia activa hasta " & ven.ToString("dd/MM/yyyy")
                    lblVigencia.ForeColor = Color.FromArgb(0, 130, 50)
                End If
            End If
        Else
            If String.IsNullOrWhiteSpace(fechaInicioLicencia) Then
                lblVigencia.Text = "Evaluacion — 30 dias desde el primer acceso"
                lblVigencia.ForeColor = Color.Gray
            Else
                Dim ini As Date = Date.ParseExact(fechaInicioLicencia, "yyyy-MM-dd", Nothing)
                ' With no stored expiry, the evaluation ends 30 days after its start. Example:
                ' started 25 days ago gives 5 days left in OrangeRed; started 10 days ago gives 20
                ' days in DimGray.
                Dim ven As Date = If(String.IsNullOrWhiteSpace(fechaVencimientoLicencia),
                                     ini.AddDays(30),
                                     Date.ParseExact(fechaVencimientoLicencia, "yyyy-MM-dd", Nothing))
                Dim restante As Integer = Math.Max(0, CInt((ven - Date.Today).TotalDays))
                If restante = 0 Then
                    lblVigencia.Text = "EVALUACION VENCIDA — Contacta a tu proveedor"
                    lblVigencia.ForeColor = Color.Red
                ElseIf restante <= 7 Then
                    lblVigencia.Text = "Evaluacion: " & restante & " dia(s) restante(s) — vence " & ven.ToString("dd/MM/yyyy")
                    lblVigencia.ForeColor = Color.OrangeRed
                Else
                    lblVigencia.Text = "Evaluacion: " & restante & " dia(s) restante(s) — vence " & ven.ToString("dd/MM/yyyy")
                    lblVigencia.ForeColor = Color.DimGray
                End If
            End If
        End If
        ' A limit of 0 or less is displayed as "Sin limite".
        lblMaxUsuarios.Text = If(limiteUsuariosLic <= 0, "Sin limite", limiteUsuariosLic.ToString())
    End Sub

    ''' <summary>
    ''' Keeps the file's raw bytes in whatever format was chosen; conversion to PNG happens only in
    ''' PublicarLogoFiscalAsync. Nothing is stored until the form is saved.
    ''' </summary>
    Private Sub btnLogo_Click(sender As Object, e As EventArgs) Handles btnLogo.Click
        Using ofd As New OpenFileDialog With {.Filter = "Imagenes|*.jpg;*.jpeg;*.png;*.bmp"}
            If ofd.ShowDialog() = DialogResult.OK Then logoBytes = File.ReadAllBytes(ofd.FileName) : MostrarLogo()
        End Using
    End Sub

    ''' <summary>
    ''' Decodes logoBytes into the picture box. Copying into a new Bitmap keeps the displayed image
    ''' independent of the stream disposed at the end of the Using. Undecodable bytes clear the
    ''' picture but stay in logoBytes and are still saved.
    ''' </summary>
    Private Sub MostrarLogo()
        Try
            Using ms As New MemoryStream(logoBytes), img As Image = Image.FromStream(ms)
                logo.Image = New Bitmap(img)
            End Using
        Catch
            logo.Image = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Clears only the in-memory copy. The stored logo becomes NULL when the form is next saved.
    ''' </summary>
    Private Sub btnQuitarLogo_Click(sender As Object, e As EventArgs) Handles btnQuitarLogo.Click
        logoBytes = Nothing
        logo.Image = Nothing
    End Sub

    ''' <summary>
    ''' Writes the text returned by LicenciaSeguridad.CrearSolicitud for the company name and system
    ''' version to a .req file. An empty version falls back to "2.00", the same default used on
    ''' save.
    ''' </summary>
    Private Sub btnGenerarSerie_Click(sender As Object, e As EventArgs) Handles btnGenerarSerie.Click
        If String.IsNullOrWhiteSpace(txtNombre.Text) Then MessageBox.Show("Captura primero el nombre de la empresa.", "Licencia", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        Using sfd As New SaveFileDialog With {.Filter = "Solicitud Checador|*.req", .FileName = "solicitud_checador.req"}
            If sfd.ShowDialog() = DialogResult.OK Then File.WriteAllText(sfd.FileName, LicenciaSeguridad.CrearSolicitud(txtNombre.Text.Trim(), If(String.IsNullOrWhiteSpace(txtVersionSistema.Text), "2.00", txtVersionSistema.Text.Trim()))) : MessageBox.Show("Solicitud generada correctamente. Enviala a tu proveedor para obtener el archivo de activacion.", "Licencia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>
    ''' Cancelling the dialog changes nothing; a chosen file goes through the same path as a dropped
    ''' one.
    ''' </summary>
    Private Sub btnImportarLicencia_Click(sender As Object, e As EventArgs) Handles btnImportarLicencia.Click
        Using ofd As New OpenFileDialog With {.Filter = "Licencia Checador|*.lic"}
            If ofd.ShowDialog() <> DialogResult.OK Then Return
            AplicarLicencia(ofd.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' After a Yes confirmation, sets row 1 to REVOCADA, clears the signature and both licence
    ''' dates, and ends the application. Serial, machine, limits and module flags are left in the
    ''' row.
    ''' </summary>
    Private Sub btnRevocarLicencia_Click(sender As Object, e As EventArgs) Handles btnRevocarLicencia.Click
        If MessageBox.Show("Esto invalida la licencia actual de inmediato. El sistema quedara bloqueado -- solo se podra entrar a esta pantalla de configuracion -- hasta que se importe un archivo .lic valido." & Environment.NewLine & Environment.NewLine & "¿Continuar?",
                           "Revocar licencia", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                EmpresaConfiguracion.AsegurarEstructura(conn)
                Using cmd As New MySqlCommand("UPDATE empresa_configuracion SET estado_licencia='REVOCADA', licencia_firma=NULL, fecha_inicio_licencia=NULL, fecha_vencimiento_licencia=NULL, updated_at=NOW(), updated_by=@usuario WHERE id=1", conn)
                    cmd.Parameters.AddWithValue("@usuario", Sesion.NombreUsuarioActual) : cmd.ExecuteNonQuery()
                End Using
            End Using
            ' This local reset matters only until Application.Exit below ends the program.
            licenciaFirma = ""
            MessageBox.Show("Licencia revocada. El sistema se cerrara ahora." & Environment.NewLine & "La proxima vez que se inicie sesion, se pedira una licencia valida.", "Revocar licencia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Application.Exit()
        Catch ex As Exception
            ' On a database error nothing is changed locally and the application keeps running.
            MessageBox.Show("No fue posible revocar la licencia: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the import button and the drag-and-drop handler. It copies every licence value
    ''' into the controls and fields, then saves right away.
    ''' </summary>
    Private Sub AplicarLicencia(rutaArchivo As String)
        Dim licencia As LicenciaFirmada = Nothing
        Dim mensaje As String = ""
        ' When the file cannot be read, only the returned message is shown and no field changes.
        If Not LicenciaSeguridad.TryLeerLicencia(rutaArchivo, licencia, mensaje) Then
            MessageBox.Show(mensaje, "Licencia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        txtNombre.Text = licencia.Empresa
        txtVersionSistema.Text = licencia.VersionSistema
        cboVersion.SelectedItem = licencia.Edicion
        cboEstadoLicencia.SelectedItem = licencia.Estado
        ' Licence limits are clamped into the control's 0 to 100000 range before assignment.
        nudLimite.Value = Math.Min(nudLimite.Maximum, Math.Max(nudLimite.Minimum, CDec(licencia.LimiteEmpleados)))
        chkMovil.Checked = licencia.MovilHabilitado
        chkFiscal.Checked = licencia.FiscalHabilitado
        chkRh.Checked = licencia.RhHabilitado
        txtSerie.Text = licencia.Serie
        licenciaEquipo = licencia.Equipo
        licenciaFirma = licencia.Firma
        licenciaFormato = licencia.FormatoLicencia
        fechaInicioLicencia = licencia.FechaInicio.ToString("yyyy-MM-dd")
        ' The expiry day is inclusive: start plus DuracionDias minus 1. Example: a 30-day licence
        ' ends on the start day plus 29, so the start day counts as day one.
        fechaVencimientoLicencia = licencia.FechaInicio.AddDays(licencia.DuracionDias - 1).ToString("yyyy-MM-dd")
        duracionDiasLic = licencia.DuracionDias
        limiteUsuariosLic = licencia.LimiteUsuarios
        ' The label is refreshed before saving, so the new validity is visible even if the save
        ' then reports an error.
        ActualizarEtiquetaVigencia()

        ' Guarda de inmediato la licencia importada
        btnGuardar.PerformClick()
    End Sub

    ''' <summary>
    ''' Accepts a drop only when exactly one file is dragged and its extension, compared in lower
    ''' case, is .lic, so ".LIC" also passes. Anything else shows no drop effect.
    ''' </summary>
    Private Sub configuracionEmpresa_DragEnter(sender As Object, e As DragEventArgs) Handles MyBase.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim archivos() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            If archivos.Length = 1 AndAlso Path.GetExtension(archivos(0)).ToLower() = ".lic" Then
                e.Effect = DragDropEffects.Copy
                Return
            End If
        End If
        e.Effect = DragDropEffects.None
    End Sub

    ''' <summary>
    ''' Checks only the file count. A drop arrives only after DragEnter has set a Copy effect, which
    ''' already filtered the extension.
    ''' </summary>
    Private Sub configuracionEmpresa_DragDrop(sender As Object, e As DragEventArgs) Handles MyBase.DragDrop
        Dim archivos() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
        If archivos.Length = 1 Then AplicarLicencia(archivos(0))
    End Sub

    ''' <summary>
    ''' Tests the sync server on a thread-pool task so the UI stays responsive, then reports the
    ''' result back on the UI thread.
    ''' </summary>
    Private Sub btnProbarVps_Click(sender As Object, e As EventArgs) Handles btnProbarVps.Click
        ' Trailing slashes are removed so the API path is appended with exactly one slash.
        Dim url As String = txtVpsUrl.Text.Trim().TrimEnd("/"c)
        Dim key As String = txtVpsKey.Text.Trim()

        If String.IsNullOrWhiteSpace(url) OrElse String.IsNullOrWhiteSpace(key) Then
            MessageBox.Show("Ingresa la URL y la clave antes de probar.", "Probar VPS", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The button stays disabled until the task reports back, so the button cannot start a
        ' second test while one is running.
        btnProbarVps.Enabled = False
        btnProbarVps.Text = "Probando…"

        Task.Run(Sub()
                     Dim mensaje As String = ""
                     Dim icono As MessageBoxIcon = MessageBoxIcon.Information

                     Try
                         ' Sends a GET to the checadas sync endpoint with a fixed far-future desde
                         ' value and the key in the X-Sync-Key header. The 10000 ms timeout
                         ' matches the 10-second timeout message below.
                         Dim req As HttpWebRequest = CType(WebRequest.Create(url & "/api/sync/checadas?desde=2099-01-01T00%3A00%3A00Z"), HttpWebRequest)
                         req.Method = "GET"
                         req.Headers("X-Sync-Key") = key
                         req.Accept = "application/json"
                         req.Timeout = 10000

                         ' GetResponse throws WebException for error status codes, so this branch
                         ' sees only non-error codes. Anything other than 200 is reported as a
                         ' warning with its number.
                         Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                             If resp.StatusCode = HttpStatusCode.OK Then
                                 mensaje = "Conexion exitosa. El servidor VPS responde correctamente."
                                 icono = MessageBoxIcon.Information
                             Else
                                 mensaje = "El servidor respondio con estado: " & CInt(resp.StatusCode).ToString() & " " & resp.StatusDescription
                                 icono = MessageBoxIcon.Warning
                             End If
                         End Using

                     Catch wex As WebException When wex.Response IsNot Nothing
                         ' The server answered with an error status: 401 or 403 is reported as a
                         ' wrong sync key, and other codes show their number and the exception
                         ' text.
                         Dim errResp = CType(wex.Response, HttpWebResponse)
                         If errResp.StatusCode = HttpStatusCode.Unauthorized OrElse errResp.StatusCode = HttpStatusCode.Forbidden Then
                             mensaje = "El servidor responde pero la clave de sync es incorrecta (HTTP " & CInt(errResp.StatusCode) & ")."
                             icono = MessageBoxIcon.Warning
                         Else
                             mensaje = "El servidor respondio con error HTTP " & CInt(errResp.StatusCode) & "." & Environment.NewLine & wex.Message
                             icono = MessageBoxIcon.Warning
                         End If

                     Catch wex2 As WebException
                         ' No HTTP response arrived, so the message is chosen from the network
                         ' failure kind. All of these are shown as errors.
                         Select Case wex2.Status
                             Case WebExceptionStatus.NameResolutionFailure
                                 mensaje = "No se pudo resolver el nombre del servidor." & Environment.NewLine & "Verifica que la URL sea correcta y que haya internet."
                             Case WebExceptionStatus.ConnectFailure
                                 mensaje = "No se pudo conectar al servidor." & Environment.NewLine & "Verifica la URL y que el servidor este encendido."
                             Case WebExceptionStatus.Timeout
                                 mensaje = "El servidor no respondio en 10 segundos." & Environment.NewLine & "Puede estar apagado o la URL es incorrecta."
                             Case Else
                                 mensaje = "Error de red: " & wex2.Status.ToString() & Environment.NewLine & wex2.Message
                         End Select
                         icono = MessageBoxIcon.Error

                     Catch ex As Exception
                         mensaje = "Error inesperado: " & ex.Message
                         icono = MessageBoxIcon.Error
                     End Try

                     ' Control updates and the dialog must run on the UI thread. Invoke marshals
                     ' them there and holds the worker until they finish.
                     Me.Invoke(Sub()
                                   btnProbarVps.Enabled = True
                                   btnProbarVps.Text = "Probar conexion"
                                   MessageBox.Show(mensaje, "Probar VPS", MessageBoxButtons.OK, icono)
                               End Sub)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Saves in this order: check the name, refuse ACTIVO without a signature, update row 1 and the
    ''' eligibility days on one connection, then the sync settings, employer data, logo upload and
    ''' parent refresh.
    ''' </summary>
    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        If String.IsNullOrWhiteSpace(txtNombre.Text) Then MessageBox.Show("Captura el nombre de la empresa.", "Empresa", MessageBoxButtons.OK, MessageBoxIcon.Warning) : txtNombre.Focus() : Return

        ' ACTIVO needs a signature in licenciaFirma, which only the stored row or an imported
        ' licence can provide.
        If cboEstadoLicencia.SelectedItem IsNot Nothing AndAlso
           cboEstadoLicencia.SelectedItem.ToString() = "ACTIVO" AndAlso
           String.IsNullOrWhiteSpace(licenciaFirma) Then
            MessageBox.Show("Para activar el sistema es necesario un archivo de licencia. Ponte en contacto con tu proveedor para obtenerlo.", "Activacion requerida", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open() : EmpresaConfiguracion.AsegurarEstructura(conn)
                Using cmd As New MySqlCommand("UPDATE empresa_configuracion SET nombre=@nombre,direccion=@direccion,telefono=@telefono,rfc=@rfc,logo=@logo,version_sistema=@version_sistema,version_licencia=@version,estado_licencia=@estado," &
                    "serie_licencia=@serie,licencia_equipo=@equipo,licencia_firma=@firma,limite_empleados=@limite,permite_movil=@movil,permite_fiscal=@fiscal,permite_rh=@rh,licencia_formato=@licenciaFormato," &
                    "fecha_inicio_licencia=@fecha_inicio,limite_usuarios=@limite_usuarios,fecha_vencimiento_licencia=@fecha_venc,duracion_dias_licencia=@duracion_dias," &
                    "updated_at=NOW(),updated_by=@usuario WHERE id=1", conn)
                    ' Empty machine, signature and date fields, and a Nothing logo, are written as
                    ' NULL. Module flags are written as 1 or 0, and a blank system version falls
                    ' back to "2.00". The sync URL and key are not part of this UPDATE.
                    cmd.Parameters.AddWithValue("@nombre", txtNombre.Text.Trim()) : cmd.Parameters.AddWithValue("@direccion", txtDireccion.Text.Trim()) : cmd.Parameters.AddWithValue("@telefono", txtTelefono.Text.Trim()) : cmd.Parameters.AddWithValue("@rfc", txtRfc.Text.Trim()) : cmd.Parameters.Add("@logo", MySqlDbType.LongBlob).Value = If(logoBytes Is Nothing, CObj(DBNull.Value), logoBytes) : cmd.Parameters.AddWithValue("@version_sistema", If(String.IsNullOrWhiteSpace(txtVersionSistema.Text), "2.00", txtVersionSistema.Text.Trim())) : cmd.Parameters.AddWithValue("@version", cboVersion.SelectedItem.ToString()) : cmd.Parameters.AddWithValue("@estado", cboEstadoLicencia.SelectedItem.ToString()) : cmd.Parameters.AddWithValue("@serie", txtSerie.Text.Trim()) : cmd.Parameters.AddWithValue("@equipo", If(Not String.IsNullOrWhiteSpace(licenciaEquipo), licenciaEquipo, CObj(DBNull.Value))) : cmd.Parameters.AddWithValue("@firma", If(Not String.IsNullOrWhiteSpace(licenciaFirma), licenciaFirma, CObj(DBNull.Value))) : cmd.Parameters.AddWithValue("@limite", Convert.ToInt32(nudLimite.Value)) : cmd.Parameters.AddWithValue("@movil", If(chkMovil.Checked, 1, 0)) : cmd.Parameters.AddWithValue("@fiscal", If(chkFiscal.Checked, 1, 0)) : cmd.Parameters.AddWithValue("@rh", If(chkRh.Checked, 1, 0)) : cmd.Parameters.AddWithValue("@licenciaFormato", licenciaFormato) : cmd.Parameters.AddWithValue("@fecha_inicio", If(Not String.IsNullOrWhiteSpace(fechaInicioLicencia), fechaInicioLicencia, CObj(DBNull.Value))) : cmd.Parameters.AddWithValue("@limite_usuarios", limiteUsuariosLic) : cmd.Parameters.AddWithValue("@fecha_venc", If(Not String.IsNullOrWhiteSpace(fechaVencimientoLicencia), fechaVencimientoLicencia, CObj(DBNull.Value))) : cmd.Parameters.AddWithValue("@duracion_dias", duracionDiasLic) : cmd.Parameters.AddWithValue("@usuario", Sesion.NombreUsuarioActual) : cmd.ExecuteNonQuery()
                End Using
                ' Written on the same connection right after the row, so a failure here skips the
                ' later steps and shows the error dialog.
                modElegibilidadPrestamo.GuardarDias(conn, CInt(nudDiasElegibilidad.Value))
            End Using
            ' The sync URL and key are saved by their own call after the connection above is
            ' closed.
            EmpresaConfiguracion.GuardarConfigVps(txtVpsUrl.Text, txtVpsKey.Text)
            ' This call reports its own errors and never throws, so a failure there is followed by
            ' the "Configuracion guardada" message.
            GuardarDatosPatronales()
            ' Starts the background upload and returns at once. Its outcome never reaches the
            ' user.
            PublicarLogoFiscalAsync(txtRfc.Text, logoBytes)
            ReporteEncabezado.InvalidarCache()
            ' The module refresh runs only when this form is an MDI child of MDIParent1.
            Dim parent = TryCast(MdiParent, MDIParent1)
            If parent IsNot Nothing Then parent.RefrescarModuloMovil()
            MessageBox.Show("Configuracion guardada.", "Empresa", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No fue posible guardar la configuracion: " & ex.Message, "Empresa", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Publica el logo fiscal (PNG) sin bloquear la UI ni romper el guardado local
    Private Sub PublicarLogoFiscalAsync(rfc As String, imagenBytes As Byte())
        ' Nothing is published without an RFC or a logo, so removing the logo sends nothing.
        If String.IsNullOrWhiteSpace(rfc) OrElse imagenBytes Is Nothing OrElse imagenBytes.Length = 0 Then Return
        ' The RFC is normalised and copied into locals before Task.Run, so the task works on these
        ' values rather than on the form's fields.
        Dim rfcLocal As String = rfc.Trim().ToUpperInvariant()
        Dim bytesLocal As Byte() = imagenBytes
        Task.Run(Sub()
                     Try
                         Dim pngBytes As Byte()
                         ' Whatever image format was stored is re-encoded as PNG before upload.
                         Using ms As New MemoryStream(bytesLocal), img As Image = Image.FromStream(ms)
                             Using msOut As New MemoryStream()
                                 img.Save(msOut, System.Drawing.Imaging.ImageFormat.Png)
                                 pngBytes = msOut.ToArray()
                             End Using
                         End Using

                         ' 15-second timeout. Wait blocks this thread-pool thread, not the UI.
                         Using http As New HttpClient()
                             http.Timeout = TimeSpan.FromSeconds(15)
                             Dim content As New ByteArrayContent(pngBytes)
                             content.Headers.ContentType = New Headers.MediaTypeHeaderValue("image/png")
                             ' The RFC is escaped into the URL path and the PNG is sent as the
                             ' request body. Any failure, including decoding, ends in the empty
                             ' Catch below.
                             http.PutAsync("https://sync.example/logo/" & Uri.EscapeDataString(rfcLocal), content).Wait()
                         End Using
                     Catch
                         'Silencioso: la app principal sigue guardando en SQL normalmente
                     End Try
                 End Sub)
    End Sub

End Class
