' Computes one employee's pre-payroll figures for the period chosen in dtpInicio and dtpFin; both
' pickers bound every query and date loop here. Loaders read the period's permit days, branch
' openings, loans and advances from MySQL on a connection the caller opens and owns. Unsaved
' in-memory edits in _pendingRetardos, _pendingDeferrals and _pendingPrestamoDeferrals take effect
' before anything is stored. The salary helpers combine attendance counts with per-employee row
' settings to give base pay, an absence discount and a daily rate. CrearVariables and
' ReglaPermiteConcepto then decide which configured concepts are paid, and CalcularImporteConcepto
' prices them.
Imports MySql.Data.MySqlClient
Partial Public Class preNomina
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Turns each active unpaid-leave permit that overlaps the period into single calendar days,
    ''' clipped to the period, so callers can test any day with Contains. IFNULL(con_goce_sueldo,1)
    ''' treats a NULL flag as paid, so only rows explicitly set to 0 count. Example: a permit that
    ''' starts two days before the period and ends on its third day adds only the period's first
    ''' three days.
    ''' </summary>
    Private Function CargarDiasSinGoceSueldo(cn As MySqlConnection, idEmpleado As Integer) As HashSet(Of Date)
        Dim dias As New HashSet(Of Date)
        ' The overlap test (starts on or before the period end and ends on or after its start)
        ' also catches permits that reach past either edge.
        Dim q = "SELECT fecha_inicio, fecha_fin FROM permisos_empleados WHERE id_empleado_real=@idEmpleado AND estado='ACTIVO' AND IFNULL(con_goce_sueldo,1)=0 AND fecha_inicio <= @fin AND fecha_fin >= @inicio"
        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim inicio = CDate(r("fecha_inicio"))
                    ' Clipping keeps out days outside the period. Because the result is a HashSet,
                    ' overlapping permits add each day only once.
                    If inicio < dtpInicio.Value.Date Then inicio = dtpInicio.Value.Date
                    Dim fin = CDate(r("fecha_fin"))
                    If fin > dtpFin.Value.Date Then fin = dtpFin.Value.Date
                    Dim d = inicio
                    While d <= fin
                        dias.Add(d)
                        d = d.AddDays(1)
                    End While
                End While
            End Using
        End Using
        Return dias
    End Function

    ''' <summary>
    ''' Does the same day-by-day expansion for active RETARDO_JUSTIFICADO permits. It then merges
    ''' lateness justifications still held in _pendingRetardos, so edits not yet saved already
    ''' change the result.
    ''' </summary>
    Private Function CargarDiasRetardoJustificado(cn As MySqlConnection, idEmpleado As Integer) As HashSet(Of Date)
        Dim dias As New HashSet(Of Date)
        Dim q = "SELECT fecha_inicio, fecha_fin FROM permisos_empleados WHERE id_empleado_real=@idEmpleado AND estado='ACTIVO' AND tipo='RETARDO_JUSTIFICADO' AND fecha_inicio <= @fin AND fecha_fin >= @inicio"
        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim inicio = CDate(r("fecha_inicio"))
                    If inicio < dtpInicio.Value.Date Then inicio = dtpInicio.Value.Date
                    Dim fin = CDate(r("fecha_fin"))
                    If fin > dtpFin.Value.Date Then fin = dtpFin.Value.Date
                    Dim d = inicio
                    While d <= fin
                        dias.Add(d)
                        d = d.AddDays(1)
                    End While
                End While
            End Using
        End Using

        ' Pending entries skipped the SQL date filter, so they are checked against the period
        ' here.
        If _pendingRetardos.ContainsKey(idEmpleado) Then
            For Each r In _pendingRetardos(idEmpleado)
                If r.Fecha >= dtpInicio.Value.Date AndAlso r.Fecha <= dtpFin.Value.Date Then
                    dias.Add(r.Fecha)
                End If
            Next
        End If
        Return dias
    End Function

    ''' <summary>
    ''' Counts days from the later of desde and the period start up to the earlier of the period end
    ''' and today, skipping the weekday equal to diaDescanso. An omitted desde is Date.MinValue, so
    ''' the period start wins. Example: a Monday–Sunday period, today is Thursday and the rest day
    ''' is Sunday (0), which counts Monday to Thursday as 4.
    ''' </summary>
    Private Function ContarDiasLaborales(diaDescanso As Integer, Optional desde As Date = Nothing) As Integer
        Dim dias = 0
        ' Capping at today keeps future days of an open period out of the count.
        Dim fin = If(dtpFin.Value.Date > Date.Today, Date.Today, dtpFin.Value.Date)
        Dim d = If(desde > dtpInicio.Value.Date, desde, dtpInicio.Value.Date)
        While d <= fin
            If d.DayOfWeek <> diaDescanso Then dias += 1
            d = d.AddDays(1)
        End While
        Return dias
    End Function

    ''' <summary>
    ''' Passes the period start, the employee's three hiring-date columns and the first clock-in to
    ''' InicioVigencia, which picks the date from which the employee counts.
    ''' </summary>
    Private Function InicioVigenciaEmpleado(empleado As DataRow, primeraChecada As Date?, permiteRespaldoAlta As Boolean) As Date
        Return InicioVigencia(
            dtpInicio.Value.Date,
            ValorFecha(empleado, "fecha_ingreso"),
            ValorFecha(empleado, "fecha_reingreso"),
            ValorFecha(empleado, "fecha_alta"),
            primeraChecada,
            permiteRespaldoAlta)
    End Function

    ''' <summary>
    ''' Returns Nothing when the column is missing, DBNull or unparseable, so tables without one of
    ''' the optional date columns still work. Any time part is dropped.
    ''' </summary>
    Private Function ValorFecha(fila As DataRow, columna As String) As Date?
        If Not fila.Table.Columns.Contains(columna) Then Return Nothing

        Dim valor = fila(columna)
        If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing

        If TypeOf valor Is Date Then Return CDate(valor).Date

        Dim fecha As Date
        ' The text fallback parses with the current culture's date format.
        If Date.TryParse(valor.ToString(), fecha) Then Return fecha.Date
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps each date to the branch's opening record for the period. Assigning through the indexer
    ''' means a repeated date overwrites the earlier row instead of throwing the way Add would. A
    ''' NULL opener becomes employee 0, and ObtenerHora gets TimeSpan.Zero as its fallback hour.
    ''' </summary>
    Private Function CargarAperturasSucursal(cn As MySqlConnection, idSucursal As Integer) As Dictionary(Of Date, AperturaSucursal)
        Dim dict As New Dictionary(Of Date, AperturaSucursal)
        Dim q = "SELECT fecha, hora_apertura, id_empleado_real FROM sucursales_aperturas_diarias WHERE id_sucursal = @idSucursal AND fecha BETWEEN @inicio AND @fin"
        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            cmd.Parameters.Add("@idSucursal", MySqlDbType.Int32).Value = idSucursal
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim fecha As Date = CDate(r("fecha"))
                    dict(fecha) = New AperturaSucursal With {
                        .TieneApertura = True,
                        .HoraApertura = ObtenerHora(r("hora_apertura"), TimeSpan.Zero),
                        .IdEmpleado = If(IsDBNull(r("id_empleado_real")), 0, CInt(r("id_empleado_real")))
                    }
                End While
            End Using
        End Using
        Return dict
    End Function

    ''' <summary>
    ''' Builds the named values that concept rules test. The case-insensitive comparer lets
    ''' regla_campo match whatever its casing. "asistencias" and "dias_trabajados" both hold
    ''' DiasTrabajados. The captured-day, captured-amount and active-loan entries are fixed at 0 and
    ''' "puesto" is empty, so rules on them always see those constants.
    ''' </summary>
    Private Function CrearVariables(empleado As DataRow, asistencia As AsistenciaPeriodo) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
        {"faltas", asistencia.Faltas},
        {"justificadas", asistencia.Justificadas},
        {"retardos", asistencia.Retardos},
        {"asistencias", asistencia.DiasTrabajados},
        {"dias_trabajados", asistencia.DiasTrabajados},
        {"horas_extras", asistencia.HorasExtras},
        {"medios_dias", asistencia.MediosDias},
        {"dias_capturados", 0},
        {"cantidad_capturada", 0},
        {"prestamo_activo", 0},
        {"sucursal", empleado("sucursal").ToString()},
        {"puesto", ""},
        {"tipo_pago", empleado("tipo_pago").ToString()}
    }
    End Function

    ''' <summary>
    ''' Opens its own connection instead of using the caller's. It returns True for a non-positive
    ''' id, a missing row or any exception, so a failed lookup counts as open on Sunday. A NULL
    ''' column becomes 0 through IFNULL and so reads as closed.
    ''' </summary>
    Private Function SucursalAbreDomingo(idSucursal As Integer) As Boolean
        If idSucursal <= 0 Then Return True
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT IFNULL(abre_domingo,0) FROM sucursales WHERE id=@id", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idSucursal
                    Dim resultado = cmd.ExecuteScalar()
                    If resultado Is Nothing OrElse IsDBNull(resultado) Then Return True
                    Return Convert.ToInt32(resultado) = 1
                End Using
            End Using
        Catch
            Return True
        End Try
    End Function

    Private Function PeriodoYaConcluido(empleado As DataRow) As Boolean
        ' Takes abre_domingo from the employee row, defaulting to 0, rather than querying the
        ' branch table.
        Dim abreDomingo = ValorEntero(empleado("abre_domingo"), 0) = 1
        Return PeriodoConcluido(dtpInicio.Value.Date, dtpFin.Value.Date, abreDomingo, Date.Today)
    End Function

    ''' <summary>
    ''' Pay is prorated when the employee started inside the period or the period has not finished
    ''' as of today.
    ''' </summary>
    Private Function PagoProrrateado(empleado As DataRow, asistencia As AsistenciaPeriodo) As Boolean
        Return asistencia.IngresoDentroDelPeriodo OrElse Not PeriodoYaConcluido(empleado)
    End Function

    ''' <summary>
    ''' Daily-paid staff get rate times days worked. Other pay types get the prorated amount while
    ''' prorating applies, otherwise the full salary, and any absences are then handled by
    ''' CalcularDescuentoFaltas.
    ''' </summary>
    Private Function CalcularSueldoBase(sueldo As Decimal,
                                         tipoPago As String,
                                         empleado As DataRow,
                                         asistencia As AsistenciaPeriodo) As Decimal
        If tipoPago.Equals("Diario", StringComparison.OrdinalIgnoreCase) Then
            Return sueldo * asistencia.DiasTrabajados
        End If

        If PagoProrrateado(empleado, asistencia) Then
            Return CalcularSueldoProrrateado(sueldo, tipoPago, empleado, asistencia)
        End If

        Return sueldo
    End Function

    ''' <summary>
    ''' With solo_dias_trabajados set, pays sueldo × min(worked, scheduled) / scheduled, where
    ''' scheduled defaults to 6. Example: 1200 with 4 of 6 days gives 800, and 7 worked days are
    ''' capped to give 1200. A non-positive schedule falls through to daily rate × days worked.
    ''' </summary>
    Private Function CalcularSueldoProrrateado(sueldo As Decimal,
                                               tipoPago As String,
                                               empleado As DataRow,
                                               asistencia As AsistenciaPeriodo) As Decimal
        If ValorEntero(empleado("solo_dias_trabajados"), 0) = 1 Then
            Dim diasProgramados = ValorEntero(empleado("dias_trabajados_periodo"), 6)
            If diasProgramados > 0 Then
                Return sueldo * Math.Min(asistencia.DiasTrabajados, diasProgramados) / diasProgramados
            End If
        End If

        Return CalcularSueldoDiario(sueldo, tipoPago, empleado, asistencia) * asistencia.DiasTrabajados
    End Function

    ''' <summary>
    ''' Applies a discount only when the full salary is paid, meaning the pay type is not Diario and
    ''' the pay is not prorated, because those paths already pay by days worked.
    ''' </summary>
    Private Function CalcularDescuentoFaltas(sueldo As Decimal,
                                             tipoPago As String,
                                             empleado As DataRow,
                                             asistencia As AsistenciaPeriodo) As Decimal
        If tipoPago.Equals("Diario", StringComparison.OrdinalIgnoreCase) Then Return 0D
        If PagoProrrateado(empleado, asistencia) Then Return 0D

        ' Example: salary 1200, 6 scheduled days, 4 worked. The daily rate is 200 and the base
        ' discount 400. Since 4/6 is about 66.7%, below the default 75%, one more day is taken,
        ' giving 600. The total never exceeds the salary.
        If ValorEntero(empleado("solo_dias_trabajados"), 0) = 1 Then
            Dim diasBrutos = ValorEntero(empleado("dias_trabajados_periodo"), 6)
            If diasBrutos <= 0 Then Return 0D

            If asistencia.DiasTrabajados >= diasBrutos Then Return 0D
            Dim salarioDia = sueldo / diasBrutos
            Dim descuento = salarioDia * (diasBrutos - asistencia.DiasTrabajados)

            If Not AlcanzaMinimoAsistencia(empleado, asistencia.DiasTrabajados, diasBrutos) Then
                descuento += salarioDia
            End If

            Return Math.Min(descuento, sueldo)
        End If

        ' Otherwise the absence and unpaid-leave days are charged at the daily rate. The scheduled
        ' days for the minimum-attendance check are rebuilt as worked + absences + unpaid.
        Dim faltasDescuento = asistencia.Faltas + asistencia.SinGoceSueldo
        Dim salarioDiario = CalcularSueldoDiario(sueldo, tipoPago, empleado, asistencia)
        Dim descuentoNormal = salarioDiario * faltasDescuento

        Dim diasProgramadosMinimo = asistencia.DiasTrabajados + asistencia.Faltas + asistencia.SinGoceSueldo
        If Not AlcanzaMinimoAsistencia(empleado, asistencia.DiasTrabajados, diasProgramadosMinimo) Then
            descuentoNormal += salarioDiario
        End If

        If descuentoNormal <= 0D Then Return 0D
        Return Math.Min(descuentoNormal, sueldo)
    End Function

    ''' <summary>
    ''' The minimum is a whole-number percentage from dias_minimos_asistidos_pct, defaulting to 75.
    ''' A value of 0 or below disables the check, and having no scheduled days passes it. 100D
    ''' forces decimal division, so 3 of 4 gives exactly 75 and passes.
    ''' </summary>
    Private Function AlcanzaMinimoAsistencia(empleado As DataRow, diasTrabajados As Integer, diasProgramados As Integer) As Boolean
        Dim minimoPct = ValorEntero(empleado("dias_minimos_asistidos_pct"), 75)
        If minimoPct <= 0 Then Return True
        If diasProgramados <= 0 Then Return True

        Return diasTrabajados * 100D / diasProgramados >= minimoPct
    End Function

    ''' <summary>
    ''' Picks the divisor for the daily rate. Diario uses the salary as is. DIAS_PERIODO divides by
    ''' the inclusive period length. Semanal divides by 6. Anything else divides by worked +
    ''' absences + unpaid days, falling back to 30. Example: a monthly 9000 over 28 worked and 2
    ''' absent gives 300.
    ''' </summary>
    Private Function CalcularSueldoDiario(sueldo As Decimal,
                                          tipoPago As String,
                                          empleado As DataRow,
                                          asistencia As AsistenciaPeriodo) As Decimal
        If tipoPago.Equals("Diario", StringComparison.OrdinalIgnoreCase) Then
            Return sueldo
        End If

        If empleado("modo_dias_nomina").ToString().Equals("DIAS_PERIODO", StringComparison.OrdinalIgnoreCase) Then
            ' The +1 makes the count inclusive, so Monday–Sunday is 7. An end date before the
            ' start gives 0 or less and falls back to 7.
            Dim diasPeriodo = CInt((dtpFin.Value.Date - dtpInicio.Value.Date).TotalDays) + 1
            If diasPeriodo <= 0 Then diasPeriodo = 7
            Return sueldo / diasPeriodo
        End If

        If tipoPago.Equals("Semanal", StringComparison.OrdinalIgnoreCase) Then
            Return sueldo / 6D
        End If

        Dim diasMes = asistencia.DiasTrabajados + asistencia.Faltas + asistencia.SinGoceSueldo
        If diasMes <= 0 Then diasMes = 30
        Return sueldo / diasMes
    End Function

    ''' <summary>
    ''' A concept whose description contains "puntual" is refused whenever there is any absence.
    ''' Otherwise only a NO_PAGAR_CONCEPTO rule with a field and operator can refuse a concept, and
    ''' it does so when its condition holds. A field missing from variables is compared as empty
    ''' text.
    ''' </summary>
    Private Function ReglaPermiteConcepto(concepto As DataRow,
                                          variables As Dictionary(Of String, Object)) As Boolean
        If concepto("descripcion").ToString().IndexOf("puntual", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
           ValorEntero(variables("faltas"), 0) > 0 Then
            Return False
        End If

        Dim campo = concepto("regla_campo").ToString()
        Dim operador = concepto("regla_operador").ToString()
        Dim valorRegla = concepto("regla_valor").ToString()
        Dim accion = concepto("regla_accion").ToString().ToUpperInvariant()

        If campo = "" OrElse operador = "" Then Return True

        If accion <> "NO_PAGAR_CONCEPTO" Then Return True

        Dim valorActual = If(variables.ContainsKey(campo), variables(campo), Nothing)
        Return Not EvaluarCondicion(valorActual, operador, valorRegla)
    End Function

    ''' <summary>
    ''' Compares as numbers when both sides parse as decimals. Otherwise, or for an operator the
    ''' numeric branch lacks, compares as text, where only = and &lt;&gt; are supported (ignoring
    ''' case) and every other operator is false. Examples: "3" &gt; "2" is true, and "Semanal" =
    ''' "semanal" is true.
    ''' </summary>
    Private Function EvaluarCondicion(valorActual As Object,
                                      operador As String,
                                      valorRegla As String) As Boolean
        Dim actualNumero As Decimal
        Dim reglaNumero As Decimal

        If Decimal.TryParse((If(valorActual, "")).ToString(), actualNumero) AndAlso
           Decimal.TryParse(valorRegla, reglaNumero) Then
            Select Case operador
                Case "="
                    Return actualNumero = reglaNumero
                Case "<>"
                    Return actualNumero <> reglaNumero
                Case ">"
                    Return actualNumero > reglaNumero
                Case ">="
                    Return actualNumero >= reglaNumero
                Case "<"
                    Return actualNumero < reglaNumero
                Case "<="
                    Return actualNumero <= reglaNumero
            End Select
        End If

        Dim actualTexto = (If(valorActual, "")).ToString()
        Select Case operador
            Case "="
                Return String.Equals(actualTexto, valorRegla, StringComparison.OrdinalIgnoreCase)
            Case "<>"
                Return Not String.Equals(actualTexto, valorRegla, StringComparison.OrdinalIgnoreCase)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' For FACTOR or DIAS calculation types with a positive factor, the amount is the captured
    ''' factor × factor when one was captured, or the value × factor. Otherwise PORCENTAJE takes
    ''' valor percent of the base salary, for example 10 on 1500 gives 150, and any other type
    ''' returns the value itself. Contains matches these keywords anywhere in tipo_calculo.
    ''' </summary>
    Private Function CalcularImporteConcepto(concepto As DataRow, sueldoBase As Decimal) As Decimal
        Dim valor = ValorConcepto(concepto)
        Dim factor = ValorDecimal(concepto("factor"))
        ' A captured factor counts only for concepts editable in pre-payroll. A NULL factor gives
        ' 0 and so has no effect.
        Dim capturaFactor = If(EsEditablePrenomina(concepto),
                               If(IsDBNull(concepto("captura_factor")), 0D, ValorDecimal(concepto("captura_factor"))),
                               0D)
        Dim tipoValor = concepto("tipo_valor").ToString().ToUpperInvariant()
        Dim tipoCalculo = concepto("tipo_calculo").ToString().ToUpperInvariant()

        If tipoCalculo.Contains("FACTOR") OrElse tipoCalculo.Contains("DIAS") Then
            If capturaFactor > 0D AndAlso factor > 0D Then Return capturaFactor * factor
            If factor > 0D Then Return valor * factor
        End If

        If tipoValor = "PORCENTAJE" Then
            Return sueldoBase * valor / 100D
        End If

        Return valor
    End Function

    ''' <summary>
    ''' Value precedence: for editable concepts, captura_valor, then valor_asignado, then valor.
    ''' Non-editable concepts never read captura_valor.
    ''' </summary>
    Private Function ValorConcepto(concepto As DataRow) As Decimal
        If Not EsEditablePrenomina(concepto) Then
            If Not IsDBNull(concepto("valor_asignado")) Then Return ValorDecimal(concepto("valor_asignado"))
            Return ValorDecimal(concepto("valor"))
        End If

        If Not IsDBNull(concepto("captura_valor")) Then Return ValorDecimal(concepto("captura_valor"))
        If Not IsDBNull(concepto("valor_asignado")) Then Return ValorDecimal(concepto("valor_asignado"))
        Return ValorDecimal(concepto("valor"))
    End Function

    Private Function EsEditablePrenomina(concepto As DataRow) As Boolean
        Return ValorBooleano(concepto("editable_prenomina"))
    End Function

    ''' <summary>
    ''' Returns 0 when a loan deferral for this employee is pending in memory or stored for this
    ''' period. Otherwise it sums each active loan's installment, capped at its remaining balance,
    ''' over loans tied to this period or to none. Example: balance 300 with installment 500 adds
    ''' 300. SUM yields NULL when no loan matches, and that result goes through ValorDecimal.
    ''' </summary>
    Private Function CalcularPrestamos(cn As MySqlConnection, idEmpleado As Integer, idPeriodo As Integer) As Decimal
        If _pendingPrestamoDeferrals.ContainsKey(idEmpleado) Then Return 0D
        If PrestamoDiferido(cn, idEmpleado, idPeriodo) Then Return 0D
        Dim q = "SELECT SUM(CASE WHEN saldo_pendiente < monto_descuento THEN saldo_pendiente ELSE monto_descuento END) " &
                "FROM prestamos_empleados " &
                "WHERE id_empleado_real=@idEmpleado AND estado='ACTIVO' AND saldo_pendiente > 0 " &
                "AND (id_periodo=@idPeriodo OR id_periodo IS NULL)"
        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@idPeriodo", MySqlDbType.Int32).Value = idPeriodo
            Return ValorDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    Private Sub AsegurarTablaPrestamosDiferidos(cn As MySqlConnection)
        AsegurarTabla(cn, "prenomina_prestamos_diferidos")
    End Sub

    ''' <summary>
    ''' A deferral counts only when it matches the employee, period id and exact period dates and
    ''' has activo=1.
    ''' </summary>
    Private Function PrestamoDiferido(cn As MySqlConnection, idEmpleado As Integer, idPeriodo As Integer) As Boolean
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM prenomina_prestamos_diferidos WHERE id_empleado_real=@empleado AND id_periodo=@periodo AND fecha_inicio=@inicio AND fecha_fin=@fin AND activo=1", cn)
            cmd.Parameters.Add("@empleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@periodo", MySqlDbType.Int32).Value = idPeriodo
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            Return ValorEntero(cmd.ExecuteScalar(), 0) > 0
        End Using
    End Function

    ''' <summary>
    ''' Creates the advances table first via AsegurarTablaAdelantos, then returns the employee's
    ''' unapplied active advances whose payroll dates match the period exactly, ordered by date then
    ''' id. Each amount keeps its id. A pending deferral returns an empty list.
    ''' </summary>
    Private Function CargarAdelantosDelPeriodo(cn As MySqlConnection, idEmpleado As Integer) As List(Of (IdAdelanto As Integer, Cantidad As Decimal))
        AsegurarTablaAdelantos(cn)
        Dim resultado As New List(Of (IdAdelanto As Integer, Cantidad As Decimal))
        If _pendingDeferrals.ContainsKey(idEmpleado) Then Return resultado

        Dim q = "SELECT id, cantidad FROM adelantos_empleados " &
            "WHERE id_empleado_real=@idEmpleado AND estado='ACTIVO' AND IFNULL(aplicado,0)=0 " &
            "AND fecha_nomina_inicio=@inicio AND fecha_nomina_fin=@fin ORDER BY fecha, id"
        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            Using r = cmd.ExecuteReader()
                While r.Read()
                    resultado.Add((ValorEntero(r("id"), 0), ValorDecimal(r("cantidad"))))
                End While
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Totals the same advances without checking _pendingDeferrals, so the figure ignores unsaved
    ''' deferrals. It relies on the table already existing.
    ''' </summary>
    Private Function ObtenerImporteAdelantosBruto(cn As MySqlConnection, idEmpleado As Integer) As Decimal
        Dim q = "SELECT SUM(cantidad) FROM adelantos_empleados WHERE id_empleado_real=@idEmpleado " &
            "AND estado='ACTIVO' AND IFNULL(aplicado,0)=0 AND fecha_nomina_inicio=@inicio AND fecha_nomina_fin=@fin"
        Using cmd As New MySqlCommand(q, cn)
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            Return ValorDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    Private Sub AsegurarTablaAdelantos(cn As MySqlConnection)
        AsegurarTabla(cn, "adelantos_empleados")
    End Sub
End Class
