' Saves and reloads a payroll pre-run (prenomina) for the selected period and branch in MySQL, and
' decides when it may be saved or closed. GuardarPrenomina is the entry point. It validates the
' form selection and dates and runs pending adjustments. It refuses records that are already
' closed, or that fall on or before a closure with the same idPeriodo and branch. It then writes
' the header, the detail and, on closure, the loan and advance deductions in one transaction.
' CargarPrenominaGuardada rebuilds the result table and the per-employee concept tables from saved
' rows. The Asegurar helpers pass table names to modEstructuraTablas before queries use those
' tables.
Imports MySql.Data.MySqlClient

Partial Public Class preNomina
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Passes each table name to modEstructuraTablas.AsegurarTabla in turn, with the concepts table
    ''' before the two rule tables.
    ''' </summary>
    Private Sub AsegurarEstructuraReglasYConceptos(cn As MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "conceptos_nomina")
        modEstructuraTablas.AsegurarTabla(cn, "reglas_nomina_condiciones")
        modEstructuraTablas.AsegurarTabla(cn, "reglas_nomina_acciones")
    End Sub

    ''' <summary>
    ''' Also lists conceptos_nomina, so this helper does not rely on
    ''' AsegurarEstructuraReglasYConceptos having run first.
    ''' </summary>
    Private Sub AsegurarTablaCapturas(cn As MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "conceptos_nomina")
        modEstructuraTablas.AsegurarTabla(cn, "prenomina_capturas")
    End Sub

    Private Sub AsegurarTablaJustificaciones(cn As MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "prenomina_justificaciones")
    End Sub

    Private Sub AsegurarTablaVacaciones(cn As MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "vacaciones_empleados")
    End Sub

    ''' <summary>
    ''' Covers the header, detail and detail-concept tables in that order; GuardarPrenomina calls it
    ''' before any read or write of them.
    ''' </summary>
    Private Sub AsegurarTablasPrenomina(cn As MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "prenominas")
        modEstructuraTablas.AsegurarTabla(cn, "prenomina_detalle")
        modEstructuraTablas.AsegurarTabla(cn, "prenomina_detalle_conceptos")
    End Sub

    ''' <summary>
    ''' Matches all four keys exactly, so the same idPeriodo and branch with a shifted date range is
    ''' a different record. GuardarPrenomina treats 0 as no saved record and lets the header save
    ''' settle the id.
    ''' </summary>
    Private Function ObtenerPrenominaId(cn As MySqlConnection, idPeriodo As Integer, idSucursal As Integer, inicio As Date, fin As Date) As Integer
        Using cmd As New MySqlCommand("SELECT id FROM prenominas WHERE id_periodo=@idPeriodo AND id_sucursal=@idSucursal AND fecha_inicio=@inicio AND fecha_fin=@fin LIMIT 1", cn)
            cmd.Parameters.Add("@idPeriodo", MySqlDbType.Int32).Value = idPeriodo
            cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = inicio
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fin
            Return ValorEntero(cmd.ExecuteScalar(), 0)
        End Using
    End Function

    ''' <summary>
    ''' Returns the stored estado text, or an empty string when the id has no row or the column is
    ''' NULL; callers compare it case-insensitively with CERRADA.
    ''' </summary>
    Private Function ObtenerEstadoPrenomina(cn As MySqlConnection, idPrenomina As Integer) As String
        Using cmd As New MySqlCommand("SELECT estado FROM prenominas WHERE id=@id", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrenomina
            Dim valor As Object = cmd.ExecuteScalar()
            If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
            Return valor.ToString()
        End Using
    End Function

    ''' <summary>
    ''' True when any closed prenomina for this idPeriodo and branch ends on or after fin. Equality
    ''' counts: a closure whose fecha_fin equals fin blocks, and a period ending the day after the
    ''' last closure passes. The UPPER/IFNULL wrapper makes the estado match case-insensitive and
    ''' treats NULL as not closed.
    ''' </summary>
    Private Function ExisteCierrePosteriorMismoTipo(cn As MySqlConnection, idPeriodo As Integer, idSucursal As Integer, fin As Date) As Boolean
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM prenominas WHERE id_periodo=@idPeriodo AND id_sucursal=@idSucursal AND UPPER(IFNULL(estado,''))='CERRADA' AND fecha_fin >= @fin", cn)
            cmd.Parameters.Add("@idPeriodo", MySqlDbType.Int32).Value = idPeriodo
            cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fin

            Return ValorEntero(cmd.ExecuteScalar(), 0) > 0
        End Using
    End Function

    ''' <summary>
    ''' MAX over no matching rows yields NULL, returned as Nothing. Unlike
    ''' ExisteCierrePosteriorMismoTipo it takes no end date, so it gives the latest closure overall.
    ''' </summary>
    Private Function ObtenerUltimoCierreMismoTipo(cn As MySqlConnection, idPeriodo As Integer, idSucursal As Integer) As Date?
        Using cmd As New MySqlCommand("SELECT MAX(fecha_fin) FROM prenominas WHERE id_periodo=@idPeriodo AND id_sucursal=@idSucursal AND UPPER(IFNULL(estado,''))='CERRADA'", cn)
            cmd.Parameters.Add("@idPeriodo", MySqlDbType.Int32).Value = idPeriodo
            cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal

            Dim valor As Object = cmd.ExecuteScalar()
            If valor Is Nothing OrElse IsDBNull(valor) Then
                Return Nothing
            End If

            Return CDate(valor)
        End Using
    End Function

    Private Sub MostrarBloqueoPorCierre(cn As MySqlConnection, idPeriodo As Integer, idSucursal As Integer, fin As Date)
        Dim ultimoCierre As Date? = ObtenerUltimoCierreMismoTipo(cn, idPeriodo, idSucursal)
        ' Falls back to the word "posterior" when no closure date is found, so the message still
        ' reads as a sentence.
        Dim fechaCierre As String = If(ultimoCierre.HasValue, ultimoCierre.Value.ToString("dd/MM/yyyy"), "posterior")

        MessageBox.Show("Ya existe una prenomina cerrada del mismo tipo con fecha fin " & fechaCierre & "." & Environment.NewLine &
                        "No se pueden generar, recalcular ni guardar prenominas anteriores o iguales a ese cierre." & Environment.NewLine &
                        "Solo se pueden consultar las prenominas que ya esten cerradas.",
                        "Prenomina bloqueada", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' Clears both per-employee caches and appends saved detail rows to dtResultado without
    ''' removing rows it already holds. It then loads each employee's concept table into
    ''' detallesPorEmpleado, keyed by employee id.
    ''' </summary>
    Private Sub CargarPrenominaGuardada(cn As MySqlConnection, idPrenomina As Integer, dtResultado As DataTable)
        detallesPorEmpleado.Clear()
        retardosPorEmpleado.Clear()

        Dim sql As String = "SELECT id_empleado_real AS id_empleado, id_sucursal, empleado, numero, sucursal, tipo_pago, sueldo_base, dias_trabajados, faltas, justificadas, retardos, bonos, IFNULL(viajes,0) AS viajes, descuento_faltas, deducciones, prestamos, adelantos, neto " &
                            "FROM prenomina_detalle WHERE id_prenomina=@id ORDER BY sucursal, empleado"
        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrenomina
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    ' Values are added by position, so their order must match the column order of
                    ' dtResultado. id_empleado_real is aliased to id_empleado, and a NULL viajes
                    ' reads as 0.
                    dtResultado.Rows.Add(
                        ValorEntero(dr("id_empleado"), 0),
                        ValorEntero(dr("id_sucursal"), 0),
                        dr("empleado").ToString(),
                        dr("numero").ToString(),
                        dr("sucursal").ToString(),
                        dr("tipo_pago").ToString(),
                        ValorDecimal(dr("sueldo_base")),
                        ValorEntero(dr("dias_trabajados"), 0),
                        ValorEntero(dr("faltas"), 0),
                        ValorEntero(dr("justificadas"), 0),
                        ValorEntero(dr("retardos"), 0),
                        ValorDecimal(dr("bonos")),
                        ValorDecimal(dr("viajes")),
                        ValorDecimal(dr("descuento_faltas")),
                        ValorDecimal(dr("deducciones")),
                        ValorDecimal(dr("prestamos")),
                        ValorDecimal(dr("adelantos")),
                        ValorDecimal(dr("neto"))
                    )
                End While
            End Using
        End Using

        ' Runs one query per employee; it comes after the reader above is closed, because a MySQL
        ' connection holds only one open reader at a time.
        For Each drResultado As DataRow In dtResultado.Rows
            Dim idEmpleado As Integer = CInt(drResultado("id_empleado"))
            detallesPorEmpleado(idEmpleado) = CargarDetalleConceptosGuardado(cn, idPrenomina, idEmpleado)
        Next
    End Sub

    ''' <summary>
    ''' Builds a table shaped by CrearTablaDetalle and fills it with one employee's saved concepts,
    ''' in row id order.
    ''' </summary>
    Private Function CargarDetalleConceptosGuardado(cn As MySqlConnection, idPrenomina As Integer, idEmpleado As Integer) As DataTable
        Dim dt As DataTable = CrearTablaDetalle()
        Dim sql As String = "SELECT id_concepto_nomina, concepto, tipo, origen, regla, tipo_calculo, factor_base, captura_valor, captura_factor, aprobado, editable_prenomina, importe, observacion " &
                            "FROM prenomina_detalle_conceptos WHERE id_prenomina=@idPrenomina AND id_empleado_real=@idEmpleado ORDER BY id"

        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.Add("@idPrenomina", MySqlDbType.Int32).Value = idPrenomina
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    ' Also positional. The twelfth value is the constant "No", which has no stored
                    ' column and is always reloaded that way.
                    dt.Rows.Add(
                        ValorEntero(dr("id_concepto_nomina"), 0),
                        dr("concepto").ToString(),
                        dr("tipo").ToString(),
                        dr("origen").ToString(),
                        dr("regla").ToString(),
                        dr("tipo_calculo").ToString(),
                        ValorDecimal(dr("factor_base")),
                        ValorDecimal(dr("captura_valor")),
                        ValorDecimal(dr("captura_factor")),
                        dr("aprobado").ToString(),
                        dr("editable_prenomina").ToString(),
                        "No",
                        ValorDecimal(dr("importe")),
                        dr("observacion").ToString())
                End While
            End Using
        End Using

        Return dt
    End Function

    Private Sub AsegurarTablaBitacora(cn As MySqlConnection)
        modBitacoraNomina.AsegurarTablaBitacora(cn)
    End Sub

    ''' <summary>
    ''' Forwards to modBitacoraNomina. tx is optional, so the same call works inside and outside a
    ''' transaction.
    ''' </summary>
    Private Sub RegistrarBitacora(cn As MySqlConnection, accion As String, tabla As String, registroId As Integer,
                              descripcion As String, Optional tx As MySqlTransaction = Nothing)
        modBitacoraNomina.RegistrarBitacora(cn, accion, tabla, registroId, descripcion, tx)
    End Sub

    ''' <summary>
    ''' Saves prenominaCompleta as progress when cerrar is False, or as a closure when it is True.
    ''' Checks that need no database run first, then the database checks, and only after all pass
    ''' does anything go into the transaction.
    ''' </summary>
    Private Sub GuardarPrenomina(cerrar As Boolean)
        ' Unsaved capture edits are written before the in-memory result is checked.
        If _capturaModificada Then GuardarCaptura()
        If prenominaCompleta Is Nothing OrElse prenominaCompleta.Rows.Count = 0 Then
            MessageBox.Show("No hay prenomina para guardar.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim idPeriodo As Integer = CInt(cboPeriodo.SelectedValue)
        Dim idSucursal As Integer = CInt(cboSucursal.SelectedValue)
        Dim dtResultado As DataTable = prenominaCompleta

        If dtResultado Is Nothing Then Exit Sub

        ' Si se va a cerrar, requerimos una sucursal especifica: cerrar por sucursal para
        ' no bloquearla al resto cuando se trabajan por tandas.
        If cerrar AndAlso idSucursal <= 0 Then
            MessageBox.Show("Para cerrar prenomina debes seleccionar una sucursal especifica. No se puede cerrar con 'Todas'.",
                            "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Guardado tentativo antes de que termine el periodo: solo cerrar bloquea; el avance se
        ' guarda normalmente y se actualiza hasta que la captura esta lista para cerrar.
        If cerrar Then
            ' The concluded-period check applies only when the end date is after today; a period
            ' ending today or earlier is closed without it.
            If dtpFin.Value.Date > Date.Today Then
                Dim abreDomingoCierre As Boolean = SucursalAbreDomingo(idSucursal)
                ' A False result stops the closure but still allows saving progress, as the
                ' message says.
                If Not modPeriodoNomina.PeriodoConcluido(dtpInicio.Value.Date, dtpFin.Value.Date,
                                                         abreDomingoCierre, Date.Today) Then
                    MessageBox.Show("No se puede cerrar un periodo que todavia no termina (termina el " & dtpFin.Value.Date.ToString("dd/MM/yyyy") & ")." &
                                    Environment.NewLine & "Puedes guardar el avance mientras tanto.",
                                    "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                Dim motivoAnticipado As String = modPeriodoNomina.MotivoCierreAnticipado(dtpInicio.Value.Date, dtpFin.Value.Date,
                                                                                        abreDomingoCierre, Date.Today)
                ' A non-empty reason marks an early closure; only a Yes answer continues, and any
                ' other answer stops.
                If motivoAnticipado <> "" AndAlso
                   MessageBox.Show(motivoAnticipado & Environment.NewLine & Environment.NewLine & "¿Cerrar la prenomina?",
                                   "Prenomina", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    Exit Sub
                End If
            End If
        End If

        Try
            ' The connection is opened once and shared by every step below, including the
            ' transaction.
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                AsegurarTablasPrenomina(cn)
                AsegurarTablaBitacora(cn)
                AsegurarTablaAdelantos(cn)
                AsegurarTablaAdelantosMovimientos(cn)

                Dim idPrenomina As Integer

                ' Range and type checks apply only to a specific branch; with "Todas" (id 0 or
                ' less) a progress save skips them.
                If idSucursal > 0 Then
                    Dim configSucursal = NominaSucursalService.ObtenerConfiguracionPeriodo(cn, idSucursal)
                    Dim periodoSel As String = PeriodoSeleccionado()
                    ' Item2 of the branch configuration feeds this range check and Item1 feeds the
                    ' type check below; a non-empty message means the check failed.
                    Dim msgRango As String = modPeriodoNomina.MotivoRangoInvalido(periodoSel, configSucursal.Item2,
                                                                                  dtpInicio.Value.Date, dtpFin.Value.Date)
                    If msgRango <> "" Then
                        MessageBox.Show(msgRango & Environment.NewLine & Environment.NewLine &
                                        "No se guarda: un periodo con otro rango descuadra los adelantos y prestamos de la sucursal.",
                                        "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                    If cerrar Then
                        Dim msgTipo As String = modPeriodoNomina.MotivoTipoDistinto(periodoSel, configSucursal.Item1)
                        ' Unlike the range check, a type mismatch is only a warning on closing,
                        ' and No is the default button.
                        If msgTipo <> "" AndAlso
                           MessageBox.Show(msgTipo & Environment.NewLine & Environment.NewLine & "¿Cerrarla de todos modos?",
                                           "Prenomina", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                            Exit Sub
                        End If
                    End If
                End If

                ' These pending adjustments run before the transaction begins and before the
                ' closed-state checks below, so they are not part of the save's commit or
                ' rollback.
                AjustarAdelantosAlPeriodo(cn, idSucursal)
                AplicarDiferimientosPendientes(cn, dtpInicio.Value.Date, dtpFin.Value.Date)
                AplicarDiferimientosPrestamoPendientes(cn, idPeriodo, dtpInicio.Value.Date, dtpFin.Value.Date)
                AplicarJustificacionesPendientes(cn)
                AplicarRetardosJustificadosPendientes(cn)

                ' The id is looked up only after the adjustments; it feeds both the closed check
                ' and the header save.
                idPrenomina = ObtenerPrenominaId(cn, idPeriodo, idSucursal, dtpInicio.Value.Date, dtpFin.Value.Date)

                ' A record that is already closed is refused outright, whether the user is saving
                ' or closing.
                If idPrenomina > 0 AndAlso ObtenerEstadoPrenomina(cn, idPrenomina).Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
                    MessageBox.Show("Esta prenomina ya esta cerrada. No se puede modificar.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                ' Blocks new or open records whose end date is on or before the latest closure for
                ' this idPeriodo and branch.
                If ExisteCierrePosteriorMismoTipo(cn, idPeriodo, idSucursal, dtpFin.Value.Date) Then
                    MostrarBloqueoPorCierre(cn, idPeriodo, idSucursal, dtpFin.Value.Date)
                    Exit Sub
                End If

                ' Everything inside commits together. If an exception escapes before Commit,
                ' disposing the transaction rolls it back and the Catch below reports it.
                Using tx As MySqlTransaction = cn.BeginTransaction()
                    ' The header save receives the id found above (0 when none) and returns the id
                    ' that the detail and deduction writes use.
                    idPrenomina = GuardarEncabezadoPrenomina(cn, tx, idPrenomina, idPeriodo, idSucursal, dtResultado, cerrar)

                    GuardarDetallePrenomina(cn, tx, idPrenomina, dtResultado)
                    If cerrar Then
                        ' Loan and advance balances change only on closure, in the same
                        ' transaction as the header and detail.
                        AplicarDeduccionesCierre(cn, tx, idPrenomina, dtResultado)
                    End If
                    Dim accionBit As String = If(cerrar, "CERRAR_PRENOMINA", "GUARDAR_AVANCE_PRENOMINA")
                    ' Example: closing 3 employees with nets 1000, 1500 and 2000 logs "empleados:
                    ' 3" and a neto of 4500, formatted as currency in the current culture.
                    Dim descBit As String = If(cerrar, "Cierre", "Guardado de avance") & " de prenomina. " &
                        "Periodo: " & dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy") & ", " &
                        "sucursal: " & cboSucursal.Text & ", empleados: " & dtResultado.Rows.Count & ", " &
                        "neto: " & Sumar(dtResultado, "neto").ToString("C2")
                    RegistrarBitacora(cn, accionBit, "prenominas", idPrenomina, descBit, tx)
                    tx.Commit()
                    ' The form's id and state change only after a successful commit.
                    prenominaActualId = idPrenomina
                    prenominaEstado = If(cerrar, "CERRADA", "ABIERTA")
                End Using
            End Using

            If cerrar Then
                ' The cloud backup runs in the background after a closure; the save does not wait
                ' for it, and its message is discarded.
                Task.Run(Sub()
                             Dim mensajeRespaldo As String = ""
                             RespaldoNubeService.GenerarYSubirRespaldo(mensajeRespaldo)
                         End Sub)
            End If

            ActualizarEstadoControlesPrenomina()
            MessageBox.Show(If(cerrar, "Prenomina cerrada.", "Avance de prenomina guardado."), "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Reports any failure here, including those raised inside the transaction, which by
            ' then has rolled back.
            MessageBox.Show("No se pudo guardar la prenomina: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Applies each result row's prestamos and adelantos amounts to that employee's balances. Rows
    ''' with an id of 0 or less, and amounts of zero or below, are skipped.
    ''' </summary>
    Private Sub AplicarDeduccionesCierre(cn As MySqlConnection, tx As MySqlTransaction, idPrenomina As Integer, dtResultado As DataTable)
        AsegurarTablaPrestamosMovimientos(cn, tx)
        AsegurarTablaAdelantosMovimientos(cn, tx)

        For Each dr As DataRow In dtResultado.Rows
            Dim idEmpleado As Integer = ValorEntero(dr("id_empleado"), 0)

            If idEmpleado <= 0 Then Continue For

            Dim importePrestamo As Decimal = ValorDecimal(dr("prestamos"))
            If importePrestamo > 0D Then
                AplicarDescuentoPrestamos(cn, tx, idPrenomina, idEmpleado, importePrestamo, dr("empleado").ToString())
            End If

            Dim importeAdelanto As Decimal = ValorDecimal(dr("adelantos"))
            If importeAdelanto > 0D Then
                AplicarAdelantosEmpleado(cn, tx, idPrenomina, idEmpleado, importeAdelanto, dr("empleado").ToString())
            End If
        Next
    End Sub

    Private Sub AsegurarTablaPrestamosMovimientos(cn As MySqlConnection, tx As MySqlTransaction)
        modEstructuraTablas.AsegurarTabla(cn, "prestamos_empleados_movimientos")
    End Sub

    Private Sub AsegurarTablaAdelantosMovimientos(cn As MySqlConnection, Optional tx As MySqlTransaction = Nothing)
        modEstructuraTablas.AsegurarTabla(cn, "adelantos_empleados_movimientos")
    End Sub

    ''' <summary>
    ''' Spreads importeTotal over the employee's active loans, oldest fecha_prestamo first, capping
    ''' each loan by its monto_descuento and its remaining saldo.
    ''' </summary>
    Private Sub AplicarDescuentoPrestamos(cn As MySqlConnection, tx As MySqlTransaction, idPrenomina As Integer, idEmpleado As Integer, importeTotal As Decimal, empleado As String)
        ' The reference ties the movements to this prenomina and is what the duplicate check below
        ' searches for.
        Dim referencia As String = "PRENOMINA-" & idPrenomina.ToString()

        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM prestamos_empleados_movimientos m INNER JOIN prestamos_empleados p ON p.id = m.id_prestamo WHERE p.id_empleado_real=@idEmpleado AND m.referencia=@referencia", cn, tx)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@referencia", MySqlDbType.VarChar).Value = referencia
            ' If any movement for this employee already carries the reference, the discount was
            ' applied before and nothing is repeated.
            If ValorEntero(cmd.ExecuteScalar(), 0) > 0 Then
                Exit Sub
            End If
        End Using

        Dim dtPrestamos As New DataTable()

        Using cmd As New MySqlCommand("SELECT id, saldo_pendiente, monto_descuento FROM prestamos_empleados WHERE id_empleado_real=@idEmpleado AND estado='ACTIVO' AND saldo_pendiente > 0 ORDER BY fecha_prestamo, id", cn, tx)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dtPrestamos)
            End Using
        End Using

        Dim observaciones As String = "Descuento de prenomina " & dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy")
        Dim totalAplicado As Decimal = 0D
        Dim restante As Decimal = importeTotal

        For Each drPrestamo As DataRow In dtPrestamos.Rows
            If restante <= 0D Then Exit For

            Dim idPrestamo = ValorEntero(drPrestamo("id"), 0)
            Dim saldo As Decimal = ValorDecimal(drPrestamo("saldo_pendiente"))
            Dim montoDescuento As Decimal = ValorDecimal(drPrestamo("monto_descuento"))
            ' Example: importeTotal 700, loan A (saldo 300, descuento 500), then loan B (saldo
            ' 1000, descuento 500). A gets min(500,300,700)=300 and becomes LIQUIDADO, leaving
            ' restante 400. B gets min(500,1000,400)=400, leaving saldo 600 and staying ACTIVO.
            Dim aplicar As Decimal = Math.Min(Math.Min(montoDescuento, saldo), restante)

            ' A loan with a zero cap is skipped without stopping the loop; any amount left after
            ' the last loan stays unapplied.
            If aplicar <= 0D Then Continue For

            restante -= aplicar
            totalAplicado += aplicar

            Dim nuevoSaldo As Decimal = saldo - aplicar

            ' The balance update and the PAGO movement share tx, so they commit or roll back with
            ' the whole closure.
            Using cmd As New MySqlCommand("UPDATE prestamos_empleados SET saldo_pendiente=@saldo, estado=@estado WHERE id=@id", cn, tx)
                cmd.Parameters.Add("@saldo", MySqlDbType.Decimal).Value = nuevoSaldo
                cmd.Parameters.Add("@estado", MySqlDbType.VarChar).Value = If(nuevoSaldo <= 0D, "LIQUIDADO", "ACTIVO")
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrestamo
                cmd.ExecuteNonQuery()
            End Using

            Using cmd As New MySqlCommand("INSERT INTO prestamos_empleados_movimientos(id_prestamo, fecha_movimiento, tipo, importe, saldo_despues, referencia, observaciones) VALUES(@idPrestamo, @fecha, 'PAGO', @importe, @saldo, @referencia, @observaciones)", cn, tx)
                cmd.Parameters.Add("@idPrestamo", MySqlDbType.Int32).Value = idPrestamo
                ' Movements are dated at the period end date, not today.
                cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = dtpFin.Value.Date
                cmd.Parameters.Add("@importe", MySqlDbType.Decimal).Value = aplicar
                cmd.Parameters.Add("@saldo", MySqlDbType.Decimal).Value = nuevoSaldo
                cmd.Parameters.Add("@referencia", MySqlDbType.VarChar).Value = referencia
                cmd.Parameters.Add("@observaciones", MySqlDbType.VarChar).Value = observaciones
                cmd.ExecuteNonQuery()
            End Using
        Next

        ' Logs totalAplicado rather than importeTotal, keyed by employee id. The entry is written
        ' even when no loan received anything, in which case the amount is zero.
        RegistrarBitacora(cn, "APLICAR_PRESTAMO_PRENOMINA", "prestamos_empleados", idEmpleado, "Aplicacion de descuento por prestamo. Prenomina: " & idPrenomina.ToString() & ", empleado: " & empleado & ", importe: " & totalAplicado.ToString("C2"), tx)
    End Sub
End Class
