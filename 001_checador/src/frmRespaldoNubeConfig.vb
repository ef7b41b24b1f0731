''' <summary>
''' A settings dialog for backing up to the cloud. It loads the stored settings into its controls,
''' saves them back, and asks RespaldoNubeService for the service status and for the list of backups
''' already uploaded. It can also upload a backup now, download a listed backup, or restore one over
''' the current database. Each slow service call runs in Task.Run on a configuration object built
''' beforehand on the UI thread. The result is then marshalled back with Invoke or BeginInvoke, so
''' controls are only touched on the UI thread. The respaldosNube field holds the last list
''' received, and each list row carries its own backup in Tag.
''' </summary>
Public Class frmRespaldoNubeConfig

    'Respaldos disponibles en la nube (dentro de los 15 días)
    Private respaldosNube As New List(Of RespaldoNubeService.RespaldoEnNube)

    ''' <summary>
    ''' The order matters: CargarConfiguracion fills txtClave and txtApiUrl first, and both
    ''' background queries then build their request from those boxes.
    ''' </summary>
    Private Sub frmRespaldoNubeConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        CargarConfiguracion()
        ConsultarEstadoEnSegundoPlano()
        CargarRespaldosEnSegundoPlano()
    End Sub

    ''' <summary>Define la apariencia y la posición de cada control.</summary>
    Private Sub PrepararFormulario()
        Me.Text = "Respaldo a la nube"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(520, 615)

        chkHabilitado.Text = "Habilitar respaldo automático a la nube (también al cerrar nómina)"
        chkHabilitado.AutoSize = True
        chkHabilitado.Location = New Point(20, 18)

        ' y is a running vertical offset. With these steps the rows land at 55, 99, 137, 185
        ' (status group), 305, 333 (backups group, ending at 523) and 533 for the button row,
        ' whose 32-pixel buttons end at 565, inside the 615-pixel client height.
        Dim y As Integer = 55
        lblClave.Text = "Clave de instalación"
        lblClave.AutoSize = True
        lblClave.Location = New Point(20, y)
        txtClave.Location = New Point(20, y + 18)
        txtClave.Size = New Size(300, 22)
        txtClave.CharacterCasing = CharacterCasing.Upper
        y += 44

        lblAyudaClave.Text = "Te la entrega el proveedor al contratar el respaldo en la nube (formato ABCDE-FGHIJ-KLMNO-PQRST)." & vbCrLf & _
                             "Este servicio se contrata aparte: no depende del VPS ni de la edición Nube del sistema."
        lblAyudaClave.AutoSize = False
        lblAyudaClave.Size = New Size(480, 32)
        lblAyudaClave.ForeColor = SystemColors.GrayText
        lblAyudaClave.Location = New Point(20, y)
        y += 38

        lblApiUrl.Text = "Servidor de respaldos"
        lblApiUrl.AutoSize = True
        lblApiUrl.Location = New Point(20, y)
        txtApiUrl.Location = New Point(20, y + 18)
        txtApiUrl.Size = New Size(480, 22)
        y += 48

        grpEstado.Text = "Estado del servicio"
        grpEstado.Location = New Point(20, y)
        grpEstado.Size = New Size(480, 110)
        lblEstado.AutoSize = False
        lblEstado.Size = New Size(460, 88)
        lblEstado.Location = New Point(12, 16)
        lblEstado.Text = "Consultando…"
        grpEstado.Controls.Add(lblEstado)
        y += 120

        lblUltimoRespaldo.Text = "Último respaldo: (nunca)"
        lblUltimoRespaldo.AutoSize = True
        lblUltimoRespaldo.Location = New Point(20, y)
        y += 28

        grpDisponibles.Text = "Respaldos disponibles en la nube"
        grpDisponibles.Location = New Point(20, y)
        grpDisponibles.Size = New Size(480, 190)

        lstRespaldos.View = View.Details
        lstRespaldos.FullRowSelect = True
        lstRespaldos.MultiSelect = False
        lstRespaldos.HideSelection = False
        lstRespaldos.Location = New Point(12, 22)
        lstRespaldos.Size = New Size(456, 110)
        lstRespaldos.Columns.Add("Fecha", 120)
        lstRespaldos.Columns.Add("Archivo", 230)
        lstRespaldos.Columns.Add("Tamaño", 80)

        btnDescargar.Text = "Descargar..."
        btnDescargar.Location = New Point(12, 140)
        btnDescargar.Size = New Size(130, 30)

        btnRestaurar.Text = "Descargar y restaurar..."
        btnRestaurar.Location = New Point(150, 140)
        btnRestaurar.Size = New Size(170, 30)

        lblRetencion.AutoSize = False
        lblRetencion.Location = New Point(328, 143)
        lblRetencion.Size = New Size(140, 30)
        lblRetencion.ForeColor = Color.DimGray
        lblRetencion.Text = "Se conservan los últimos 15 días."

        grpDisponibles.Controls.AddRange(New Control() {lstRespaldos, btnDescargar, btnRestaurar, lblRetencion})
        y += 200

        btnProbar.Text = "Probar conexión"
        btnProbar.Location = New Point(20, y)
        btnProbar.Size = New Size(150, 32)

        btnRespaldarAhora.Text = "Respaldar ahora"
        btnRespaldarAhora.Location = New Point(180, y)
        btnRespaldarAhora.Size = New Size(150, 32)

        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(340, y)
        btnGuardar.Size = New Size(80, 32)

        btnCerrar.Text = "Cerrar"
        btnCerrar.Location = New Point(420, y)
        btnCerrar.Size = New Size(80, 32)

        Me.Controls.AddRange(New Control() {chkHabilitado, lblClave, txtClave, lblAyudaClave, _
                                            lblApiUrl, txtApiUrl, grpEstado, lblUltimoRespaldo, _
                                            grpDisponibles, btnProbar, btnRespaldarAhora, btnGuardar, btnCerrar})
    End Sub

    ''' <summary>
    ''' Copies the stored settings into the controls, falling back to a default server address when
    ''' none is stored. It is called again after a successful manual backup so the last-backup label
    ''' shows the new date.
    ''' </summary>
    Private Sub CargarConfiguracion()
        Dim cfg = RespaldoNubeService.ObtenerConfigRespaldoNube()
        chkHabilitado.Checked = cfg.Habilitado
        txtClave.Text = cfg.Clave
        txtApiUrl.Text = If(String.IsNullOrWhiteSpace(cfg.ApiUrl), "https://backup.example", cfg.ApiUrl)
        lblUltimoRespaldo.Text = "Último respaldo: " & If(cfg.UltimoRespaldo.HasValue, cfg.UltimoRespaldo.Value.ToString("dd/MM/yyyy HH:mm"), "(nunca)")
    End Sub

    ''' <summary>
    ''' Only Habilitado, ApiUrl and Clave are set from the controls, so the object reflects unsaved
    ''' edits; its other members are left at whatever the type initialises them to.
    ''' </summary>
    Private Function ArmarConfigDesdeFormulario() As RespaldoNubeService.ConfigRespaldoNube
        Return New RespaldoNubeService.ConfigRespaldoNube With {
            .Habilitado = chkHabilitado.Checked,
            .ApiUrl = txtApiUrl.Text,
            .Clave = txtClave.Text
        }
    End Function

#Region "Estado del servicio (consulta al backend)"

    Private Sub ConsultarEstadoEnSegundoPlano()
        ' Without a key there is nothing to query, so a hint is shown instead and no background
        ' call is made.
        If String.IsNullOrWhiteSpace(txtClave.Text) Then
            lblEstado.Text = "Captura la clave de instalación y guarda para consultar el estado del servicio."
            lblEstado.ForeColor = SystemColors.GrayText
            Return
        End If
        lblEstado.Text = "Consultando…"
        lblEstado.ForeColor = SystemColors.GrayText
        ' The configuration is captured here, on the UI thread, because the worker lambda must not
        ' read the text boxes itself.
        Dim cfg = ArmarConfigDesdeFormulario()
        Task.Run(Sub()
                     Dim mensaje As String = ""
                     Dim est = RespaldoNubeService.ObtenerEstado(cfg, mensaje)
                     ' If the form is closed before the reply arrives, Invoke throws; the empty
                     ' Catch drops the reply instead of letting that surface from the worker.
                     Try
                         Me.Invoke(Sub() PintarEstado(est, mensaje))
                     Catch
                     End Try
                 End Sub)
    End Sub

    ''' <summary>Muestra el estado recibido del backend: clave, suscripción, espacio y máximo por archivo.</summary>
    Private Sub PintarEstado(est As RespaldoNubeService.EstadoRespaldo, mensaje As String)
        ' A Nothing result means the status query failed, and the text the call left in mensaje is
        ' shown as the reason.
        If est Is Nothing Then
            lblEstado.Text = "No se pudo consultar el servicio:" & vbCrLf & mensaje
            lblEstado.ForeColor = Color.Firebrick
            Return
        End If
        Dim txt As String = "Cliente: " & est.Cliente & "    Equipo: " & est.Equipo & vbCrLf
        ' With an expiry date the line shows "until" that date; without one, an active
        ' subscription is labelled as having no expiry.
        If est.Vence.HasValue Then
            txt &= "Suscripción: " & If(est.Activo, "vigente", "NO vigente") & ", hasta el " & est.Vence.Value.ToString("dd/MM/yyyy") & vbCrLf
        Else
            txt &= "Suscripción: " & If(est.Activo, "vigente (sin vencimiento)", "NO vigente") & vbCrLf
        End If
        txt &= "Espacio: " & RespaldoNubeService.FormatearBytes(est.UsadoBytes) & " de " & _
               RespaldoNubeService.FormatearBytes(est.CuotaBytes) & " usados — disponible " & _
               RespaldoNubeService.FormatearBytes(est.DisponibleBytes) & vbCrLf
        txt &= "Máximo por respaldo: " & RespaldoNubeService.FormatearBytes(est.MaxArchivoBytes)
        ' The service's own explanation is appended only for an inactive subscription, and the
        ' label turns red in that case.
        If Not est.Activo Then txt &= vbCrLf & est.Mensaje
        lblEstado.Text = txt
        lblEstado.ForeColor = If(est.Activo, Color.DarkGreen, Color.Firebrick)
    End Sub

#End Region

    ''' <summary>
    ''' The test uses the values currently typed, saved or not. The button is disabled until the
    ''' reply arrives so tests cannot overlap, and the status panel is refreshed before the result
    ''' dialog is shown.
    ''' </summary>
    Private Sub btnProbar_Click(sender As Object, e As EventArgs) Handles btnProbar.Click
        Dim cfg = ArmarConfigDesdeFormulario()
        btnProbar.Enabled = False
        btnProbar.Text = "Probando…"
        Task.Run(Sub()
                     Dim msg As String = ""
                     Dim ok As Boolean = RespaldoNubeService.ProbarConexion(cfg, msg)
                     Me.Invoke(Sub()
                                   btnProbar.Enabled = True
                                   btnProbar.Text = "Probar conexión"
                                   ConsultarEstadoEnSegundoPlano()
                                   MessageBox.Show(msg, "Probar conexión", MessageBoxButtons.OK, If(ok, MessageBoxIcon.Information, MessageBoxIcon.Warning))
                               End Sub)
                 End Sub)
    End Sub

    Private Sub btnRespaldarAhora_Click(sender As Object, e As EventArgs) Handles btnRespaldarAhora.Click
        If String.IsNullOrWhiteSpace(txtClave.Text) Then
            MessageBox.Show("Captura la clave de instalación antes de respaldar.", "Respaldo a la nube", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Guardamos la config (por si cambió) y luego forzamos un respaldo y subida
        RespaldoNubeService.GuardarConfigRespaldoNube(ArmarConfigDesdeFormulario())
        ' The button stays disabled while the backup runs, so a second click cannot start another
        ' upload in parallel.
        btnRespaldarAhora.Enabled = False
        btnRespaldarAhora.Text = "Respaldando…"
        Task.Run(Sub()
                     Dim msg As String = ""
                     Dim ok As Boolean = RespaldoNubeService.GenerarYSubirRespaldo(msg)
                     Me.Invoke(Sub()
                                   btnRespaldarAhora.Enabled = True
                                   btnRespaldarAhora.Text = "Respaldar ahora"
                                   ' Reloading the settings only on success refreshes the "last
                                   ' backup" label with the date the service recorded.
                                   If ok Then CargarConfiguracion()
                                   ConsultarEstadoEnSegundoPlano()
                                   MessageBox.Show(msg, "Respaldar ahora", MessageBoxButtons.OK, If(ok, MessageBoxIcon.Information, MessageBoxIcon.Warning))
                               End Sub)
                 End Sub)
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        ' Saving with the feature enabled but without a key is refused, whereas saving a disabled
        ' configuration without a key is allowed.
        If chkHabilitado.Checked AndAlso String.IsNullOrWhiteSpace(txtClave.Text) Then
            MessageBox.Show("Para habilitar el respaldo a la nube, captura la clave de instalación.", "Respaldo a la nube", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' Si todavía no hubo ningún respaldo en la nube y se habilita la función, generamos y subimos uno en segundo plano
            Dim esPrimerRespaldo As Boolean =
                (Not RespaldoNubeService.ObtenerConfigRespaldoNube().UltimoRespaldo.HasValue)
            ' esPrimerRespaldo is read from the stored settings before this save overwrites them.
            ' For example, with no stored backup date, the box checked and a key typed,
            ' LanzarPrimerRespaldo runs; any stored date leads to the plain confirmation instead.
            Dim cfg = ArmarConfigDesdeFormulario()
            RespaldoNubeService.GuardarConfigRespaldoNube(cfg)
            If esPrimerRespaldo AndAlso cfg.Habilitado AndAlso Not String.IsNullOrWhiteSpace(cfg.Clave) Then
                LanzarPrimerRespaldo(cfg)
            Else
                MessageBox.Show("Configuración de respaldo a la nube guardada.", "Respaldo a la nube", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' The dialog closes with OK in both branches, so a first backup started just above
            ' keeps running after the form is gone.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar la configuración: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>Primer respaldo con la configuración recién guardada, en segundo plano.</summary>
    Private Sub LanzarPrimerRespaldo(cfg As RespaldoNubeService.ConfigRespaldoNube)
        MessageBox.Show(
            "Configuración guardada." & vbCrLf & vbCrLf &
            "Como es la primera vez que este equipo se conecta al respaldo en la nube, se va a generar y subir una copia ahora mismo, en segundo plano. Puedes seguir trabajando." & vbCrLf & vbCrLf &
            "Si el servicio no estuviera vigente, no se subirá nada y podrás ver el motivo aquí mismo al volver a entrar.",
            "Respaldo a la nube", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The task is not tied to the form and its result is discarded; the only feedback is the
        ' status the user sees when reopening this dialog.
        Task.Run(Sub()
                     Dim msg As String = ""
                     RespaldoNubeService.GenerarYSubirRespaldo(msg)
                 End Sub)
    End Sub

#Region "Respaldos disponibles en la nube (listado • descarga • restauración)"

    ''' <summary>
    ''' Pide al backend la lista de respaldos que siguen dentro de los 15 días y
    ''' los pinta en el listado. Se hace en segundo plano para no congelar la pantalla.
    ''' </summary>
    Private Sub CargarRespaldosEnSegundoPlano()
        ' Es preferible VOLVER a pedir la lista que confiar en
        ' una caché, porque otro equipo pudo haber subido o borrado algo.
        lstRespaldos.Items.Clear()
        ' The placeholder row has no Tag, so ActualizarBotonesRespaldo keeps the download and
        ' restore buttons disabled while the list loads.
        lstRespaldos.Items.Add(New ListViewItem(New String() {"Consultando…", "", ""}))
        Dim cfg = ArmarConfigDesdeFormulario()
        Task.Run(Sub()
                     Dim mensaje As String = ""
                     Dim lista = RespaldoNubeService.ListarRespaldosNube(cfg, mensaje)
                     Try
                         ' BeginInvoke queues the repaint without making the worker wait, and the
                         ' Try discards the error raised if the form has already been closed.
                         Me.BeginInvoke(Sub() PintarRespaldos(lista, mensaje))
                     Catch
                     End Try
                 End Sub)
    End Sub

    ''' <summary>Pinta la lista de respaldos en el listado. Cada fila guarda su metadata no visible en el Tag.</summary>
    Private Sub PintarRespaldos(lista As List(Of RespaldoNubeService.RespaldoEnNube), mensaje As String)
        ' The field is replaced by the new list, not merged, so it always matches what is being
        ' drawn.
        respaldosNube = lista
        lstRespaldos.Items.Clear()
        ' An empty list with no message means there are genuinely no backups; a non-empty message
        ' means the query failed, and its text is shown in the second column.
        If lista.Count = 0 Then
            lstRespaldos.Items.Add(New ListViewItem(New String() {
                If(String.IsNullOrWhiteSpace(mensaje), "Todavía no hay respaldos en la nube.", "No se pudo consultar"),
                mensaje, ""}))
            ActualizarBotonesRespaldo()
            Return
        End If
        For Each r In lista
            ' Dates are converted to local time before formatting; a backup without a date shows a
            ' dash.
            Dim fechaTxt As String = If(r.Fecha.HasValue, r.Fecha.Value.ToLocalTime().ToString("dd/MM/yyyy HH:mm"), "—")
            Dim item As New ListViewItem(fechaTxt)
            ' Backups not marked as this machine's own get a suffix, since the list also includes
            ' uploads made from other equipment.
            item.SubItems.Add(If(r.EsPropio, r.Nombre, r.Nombre & "  (otro equipo)"))
            item.SubItems.Add(RespaldoNubeService.FormatearBytes(r.Bytes))
            item.Tag = r
            lstRespaldos.Items.Add(item)
        Next
        ' Selecting the first row raises SelectedIndexChanged, which re-evaluates the buttons as
        ' well.
        lstRespaldos.Items(0).Selected = True
        ActualizarBotonesRespaldo()
    End Sub

    Private Sub ActualizarBotonesRespaldo()
        ' Both buttons need a real backup behind the selected row. Placeholder and error rows have
        ' no Tag, so they fail the TypeOf test even when selected.
        Dim hay As Boolean = respaldosNube.Count > 0 AndAlso lstRespaldos.SelectedItems.Count > 0 _
                             AndAlso TypeOf lstRespaldos.SelectedItems(0).Tag Is RespaldoNubeService.RespaldoEnNube
        btnDescargar.Enabled = hay
        btnRestaurar.Enabled = hay
    End Sub

    Private Sub lstRespaldos_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstRespaldos.SelectedIndexChanged
        ActualizarBotonesRespaldo()
    End Sub

    ''' <summary>Devuelve el respaldo elegido en el listado, o Nothing si no hay nada seleccionado.</summary>
    Private Function RespaldoSeleccionado() As RespaldoNubeService.RespaldoEnNube
        ' The Tag is read with TryCast, so a selected row without a backup yields Nothing rather
        ' than an error.
        If lstRespaldos.SelectedItems.Count = 0 Then Return Nothing
        Return TryCast(lstRespaldos.SelectedItems(0).Tag, RespaldoNubeService.RespaldoEnNube)
    End Function

    ''' <summary>
    ''' Descarga el respaldo elegido a una ruta local. Devuelve la ruta guardada, o
    ''' cadena vacía si la operación no se completó.
    ''' </summary>
    Private Function DescargarElegido(destinoSugerido As String) As String
        ' Runs synchronously on the UI thread with a wait cursor; the Finally restores the cursor
        ' even if the download throws. An empty string is returned both for no selection and for a
        ' failed download, and only the failure shows an error.
        Dim r = RespaldoSeleccionado()
        If r Is Nothing Then Return ""
        Dim cfg = ArmarConfigDesdeFormulario()
        Dim mensaje As String = ""
        Me.Cursor = Cursors.WaitCursor
        Dim ok As Boolean
        Try
            ok = RespaldoNubeService.DescargarRespaldo(cfg, r.Id, destinoSugerido, mensaje)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        If Not ok Then
            MessageBox.Show("No se pudo descargar el respaldo:" & vbCrLf & vbCrLf & mensaje, "Respaldo a la nube", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If
        Return destinoSugerido
    End Function

    ''' <summary>Descarga un respaldo de la nube a un archivo elegido por el usuario, sin modificar la base actual.</summary>
    Private Sub btnDescargar_Click(sender As Object, e As EventArgs) Handles btnDescargar.Click
        Dim r = RespaldoSeleccionado()
        If r Is Nothing Then Return
        Using dlg As New SaveFileDialog()
            dlg.Title = "Guardar respaldo descargado"
            ' The backup's own name is offered as the default file name, and a cancelled dialog
            ' ends the handler without downloading.
            dlg.FileName = r.Nombre
            dlg.Filter = "Todos los archivos (*.*)|*.*"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            If DescargarElegido(dlg.FileName) <> "" Then
                MessageBox.Show("Respaldo descargado en:" & vbCrLf & dlg.FileName, "Respaldo a la nube", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Descarga el respaldo elegido a una carpeta temporal y lo aplica usando el mismo
    ''' flujo que tiene el administrador para restaurar respaldos locales: se
    ''' resguarda un respaldo del estado actual antes de aplicar. El usuario debe
    ''' confirmar dos veces y cerrar el resto de las ventanas antes de proceder.
    ''' </summary>
    Private Sub btnRestaurar_Click(sender As Object, e As EventArgs) Handles btnRestaurar.Click
        Dim r = RespaldoSeleccionado()
        If r Is Nothing Then Return
        Dim fechaTxt As String = If(r.Fecha.HasValue, r.Fecha.Value.ToLocalTime().ToString("dd/MM/yyyy HH:mm"), "fecha desconocida")
        ' Both confirmations default to No (Button2), so pressing Enter cancels the restore.
        If MessageBox.Show(
            "Se va a REEMPLAZAR el contenido de la base de datos actual con el respaldo:" & vbCrLf & vbCrLf &
            "    " & r.Nombre & vbCrLf &
            "    " & fechaTxt & " · " & RespaldoNubeService.FormatearBytes(r.Bytes) & vbCrLf & vbCrLf &
            "Todo lo capturado DESPUÉS de esa fecha se perderá." & vbCrLf & vbCrLf &
            "Antes de aplicarlo se guardará un respaldo local del estado actual." & vbCrLf & vbCrLf &
            "¿Continuar?",
            "Restaurar desde la nube", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        If MessageBox.Show(
            "Última confirmación." & vbCrLf & vbCrLf &
            "Cierra el resto de las ventanas del sistema antes de continuar, y asegúrate de que nadie más esté capturando en este momento." & vbCrLf & vbCrLf &
            "¿Restaurar ahora?",
            "Restaurar desde la nube", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        ' A fixed folder under the system temp path is used; CreateDirectory does nothing if the
        ' folder already exists.
        Dim tempDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "checador_restaurar")
        IO.Directory.CreateDirectory(tempDir)
        ' GetFileName strips any directory part of the server-supplied name, and the comparison
        ' then requires the resolved path to sit directly in tempDir. For example, a name of ".."
        ' resolves to the temp folder's parent directory, so it is rejected here.
        Dim rutaTemp As String = IO.Path.GetFullPath(IO.Path.Combine(tempDir, IO.Path.GetFileName(r.Nombre)))
        If Not String.Equals(IO.Path.GetDirectoryName(rutaTemp), IO.Path.GetFullPath(tempDir), StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("El nombre del respaldo no es válido:" & vbCrLf & vbCrLf & r.Nombre, "Restaurar desde la nube", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        ' DescargarElegido has already reported a failed download, so the handler just stops.
        If DescargarElegido(rutaTemp) = "" Then Return

        Try
            ' Mismo flujo que el botón "Restaurar base de datos" del administrador:
            ' primero respalda el estado actual y solo después aplica.
            modAdminSistema.EjecutarRestaurarDesdeArchivo(rutaTemp, True)
        Catch ex As Exception
            ' When the restore fails, the downloaded file is left in the temp folder, and its path
            ' is shown so it can be used manually.
            MessageBox.Show("El respaldo se descargó pero no se pudo restaurar:" & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "El archivo quedó en:" & vbCrLf & rutaTemp, "Restaurar desde la nube", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region
End Class
