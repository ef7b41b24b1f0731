''' <summary>
''' Shows the details of an available update and, on request, downloads and launches its installer
''' from the same dialog. The constructor stores the update record and builds every control in code
''' through ConstruirUi. Clicking the button swaps it for a progress bar, turns off the title-bar
''' close box and starts a background thread that calls DescargarInstalador. Progress and the final
''' result come back to the UI thread through BeginInvoke. TerminarDescarga then either restores the
''' button and reports the error, or hands the downloaded path to LanzarInstaladorYSalir, restoring
''' the button if that call throws.
''' </summary>
Friend Class frmActualizacionDisponible

    Private ReadOnly _info As InfoActualizacion

    Friend Sub New(info As InfoActualizacion)
        _info = info
        ConstruirUi()
    End Sub

    Private Sub ConstruirUi()
        Text = "Actualizacion disponible"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(480, 300)
        Font = TemaVisual.FuenteBase
        BackColor = Color.White

        lblTitulo.Text = "Hay una version nueva: " & _info.Version
        lblTitulo.Font = New Font("Segoe UI Semibold", 12.0!, FontStyle.Bold)
        lblTitulo.AutoSize = False
        lblTitulo.SetBounds(16, 16, 448, 26)

        lblResumen.Text = _info.Titulo
        lblResumen.AutoSize = False
        lblResumen.SetBounds(16, 44, 448, 36)
        lblResumen.ForeColor = Color.FromArgb(60, 60, 60)

        txtNotas.Multiline = True
        txtNotas.ReadOnly = True
        txtNotas.ScrollBars = ScrollBars.Vertical
        txtNotas.BorderStyle = BorderStyle.FixedSingle
        txtNotas.BackColor = Color.FromArgb(248, 248, 248)
        txtNotas.Text = If(String.IsNullOrWhiteSpace(_info.Notas), "(sin notas)", _info.Notas)
        txtNotas.SetBounds(16, 86, 448, 110)
        txtNotas.TabStop = False

        Dim partes As New List(Of String)
        ' Size and publication text are joined only when present, so with neither the label stays
        ' blank and with one there is no dangling separator.
        If _info.TamanoLegible <> "" Then partes.Add(_info.TamanoLegible)
        If _info.PublicadaEn <> "" Then partes.Add("publicada el " & _info.PublicadaEn)
        lblPeso.Text = String.Join(" · ", partes)
        lblPeso.AutoSize = False
        lblPeso.ForeColor = Color.FromArgb(100, 100, 100)
        lblPeso.SetBounds(16, 204, 448, 20)

        btnActualizar.Text = "Actualizar ahora"
        btnActualizar.SetBounds(16, 236, 180, 40)
        TemaVisual.EstilarBoton(btnActualizar)
        AddHandler btnActualizar.Click, AddressOf Actualizar_Click

        ' The bar shares the button's spot at y = 236; the click hides the button before showing
        ' the bar, so the two never appear together.
        barra.SetBounds(16, 236, 448, 22)
        barra.Minimum = 0
        barra.Maximum = 100
        barra.Visible = False

        lblEstado.SetBounds(16, 262, 448, 20)
        lblEstado.AutoSize = False
        lblEstado.Visible = False
        lblEstado.ForeColor = Color.FromArgb(60, 60, 60)

        Controls.AddRange(New Control() {lblTitulo, lblResumen, txtNotas, lblPeso, btnActualizar, barra, lblEstado})
    End Sub

    Private Sub Actualizar_Click(sender As Object, e As EventArgs)
        btnActualizar.Visible = False
        barra.Visible = True
        lblEstado.Visible = True
        lblEstado.Text = "Descargando..."
        ' With the close box gone the user cannot close the dialog from the title bar
        ' mid-download; each failure path turns it back on.
        ControlBox = False

        ' La descarga corre en un hilo aparte para que la ventana no se congele;
        ' el progreso se devuelve limpio por Me.BeginInvoke.
        Dim hilo As New Threading.Thread(
            Sub()
                ' Both start empty; an exception from the download leaves destino empty and puts
                ' its message in fallo, which TerminarDescarga checks first.
                Dim destino As String = ""
                Dim fallo As String = ""
                Try
                    destino = DescargarInstalador(_info,
                        Sub(porcentaje)
                            Try
                                ' The form may be closed while the thread runs; the check avoids
                                ' BeginInvoke on a disposed form, and the empty Catch absorbs
                                ' disposal that happens between the check and the call.
                                If Me.IsDisposed Then Exit Sub
                                Me.BeginInvoke(Sub()
                                                   barra.Value = porcentaje
                                                   lblEstado.Text = "Descargando... " & porcentaje & "%"
                                               End Sub)
                            Catch
                            End Try
                        End Sub)
                Catch ex As Exception
                    fallo = ex.Message
                End Try
                Try
                    If Me.IsDisposed Then Exit Sub
                    Me.BeginInvoke(Sub() TerminarDescarga(destino, fallo))
                Catch
                End Try
            End Sub)
        ' A background thread does not keep the process alive if the application exits during the
        ' download.
        hilo.IsBackground = True
        hilo.Start()
    End Sub

    Private Sub TerminarDescarga(ruta As String, fallo As String)
        If fallo <> "" Then
            barra.Visible = False
            lblEstado.Visible = False
            btnActualizar.Visible = True
            ControlBox = True
            MessageBox.Show(fallo, "Actualizacion", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        lblEstado.Text = "Instalando... el programa se va a cerrar y volver a abrir solo."
        barra.Value = 100
        ' Refresh paints the installing message and the full bar before the launch call runs.
        Refresh()
        Try
            LanzarInstaladorYSalir(ruta)
        Catch ex As Exception
            ' The installer is already on disk here, so the UI returns to its ready state and the
            ' message gives the path for a manual run.
            barra.Visible = False
            lblEstado.Visible = False
            btnActualizar.Visible = True
            ControlBox = True
            MessageBox.Show("No se pudo iniciar la instalacion. Se necesita autorizar el aviso de Windows con permisos de administrador; si no lo tienes, pideselo a quien administra el equipo." & vbCrLf & vbCrLf &
                            "El instalador ya quedo descargado en:" & vbCrLf & ruta,
                            "Actualizacion", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

End Class
