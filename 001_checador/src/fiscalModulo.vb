' A Windows Forms dialog sets up payroll electronic invoicing. It edits issuer rows in
' nomina_fiscal_config, uploads a CSD certificate and key to Facturama through modFacturamaHttp,
' and refreshes the SAT payroll catalogs through modCatalogosSatNomina. On Load the form builds
' its three tabs in code, then fills the issuer combo and the catalog status label. The selected
' issuer is held in idConfigActual, which the combo, the save handler and the CSD upload all read
' or write. The flag cargandoEmisor keeps the combo's change event from loading issuers while the
' list is being rebound.
Imports MySql.Data.MySqlClient
Imports System.IO

Public Class fiscalModulo
    Inherits Form

    ' Módulo Fiscal — facturación electrónica del complemento de Nómina.
    ' Pestañas: Configuración (datos fiscales), CSD (certificado de sello
    ' digital cargado a Facturama) y Catálogos SAT.

    Private ReadOnly tabs As New TabControl()
    Private ReadOnly tabConfig As New TabPage("Configuración")
    Private ReadOnly tabCsd As New TabPage("CSD")

    ' Controles de configuración
    Private ReadOnly txtRfcEmisor As New TextBox() With {.CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtNombreEmisor As New TextBox()
    Private ReadOnly txtRegimenFiscal As New TextBox() With {.CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtCurpEmisor As New TextBox() With {.CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtCodigoPostal As New TextBox()
    Private ReadOnly txtRegistroPatronal As New TextBox() With {.CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtSerie As New TextBox() With {.CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtFormaPago As New TextBox()
    Private ReadOnly txtFacturamaUsuario As New TextBox()
    Private ReadOnly txtFacturamaPassword As New TextBox() With {.PasswordChar = "*"c}
    Private ReadOnly chkSandbox As New CheckBox() With {.Text = "Modo sandbox (pruebas, no timbra fiscal real)"}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Módulo activo"}

    ' Controles del CSD (cargados desde archivo local, jamás persistidos aquí)
    Private certificadoCsdBytes As Byte()
    Private llaveCsdBytes As Byte()
    Private ReadOnly txtCsdContrasena As New TextBox() With {.PasswordChar = "*"c}
    Private ReadOnly lblCsdEstatus As New Label() With {.Text = "CSD: sin cargar", .AutoSize = True}

    ' Selección de emisor (puede haber varios, hay uno predeterminado).
    Private WithEvents cboEmisor As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents btnNuevoEmisor As New Button() With {.Text = "Nuevo emisor"}
    Private ReadOnly chkEsDefault As New CheckBox() With {.Text = "Predeterminado"}
    ''' <summary>
    ''' Id of the issuer row shown in the form; 0 means a new, unsaved issuer or an empty list.
    ''' CargarListaEmisores tries to keep it selected, and CargarCsdClick uploads against it.
    ''' </summary>
    Private idConfigActual As Integer = 0
    ''' <summary>
    ''' True while CargarListaEmisores rebinds the combo, so the SelectedIndexChanged events raised
    ''' by setting DataSource and SelectedIndex do not each trigger a load.
    ''' </summary>
    Private cargandoEmisor As Boolean = False

    Private ReadOnly tabCatalogos As New TabPage("Catálogos SAT")
    Private WithEvents btnActualizarCatalogos As New Button() With {.Text = "Actualizar desde el SAT"}
    Private ReadOnly lblCatalogosEstado As New Label() With {.AutoSize = False}
    Private ReadOnly txtCatalogosDetalle As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}

    ''' <summary>
    ''' The tabs must be built before CargarListaEmisores runs, because loading an issuer writes
    ''' into the text boxes and the status label that the Construir methods place.
    ''' </summary>
    Private Sub fiscalModulo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Módulo Fiscal"
        Me.ClientSize = New System.Drawing.Size(680, 480)
        Me.MinimumSize = New System.Drawing.Size(680, 480)
        Me.StartPosition = FormStartPosition.CenterParent

        tabs.Dock = DockStyle.Fill
        tabs.Padding = New Point(12, 8)
        Me.Controls.Add(tabs)

        tabs.TabPages.AddRange(New TabPage() {tabConfig, tabCsd, tabCatalogos})

        ConstruirConfiguracion()
        ConstruirCsd()
        ConstruirCatalogos()
        CargarListaEmisores()
        MostrarEstadoCatalogos()
    End Sub

    ''' <summary>
    ''' Lays out the catalog tab at fixed pixel positions; only the detail box is anchored on all
    ''' four sides, so it alone grows when the form is resized.
    ''' </summary>
    Private Sub ConstruirCatalogos()
        Dim lblNota As New Label() With {
            .Text = "Los catálogos del complemento de Nómina se descargan del portal del SAT (catNomina.xls). Lo que se baja queda marcado como origen SAT y ya no lo pisa el catálogo que trae el instalador, así que actualizar es seguro y se conserva aunque se reinicialice el sistema." &
            Environment.NewLine & Environment.NewLine &
            "Nota: quien valida al timbrar es el PAC contra su propia copia. Si el SAT publica una clave más nueva que la que el PAC conoce, puede rechazarla.",
            .Left = 16, .Top = 12, .Width = 620, .Height = 90}
        tabCatalogos.Controls.Add(lblNota)

        btnActualizarCatalogos.SetBounds(16, 110, 200, 32)
        tabCatalogos.Controls.Add(btnActualizarCatalogos)
        lblCatalogosEstado.SetBounds(230, 118, 400, 20)
        tabCatalogos.Controls.Add(lblCatalogosEstado)

        txtCatalogosDetalle.SetBounds(16, 152, 620, 240)
        txtCatalogosDetalle.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tabCatalogos.Controls.Add(txtCatalogosDetalle)
    End Sub

    ''' <summary>
    ''' Summarizes where the catalog keys came from and when the last SAT download happened, writing
    ''' the result or the error into the status label instead of a dialog, since this also runs
    ''' during Load.
    ''' </summary>
    Private Sub MostrarEstadoCatalogos()
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Each SUM adds 1 per row whose origen matches. An aggregate query with no GROUP
                ' BY returns one row even on an empty table, but the sums are then NULL, which is
                ' why each is mapped to 0 below. Example: 40 SAT rows and 12 installer rows give
                ' "40 claves del SAT (date) y 12 del instalador."
                Using cmd As New MySqlCommand("SELECT SUM(origen='SAT'), SUM(origen='SEMILLA'), MAX(CASE WHEN origen='SAT' THEN actualizado_at END) FROM nomina_fiscal_catalogos", cn)
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        If Not dr.Read() Then Return
                        Dim nSat = If(dr.IsDBNull(0), 0, Convert.ToInt32(dr.GetValue(0)))
                        Dim nSemilla = If(dr.IsDBNull(1), 0, Convert.ToInt32(dr.GetValue(1)))
                        ' The download date in column 2 is read only when SAT rows exist, because
                        ' with none the CASE yields no value and MAX returns NULL.
                        If nSat = 0 Then
                            lblCatalogosEstado.Text = nSemilla & " claves del instalador. Nunca se ha descargado del SAT."
                        Else
                            lblCatalogosEstado.Text = nSat & " claves del SAT (" & Convert.ToDateTime(dr.GetValue(2)).ToString("dd/MM/yyyy HH:mm") & ") y " & nSemilla & " del instalador."
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            lblCatalogosEstado.Text = "No se pudo leer el estado: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Runs the SAT download synchronously on the UI thread. The button stays disabled and the wait
    ''' cursor is shown until Finally restores both, so a second click cannot start an overlapping
    ''' update.
    ''' </summary>
    Private Sub btnActualizarCatalogos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnActualizarCatalogos.Click
        btnActualizarCatalogos.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Only Mensaje, PorCatalogo, Advertencias and Exitoso of the result are read here.
                Dim res = modCatalogosSatNomina.ActualizarDesdeSat(cn, Nothing)

                Dim detalle As New System.Text.StringBuilder()
                detalle.AppendLine(res.Mensaje)
                ' Each section is added only when it has entries, so a result with no per-catalog
                ' lines and no warnings shows just the message.
                If res.PorCatalogo.Count > 0 Then
                    detalle.AppendLine()
                    detalle.AppendLine("Claves por catálogo:")
                    For Each linea In res.PorCatalogo
                        detalle.AppendLine("  " & linea)
                    Next
                End If
                If res.Advertencias.Count > 0 Then
                    detalle.AppendLine()
                    detalle.AppendLine("Avisos:")
                    For Each adv In res.Advertencias
                        detalle.AppendLine("  " & adv)
                    Next
                End If
                txtCatalogosDetalle.Text = detalle.ToString()
                ' The icon follows Exitoso, but the detail box is filled in either case.
                MessageBox.Show(res.Mensaje, Me.Text, MessageBoxButtons.OK,
                                If(res.Exitoso, MessageBoxIcon.Information, MessageBoxIcon.Error))
            End Using
            ' Refreshes the counts after the connection is closed. It runs after a failed result
            ' too, but not when an exception was thrown.
            MostrarEstadoCatalogos()
        Catch ex As Exception
            MessageBox.Show("Error al actualizar los catálogos: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
            btnActualizarCatalogos.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Stacks the rows by advancing y: 36 pixels per field row and 44 before a new section. Tracing
    ''' from 16, the save button lands at 550 with height 34, past the 480-pixel client height,
    ''' which is why AutoScroll is turned on.
    ''' </summary>
    Private Sub ConstruirConfiguracion()
        Dim y As Integer = 16
        tabConfig.AutoScroll = True

        ' Fila de selección/alta de emisor (permite tener varios y uno predeterminado).
        AddRow(tabConfig, "Emisor", cboEmisor, y, 400)
        ' The combo spans x 180 to 580, so the button starts 10 pixels to its right; y - 1 lines
        ' its top up with the combo.
        btnNuevoEmisor.SetBounds(590, y - 1, 110, 26)
        tabConfig.Controls.Add(btnNuevoEmisor)
        y += 32
        chkEsDefault.SetBounds(180, y, 160, 22)
        tabConfig.Controls.Add(chkEsDefault)
        y += 30

        AddRow(tabConfig, "RFC emisor", txtRfcEmisor, y, 180)
        y += 36
        AddRow(tabConfig, "Nombre / razón social", txtNombreEmisor, y, 400)
        y += 36
        AddRow(tabConfig, "Régimen fiscal (ej. 601)", txtRegimenFiscal, y, 80)
        y += 36
        AddRow(tabConfig, "CURP emisor (solo si RFC es persona física)", txtCurpEmisor, y, 200)
        y += 36
        AddRow(tabConfig, "C.P. de expedición", txtCodigoPostal, y, 80)
        y += 36
        AddRow(tabConfig, "Registro patronal IMSS", txtRegistroPatronal, y, 180)
        y += 36
        AddRow(tabConfig, "Serie", txtSerie, y, 80)
        y += 36
        AddRow(tabConfig, "Forma de pago SAT (ej. 03)", txtFormaPago, y, 80)
        y += 44

        Dim lblFac As New Label() With {.Text = "Cuenta de Facturama", .Left = 20, .Top = y, .Width = 400,
                                        .Font = New Drawing.Font(Me.Font, FontStyle.Bold)}
        tabConfig.Controls.Add(lblFac)
        y += 28
        AddRow(tabConfig, "Usuario Facturama", txtFacturamaUsuario, y, 300)
        y += 36
        AddRow(tabConfig, "Password Facturama", txtFacturamaPassword, y, 300)
        y += 36
        chkSandbox.SetBounds(180, y, 400, 24)
        tabConfig.Controls.Add(chkSandbox)
        y += 32
        chkActivo.SetBounds(180, y, 200, 24)
        tabConfig.Controls.Add(chkActivo)
        y += 44

        ' The save button is a local variable, not a WithEvents field, so its handler is attached
        ' with AddHandler.
        Dim btnGuardar As New Button() With {.Text = "Guardar configuración", .Left = 20, .Top = y, .Width = 220, .Height = 34}
        AddHandler btnGuardar.Click, AddressOf GuardarConfiguracionClick
        tabConfig.Controls.Add(btnGuardar)
    End Sub

    ''' <summary>
    ''' The .cer, .key and upload buttons are locals wired with AddHandler. Only the password box
    ''' and status label are fields, because other handlers read or update them.
    ''' </summary>
    Private Sub ConstruirCsd()
        Dim y As Integer = 16
        Dim lblInfo As New Label() With {
            .Text = "Certificado de Sello Digital (CSD) del RFC emisor -- se sube directo a Facturama, nunca se guarda aquí.",
            .Left = 20, .Top = y, .Width = 620, .AutoSize = False, .Height = 36}
        tabCsd.Controls.Add(lblInfo)
        y += 44

        Dim btnCer As New Button() With {.Text = "Seleccionar certificado (.cer)...", .Left = 20, .Top = y, .Width = 280}
        Dim btnKey As New Button() With {.Text = "Seleccionar llave privada (.key)...", .Left = 310, .Top = y, .Width = 280}
        tabCsd.Controls.Add(btnCer)
        tabCsd.Controls.Add(btnKey)
        AddHandler btnCer.Click, AddressOf SeleccionarCertificadoCsdClick
        AddHandler btnKey.Click, AddressOf SeleccionarLlaveCsdClick
        y += 44

        AddRow(tabCsd, "Contraseña de la llave", txtCsdContrasena, y, 200)
        y += 44

        Dim btnCargar As New Button() With {.Text = "Cargar CSD a Facturama", .Left = 20, .Top = y, .Width = 240, .Height = 34}
        tabCsd.Controls.Add(btnCargar)
        AddHandler btnCargar.Click, AddressOf CargarCsdClick

        ' y + 8 roughly centres the 20-pixel label against the 34-pixel upload button.
        lblCsdEstatus.SetBounds(280, y + 8, 380, 20)
        tabCsd.Controls.Add(lblCsdEstatus)
    End Sub

    ''' <summary>
    ''' Places a 160-wide caption at x=20 and the control at x=180 with the given width, keeping the
    ''' control's own height. The caption sits 4 pixels lower to line its text up with the input.
    ''' Callers advance y themselves.
    ''' </summary>
    Private Sub AddRow(ByVal parent As Control, ByVal etiqueta As String, ByVal ctrl As Control, ByVal y As Integer, ByVal ancho As Integer)
        Dim lbl As New Label() With {.Text = etiqueta, .Left = 20, .Top = y + 4, .Width = 160}
        parent.Controls.Add(lbl)
        ctrl.SetBounds(180, y, ancho, ctrl.Height)
        parent.Controls.Add(ctrl)
    End Sub

    ''' <summary>
    ''' Rebinds the combo from nomina_fiscal_config and re-selects idConfigActual when it is still
    ''' present, otherwise row 0. Example: with ids ordered 3, 7, 9 and idConfigActual=7, index 1 is
    ''' selected. With idConfigActual=0 no row matches, so index 0 is chosen and its id becomes
    ''' current.
    ''' </summary>
    Private Sub CargarListaEmisores()
        cargandoEmisor = True
        Try
            Dim dt As New DataTable()
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' ORDER BY es_default DESC puts the default issuer first, so selecting index 0
                ' below picks it when the current issuer is not in the list. A NULL RFC is
                ' shown as "(sin RFC)".
                Using cmd As New MySqlCommand("SELECT id, CONCAT(IFNULL(rfc_emisor,'(sin RFC)'), ' — ', IFNULL(nombre_emisor,''), IF(es_default=1,'  [predeterminado]',''), IF(activo=1,'','  (inactivo)')) AS etiqueta, es_default FROM nomina_fiscal_config ORDER BY es_default DESC, rfc_emisor", cn)
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using

            ' DisplayMember and ValueMember are set before DataSource so the combo binds using
            ' them from the start.
            cboEmisor.DisplayMember = "etiqueta"
            cboEmisor.ValueMember = "id"
            cboEmisor.DataSource = dt

            If dt.Rows.Count > 0 Then
                Dim indice As Integer = 0
                For i As Integer = 0 To dt.Rows.Count - 1
                    If CInt(dt.Rows(i)("id")) = idConfigActual Then indice = i
                Next
                cboEmisor.SelectedIndex = indice
                idConfigActual = CInt(dt.Rows(indice)("id"))
            Else
                ' An empty table leaves nothing to load, so the text boxes keep whatever they
                ' already hold.
                idConfigActual = 0
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudo leer la lista de emisores: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Cleared in Finally so that a failed read does not leave the combo's change event
            ' permanently ignored.
            cargandoEmisor = False
        End Try
        ' The load happens once here, outside the flag, instead of from each change event raised
        ' while binding. After a read error it still runs for the id that was held before.
        If idConfigActual > 0 Then CargarConfiguracion()
    End Sub

    ''' <summary>
    ''' Loads the issuer the user picks. Events raised during rebinding are ignored, and
    ''' SelectedValue can be Nothing while the combo has no data.
    ''' </summary>
    Private Sub cboEmisor_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboEmisor.SelectedIndexChanged
        If cargandoEmisor OrElse cboEmisor.SelectedValue Is Nothing Then Return
        Dim id As Integer
        If Integer.TryParse(cboEmisor.SelectedValue.ToString(), id) Then
            idConfigActual = id
            CargarConfiguracion()
        End If
    End Sub

    ''' <summary>
    ''' Starts a blank issuer: idConfigActual becomes 0 while the combo keeps its old selection. The
    ''' payment form starts at 03 and sandbox is checked. CSD bytes already picked are not cleared,
    ''' and with id 0 CargarCsdClick passes no issuer.
    ''' </summary>
    Private Sub btnNuevoEmisor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNuevoEmisor.Click
        idConfigActual = 0
        txtRfcEmisor.Clear()
        txtNombreEmisor.Clear()
        txtRegimenFiscal.Clear()
        txtCurpEmisor.Clear()
        txtCodigoPostal.Clear()
        txtRegistroPatronal.Clear()
        txtSerie.Clear()
        txtFormaPago.Text = "03"
        txtFacturamaUsuario.Clear()
        txtFacturamaPassword.Clear()
        chkSandbox.Checked = True
        chkActivo.Checked = True
        chkEsDefault.Checked = False
        lblCsdEstatus.Text = "CSD: sin cargar"
        txtRfcEmisor.Focus()
    End Sub

    ''' <summary>
    ''' Fills every field from the row for idConfigActual. If that row no longer exists, the fields
    ''' keep their previous contents. The CSD label shows the stored upload time, or "sin cargar"
    ''' when the column is NULL.
    ''' </summary>
    Private Sub CargarConfiguracion()
        If idConfigActual <= 0 Then Return
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT rfc_emisor, nombre_emisor, regimen_fiscal_emisor, codigo_postal_expedicion, registro_patronal, serie, forma_pago, facturama_usuario, facturama_password, facturama_sandbox, activo, csd_cargado_fecha, curp_emisor, es_default FROM nomina_fiscal_config WHERE id=@id", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idConfigActual
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        If Not dr.Read() Then Return
                        txtRfcEmisor.Text = ValorTexto(dr, "rfc_emisor")
                        txtNombreEmisor.Text = ValorTexto(dr, "nombre_emisor")
                        txtRegimenFiscal.Text = ValorTexto(dr, "regimen_fiscal_emisor")
                        txtCurpEmisor.Text = ValorTexto(dr, "curp_emisor")
                        txtCodigoPostal.Text = ValorTexto(dr, "codigo_postal_expedicion")
                        txtRegistroPatronal.Text = ValorTexto(dr, "registro_patronal")
                        txtSerie.Text = ValorTexto(dr, "serie")
                        txtFormaPago.Text = ValorTexto(dr, "forma_pago")
                        txtFacturamaUsuario.Text = ValorTexto(dr, "facturama_usuario")
                        txtFacturamaPassword.Text = ValorTexto(dr, "facturama_password")
                        ' The flag columns go through Convert.ToBoolean, so a NULL in any of them
                        ' would throw and show the error dialog.
                        chkSandbox.Checked = Convert.ToBoolean(dr("facturama_sandbox"))
                        chkActivo.Checked = Convert.ToBoolean(dr("activo"))
                        chkEsDefault.Checked = Convert.ToBoolean(dr("es_default"))
                        lblCsdEstatus.Text = If(dr("csd_cargado_fecha") Is DBNull.Value, "CSD: sin cargar", "CSD: cargado " & Convert.ToDateTime(dr("csd_cargado_fecha")).ToString("yyyy-MM-dd HH:mm"))
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar la configuración del Módulo Fiscal: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a NULL column to an empty string so the text boxes never receive DBNull.
    ''' </summary>
    Private Function ValorTexto(ByVal dr As MySqlDataReader, ByVal columna As String) As String
        Dim v = dr(columna)
        Return If(v Is DBNull.Value, "", v.ToString())
    End Function

    ''' <summary>
    ''' Saves by RFC rather than by idConfigActual: the upsert inserts a row or updates the one with
    ''' the same RFC, then the id is read back by RFC. Changing the RFC of a loaded issuer therefore
    ''' writes to a different row. es_default is not part of the upsert; it changes only through
    ''' MarcarComoDefault when the box is checked, so unchecking it leaves the table as it was.
    ''' </summary>
    Private Sub GuardarConfiguracionClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only the trimmed length is checked here; any 12- or 13-character text passes.
        If txtRfcEmisor.Text.Trim().Length <> 12 AndAlso txtRfcEmisor.Text.Trim().Length <> 13 Then
            MessageBox.Show("El RFC emisor debe tener 12 o 13 caracteres.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Dim idDestino As Integer
                ' Identidad estable por RFC — el catálogo nomina_fiscal_config tiene
                ' UNIQUE(rfc_emisor), así que este UPSERT permite alta de varios
                ' emisores sin sobreescribir el de otro RFC.
                Using cmd As New MySqlCommand(
                    "INSERT INTO nomina_fiscal_config (rfc_emisor, nombre_emisor, regimen_fiscal_emisor, curp_emisor, codigo_postal_expedicion, registro_patronal, serie, forma_pago, facturama_usuario, facturama_password, facturama_sandbox, activo, updated_at, updated_by) " &
                    "VALUES (@rfc, @nombre, @regimen, @curp, @cp, @registroPatronal, @serie, @formaPago, @facUsuario, @facPassword, @sandbox, @activo, NOW(), @usuario) " &
                    "ON DUPLICATE KEY UPDATE rfc_emisor=@rfc, nombre_emisor=@nombre, regimen_fiscal_emisor=@regimen, curp_emisor=@curp, codigo_postal_expedicion=@cp, registro_patronal=@registroPatronal, serie=@serie, forma_pago=@formaPago, facturama_usuario=@facUsuario, facturama_password=@facPassword, facturama_sandbox=@sandbox, activo=@activo, updated_at=NOW(), updated_by=@usuario", cn)
                    cmd.Parameters.Add("@rfc", MySqlDbType.VarChar).Value = txtRfcEmisor.Text.Trim()
                    cmd.Parameters.Add("@nombre", MySqlDbType.VarChar).Value = txtNombreEmisor.Text.Trim()
                    cmd.Parameters.Add("@regimen", MySqlDbType.VarChar).Value = txtRegimenFiscal.Text.Trim()
                    ' An empty CURP is stored as NULL, not as an empty string.
                    cmd.Parameters.Add("@curp", MySqlDbType.VarChar).Value = If(txtCurpEmisor.Text.Trim() <> "", CObj(txtCurpEmisor.Text.Trim()), DBNull.Value)
                    cmd.Parameters.Add("@cp", MySqlDbType.VarChar).Value = txtCodigoPostal.Text.Trim()
                    cmd.Parameters.Add("@registroPatronal", MySqlDbType.VarChar).Value = txtRegistroPatronal.Text.Trim()
                    cmd.Parameters.Add("@serie", MySqlDbType.VarChar).Value = txtSerie.Text.Trim()
                    ' An empty payment form falls back to 03, the same value a new issuer starts
                    ' with.
                    cmd.Parameters.Add("@formaPago", MySqlDbType.VarChar).Value = If(txtFormaPago.Text.Trim() = "", "03", txtFormaPago.Text.Trim())
                    cmd.Parameters.Add("@facUsuario", MySqlDbType.VarChar).Value = txtFacturamaUsuario.Text.Trim()
                    ' The password is stored as typed, without Trim, so leading and trailing
                    ' spaces are kept.
                    cmd.Parameters.Add("@facPassword", MySqlDbType.VarChar).Value = txtFacturamaPassword.Text
                    cmd.Parameters.Add("@sandbox", MySqlDbType.Int32).Value = If(chkSandbox.Checked, 1, 0)
                    cmd.Parameters.Add("@activo", MySqlDbType.Int32).Value = If(chkActivo.Checked, 1, 0)
                    ' With no signed-in user name, updated_by is written as an empty string.
                    cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                    cmd.ExecuteNonQuery()
                End Using
                Using cmdId As New MySqlCommand("SELECT id FROM nomina_fiscal_config WHERE rfc_emisor=@rfc", cn)
                    cmdId.Parameters.Add("@rfc", MySqlDbType.VarChar).Value = txtRfcEmisor.Text.Trim()
                    ' Reading the id back by RFC covers both the insert path and the update path
                    ' of the upsert.
                    idDestino = Convert.ToInt32(cmdId.ExecuteScalar())
                End Using
                ' Marking the default runs on the same open connection, after the row exists, so
                ' idDestino is valid.
                If chkEsDefault.Checked Then modFacturamaEmisor.MarcarComoDefault(cn, idDestino)
                idConfigActual = idDestino
            End Using
            ' Reloading the list keeps idConfigActual selected when it is still in the list.
            ' After saving, the form therefore shows the issuer that was just saved.
            CargarListaEmisores()
            MessageBox.Show("Configuración guardada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file into memory; cancelling the dialog keeps any bytes picked before.
    ''' </summary>
    Private Sub SeleccionarCertificadoCsdClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Using dlg As New OpenFileDialog() With {.Filter = "Certificado (*.cer)|*.cer", .Title = "Selecciona el certificado (.cer)"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            certificadoCsdBytes = File.ReadAllBytes(dlg.FileName)
        End Using
    End Sub

    Private Sub SeleccionarLlaveCsdClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Using dlg As New OpenFileDialog() With {.Filter = "Llave privada (*.key)|*.key", .Title = "Selecciona la llave privada (.key)"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            llaveCsdBytes = File.ReadAllBytes(dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Requires both files and a non-blank password, then uploads through CargarCsdFacturama for
    ''' the issuer in idConfigActual.
    ''' </summary>
    Private Sub CargarCsdClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If certificadoCsdBytes Is Nothing OrElse llaveCsdBytes Is Nothing Then
            MessageBox.Show("Selecciona el certificado (.cer) y la llave privada (.key).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtCsdContrasena.Text) Then
            MessageBox.Show("Captura la contraseña de la llave privada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Se cargan contra el emisor seleccionado, no contra uno adivinado.
                Dim emisor = If(idConfigActual > 0, modFacturamaEmisor.ObtenerEmisorPorId(cn, idConfigActual), Nothing)
                Dim res = modFacturamaHttp.CargarCsdFacturama(cn, certificadoCsdBytes, llaveCsdBytes, txtCsdContrasena.Text, emisor)
                ' The password and file bytes are cleared as soon as the call returns, whether it
                ' succeeded or not, so a retry needs both files chosen again. If the call throws,
                ' these lines are skipped and the bytes stay.
                txtCsdContrasena.Clear()
                certificadoCsdBytes = Nothing
                llaveCsdBytes = Nothing
                If res.Exitoso Then
                    ' The label shows the local time of this upload; the stored csd_cargado_fecha
                    ' is read only when CargarConfiguracion next runs.
                    lblCsdEstatus.Text = "CSD: cargado " & Date.Now.ToString("yyyy-MM-dd HH:mm")
                    MessageBox.Show("CSD cargado correctamente a Facturama.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("No se pudo cargar el CSD: " & res.MensajeError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar el CSD: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
