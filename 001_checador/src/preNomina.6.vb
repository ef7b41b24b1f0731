' Holds the pre-payroll form's save-time database steps and its grid helpers. One routine moves
' each eligible pending advance of a branch to the first pre-payroll period that is not closed,
' using PeriodoCerrado to test each candidate period. Four "Aplicar…Pendientes" routines write
' queued in-memory changes: loan deferrals, absence justifications, justified late arrivals and
' advance deferrals. Each writes its rows and their log entries in one transaction and clears its
' queue only after the commit. The remaining helpers add detail rows, total the summary label,
' filter the main grid from prenominaCompleta and show the selected employee's detail table.
Imports MySql.Data.MySqlClient

Partial Public Class preNomina
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Avanza los adelantos ACTIVO, no aplicados y no postergados de la sucursal al primer
    ''' periodo de nómina no cerrado, a partir del periodo que contiene la fecha del adelanto.
    ''' Respeta el calendario de la sucursal.
    ''' </summary>
    Private Sub AjustarAdelantosAlPeriodo(cn As MySqlConnection, idSucursal As Integer)
        ' AsegurarTablaAdelantos runs before the branch check, so it is called even when the early
        ' exit then skips all work for a branch id of zero or less.
        AsegurarTablaAdelantos(cn)
        If idSucursal <= 0 Then Exit Sub

        ' cfg's Item1 and Item2 are passed unchanged to both period helpers, so the starting
        ' period and every step forward follow the same branch calendar.
        Dim cfg = NominaSucursalService.ObtenerConfiguracionPeriodo(cn, idSucursal)

        ' Leemos primero los adelantos elegibles en una lista, para no mantener el
        ' DataReader abierto mientras ejecutamos UPDATEs (MySQL no admite reentrancia).
        Dim candidatos As New List(Of (Id As Integer, FechaAdelanto As Date, IniGuardado As Date?, FinGuardado As Date?))
        ' A NULL aplicado or postergado counts as 0, so such rows still qualify; the branch is
        ' taken from the employee through the join, not from the advance row.
        Using cmd As New MySqlCommand("SELECT a.id, a.fecha, a.fecha_nomina_inicio, a.fecha_nomina_fin FROM adelantos_empleados a INNER JOIN empleadosreal e ON e.id = a.id_empleado_real WHERE a.estado='ACTIVO' AND IFNULL(a.aplicado,0)=0 AND IFNULL(a.postergado,0)=0 AND e.id_sucursal=@idSucursal", cn)
            cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' A NULL stored range becomes Nothing, which later makes sinCambio False and
                    ' forces the row to be rewritten.
                    Dim ini As Date? = If(dr.IsDBNull(2), CType(Nothing, Date?), dr.GetDateTime(2))
                    Dim fin As Date? = If(dr.IsDBNull(3), CType(Nothing, Date?), dr.GetDateTime(3))
                    candidatos.Add((dr.GetInt32(0), dr.GetDateTime(1), ini, fin))
                End While
            End Using
        End Using

        For Each cand In candidatos
            Dim periodo = NominaSucursalService.PeriodoQueContiene(cand.FechaAdelanto, cfg.Item1, cfg.Item2)

            ' Avanzar al primer periodo NO cerrado a partir del que contiene la fecha del adelanto.
            Dim intentos As Integer = 0
            ' Each closed period is replaced by the next one, computed from the current period's
            ' end date. After 53 steps the loop stops and keeps the last period it computed, even
            ' if that one is also closed. Example: the advance falls in a closed period and the
            ' next period is open; one step is taken, intentos ends at 1, and the next period is
            ' saved.
            While PeriodoCerrado(cn, idSucursal, periodo.Item1, periodo.Item2)
                periodo = NominaSucursalService.SiguientePeriodo(periodo.Item2, cfg.Item1, cfg.Item2)
                intentos += 1
                If intentos > 52 Then Exit While
            End While

            ' Solo actualizamos si cambió el rango guardado.
            Dim sinCambio = cand.IniGuardado.HasValue AndAlso cand.FinGuardado.HasValue AndAlso
                            cand.IniGuardado.Value = periodo.Item1 AndAlso cand.FinGuardado.Value = periodo.Item2
            ' A row is written only when both stored dates exist and match the computed period, so
            ' updated_at changes only when a range really moves or was missing.
            If Not sinCambio Then
                ' The reader above is already disposed here, so the same connection can run these
                ' UPDATEs.
                Using up As New MySqlCommand("UPDATE adelantos_empleados SET fecha_nomina_inicio=@ini, fecha_nomina_fin=@fin, updated_at=NOW() WHERE id=@id", cn)
                    up.Parameters.Add("@ini", MySqlDbType.Date).Value = periodo.Item1
                    up.Parameters.Add("@fin", MySqlDbType.Date).Value = periodo.Item2
                    up.Parameters.Add("@id", MySqlDbType.Int32).Value = cand.Id
                    up.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Indica si ya existe una prenómina CERRADA para ese periodo y sucursal.
    ''' </summary>
    Private Function PeriodoCerrado(cn As MySqlConnection, idSucursal As Integer, inicio As Date, fin As Date) As Boolean
        ' A period is closed only when the start and end dates match exactly and estado is CERRADA
        ' in any letter case; a NULL estado never counts. The row must also use the branch's
        ' default period id, taken as 1 when that column is NULL. If no branch row exists, the
        ' subquery yields NULL and the count is 0, so the period reads as open.
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM prenominas WHERE id_sucursal=@idSucursal AND fecha_inicio=@inicio AND fecha_fin=@fin AND UPPER(IFNULL(estado,''))='CERRADA' AND id_periodo=(SELECT IFNULL(id_periodo_default,1) FROM sucursales WHERE id=@idSucursal)", cn)
            cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = inicio
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fin
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Each queue entry maps an employee id to a reason. The upsert means that writing the same key
    ''' twice overwrites the reason and user and sets activo back to 1, instead of failing.
    ''' </summary>
    Private Sub AplicarDiferimientosPrestamoPendientes(cn As MySqlConnection, idPeriodo As Integer, inicio As Date, fin As Date)
        ' With an empty queue nothing runs, not even the table check.
        If _pendingPrestamoDeferrals.Count = 0 Then Exit Sub

        AsegurarTablaPrestamosDiferidos(cn)
        ' All inserts share one transaction. If any statement throws, the transaction is disposed
        ' without a commit and the Clear below is skipped, so the queue stays filled for another
        ' attempt.
        Using tx = cn.BeginTransaction()
            For Each kvp In _pendingPrestamoDeferrals
                Dim idEmp = kvp.Key
                Dim motivo = kvp.Value

                Using cmd As New MySqlCommand("INSERT INTO prenomina_prestamos_diferidos(id_empleado_real,id_periodo,fecha_inicio,fecha_fin,motivo,usuario_id,usuario,activo) VALUES(@emp,@periodo,@inicio,@fin,@motivo,@uid,@unom,1) ON DUPLICATE KEY UPDATE motivo=@motivo, usuario_id=@uid, usuario=@unom, activo=1", cn, tx)
                    cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmp
                    cmd.Parameters.Add("@periodo", MySqlDbType.Int32).Value = idPeriodo
                    cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = inicio
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fin
                    cmd.Parameters.Add("@motivo", MySqlDbType.VarChar).Value = motivo
                    cmd.Parameters.Add("@uid", MySqlDbType.Int32).Value = Sesion.UsuarioActualID
                    cmd.Parameters.Add("@unom", MySqlDbType.VarChar).Value = Sesion.NombreUsuarioActual
                    cmd.ExecuteNonQuery()
                End Using

                ' The log entry takes tx, so it commits or rolls back with the deferral; its
                ' entity id is the employee id.
                RegistrarBitacora(cn, "DIFERIR_PRESTAMO_PRENOMINA", "prenomina_prestamos_diferidos", idEmp,
                    "Prestamo diferido al guardar prenomina. Periodo: " & inicio.ToString("dd/MM/yyyy") & "-" & fin.ToString("dd/MM/yyyy") & ". Motivo: " & motivo, tx)
            Next
            tx.Commit()
        End Using

        _pendingPrestamoDeferrals.Clear()
    End Sub

    ''' <summary>
    ''' Each queued employee id maps to a list of items with Fecha, Tipo and Observacion. Every item
    ''' is upserted and logged inside one transaction.
    ''' </summary>
    Private Sub AplicarJustificacionesPendientes(cn As MySqlConnection)
        If _pendingJustificaciones.Count = 0 Then Exit Sub

        Dim sqlInsert As String =
            "INSERT INTO prenomina_justificaciones(id_empleado_real, fecha, tipo, observaciones, usuario_id, usuario, activo) " &
            "VALUES(@idEmpleado, @fecha, @tipo, @observaciones, @usuario_id, @usuario, 1) " &
            "ON DUPLICATE KEY UPDATE tipo=@tipo, observaciones=@observaciones, usuario_id=@usuario_id, usuario=@usuario, activo=1, updated_at=NOW()"

        Using tx = cn.BeginTransaction()
            For Each kvp In _pendingJustificaciones
                Dim idEmp = kvp.Key
                For Each item In kvp.Value
                    Using cmd As New MySqlCommand(sqlInsert, cn, tx)
                        cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmp
                        cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = item.Fecha
                        cmd.Parameters.Add("@tipo", MySqlDbType.VarChar).Value = item.Tipo
                        ' A blank observation is stored as NULL and a user id of zero or less is
                        ' stored as NULL. A blank user name is stored as an empty string.
                        cmd.Parameters.Add("@observaciones", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(item.Observacion), CType(DBNull.Value, Object), item.Observacion)
                        cmd.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
                        cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' The upsert may update an existing row instead of inserting one, so the id
                    ' for the log is looked up by employee and date inside the same transaction,
                    ' where the row just written is visible.
                    Dim idJust As Integer = 0
                    Using cmdId As New MySqlCommand("SELECT id FROM prenomina_justificaciones WHERE id_empleado_real=@idEmpleado AND fecha=@fecha LIMIT 1", cn, tx)
                        cmdId.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmp
                        cmdId.Parameters.Add("@fecha", MySqlDbType.Date).Value = item.Fecha
                        idJust = ValorEntero(cmdId.ExecuteScalar(), 0)
                    End Using

                    RegistrarBitacora(cn, "JUSTIFICAR_FALTA_PRENOMINA", "prenomina_justificaciones", idJust,
                        "Justificacion de falta en prenomina. Empleado id: " & CStr(idEmp) & ", fecha: " & item.Fecha.ToString("dd/MM/yyyy") & ", tipo: " & item.Tipo & If(String.IsNullOrWhiteSpace(item.Observacion), "", ", observacion: " & item.Observacion), tx)
                Next
            Next
            tx.Commit()
        End Using

        _pendingJustificaciones.Clear()
    End Sub

    ''' <summary>
    ''' Each queued item becomes a one-day, paid ACTIVO permission of type RETARDO_JUSTIFICADO,
    ''' unless an active one already covers that date.
    ''' </summary>
    Private Sub AplicarRetardosJustificadosPendientes(cn As MySqlConnection)
        If _pendingRetardos.Count = 0 Then Exit Sub

        AsegurarTabla(cn, "permisos_empleados")
        ' idTipoRetardo is either an id or DBNull, and it is bound as is, so the permission gets a
        ' NULL incidence type when the key is not found.
        Dim idTipoRetardo = ObtenerIdTipoIncidencia(cn, "RETARDO_JUSTIFICADO")

        ' The check matches any active justified-late permission whose date range contains the
        ' day, including ranges longer than one day.
        Dim sqlCheck As String =
            "SELECT id FROM permisos_empleados " &
            "WHERE id_empleado_real=@idEmpleado AND tipo='RETARDO_JUSTIFICADO' AND estado='ACTIVO' " &
            "AND fecha_inicio <= @fecha AND fecha_fin >= @fecha LIMIT 1"
        Dim sqlInsert As String =
            "INSERT INTO permisos_empleados(id_empleado_real, id_sucursal, tipo, con_goce_sueldo, fecha_inicio, fecha_fin, dias, estado, observaciones, usuario_id, usuario, id_tipo_incidencia) " &
            "VALUES(@idEmpleado, @idSucursal, 'RETARDO_JUSTIFICADO', 1, @fecha, @fecha, 1, 'ACTIVO', @observaciones, @usuario_id, @usuario, @idTipo)"

        Using tx = cn.BeginTransaction()
            For Each kvp In _pendingRetardos
                Dim idEmp = kvp.Key
                For Each item In kvp.Value
                    ' Evitar duplicar el mismo retardo si ya esta justificado para esa fecha.
                    Using cmdCheck As New MySqlCommand(sqlCheck, cn, tx)
                        cmdCheck.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmp
                        cmdCheck.Parameters.Add("@fecha", MySqlDbType.Date).Value = item.Fecha
                        Dim existente = ValorEntero(cmdCheck.ExecuteScalar(), 0)
                        ' Continue For leaves the Using block, disposing the command, and skips
                        ' both the insert and the log entry for that item.
                        If existente > 0 Then Continue For
                    End Using

                    Dim idNuevo As Integer = 0
                    Using cmd As New MySqlCommand(sqlInsert, cn, tx)
                        cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmp
                        cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = item.IdSucursal
                        cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = item.Fecha
                        cmd.Parameters.Add("@observaciones", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(item.Observacion), CType(DBNull.Value, Object), item.Observacion)
                        cmd.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
                        cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                        cmd.Parameters.Add("@idTipo", MySqlDbType.Int32).Value = idTipoRetardo
                        cmd.ExecuteNonQuery()
                        ' This statement is a plain INSERT, so LastInsertedId gives the id of the
                        ' new permission for the log.
                        idNuevo = CInt(cmd.LastInsertedId)
                    End Using

                    RegistrarBitacora(cn, "JUSTIFICAR_RETARDO_PRENOMINA", "permisos_empleados", idNuevo,
                        "Retardo justificado desde prenomina. Empleado id: " & CStr(idEmp) & ", fecha: " & item.Fecha.ToString("dd/MM/yyyy") & If(String.IsNullOrWhiteSpace(item.Observacion), "", ", observacion: " & item.Observacion), tx)
                Next
            Next
            tx.Commit()
        End Using

        _pendingRetardos.Clear()
    End Sub


    ''' <summary>
    ''' Returns an Object so callers can bind it straight to a parameter. An inactive type is
    ''' skipped, while a NULL activo counts as active. A missing row, an id of 0 or any exception
    ''' all give DBNull.
    ''' </summary>
    Private Function ObtenerIdTipoIncidencia(cn As MySqlConnection, clave As String) As Object
        Try
            Using cmd As New MySqlCommand("SELECT id FROM rh_incidencia_tipos WHERE clave=@clave AND IFNULL(activo,1)=1 LIMIT 1", cn)
                cmd.Parameters.Add("@clave", MySqlDbType.VarChar).Value = clave
                Dim id As Integer = ValorEntero(cmd.ExecuteScalar(), 0)
                If id > 0 Then Return id
            End Using
        Catch
        End Try
        Return DBNull.Value
    End Function
    ''' <summary>
    ''' Each value carries Motivo, NextInicio and NextFin. The movement insert must run before the
    ''' UPDATE: the UPDATE moves the advances' range to the next period, after which the same WHERE
    ''' clause would no longer match them.
    ''' </summary>
    Private Sub AplicarDiferimientosPendientes(cn As MySqlConnection, inicio As Date, fin As Date)
        If _pendingDeferrals.Count = 0 Then Exit Sub

        Using tx = cn.BeginTransaction()
            For Each kvp In _pendingDeferrals
                Dim idEmp = kvp.Key
                Dim motivo = kvp.Value.Motivo
                Dim nextIni = kvp.Value.NextInicio
                Dim nextFin = kvp.Value.NextFin

                ' Registra movimiento solo para los registros que se postergan ahora.
                Using cmd As New MySqlCommand("INSERT INTO adelantos_empleados_movimientos(id_adelanto, fecha_movimiento, tipo, importe, referencia, observaciones) SELECT id, @fecha, 'POSTERGADO', 0, 'DIFERIDO-PRENOMINA', @obs FROM adelantos_empleados WHERE id_empleado_real=@emp AND estado='ACTIVO' AND IFNULL(aplicado,0)=0 AND fecha_nomina_inicio=@ini AND fecha_nomina_fin=@fin", cn, tx)
                    cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fin
                    cmd.Parameters.Add("@obs", MySqlDbType.VarChar).Value = "Diferido desde prenomina " & inicio.ToString("dd/MM/yyyy") & "-" & fin.ToString("dd/MM/yyyy") & ". Motivo: " & motivo
                    cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmp
                    cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = inicio
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fin
                    cmd.ExecuteNonQuery()
                End Using

                ' Actualiza todos los adelantos ACTIVO del empleado en ese periodo.
                Using cmd As New MySqlCommand("UPDATE adelantos_empleados SET postergado=1, fecha_nomina_inicio=@nextIni, fecha_nomina_fin=@nextFin, updated_at=NOW() WHERE id_empleado_real=@emp AND estado='ACTIVO' AND IFNULL(aplicado,0)=0 AND fecha_nomina_inicio=@ini AND fecha_nomina_fin=@fin", cn, tx)
                    cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmp
                    cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = inicio
                    cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fin
                    cmd.Parameters.Add("@nextIni", MySqlDbType.Date).Value = nextIni
                    cmd.Parameters.Add("@nextFin", MySqlDbType.Date).Value = nextFin
                    cmd.ExecuteNonQuery()
                End Using

                ' The log entity id is the employee id, not an advance id.
                RegistrarBitacora(cn, "DIFERIR_ADELANTO_PRENOMINA", "adelantos_empleados", idEmp,
                    "Adelanto diferido al guardar prenomina. Periodo: " & inicio.ToString("dd/MM/yyyy") & "-" & fin.ToString("dd/MM/yyyy") & " → " & nextIni.ToString("dd/MM/yyyy") & "-" & nextFin.ToString("dd/MM/yyyy") & ". Motivo: " & motivo, tx)
            Next
            tx.Commit()
        End Using

        _pendingDeferrals.Clear()
    End Sub

    ''' <summary>
    ''' Maps a concept row to the long overload. A NULL captura_factor becomes 0. Aprobado is "Si"
    ''' when captura_aprobado is true or when the observation contains "Aprobado" in any case.
    ''' observacion must not be Nothing, because IndexOf is called on it.
    ''' </summary>
    Private Sub AgregarDetalle(dt As DataTable, concepto As DataRow, origen As String, importe As Decimal, observacion As String)
        AgregarDetalle(dt,
            CInt(concepto("id")),
            concepto("descripcion").ToString(),
            concepto("tipo").ToString(),
            origen,
            concepto("regla").ToString(),
            concepto("tipo_calculo").ToString(),
            ValorDecimal(concepto("factor")),
            ValorConcepto(concepto),
            If(IsDBNull(concepto("captura_factor")), 0D, ValorDecimal(concepto("captura_factor"))),
            If(ValorBooleano(concepto("captura_aprobado")) OrElse observacion.IndexOf("Aprobado", StringComparison.OrdinalIgnoreCase) >= 0, "Si", "No"),
            If(EsEditablePrenomina(concepto), "Si", "No"),
            importe,
            observacion,
            If(ValorBooleano(concepto("removible")), "Si", "No"))
    End Sub

    Private Sub AgregarDetalle(dt As DataTable, idConcepto As Integer,
                               concepto As String,
                               tipo As String,
                               origen As String,
                               regla As String,
                               tipoCalculo As String,
                               factorBase As Decimal,
                               capturaValor As Decimal,
                               capturaFactor As Decimal,
                               aprobado As String,
                               editable As String,
                               importe As Decimal,
                               observacion As String,
                               Optional removible As String = "No")

        ' Values are added by column position, with removible placed before importe even though it
        ' is the last parameter. The last three columns stay DBNull; only AgregarDetalleHorasExtra
        ' fills them.
        dt.Rows.Add(idConcepto,
                    concepto, tipo, origen, regla, tipoCalculo,
                    factorBase, capturaValor, capturaFactor, aprobado,
                    editable, removible,
                    importe, observacion,
                    DBNull.Value, DBNull.Value, DBNull.Value)
    End Sub

    Private Sub AgregarDetalleHorasExtra(dt As DataTable, concepto As String,
                                        tipo As String, origen As String, regla As String,
                                        aprobado As String, editable As String,
                                        importe As Decimal, observacion As String,
                                        horas As Decimal, dias As Integer, tipoHorasSat As String)
        ' Overtime rows use concept id 0, an empty calculation type, zero factors and removible
        ' "No", and they fill hours, days and the hour type.
        dt.Rows.Add(0, concepto, tipo, origen, regla, "",
                    0D, 0D, 0D, aprobado, editable, "No", importe, observacion,
                    horas, dias, tipoHorasSat)
    End Sub

    'FUNCIÓN PARA ACTUALIZA EL RESUMEN DE SUELDO
    Private Sub ActualizarResumen(dt As DataTable)
        Dim empleados As Integer = dt.Rows.Count
        Dim sueldoBase As Decimal = Sumar(dt, "sueldo_base")
        Dim bonos As Decimal = Sumar(dt, "bonos")
        ' Deductions add four columns; for example, faltas 100, deducciones 50, prestamos 200 and
        ' adelantos 25 give 375. Neto is summed from its own column, not recomputed from these
        ' totals.
        Dim deducciones As Decimal = Sumar(dt, "descuento_faltas") + Sumar(dt, "deducciones") + Sumar(dt, "prestamos") + Sumar(dt, "adelantos")
        Dim neto As Decimal = Sumar(dt, "neto")

        lblResumen.Text = $"Empleados: {empleados}    Sueldo base: {sueldoBase:C2}    Bonos: {bonos:C2}    Deducciones: {deducciones:C2}    Neto: {neto:C2}"

        ' Resumen de tope (neto negativo)
        Dim topados As Integer = 0
        ' The tope column is optional. A row counts as capped when its value is non-null and its
        ' text is not empty.
        If dt.Columns.Contains("tope") Then
            For Each row As DataRow In dt.Rows
                If Not IsDBNull(row("tope")) AndAlso row("tope").ToString() <> "" Then topados += 1
            Next
        End If
        If topados > 0 Then
            lblResumen.Text &= $"    ⚠ {topados} empleado(s) con descuentos que NO cupieron en su sueldo"
        End If
    End Sub

    ''' <summary>
    ''' The column must exist once there are rows, since reading a missing column throws. An empty
    ''' table returns 0 without reading any column.
    ''' </summary>
    Private Function Sumar(dt As DataTable, columna As String) As Decimal
        Dim total As Decimal = 0D

        For Each row As DataRow In dt.Rows
            total += ValorDecimal(row(columna))
        Next

        Return total

    End Function

    Private Sub MostrarDetalleSeleccionado()
        ' With no current row or an empty id, both the detail grid and the capture controls are
        ' cleared.
        If dgvPrenomina.CurrentRow Is Nothing OrElse dgvPrenomina.CurrentRow.Cells("id_empleado").Value Is Nothing Then
            dgvDetalle.DataSource = Nothing
            LimpiarCaptura()
            Exit Sub
        End If

        Dim idEmpleado As Integer = CInt(dgvPrenomina.CurrentRow.Cells("id_empleado").Value)

        ' An employee with no entry in detallesPorEmpleado gets an empty detail grid; the
        ' highlighting and capture loading below still run in both cases.
        If detallesPorEmpleado.ContainsKey(idEmpleado) Then
            dgvDetalle.DataSource = detallesPorEmpleado(idEmpleado)
        Else
            dgvDetalle.DataSource = Nothing
        End If
        ResaltarDetalle()
        CargarCapturaDesdeDetalle()
    End Sub

    Private Sub AplicarFiltroIncidencias()

        If prenominaCompleta Is Nothing Then
            dgvPrenomina.DataSource = Nothing
            ' With no data, the summary comes from a new result table that has no rows, so Sumar
            ' reads no column and every total shows 0.
            ActualizarResumen(CrearTablaResultado())
            Exit Sub
        End If

        ' Clone copies only the schema, so only rows that match the filter are imported.
        Dim dt As DataTable = prenominaCompleta.Clone()

        If chkSoloIncidencias.Checked Then

            ' Any combo text other than "Faltas" or "Retardos" keeps both conditions.
            Dim filtro As String = "faltas > 0 OR retardos > 0"

            If cboTipoIncidencia.Text = "Faltas" Then
                filtro = "faltas > 0"
            ElseIf cboTipoIncidencia.Text = "Retardos" Then
                filtro = "retardos > 0"
            End If

            Dim rows = prenominaCompleta.Select(filtro)

            For Each row In rows
                dt.ImportRow(row)
            Next

        Else
            ' Copy duplicates the rows, so in both branches the bound table is separate from
            ' prenominaCompleta.
            dt = prenominaCompleta.Copy()
        End If

        ' ===== FILTRO POR EMPLEADO =====

        If campoEmpleado IsNot Nothing AndAlso campoEmpleado.Id > 0 Then

            Dim dtEmp As DataTable = dt.Clone()

            ' The employee filter is applied on top of the incidence filter. It is built from the
            ' integer id, so the expression is always a plain number comparison.
            Dim rows = dt.Select("id_empleado = " & CStr(campoEmpleado.Id))

            For Each row In rows
                dtEmp.ImportRow(row)
            Next

            dt = dtEmp

        End If

        dgvPrenomina.DataSource = dt
        ResaltarTopados()
        ActualizarResumen(dt)

        ' These labels are appended after ActualizarResumen, because that method replaces the
        ' label text.
        If chkSoloIncidencias.Checked Then
            lblResumen.Text &= "    Filtro: " & cboTipoIncidencia.Text.ToLower()
        End If

        If campoEmpleado IsNot Nothing AndAlso campoEmpleado.Id > 0 Then
            lblResumen.Text &= "    Filtro: " & txtEmpleado.Text
        End If
        ' The bound rows may have changed, so the detail grid and capture controls are refreshed
        ' from the new current row.
        MostrarDetalleSeleccionado()
    End Sub

    Private Sub LimpiarCaptura()

        _capturaModificada = False
        ' Setting Value on these controls can raise their ValueChanged events; resetting the flag
        ' again at the end keeps it False, whatever those events set.
        numCapturaValor.Value = 0D
        numCapturaFactor.Value = 0D

        _conceptoAutorizadoActual = False
        _notaAutorizacion = ""
        _actualizarAutorizacion = False
        btnAutorizarConcepto.Enabled = False
        btnDarDeBajaConcepto.Enabled = False
        _capturaModificada = False

    End Sub

End Class
