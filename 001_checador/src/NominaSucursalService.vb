Imports MySql.Data.MySqlClient

Public Module NominaSucursalService

    Public Sub AsegurarConfiguracionRedondeo(cn As MySqlConnection)
        ' The defaults also fill existing rows: truncate, 0 decimals, worked days, 75%.
        modEsquemaBD.AsegurarColumnaSiFalta(cn, "sucursales", "modo_redondeo_nomina", "ALTER TABLE sucursales ADD COLUMN modo_redondeo_nomina VARCHAR(12) NOT NULL DEFAULT 'TRUNCAR'")
        modEsquemaBD.AsegurarColumnaSiFalta(cn, "sucursales", "decimales_nomina", "ALTER TABLE sucursales ADD COLUMN decimales_nomina INT NOT NULL DEFAULT 0")
        modEsquemaBD.AsegurarColumnaSiFalta(cn, "sucursales", "modo_dias_nomina", "ALTER TABLE sucursales ADD COLUMN modo_dias_nomina VARCHAR(20) NOT NULL DEFAULT 'DIAS_TRABAJADOS'")
        modEsquemaBD.AsegurarColumnaSiFalta(cn, "sucursales", "dias_minimos_asistidos_pct", "ALTER TABLE sucursales ADD COLUMN dias_minimos_asistidos_pct INT NOT NULL DEFAULT 75")
    End Sub

    ''' <summary>
    ''' Redondea o trunca un importe según el modo configurado
    ''' (modo_redondeo_nomina + decimales_nomina).
    ''' </summary>
    Public Function AjustarImporte(valor As Decimal, modo As String, decimales As Integer) As Decimal
        Dim d As Integer = Math.Max(0, Math.Min(4, decimales))
        ' Any other mode, including Nothing, truncates. Example 12.345 with 2 decimals: REDONDEAR
        ' gives 12.35 (ties away from zero), anything else gives 12.34. With -12.345, truncation
        ' gives -12.34 (toward zero).
        If String.Equals(modo, "REDONDEAR", StringComparison.OrdinalIgnoreCase) Then
            Return Decimal.Round(valor, d, MidpointRounding.AwayFromZero)
        End If
        ' d is at most 4, so the Double power of ten is exact.
        Dim potencia As Decimal = CDec(Math.Pow(10, d))
        Return Decimal.Truncate(valor * potencia) / potencia
    End Function

    ''' <summary>
    ''' Lee de golpe (tipo_periodo, dia_inicio_semana) de una sucursal,
    ''' el dato que necesita el código para cortar las prenóminas.
    ''' </summary>
    Public Function ObtenerConfiguracionPeriodo(cn As MySqlConnection, idSucursal As Integer) As (TipoPeriodo As String, DiaInicio As Integer)
        Try
            ' A NULL default period uses periodo 1. A missing periodos row or NULL description
            ' gives SEMANAL. An unknown branch or any error falls back to SEMANAL with start day
            ' 1.
            Using cmd As New MySqlCommand("SELECT UPPER(TRIM(IFNULL(p.descripcion,'SEMANAL'))), IFNULL(s.dia_inicio_semana,1) " &
                                          "FROM sucursales s LEFT JOIN periodos p ON p.id=IFNULL(s.id_periodo_default,1) WHERE s.id=@id", cn)
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idSucursal
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    If rd.Read() Then Return (rd.GetString(0), rd.GetInt32(1))
                End Using
            End Using
        Catch
        End Try
        Return ("SEMANAL", 1)
    End Function

    ''' <summary>
    ''' Devuelve el rango (inicio, fin) del periodo vigente que contiene
    ''' la fecha de referencia. Para cualquier otro valor sin ciclo se
    ''' degenera a (ref, ref).
    '''
    ''' SEMANAL     : semana que arranca en diaInicio y termina 6 días después.
    ''' CATORCENAL  : ciclo anclado a 2024-01-01 (lunes), 14 días.
    ''' QUINCENAL   : del 1..15 o del 16 al último del mes.
    ''' MENSUAL     : mes calendario completo.
    ''' </summary>
    Public Function PeriodoQueContiene(referencia As Date, tipoPeriodo As String, diaInicio As Integer) As (Inicio As Date, Fin As Date)
        Select Case tipoPeriodo.ToUpper().Trim()
            Case "SEMANAL"
                Dim ini As Date = variables.InicioDeSemanaPara(referencia, diaInicio)
                Return (ini, ini.AddDays(6))
            Case "CATORCENAL", "CATORCENA"
                Dim ancla As New Date(2024, 1, 1)
                ' Floor keeps dates before the anchor in their own cycle: one day before gives
                ' -1/14, floor -1, so the cycle starts 14 days before the anchor. Changing the
                ' anchor shifts every cycle.
                Dim periodos As Long = CLng(Math.Floor((referencia.Date - ancla).TotalDays / 14))
                Dim ini As Date = ancla.AddDays(periodos * 14)
                Return (ini, ini.AddDays(13))
            Case "QUINCENAL"
                ' The second half ends on the month's last day, so its length changes from month
                ' to month.
                If referencia.Day <= 15 Then
                    Return (New Date(referencia.Year, referencia.Month, 1), New Date(referencia.Year, referencia.Month, 15))
                Else
                    Return (New Date(referencia.Year, referencia.Month, 16),
                            New Date(referencia.Year, referencia.Month, Date.DaysInMonth(referencia.Year, referencia.Month)))
                End If
            Case "MENSUAL"
                Return (New Date(referencia.Year, referencia.Month, 1),
                        New Date(referencia.Year, referencia.Month, Date.DaysInMonth(referencia.Year, referencia.Month)))
            Case Else
                ' An unknown type gives a one-day period, so SiguientePeriodo advances one day at
                ' a time.
                Return (referencia.Date, referencia.Date)
        End Select
    End Function

    Public Function SiguientePeriodo(finPeriodoActual As Date, tipoPeriodo As String, diaInicio As Integer) As (Inicio As Date, Fin As Date)
        ' The next period is the one containing the day after the given end. This holds only when
        ' finPeriodoActual is a real period end.
        Return PeriodoQueContiene(finPeriodoActual.AddDays(1), tipoPeriodo, diaInicio)
    End Function

End Module
