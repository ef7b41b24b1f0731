' Saves a pre-payroll run (a header plus per-employee rows) inside a MySQL transaction supplied by
' the caller, applies matching employee advances, and sets the form's buttons and labels from the
' run's state. GuardarEncabezadoPrenomina inserts or updates the header and returns its id, which
' GuardarDetallePrenomina and AplicarAdelantosEmpleado then use as the key. Every statement runs
' on the same connection and transaction, so the caller's commit or rollback keeps header,
' details, advance movements and flags together. The period dates always come from dtpInicio and
' dtpFin. ActualizarEstadoControlesPrenomina reads prenominaEstado and prenominaCompleta to decide
' what the user may do.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Linq

Partial Public Class preNomina
    Inherits System.Windows.Forms.Form

    ' ============================================================
    ' ESTRUCTURAS PARA MOSTRAR DETALLES EN PANTALLA
    ' ============================================================


    Private Sub AplicarAdelantosEmpleado(cn As MySqlConnection, tx As MySqlTransaction, idPrenomina As Integer, idEmpleado As Integer, importeTotal As Decimal, empleado As String)
        ' The reference ties each movement to this prenomina, and the NOT EXISTS check in the
        ' movement insert matches on it, so a repeated run for the same id adds no second APLICADO
        ' movement.
        Dim referencia = "PRENOMINA-" & idPrenomina.ToString()
        Dim observacion = "Aplicado en prenomina " & dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy")
        Dim dtAdelantos As New DataTable()
        ' Picks only active, not-yet-applied advances whose payroll period exactly matches the
        ' selected dates, oldest first by fecha and then id; running on tx lets it see uncommitted
        ' changes from the same save.
        Using cmd As New MySqlCommand("SELECT id, cantidad FROM adelantos_empleados " & "WHERE id_empleado_real=@idEmpleado AND estado='ACTIVO' AND IFNULL(aplicado,0)=0 AND fecha_nomina_inicio=@inicio AND fecha_nomina_fin=@fin " & "ORDER BY fecha, id", cn, tx)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dtAdelantos)
            End Using
        End Using

        ' Selection is greedy in query order: an advance is taken when it still fits under
        ' importeTotal; one that doesn't fit is skipped, but later smaller ones can still be
        ' taken. For example, with importeTotal 1000 and advances 600, 500, 300: 600 is taken, 500
        ' is skipped (1100 > 1000), 300 is taken, and acumulado ends at 900.
        Dim idsAplicar As New List(Of Integer)
        Dim acumulado As Decimal = 0D

        For Each rowAdelanto As DataRow In dtAdelantos.Rows
            Dim monto = ValorDecimal(rowAdelanto("cantidad"))
            If acumulado + monto <= importeTotal Then
                idsAplicar.Add(ValorEntero(rowAdelanto("id"), 0))
                acumulado += monto
            End If
        Next

        ' When nothing fits, no movement, update or log is written, and the empty IN () list below
        ' is never built.
        If idsAplicar.Count = 0 Then Exit Sub

        ' The ids come from ValorEntero, so the IN list holds only integers joined by commas.
        Dim idsStr = String.Join(",", idsAplicar)
        ' Movements must be inserted before the update, because the insert only copies rows whose
        ' aplicado is still 0; swapping the two steps would insert nothing.
        InsertarMovimientosAdelantosAplicados(cn, tx, idEmpleado, referencia, observacion, idsStr)

        ' The aplicado=0 guard means rows already flagged are not counted, so aplicados can be
        ' lower than idsAplicar.Count.
        Using cmdUpdate As New MySqlCommand("UPDATE adelantos_empleados SET aplicado=1, aplicado_at=NOW(), updated_at=NOW() " & "WHERE id IN (" & idsStr & ") AND IFNULL(aplicado,0)=0", cn, tx)
            Dim aplicados = cmdUpdate.ExecuteNonQuery()
            If aplicados > 0 Then
                ' The log entry is written only when at least one row changed. Its amount is
                ' acumulado (the sum of the selected advances), formatted as currency under the
                ' current culture, even if fewer rows were updated.
                RegistrarBitacora(cn, "APLICAR_ADELANTOS_PRENOMINA", "adelantos_empleados", idEmpleado, "Aplicacion de adelantos por cierre de prenomina. Prenomina: " & CStr(idPrenomina) & ", empleado: " & empleado & ", adelantos: " & CStr(aplicados) & ", importe: " & acumulado.ToString("C2"), tx)
            End If
        End Using
    End Sub

    Private Sub InsertarMovimientosAdelantosAplicados(cn As MySqlConnection, tx As MySqlTransaction, idEmpleado As Integer, referencia As String, observacion As String, ids As String)
        ' INSERT…SELECT copies each advance's own cantidad and checks again that it belongs to
        ' idEmpleado and is unapplied, so ids from other employees or already applied advances
        ' produce no movement.
        Dim sql = "INSERT INTO adelantos_empleados_movimientos(id_adelanto, fecha_movimiento, tipo, importe, referencia, observaciones) " & "SELECT a.id, @fecha, 'APLICADO', a.cantidad, @referencia, @observacion " & "FROM adelantos_empleados a " & "WHERE a.id IN (" & ids & ") AND a.id_empleado_real=@idEmpleado AND IFNULL(a.aplicado,0)=0 " & "AND NOT EXISTS ( " & " SELECT 1 FROM adelantos_empleados_movimientos m " & "  WHERE m.id_adelanto = a.id AND m.tipo='APLICADO' AND m.referencia=@referencia" & ")"
        Using cmd As New MySqlCommand(sql, cn, tx)
            ' The movement is dated at the period's end, not at the day the run is saved.
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = dtpFin.Value.Date
            cmd.Parameters.Add("@referencia", MySqlDbType.VarChar).Value = referencia
            cmd.Parameters.Add("@observacion", MySqlDbType.VarChar).Value = observacion
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' An idPrenomina of zero or less means a new header and returns the generated id; otherwise
    ''' the existing row is updated and the same id is returned.
    ''' </summary>
    Private Function GuardarEncabezadoPrenomina(cn As MySqlConnection, tx As MySqlTransaction, idPrenomina As Integer, idPeriodo As Integer, idSucursal As Integer, dtResultado As DataTable, cerrar As Boolean) As Integer
        ' Total deductions add absence discounts, deductions, loans and advances. Bonuses are
        ' summed separately in AgregarParametrosEncabezado and include viajes.
        Dim totalDeducciones As Decimal = Sumar(dtResultado, "descuento_faltas") + Sumar(dtResultado, "deducciones") + Sumar(dtResultado, "prestamos") + Sumar(dtResultado, "adelantos")
        If idPrenomina <= 0 Then
            ' cerrado_at is set to NOW() only when closing; an open run is inserted with NULL.
            Dim sqlInsert As String = "INSERT INTO prenominas(id_periodo, id_sucursal, fecha_inicio, fecha_fin, estado, empleados, total_sueldo_base, total_bonos, total_deducciones, total_neto, usuario_id, usuario, cerrado_usuario_id, cerrado_usuario, cerrado_at) " & "VALUES(@idPeriodo, @idSucursal, @inicio, @fin, @estado, @empleados, @base, @bonos, @deducciones, @neto, @usuario_id, @usuario, @cerrado_usuario_id, @cerrado_usuario, " & If(cerrar, "NOW()", "NULL") & ")"
            Using cmd As New MySqlCommand(sqlInsert, cn, tx)
                AgregarParametrosEncabezado(cmd, idPeriodo, idSucursal, dtResultado, totalDeducciones, cerrar)
                cmd.ExecuteNonQuery()
            End Using

            ' LAST_INSERT_ID is per connection, so it must run on the same cn right after the
            ' insert to get this header's id.
            Using cmdId As New MySqlCommand("SELECT LAST_INSERT_ID()", cn, tx)
                Return ValorEntero(cmdId.ExecuteScalar(), 0)
            End Using
        Else
            ' The update keeps the stored period, branch and dates. When not closing, cerrado_at
            ' keeps its previous value while cerrado_usuario_id and cerrado_usuario are
            ' overwritten with NULL; closing again resets cerrado_at to NOW().
            Dim sqlUpdate As String = "UPDATE prenominas SET estado=@estado, empleados=@empleados, total_sueldo_base=@base, total_bonos=@bonos, total_deducciones=@deducciones, total_neto=@neto, usuario_id=@usuario_id, usuario=@usuario, cerrado_usuario_id=@cerrado_usuario_id, cerrado_usuario=@cerrado_usuario, cerrado_at=" & If(cerrar, "NOW()", "cerrado_at") & ", updated_at=NOW() WHERE id=@id"
            Using cmd As New MySqlCommand(sqlUpdate, cn, tx)
                AgregarParametrosEncabezado(cmd, idPeriodo, idSucursal, dtResultado, totalDeducciones, cerrar)
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrenomina
                cmd.ExecuteNonQuery()
            End Using
            Return idPrenomina
        End If
    End Function

    ''' <summary>
    ''' Shared by insert and update so both write the same totals computed from dtResultado and the
    ''' same user and closing fields.
    ''' </summary>
    Private Sub AgregarParametrosEncabezado(cmd As MySqlCommand, idPeriodo As Integer, idSucursal As Integer, dtResultado As DataTable, totalDeducciones As Decimal, cerrar As Boolean)
        cmd.Parameters.Add("@idPeriodo", MySqlDbType.Int32).Value = idPeriodo
        cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
        cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
        cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
        ' Only CERRADA or ABIERTA are written here; BLOQUEADA is never set by this code.
        cmd.Parameters.Add("@estado", MySqlDbType.VarChar).Value = If(cerrar, "CERRADA", "ABIERTA")
        cmd.Parameters.Add("@empleados", MySqlDbType.Int32).Value = dtResultado.Rows.Count
        cmd.Parameters.Add("@base", MySqlDbType.Decimal).Value = Sumar(dtResultado, "sueldo_base")
        cmd.Parameters.Add("@bonos", MySqlDbType.Decimal).Value = Sumar(dtResultado, "bonos") + Sumar(dtResultado, "viajes")
        cmd.Parameters.Add("@deducciones", MySqlDbType.Decimal).Value = totalDeducciones
        cmd.Parameters.Add("@neto", MySqlDbType.Decimal).Value = Sumar(dtResultado, "neto")
        ' A user id of zero or less is stored as NULL rather than 0.
        cmd.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
        cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
        ' The closer fields are NULL unless closing; a blank user name becomes an empty string
        ' instead of NULL.
        cmd.Parameters.Add("@cerrado_usuario_id", MySqlDbType.Int32).Value = If(cerrar AndAlso Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
        cmd.Parameters.Add("@cerrado_usuario", MySqlDbType.VarChar).Value = If(Not cerrar, CType(DBNull.Value, Object), If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", CType(Sesion.NombreUsuarioActual, Object)))
    End Sub

    ''' <summary>
    ''' Saving replaces the details: the concept rows are deleted first, then the employee rows,
    ''' then both are inserted again from dtResultado, so repeated saves for one id do not add
    ''' duplicates.
    ''' </summary>
    Private Sub GuardarDetallePrenomina(cn As MySqlConnection, tx As MySqlTransaction, idPrenomina As Integer, dtResultado As DataTable)
        Using cmd As New MySqlCommand("DELETE FROM prenomina_detalle_conceptos WHERE id_prenomina=@id", cn, tx)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrenomina
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New MySqlCommand("DELETE FROM prenomina_detalle WHERE id_prenomina=@id", cn, tx)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrenomina
            cmd.ExecuteNonQuery()
        End Using

        For Each row As DataRow In dtResultado.Rows
            ' id_empleado must hold a number; CInt throws on DBNull, which stops the loop inside
            ' the transaction.
            Dim idEmpleadoDetalle = CInt(row("id_empleado"))
            Dim sql As String = "INSERT INTO prenomina_detalle(id_prenomina, id_empleado_real, id_sucursal, empleado, numero, sucursal, tipo_pago, sueldo_base, dias_trabajados, faltas, justificadas, retardos, bonos, viajes, descuento_faltas, deducciones, prestamos, adelantos, neto) VALUES(@idPrenomina, @idEmpleado, @idSucursal, @empleado, @numero, @sucursal, @tipoPago, @sueldoBase, @dias, @faltas, @justificadas, @retardos, @bonos, @viajes, @descFaltas, @deducciones, @prestamos, @adelantos, @neto)"
            Using cmd As New MySqlCommand(sql, cn, tx)
                cmd.Parameters.Add("@idPrenomina", MySqlDbType.Int32).Value = idPrenomina
                cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleadoDetalle
                cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = ValorEntero(row("id_sucursal"), 0)
                cmd.Parameters.Add("@empleado", MySqlDbType.VarChar).Value = row("empleado").ToString()
                cmd.Parameters.Add("@numero", MySqlDbType.VarChar).Value = row("numero").ToString()
                cmd.Parameters.Add("@sucursal", MySqlDbType.VarChar).Value = row("sucursal").ToString()
                cmd.Parameters.Add("@tipoPago", MySqlDbType.VarChar).Value = row("tipo_pago").ToString()
                cmd.Parameters.Add("@sueldoBase", MySqlDbType.Decimal).Value = ValorDecimal(row("sueldo_base"))
                cmd.Parameters.Add("@dias", MySqlDbType.Int32).Value = ValorEntero(row("dias_trabajados"), 0)
                cmd.Parameters.Add("@faltas", MySqlDbType.Int32).Value = ValorEntero(row("faltas"), 0)
                cmd.Parameters.Add("@justificadas", MySqlDbType.Int32).Value = ValorEntero(row("justificadas"), 0)
                cmd.Parameters.Add("@retardos", MySqlDbType.Int32).Value = ValorEntero(row("retardos"), 0)
                cmd.Parameters.Add("@bonos", MySqlDbType.Decimal).Value = ValorDecimal(row("bonos"))
                cmd.Parameters.Add("@viajes", MySqlDbType.Decimal).Value = ValorDecimal(row("viajes"))
                cmd.Parameters.Add("@descFaltas", MySqlDbType.Decimal).Value = ValorDecimal(row("descuento_faltas"))
                cmd.Parameters.Add("@deducciones", MySqlDbType.Decimal).Value = ValorDecimal(row("deducciones"))
                cmd.Parameters.Add("@prestamos", MySqlDbType.Decimal).Value = ValorDecimal(row("prestamos"))
                cmd.Parameters.Add("@adelantos", MySqlDbType.Decimal).Value = ValorDecimal(row("adelantos"))
                cmd.Parameters.Add("@neto", MySqlDbType.Decimal).Value = ValorDecimal(row("neto"))
                cmd.ExecuteNonQuery()
            End Using
            ' Concept rows are written only for employees that have an entry in
            ' detallesPorEmpleado; the others get only the summary row.
            If detallesPorEmpleado.ContainsKey(idEmpleadoDetalle) Then
                GuardarDetalleConceptosPrenomina(cn, tx, idPrenomina, idEmpleadoDetalle, detallesPorEmpleado(idEmpleadoDetalle))
            End If
        Next
    End Sub

    Private Sub GuardarDetalleConceptosPrenomina(cn As MySqlConnection, tx As MySqlTransaction, idPrenomina As Integer, idEmpleado As Integer, detalle As DataTable)
        For Each r As DataRow In detalle.Rows
            Dim sql As String = "INSERT INTO prenomina_detalle_conceptos(id_prenomina, id_empleado_real, id_concepto_nomina, concepto, tipo, origen, regla, tipo_calculo, factor_base, captura_valor, captura_factor, aprobado, editable_prenomina, importe, observacion, horas_extra, dias_horas_extra, tipo_horas_sat) VALUES(@idPrenomina, @idEmpleado, @idConcepto, @concepto, @tipo, @origen, @regla, @tipoCalculo, @factorBase, @capturaValor, @capturaFactor, @aprobado, @editable, @importe, @observacion, @horasExtra, @diasHorasExtra, @tipoHorasSat)"
            Using cmd As New MySqlCommand(sql, cn, tx)
                cmd.Parameters.Add("@idPrenomina", MySqlDbType.Int32).Value = idPrenomina
                cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
                cmd.Parameters.Add("@idConcepto", MySqlDbType.Int32).Value = ValorEntero(r("id_concepto"), 0)
                cmd.Parameters.Add("@concepto", MySqlDbType.VarChar).Value = r("concepto").ToString()
                cmd.Parameters.Add("@tipo", MySqlDbType.VarChar).Value = r("tipo").ToString()
                cmd.Parameters.Add("@origen", MySqlDbType.VarChar).Value = r("origen").ToString()
                cmd.Parameters.Add("@regla", MySqlDbType.VarChar).Value = r("regla").ToString()
                cmd.Parameters.Add("@tipoCalculo", MySqlDbType.VarChar).Value = r("tipo_calculo").ToString()
                cmd.Parameters.Add("@factorBase", MySqlDbType.Decimal).Value = ValorDecimal(r("factor_base"))
                cmd.Parameters.Add("@capturaValor", MySqlDbType.Decimal).Value = ValorDecimal(r("captura_valor"))
                cmd.Parameters.Add("@capturaFactor", MySqlDbType.Decimal).Value = ValorDecimal(r("captura_factor"))
                cmd.Parameters.Add("@aprobado", MySqlDbType.VarChar).Value = r("aprobado").ToString()
                cmd.Parameters.Add("@editable", MySqlDbType.VarChar).Value = r("editable_prenomina").ToString()
                cmd.Parameters.Add("@importe", MySqlDbType.Decimal).Value = ValorDecimal(r("importe"))
                cmd.Parameters.Add("@observacion", MySqlDbType.Text).Value = r("observacion").ToString()
                ' These three optional columns pass DBNull through as NULL, whereas the other
                ' numeric fields go through ValorDecimal or ValorEntero.
                cmd.Parameters.Add("@horasExtra", MySqlDbType.Decimal).Value = If(IsDBNull(r("horas_extra")), CType(DBNull.Value, Object), r("horas_extra"))
                cmd.Parameters.Add("@diasHorasExtra", MySqlDbType.Int32).Value = If(IsDBNull(r("dias_horas_extra")), CType(DBNull.Value, Object), r("dias_horas_extra"))
                cmd.Parameters.Add("@tipoHorasSat", MySqlDbType.VarChar).Value = If(IsDBNull(r("tipo_horas_sat")), CType(DBNull.Value, Object), r("tipo_horas_sat"))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Sub ActualizarEstadoControlesPrenomina()
        ' State checks ignore case; any value other than CERRADA or BLOQUEADA, including an empty
        ' one, counts as editable.
        Dim cerrada As Boolean = prenominaEstado.Equals("CERRADA", StringComparison.OrdinalIgnoreCase)
        Dim bloqueada As Boolean = prenominaEstado.Equals("BLOQUEADA", StringComparison.OrdinalIgnoreCase)
        Dim hayResultados As Boolean = prenominaCompleta IsNot Nothing AndAlso prenominaCompleta.Rows.Count > 0

        ' Save, close and the per-employee edit actions need an editable state and at least one
        ' result row.
        btnGuardarPrenomina.Enabled = If(cerrada OrElse bloqueada, False, hayResultados)
        ' A closed run hides save and close and shows reopen instead; reopen also needs a saved
        ' id.
        btnGuardarPrenomina.Visible = Not cerrada
        btnCerrarPrenomina.Enabled = If(cerrada OrElse bloqueada, False, hayResultados)
        btnCerrarPrenomina.Visible = Not cerrada
        btnReabrirPrenomina.Visible = cerrada
        btnReabrirPrenomina.Enabled = cerrada AndAlso prenominaActualId > 0

        btnRestablecerEmpleado.Enabled = If(cerrada OrElse bloqueada, False, hayResultados)
        ' Justifying an absence depends only on state, so it stays available before any results
        ' are loaded.
        btnJustificarFalta.Enabled = Not cerrada AndAlso Not bloqueada
        btnDiferirPrestamo.Enabled = If(cerrada OrElse bloqueada, False, hayResultados)
        btnDiferirAdelanto.Enabled = If(cerrada OrElse bloqueada, False, hayResultados)
        btnConceptoUnico.Enabled = If(cerrada OrElse bloqueada, False, hayResultados)

        ' Viewing, printing and labels depend only on results, so they stay available on a closed
        ' run.
        btnVistaResumen.Enabled = hayResultados
        btnVistaRecibos.Enabled = prenominaCompleta IsNot Nothing AndAlso prenominaCompleta.Rows.Count > 0
        btnImprimirRecibos.Enabled = prenominaCompleta IsNot Nothing AndAlso prenominaCompleta.Rows.Count > 0
        btnEtiquetas.Enabled = prenominaCompleta IsNot Nothing AndAlso prenominaCompleta.Rows.Count > 0

        ' The state is appended only when the label does not already contain it, so repeated calls
        ' do not stack it; an empty state shows SIN GUARDAR.
        If Not lblResumen.Text.Contains("Estado:") Then
            lblResumen.Text &= "    Estado: " & If(String.IsNullOrWhiteSpace(prenominaEstado), "SIN GUARDAR", prenominaEstado)
        End If

        ' Closed takes priority over blocked, and blocked over open. In the last branch the text
        ' is cleared but the previous color is kept.
        If cerrada Then
            lblEstadoPrenomina.Text = "CERRADA"
            lblEstadoPrenomina.ForeColor = Color.Red
        ElseIf bloqueada Then
            lblEstadoPrenomina.Text = "BLOQUEADA"
            lblEstadoPrenomina.ForeColor = Color.DarkOrange
        ElseIf hayResultados Then
            lblEstadoPrenomina.Text = "ABIERTA"
            lblEstadoPrenomina.ForeColor = Color.Green
        Else
            lblEstadoPrenomina.Text = ""
        End If
    End Sub

End Class
