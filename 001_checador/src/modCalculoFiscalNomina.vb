Imports MySql.Data.MySqlClient

Module modCalculoFiscalNomina

    ' ============================================================================
    ' --------------------------- Resultado del calculo ---------------------------
    ' Contiene TODO lo que el Modulo Timbrado necesita, ya capturado y calculado:
    ' percepciones (gravado/exento separados), deducciones, lo ya causado de ISR y
    ' Subsidio, el SBC usado y el IMSS obrero retenido. Despues de esto el timbrado
    ' ya solo traduce a XML y manda al PAC -- todo el resto del trabajo fiscal
    ' calculable vive aqui.
    Public Class LineaFiscal
        Public Property Codigo As String ' clave catalogo SAT (c_TipoPercepcion / c_TipoDeduccion)
        Public Property Descripcion As String
        Public Property Importe As Decimal
        ' Subsidio causado que se reporta solo como informativo en el OtroPago 002.
        ' Nothing para cualquier otra linea.
        Public Property SubsidioCausadoInformativo As Decimal?
        ' Solo se llena para percepciones (Tipo P). ImporteGravado+ImporteExento = Importe
        Public Property ImporteGravado As Decimal
        Public Property ImporteExento As Decimal

        ' ============================================================================
        ' --- Bloque HorasExtra del XSD (complemento de Nomina), solo a nivel concepto
        ' El dato viaja con la misma linea fiscal que el resto del calculo y el timbrado
        ' solo lo lee directo del objeto. Nothing para cualquier linea que no sea una
        ' hora extra. Las prenominas cerradas antes de la v3.25 no guardaban este desglose.
        Public Property HorasExtra As Decimal?
        Public Property DiasHorasExtra As Integer?
        Public Property TipoHorasSat As String
    End Class

    ''' <summary>
    ''' Exitoso turns True only after every step has succeeded. Errores holds every reason it stayed
    ''' False.
    ''' </summary>
    Public Class ResultadoCalculoFiscal
        Public Property Exitoso As Boolean = False
        Public Property Errores As New List(Of String)()

        ' Periodo de la nomina, listo para el bloque del XML y para el SBC/UMA vigentes
        Public Property PeriodicidadSat As String ' periodicidad de las tablas ISR (SEMANAL / QUINCENAL)
        Public Property DiasPeriodo As Integer
        Public Property FechaPago As Date

        ' Bloque de percepciones (sueldo base + lo demas mapeado)
        Public Property PercepcionSueldoBase As Decimal
        Public ReadOnly Property TotalPercepciones As Decimal
            Get
                Return PercepcionSueldoBase + Percepciones.Sum(Function(l) l.Importe)
            End Get
        End Property
        ''' <summary>
        ''' The base salary counts as fully taxable and never as exempt. Because each earning line
        ''' keeps ImporteGravado + ImporteExento = Importe, TotalPercepciones equals
        ''' TotalPercepcionesGravado + TotalPercepcionesExento.
        ''' </summary>
        Public ReadOnly Property TotalPercepcionesGravado As Decimal
            Get
                Return PercepcionSueldoBase + Percepciones.Sum(Function(l) l.ImporteGravado)
            End Get
        End Property
        Public ReadOnly Property TotalPercepcionesExento As Decimal
            Get
                Return Percepciones.Sum(Function(l) l.ImporteExento)
            End Get
        End Property
        Public Property Percepciones As New List(Of LineaFiscal)()

        ' Deducciones (ISR reportado si se retiene, seguridad social obligatorio, demas mapeadas)
        Public Property Deducciones As New List(Of LineaFiscal)()
        Public ReadOnly Property TotalDeducciones As Decimal
            Get
                Return Deducciones.Sum(Function(l) l.Importe)
            End Get
        End Property

        ' Otros pagos (Subsidio para el Empleo cuando aplica)
        Public Property OtrosPagos As New List(Of LineaFiscal)()
        Public ReadOnly Property TotalOtrosPagos As Decimal
            Get
                Return OtrosPagos.Sum(Function(l) l.Importe)
            End Get
        End Property

        ' ISR y Subsidio causado (el ISR causado del periodo se calcula SOBRE el ingreso
        ' gravado; el Subsidio se calcula aparte). ISR menos Subsidio se RETIENE al
        ' trabajador y se reporta como deduccion Tipo 002; si el Subsidio supera al ISR,
        ' NO se retiene ISR (queda en cero).
        Public Property IsrCausado As Decimal
        Public Property Subsidio As Decimal
        Public Property IsrRetenido As Decimal
        ' True cuando el ingreso gravado diario no excede el salario minimo vigente y no
        ' hubo percepciones exentas: no se retiene ISR, no se descuenta IMSS obrero y el
        ' subsidio se reporta solo como informativo.
        Public Property SalarioMinimoSinRetencion As Boolean
        Public Property SubsidioEntregado As Decimal

        ' SBC vigente (se captura, no se deriva del sueldo) y la contribucion IMSS
        ' obrera derivada de esa base.
        Public Property SbcUsado As Decimal
        Public Property DiasCotizadosImss As Integer
        Public Property ImssObrero As Decimal
    End Class

    ' Lo minimo que el calculo necesita saber del mapeo fiscal de un concepto.
    Private Class MapeoConcepto
        Public Property Tratamiento As String
        Public Property CatalogoSat As String
        Public Property CodigoSat As String
        Public Property DescripcionSat As String
        ''' <summary>
        ''' A null otorgado_forma_general column also reads as True. Only an explicit zero marks the
        ''' concept as not granted in a general way.
        ''' </summary>
        Public Property OtorgadoFormaGeneral As Boolean = True
    End Class

    ' Lo minimo que el calculo necesita saber de la regla de exencion de una clave SAT
    ' vigente en una fecha dada.
    Private Class ReglaExencion
        Public Property ClaveSat As String
        Public Property TipoRegla As String
        Public Property PorcentajeExento As Decimal?
        Public Property VecesUmaDiaria As Decimal?
        Public Property PeriodoTope As String
        Public Property RequiereFormaGeneral As Boolean
        Public Property Fundamento As String
    End Class

    ' Exento ya asignado en la corrida actual, por clave SAT con tope anual o semanal.
    Private exentoEnCorrida As New Dictionary(Of String, Decimal)()

    ' ============================================================================
    ' Punto de entrada del Modulo Calculo. La prenomina ya trae todos los montos,
    ' origenes y descripciones de cada concepto, guardados en el snapshot del cierre.
    ' Este modulo lee ese snapshot YA CERRADO, contra el mapeo fiscal, y devuelve el
    ' resultado listo.
    Public Function CalcularParaTimbrar(cn As MySqlConnection, idPrenomina As Integer, idEmpleadoReal As Integer) As ResultadoCalculoFiscal
        ' Returns at the first fatal error with Exitoso left False, so callers must check Exitoso.
        ' The fields filled up to that point are not a usable calculation.
        Dim resultado As New ResultadoCalculoFiscal()
        exentoEnCorrida.Clear()

        ' --- Periodo de la nomina, de la cabecera de la prenomina ---
        Dim fechaInicio As Date
        Dim fechaFin As Date
        Dim estadoNomina As String = ""
        Using cmd As New MySqlCommand("SELECT fecha_inicio, fecha_fin, estado FROM prenominas WHERE id=@id", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrenomina
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then
                    resultado.Errores.Add("No existe la prenómina " & idPrenomina & ".")
                    Return resultado
                End If
                fechaInicio = rd.GetDateTime("fecha_inicio")
                fechaFin = rd.GetDateTime("fecha_fin")
                estadoNomina = rd.GetString("estado")
            End Using
        End Using

        ' Red de seguridad: solo se timbra una prenomina CERRADA, cuyo snapshot ya no
        ' cambia. Se valida aqui, a la hora exacta de arranque.
        If Not estadoNomina.Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
            resultado.Errores.Add("La prenómina " & idPrenomina & " no está CERRADA (estado actual: " & estadoNomina & "). Solo se puede timbrar una nómina ya cerrada.")
            Return resultado
        End If

        ' The end of the period is the payment date. Every effective-date lookup below (ISR,
        ' subsidy, UMA, minimum wage, SBC, IMSS rates, exemptions) is resolved against it.
        resultado.FechaPago = fechaFin
        ' Both ends of the period count as days. For example, the 1st to the 15th gives a
        ' difference of 14, plus 1, for 15 days.
        resultado.DiasPeriodo = CInt((fechaFin - fechaInicio).TotalDays) + 1

        ' --- Sueldo base y tipo de pago del empleado, del detalle de la prenomina ---
        Dim sueldoBase As Decimal = 0
        Dim tipoPago As String = ""
        Dim diasTrabajados As Integer = 0
        Using cmd As New MySqlCommand("SELECT sueldo_base, tipo_pago, dias_trabajados FROM prenomina_detalle WHERE id_prenomina=@idP AND id_empleado_real=@idE", cn)
            cmd.Parameters.Add("@idP", MySqlDbType.Int32).Value = idPrenomina
            cmd.Parameters.Add("@idE", MySqlDbType.Int32).Value = idEmpleadoReal
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then
                    resultado.Errores.Add("El empleado " & idEmpleadoReal & " no tiene detalle en la prenómina " & idPrenomina & ".")
                    Return resultado
                End If
                sueldoBase = rd.GetDecimal("sueldo_base")
                tipoPago = rd.GetString("tipo_pago")
                diasTrabajados = rd.GetInt32("dias_trabajados")
            End Using
        End Using

        ' Only Semanal and Quincenal map. The returned text must match the periodicidad column of
        ' the ISR tables exactly, or CalcularIsr finds no row.
        Dim periodicidad = PeriodicidadSatDe(tipoPago)
        If periodicidad Is Nothing Then
            resultado.Errores.Add("Periodicidad de nómina '" & tipoPago & "' no soportada todavía por el Módulo Fiscal (por ahora solo Semanal y Quincenal, a petición del usuario).")
            Return resultado
        End If
        resultado.PeriodicidadSat = periodicidad
        resultado.PercepcionSueldoBase = sueldoBase
        resultado.DiasCotizadosImss = diasTrabajados

        ' --- Conceptos de la prenomina, contra el mapeo fiscal ---
        Dim conceptos As New List(Of (IdConcepto As Integer, Nombre As String, Tipo As String, Origen As String, Importe As Decimal, HorasExtra As Decimal?, DiasHorasExtra As Integer?, TipoHorasSat As String))
        ' Each employee's rows come from the closed snapshot. Amounts are taken exactly as stored,
        ' including negatives.
        Using cmd As New MySqlCommand("SELECT id_concepto_nomina, concepto, tipo, origen, importe, horas_extra, dias_horas_extra, tipo_horas_sat FROM prenomina_detalle_conceptos WHERE id_prenomina=@idP AND id_empleado_real=@idE", cn)
            cmd.Parameters.Add("@idP", MySqlDbType.Int32).Value = idPrenomina
            cmd.Parameters.Add("@idE", MySqlDbType.Int32).Value = idEmpleadoReal
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    conceptos.Add((
                        rd.GetInt32("id_concepto_nomina"),
                        rd.GetString("concepto"),
                        rd.GetString("tipo"),
                        If(rd.IsDBNull(rd.GetOrdinal("origen")), "", rd.GetString("origen")),
                        rd.GetDecimal("importe"),
                        If(Not rd.IsDBNull(rd.GetOrdinal("horas_extra")), CType(rd.GetDecimal("horas_extra"), Decimal?), CType(Nothing, Decimal?)),
                        If(Not rd.IsDBNull(rd.GetOrdinal("dias_horas_extra")), CType(rd.GetInt32("dias_horas_extra"), Integer?), CType(Nothing, Integer?)),
                        If(rd.IsDBNull(rd.GetOrdinal("tipo_horas_sat")), Nothing, rd.GetString("tipo_horas_sat"))
                    ))
                End While
            End Using
        End Using

        ' INFO and zero-amount concepts are skipped before the mapping lookup, so they never need
        ' a fiscal mapping. Negative amounts do need one.
        For Each c In conceptos
            ' Los conceptos INFO son solo informativos y no forman parte del calculo fiscal.
            If c.Tipo.Equals("INFO", StringComparison.OrdinalIgnoreCase) Then Continue For
            ' Importes en cero no se timbran.
            If c.Importe = 0 Then Continue For

            Dim mapeo = ObtenerMapeo(cn, c.IdConcepto, c.Origen, c.Nombre)
            ' NO_TIMBRAR is treated the same as a missing mapping. The concept blocks stamping
            ' until it gets a real treatment.
            If mapeo Is Nothing OrElse mapeo.Tratamiento = "NO_TIMBRAR" Then
                resultado.Errores.Add("Concepto sin mapeo fiscal: '" & c.Nombre & "' (origen: " & c.Origen & ", importe: " & c.Importe.ToString("C2") & "). Debe configurarse en nomina_fiscal_conceptos_mapeo antes de poder timbrar a este empleado.")
                Continue For
            End If

            Select Case mapeo.Tratamiento
                Case "PERCEPCION_SAT"
                    ' --- Exencion SAT ---
                    Dim gravado As Decimal, exento As Decimal
                    If Not AplicarExencion(cn, mapeo, c.Nombre, c.Importe, idEmpleadoReal, resultado.FechaPago, resultado.DiasPeriodo, gravado, exento, resultado.Errores) Then
                        ' El error ya se anoto; no se registra la percepcion (no hay calculo
                        ' honesto posible sin la regla del SAT en mano), y se sigue buscando
                        ' errores en los demas conceptos.
                        Continue For
                    End If

                    ' --- Las horas extra (clave 019) exigen su desglose de horas y dias ---
                    If mapeo.CodigoSat = "019" Then
                        ' This check runs after the exemption so that exemption errors are
                        ' reported first. An overtime line with no hours, or with zero or negative
                        ' hours, is dropped and blocks stamping.
                        If Not c.HorasExtra.HasValue OrElse c.HorasExtra.Value <= 0 Then
                            resultado.Errores.Add("El concepto '" & c.Nombre & "' es horas extra (clave SAT 019) pero la prenómina no trae el desglose de horas y días que exige el complemento de Nómina. Las prenóminas cerradas ANTES de la v3.25 no lo guardaban: hay que recalcular y volver a cerrar esa prenómina para poder timbrarla.")
                            Continue For
                        End If
                    End If

                    ' La percepcion lleva su gravado/exento y, si es hora extra, su desglose.
                    resultado.Percepciones.Add(New LineaFiscal() With {.Codigo = mapeo.CodigoSat, .Descripcion = mapeo.DescripcionSat, .Importe = c.Importe, .ImporteGravado = gravado, .ImporteExento = exento, .HorasExtra = c.HorasExtra, .DiasHorasExtra = c.DiasHorasExtra, .TipoHorasSat = c.TipoHorasSat})

                Case "DEDUCCION_SAT"
                    resultado.Deducciones.Add(New LineaFiscal() With {.Codigo = mapeo.CodigoSat, .Descripcion = mapeo.DescripcionSat, .Importe = c.Importe})
                ' The adjustment lowers the base salary. The base salary is always fully taxable,
                ' so the adjustment also lowers taxable income. For example, a base of 2,000.00
                ' with a 200.00 adjustment leaves 1,800.00.
                Case "AJUSTA_PERCEPCION_BASE"
                    ' Se resta del sueldo base percibido.
                    resultado.PercepcionSueldoBase -= c.Importe
                Case Else
                    resultado.Errores.Add("Tratamiento fiscal desconocido '" & mapeo.Tratamiento & "' para el concepto '" & c.Nombre & "'.")
            End Select
        Next

        ' Every concept is checked before stopping, so one run lists all mapping and exemption
        ' problems at once. ISR is never computed on an incomplete set of earnings.
        If resultado.Errores.Count > 0 Then Return resultado

        ' --- ISR y SUBSIDIO sobre el ingreso GRAVADO TOTAL del periodo ---
        Dim ingresoGravado = resultado.TotalPercepcionesGravado

        ' ISR is computed on base salary plus the taxable part of each earning. Exempt parts never
        ' enter the table lookup.
        Dim isrCausado = CalcularIsr(cn, resultado.PeriodicidadSat, ingresoGravado, resultado.FechaPago)
        If Not isrCausado.HasValue Then
            resultado.Errores.Add("No hay tabla ISR vigente para periodicidad " & resultado.PeriodicidadSat & " en la fecha " & resultado.FechaPago.ToString("yyyy-MM-dd") & ".")
            Return resultado
        End If
        resultado.IsrCausado = isrCausado.Value

        ' The subsidy uses the same taxable income and the full calendar days of the period, not
        ' the days worked.
        Dim subsidioCausado = CalcularSubsidio(cn, ingresoGravado, resultado.DiasPeriodo, resultado.FechaPago)
        If Not subsidioCausado.HasValue Then
            resultado.Errores.Add("No hay configuración de Subsidio para el Empleo ni valor de UMA vigente en la fecha " & resultado.FechaPago.ToString("yyyy-MM-dd") & ".")
            Return resultado
        End If
        resultado.Subsidio = subsidioCausado.Value

        ' Trecho del salario minimo: si el ingreso gravado diario no excede el salario
        ' minimo vigente y no hubo percepciones exentas, se retiene cero de ISR, no se
        ' entrega subsidio y solo se reporta el subsidio causado como informativo.
        Dim salarioMinimoVigente = ObtenerSalarioMinimoVigente(cn, resultado.FechaPago)
        ' The minimum-wage case needs three things: a minimum wage on file, a nonzero period, and
        ' no exempt amount at all (total earnings equal taxable earnings). With no minimum-wage
        ' row it never applies. Example: 1,750.00 taxable over 7 days gives 250.00 per day, which
        ' qualifies only if the daily minimum is 250.00 or more.
        Dim esTrecho = salarioMinimoVigente.HasValue AndAlso
                       resultado.DiasPeriodo > 0 AndAlso
                       Math.Round(ingresoGravado / resultado.DiasPeriodo, 2) <= salarioMinimoVigente.Value AndAlso
                       resultado.TotalPercepciones = ingresoGravado
        If esTrecho Then
            resultado.SalarioMinimoSinRetencion = True
            resultado.IsrRetenido = 0
            resultado.SubsidioEntregado = 0
            If resultado.Subsidio > 0 Then
                ' In the minimum-wage case the subsidy line has Importe 0 and carries the earned
                ' subsidy only in SubsidioCausadoInformativo. The later subsidy block is skipped
                ' for this case, so only one 002 line is added. With zero subsidy no line is
                ' added.
                resultado.OtrosPagos.Add(New LineaFiscal() With {
                    .Codigo = "002",
                    .Descripcion = "Subsidio para el empleo (efectivamente entregado al trabajador).",
                    .Importe = 0,
                    .SubsidioCausadoInformativo = resultado.Subsidio
                })
            End If
        ElseIf resultado.Subsidio > resultado.IsrCausado Then
            ' Subsidio supera al ISR causado: no se retiene ISR y el excedente queda como
            ' subsidio entregado.
            resultado.IsrRetenido = 0
            ' Example: ISR 120.00 and subsidy 150.00 give 0 withheld and 30.00 delivered.
            resultado.SubsidioEntregado = resultado.Subsidio - resultado.IsrCausado
        Else
            ' Caso normal (subsidio no cubre todo el ISR): se retiene la diferencia al
            ' trabajador.
            resultado.IsrRetenido = resultado.IsrCausado - resultado.Subsidio
            ' Example: ISR 300.00 and subsidy 150.00 give 150.00 withheld. When they are equal,
            ' nothing is withheld and nothing is delivered.
            resultado.SubsidioEntregado = 0
        End If
        ' Lo que realmente se le retiene de ISR al trabajador va como deduccion 002.
        If resultado.IsrRetenido > 0 Then
            ' The 002 deduction is added only when something is actually withheld. A zero ISR
            ' never appears as a deduction line.
            resultado.Deducciones.Add(New LineaFiscal() With {.Codigo = "002", .Descripcion = "ISR", .Importe = resultado.IsrRetenido})
        End If
        ' Subsidio para el empleo del periodo, fuera del trecho del salario minimo (el
        ' trecho ya se reporto antes, en otro pago 002).
        If resultado.Subsidio > 0 AndAlso Not esTrecho Then
            ' This line carries the subsidy actually delivered, SubsidioEntregado, and the earned
            ' subsidy as SubsidioCausadoInformativo.
            resultado.OtrosPagos.Add(New LineaFiscal() With {
                .Codigo = "002",
                .Descripcion = "Subsidio para el empleo (efectivamente entregado al trabajador).",
                .Importe = resultado.SubsidioEntregado,
                .SubsidioCausadoInformativo = resultado.Subsidio
            })
        End If

        ' --- SBC vigente del empleado + cuotas IMSS obreras ---
        Dim sbc = ObtenerSbcVigente(cn, idEmpleadoReal, resultado.FechaPago)
        ' The SBC is required even in the minimum-wage case, where the IMSS amount ends up zero.
        If Not sbc.HasValue Then
            resultado.Errores.Add("Falta capturar el SBC (Salario Base de Cotización) del empleado " & idEmpleadoReal & " en nomina_fiscal_sbc_historico antes de poder timbrar (no se deriva del sueldo).")
            Return resultado
        End If
        resultado.SbcUsado = sbc.Value

        ' IMSS uses the days worked, not the calendar days of the period. Missing rates or a
        ' missing UMA still fail the calculation in the minimum-wage case, even though the amount
        ' is then zeroed.
        Dim imssObrero = CalcularImssObrero(cn, sbc.Value, diasTrabajados, resultado.FechaPago)
        If Not imssObrero.HasValue Then
            resultado.Errores.Add("No hay tasas IMSS ni valor de UMA vigente en la fecha " & resultado.FechaPago.ToString("yyyy-MM-dd") & ".")
            Return resultado
        End If
        ' En el trecho del salario minimo no se descuenta IMSS obrero al trabajador.
        resultado.ImssObrero = If(esTrecho, 0, imssObrero.Value)
        ' The 001 deduction is added only for a positive amount.
        If resultado.ImssObrero > 0 Then
            resultado.Deducciones.Add(New LineaFiscal() With {.Codigo = "001", .Descripcion = "Seguridad social", .Importe = resultado.ImssObrero})
        End If

        resultado.Exitoso = True
        Return resultado
    End Function

    ' Periodicidad capturada en la prenomina a la periodicidad de las tablas ISR. Por
    ' ahora solo Semanal y Quincenal, a peticion del usuario.
    Private Function PeriodicidadSatDe(tipoPago As String) As String
        If tipoPago.Equals("Semanal", StringComparison.OrdinalIgnoreCase) Then Return "SEMANAL"
        If tipoPago.Equals("Quincenal", StringComparison.OrdinalIgnoreCase) Then Return "QUINCENAL"
        Return Nothing
    End Function

    ' --------------------------- Mapeo fiscal por concepto ---------------------------
    ' La prenomina YA trae un origen y un nombre por concepto; el origen_especial y el
    ' concepto_especial de la tabla fiscal son la llave, alineada con esos mismos
    ' valores, SOLO para los casos especiales que no traen id_concepto_nomina.
    Private Function ObtenerMapeo(cn As MySqlConnection, idConcepto As Integer, origen As String, nombreConcepto As String) As MapeoConcepto
        Dim sql As String
        ' Concepts with a positive id are matched by id alone. Concepts without one are matched by
        ' origin and name, which must equal origen_especial and concepto_especial exactly as the
        ' snapshot stores them.
        If idConcepto > 0 Then
            sql = "SELECT tratamiento, catalogo_sat, codigo_sat, descripcion_sat, otorgado_forma_general FROM nomina_fiscal_conceptos_mapeo WHERE id_concepto_nomina=@idConcepto AND activo=1 LIMIT 1"
        Else
            sql = "SELECT tratamiento, catalogo_sat, codigo_sat, descripcion_sat, otorgado_forma_general FROM nomina_fiscal_conceptos_mapeo WHERE origen_especial=@origen AND concepto_especial=@concepto AND activo=1 LIMIT 1"
        End If
        Using cmd As New MySqlCommand(sql, cn)
            If idConcepto > 0 Then
                cmd.Parameters.Add("@idConcepto", MySqlDbType.Int32).Value = idConcepto
            Else
                cmd.Parameters.Add("@origen", MySqlDbType.VarString).Value = origen
                cmd.Parameters.Add("@concepto", MySqlDbType.VarString).Value = nombreConcepto
            End If
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                ' With no SAT description, the line is stamped with the concept's own name.
                Return New MapeoConcepto() With {
                    .Tratamiento = rd.GetString("tratamiento"),
                    .CatalogoSat = If(rd.IsDBNull(rd.GetOrdinal("catalogo_sat")), Nothing, rd.GetString("catalogo_sat")),
                    .CodigoSat = If(rd.IsDBNull(rd.GetOrdinal("codigo_sat")), Nothing, rd.GetString("codigo_sat")),
                    .DescripcionSat = If(rd.IsDBNull(rd.GetOrdinal("descripcion_sat")), nombreConcepto, rd.GetString("descripcion_sat")),
                    .OtorgadoFormaGeneral = rd.IsDBNull(rd.GetOrdinal("otorgado_forma_general")) OrElse rd.GetInt32("otorgado_forma_general") <> 0
                }
            End Using
        End Using
    End Function

    ' --------------------------- Exencion SAT por clave ---------------------------
    ' Devuelve False y anota al menos un error concreto si la regla de exencion de la
    ' clave no existe en la tabla (nunca se inventa), no se puede calcular o esta
    ' incompleta.
    Private Function AplicarExencion(cn As MySqlConnection, mapeo As MapeoConcepto, nombreConcepto As String, importe As Decimal, idEmpleadoReal As Integer, fechaPago As Date, diasPeriodo As Integer, ByRef gravado As Decimal, ByRef exento As Decimal, errores As List(Of String)) As Boolean
        ' Defaults to fully taxable. SIN_EXENCION and the not-granted-generally case return here
        ' without touching these values. On a False return the values must not be used.
        gravado = importe
        exento = 0

        ' A blank SAT code finds no rule and fails here, so a PERCEPCION_SAT mapping with no code
        ' cannot be stamped.
        Dim regla = ObtenerReglaExencion(cn, mapeo.CodigoSat, fechaPago)
        If regla Is Nothing Then
            errores.Add("No hay regla de exención vigente para la clave SAT " & mapeo.CodigoSat & " ('" & nombreConcepto & "') en la fecha " & fechaPago.ToString("yyyy-MM-dd") & ". Debe existir en nomina_fiscal_exenciones antes de timbrar.")
            Return False
        End If

        Select Case regla.TipoRegla
            Case "SIN_EXENCION"
                Return True

            Case "EXENTO_TOTAL"
                gravado = 0
                exento = importe
                Return True

            Case "REQUIERE_REVISION"
                errores.Add("La clave SAT " & regla.ClaveSat & " ('" & nombreConcepto & "') tiene una exención que depende de condiciones que el sistema no puede verificar por su cuenta (" & regla.Fundamento & "). Debe resolverse con el contador y registrarse una regla explícita antes de timbrar este concepto.")
                Return False

            Case "TOPE_UMA", "PORCENTAJE_TOPE_UMA"
                If regla.RequiereFormaGeneral AndAlso Not mapeo.OtorgadoFormaGeneral Then
                    ' Concepto no otorgado en forma general: sin exencion, todo gravado.
                    Return True
                End If

                Dim umaDiaria = ObtenerUmaDiariaVigente(cn, fechaPago)
                If Not umaDiaria.HasValue Then
                    errores.Add("No hay valor de UMA vigente en la fecha " & fechaPago.ToString("yyyy-MM-dd") & ", necesario para el tope de exención de la clave " & regla.ClaveSat & ".")
                    Return False
                End If

                If Not regla.VecesUmaDiaria.HasValue Then
                    errores.Add("La regla de exención de la clave " & regla.ClaveSat & " es de tipo " & regla.TipoRegla & " pero no tiene tope en UMA capturado.")
                    Return False
                End If

                ' TOPE_UMA exempts up to the whole amount, subject only to the cap.
                Dim baseExenta As Decimal = importe
                If regla.TipoRegla = "PORCENTAJE_TOPE_UMA" Then
                    If Not regla.PorcentajeExento.HasValue Then
                        errores.Add("La regla de la clave " & regla.ClaveSat & " no tiene porcentaje exento capturado.")
                        Return False
                    End If
                    ' Example: 1,000.00 at 50 percent gives an exemptible base of 500.00 before
                    ' the cap.
                    baseExenta = Math.Round(importe * regla.PorcentajeExento.Value / 100, 2)
                End If

                Dim topeExento As Decimal
                Dim enCorrida As Decimal = 0
                exentoEnCorrida.TryGetValue(regla.ClaveSat, enCorrida)
                Select Case regla.PeriodoTope
                    Case "ANUAL"
                        ' Tope anual: descontando lo ya consumido en los timbres previos
                        ' ligados a esta misma clave en el ejercicio (nomina_fiscal_exencion_consumo).
                        Dim topeAnual = Math.Round(regla.VecesUmaDiaria.Value * umaDiaria.Value, 2)
                        ' Only stamps in TIMBRADO state count from the database; earlier lines of
                        ' this same run are taken from exentoEnCorrida. This run reaches the
                        ' database only when RegistrarConsumoExencion records it after stamping, so
                        ' that step must follow each stamp or later runs will see cap room that is
                        ' already used.
                        Dim yaConsumido = ObtenerExencionConsumida(cn, idEmpleadoReal, fechaPago.Year, regla.ClaveSat)
                        topeExento = Math.Max(0, topeAnual - yaConsumido - enCorrida)
                    Case "SEMANAL"
                        ' Example: a 15-day period is 2.142857 weeks. With 5 UMA and a daily UMA
                        ' of 100.00, the cap is 1,071.43.
                        Dim semanas = diasPeriodo / 7D
                        topeExento = Math.Max(0, Math.Round(regla.VecesUmaDiaria.Value * umaDiaria.Value * semanas, 2) - enCorrida)
                    Case "POR_EVENTO"
                        ' Tope por evento (cada domingo laborado) - no hay dato en la prenomina para calcular
                        errores.Add("La clave SAT " & regla.ClaveSat & " ('" & nombreConcepto & "') tiene un tope por evento (" & regla.Fundamento & "): la exención es por cada domingo efectivamente laborado, dato que la prenómina no desglosa hoy. No se puede calcular sin ese dato.")
                        Return False
                    Case Else
                        errores.Add("Periodo de tope desconocido '" & regla.PeriodoTope & "' en la regla de la clave " & regla.ClaveSat & ".")
                        Return False
                End Select

                ' Example: base 500.00 and remaining cap 300.00 give 300.00 exempt and 700.00
                ' taxable out of 1,000.00. A negative amount makes the base negative, so exempt is
                ' floored at zero and taxable carries the whole amount.
                exento = Math.Min(baseExenta, topeExento)
                If exento < 0 Then exento = 0
                gravado = importe - exento
                exentoEnCorrida(regla.ClaveSat) = enCorrida + exento
                Return True

            Case Else
                errores.Add("Tipo de regla de exención desconocido '" & regla.TipoRegla & "' para la clave " & regla.ClaveSat & ".")
                Return False
        End Select
    End Function

    ''' <summary>
    ''' When effective ranges overlap, the active rule with the latest start date wins. A null
    ''' vigente_hasta means the rule is still in effect, and the end date is inclusive.
    ''' </summary>
    Private Function ObtenerReglaExencion(cn As MySqlConnection, claveSat As String, fecha As Date) As ReglaExencion
        If String.IsNullOrWhiteSpace(claveSat) Then Return Nothing
        Using cmd As New MySqlCommand("SELECT clave_sat, tipo_regla, porcentaje_exento, veces_uma_diaria, periodo_tope, requiere_forma_general, fundamento FROM nomina_fiscal_exenciones " &
            "WHERE clave_sat=@clave AND activo=1 AND vigente_desde <= @fecha AND (vigente_hasta IS NULL OR vigente_hasta >= @fecha) " &
            "ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@clave", MySqlDbType.VarString).Value = claveSat
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                Return New ReglaExencion() With {
                    .ClaveSat = rd.GetString("clave_sat"),
                    .TipoRegla = rd.GetString("tipo_regla"),
                    .PorcentajeExento = If(rd.IsDBNull(rd.GetOrdinal("porcentaje_exento")), CType(Nothing, Decimal?), rd.GetDecimal("porcentaje_exento")),
                    .VecesUmaDiaria = If(rd.IsDBNull(rd.GetOrdinal("veces_uma_diaria")), CType(Nothing, Decimal?), rd.GetDecimal("veces_uma_diaria")),
                    .PeriodoTope = If(rd.IsDBNull(rd.GetOrdinal("periodo_tope")), "", rd.GetString("periodo_tope")),
                    .RequiereFormaGeneral = rd.GetInt32("requiere_forma_general") <> 0,
                    .Fundamento = rd.GetString("fundamento")
                }
            End Using
        End Using
    End Function

    ' Lo ya consumido del tope anual de UNA clave en el ejercicio, sumando todos los
    ' timbres previos del empleado ligados a esa clave y marcados como TIMBRADO.
    Private Function ObtenerExencionConsumida(cn As MySqlConnection, idEmpleadoReal As Integer, ejercicio As Integer, claveSat As String) As Decimal
        ' IFNULL turns "no prior consumption" into zero, so the full annual cap is available.
        Using cmd As New MySqlCommand("SELECT IFNULL(SUM(c.monto_exento), 0) FROM nomina_fiscal_exencion_consumo c INNER JOIN nomina_fiscal_timbres t ON t.id = c.id_timbre WHERE c.id_empleado_real=@idE AND c.ejercicio=@ej AND c.clave_sat=@clave AND t.estado='TIMBRADO'", cn)
            cmd.Parameters.Add("@idE", MySqlDbType.Int32).Value = idEmpleadoReal
            cmd.Parameters.Add("@ej", MySqlDbType.Int32).Value = ejercicio
            cmd.Parameters.Add("@clave", MySqlDbType.VarString).Value = claveSat
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse r Is DBNull.Value Then Return 0D
            Return Convert.ToDecimal(r)
        End Using
    End Function

    ' Registra, por cada percepcion que consumio exencion, cuanto consumio de cada
    ' clave del tope anual -- llamado por el Modulo Timbrado despues de timbrar.
    Public Sub RegistrarConsumoExencion(cn As MySqlConnection, idTimbre As Long, idEmpleadoReal As Integer, fechaPago As Date, percepciones As List(Of LineaFiscal))
        ' Every earning with an exempt part is recorded, whatever its cap period. The year is
        ' taken from the payment date, the same way the annual lookup reads it.
        For Each p In percepciones
            If p.ImporteExento <= 0 Then Continue For
            ' On a duplicate key the stored amount is replaced, not added.
            Using cmd As New MySqlCommand("INSERT INTO nomina_fiscal_exencion_consumo (id_timbre, id_empleado_real, ejercicio, clave_sat, monto_exento, fecha_pago) VALUES (@t, @e, @ej, @c, @m, @f) " &
                "ON DUPLICATE KEY UPDATE monto_exento=VALUES(monto_exento)", cn)
                cmd.Parameters.Add("@t", MySqlDbType.Int64).Value = idTimbre
                cmd.Parameters.Add("@e", MySqlDbType.Int32).Value = idEmpleadoReal
                cmd.Parameters.Add("@ej", MySqlDbType.Int32).Value = fechaPago.Year
                cmd.Parameters.Add("@c", MySqlDbType.VarString).Value = p.Codigo
                cmd.Parameters.Add("@m", MySqlDbType.Decimal).Value = p.ImporteExento
                cmd.Parameters.Add("@f", MySqlDbType.Date).Value = fechaPago
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' --------------------------- ISR y Subsidio ---------------------------
    ' Tabla ISR vigente para esa periodicidad y esa fecha, y el rango donde cae el
    ' ingreso gravado del periodo.
    Friend Function CalcularIsr(cn As MySqlConnection, periodicidadSat As String, ingresoGravado As Decimal, fechaPago As Date) As Decimal?
        ' The subquery pins the latest active table on or before the payment date, so ranges from
        ' older tables never match. Income that falls in no range of that table, such as a
        ' negative amount or a gap, returns Nothing and is reported as a missing table.
        Dim sql = "SELECT limite_inferior, cuota_fija, porcentaje_excedente FROM nomina_fiscal_isr_tablas " &
                  "WHERE periodicidad=@periodicidad AND activo=1 AND vigente_desde <= @fecha " &
                  "AND vigente_desde = (SELECT MAX(vigente_desde) FROM nomina_fiscal_isr_tablas WHERE periodicidad=@periodicidad AND activo=1 AND vigente_desde <= @fecha) " &
                  "AND limite_inferior <= @ingreso AND limite_superior >= @ingreso LIMIT 1"
        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.Add("@periodicidad", MySqlDbType.VarString).Value = periodicidadSat
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fechaPago.Date
            cmd.Parameters.Add("@ingreso", MySqlDbType.Decimal).Value = ingresoGravado
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                Dim limiteInferior = rd.GetDecimal("limite_inferior")
                Dim cuotaFija = rd.GetDecimal("cuota_fija")
                Dim porcentajeExcedente = rd.GetDecimal("porcentaje_excedente")
                ' Example: lower limit 1,000.00, fixed fee 50.00, 10 percent over the limit, on
                ' 1,500.00 gives 50.00 + 50.00 = 100.00.
                Return Math.Round(cuotaFija + (((ingresoGravado - limiteInferior) * porcentajeExcedente) / 100), 2)
            End Using
        End Using
    End Function

    ' Subsidio para el Empleo: porcentaje de la UMA mensual vigente, prorrateado al
    ' periodo de la nomina. Devuelve cero si el ingreso gravado supera el limite de
    ' ingreso prorrateado al periodo.
    Friend Function CalcularSubsidio(cn As MySqlConnection, ingresoGravado As Decimal, diasPeriodo As Integer, fechaPago As Date) As Decimal?
        Dim porcentajeUma, limiteIngreso As Decimal
        Using cmd As New MySqlCommand("SELECT porcentaje_uma_mensual, limite_ingreso_mensual FROM nomina_fiscal_subsidio_config " & _
            "WHERE activo=1 AND vigente_desde <= @fecha AND (vigente_hasta IS NULL OR vigente_hasta >= @fecha) " & _
            "ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fechaPago.Date
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                porcentajeUma = rd.GetDecimal("porcentaje_uma_mensual")
                limiteIngreso = rd.GetDecimal("limite_ingreso_mensual")
            End Using
        End Using

        Dim umaMensual = ObtenerUmaMensualVigente(cn, fechaPago)
        If Not umaMensual.HasValue Then Return Nothing

        ' Tope de ingreso prorrateado al periodo (el LIMITE_INGRESO_MENSUAL viene mensual).
        Dim topePeriodo = Math.Round(limiteIngreso / 30.4D * diasPeriodo, 2)
        ' Example: a monthly limit of 10,000.00 over 15 days gives 10,000.00 / 30.4 × 15 =
        ' 4,934.21. Any income above that earns no subsidy at all.
        If ingresoGravado > topePeriodo Then Return 0D

        ' Subsidio mensual, prorrateado al periodo.
        Dim subsidioMensual = Math.Round(umaMensual.Value * porcentajeUma / 100, 2)
        ' The monthly subsidy is rounded first, then prorated. Example: 500.00 over 7 days gives
        ' 500.00 / 30.4 × 7 = 115.13.
        Dim subsidioPeriodo = Math.Round(subsidioMensual / 30.4D * diasPeriodo, 2)
        ' The cap only matters for periods longer than 30.4 days, where the prorated value would
        ' exceed the monthly subsidy.
        Return Math.Min(subsidioPeriodo, subsidioMensual)
    End Function

    ''' <summary>
    ''' The daily and monthly UMA come from the newest active row of the same table. Only a start
    ''' date bounds that row.
    ''' </summary>
    Private Function ObtenerUmaMensualVigente(cn As MySqlConnection, fecha As Date) As Decimal?
        Using cmd As New MySqlCommand("SELECT valor_mensual FROM nomina_fiscal_uma_valores WHERE activo=1 AND vigente_desde <= @fecha ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha.Date
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse r Is DBNull.Value Then Return Nothing
            Return Convert.ToDecimal(r)
        End Using
    End Function

    ' Salario minimo diario vigente en una fecha dada. Se usa para detectar el trecho
    ' del salario minimo, en el que no se retiene ISR.
    Friend Function ObtenerSalarioMinimoVigente(cn As MySqlConnection, fecha As Date) As Decimal?
        Using cmd As New MySqlCommand("SELECT valor_diario FROM nomina_fiscal_salario_minimo WHERE activo=1 AND vigente_desde <= @fecha ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha.Date
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse r Is DBNull.Value Then Return Nothing
            Return Convert.ToDecimal(r)
        End Using
    End Function

    Friend Function ObtenerUmaDiariaVigente(cn As MySqlConnection, fecha As Date) As Decimal?
        Using cmd As New MySqlCommand("SELECT valor_diario FROM nomina_fiscal_uma_valores WHERE activo=1 AND vigente_desde <= @fecha ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha.Date
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse r Is DBNull.Value Then Return Nothing
            Return Convert.ToDecimal(r)
        End Using
    End Function

    ' --------------------------- SBC e IMSS obrero ---------------------------
    ' SBC vigente del empleado. El salario base de cotizacion SI se captura directamente
    ' y NO se deriva del sueldo. Vive en su propia tabla, con su propia vigencia.
    Private Function ObtenerSbcVigente(cn As MySqlConnection, idEmpleadoReal As Integer, fecha As Date) As Decimal?
        Using cmd As New MySqlCommand("SELECT sbc FROM nomina_fiscal_sbc_historico " &
            "WHERE id_empleado_real=@id AND activo=1 AND vigente_desde <= @fecha ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleadoReal
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha.Date
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse r Is DBNull.Value Then Return Nothing
            Return Convert.ToDecimal(r)
        End Using
    End Function

    ' Cuotas IMSS obreras: las tasas vigentes de cada concepto aplicadas a su base
    ' (SBC completo o excedente de 3 UMA) por los dias cotizados.
    Private Function CalcularImssObrero(cn As MySqlConnection, sbcDiario As Decimal, diasCotizados As Integer, fecha As Date) As Decimal?
        ' Rates are looked up only after the UMA is found, because the excess-over-3-UMA base
        ' depends on it.
        Dim umaDiaria = ObtenerUmaDiariaVigente(cn, fecha)
        If Not umaDiaria.HasValue Then Return Nothing

        Dim total As Decimal = 0
        Dim algunaTasa As Boolean = False

        ' Tasas vigentes por concepto, la ultima de cada concepto en esa fecha.
        Dim sql = "SELECT t1.base_calculo, t1.porcentaje FROM nomina_fiscal_imss_tasas t1 " &
                  "WHERE t1.activo=1 AND t1.vigente_desde <= @fecha " &
                  "AND t1.vigente_desde = (" &
                  "  SELECT MAX(t2.vigente_desde) FROM nomina_fiscal_imss_tasas t2 " &
                  "  WHERE t2.concepto=t1.concepto AND t2.activo=1 AND t2.vigente_desde <= @fecha)"
        ' One row is used per concept: the latest active rate on or before the date.
        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha.Date
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    algunaTasa = True
                    Dim baseCalculo = rd.GetString("base_calculo")
                    Dim porcentaje = rd.GetDecimal("porcentaje")
                    Dim baseDiaria As Decimal
                    Select Case baseCalculo
                        Case "SBC_COMPLETO"
                            baseDiaria = sbcDiario
                        Case "SBC_EXCEDENTE_3UMA"
                            ' Example: SBC 500.00 with a daily UMA of 100.00 leaves an excess of
                            ' 200.00. A rate of 0.40 percent over 7 days then adds 5.60.
                            baseDiaria = Math.Max(0, sbcDiario - (umaDiaria.Value * 3))
                        Case Else
                            ' An unknown base adds nothing but still counts as a rate found, so it
                            ' does not by itself cause a missing-rates failure.
                            Continue While ' tipo_base desconocido - nunca se inventa un calculo
                    End Select
                    ' Each concept is kept unrounded. The sum is rounded once at the end.
                    total += (baseDiaria * porcentaje / 100) * diasCotizados
                End While
            End Using
        End Using

        ' Nothing is returned only when no rate is in effect at all.
        If Not algunaTasa Then Return Nothing
        Return Math.Round(total, 2)
    End Function

    ' --------------------------- Chequeo de vigencia anual ---------------------------
    ' Devuelve un aviso por cada tabla fiscal que no tiene nada cargado o cuya vigencia
    ' mas reciente tiene mas de 13 meses, para que se cargue la version actualizada.
    Public Function VerificarVigenciaTablasFiscales(cn As MySqlConnection) As List(Of String)
        Dim avisos As New List(Of String)()
        VerificarVigenciaTabla(cn, "nomina_fiscal_isr_tablas", "Tablas ISR (Art. 96 LISR / Anexo 8 RMF, publicado por el SAT cada diciembre/enero)", avisos)
        VerificarVigenciaTabla(cn, "nomina_fiscal_uma_valores", "Valores de UMA (INEGI, publicado cada febrero)", avisos)
        VerificarVigenciaTabla(cn, "nomina_fiscal_subsidio_config", "Subsidio para el Empleo (decreto DOF, publicado cada diciembre/enero)", avisos)
        VerificarVigenciaTabla(cn, "nomina_fiscal_imss_tasas", "Cuotas IMSS (LSS, rara vez cambia pero hay que confirmar cada año)", avisos)
        Return avisos
    End Function

    Private Sub VerificarVigenciaTabla(cn As MySqlConnection, tabla As String, etiqueta As String, avisos As List(Of String))
        ' The table name is placed into the SQL text, not bound as a parameter. It must be one of
        ' the fixed names passed by VerificarVigenciaTablasFiscales.
        Using cmd As New MySqlCommand("SELECT MAX(vigente_desde) FROM " & tabla & " WHERE activo=1", cn)
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse r Is DBNull.Value Then
                avisos.Add(etiqueta & ": no hay ninguna tabla cargada todavía.")
                Return
            End If
            Dim ultimaVigencia = Convert.ToDateTime(r)
            ' A table whose latest start date is more than 13 months before today is flagged. Only
            ' the newest active start date is checked, not whether it covers today's payments.
            If ultimaVigencia.AddMonths(13) < Date.Today Then
                avisos.Add(etiqueta & ": la vigencia más reciente cargada es del " & ultimaVigencia.ToString("yyyy-MM-dd") & " (hace más de 13 meses). Verificar si ya hay una tabla más nueva publicada y cargarla con una migración nueva, leyendo la fuente primaria oficial de ese año -- nunca copiar de un blog o calculadora de terceros.")
            End If
        End Using
    End Sub

End Module
