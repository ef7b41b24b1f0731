Public Module modAltaRapidaCombo

    ''' <summary>
    ''' Crea un botón "+" para un formulario de alta rápida asociado a un ComboBox.
    ''' </summary>
    ''' <param name="textoAyuda">Texto para el ToolTip del botón (ej. "Agregar nueva sucursal").</param>
    ''' <returns>Botón "+" configurado visualmente.</returns>
    Public Function CrearBotonAltaRapida(Optional textoAyuda As String = "Agregar nuevo") As Button
        Dim btn As New Button()
        btn.Text = "+"
        btn.Font = New Font(btn.Font.FontFamily, 10, FontStyle.Bold)
        ' Tab skips the button, so keyboard focus moves straight between input fields.
        btn.TabStop = False

        Dim tip As New ToolTip()
        tip.SetToolTip(btn, textoAyuda)

        Return btn
    End Function

    ''' <summary>
    ''' Cablea el click del botón "+" para que abra el formulario de alta rápida, y al volver
    ''' del ShowDialog preseleccione en el combo el Id del registro recién creado.
    ''' </summary>
    ''' <param name="boton">Botón creado con CrearBotonAltaRapida.</param>
    ''' <param name="combo">ComboBox donde devolver la selección automática.</param>
    ''' <param name="crearFormulario">
    ''' Fábrica que devuelve el formulario de alta ya construido, por ejemplo:
    ''' <code>Function() New frmSucursalesAdd()</code>
    ''' </param>
    ''' <param name="recargarCombo">Acción que recarga el combo en la ventana padre (por ejemplo
    ''' la llamada a <c>CargarSucursales()</c> o <c>CargarFormularios()</c>).</param>
    Public Sub VincularAltaRapida(boton As Button, combo As ComboBox, crearFormulario As Func(Of Form), recargarCombo As Action)
        ' Each call adds another handler, so linking the same button twice opens the dialog twice.
        AddHandler boton.Click, Sub(sender, e)
                                    Try
                                        Using dlg As Form = crearFormulario()
                                            TemaVisual.AplicarTema(dlg)
                                            ' The dialog result is ignored: the combo is reloaded
                                            ' even if the dialog was cancelled.
                                            dlg.ShowDialog()
                                            ' Refrescar el combo desde la BD.
                                            recargarCombo()
                                            ' Intentar preseleccionar el registro recién creado si el formulario expone IdGuardado.
                                            Dim iface As IFormAltaRapida = TryCast(dlg, IFormAltaRapida)
                                            ' The reload must come first, since the new Id is not
                                            ' in the old list. IdGuardado is read before the Using
                                            ' disposes the dialog. Forms without IFormAltaRapida,
                                            ' or with Id 0, keep whatever selection the reload
                                            ' left.
                                            If iface IsNot Nothing AndAlso iface.IdGuardado > 0 Then
                                                combo.SelectedValue = iface.IdGuardado
                                            End If
                                        End Using
                                    Catch ex As Exception
                                        MessageBox.Show("Error al dar de alta: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End Try
                                End Sub
    End Sub

End Module
