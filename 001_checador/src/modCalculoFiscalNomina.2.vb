Imports MySql.Data.MySqlClient

''' <summary>
''' Cálculo fiscal real de la nómina por trabajador (ISR + IMSS obrero), para
''' el timbrado del CFDI de Nómina.
'''
''' ENFOQUE: el cálculo se hace con la LEGISLACIÓN VIGENTE CONFIGURADA (las
''' tablas de ISR, UMA, subsidio e IMSS), NO con los fundamentos jurídicos que
''' cada concepto trae guardado. Si una tabla de legislación que hace falta no
''' está cargada para el periodo de la nómina que se está timbrando, esta
''' función lo reporta con error claro y NO calcula (no inventa un número).
'''
''' La prenómina (montos ya calculados, cerrada) se usa solo como el "qué se
''' paga" registrado; la conversión a percepciones/deducciones fiscales (qué es
''' gravable vs exento, qué entra al cálculo del ISR) se hace con el mapeo de
''' conceptos y las reglas de exención configuradas.
''' </summary>
Module modCalculoFiscalNomina

    ''' <summary>Una percepción o deducción ya clasificada para el CFDI, con su
    ''' código SAT (c_TipoPercepcion/c_TipoDeduccion) y su tratamiento fiscal.</summary>
    Public Class LineaFiscal
        ''' <summary>Clave SAT obtenida del mapeo interno del concepto.</summary>
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Importe As Decimal
        ''' <summary>Parte GRAVADA que se usó en el cálculo del ISR.</summary>
        Public Property ImporteGravado As Decimal
        ''' <summary>Parte EXENTA según la regla configurada (nomina_fiscal_exenciones)
        ''' al momento del cálculo -- se GUARDA aquí para que el XML se arme a
        ''' partir de lo que ya se calculó, NO del estado vivo de la regla.</summary>
        Public Property ImporteExento As Decimal
        ''' <summary>Solo para horas extra (clave SAT "019"): el complemento de
        ''' Nómina exige el desglose de horas, días y tipo de horas.</summary>
        Public Property HorasExtra As Decimal?
        Public Property DiasHorasExtra As Integer?
        ''' <summary>Tipo de horas extra según el catálogo del SAT, tal como lo
        ''' guardó la prenómina.</summary>
        Public Property TipoHorasSat As String
    End Class

    ''' <summary>
    ''' Exitoso is True only after every step succeeds. When it is False, Errores holds every reason
    ''' found before stopping.
    ''' </summary>
    Public Class ResultadoCalculoFiscal
        Public Property Exitoso As Boolean = False
        Public Property Errores As New List(Of String)

        ''' <summary>Periodicidad SAT de la nómina: SEMANAL o QUINCENAL.</summary>
        Public Property PeriodicidadSat As String

        Public Property DiasPeriodo As Integer
        Public Property FechaPago As Date

        ''' <summary>SBC real con el que se calculó (para auditoría/evidencia en el XML local).</summary>
        Public Property SbcUsado As Decimal

        ''' <summary>Días cotizados al IMSS en el periodo -- se toma de lo calculado
        ''' en la prenómina (dias_trabajados), NO del calendario.</summary>
        Public Property DiasCotizadosImss As Integer

        Public Property ImssObrero As Decimal

        ''' <summary>Sueldo base de la prenómina, ajustado por los conceptos que
        ''' lo reducen (p. ej. faltas).</summary>
        Public Property PercepcionSueldoBase As Decimal
        Public Property Percepciones As New List(Of LineaFiscal)
        Public Property Deducciones As New List(Of LineaFiscal)
        Public Property OtrosPagos As New List(Of LineaFiscal)
        Public Property IsrCausado As Decimal
        Public Property Subsidio As Decimal
        ''' <summary>Neto a retener = IsrCausado - Subsidio (si es > 0; si el
        ''' subsidio excede el ISR causado, el ISR retenido queda en 0 y la
        ''' diferencia queda en SubsidioEntregado).</summary>
        Public Property IsrRetenido As Decimal
        ''' <summary>
        ''' This is above zero only when the subsidy exceeds the ISR due; IsrRetenido is then 0.
        ''' </summary>
        Public Property SubsidioEntregado As Decimal

        Public ReadOnly Property TotalPercepciones As Decimal
            Get
                Return PercepcionSueldoBase + Percepciones.Sum(Function(l) l.Importe)
            End Get
        End Property

        Public ReadOnly Property TotalPercepcionesGravado As Decimal
            Get
                ' The base salary is always counted fully as taxable and never as exempt.
                ' TotalPercepciones therefore equals gravado plus exento only while every line
                ' keeps Importe = ImporteGravado + ImporteExento.
                Return PercepcionSueldoBase + Percepciones.Sum(Function(l) l.ImporteGravado)
            End Get
        End Property

        Public ReadOnly Property TotalPercepcionesExento As Decimal
            Get
                Return Percepciones.Sum(Function(l) l.ImporteExento)
            End Get
        End Property

        Public ReadOnly Property TotalDeducciones As Decimal
            Get
                Return Deducciones.Sum(Function(l) l.Importe)
            End Get
        End Property

        Public ReadOnly Property TotalOtrosPagos As Decimal
            Get
                Return OtrosPagos.Sum(Function(l) l.Importe)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This is one row from nomina_fiscal_conceptos_mapeo. OtorgadoFormaGeneral defaults to True
    ''' when the column is NULL.
    ''' </summary>
    Private Class MapeoConcepto
        Public Property Tratamiento As String
        Public Property CatalogoSat As String
        Public Property CodigoSat As String
        Public Property DescripcionSat As String
        Public Property OtorgadoFormaGeneral As Boolean = True
    End Class

    ''' <summary>
    ''' This is one exemption rule from nomina_fiscal_exenciones that is in force at the payment
    ''' date. Nullable fields are checked where the rule type needs them.
    ''' </summary>
    Private Class ReglaExencion
        Public Property ClaveSat As String
        Public Property TipoRegla As String
        Public Property PorcentajeExento As Decimal?
        Public Property VecesUmaDiaria As Decimal?
        Public Property PeriodoTope As String
        Public Property RequiereFormaGeneral As Boolean
        Public Property Fundamento As String
    End Class

    ''' <summary>Calcula todos los datos fiscales de UN empleado en UNA prenómina
    ''' cerrada, listos para armar su CFDI de nómina.</summary>
    Public Function CalcularParaTimbrar(cn As MySqlConnection, idPrenomina As Integer, idEmpleadoReal As Integer) As ResultadoCalculoFiscal
        Dim r As New ResultadoCalculoFiscal()

        Dim fechaInicio As Date, fechaFin As Date, estado As String = ""
        Using cmd As New MySqlCommand("SELECT fecha_inicio, fecha_fin, estado FROM prenominas WHERE id=@id", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrenomina
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    r.Errores.Add("No existe la prenómina " & idPrenomina & ".")
                    Return r
                End If
                fechaInicio = dr.GetDateTime("fecha_inicio")
                fechaFin = dr.GetDateTime("fecha_fin")
                estado = dr.GetString("estado")
            End Using
        End Using

        ' Only a CERRADA payroll, compared case-insensitively, can be stamped, because its amounts
        ' must no longer change.
        If Not estado.Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
            r.Errores.Add("La prenómina " & idPrenomina & " no está CERRADA (estado actual: " & estado & "). Solo se puede timbrar una nómina ya cerrada.")
            Return r
        End If

        r.FechaPago = fechaFin
        ' The day count includes both ends. For example, the 1st to the 15th is 14 + 1 = 15 days,
        ' and a 7-day week gives 7. CInt rounds TotalDays, so a time part on either date can shift
        ' the count.
        r.DiasPeriodo = CInt((fechaFin - fechaInicio).TotalDays) + 1

        ' Detalle de la prenómina del empleado (lo que se le pagó).
        Dim sueldoBase As Decimal = 0D
        Dim tipoPago As String = ""
        Dim diasTrab As Integer = 0
        Using cmd As New MySqlCommand("SELECT sueldo_base, tipo_pago, dias_trabajados FROM prenomina_detalle WHERE id_prenomina=@idP AND id_empleado_real=@idE", cn)
            cmd.Parameters.Add("@idP", MySqlDbType.Int32).Value = idPrenomina
            cmd.Parameters.Add("@idE", MySqlDbType.Int32).Value = idEmpleadoReal
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    r.Errores.Add("El empleado " & idEmpleadoReal & " no tiene detalle en la prenómina " & idPrenomina & ".")
                    Return r
                End If
                sueldoBase = dr.GetDecimal("sueldo_base")
                tipoPago = dr.GetString("tipo_pago")
                diasTrab = dr.GetInt32("dias_trabajados")
            End Using
        End Using

        ' El motor solo sabe timbrar SEMANAL/QUINCENAL por ahora; para otra
        ' periodicidad NO se inventa un mapeo.
        r.PeriodicidadSat = PeriodicidadSatDe(tipoPago)
        ' Periodicities other than Semanal and Quincenal stop here, before any concept is read.
        If r.PeriodicidadSat Is Nothing Then
            r.Errores.Add("Periodicidad de nómina '" & tipoPago & "' no soportada todavía por el Módulo Fiscal (por ahora solo Semanal y Quincenal, a petición del usuario).")
            Return r
        End If

        r.PercepcionSueldoBase = sueldoBase
        r.DiasCotizadosImss = diasTrab

        ' Conceptos aplicados en el periodo (pueden cambiar por empleado, por
        ' ejemplo, solo algunos tienen deducciones adicionales).
        Dim conceptos As New List(Of (idConcepto As Integer, concepto As String, tipo As String, origen As String, importe As Decimal, horasExtra As Decimal?, diasHorasExtra As Integer?, tipoHorasSat As String))
        Using cmd As New MySqlCommand("SELECT id_concepto_nomina, concepto, tipo, origen, importe, horas_extra, dias_horas_extra, tipo_horas_sat FROM prenomina_detalle_conceptos WHERE id_prenomina=@idP AND id_empleado_real=@idE", cn)
            cmd.Parameters.Add("@idP", MySqlDbType.Int32).Value = idPrenomina
            cmd.Parameters.Add("@idE", MySqlDbType.Int32).Value = idEmpleadoReal
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    conceptos.Add((
                        dr.GetInt32("id_concepto_nomina"),
                        dr.GetString("concepto"),
                        dr.GetString("tipo"),
                        If(dr.IsDBNull(dr.GetOrdinal("origen")), "", dr.GetString("origen")),
                        dr.GetDecimal("importe"),
                        If(Not dr.IsDBNull(dr.GetOrdinal("horas_extra")), CType(dr.GetDecimal("horas_extra"), Decimal?), Nothing),
                        If(Not dr.IsDBNull(dr.GetOrdinal("dias_horas_extra")), CType(dr.GetInt32("dias_horas_extra"), Integer?), Nothing),
                        If(dr.IsDBNull(dr.GetOrdinal("tipo_horas_sat")), Nothing, dr.GetString("tipo_horas_sat"))
                    ))
                End While
            End Using
        End Using

        Dim importePrevioClave As New Dictionary(Of String, Decimal)
        Dim exentoPrevioClave As New Dictionary(Of String, Decimal)
        For Each c In conceptos
            ' INFO lines and zero amounts are skipped before the mapping lookup, so they never
            ' need a mapping row.
            If c.tipo.Equals("INFO", StringComparison.OrdinalIgnoreCase) Then ' solo informativo, nunca timbra
                Continue For
            End If
            If c.importe = 0D Then
                Continue For
            End If

            Dim mapeo = ObtenerMapeo(cn, c.idConcepto, c.origen, c.concepto)
            ' NO_TIMBRAR is handled the same way as a missing mapping. Any non-zero, non-INFO
            ' concept with that treatment blocks stamping for this employee.
            If mapeo Is Nothing OrElse mapeo.Tratamiento = "NO_TIMBRAR" Then
                r.Errores.Add("Concepto sin mapeo fiscal: '" & c.concepto & "' (origen: " & c.origen & ", importe: " & c.importe.ToString("C2") & "). Debe configurarse en nomina_fiscal_conceptos_mapeo antes de poder timbrar a este empleado.")
                ' All concepts are checked, so one run lists every missing setting. The check at
                ' the end of the loop stops the calculation before ISR.
                Continue For ' se siguen acumulando TODOS los errores, no se frena aquí
            End If

            Select Case mapeo.Tratamiento
                Case "PERCEPCION_SAT"
                    Dim gravado As Decimal, exento As Decimal
                    ' Lines of this receipt with the same SAT key are evaluated together, so
                    ' they share one cap.
                    Dim claveAcum As String = If(mapeo.CodigoSat, "")
                    Dim importePrevio As Decimal = 0D, exentoPrevio As Decimal = 0D
                    importePrevioClave.TryGetValue(claveAcum, importePrevio)
                    exentoPrevioClave.TryGetValue(claveAcum, exentoPrevio)
                    ' On False, AplicarExencion has already added its error to r.Errores.
                    If Not AplicarExencion(cn, mapeo, c.concepto, importePrevio + c.importe, idEmpleadoReal, r.FechaPago, r.DiasPeriodo, gravado, exento, r.Errores) Then
                        Continue For ' ya se agregó el error, no armamos línea incompleta
                    End If
                    exento = Math.Min(c.importe, Math.Max(0D, exento - exentoPrevio))
                    gravado = c.importe - exento
                    importePrevioClave(claveAcum) = importePrevio + c.importe
                    exentoPrevioClave(claveAcum) = exentoPrevio + exento
                    ' Prenóminas cerradas ANTES de la v3.25 no guardaban el
                    ' desglose de horas/días de horas extra -- el complemento de
                    ' Nómina exige más atributos para "019" que solo el
                    ' subtotal, y no se pueden inventar.
                    If mapeo.CodigoSat = "019" Then
                        ' Only the hours are required here. Days and hour type are copied as
                        ' stored, even when they are null.
                        If Not c.horasExtra.HasValue OrElse c.horasExtra.Value <= 0D Then
                            r.Errores.Add("El concepto '" & c.concepto & "' es horas extra (clave SAT 019) pero la prenómina no trae el desglose de horas y días que exige el complemento de Nómina. Las prenóminas cerradas ANTES de la v3.25 no lo guardaban: hay que recalcular y volver a cerrar esa prenómina para poder timbrarla.")
                            Continue For
                        End If
                    End If
                    r.Percepciones.Add(New LineaFiscal With {.Codigo = mapeo.CodigoSat, .Descripcion = mapeo.DescripcionSat, .Importe = c.importe, .ImporteGravado = gravado, .ImporteExento = exento, .HorasExtra = c.horasExtra, .DiasHorasExtra = c.diasHorasExtra, .TipoHorasSat = c.tipoHorasSat})
                Case "DEDUCCION_SAT"
                    r.Deducciones.Add(New LineaFiscal With {.Codigo = mapeo.CodigoSat, .Descripcion = mapeo.DescripcionSat, .Importe = c.importe})
                Case "AJUSTA_PERCEPCION_BASE"
                    ' No genera una línea nueva; se ajusta el sueldo base del periodo.
                    r.PercepcionSueldoBase -= c.importe
                Case Else
                    r.Errores.Add("Tratamiento fiscal desconocido '" & mapeo.Tratamiento & "' para el concepto '" & c.concepto & "'.")
            End Select
        Next

        ' ISR, subsidy and IMSS are computed only from a complete set of lines. One bad concept
        ' stops all three.
        If r.Errores.Count > 0 Then ' falta algún mapeo, no se sigue calculando con un dato incompleto
            Return r
        End If

        ' ISR sobre lo GRAVADO del periodo.
        Dim ingresoGravado As Decimal = r.TotalPercepcionesGravado
        Dim isr As Decimal? = CalcularIsr(cn, r.PeriodicidadSat, ingresoGravado, r.FechaPago)
        If isr Is Nothing Then
            r.Errores.Add("No hay tabla ISR vigente para periodicidad " & r.PeriodicidadSat & " en la fecha " & r.FechaPago.ToString("yyyy-MM-dd") & ".")
            Return r
        End If
        r.IsrCausado = isr.Value

        Dim subsidio As Decimal? = CalcularSubsidio(cn, ingresoGravado, r.DiasPeriodo, r.FechaPago)
        If subsidio Is Nothing Then
            r.Errores.Add("No hay configuración de Subsidio para el Empleo ni valor de UMA vigente en la fecha " & r.FechaPago.ToString("yyyy-MM-dd") & ".")
            Return r
        End If
        r.Subsidio = subsidio.Value

        ' The retained ISR and the delivered subsidy are never both above zero. For example, ISR
        ' 120.00 and subsidy 150.00 give retained 0 and delivered 30.00. ISR 300.00 and subsidy
        ' 150.00 give retained 150.00.
        If r.Subsidio > r.IsrCausado Then
            r.IsrRetenido = 0D
            r.SubsidioEntregado = r.Subsidio - r.IsrCausado
        Else
            r.IsrRetenido = r.IsrCausado - r.Subsidio
            r.SubsidioEntregado = 0D
        End If

        ' Deduction "002" is added only when something is actually withheld.
        If r.IsrRetenido > 0D Then
            r.Deducciones.Add(New LineaFiscal With {.Codigo = "002", .Descripcion = "ISR", .Importe = r.IsrRetenido})
        End If
        If r.SubsidioEntregado > 0D Then
            r.OtrosPagos.Add(New LineaFiscal With {.Codigo = "002", .Descripcion = "Subsidio para el empleo (efectivamente entregado al trabajador).", .Importe = r.SubsidioEntregado})
        End If

        ' IMSS obrero -- base diaria = SBC real capturado por el usuario, NO se
        ' calcula desde el sueldo.
        Dim sbc As Decimal? = ObtenerSbcVigente(cn, idEmpleadoReal, r.FechaPago)
        If sbc Is Nothing Then
            r.Errores.Add("Falta capturar el SBC (Salario Base de Cotización) del empleado " & idEmpleadoReal & " en nomina_fiscal_sbc_historico antes de poder timbrar (no se deriva del sueldo).")
            Return r
        End If
        r.SbcUsado = sbc.Value

        ' IMSS obrero -- días cotizados = los días con que se calculó la
        ' prenómina (no el calendario).
        Dim imssObrero As Decimal? = CalcularImssObrero(cn, sbc.Value, diasTrab, r.FechaPago)
        If imssObrero Is Nothing Then
            r.Errores.Add("No hay tasas IMSS ni valor de UMA vigente en la fecha " & r.FechaPago.ToString("yyyy-MM-dd") & ".")
            Return r
        End If
        r.ImssObrero = imssObrero.Value
        ' Deduction "001" is added only when the employee's share is above zero.
        If r.ImssObrero > 0D Then
            r.Deducciones.Add(New LineaFiscal With {.Codigo = "001", .Descripcion = "Seguridad social", .Importe = r.ImssObrero})
        End If

        ' Exitoso is set only here. Every earlier return leaves it False with at least one message
        ' in Errores.
        r.Exitoso = True
        Return r
    End Function

    Private Function PeriodicidadSatDe(tipoPago As String) As String
        ' The comparison is case-insensitive. Any other payment type returns Nothing, and the
        ' caller stops with an error.
        If tipoPago.Equals("Semanal", StringComparison.OrdinalIgnoreCase) Then Return "SEMANAL"
        If tipoPago.Equals("Quincenal", StringComparison.OrdinalIgnoreCase) Then Return "QUINCENAL"
        Return Nothing
    End Function

    Private Function ObtenerMapeo(cn As MySqlConnection, idConcepto As Integer, origen As String, nombreConcepto As String) As MapeoConcepto
        ' Los conceptos de nómina con id (> 0) se buscan por su id; los
        ' especiales se buscan por su (origen, nombre) textual.
        Dim sql As String
        ' Concepts with an id above 0 are looked up by id. An id of 0 or less uses origin plus
        ' concept name, so that text must match the mapping row exactly.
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
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    Return Nothing
                End If
                Return New MapeoConcepto With {
                    .Tratamiento = dr.GetString("tratamiento"),
                    .CatalogoSat = If(dr.IsDBNull(dr.GetOrdinal("catalogo_sat")), Nothing, dr.GetString("catalogo_sat")),
                    .CodigoSat = If(dr.IsDBNull(dr.GetOrdinal("codigo_sat")), Nothing, dr.GetString("codigo_sat")),
                    .DescripcionSat = If(dr.IsDBNull(dr.GetOrdinal("descripcion_sat")), nombreConcepto, dr.GetString("descripcion_sat")),
                    .OtorgadoFormaGeneral = dr.IsDBNull(dr.GetOrdinal("otorgado_forma_general")) OrElse dr.GetInt32("otorgado_forma_general") <> 0
                }
            End Using
        End Using
    End Function

    Private Function AplicarExencion(cn As MySqlConnection, mapeo As MapeoConcepto, nombreConcepto As String, importe As Decimal, idEmpleadoReal As Integer, fechaPago As Date, diasPeriodo As Integer, ByRef gravado As Decimal, ByRef exento As Decimal, errores As List(Of String)) As Boolean
        ' Solo la parte que excede la exención se grava. La regla concreta (% o
        ' tope en UMA, en qué periodo aplica el tope, si requiere revisión) vive
        ' en nomina_fiscal_exenciones -- se lee y se verifica antes de timbrar,
        ' en vez de asumirse "exento total" en silencio.
        gravado = importe ' se reduce más abajo
        exento = 0D

        Dim regla = ObtenerReglaExencion(cn, mapeo.CodigoSat, fechaPago)
        If regla Is Nothing Then
            errores.Add("No hay regla de exención vigente para la clave SAT " & mapeo.CodigoSat & " ('" & nombreConcepto & "') en la fecha " & fechaPago.ToString("yyyy-MM-dd") & ". Debe existir en nomina_fiscal_exenciones antes de timbrar.")
            Return False
        End If

        Select Case regla.TipoRegla
            Case "SIN_EXENCION"
                Return True ' gravado = importe, exento = 0

            Case "EXENTO_TOTAL"
                gravado = 0D
                exento = importe
                Return True

            Case "REQUIERE_REVISION"
                ' Se reporta el error y NO se inventa una exención.
                errores.Add("La clave SAT " & regla.ClaveSat & " ('" & nombreConcepto & "') tiene una exención que depende de condiciones que el sistema no puede verificar por su cuenta (" & regla.Fundamento & "). Debe resolverse con el contador y registrarse una regla explícita antes de timbrar este concepto.")
                Return False

            Case "TOPE_UMA", "PORCENTAJE_TOPE_UMA"
                ' Si la regla exige que el concepto se otorgue de forma general
                ' y no es así, todo el concepto es gravable.
                If regla.RequiereFormaGeneral AndAlso Not mapeo.OtorgadoFormaGeneral Then
                    Return True ' gravado = importe, exento = 0
                End If

                Dim umaDiaria As Decimal? = ObtenerUmaDiariaVigente(cn, fechaPago)
                If umaDiaria Is Nothing Then
                    errores.Add("No hay valor de UMA vigente en la fecha " & fechaPago.ToString("yyyy-MM-dd") & ", necesario para el tope de exención de la clave " & regla.ClaveSat & ".")
                    Return False
                End If
                If regla.VecesUmaDiaria Is Nothing Then
                    errores.Add("La regla de exención de la clave " & regla.ClaveSat & " es de tipo " & regla.TipoRegla & " pero no tiene tope en UMA capturado.")
                    Return False
                End If

                ' 1. Lo que se alcanza a exentar con el importe de ESTE pago
                ' (el % del importe, o todo el importe si la regla no es de %).
                Dim candidatoExento As Decimal = importe
                If regla.TipoRegla = "PORCENTAJE_TOPE_UMA" Then
                    If regla.PorcentajeExento Is Nothing Then
                        errores.Add("La regla de la clave " & regla.ClaveSat & " no tiene porcentaje exento capturado.")
                        Return False
                    End If
                    ' With amount 1000.00 and 50%, the exempt candidate is 500.00. Math.Round on
                    ' Decimal rounds midpoints to even, so 0.125 becomes 0.12.
                    candidatoExento = Math.Round(importe * regla.PorcentajeExento.Value / 100D, 2)
                End If

                ' 2. Lo que queda del tope de la periodicidad (UMA diario x
                ' veces, por semana del periodo), descontando -- para el tope
                ' ANUAL -- lo ya EXENTADO este mismo año por la misma clave.
                Dim topePeriodo As Decimal
                Select Case regla.PeriodoTope
                    Case "ANUAL"
                        ' ANUAL cap worked example: 30 UMA × 100 = 3000.00. If 2500.00 was already
                        ' exempted this year for the same key, 500.00 remains. Math.Max keeps the
                        ' remaining cap from going below zero once the annual cap is used up.
                        Dim topeAnual As Decimal = Math.Round(regla.VecesUmaDiaria.Value * umaDiaria.Value, 2)
                        ' The year comes from the payment date, so it must match the ejercicio
                        ' that RegistrarConsumoExencion writes. The receipt being calculated is
                        ' not counted yet, because its consumption is only registered after it is
                        ' stamped.
                        Dim consumido As Decimal = ObtenerExencionConsumida(cn, idEmpleadoReal, fechaPago.Year, regla.ClaveSat)
                        topePeriodo = Math.Max(0D, topeAnual - consumido)
                    Case "SEMANAL"
                        ' The SEMANAL cap is scaled by period length. For example, 15 days gives a
                        ' factor of 15/7 ≈ 2.142857, so 5 UMA × 100 × factor = 1071.43. A 7-day
                        ' period gives a factor of exactly 1.
                        Dim factorPeriodo As Decimal = diasPeriodo / 7D
                        topePeriodo = Math.Round(regla.VecesUmaDiaria.Value * umaDiaria.Value * factorPeriodo, 2)
                    Case "POR_EVENTO"
                        ' La exención depende de cuántos eventos (p. ej. domingos
                        ' trabajados) hubo, y la prenómina no desglosa ese dato.
                        errores.Add("La clave SAT " & regla.ClaveSat & " ('" & nombreConcepto & "') tiene un tope por evento (" & regla.Fundamento & "): la exención es por cada domingo efectivamente laborado, dato que la prenómina no desglosa hoy. No se puede calcular sin ese dato.")
                        Return False
                    Case Else
                        errores.Add("Periodo de tope desconocido '" & regla.PeriodoTope & "' en la regla de la clave " & regla.ClaveSat & ".")
                        Return False
                End Select

                ' The exempt amount is the smaller of what this payment can exempt and what the
                ' cap allows. For example, candidate 500.00 and cap 300.00 give exempt 300.00 and
                ' taxable 700.00 on a 1000.00 amount.
                exento = Math.Min(candidatoExento, topePeriodo)
                If exento < 0D Then exento = 0D
                gravado = importe - exento
                Return True

            Case Else
                errores.Add("Tipo de regla de exención desconocido '" & regla.TipoRegla & "' para la clave " & regla.ClaveSat & ".")
                Return False
        End Select
    End Function

    Private Function ObtenerReglaExencion(cn As MySqlConnection, claveSat As String, fecha As Date) As ReglaExencion
        ' A blank SAT key yields no rule, and the caller reports it as a missing exemption rule.
        If String.IsNullOrWhiteSpace(claveSat) Then Return Nothing
        ' A NULL vigente_hasta means the rule has no end date. When several rules are in force,
        ' the one with the latest vigente_desde wins.
        Using cmd As New MySqlCommand("SELECT clave_sat, tipo_regla, porcentaje_exento, veces_uma_diaria, periodo_tope, requiere_forma_general, fundamento FROM nomina_fiscal_exenciones WHERE clave_sat=@clave AND activo=1 AND vigente_desde <= @fecha AND (vigente_hasta IS NULL OR vigente_hasta >= @fecha) ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@clave", MySqlDbType.VarString).Value = claveSat
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Dim r As New ReglaExencion() With {
                    .ClaveSat = dr.GetString("clave_sat"),
                    .TipoRegla = dr.GetString("tipo_regla")
                }
                r.PorcentajeExento = If(dr.IsDBNull(dr.GetOrdinal("porcentaje_exento")), CType(Nothing, Decimal?), dr.GetDecimal("porcentaje_exento"))
                r.VecesUmaDiaria = If(dr.IsDBNull(dr.GetOrdinal("veces_uma_diaria")), CType(Nothing, Decimal?), dr.GetDecimal("veces_uma_diaria"))
                ' A NULL cap period becomes "", which later falls into the unknown-period error.
                r.PeriodoTope = If(dr.IsDBNull(dr.GetOrdinal("periodo_tope")), "", dr.GetString("periodo_tope"))
                r.RequiereFormaGeneral = dr.GetInt32("requiere_forma_general") <> 0
                r.Fundamento = dr.GetString("fundamento")
                Return r
            End Using
        End Using
    End Function

    Private Function ObtenerExencionConsumida(cn As MySqlConnection, idEmpleadoReal As Integer, ejercicio As Integer, claveSat As String) As Decimal
        ' Solo suma lo de timbres VIGENTES (estado TIMBRADO).
        Using cmd As New MySqlCommand("SELECT IFNULL(SUM(c.monto_exento), 0) FROM nomina_fiscal_exencion_consumo c INNER JOIN nomina_fiscal_timbres t ON t.id = c.id_timbre WHERE c.id_empleado_real=@idE AND c.ejercicio=@ej AND c.clave_sat=@clave AND t.estado='TIMBRADO'", cn)
            cmd.Parameters.Add("@idE", MySqlDbType.Int32).Value = idEmpleadoReal
            cmd.Parameters.Add("@ej", MySqlDbType.Int32).Value = ejercicio
            cmd.Parameters.Add("@clave", MySqlDbType.VarString).Value = claveSat
            Dim resultado = cmd.ExecuteScalar()
            If resultado Is Nothing OrElse resultado Is DBNull.Value Then Return 0D
            Return Convert.ToDecimal(resultado)
        End Using
    End Function

    ''' <summary>Registra (idempotente) lo que se consideró exento en el
    ''' timbrado de este recibo, para alimentar el tope anual de la próxima
    ''' vez.</summary>
    Public Sub RegistrarConsumoExencion(cn As MySqlConnection, idTimbre As Long, idEmpleadoReal As Integer, fechaPago As Date, percepciones As List(Of LineaFiscal))
        For Each p In percepciones
            ' Lines with zero exempt amount are not written, so they never consume the cap.
            If p.ImporteExento > 0D Then
                Using cmd As New MySqlCommand("INSERT INTO nomina_fiscal_exencion_consumo (id_timbre, id_empleado_real, ejercicio, clave_sat, monto_exento, fecha_pago) VALUES (@t, @e, @ej, @c, @m, @f) ON DUPLICATE KEY UPDATE monto_exento=VALUES(monto_exento)", cn)
                    cmd.Parameters.Add("@t", MySqlDbType.Int64).Value = idTimbre
                    cmd.Parameters.Add("@e", MySqlDbType.Int32).Value = idEmpleadoReal
                    cmd.Parameters.Add("@ej", MySqlDbType.Int32).Value = fechaPago.Year
                    cmd.Parameters.Add("@c", MySqlDbType.VarString).Value = p.Codigo
                    cmd.Parameters.Add("@m", MySqlDbType.Decimal).Value = p.ImporteExento
                    cmd.Parameters.Add("@f", MySqlDbType.Date).Value = fechaPago
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ''' <summary>Tabla ISR vigente para la periodicidad SAT (SEMANAL/QUINCENAL
    ''' por ahora) y el ingreso gravado del periodo. La fila vigente del tramo
    ''' gana (mayor vigente_desde que siga &lt;= fecha); el ISR = cuota_fija +
    ''' (ingreso - limite_inferior) * porcentaje_excedente / 100.</summary>
    Private Function CalcularIsr(cn As MySqlConnection, periodicidadSat As String, ingresoGravado As Decimal, fechaPago As Date) As Decimal?
        ' First the latest vigente_desde not after the payment date is picked for this
        ' periodicity, then the bracket with limite_inferior <= income <= limite_superior. Income
        ' outside every bracket returns Nothing, which the caller reports as a missing ISR table.
        Const sql = "SELECT limite_inferior, cuota_fija, porcentaje_excedente FROM nomina_fiscal_isr_tablas WHERE periodicidad=@periodicidad AND activo=1 AND vigente_desde <= @fecha AND vigente_desde = (SELECT MAX(vigente_desde) FROM nomina_fiscal_isr_tablas WHERE periodicidad=@periodicidad AND activo=1 AND vigente_desde <= @fecha) AND limite_inferior <= @ingreso AND limite_superior >= @ingreso LIMIT 1"
        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.Add("@periodicidad", MySqlDbType.VarString).Value = periodicidadSat
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fechaPago.Date
            cmd.Parameters.Add("@ingreso", MySqlDbType.Decimal).Value = ingresoGravado
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Dim limiteInferior As Decimal = dr.GetDecimal("limite_inferior")
                Dim cuotaFija As Decimal = dr.GetDecimal("cuota_fija")
                Dim porcentaje As Decimal = dr.GetDecimal("porcentaje_excedente")
                ' For example, income 2000.00, lower limit 1500.00, fixed fee 50.00 and 10% give
                ' 50 + 500 × 0.10 = 100.00.
                Return Math.Round(cuotaFija + ((ingresoGravado - limiteInferior) * porcentaje / 100D), 2)
            End Using
        End Using
    End Function

    Private Function CalcularSubsidio(cn As MySqlConnection, ingresoGravado As Decimal, diasPeriodo As Integer, fechaPago As Date) As Decimal?
        ' Configuración vigente del subsidio: porcentaje del UMA mensual y
        ' límite de ingreso mensual.
        Dim porcentajeUmaMensual As Decimal, limiteIngresoMensual As Decimal
        Using cmdC As New MySqlCommand("SELECT porcentaje_uma_mensual, limite_ingreso_mensual FROM nomina_fiscal_subsidio_config WHERE activo=1 AND vigente_desde <= @fecha AND (vigente_hasta IS NULL OR vigente_hasta >= @fecha) ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmdC.Parameters.Add("@fecha", MySqlDbType.Date).Value = fechaPago.Date
            Using dr = cmdC.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                porcentajeUmaMensual = dr.GetDecimal("porcentaje_uma_mensual")
                limiteIngresoMensual = dr.GetDecimal("limite_ingreso_mensual")
            End Using
        End Using

        Dim umaMensual As Decimal? = ObtenerUmaMensualVigente(cn, fechaPago)
        If umaMensual Is Nothing Then Return Nothing

        ' Límite del periodo: límite mensual / 30.4 días x días del periodo.
        Dim umaDiasPeriodo As Decimal = Math.Round(limiteIngresoMensual / 30.4D * diasPeriodo, 2)
        If ingresoGravado > umaDiasPeriodo Then
            Return 0D
        End If

        ' Subsidio mensual = porcentaje del UMA mensual; se prorratea a los días
        ' del periodo (30.4 días por mes) sin rebasar el mensual.
        Dim subsidioMensual As Decimal = Math.Round(umaMensual.Value * porcentajeUmaMensual / 100D, 2)
        ' For example, a monthly UMA of 3000.00 at 10% gives 300.00 per month, and 15 days give
        ' 300 / 30.4 × 15 = 148.03. For 31 days the prorated 305.92 is capped at 300.00.
        Return Math.Min(Math.Round(subsidioMensual / 30.4D * diasPeriodo, 2), subsidioMensual)
    End Function

    Private Function ObtenerUmaMensualVigente(cn As MySqlConnection, fecha As Date) As Decimal?
        ' UMA rows have no end date. The latest vigente_desde not after the date applies until a
        ' newer row exists.
        Using cmd As New MySqlCommand("SELECT valor_mensual FROM nomina_fiscal_uma_valores WHERE activo=1 AND vigente_desde <= @fecha ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha.Date
            Dim resultado = cmd.ExecuteScalar()
            If resultado Is Nothing OrElse resultado Is DBNull.Value Then Return Nothing
            Return Convert.ToDecimal(resultado)
        End Using
    End Function

    Private Function ObtenerUmaDiariaVigente(cn As MySqlConnection, fecha As Date) As Decimal?
        Using cmd As New MySqlCommand("SELECT valor_diario FROM nomina_fiscal_uma_valores WHERE activo=1 AND vigente_desde <= @fecha ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha.Date
            Dim resultado = cmd.ExecuteScalar()
            If resultado Is Nothing OrElse resultado Is DBNull.Value Then Return Nothing
            Return Convert.ToDecimal(resultado)
        End Using
    End Function

    Private Function ObtenerSbcVigente(cn As MySqlConnection, idEmpleadoReal As Integer, fecha As Date) As Decimal?
        ' The SBC is taken from the employee's history as captured, using the latest row in force
        ' at the payment date.
        Using cmd As New MySqlCommand("SELECT sbc FROM nomina_fiscal_sbc_historico WHERE id_empleado_real=@id AND activo=1 AND vigente_desde <= @fecha ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleadoReal
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha.Date
            Dim resultado = cmd.ExecuteScalar()
            If resultado Is Nothing OrElse resultado Is DBNull.Value Then Return Nothing
            Return Convert.ToDecimal(resultado)
        End Using
    End Function

    ''' <summary>IMSS obrero (seguridad social, deducción "001"): suma de cada
    ''' concepto con su tasa VIGENTE. base_calculo SBC_COMPLETO sobre el SBC
    ''' completo; SBC_EXCEDENTE_3UMA sobre SBC - (3 x UMA diario).</summary>
    Private Function CalcularImssObrero(cn As MySqlConnection, sbcDiario As Decimal, diasCotizados As Integer, fecha As Date) As Decimal?
        Dim umaDiario As Decimal? = ObtenerUmaDiariaVigente(cn, fecha)
        If umaDiario Is Nothing Then Return Nothing
        Dim total As Decimal = 0D
        Dim algunaTasa As Boolean = False
        ' Versión vigente más reciente por concepto: mayor vigente_desde que
        ' siga <= fecha.
        Dim sql As String = "SELECT t1.base_calculo, t1.porcentaje FROM nomina_fiscal_imss_tasas t1 WHERE t1.activo=1 AND t1.vigente_desde <= @fecha AND t1.vigente_desde = ( " &
            " SELECT MAX(t2.vigente_desde) FROM nomina_fiscal_imss_tasas t2 " &
            "  WHERE t2.concepto=t1.concepto AND t2.activo=1 AND t2.vigente_desde <= @fecha)"
        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.Add("@fecha", MySqlDbType.Date).Value = fecha.Date
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    algunaTasa = True
                    Dim baseCalculo As String = dr.GetString("base_calculo")
                    Dim porcentaje As Decimal = dr.GetDecimal("porcentaje")
                    Dim base As Decimal
                    If baseCalculo = "SBC_COMPLETO" Then
                        base = sbcDiario
                    ElseIf baseCalculo = "SBC_EXCEDENTE_3UMA" Then
                        ' For example, SBC 500.00 and daily UMA 100.00 give an excess base of 500
                        ' − 300 = 200.00. An SBC at or below 3 UMA gives 0.
                        base = Math.Max(0D, sbcDiario - (umaDiario.Value * 3D))
                    Else
                        ' Rows with any other base_calculo add nothing, but they still set
                        ' algunaTasa, so the result is 0 rather than Nothing.
                        Continue While
                    End If
                    ' Each concept adds base × rate × days, and rounding happens only once at the
                    ' end. For example, 500 × 0.625% × 7 = 21.875, which rounds to 21.88.
                    total += (base * porcentaje / 100D) * diasCotizados
                End While
            End Using
        End Using
        ' Nothing is returned only when no rate row exists at all; a total of zero is a valid
        ' result.
        If Not algunaTasa Then Return Nothing
        Return Math.Round(total, 2)
    End Function

    ''' <summary>Avisa de las tablas fiscales (ISR, UMA, subsidio, cuotas IMSS)
    ''' cuya vigencia más reciente cargada tiene más de 13 meses, para que se
    ''' incorpore la nueva tabla oficial desde la fuente primaria. No bloquea
    ''' nada -- solo avisa.</summary>
    Public Function VerificarVigenciaTablasFiscales(cn As MySqlConnection) As List(Of String)
        Dim avisos As New List(Of String)
        VerificarVigenciaTabla(cn, "nomina_fiscal_isr_tablas", "Tablas ISR (Art. 96 LISR / Anexo 8 RMF, publicado por el SAT cada diciembre/enero)", avisos)
        VerificarVigenciaTabla(cn, "nomina_fiscal_uma_valores", "Valores de UMA (INEGI, publicado cada febrero)", avisos)
        VerificarVigenciaTabla(cn, "nomina_fiscal_subsidio_config", "Subsidio para el Empleo (decreto DOF, publicado cada diciembre/enero)", avisos)
        VerificarVigenciaTabla(cn, "nomina_fiscal_imss_tasas", "Cuotas IMSS (LSS, rara vez cambia pero hay que confirmar cada año)", avisos)
        Return avisos
    End Function

    Private Sub VerificarVigenciaTabla(cn As MySqlConnection, tabla As String, etiqueta As String, avisos As List(Of String))
        ' tabla is placed into the SQL text directly. It must name a table that has activo and
        ' vigente_desde columns.
        Using cmd As New MySqlCommand("SELECT MAX(vigente_desde) FROM " & tabla & " WHERE activo=1", cn)
            Dim resultado = cmd.ExecuteScalar()
            If resultado Is Nothing OrElse resultado Is DBNull.Value Then
                avisos.Add(etiqueta & ": no hay ninguna tabla cargada todavía.")
                Return
            End If
            Dim ultimoVigente As Date = Convert.ToDateTime(resultado)
            ' A table exactly 13 months old does not warn yet; one day later it does. This only
            ' adds a warning and never blocks stamping.
            If ultimoVigente.AddMonths(13) < Date.Today Then ' más de un ciclo anual completo sin tabla nueva
                avisos.Add(etiqueta & ": la vigencia más reciente cargada es del " & ultimoVigente.ToString("yyyy-MM-dd") & " (hace más de 13 meses). Verificar si ya hay una tabla más nueva publicada y cargarla con una migración nueva, leyendo la fuente primaria oficial de ese año -- nunca copiar de un blog o calculadora de terceros.")
            End If
        End Using
    End Sub

End Module
