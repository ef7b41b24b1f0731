Module modPeriodoNomina

    ''' <summary>
    ''' Ultimo dia con trabajo del periodo. El domingo solo cuenta como dia
    ''' laborable cuando la sucursal abre ese dia.
    ''' </summary>
    Friend Function UltimoDiaLaborable(inicio As Date, fin As Date, abreDomingo As Boolean) As Date

        ' An inverted range is returned unchanged.
        If abreDomingo OrElse fin < inicio Then Return fin

        Dim d As Date = fin
        ' Walks back from fin past Sundays. If the range holds only a Sunday, no day qualifies and
        ' fin is returned.
        While d >= inicio

            If d.DayOfWeek <> DayOfWeek.Sunday Then Return d
            d = d.AddDays(-1)

        End While

        Return fin

    End Function

    Friend Function PeriodoConcluido(inicio As Date, fin As Date, abreDomingo As Boolean, hoy As Date) As Boolean
        ' A period counts as concluded on its last working day itself. For example, a
        ' Monday-to-Sunday period at a branch closed on Sundays concludes on Saturday.
        Return UltimoDiaLaborable(inicio, fin, abreDomingo) <= hoy
    End Function

    ''' <summary>
    ''' Desde cuando se le paga a un empleado dentro del periodo. Se toma la
    ''' fecha de ingreso o la de reingreso (la mas reciente); la fecha de alta
    ''' solo sirve de respaldo cuando se permite. Si la primera checada es
    ''' anterior, manda la checada. Nunca regresa una fecha anterior al inicio
    ''' del periodo.
    ''' </summary>
    Friend Function InicioVigencia(inicioPeriodo As Date, fechaIngreso As Date?, fechaReingreso As Date?,
                                   fechaAlta As Date?, primeraChecada As Date?,
                                   permiteRespaldoAlta As Boolean) As Date

        ' Lo capturado manda. El reingreso solo se usa si es posterior al ingreso.
        Dim fecha As Date? = fechaIngreso
        If fechaReingreso.HasValue Then

            ' Only dates are compared. A re-entry on the same day as the hire date keeps the hire
            ' date.
            If Not fecha.HasValue OrElse fechaReingreso.Value.Date > fecha.Value.Date Then fecha = fechaReingreso

        End If

        ' Se usa el alta solo si no hay otra fecha y se permite el respaldo.
        If Not fecha.HasValue Then
            If permiteRespaldoAlta Then fecha = fechaAlta
        End If
        If Not fecha.HasValue Then Return inicioPeriodo

        Dim desde As Date = fecha.Value.Date

        If primeraChecada.HasValue Then
            ' A punch earlier than the captured date moves the start back to the day of that
            ' punch.
            If primeraChecada.Value.Date < desde Then desde = primeraChecada.Value.Date

        End If

        ' The start is clamped to the period, so earlier hire dates or punches never reach before
        ' inicioPeriodo.
        Return If(desde < inicioPeriodo, inicioPeriodo, desde)

    End Function

    ''' <summary>
    ''' Explicacion de por que termina antes del domingo cuando la sucursal
    ''' no abre en domingo. Cadena vacia cuando no hay cierre anticipado.
    ''' </summary>
    Friend Function MotivoCierreAnticipado(inicio As Date, fin As Date, abreDomingo As Boolean, hoy As Date) As String
        ' The message applies only between the last working day and fin. Once fin has passed, or
        ' before the last working day, this returns an empty string.
        If fin.Date < hoy.Date OrElse Not PeriodoConcluido(inicio, fin, abreDomingo, hoy) Then Return ""
        Return "El periodo termina el " & fin.ToString("dd/MM/yyyy") &
               ", pero esta sucursal no abre en domingo: su ultimo dia con trabajo fue el " &
               UltimoDiaLaborable(inicio, fin, abreDomingo).ToString("dd/MM/yyyy") & "."
    End Function

    ''' <summary>
    ''' Falta de coincidencia entre las fechas capturadas y el periodo de
    ''' la sucursal. Solo se revisan los tipos de periodo conocidos. Vacia
    ''' cuando coinciden o el tipo no se conoce.
    ''' </summary>
    Friend Function MotivoRangoInvalido(tipoPeriodo As String, diaInicio As Integer,
                                        inicio As Date, fin As Date) As String
        Select Case tipoPeriodo.ToUpper().Trim()
            Case "SEMANAL", "CATORCENAL", "CATORCENA", "QUINCENAL", "MENSUAL", "DIARIO"
            Case Else
                Return ""
        End Select

        Dim periodo = NominaSucursalService.PeriodoQueContiene(inicio.Date, tipoPeriodo, diaInicio)
        ' Both ends must match the computed period exactly, with time of day ignored.
        If periodo.Item1 = inicio.Date AndAlso periodo.Item2 = fin.Date Then Return ""
        Return "Un periodo " & tipoPeriodo.Trim().ToLower() & " que incluye el " & inicio.ToString("dd/MM/yyyy") &
               " va del " & periodo.Item1.ToString("dd/MM/yyyy") &
               " al " & periodo.Item2.ToString("dd/MM/yyyy") &
               ", y esta captura va del " & inicio.ToString("dd/MM/yyyy") &
               " al " & fin.ToString("dd/MM/yyyy") & "."
    End Function

    ''' <summary>
    ''' El tipo de nomina que se cierra debe ser el que paga la sucursal.
    ''' Vacia cuando coinciden.
    ''' </summary>
    Friend Function MotivoTipoDistinto(tipoElegido As String, tipoSucursal As String) As String
        ' The comparison ignores surrounding spaces and letter case.
        If String.Equals(tipoElegido.Trim(), tipoSucursal.Trim(), StringComparison.OrdinalIgnoreCase) Then Return ""
        Return "Esta sucursal paga nomina " & tipoSucursal.Trim().ToLower() &
               " y estas cerrando una " & tipoElegido.Trim().ToLower() & "."
    End Function

End Module
