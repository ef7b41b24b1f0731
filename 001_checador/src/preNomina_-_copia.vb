' Handles the payroll pre-run screen's actions: deferring an employee's advance or loan deduction,
' snapping the date pickers to a whole pay period, closing and reopening a pre-run, warning about
' earlier unclosed periods, and preparing receipts or labels. Deferrals are written to the
' database only later. Each is held in the form's pending dictionaries, together with one shared
' period range, and the grid is recalculated with CalcularPrenomina so the change shows at once.
' Closing recalculates, checks prenominaEstado, shows a preview and then saves with the closing
' flag. Reopening undoes the close inside one MySQL transaction, matched by the reference text
' PRENOMINA-<id>. Printing starts from prenominaCompleta, narrowed through the grid rows when only
' visible or selected employees are wanted.
Imports MySql.Data.MySqlClient

Partial Public Class preNomina
    Inherits System.Windows.Forms.Form

    ' Clave del ultimo aviso de "nomina anterior sin cerrar" — para no avisar
    ' una y otra vez por el mismo sucursal+periodo cuando se recalcula.
    ' Adelantos a diferir al guardar: id_empleado -> (motivo, inicio, fin).
    ' Prestamos a NO descontar este periodo: id_empleado -> motivo.
    ' Rango del periodo asociado a los diferimientos.

    Private Sub DeferirAdelantoEmpleado()
        ' Difiere a periodos posteriores el adelanto del empleado seleccionado en
        ' esta nomina. Queda PENDIENTE hasta guardar la prenomina. Se permite
        ' diferirlo solo una vez.
        If dgvPrenomina.CurrentRow Is Nothing Then
            MessageBox.Show("Selecciona un empleado.", "Adelanto", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The id is read with a fallback of 0, and any id of zero or below ends the action without
        ' a message.
        Dim idEmpleado As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_empleado").Value, 0)
        If idEmpleado <= 0 Then
            Return
        End If
        Dim nombreEmp As String = dgvPrenomina.CurrentRow.Cells("empleado").Value.ToString()
        ' Only the date part of each picker is kept, because the query below compares these values
        ' with stored period dates, day by day.
        Dim inicio As Date = dtpInicio.Value.Date
        Dim fin As Date = dtpFin.Value.Date

        ' A second request for the same employee before saving is refused here, before any
        ' database work, so the dictionary holds at most one pending deferral per employee.
        If _pendingDeferrals.ContainsKey(idEmpleado) Then
            MessageBox.Show("El adelanto de este empleado ya fue marcado para diferir. Guarda la prenomina para confirmar.", "Adelanto", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                AsegurarTablaAdelantos(cn)

                ' ejecutadas starts at -1, so a NULL MAX (no matching rows) stays apart from a
                ' real flag of 0; tieneAdelanto receives the row count.
                Dim ejecutadas As Integer = -1
                Dim tieneAdelanto As Integer = 0
                ' Looks only at ACTIVO advances that are not yet applied and whose stored period
                ' matches this start and end exactly. COUNT gives how many there are, and
                ' MAX(postergado) is 1 if any of them was already deferred. Example: two matching
                ' rows with postergado 0 and 1 give (2, 1), and the second check below blocks the
                ' request.
                Using cmd As New MySqlCommand("SELECT COUNT(*), MAX(IFNULL(postergado,0)) FROM adelantos_empleados WHERE id_empleado_real=@emp AND estado='ACTIVO' AND IFNULL(aplicado,0)=0 AND fecha_nomina_inicio=@ini AND fecha_nomina_fin=@fin", cn)
                    cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmpleado
                    cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = inicio
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fin
                    Using rd As MySqlDataReader = cmd.ExecuteReader()
                        If rd.Read() Then
                            tieneAdelanto = ValorEntero(rd(0), 0)
                            If Not IsDBNull(rd(1)) Then
                                ejecutadas = ValorEntero(rd(1), 0)
                            End If
                        End If
                    End Using
                End Using

                If tieneAdelanto = 0 Then
                    MessageBox.Show("El empleado no tiene adelantos asignados a este periodo.", "Adelanto", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' A postergado of 1 or more on any matching advance means it was already pushed
                ' forward once, so in this period it must be discounted.
                If ejecutadas >= 1 Then
                    MessageBox.Show("Este adelanto ya fue diferido una vez. En este periodo es obligatorio y no puede volverse a diferir.", "Adelanto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                ' InputBox returns an empty string when cancelled, so cancelling is treated the
                ' same as giving no reason.
                Dim motivo As String = InputBox("Motivo para diferir el adelanto de " & nombreEmp & ":", "Diferir adelanto", "").Trim()
                If String.IsNullOrWhiteSpace(motivo) Then
                    MessageBox.Show("El motivo es obligatorio.", "Adelanto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                ' Calcula el periodo siguiente con base en la configuracion de periodo
                ' de la sucursal. No realiza cambios aun; se confirma al guardar la prenomina.
                Dim idSucursal As Integer = ValorEntero(cboSucursal.SelectedValue, 0)
                ' The target period is the one after the current end date, worked out from the
                ' branch's period type and start day. The stored tuple is (reason, next start,
                ' next end), and nothing is written to the database at this point.
                Dim cfg = NominaSucursalService.ObtenerConfiguracionPeriodo(cn, idSucursal)
                Dim siguiente = NominaSucursalService.SiguientePeriodo(fin, cfg.TipoPeriodo, cfg.diaInicio)
                _pendingDeferrals(idEmpleado) = (motivo, siguiente.inicio, siguiente.fin)
                ' Recuerdo el periodo para guardarlo en la prenomina correcta.
                _deferralPeriodoInicio = inicio
                ' This range is shared by the advance and loan pending dictionaries, and each new
                ' deferral overwrites it with the range now on screen.
                _deferralPeriodoFin = fin
            End Using

            ' Recalcula para ver el cambio reflejado en pantalla.
            CalcularPrenomina(idEmpleado, 0)
            ' The recalculation just above runs after the connection is disposed and recomputes
            ' only this employee.
            MessageBox.Show("El adelanto no se descontara en esta nomina." & Environment.NewLine & "Guarda la prenomina para confirmar el diferimiento.", "Adelanto diferido (pendiente)", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Any failure in the query, the configuration lookup or the recalculation ends here. A
            ' pending entry stored before the failure stays in the dictionary.
            MessageBox.Show("No se pudo diferir el adelanto: " & ex.Message, "Adelanto", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AjustarRangoPeriodo(fechaReferencia As DateTime)
        ' ajustandoFechas blocks re-entry. Setting dtpInicio or dtpFin below can raise their
        ' change events, and a nested call made while the flag is set returns at once.
        If ajustandoFechas Then
            Return
        End If

        ' Only the listed names are snapped, and both CATORCENAL and CATORCENA are accepted. Any
        ' other description leaves the pickers as the user set them.
        Dim nombrePeriodo As String = PeriodoSeleccionado().ToUpper().Trim()
        If nombrePeriodo <> "SEMANAL" AndAlso
           nombrePeriodo <> "CATORCENAL" AndAlso
           nombrePeriodo <> "CATORCENA" AndAlso
           nombrePeriodo <> "QUINCENAL" AndAlso
           nombrePeriodo <> "MENSUAL" AndAlso
           nombrePeriodo <> "DIARIO" Then
            Return
        End If

        ' Dia de inicio de la semana de la sucursal.
        Dim diaInicioSemana As Integer = 1
        ' The start day stays 1 when no branch is selected or its value is not numeric.
        If cboSucursal.SelectedValue IsNot Nothing AndAlso IsNumeric(cboSucursal.SelectedValue.ToString()) Then
            diaInicioSemana = variables.ObtenerDiaInicioSemana(CInt(cboSucursal.SelectedValue))
        End If

        ' rango carries inicio and fin, which are compared date-only with the pickers.
        Dim rango = NominaSucursalService.PeriodoQueContiene(fechaReferencia, nombrePeriodo, diaInicioSemana)

        ajustandoFechas = True
        ' Each picker is assigned only when its date differs, so an already aligned range raises
        ' no change event.
        If dtpInicio.Value.Date <> rango.inicio Then
            dtpInicio.Value = rango.inicio
        End If
        If dtpFin.Value.Date <> rango.fin Then
            dtpFin.Value = rango.fin
        End If
        ajustandoFechas = False
    End Sub

    ''' <summary>
    ''' Prefers the descripcion column of the bound DataRowView. It falls back to the combo's
    ''' visible text when the item is not a row or has no such column. The result is trimmed here
    ''' and upper-cased by AjustarRangoPeriodo.
    ''' </summary>
    Private Function PeriodoSeleccionado() As String
        Dim drv = TryCast(cboPeriodo.SelectedItem, DataRowView)
        If drv IsNot Nothing AndAlso drv.Row.Table.Columns.Contains("descripcion") Then
            Return drv("descripcion").ToString().Trim()
        End If

        Return cboPeriodo.Text.Trim()
    End Function

    Private Sub DiferirPrestamoSeleccionado()
        ' Difiere a periodos posteriores el descuento del prestamo del empleado
        ' seleccionado en esta nomina. Queda PENDIENTE hasta guardar la prenomina.
        If dgvPrenomina.CurrentRow Is Nothing Then
            MessageBox.Show("Selecciona un empleado.", "Prestamo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim idEmpleado As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_empleado").Value, 0)
        If idEmpleado <= 0 Then
            Return
        End If

        Dim nombreEmp As String = dgvPrenomina.CurrentRow.Cells("empleado").Value.ToString()
        ' Unlike the advance path, no database check is made here: any employee with a valid id
        ' can be marked. Only the reason is stored, with no target period.
        If _pendingPrestamoDeferrals.ContainsKey(idEmpleado) Then
            MessageBox.Show("El prestamo de este empleado ya fue marcado para diferir. Guarda la prenomina para confirmar.", "Prestamo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim motivo As String = InputBox("Motivo para no descontar el prestamo en este periodo:", "Diferir prestamo - " & nombreEmp, "").Trim()
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("El motivo es obligatorio.", "Prestamo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        _pendingPrestamoDeferrals(idEmpleado) = motivo
        ' Stores the on-screen range as the shared deferral period, replacing any range kept by an
        ' earlier advance or loan deferral.
        _deferralPeriodoInicio = dtpInicio.Value.Date
        _deferralPeriodoFin = dtpFin.Value.Date

        ' Recalculates only this employee so the grid shows the loan without its deduction.
        CalcularPrenomina(idEmpleado, 0)
        MessageBox.Show("El prestamo no se descontara en esta nomina. Guarda la prenomina para confirmar.", "Prestamo (pendiente)", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub btnVerChecadas_Click(sender As Object, e As EventArgs) Handles btnVerChecadas.Click
        VerChecadasEmpleado()
    End Sub

    Private Sub btnDiferirAdelanto_Click(sender As Object, e As EventArgs) Handles btnDiferirAdelanto.Click
        DeferirAdelantoEmpleado()
    End Sub

    Private Sub btnJustificarFalta_Click(sender As Object, e As EventArgs) Handles btnJustificarFalta.Click
        JustificarIncidencias()
    End Sub

    Private Sub btnDiferirPrestamo_Click(sender As Object, e As EventArgs) Handles btnDiferirPrestamo.Click
        DiferirPrestamoSeleccionado()
    End Sub

    Private Sub btnGuardarPrenomina_Click(sender As Object, e As EventArgs) Handles btnGuardarPrenomina.Click
        GuardarPrenomina(False)
    End Sub

    Private Sub btnCerrarPrenomina_Click(sender As Object, e As EventArgs) Handles btnCerrarPrenomina.Click
        ' The recalculation runs before the state check that reads prenominaEstado. CERRADA or
        ' BLOQUEADA, in any letter case, stops the close.
        CalcularPrenomina(0, 0)
        If prenominaEstado.Equals("CERRADA", StringComparison.OrdinalIgnoreCase) OrElse prenominaEstado.Equals("BLOQUEADA", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("Esta prenomina ya no se puede cerrar desde aqui (revisa su estado).", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The preview must return True before the yes/no question is shown. After a yes,
        ' GuardarPrenomina(True) saves with the closing flag, while the save button passes False.
        If Not MostrarVistaPrevia(True) Then
            Return
        End If

        If MessageBox.Show("Confirmas cerrar la prenomina? Despues no se podra modificar desde esta pantalla.", "Prenomina", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            GuardarPrenomina(True)
        End If
    End Sub

    Private Sub btnReabrirPrenomina_Click(sender As Object, e As EventArgs) Handles btnReabrirPrenomina.Click
        ' Only a loaded pre-run (id above 0) in state CERRADA can be reopened; any other case
        ' returns without a message.
        If prenominaActualId <= 0 OrElse Not prenominaEstado.Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        ' Solo se puede reabrir la ULTIMA prenomina de cada sucursal. Si ya hay
        ' una prenomina POSTERIOR de esa misma sucursal, reabrir esta dejaria
        ' informacion inconsistente.
        Dim idSuc As Integer = CInt(cboSucursal.SelectedValue)
        ' A separate short-lived connection runs this check before the typed confirmation and
        ' outside the transaction that reverts the close.
        Using cnVal As MySqlConnection = variables.ObtenerConexion()
            cnVal.Open()
            ' Checks against the end date currently on screen together with the selected branch.
            If Not EsUltimaPrenominaCerradaDeSucursal(cnVal, prenominaActualId, idSuc, dtpFin.Value.Date) Then
                MessageBox.Show("Esta prenomina no es la ultima cerrada de esta sucursal — ya existe una prenomina posterior." & Environment.NewLine &
                                "Por seguridad, solo se puede reabrir la ultima prenomina cerrada de cada sucursal (para no dejar sin efecto lo que ya se calculo despues).",
                                "Reabrir prenomina", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End Using

        Dim confirmacion As String = InputBox("Vas a reabrir esta prenomina cerrada. Esto revierte los descuentos de adelantos y prestamos que se aplicaron con esta prenomina (sus saldos regresan) y la deja en ABIERTA para volver a calcularla y cerrarla." & Environment.NewLine & Environment.NewLine &
                                              "Esto NO afecta ninguna otra prenomina ya cerrada." & Environment.NewLine & Environment.NewLine &
                                              "Escribe REABRIR para confirmar:",
                                              "Reabrir prenomina", "").Trim()
        ' Only the word REABRIR continues, ignoring letter case and surrounding spaces; cancelling
        ' gives an empty string and stops.
        If Not String.Equals(confirmacion, "REABRIR", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' All reversal steps share one transaction. If any step throws, Commit is not
                ' reached and disposing the transaction rolls it back, so the pre-run stays closed
                ' with its balances unchanged.
                Using tx As MySqlTransaction = cn.BeginTransaction()
                    RevertirCierrePrenomina(cn, tx, prenominaActualId)
                    tx.Commit()
                End Using
            End Using
            MessageBox.Show("Prenomina reabierta. Vuelve a calcularla y ciérrala cuando los números estén correctos.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Recarga el calculo para mostrar la prenomina reabierta.
            CalcularPrenomina(0, 0)
        Catch ex As Exception
            ' The message shown on success and the recalculation are skipped when the reversal
            ' fails.
            MessageBox.Show("No se pudo reabrir la prenomina: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function EsUltimaPrenominaCerradaDeSucursal(cn As MySqlConnection, idPrenomina As Integer, idSucursal As Integer, fechaFin As Date) As Boolean
        ' True cuando NO hay ninguna prenomina de esa sucursal con periodo POSTERIOR al
        ' de esta.
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM prenominas WHERE id_sucursal=@idSucursal AND fecha_fin > @fechaFin", cn)
            ' Counts pre-runs of the branch, in any state, that end after fechaFin; zero means
            ' this pre-run's period is the latest. A later pre-run of the same branch, even an
            ' open one, makes the count 1 and the result False.
            cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            cmd.Parameters.Add("@fechaFin", MySqlDbType.Date).Value = fechaFin
            Return Convert.ToInt32(cmd.ExecuteScalar()) = 0
        End Using
    End Function

    Private Sub AdvertirNominaAnteriorSinCerrar(cn As MySqlConnection, idSucursal As Integer, inicio As Date, fin As Date)
        ' Avisa (una vez por sucursal+periodo) cuando hay periodos anteriores de la
        ' misma sucursal sin cerrar. Hay veces que los anteriores no se han calculado
        ' (no estan en la base); estos periodos faltantes tambien se avisan desde aqui.
        If idSucursal <= 0 Then
            Return
        End If
        ' The key is the branch id and the period start, for example "3|" followed by the date as
        ' yyyy-MM-dd. It is saved before any query, so recalculating the same branch and start
        ' shows the warning at most once, even when the first pass found nothing pending.
        Dim clave As String = idSucursal & "|" & inicio.ToString("yyyy-MM-dd")
        If _ultimoAvisoNominaAnteriorClave = clave Then
            Return
        End If
        _ultimoAvisoNominaAnteriorClave = clave

        ' Ultima prenomina CERRADA de esta sucursal ANTES del inicio de este periodo.
        Dim fechaFinUltimoCerrado As Date? = Nothing
        ' Finds the latest end date of a CERRADA pre-run that ends before this period's start. The
        ' search covers only the branch's default period type (id_periodo_default, or 1 when
        ' NULL). If no such row exists, MAX yields NULL and the method returns, so a branch with
        ' no earlier closed pre-run of that type gets no warning.
        Using cmd As New MySqlCommand("SELECT MAX(fecha_fin) FROM prenominas WHERE id_sucursal=@idSucursal AND fecha_fin < @inicio AND UPPER(IFNULL(estado,''))='CERRADA' AND id_periodo=(SELECT IFNULL(id_periodo_default,1) FROM sucursales WHERE id=@idSucursal)", cn)
            cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = inicio
            Dim v As Object = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                fechaFinUltimoCerrado = Convert.ToDateTime(v)
            End If
        End Using
        If Not fechaFinUltimoCerrado.HasValue Then
            Return
        End If

        ' Periodos siguientes al ultimo cerrado y ANTERIORES al actual,
        ' que no estan cerrados (pueden ni siquiera estar calculados).
        Dim cfg = NominaSucursalService.ObtenerConfiguracionPeriodo(cn, idSucursal)
        Dim pendientes As New List(Of String)
        ' Walks forward one period at a time from that end date until it reaches the current
        ' start, and lists each period that PeriodoCerrado reports as not closed. guard caps the
        ' walk at 52 steps. Example: if periods A and B both fall before the current start and
        ' only B is closed, the list holds A only.
        Dim prox = NominaSucursalService.SiguientePeriodo(fechaFinUltimoCerrado.Value, cfg.TipoPeriodo, cfg.diaInicio)
        Dim guard As Integer = 0
        While prox.inicio < inicio AndAlso guard < 52
            If Not PeriodoCerrado(cn, idSucursal, prox.inicio, prox.fin) Then
                pendientes.Add(prox.inicio.ToString("dd/MM/yyyy") & " - " & prox.fin.ToString("dd/MM/yyyy"))
            End If
            prox = NominaSucursalService.SiguientePeriodo(prox.fin, cfg.TipoPeriodo, cfg.diaInicio)
            guard += 1
        End While

        If pendientes.Count > 0 Then
            ' One message lists every pending range as dd/MM/yyyy - dd/MM/yyyy, one per line.
            MessageBox.Show("Esta sucursal tiene " & pendientes.Count & " periodo(s) anterior(es) SIN CERRAR (algunos pueden ni siquiera estar calculados):" & Environment.NewLine & Environment.NewLine &
                            String.Join(Environment.NewLine, pendientes) & Environment.NewLine & Environment.NewLine &
                            "Revisalos antes de seguir, para no dejar nominas atrasadas sin cerrar.",
                            "Nomina anterior sin cerrar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub RevertirCierrePrenomina(cn As MySqlConnection, tx As MySqlTransaction, idPrenomina As Integer)
        ' Deshace el cierre de una prenomina CERRADA y la deja en estado ABIERTA para
        ' que se pueda recalcular:
        '   1) Los descuentos de prestamo que aplico esta prenomina -> saldo recuperado.
        '   2) Los adelantos APLICADOS por esta prenomina -> aplicado=0 (vuelven a estar
        '      disponibles).
        '   3) La prenomina pasa a ABIERTA con sus datos de cierre limpios.
        Dim ref As String = "PRENOMINA-" & idPrenomina.ToString()

        ' 1) Prestamos: suma de nuevo el monto que esta prenomina descontó y borra el PAGO.
        Dim pagosPrestamo As New List(Of (Id As Integer, IdPrestamo As Integer, Importe As Decimal))
        ' Loan movements are matched by type PAGO and by the reference text, so only payments
        ' recorded under this pre-run's reference are reverted.
        Using cmd As New MySqlCommand("SELECT m.id, m.id_prestamo, m.importe FROM prestamos_empleados_movimientos m WHERE m.referencia=@ref AND m.tipo='PAGO'", cn, tx)
            cmd.Parameters.Add("@ref", MySqlDbType.VarChar).Value = ref
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    ' Rows are read fully into a list first, because the reader has to be closed
                    ' before further commands can run on the same connection.
                    pagosPrestamo.Add((rd.GetInt32(0), rd.GetInt32(1), rd.GetDecimal(2)))
                End While
            End Using
        End Using
        For Each pago In pagosPrestamo
            ' Each payment's amount is added back to its loan's pending balance and the loan is
            ' set to ACTIVO again; then that movement row is deleted. Example: a balance of 400
            ' with a payment of 100 from this pre-run goes back to 500, and two payments to the
            ' same loan are both added back.
            Using cmd As New MySqlCommand("UPDATE prestamos_empleados SET saldo_pendiente = saldo_pendiente + @importe, estado='ACTIVO' WHERE id=@id", cn, tx)
                cmd.Parameters.Add("@importe", MySqlDbType.Decimal).Value = pago.Importe
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = pago.IdPrestamo
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New MySqlCommand("DELETE FROM prestamos_empleados_movimientos WHERE id=@id", cn, tx)
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = pago.Id
                cmd.ExecuteNonQuery()
            End Using
        Next

        ' 2) Adelantos aplicados por esta prenomina -> vuelven a estar disponibles.
        Dim idsAdelanto As New List(Of Integer)
        ' Advances follow the same pattern. Their ids are collected first, each advance is then
        ' marked unapplied with its applied time cleared, and finally all APLICADO movements for
        ' this reference are deleted in one statement.
        Using cmd As New MySqlCommand("SELECT id_adelanto FROM adelantos_empleados_movimientos WHERE referencia=@ref AND tipo='APLICADO'", cn, tx)
            cmd.Parameters.Add("@ref", MySqlDbType.VarChar).Value = ref
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    idsAdelanto.Add(rd.GetInt32(0))
                End While
            End Using
        End Using
        For Each idAde In idsAdelanto
            Using cmd As New MySqlCommand("UPDATE adelantos_empleados SET aplicado=0, aplicado_at=NULL, updated_at=NOW() WHERE id=@id", cn, tx)
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idAde
                cmd.ExecuteNonQuery()
            End Using
        Next
        Using cmd As New MySqlCommand("DELETE FROM adelantos_empleados_movimientos WHERE referencia=@ref AND tipo='APLICADO'", cn, tx)
            cmd.Parameters.Add("@ref", MySqlDbType.VarChar).Value = ref
            cmd.ExecuteNonQuery()
        End Using

        ' 3) Pasa la prenomina a ABIERTA y limpia los datos de cierre.
        Using cmd As New MySqlCommand("UPDATE prenominas SET estado='ABIERTA', cerrado_at=NULL, cerrado_usuario=NULL, cerrado_usuario_id=NULL, updated_at=NOW() WHERE id=@id", cn, tx)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrenomina
            cmd.ExecuteNonQuery()
        End Using

        ' The audit entry is written in the same transaction and records how many loan payments
        ' and advances were reverted.
        RegistrarBitacora(cn, "REABRIR_PRENOMINA", "prenominas", idPrenomina,
                          "Prenomina reabierta manualmente. Se revirtieron " & pagosPrestamo.Count & " descuento(s) de prestamo y " & idsAdelanto.Count & " adelanto(s) aplicado(s).", tx)
    End Sub

    Private Sub btnVistaPrevia_Click(sender As Object, e As EventArgs) Handles btnVistaPrevia.Click
        MostrarVistaPrevia(False)
    End Sub

    Private Sub btnVistaResumen_Click(sender As Object, e As EventArgs) Handles btnVistaResumen.Click
        MostrarVistaResumenImpreso()
    End Sub

    Private Sub btnReciboEmpleado_Click(sender As Object, e As EventArgs) Handles btnReciboEmpleado.Click
        MostrarReciboEmpleado()
    End Sub

    Private Sub btnVistaRecibos_Click(sender As Object, e As EventArgs) Handles btnVistaRecibos.Click
        MostrarRecibosLote(True)
    End Sub

    Private Sub btnImprimirRecibos_Click(sender As Object, e As EventArgs) Handles btnImprimirRecibos.Click
        MostrarRecibosLote(False)
    End Sub

    Private Sub btnEtiquetas_Click(sender As Object, e As EventArgs) Handles btnEtiquetas.Click
        ' Labels cover only the employees currently shown in the grid, looked up in
        ' prenominaCompleta.
        If prenominaCompleta Is Nothing Then
            MessageBox.Show("No hay empleados en la lista para imprimir etiquetas.", "Etiquetas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim tabla As DataTable = TablaRecibosVisibles()
        If tabla.Rows.Count = 0 Then
            MessageBox.Show("No hay empleados en la lista para imprimir etiquetas.", "Etiquetas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim impresora As New etiquetasNominaPrinter(tabla)
        impresora.MostrarVistaPrevia(Me)
    End Sub

    Private Sub MostrarRecibosLote(vistaPrevia As Boolean)
        ' Checks for an empty table before the scope dialog, so the dialog is not shown when there
        ' is nothing to print.
        If prenominaCompleta Is Nothing OrElse prenominaCompleta.Rows.Count = 0 Then
            MessageBox.Show("No hay recibos para imprimir.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim tabla As DataTable = SeleccionarAlcanceRecibos()
        ' A Nothing result (dialog cancelled) or a table with no rows ends quietly. Otherwise the
        ' printer receives detallesPorEmpleado, the on-screen date range and both option flags
        ' chosen in the dialog.
        If tabla IsNot Nothing AndAlso tabla.Rows.Count <> 0 Then
            Dim impresora As New recibosNominaPrinter(tabla, detallesPorEmpleado, dtpInicio.Value.Date, dtpFin.Value.Date, incluirChecadasEnRecibos, mostrarQuienAutorizoEnRecibos)
            If vistaPrevia Then
                impresora.MostrarVistaPrevia(Me)
                Return
            End If
            impresora.Imprimir(Me)
        End If
    End Sub

    Private Function SeleccionarAlcanceRecibos() As DataTable
        Using frm As New Form()
            ' The dialog is built in code with fixed positions; Enter and Escape map to Aceptar
            ' and Cancelar through AcceptButton and CancelButton.
            Dim lblPregunta As New Label() With {.Text = "Que recibos quieres preparar?", .Location = New Point(18, 18), .AutoSize = True}
            Dim rbTodos As New RadioButton() With {.Text = "Todos los cargados", .Location = New Point(22, 50), .Size = New Size(220, 24), .Checked = True}
            Dim rbVisibles As New RadioButton() With {.Text = "Solo visibles en el grid", .Location = New Point(22, 78), .Size = New Size(220, 24)}
            Dim rbSeleccionado As New RadioButton() With {.Text = "Solo empleado seleccionado", .Location = New Point(22, 106), .Size = New Size(230, 24)}
            Dim chkChecadas As New CheckBox() With {.Text = "Incluir checadas (1 recibo por hoja)", .Location = New Point(22, 138), .Size = New Size(270, 24), .Checked = incluirChecadasEnRecibos}
            Dim chkAutorizo As New CheckBox() With {.Text = "Mostrar quien autorizo", .Location = New Point(22, 164), .Size = New Size(270, 24), .Checked = mostrarQuienAutorizoEnRecibos}
            Dim btnAceptar As New Button() With {.Text = "Aceptar", .Location = New Point(92, 202), .Size = New Size(90, 30), .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Location = New Point(195, 202), .Size = New Size(90, 30), .DialogResult = DialogResult.Cancel}

            frm.Text = "Recibos"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.ClientSize = New Size(310, 250)
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.MaximizeBox = False
            frm.MinimizeBox = False
            frm.AcceptButton = btnAceptar
            frm.CancelButton = btnCancelar
            frm.Controls.AddRange(New Control() {lblPregunta, rbTodos, rbVisibles, rbSeleccionado, chkChecadas, chkAutorizo, btnAceptar, btnCancelar})

            If frm.ShowDialog(Me) <> DialogResult.OK Then
                Return Nothing
            End If

            ' The checkbox choices are kept in the form's fields, so the next dialog opens with
            ' them and the printer uses them.
            incluirChecadasEnRecibos = chkChecadas.Checked
            mostrarQuienAutorizoEnRecibos = chkAutorizo.Checked

            If rbSeleccionado.Checked Then
                Return TablaReciboEmpleadoSeleccionado()
            End If
            If rbVisibles.Checked Then
                Return TablaRecibosVisibles()
            End If
            ' With the first option, Copy returns a separate table holding the columns and every
            ' row.
            Return prenominaCompleta.Copy()
        End Using
    End Function

    Private Function TablaRecibosVisibles() As DataTable
        ' Clone copies only the columns. Rows are imported in the grid's display order, so sorting
        ' or filtering in the grid sets both the order and the subset. For each grid row, only the
        ' first matching id in prenominaCompleta is imported.
        Dim tabla As DataTable = prenominaCompleta.Clone()
        For Each filaGrid As DataGridViewRow In dgvPrenomina.Rows
            If Not filaGrid.IsNewRow AndAlso filaGrid.Cells("id_empleado").Value IsNot Nothing Then
                Dim idEmpleado As Integer = ValorEntero(filaGrid.Cells("id_empleado").Value, 0)
                For Each fila As DataRow In prenominaCompleta.Rows
                    If ValorEntero(fila("id_empleado"), 0) = idEmpleado Then
                        tabla.ImportRow(fila)
                        Exit For
                    End If
                Next
            End If
        Next
        Return tabla
    End Function

    Private Function TablaReciboEmpleadoSeleccionado() As DataTable
        Dim tabla As DataTable = prenominaCompleta.Clone()
        ' When nothing is selected, an empty table with the same columns is returned after the
        ' message, and callers that see zero rows stop.
        If dgvPrenomina.CurrentRow Is Nothing OrElse dgvPrenomina.CurrentRow.Cells("id_empleado").Value Is Nothing Then
            MessageBox.Show("Selecciona un empleado.", "Recibos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return tabla
        End If

        Dim idEmpleado As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_empleado").Value, 0)
        For Each fila As DataRow In prenominaCompleta.Rows
            If ValorEntero(fila("id_empleado"), 0) = idEmpleado Then
                tabla.ImportRow(fila)
                Exit For
            End If
        Next
        Return tabla
    End Function

End Class
