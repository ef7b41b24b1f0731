' Handles the pre-payroll form's interactive side: it opens an employee's receipt and the preview
' or print dialogs from the calculated results in prenominaCompleta and detallesPorEmpleado.
' Filter, date and grid events either recalculate or refresh the detail pane, and a reset action
' undoes one employee's manual changes for the selected period. The handlers share the flags
' cargando and ajustandoFechas, and while either is set the change handlers return without
' recalculating. Small nested types carry attendance totals, justifiable incidents, branch opening
' data and a chosen concept.
Imports MySql.Data.MySqlClient
Imports ExcelDataReader
Partial Public Class preNomina
    Inherits System.Windows.Forms.Form

    ' Diferimientos pendientes entre aperturas del formulario (se consumen al calcular)

    Private Sub MostrarReciboEmpleado()

        ' OrElse short-circuits, so the id cell is only read when there is a current row.
        If dgvPrenomina.CurrentRow Is Nothing OrElse _
           dgvPrenomina.CurrentRow.Cells("id_empleado").Value Is Nothing Then
            MessageBox.Show("Selecciona un empleado para ver su recibo.", "Prenomina", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' With no calculation yet the method returns without any message, unlike the
        ' missing-selection case above.
        If prenominaCompleta Is Nothing Then
            Return
        End If

        Dim idEmpleado As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_empleado").Value, 0)
        Dim fila As DataRow = Nothing
        ' The grid row only supplies the id; the row handed to the receipt comes from the full
        ' result table, and the first row with a matching id wins.
        For Each r As DataRow In prenominaCompleta.Rows
            If ValorEntero(r("id_empleado"), 0) = idEmpleado Then
                fila = r
                Exit For
            End If
        Next

        If fila Is Nothing Then
            MessageBox.Show("No se encontro el empleado en la prenomina actual.", "Prenomina", _
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' An employee with no entry in detallesPorEmpleado gets a fresh table from
        ' CrearTablaDetalle, so the receipt is never given Nothing.
        Dim detalle As DataTable = If(detallesPorEmpleado.ContainsKey(idEmpleado), detallesPorEmpleado(idEmpleado), CrearTablaDetalle())

        ' The receipt is modal and is disposed by Using as soon as it closes.
        Using frmRecibo As New reciboNominaEmpleado(fila, detalle, dtpInicio.Value.Date, dtpFin.Value.Date)
            frmRecibo.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Muestra la prenomina actual en preNominaPreview.
    ''' Devuelve True si el usuario acepto imprimir (solo en modoCierre).
    ''' </summary>
    Private Function MostrarVistaPrevia(Optional modoCierre As Boolean = False) As Boolean
        ' An empty or missing result shows a message and returns False, so a closing caller sees
        ' it as not accepted.
        If prenominaCompleta Is Nothing OrElse prenominaCompleta.Rows.Count = 0 Then
            MessageBox.Show("No hay prenomina para visualizar.", "Prenomina", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        ' Both dates use day/month/year with four-digit years, joined by " - ".
        Dim periodoTexto As String =
            dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy")

        ' Only the summary table is copied, so changes made inside the preview cannot alter
        ' prenominaCompleta; detallesPorEmpleado is passed as the same object.
        Using frm As New preNominaPreview(prenominaCompleta.Copy(), _
                                          detallesPorEmpleado, _
                                          periodoTexto, _
                                          cboSucursal.Text, _
                                          modoCierre)
            ' The dialog result is the return value: only OK counts as acceptance.
            Return (frm.ShowDialog(Me) = DialogResult.OK)
        End Using
    End Function

    ''' <summary>
    ''' Builds the same preview as MostrarVistaPrevia but always outside closing mode, and opens its
    ''' print view instead of showing it as a dialog.
    ''' </summary>
    Private Sub MostrarVistaResumenImpreso()
        If prenominaCompleta Is Nothing OrElse prenominaCompleta.Rows.Count = 0 Then
            MessageBox.Show("No hay prenomina para visualizar.", "Prenomina", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim periodoTexto As String =
            dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy")

        Using frm As New preNominaPreview(prenominaCompleta.Copy(), _
                                          detallesPorEmpleado, _
                                          periodoTexto, _
                                          cboSucursal.Text, _
                                          False)
            frm.MostrarVistaImpresion(Me)
        End Using
    End Sub


    Private Sub chkSoloIncidencias_CheckedChanged(sender As Object, e As EventArgs) Handles chkSoloIncidencias.CheckedChanged
        AplicarFiltroIncidencias()
    End Sub

    Private Sub cboTipoIncidencia_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTipoIncidencia.SelectedIndexChanged
        AplicarFiltroIncidencias()
    End Sub

    Private Sub Filtros_Changed(sender As Object, e As EventArgs) _
    Handles cboPeriodo.SelectedIndexChanged, cboSucursal.SelectedIndexChanged
        ' Skips the event while code is setting combos or dates itself, avoiding a recalculation
        ' per intermediate value.
        If cargando OrElse ajustandoFechas Then Return

        ' A branch change first applies that branch's default period, so the range adjustment and
        ' calculation below already use it.
        If sender Is cboSucursal Then
            AplicarPeriodoDefaultSucursal()
        End If

        ' The range is rebuilt from the current start date before recalculating.
        AjustarRangoPeriodo(dtpInicio.Value.Date)
        CalcularPrenomina(0, 0)
    End Sub

    Private Sub AplicarPeriodoDefaultSucursal()
        If cboSucursal.SelectedValue Is Nothing Then Return

        ' SelectedValue is Nothing before the combo is bound, which the check above already
        ' returns on.
        Dim idSuc As Integer = Convert.ToInt32(cboSucursal.SelectedValue)

        ' Ids of zero or below are treated as no branch chosen.
        If idSuc <= 0 Then Return

        Try
            Using conn = variables.ObtenerConexion()

                conn.Open()

                Using cmd As New MySqlCommand(
                    "SELECT id_periodo_default FROM sucursales WHERE id=@id LIMIT 1", conn)

                    cmd.Parameters.AddWithValue("@id", idSuc)

                    ' ExecuteScalar gives Nothing when no branch row matches and DBNull when the
                    ' column is null; both leave the period unchanged.
                    Dim result = cmd.ExecuteScalar()

                    If result IsNot Nothing AndAlso
                       result IsNot DBNull.Value Then

                        Dim idPeriodo As Integer =
                            Convert.ToInt32(result)

                        If idPeriodo > 0 Then

                            ' Setting cargando makes the SelectedIndexChanged raised by the
                            ' assignment return early in Filtros_Changed, so the caller's single
                            ' recalculation is the only one.
                            cargando = True

                            cboPeriodo.SelectedValue =
                                idPeriodo

                            ' The flag is cleared again so later user changes to the period
                            ' trigger recalculation.
                            cargando = False

                        End If

                    End If


                End Using

            End Using

        Catch
        End Try

    End Sub
    Private Sub Fechas_Changed(sender As Object, e As EventArgs) _
    Handles dtpInicio.ValueChanged, dtpFin.ValueChanged
        If cargando OrElse ajustandoFechas Then Return
        ' Either picker can raise this; the one that changed supplies the date used to realign the
        ' period range.
        Dim campo = CType(sender, DateTimePicker)
        Dim fecha = campo.Value.Date
        AjustarRangoPeriodo(fecha)

        CalcularPrenomina(0, 0)
    End Sub

    Private Sub dgvPrenomina_SelectionChanged(sender As Object, e As EventArgs) Handles dgvPrenomina.SelectionChanged
        MostrarDetalleSeleccionado()
    End Sub

    Private Sub dgvDetalle_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgvDetalle.DataBindingComplete
        ResaltarDetalle()
    End Sub

    Private Sub dgvDetalle_SelectionChanged(sender As Object, e As EventArgs) Handles dgvDetalle.SelectionChanged
        ' Moving through the detail grid loads the selected line into the capture fields.
        CargarCapturaDesdeDetalle()
    End Sub

    Private Sub btnRestablecerEmpleado_Click(sender As Object, e As EventArgs) Handles btnRestablecerEmpleado.Click
        RestablecerEmpleado()
    End Sub

    Private Sub RestablecerEmpleado()
        If dgvPrenomina.CurrentRow Is Nothing Then
            MessageBox.Show("Selecciona un empleado en la lista.", "Restablecer empleado", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim idEmp As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_empleado").Value, 0)
        Dim idSuc As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_sucursal").Value, 0)
        ' A row without a valid employee id is ignored without a message.
        If idEmp <= 0 Then Return

        Dim nombre As String = dgvPrenomina.CurrentRow.Cells("empleado").Value.ToString()
        Dim fechaInicio As Date = dtpInicio.Value.Date
        Dim fechaFin As Date = dtpFin.Value.Date

        ' Resumir impacto para el usuario
        Dim msg As String =
            "Se restablecerán todas las modificaciones de " & nombre &
            " para el período " & fechaInicio.ToString("dd/MM/yyyy") &
            " - " & fechaFin.ToString("dd/MM/yyyy") & ":" & Environment.NewLine & Environment.NewLine &
            "  • Ajustes manuales de conceptos" & Environment.NewLine &
            "  • Justificaciones de faltas" & Environment.NewLine &
            "  • Diferimientos de adelantos y préstamos" & Environment.NewLine & Environment.NewLine &
            "¿Continuar?"

        ' Any answer other than Yes, including closing the box, cancels before the database is
        ' touched.
        If MessageBox.Show(msg, "Restablecer empleado", MessageBoxButtons.YesNo, _
                           MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub

        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                ' The supporting tables are ensured on the open connection before the transaction
                ' begins.
                AsegurarTablaCapturas(conn)
                AsegurarTablaJustificaciones(conn)
                AsegurarTablaPrestamosDiferidos(conn)
                AsegurarTablaAdelantos(conn)
                AsegurarTablaBitacora(conn)
                ' The four changes and the log entry share this transaction; if anything throws
                ' before Commit, disposing the transaction rolls all of them back.
                Using trans = conn.BeginTransaction()

                    ' 1. Eliminar capturas de prenomina (ajustes manuales)
                    Using cmd As New MySqlCommand(
                        "DELETE FROM prenomina_capturas " & _
                        "WHERE id_empleado_real=@emp AND fecha_inicio=@ini AND fecha_fin=@fin",
                        conn, trans)
                        ' Manual captures are deleted outright and must match the period exactly
                        ' on both start and end dates.
                        cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmp
                        cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = fechaInicio
                        cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fechaFin
                        cmd.ExecuteNonQuery()
                    End Using

                    ' 2. Desactivar justificaciones de faltas en el periodo
                    Using cmd As New MySqlCommand(
                        "UPDATE prenomina_justificaciones " & _
                        "SET activo=0, updated_at=NOW() " & _
                        "WHERE id_empleado_real=@emp AND fecha BETWEEN @ini AND @fin AND activo=1",
                        conn, trans)
                        ' Justifications are deactivated rather than deleted, covering any date
                        ' inside the period, and only active ones are touched.
                        cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmp
                        cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = fechaInicio
                        cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fechaFin
                        cmd.ExecuteNonQuery()
                    End Using

                    ' 3. Desactivar diferimientos de prestamos para este periodo
                    Using cmd As New MySqlCommand(
                        "UPDATE prenomina_prestamos_diferidos SET activo=0 " & _
                        "WHERE id_empleado_real=@emp AND fecha_inicio=@ini AND fecha_fin=@fin AND activo=1",
                        conn, trans)
                        ' Loan deferrals are deactivated only when registered for exactly this
                        ' start and end date.
                        cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmp
                        cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = fechaInicio
                        cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fechaFin
                        cmd.ExecuteNonQuery()
                    End Using

                    ' 4. Limpiar postergado en adelantos del periodo
                    Using cmd As New MySqlCommand(
                        "UPDATE adelantos_empleados " & _
                        "SET postergado=0, fecha_nomina_inicio=@ini, fecha_nomina_fin=@fin, updated_at=NOW() " & _
                        "WHERE id_empleado_real=@emp AND estado='ACTIVO' AND IFNULL(aplicado,0)=0 " & _
                        "AND IFNULL(postergado,0)=1 AND fecha <= @fin",
                        conn, trans)
                        ' Active, unapplied advances marked as postponed and dated up to the
                        ' period end are un-postponed and reassigned to this period's dates, so
                        ' they are deducted again in this payroll; IFNULL treats a null aplicado
                        ' as unapplied and a null postergado as not postponed.
                        cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmp
                        cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = fechaInicio
                        cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fechaFin
                        cmd.ExecuteNonQuery()
                    End Using

                    ' The log is written inside the same transaction, so it commits or rolls back
                    ' together with the changes it describes.
                    RegistrarBitacora(conn, "RESTABLECER_EMPLEADO_PRENOMINA", "prenominas",
                                      idEmp, "Empleado restablecido: " & nombre &
                                      ". Periodo: " & fechaInicio.ToString("dd/MM/yyyy") &
                                      "-" & fechaFin.ToString("dd/MM/yyyy"), trans)

                    trans.Commit()
                End Using
            End Using

            ' Eliminar cualquier diferimiento temporal para este empleado
            _pendingDeferrals.Remove(idEmp)
            ' Both in-memory deferral lists are cleared only after the commit, so a failed
            ' database step leaves them intact.
            _pendingPrestamoDeferrals.Remove(idEmp)

            ' The capture fields are cleared before recalculating, so they cannot show values that
            ' were just removed.
            LimpiarCaptura()

            ' Recalcular la prenómina filtrada a este empleado
            CalcularPrenomina(idEmp, 0)

            MessageBox.Show("Empleado restablecido correctamente.", "Restablecer empleado", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' The message covers connection, SQL and recalculation errors alike; exceptions thrown
            ' before Commit roll back the database work.
            MessageBox.Show("No se pudo restablecer el empleado: " & ex.Message, "Restablecer empleado", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Represents a single absence or late arrival that can be justified; its text is built by
    ''' ToString.
    ''' </summary>
    Private Class IncidenciaJustificableItem
        Public Sub New(fecha As Date, esRetardo As Boolean, hora As TimeSpan)
            ' The time part is dropped, so items for the same day compare by date alone.
            Me.Fecha = fecha.Date
            Me.EsRetardo = esRetardo
            Me.Hora = hora
        End Sub

        Public Property Fecha As Date
        Public Property EsRetardo As Boolean
        Public Property Hora As TimeSpan

        Public Overrides Function ToString() As String
            ' The weekday name follows the current culture.
            Dim etiquetaFecha As String = Fecha.ToString("dddd dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture)
            ' A time of zero or less adds nothing; for example, a time of 9 hours 12 minutes adds
            ' " (entro 09:12)", and any whole days in the TimeSpan are not shown.
            Dim horaTexto As String = If(Hora > TimeSpan.Zero, " (entro " & Hora.ToString("hh\:mm") & ")", "")
            Return If(
                EsRetardo,
                etiquetaFecha & "   Retardo" & horaTexto,
                etiquetaFecha & "   Falta"
            )
        End Function
    End Class

    ''' <summary>
    ''' Holds one employee's attendance counters for the selected period.
    ''' </summary>
    Private Class AsistenciaPeriodo
        Public Property DiasTrabajados As Integer
        Public Property Faltas As Integer
        Public Property Retardos As Integer
        Public Property Justificadas As Integer
        Public Property HorasExtras As Decimal
        Public Property DiasConHorasExtras As Integer
        Public Property MediosDias As Integer
        Public Property SinGoceSueldo As Integer
        Public Property Festivos As Integer
        Public Property FestivosTrabajados As Integer
        Public Property InicioVigencia As Date
        Public Property IngresoDentroDelPeriodo As Boolean
        ''' <summary>
        ''' The list is created with each instance, so it is never Nothing at creation.
        ''' </summary>
        Public Property FechasRetardo As New List(Of (Fecha As Date, Hora As TimeSpan))
    End Class

    ''' <summary>
    ''' Holds whether a branch has an opening time, that time, and an employee id.
    ''' </summary>
    Private Class AperturaSucursal
        Public Property TieneApertura As Boolean
        Public Property HoraApertura As TimeSpan
        Public Property IdEmpleado As Integer
    End Class

    ''' <summary>
    ''' Being a structure, each assignment copies it; until set, Nombre and Motivo are Nothing and
    ''' the numbers are zero.
    ''' </summary>
    Private Structure ConceptoUnicoElegido
        Public IdConcepto As Integer
        Public Nombre As String
        Public Importe As Decimal
        Public Editable As Boolean
        Public Motivo As String
    End Structure

End Class
