' Loads what the pre-payroll form works from: active salaried employees with their branch schedule
' and payroll settings, the payroll concepts for a period, and each employee's concept assignment
' and capture, which are written into a concept DataRow. CalcularAsistenciaEmpleado turns the
' clock punches between dtpInicio and dtpFin into an AsistenciaPeriodo with days worked, lates,
' absences, half days, overtime and holidays. It uses the day labels that
' CargarJustificacionesEmpleado builds from justifications, vacations, paid permits and unsaved
' justifications. The lookups read with ExecuteScalar and ExecuteReader, so the caller's
' connection must already be open. The form's date pickers must hold the period before any of this
' runs.
Imports System.Data
Imports MySql.Data.MySqlClient

Partial Public Class preNomina
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns one row per active employee with a positive salary in the period, joined to the
    ''' branch. The IFNULL defaults (for example entry 07:30, late tolerance 10 minutes, opening
    ''' tolerance 3 minutes) fill every setting column, so the attendance code always has a value to
    ''' read. An idSucursal of zero or less means no branch condition.
    ''' </summary>
    Private Function CargarEmpleados(cn As MySqlConnection,
                                     idPeriodo As Integer,
                                     idSucursal As Integer) As DataTable

        ' The LEFT JOIN keeps employees whose branch row is missing; their branch columns then get
        ' the IFNULL defaults. es_encargado_apertura is 1 only when an active opening-manager
        ' record links this employee to their own branch. The Sesion.FiltroSucursalSql text is
        ' spliced between the WHERE conditions and ORDER BY, so it has to be valid SQL in that
        ' spot.
        Dim q = "SELECT e.id, e.nombre, e.apellido, " &
                "TRIM(CONCAT(IFNULL(e.nombre,''),' ',IFNULL(e.apellido,''))) AS empleado, " &
                "e.numero_empleado, e.sueldo, IFNULL(e.tipo_pago,'') AS tipo_pago, " &
                "e.id_periodo, e.id_sucursal, IFNULL(s.nombre,'') AS sucursal, " &
                "IFNULL(e.checa,1) AS checa, IFNULL(e.id_tipo_empleado_checada,2) AS id_tipo_empleado_checada, " &
                "IFNULL(e.dia_descanso,0) AS dia_descanso, e.hora_entrada, e.hora_salida, " &
                "IFNULL(e.calcula_horas_extras,0) AS calcula_horas_extras, " &
                "IFNULL(e.calcula_turnos_incompletos,0) AS calcula_turnos_incompletos, " &
                "IFNULL(e.solo_dias_trabajados,0) AS solo_dias_trabajados, " &
                "IFNULL(e.dias_trabajados_periodo,6) AS dias_trabajados_periodo, " &
                "e.fecha_ingreso, e.fecha_reingreso, DATE(e.fecha_alta) AS fecha_alta, " &
                "IFNULL(s.hora_entrada,'07:30:00') AS hora_entrada_sucursal, " &
                "IFNULL(s.hora_salida,'17:00:00') AS hora_salida_sucursal, " &
                "IFNULL(s.tiempo_retardo,10) AS tiempo_retardo, " &
                "IFNULL(s.apertura_tolerancia_min,3) AS apertura_tolerancia_min, " &
                "IFNULL(s.entrada_valida_min,30) AS entrada_valida_min, IFNULL(s.abre_domingo,0) AS abre_domingo, " &
                "IFNULL(s.modo_redondeo_nomina,'TRUNCAR') AS modo_redondeo_nomina, " &
                "IFNULL(s.decimales_nomina,0) AS decimales_nomina, " &
                "IFNULL(s.modo_dias_nomina,'DIAS_TRABAJADOS') AS modo_dias_nomina, " &
                "IFNULL(s.dias_minimos_asistidos_pct,75) AS dias_minimos_asistidos_pct, " &
                "IFNULL(s.festivo_pago_doble,0) AS festivo_pago_doble, " &
                "IF(EXISTS(SELECT 1 FROM sucursales_encargados_apertura sea " &
                "WHERE sea.id_sucursal = e.id_sucursal AND sea.id_empleado_real = e.id AND sea.activo = 1), 1, 0) AS es_encargado_apertura " &
                "FROM empleadosreal e " &
                "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                "WHERE e.activo = 1 AND IFNULL(e.sueldo, 0) > 0 AND e.id_periodo = @idPeriodo " &
                If(idSucursal > 0, "AND e.id_sucursal = @idSucursal ", "") &
                Sesion.FiltroSucursalSql("e.id_sucursal") & _
                "ORDER BY s.nombre, e.nombre, e.apellido"

        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idPeriodo", MySqlDbType.Int32).Value = idPeriodo
            ' The parameter is added only when the same condition put @idSucursal into the SQL
            ' text, so the query and its parameters stay in step.
            If idSucursal > 0 Then
                cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            End If

            Dim dt As New DataTable()
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using

            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Returns the active concepts for this period together with those that have no period, which
    ''' apply to every period. Only the first active condition and action of a rule (orden = 1) are
    ''' joined. The rule name falls back to regla_codigo. The NULL and 0 literal columns only create
    ''' the per-employee assignment and capture columns in the DataTable, so they can be written row
    ''' by row later.
    ''' </summary>
    Private Function CargarConceptos(cn As MySqlConnection, idPeriodo As Integer) As DataTable

        Dim q = "SELECT c.id, c.nombre AS descripcion, " &
                "c.tipo, c.tipo_valor, c.valor, c.periodicidad, " &
                "c.tipo_aplicacion, c.tipo_calculo, c.factor, " &
                "IFNULL(c.editable_prenomina,0) AS editable_prenomina, " &
                "IFNULL(c.removible,1) AS removible, " &
                "IFNULL(r.nombre, c.regla_codigo) AS regla, " &
                "IFNULL(rc.campo,'') AS regla_campo, IFNULL(rc.operador,'') AS regla_operador, " &
                "IFNULL(rc.valor,'') AS regla_valor, IFNULL(ra.accion,'') AS regla_accion, " &
                "NULL AS valor_asignado, " &
                "NULL AS captura_valor, NULL AS captura_factor, 0 AS captura_aprobado, " &
                "NULL AS captura_autorizo_nota, NULL AS captura_autorizo_usuario, " &
                "0 AS captura_cancelado, NULL AS captura_cancelado_nota, NULL AS captura_cancelado_usuario " &
                "FROM conceptos_nomina c " &
                "LEFT JOIN reglas_nomina r ON r.id = c.id_regla_nomina " &
                "LEFT JOIN reglas_nomina_condiciones rc ON rc.id_regla = r.id AND rc.activo = 1 AND rc.orden = 1 " &
                "LEFT JOIN reglas_nomina_acciones ra ON ra.id_regla = r.id AND ra.activo = 1 AND ra.orden = 1 " &
                "WHERE c.activo = 1 AND (c.id_periodo = @idPeriodo OR c.id_periodo IS NULL) " &
                "ORDER BY c.tipo, c.nombre"

        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idPeriodo", MySqlDbType.Int32).Value = idPeriodo

            Dim dt As New DataTable()
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using

            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Puts a concept row back to "no assignment, no capture": values become DBNull, flags become 0
    ''' and note or user texts become empty strings.
    ''' </summary>
    Private Sub LimpiarEstadoConcepto(concepto As DataRow)
        concepto("valor_asignado") = DBNull.Value
        concepto("captura_valor") = DBNull.Value
        concepto("captura_factor") = DBNull.Value
        concepto("captura_aprobado") = 0
        concepto("captura_autorizo_nota") = ""
        concepto("captura_autorizo_usuario") = ""
        concepto("captura_cancelado") = 0
        concepto("captura_cancelado_nota") = ""
        concepto("captura_cancelado_usuario") = ""
    End Sub

    ''' <summary>
    ''' Looks for the newest active assignment (highest id) of this concept to the employee whose
    ''' validity overlaps the period. A NULL start or end is open-ended, so an assignment starting
    ''' on day 10 with no end matches a period running from day 1 to day 15.
    ''' </summary>
    Private Function ConceptoAsignadoAlEmpleado(cn As MySqlConnection,
                                                idEmpleado As Integer,
                                                idConcepto As Integer,
                                                fechaInicio As DateTime,
                                                fechaFin As DateTime,
                                                concepto As DataRow) As Boolean
        Dim q As String = "SELECT valor_override FROM empleadosreal_conceptos_nomina " &
                          "WHERE id_empleado_real=@idEmpleado AND id_concepto_nomina=@idConcepto AND activo=1 " &
                          "AND (fecha_inicio IS NULL OR fecha_inicio <= @fin) " &
                          "AND (fecha_fin IS NULL OR fecha_fin >= @inicio) " &
                          "ORDER BY id DESC LIMIT 1"
        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@idConcepto", MySqlDbType.Int32).Value = idConcepto
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = fechaInicio
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fechaFin

            ' ExecuteScalar returns Nothing when no row matched and DBNull when the row's
            ' valor_override is NULL. The first case means "not assigned". The second still counts
            ' as assigned and stores DBNull in valor_asignado.
            Dim valor As Object = cmd.ExecuteScalar()
            If valor Is Nothing Then Return False
            concepto("valor_asignado") = If(IsDBNull(valor), DBNull.Value, valor)
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Reads the newest active capture for exactly this period. The dates must be equal, not just
    ''' overlapping, so a capture saved under a different range is ignored. NULL value and factor
    ''' stay DBNull, and NULL approval or cancel flags become 0.
    ''' </summary>
    Private Function CapturaConceptoPrenomina(cn As MySqlConnection,
                                              idEmpleado As Integer,
                                              idConcepto As Integer,
                                              fechaInicio As DateTime,
                                              fechaFin As DateTime,
                                              concepto As DataRow) As Boolean
        Dim q As String = "SELECT valor, factor, aprobado_regla, " &
                          "IFNULL(autorizo_nota,'') AS autorizo_nota, IFNULL(autorizo_usuario,'') AS autorizo_usuario, " &
                          "IFNULL(cancelado,0) AS cancelado, IFNULL(cancelado_nota,'') AS cancelado_nota, " &
                          "IFNULL(cancelado_usuario,'') AS cancelado_usuario " &
                          "FROM prenomina_capturas " &
                          "WHERE id_empleado_real=@idEmpleado AND id_concepto_nomina=@idConcepto " &
                          "AND fecha_inicio=@inicio AND fecha_fin=@fin AND activo=1 " &
                          "ORDER BY id DESC LIMIT 1"
        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@idConcepto", MySqlDbType.Int32).Value = idConcepto
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = fechaInicio
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fechaFin

            Using dr As MySqlDataReader = cmd.ExecuteReader()
                ' With no capture the row is left untouched and keeps whatever capture values it
                ' already held. Resetting it with LimpiarEstadoConcepto first is what keeps
                ' another employee's capture from carrying over.
                If Not dr.Read() Then Return False
                concepto("captura_valor") = If(IsDBNull(dr("valor")), DBNull.Value, dr("valor"))
                concepto("captura_factor") = If(IsDBNull(dr("factor")), DBNull.Value, dr("factor"))
                concepto("captura_aprobado") = If(IsDBNull(dr("aprobado_regla")), 0, CInt(dr("aprobado_regla")))
                concepto("captura_autorizo_nota") = dr("autorizo_nota").ToString()
                concepto("captura_autorizo_usuario") = dr("autorizo_usuario").ToString()
                concepto("captura_cancelado") = If(IsDBNull(dr("cancelado")), 0, CInt(dr("cancelado")))
                concepto("captura_cancelado_nota") = dr("cancelado_nota").ToString()
                concepto("captura_cancelado_usuario") = dr("cancelado_usuario").ToString()
                Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Employees who don't clock in (checa other than 1, or punch type other than 2) get a flat
    ''' count of working days from their start of validity. They have no lates, absences or
    ''' overtime.
    ''' </summary>
    Private Function CalcularAsistenciaEmpleado(cn As MySqlConnection,
                                                empleado As DataRow) As AsistenciaPeriodo

        Dim asist As New AsistenciaPeriodo()
        Dim diaDescanso As Integer = ValorEntero(empleado("dia_descanso"), 0)
        ' ValorEntero defaults to 0 here, so an unreadable value sends the employee to the flat
        ' count even though the SQL defaults are 1 and 2.
        If (ValorEntero(empleado("checa"), 0) <> 1 OrElse ValorEntero(empleado("id_tipo_empleado_checada"), 0) <> 2) Then
            asist.InicioVigencia = InicioVigenciaEmpleado(empleado, Nothing, False)
            ' True when validity begins after the period start, that is, the employee joined or
            ' rejoined partway through the period.
            asist.IngresoDentroDelPeriodo = asist.InicioVigencia > dtpInicio.Value.Date
            asist.DiasTrabajados = ContarDiasLaborales(diaDescanso, asist.InicioVigencia)
            Return asist
        End If

        Dim idEmpleado As Integer = CInt(empleado("id"))
        Dim numeroEmpleado As String = empleado("numero_empleado").ToString().Trim()
        ' The employee's own entry time wins. Otherwise the branch entry time is used, and 07:30
        ' if neither can be read.
        Dim horaEntradaProgramada As TimeSpan = ObtenerHora(empleado("hora_entrada"), ObtenerHora(empleado("hora_entrada_sucursal"), New TimeSpan(7, 30, 0)))
        ' The late and valid-entry windows are clamped to at least 0 minutes. The opening
        ' tolerance is clamped to at least 1 minute.
        Dim toleranciaRetardoMin As Integer = Math.Max(0, ValorEntero(empleado("tiempo_retardo"), 10))
        Dim toleranciaAperturaMin As Integer = Math.Max(1, ValorEntero(empleado("apertura_tolerancia_min"), 3))
        Dim entradaValidaMin As Integer = Math.Max(0, ValorEntero(empleado("entrada_valida_min"), 30))
        Dim esEncargadoApertura As Boolean = ValorEntero(empleado("es_encargado_apertura"), 0) = 1
        Dim aperturasSucursal As Dictionary(Of Date, AperturaSucursal) = CargarAperturasSucursal(cn, CInt(empleado("id_sucursal")))
        Dim justificaciones As Dictionary(Of Date, String) = CargarJustificacionesEmpleado(cn, idEmpleado)
        Dim diasSinGoceSueldo As HashSet(Of Date) = CargarDiasSinGoceSueldo(cn, idEmpleado)
        Dim diasRetardoJustificado As HashSet(Of Date) = CargarDiasRetardoJustificado(cn, idEmpleado)
        ' Openings, justifications, unpaid days, justified-late days and holidays are each loaded
        ' once per employee. The day loop then only does dictionary and set lookups.
        Dim festivos As Dictionary(Of Date, String) = modDiasFestivos.Cargar(cn, dtpInicio.Value.Date, dtpFin.Value.Date)
        Dim diasFestivos As Integer = 0
        Dim calculaHorasExtras As Boolean = ValorEntero(empleado("calcula_horas_extras"), 0) = 1
        Dim calculaTurnosIncompletos As Boolean = ValorEntero(empleado("calcula_turnos_incompletos"), 0) = 1
        ' A full shift is fixed at 8 hours, whatever the scheduled entry and exit times are.
        Dim duracionTurnoCompleto As New TimeSpan(8, 0, 0)
        ' Gives one row per day with the earliest punch as entry and the latest as exit, so a day
        ' with a single punch has entry equal to exit. Punches match either by employee id or by
        ' numero_checada as text equal to the trimmed employee number.
        Dim q As String = "SELECT DATE(fecha_hora) AS fecha, MIN(TIME(fecha_hora)) AS hora, MAX(TIME(fecha_hora)) AS salida " &
                          "FROM checadas WHERE DATE(fecha_hora) BETWEEN @inicio AND @fin " &
                          "AND (id_empleado=@idEmpleado OR TRIM(CAST(numero_checada AS CHAR))=@numeroEmpleado) " &
                          "GROUP BY DATE(fecha_hora)"
        Dim checadasPorDia As New Dictionary(Of Date, TimeSpan)
        Dim salidasPorDia As New Dictionary(Of Date, TimeSpan)

        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@numeroEmpleado", MySqlDbType.VarChar).Value = numeroEmpleado

            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim dt As Date = CDate(dr("fecha"))
                    ' A NULL time becomes midnight (TimeSpan.Zero).
                    checadasPorDia(dt) = ObtenerHora(dr("hora"), TimeSpan.Zero)
                    salidasPorDia(dt) = ObtenerHora(dr("salida"), TimeSpan.Zero)
                End While
            End Using
        End Using

        ' Counts days that have not passed yet (future days, plus today when there is no punch).
        ' The solo_dias_trabajados cap below uses it so pending days are not treated as room for
        ' absences.
        Dim diasPorTranscurrir As Integer = 0
        Dim primeraFechaAsistencia As Date? = Nothing
        ' The earliest punched day is passed to InicioVigenciaEmpleado together with the employee
        ' row to fix where the count starts.
        For Each fechaAsistencia As DateTime In checadasPorDia.Keys
            If Not primeraFechaAsistencia.HasValue OrElse fechaAsistencia < primeraFechaAsistencia.Value Then
                primeraFechaAsistencia = fechaAsistencia
            End If
        Next

        asist.InicioVigencia = InicioVigenciaEmpleado(empleado, primeraFechaAsistencia, True)
        asist.IngresoDentroDelPeriodo = asist.InicioVigencia > dtpInicio.Value.Date

        ' Walks each day from the start of validity to the period end. DayOfWeek numbers Sunday as
        ' 0 through Saturday as 6, so the default dia_descanso of 0 skips Sundays entirely.
        Dim f As Date = asist.InicioVigencia
        Do While f <= dtpFin.Value.Date
            If f.DayOfWeek = diaDescanso Then
                f = f.AddDays(1)
                Continue Do
            End If

            ' Any punch makes the day a worked day, even when it is late or incomplete.
            If checadasPorDia.ContainsKey(f) Then
                asist.DiasTrabajados += 1
                If festivos.ContainsKey(f) Then asist.FestivosTrabajados += 1

                ' The late limit is the scheduled entry plus tolerance: 07:30 + 10 = 07:40. If the
                ' branch opened that day at 07:50, which is at or after the limit, and this
                ' employee is not an opener, the limit moves to 07:50 + 3 = 07:53.
                Dim horaProgramadaEntrada As TimeSpan = horaEntradaProgramada.Add(TimeSpan.FromMinutes(toleranciaRetardoMin))
                If aperturasSucursal.ContainsKey(f) AndAlso Not esEncargadoApertura AndAlso aperturasSucursal(f).HoraApertura >= horaProgramadaEntrada Then
                    horaProgramadaEntrada = aperturasSucursal(f).HoraApertura.Add(TimeSpan.FromMinutes(toleranciaAperturaMin))
                End If

                ' Only a punch strictly after the limit is late, so 07:40:00 against a 07:40 limit
                ' is on time. Days in the justified-late set never count as late.
                If checadasPorDia(f) > horaProgramadaEntrada Then
                    If Not diasRetardoJustificado.Contains(f) Then
                        asist.Retardos += 1
                        asist.FechasRetardo.Add((f, checadasPorDia(f)))
                    End If
                End If

                ' A day that has an entry always has an exit from the same grouped row. Nothing is
                ' still passed to Clasificar when no exit exists.
                Dim salidaDia As TimeSpan? = Nothing
                If salidasPorDia.ContainsKey(f) Then salidaDia = salidasPorDia(f)
                ' Clasificar judges from entry, exit, the late limit and the valid-entry window
                ' whether the day has a measurable shift. Duration and overtime are only computed
                ' when it does.
                Dim jornadaDia = modMarcasDelDia.Clasificar(checadasPorDia(f), salidaDia, horaProgramadaEntrada, entradaValidaMin)
                If jornadaDia.JornadaMedible Then
                    ' Entry 08:00 and exit 18:30 give 10.5 hours, which is 2.5 overtime hours when
                    ' overtime is enabled. A 6-hour shift counts one half day when incomplete
                    ' shifts are enabled. Exactly 8 hours is neither.
                    Dim duracionTurno As TimeSpan = jornadaDia.Salida - jornadaDia.Entrada
                    If calculaTurnosIncompletos AndAlso duracionTurno < duracionTurnoCompleto Then
                        asist.MediosDias += 1
                    End If
                    If calculaHorasExtras AndAlso duracionTurno > duracionTurnoCompleto Then
                        asist.HorasExtras += CDec((duracionTurno - duracionTurnoCompleto).TotalHours)
                        asist.DiasConHorasExtras += 1
                    End If
                End If
            Else
                ' Checks for a day without punches, in priority order: a holiday up to today, then
                ' unpaid leave, then a justification, then an absence or a pending day. A future
                ' holiday falls through to the later checks.
                If festivos.ContainsKey(f) AndAlso f <= Date.Today Then
                    diasFestivos += 1
                ElseIf diasSinGoceSueldo.Contains(f) Then
                    ' Unpaid leave counts as justified but not as worked.
                    asist.SinGoceSueldo += 1
                    asist.Justificadas += 1
                ElseIf justificaciones.ContainsKey(f) Then
                    ' A justified day counts as worked. It also adds a late unless its label
                    ' starts with "Permiso autorizado" or "Vacaciones", which are the prefixes
                    ' CargarJustificacionesEmpleado gives permits and vacations.
                    asist.DiasTrabajados += 1
                    asist.Justificadas += 1
                    Dim tipoJustificacion As String = justificaciones(f)
                    If Not tipoJustificacion.StartsWith("Permiso autorizado", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not tipoJustificacion.StartsWith("Vacaciones", StringComparison.OrdinalIgnoreCase) Then asist.Retardos += 1
                ElseIf f <= Date.Today Then
                    ' Today without a punch counts both as an absence and as a pending day, so the
                    ' cap below can still excuse it.
                    asist.Faltas += 1
                    If f = Date.Today Then diasPorTranscurrir += 1
                Else
                    diasPorTranscurrir += 1
                End If
            End If

            f = f.AddDays(1)
        Loop

        ' Unworked holidays up to today become payable days through FestivosPagables and are added
        ' to days worked.
        asist.Festivos = modDiasFestivos.FestivosPagables(diasFestivos, ValorEntero(empleado("solo_dias_trabajados"), 0) = 1, ValorEntero(empleado("dias_trabajados_periodo"), 6))
        asist.DiasTrabajados += asist.Festivos

        ' Caps absences at the days still missing from the expected count. With 6 expected days, 4
        ' worked, 0 unpaid and 1 pending, at most 1 absence remains, so 3 counted absences become
        ' 1. A value of 0 or less disables the cap.
        If ValorEntero(empleado("solo_dias_trabajados"), 0) = 1 Then
            Dim diasTrabajadosPeriodo As Integer = ValorEntero(empleado("dias_trabajados_periodo"), 6)
            If diasTrabajadosPeriodo > 0 Then
                Dim diasParaFaltas As Integer = Math.Max(0, diasTrabajadosPeriodo - asist.DiasTrabajados - asist.SinGoceSueldo - diasPorTranscurrir)
                asist.Faltas = Math.Min(asist.Faltas, diasParaFaltas)
            End If
        End If

        Return asist
    End Function

    ''' <summary>
    ''' Builds a date-to-label map for the period from four sources in order: recorded
    ''' justifications, active vacations, active paid permits, then justifications not yet saved. A
    ''' later source overwrites an earlier label on the same date.
    ''' </summary>
    Private Function CargarJustificacionesEmpleado(cn As MySqlConnection, idEmpleado As Integer) As Dictionary(Of Date, String)
        Dim resultado As New Dictionary(Of Date, String)

        ' The label is the type, followed by " - " and the observations when there are any.
        Dim q As String =
            "SELECT fecha, CONCAT(tipo, IF(IFNULL(observaciones,'')='', '', CONCAT(' - ', observaciones))) AS descripcion " &
            "FROM prenomina_justificaciones " &
            "WHERE id_empleado_real=@idEmpleado AND fecha BETWEEN @inicio AND @fin AND activo=1"

        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date

            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    resultado(CDate(dr("fecha"))) = If(IsDBNull(dr("descripcion")), "", dr("descripcion").ToString())
                End While
            End Using
        End Using

        ' Vacations overlapping the period are clipped to the period and expanded into one entry
        ' per day. Type PAGADAS, in any case, gives "Vacaciones pagadas", and every other type
        ' gives "Vacaciones gozadas".
        Dim qVac As String =
            "SELECT fecha_inicio, fecha_fin, tipo, IFNULL(observaciones,'') AS observaciones " &
            "FROM vacaciones_empleados " &
            "WHERE id_empleado_real=@idEmpleado AND estado='ACTIVO' " &
            "AND fecha_inicio <= @fin AND fecha_fin >= @inicio"
        Using cmd As New MySqlCommand(qVac, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim ini As Date = CDate(dr("fecha_inicio"))
                    Dim fin As Date = CDate(dr("fecha_fin"))
                    If ini < dtpInicio.Value.Date Then ini = dtpInicio.Value.Date
                    If fin > dtpFin.Value.Date Then fin = dtpFin.Value.Date
                    Dim etiqueta As String = If(dr("tipo").ToString().Equals("PAGADAS", StringComparison.OrdinalIgnoreCase),
                        "Vacaciones pagadas", "Vacaciones gozadas")
                    Dim obs As String = dr("observaciones").ToString()
                    Do While ini <= fin
                        resultado(ini) = etiqueta & If(String.IsNullOrWhiteSpace(obs), "", " - " & obs)
                        ini = ini.AddDays(1)
                    Loop
                End While
            End Using
        End Using

        ' Only permits with pay count, and a NULL con_goce_sueldo is taken as with pay.
        ' RETARDO_JUSTIFICADO permits are left out of this map. Each day gets the "Permiso
        ' autorizado - " prefix, which keeps it from adding a late in the attendance count.
        Dim qPermisos As String =
            "SELECT fecha_inicio, fecha_fin, tipo, IFNULL(observaciones,'') AS observaciones " &
            "FROM permisos_empleados " &
            "WHERE id_empleado_real=@idEmpleado AND estado='ACTIVO' AND IFNULL(con_goce_sueldo,1)=1 " &
            "AND tipo <> 'RETARDO_JUSTIFICADO' " &
            "AND fecha_inicio <= @fin AND fecha_fin >= @inicio"
        Using cmd As New MySqlCommand(qPermisos, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim ini As Date = CDate(dr("fecha_inicio"))
                    Dim fin As Date = CDate(dr("fecha_fin"))
                    If ini < dtpInicio.Value.Date Then ini = dtpInicio.Value.Date
                    If fin > dtpFin.Value.Date Then fin = dtpFin.Value.Date
                    Dim obs As String = dr("observaciones").ToString()
                    Do While ini <= fin
                        resultado(ini) = "Permiso autorizado - " & EtiquetaTipoPermiso(dr("tipo").ToString()) & If(String.IsNullOrWhiteSpace(obs), "", " - " & obs)
                        ini = ini.AddDays(1)
                    Loop
                End While
            End Using
        End Using

        ' Justificaciones registradas antes de guardar la PreNomina
        If _pendingJustificaciones.ContainsKey(idEmpleado) Then
            ' Each pending item is a (date, type, observations) tuple for this employee. Those
            ' outside the period are skipped, and the rest override any stored label for that
            ' date.
            For Each pending In _pendingJustificaciones(idEmpleado)
                If pending.Item1 >= dtpInicio.Value.Date AndAlso pending.Item1 <= dtpFin.Value.Date Then
                    resultado(pending.Item1) = pending.Item2 &
                        If(String.IsNullOrWhiteSpace(pending.Item3), "", " - " & pending.Item3)
                End If
            Next
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' Turns known permit codes into readable Spanish labels. Any other code is returned unchanged.
    ''' </summary>
    Private Function EtiquetaTipoPermiso(codigo As String) As String
        Select Case codigo
            Case "CUMPLEANOS" : Return "Día de cumpleaños"
            Case "FALTA_CON_GOCE" : Return "Falta con goce de sueldo"
            Case "FALTA_SIN_GOCE" : Return "Falta sin goce de sueldo"
            Case "INCAPACIDAD_CON_GOCE" : Return "Incapacidad con goce de sueldo"
            Case "INCAPACIDAD_SIN_GOCE" : Return "Incapacidad sin goce de sueldo"
            Case Else : Return codigo
        End Select
    End Function

End Class
