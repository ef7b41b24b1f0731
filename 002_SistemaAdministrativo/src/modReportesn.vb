''' <summary>
''' Un reporte de queja (idquejasn, elegido en RepQuejasn): datos del cliente, estado (0 Activo,
''' 1 En proceso, 2 Terminado), detalle y fecha de termino. Guardar vuelve a la lista.
''' </summary>
Public Class modReportesn
    Inherits Form

    ''' <summary>
    ''' Friend, so other forms can reach these controls directly.
    ''' </summary>
    Friend ReadOnly lblCliente As New Label() With {.AutoSize = True, .Location = New Point(16, 16)}
    Friend ReadOnly cboStatus As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(120, 60), .Width = 160}
    Friend ReadOnly txtDetalle As New TextBox() With {.Multiline = True, .Location = New Point(120, 96), .Size = New Size(520, 140), .ScrollBars = ScrollBars.Vertical}
    Friend ReadOnly dtpTermino As New DateTimePicker() With {.Location = New Point(120, 248), .Width = 160, .ShowCheckBox = True, .Format = DateTimePickerFormat.Short}
    Friend ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Location = New Point(120, 288), .Width = 100}
    Private ReadOnly btnCancelar As New Button() With {.Text = "Cancelar", .Location = New Point(230, 288), .Width = 100}

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' idquejasn is used as the reportesn idreporte for loading and saving.
        Text = "Reporte " & idquejasn : ClientSize = New Size(680, 340)
        ' The item order matches the status codes, so SelectedIndex 0, 1, 2 is status 0, 1, 2.
        cboStatus.Items.AddRange({"Activo", "En proceso", "Terminado"})
        Controls.AddRange({lblCliente, New Label() With {.Text = "Estado", .Location = New Point(16, 63), .AutoSize = True}, cboStatus,
                           New Label() With {.Text = "Detalle", .Location = New Point(16, 99), .AutoSize = True}, txtDetalle,
                           New Label() With {.Text = "Terminado el", .Location = New Point(16, 251), .AutoSize = True}, dtpTermino, btnGuardar, btnCancelar})
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnCancelar.Click, Sub() VolverALaLista()
        Using cn = ObtenerConexion()
            cn.Open()
            ' The inner JOIN returns nothing when the report has no client row; the controls then
            ' stay empty.
            Using cmd As New MySqlCommand("SELECT c.nombre, c.telefono, c.celular, c.ciudad, r.status, r.detalle, r.fecha_alta, r.fecha_termino FROM reportesn r JOIN clientesn c ON c.idcliente = r.idcliente WHERE r.idreporte = @id", cn)
                cmd.Parameters.AddWithValue("@id", idquejasn)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        lblCliente.Text = rd("nombre").ToString() & "   Tel. " & rd("telefono").ToString() & "   Cel. " & rd("celular").ToString() &
                                          "   " & rd("ciudad").ToString() & "   Alta: " & Convert.ToDateTime(rd("fecha_alta")).ToString("dd/MM/yyyy")
                        ' Assumes status is 0 to 2, since it becomes the list index.
                        cboStatus.SelectedIndex = Convert.ToInt32(rd("status"))
                        txtDetalle.Text = rd("detalle").ToString()
                        ' The picker checkbox shows whether a closing date exists; an unchecked
                        ' box is read as no date when saving.
                        dtpTermino.Checked = Not IsDBNull(rd("fecha_termino"))
                        If dtpTermino.Checked Then dtpTermino.Value = Convert.ToDateTime(rd("fecha_termino"))
                    End If
                End Using
            End Using
        End Using
        MyBase.OnLoad(e)
    End Sub

    Friend Sub Guardar()
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("UPDATE reportesn SET status = @s, detalle = @d, fecha_termino = @f WHERE idreporte = @id", cn)
                ' Math.Max turns the -1 of an empty selection into status 0.
                cmd.Parameters.AddWithValue("@s", Math.Max(0, cboStatus.SelectedIndex))
                cmd.Parameters.AddWithValue("@d", txtDetalle.Text)
                ' Al pasar a Terminado sin fecha, se termina hoy.
                cmd.Parameters.AddWithValue("@f", If(dtpTermino.Checked, CObj(dtpTermino.Value.Date), If(cboStatus.SelectedIndex = 2, CObj(Date.Today), DBNull.Value)))
                cmd.Parameters.AddWithValue("@id", idquejasn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Only reached after the UPDATE runs, so the list is shown again once the change is
        ' stored.
        VolverALaLista()
    End Sub

    ''' <summary>
    ''' Uses the default form instances of RepQuejasn and MDIParent1, then closes this form.
    ''' </summary>
    Private Sub VolverALaLista()
        RepQuejasn.MdiParent = MDIParent1
        RepQuejasn.Show()
        Close()
    End Sub
End Class
