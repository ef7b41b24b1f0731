Imports MySql.Data.MySqlClient

''' <summary>
''' Proceso de baja del personal.
'''
''' Un calculo bien hecho, hecho a mano: lo que la que hace la baja junta en pedazos
''' de papel, aqui queda guardado con su memoria, la carta de renuncia y el IMSS.
'''
''' Vocabulario (tipos de baja):
'''   RENUNCIA            - el empleado renuncia por su voluntad.
'''   MUTUO_ACUERDO       - convienen terminar a gusto las dos partes.
'''   TERMINO_CONTRATO    - se cumplio el plazo del contrato.
'''   DESPIDO_JUSTIFICADO - el patron rescinde por causa legal (art. 47 LFT).
'''   DESPIDO_INJUSTIFICADO - el patron cesa al empleado por decision propia.
'''
''' 3 meses y 20 dias por ano solo aplican al despido injustificado; la prima
''' de antiguedad, a los despidos y al que tiene 15 anos o mas de servicio;
''' los dias de salario trabajados y el aguinaldo proporcional, si.
''' </summary>
Module modRhBajas

    ' Salario minimo general de partida: el tope de los 2 minimos (para la
    ' prima de antiguedad) se toma con el MINIMO GENERAL. Se usa el ultimo
    ' que se haya capturado en una baja (UltimoSalarioMinimo); este valor es
    ' solo de partida: se puede corregir en el proceso.
    Public Const SalarioMinimoPorOmision As Decimal = 315.04D

    ' Factor de integracion del salario (Art. 89 de la Ley).
    Private Const FactorIntegracionLey As Decimal = 1.0493D

    ''' <summary>Tipos de baja, en su orden normal (uso interno).</summary>
    Public ReadOnly Tipos As String() = {
        "RENUNCIA", "MUTUO_ACUERDO", "TERMINO_CONTRATO",
        "DESPIDO_JUSTIFICADO", "DESPIDO_INJUSTIFICADO"}

    ''' <summary>Como aparece cada tipo de baja en la pantalla (en su idioma).</summary>
    Public Function NombreTipo(tipo As String) As String
        Select Case tipo
            Case "RENUNCIA" : Return "Renuncia voluntaria"
            Case "MUTUO_ACUERDO" : Return "Mutuo acuerdo"
            Case "TERMINO_CONTRATO" : Return "Término de contrato"
            Case "DESPIDO_JUSTIFICADO" : Return "Despido justificado (rescisión)"
            Case "DESPIDO_INJUSTIFICADO" : Return "Despido injustificado"
            ' Unknown codes are shown as they are.
            Case Else : Return tipo
        End Select
    End Function

    ''' <summary>Clave del motivo en el IMSS (las que conocemos).</summary>
    Public Function MotivoImss(tipo As String) As String
        Select Case tipo
            Case "TERMINO_CONTRATO" : Return "1"   ' Termino de contrato
            Case "RENUNCIA", "MUTUO_ACUERDO" : Return "2"   ' Decision del trabajador / mutuo
            Case "DESPIDO_JUSTIFICADO" : Return "8"   ' Su contrato fue rescindido (despido)
            ' This branch covers DESPIDO_INJUSTIFICADO and any unknown code.
            Case Else : Return "6"   ' Cese por decision del patron
        End Select
    End Function

    ''' <summary>Anos cumplidos y ano en curso (fraccion) al dia de la baja.</summary>
    Public Sub Antiguedad(ingreso As Date, baja As Date,
                          ByRef cumplidos As Integer, ByRef fraccion As Decimal)
        ' fechaFin is the day after the exit, so the exit day counts as served. Example: entry
        ' 2020-03-10 and exit 2023-03-09 give fechaFin 2023-03-10, cumplidos 3 and fraccion 0.
        Dim fechaFin = baja.Date.AddDays(1)
        cumplidos = 0
        While ingreso.Date.AddYears(cumplidos + 1) <= fechaFin
            cumplidos += 1
        End While
        Dim ultimoAniv = ingreso.Date.AddYears(cumplidos)
        ' The fraction is the days since the last anniversary over 365. It stays between 0 and 1,
        ' and reaches 1 only over a 366-day span.
        fraccion = CDec((fechaFin - ultimoAniv).Days) / 365D
        ' The fraction goes negative only when the exit is more than a day before the entry.
        ' Calcular rejects that case earlier; here cumplidos is then 0 and the fraction is clamped
        ' to 0.
        If fraccion < 0 Then fraccion = 0
    End Sub
    Private Function Redondear(v As Decimal) As Decimal
        Return Math.Round(v, 2, MidpointRounding.AwayFromZero)
    End Function

    Private Sub Agregar(r As ResultadoBaja, clave As String, concepto As String,
                        tipo As String, dias As Decimal, importe As Decimal, detalle As String)
        ' Days round with the .NET default to-even rule; amounts round away from zero through
        ' Redondear.
        r.Conceptos.Add(New ConceptoBaja With {
            .Clave = clave, .Concepto = concepto, .Tipo = tipo,
            .Dias = Math.Round(dias, 2), .Importe = Redondear(importe), .Detalle = detalle})
    End Sub

    ''' <summary>
    ''' Corre el proceso y deja el resultado listo (sin guardar nada aun). Lanza
    ''' una InvalidOperationException con mensaje claro si el empleado no permite
    ''' calcular (por ejemplo, si no tiene fecha de ingreso).
    ''' </summary>
    Public Function Calcular(cn As MySqlConnection, idEmpleado As Integer, tipo As String,
                             fechaBaja As Date, diasSalarioPendiente As Decimal,
                             salarioMinimo As Decimal, descontarUniformes As Boolean,
                             otrosPagos As Decimal, textoOtrosPagos As String,
                             otrasDeducciones As Decimal, textoOtrasDeducciones As String) As ResultadoBaja
        ' Tipo must match one of Tipos exactly, case included. An unknown type throws before any
        ' query runs.
        If Array.IndexOf(Tipos, tipo) < 0 Then
            Throw New ArgumentException("Tipo de baja inválido: " & tipo)
        End If
        ' A zero or negative minimum wage falls back to the default. It only feeds the cap of the
        ' prima de antigüedad.
        If salarioMinimo <= 0 Then salarioMinimo = SalarioMinimoPorOmision
        Dim r As New ResultadoBaja With {
            .IdEmpleado = idEmpleado, .Tipo = tipo, .FechaBaja = fechaBaja.Date,
            .DiasSalarioPendiente = diasSalarioPendiente, .SalarioMinimo = salarioMinimo}

        '---- el empleado ----
        Dim sueldo As Decimal = 0, tipoPago = "", fechaIngreso As Date?
        Using cmd As New MySqlCommand("SELECT IFNULL(sueldo,0) AS sueldo, IFNULL(tipo_pago,'') AS tipo_pago, COALESCE(fecha_ingreso, DATE(fecha_alta)) AS ingreso FROM empleadosreal WHERE id=@e", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New InvalidOperationException("El empleado no existe.")
                sueldo = Convert.ToDecimal(rd("sueldo"))
                tipoPago = rd("tipo_pago").ToString().ToUpperInvariant()
                ' When fecha_ingreso is NULL, the entry date is the date part of fecha_alta. The
                ' error below is reached only when both are NULL.
                If Not Convert.IsDBNull(rd("ingreso")) Then fechaIngreso = Convert.ToDateTime(rd("ingreso")).Date
            End Using
        End Using
        If fechaIngreso Is Nothing Then
            Throw New InvalidOperationException("El empleado no tiene fecha de ingreso: captúrala antes de calcular la baja.")
        End If
        r.FechaIngreso = fechaIngreso.Value
        If fechaBaja.Date < fechaIngreso.Value Then Throw New InvalidOperationException("La fecha de baja es anterior al ingreso.")

        '---- salario: historial laboral, si no el catalogo (1 aviso) ----
        Dim sd As Decimal = 0, sdi As Decimal = 0
        Using cmd As New MySqlCommand("SELECT salario_diario, salario_diario_integrado FROM rh_salarios WHERE id_empleado_real=@e AND vigencia_hasta IS NULL ORDER BY vigencia_desde DESC, id DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then
                    sd = Convert.ToDecimal(rd("salario_diario"))
                    sdi = Convert.ToDecimal(rd("salario_diario_integrado"))
                End If
            End Using
        End Using
        If sd <= 0 Then
            Dim periodo As Decimal = 1
            Select Case tipoPago
                Case "SEMANAL" : periodo = 7
                Case "CATORCENAL", "CATORCENA" : periodo = 14
                Case "QUINCENAL" : periodo = 15
                Case "MENSUAL" : periodo = 30
            End Select
            ' This is the fallback: catalog pay over the period days, e.g. QUINCENAL 4,500.00
            ' gives 300.00. An empty or unrecognized tipo_pago treats the pay as already daily. A
            ' zero catalog pay leaves sd at 0 and throws below.
            sd = Redondear(sueldo / periodo)
            r.Avisos.Add("El empleado no tiene salario en su historial laboral: se tomó el sueldo del catálogo (" & If(tipoPago = "", "diario", tipoPago.ToLowerInvariant()) & "). Revísalo.")
        End If
        If sd <= 0 Then Throw New InvalidOperationException("El empleado no tiene salario: no se puede calcular la baja.")
        If sdi <= 0 Then
            ' Example: 300.00 × 1.0493 = 314.79.
            sdi = Redondear(sd * FactorIntegracionLey)
            r.Avisos.Add("No hay salario diario integrado: se usó el factor de ley (" & FactorIntegracionLey.ToString("0.0000") & ").")
        End If
        r.SalarioDiario = sd : r.SalarioDiarioIntegrado = sdi

        '---- antiguedad ----
        Dim cumplidos As Integer, fraccion As Decimal
        Antiguedad(fechaIngreso.Value, fechaBaja, cumplidos, fraccion)
        Dim anios = CDec(cumplidos) + fraccion
        ' The years are rounded only for storage; the calculations below use the unrounded anios.
        r.AniosServicio = Math.Round(anios, 3)

        '---- esquema del empleado (vacaciones y aguinaldo, del que marca la ley) ----
        modRhVacacionesLey.SembrarEsquemaLey(cn)
        Dim idEsquema As Integer = 0
        Using cmd As New MySqlCommand("SELECT id_prestacion_esquema FROM rh_empleado_prestaciones WHERE id_empleado_real=@e AND vigencia_hasta IS NULL ORDER BY vigencia_desde DESC, id DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            Dim ev = cmd.ExecuteScalar()
            If ev IsNot Nothing AndAlso Not Convert.IsDBNull(ev) Then idEsquema = Convert.ToInt32(ev)
        End Using
        If idEsquema = 0 Then idEsquema = modRhVacacionesLey.IdEsquemaLey(cn)

        ' 15 days and 25% apply only when no scheme row is found.
        Dim diasAguinaldo As Decimal = 15, pctVac As Decimal = 25
        Using cmd As New MySqlCommand("SELECT dias_aguinaldo, prima_vacacional_pct FROM rh_prestacion_esquemas WHERE id=@i", cn)
            cmd.Parameters.AddWithValue("@i", idEsquema)
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then diasAguinaldo = Convert.ToDecimal(rd("dias_aguinaldo")) : pctVac = Convert.ToDecimal(rd("prima_vacacional_pct"))
            End Using
        End Using

        '===================== Percepciones =====================
        '---- dias trabajados pendientes de pago ----
        If diasSalarioPendiente > 0 Then
            Agregar(r, "SALARIO", "Salario pendiente de pago", "PERCEPCION",
                    diasSalarioPendiente, diasSalarioPendiente * sd,
                    diasSalarioPendiente.ToString("0.##") & " día(s) × " & sd.ToString("N2"))
        End If

        '---- vacaciones no gozadas y prima vacacional ----
        ' La regla en la empresa: si ya cumplio un aniversario y ni siquiera
        ' tiene periodos generados, las vacaciones vencidas no se "inventan":
        ' quedaron perdidas hasta que se le regularicen. Aqui se le avisa para
        ' que genere sus periodos y recalcule, para no regalar nada.
        Dim saldoVencido As Decimal = 0, nPeriodos As Integer = 0
        ' n counts every period, open or closed. The balance adds only open periods not yet
        ' prescribed on the exit date.
        Using cmd As New MySqlCommand("SELECT COUNT(*) AS n, IFNULL(SUM(CASE WHEN cerrado=0 AND fecha_prescripcion >= @f THEN dias_saldo ELSE 0 END),0) AS saldo FROM rh_vacacion_periodos WHERE id_empleado_real=@e", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            cmd.Parameters.AddWithValue("@f", fechaBaja.Date)
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then
                    nPeriodos = Convert.ToInt32(rd("n"))
                    saldoVencido = Convert.ToDecimal(rd("saldo"))
                End If
            End Using
        End Using
        ' This is a warning only: with no periods the expired balance is 0, and only the
        ' proportional part is paid.
        If cumplidos >= 1 AndAlso nPeriodos = 0 Then
            r.Avisos.Add("Tiene " & cumplidos & " año(s) cumplidos y NINGÚN periodo de vacaciones registrado: las vacaciones vencidas no se incluyeron. Genera sus periodos en Vacaciones de ley y recalcula.")
        End If
        Dim diasCorresp = modRhVacacionesLey.DiasDeAnio(cn, idEsquema, cumplidos + 1)
        ' This is the days of the service year in course (cumplidos + 1) times the fraction, e.g.
        ' 12 days × 0.5 = 6.00.
        Dim proporcional = Math.Round(CDec(diasCorresp) * fraccion, 2)
        Dim diasVac = saldoVencido + proporcional
        If diasVac > 0 Then
            Agregar(r, "VACACIONES", "Vacaciones no gozadas", "PERCEPCION",
                    diasVac, diasVac * sd,
                    saldoVencido.ToString("0.##") & " vencidos + " & proporcional.ToString("0.##") &
                    " proporcionales (" & diasCorresp & " días del año " & (cumplidos + 1) & " × " & fraccion.ToString("0.000") & ")")
            ' The base is the whole vacation amount, expired plus proportional.
            Agregar(r, "PRIMA_VAC", "Prima vacacional " & pctVac.ToString("0.##") & "%", "PERCEPCION",
                    0, diasVac * sd * pctVac / 100,
                    "Sobre las vacaciones de arriba")
        End If

        '---- aguinaldo proporcional ----
        Dim inicioAnio As New Date(fechaBaja.Year, 1, 1)
        Dim desde = If(fechaIngreso.Value > inicioAnio, fechaIngreso.Value, inicioAnio)
        Dim diasAg = (fechaBaja.Date - desde).Days + 1
        If diasAg > 0 AndAlso diasAguinaldo > 0 Then
            ' Days run inclusive from the later of entry or 1 January. Example: 1 January to 30
            ' June 2024 is 182 days, and 15 × 182 / 365 = 7.48 days. A full leap year gives 366
            ' days, and the Min keeps the share from passing the scheme's days.
            Dim parteAg = Math.Min(diasAguinaldo, Math.Round(diasAguinaldo * diasAg / 365D, 2))
            Agregar(r, "AGUINALDO", "Aguinaldo proporcional", "PERCEPCION",
                    parteAg, parteAg * sd,
                    diasAg & " días de " & fechaBaja.Year & " de 365 sobre " & diasAguinaldo.ToString("0.##") & " días")
            r.Avisos.Add("Aguinaldo: si ya se le pagó un anticipo este año, descuéntalo en 'Otras deducciones'.")
        End If

        '--- indemnizacion constitucional y 20 dias (solo injustificado) ---
        If tipo = "DESPIDO_INJUSTIFICADO" Then
            Agregar(r, "INDEM_3M", "Indemnización constitucional (3 meses)", "PERCEPCION",
                    3 * 30, 3 * 30 * sdi,
                    "90 días × salario integrado " & sdi.ToString("N2") & " (art. 48 LFT)")
            ' This uses fractional years: 2.5 years gives 50 days × sdi.
            Agregar(r, "INDEM_20D", "20 días por año de servicio", "PERCEPCION",
                    20 * anios, 20 * anios * sdi,
                    "20 × " & anios.ToString("0.000") & " años × salario integrado (art. 50 fr. II LFT)")
        End If

        '--- prima de antiguedad (12 dias por ano, tope 2 minimos) ---
        If tipo = "DESPIDO_INJUSTIFICADO" OrElse tipo = "DESPIDO_JUSTIFICADO" OrElse anios >= 15 Then
            ' Example: sd 800.00 with minimum 315.04 is capped at 630.08; 3 years give 36 days and
            ' 22,682.88. The premium applies to either dismissal at any seniority, and to every
            ' type from 15 years on.
            Dim tope = Math.Min(sd, 2 * salarioMinimo)
            Agregar(r, "PRIMA_ANT", "Prima de antigüedad", "PERCEPCION",
                    12 * anios, 12 * anios * tope,
                    "12 × " & anios.ToString("0.000") & " años × " & tope.ToString("N2") &
                    If(tope < sd, " (tope: 2 salarios mínimos)", "") & " (art. 162 LFT)")
        ElseIf anios >= 1 Then
            r.Avisos.Add("Prima de antigüedad: no aplica (se paga a los despedidos o con 15 años o más de servicio).")
        End If

        '--- pesos extra que trae la que hace la baja ---
        If otrosPagos > 0 Then
            Agregar(r, "OTROS_PAGOS", If(String.IsNullOrWhiteSpace(textoOtrosPagos), "Otros pagos / convenio", textoOtrosPagos.Trim()),
                    "PERCEPCION", 0, otrosPagos, "Capturado a mano")
        End If

        '===================== Deducciones ============================
        ' Para el ISR: el disponible es todo lo que se le va a dar, antes
        ' de prestamos/uniformes/otras.
        Dim disponibleIsr As Decimal = r.TotalPercepciones
        '---- retencion de ISR ----
        RetenerIsr(cn, r, tipo, fechaBaja.Date, sd, cumplidos, fraccion, disponibleIsr)

        '---- prestamos que QUEDEN a deber hasta la baja ----
        ' El descuento real (mensualidades con recibo) se aplica al
        ' CONFIRMAR; antes se previsualiza aqui cuanto le queda al ex
        ' trabajador.
        Dim saldoPrestamos As Decimal = 0
        Using cmd As New MySqlCommand("SELECT IFNULL(SUM(saldo_pendiente),0) FROM prestamos_empleados WHERE id_empleado_real=@e AND estado='ACTIVO'", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            saldoPrestamos = Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
        If saldoPrestamos > 0 Then
            ' ISR was deducted first, then loans, uniforms and other deductions, each capped at
            ' what is left. The later ones absorb any shortfall. The part of a loan that does not
            ' fit stays as its balance and is shown in the detail.
            Dim dPres = Math.Min(saldoPrestamos, disponibleIsr)
            Agregar(r, "PRESTAMOS", "Saldo de préstamos de la empresa", "DEDUCCION",
                    0, dPres,
                    "Saldo " & saldoPrestamos.ToString("N2") &
                    If(dPres < saldoPrestamos, " — queda por cobrar " & (saldoPrestamos - dPres).ToString("N2"), ""))
            disponibleIsr -= dPres
        End If

        '---- uniformes no devueltos ----
        If descontarUniformes Then
            ' Nothing is passed as the transaction because none is open during the calculation.
            Dim pend = modRhUniformes.ImportePendiente(cn, idEmpleado, Nothing)
            If pend > 0 Then
                ' Same cap as loans: only what remains after ISR and loans can be taken for
                ' uniforms.
                Dim du = Math.Min(pend, disponibleIsr)
                Agregar(r, "UNIFORMES", "Uniformes no devueltos", "DEDUCCION",
                        0, du, "Valor a costo " & pend.ToString("N2") &
                        If(du < pend, " — descuento parcial", ""))
                disponibleIsr -= du
            End If
        End If

        If otrasDeducciones > 0 Then
            ' Other deductions come last and are capped at what remains after ISR, loans and
            ' uniforms.
            Dim do2 = Math.Min(otrasDeducciones, disponibleIsr)
            Agregar(r, "OTRAS_DED", If(String.IsNullOrWhiteSpace(textoOtrasDeducciones), "Otras deducciones", textoOtrasDeducciones.Trim()),
                    "DEDUCCION", 0, do2, "Capturado a mano")
        End If

        '---- creditos con retencion: al terminar la relacion laboral mueren
        '     (se dan de baja en el IMSS por otra via). NO se descuentan: se
        '     avisa para que el RH los cancele ante la institucion.
        Using cmd As New MySqlCommand("SELECT COUNT(*), IFNULL(SUM(saldo_actual),0) FROM rh_creditos WHERE id_empleado_real=@e AND activo=1", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            Using rd = cmd.ExecuteReader()
                ' Credits are only reported; they never change the totals or the available amount.
                If rd.Read() AndAlso Convert.ToInt32(rd(0)) > 0 Then
                    r.Avisos.Add("Tiene " & Convert.ToInt32(rd(0)) & " crédito(s) con retención (saldo " & Convert.ToDecimal(rd(1)).ToString("N2") & "): no se descuentan del finiquito; da el aviso de baja a la institución que corresponda.")
                End If
            End Using
        End Using

        Return r
    End Function
    ''' <summary>Importe de un concepto por clave (0 si no hay).</summary>
    Private Function ImporteDe(r As ResultadoBaja, clave As String) As Decimal
        Dim tot = 0D
        ' This adds every concept with the key and returns 0 when there is none.
        For Each c In r.Conceptos
            If c.Clave = clave Then tot += c.Importe
        Next
        Return tot
    End Function
    Private Function DiasDe(r As ResultadoBaja, clave As String) As Decimal
        Dim tot = 0D
        For Each c In r.Conceptos
            If c.Clave = clave Then tot += c.Dias
        Next
        Return tot
    End Function

    ''' <summary>
    ''' ISR estimado del finiquito: el salario y las vacaciones se gravan como
    ''' periodo con la tarifa diaria (menos el subsidio); el aguinaldo y la prima
    ''' vacacional gravados (y en renuncia los otros pagos) como ingreso
    ''' extraordinario con el art. 174 RLISR sobre la tarifa mensual; la
    ''' separacion (90 dias, los 20 por ano, la prima de antiguedad y, si no es
    ''' renuncia, los otros pagos) exenta hasta 90 UMA por ano de servicio y lo
    ''' demas a la tasa efectiva del ultimo sueldo mensual. Se agrega como
    ''' deduccion y se resta del disponible.
    ''' </summary>
    Private Sub RetenerIsr(cn As MySqlConnection, r As ResultadoBaja, tipo As String,
                           fechaBaja As Date, sd As Decimal, cumplidos As Integer, fraccion As Decimal,
                           ByRef disponible As Decimal)
        If r.TotalPercepciones <= 0 Then Exit Sub
        Dim uma = modCalculoFiscalNomina.ObtenerUmaDiariaVigente(cn, fechaBaja)
        ' Without UMA or a monthly table, no ISR concept is added and disponible is left
        ' untouched. The exit can still be calculated, with the warning.
        If Not uma.HasValue Then
            r.Avisos.Add("ISR: no hay valor de UMA vigente en el sistema, así que NO se calculó la retención. Cárgalo en Fiscal y recalcula.")
            Exit Sub
        End If
        ' The monthly base is sd × 30.4, e.g. 300.00 daily gives 9,120.00. It is the reference
        ' salary for both the extraordinary and the separation parts.
        Dim baseBruta = Redondear(sd * 30.4D)
        Dim isrMensual = modCalculoFiscalNomina.CalcularIsr(cn, "MENSUAL", baseBruta, fechaBaja)
        If Not isrMensual.HasValue Then
            r.Avisos.Add("ISR: no hay tabla mensual de ISR vigente en el sistema, así que NO se calculó la retención. Cárgala en Fiscal y recalcula.")
            Exit Sub
        End If
        Dim renunc = (tipo = "RENUNCIA")
        Dim otrosPagos = ImporteDe(r, "OTROS_PAGOS")

        ' 1) Sueldo y vacaciones: se gravan como PERIODO -> tarifa diaria.
        Dim isrTotal As Decimal = 0, partes As New List(Of String)()
        Dim gravadoSr = ImporteDe(r, "SALARIO") + ImporteDe(r, "VACACIONES")
        Dim diasSr = DiasDe(r, "SALARIO") + DiasDe(r, "VACACIONES")
        If gravadoSr > 0 AndAlso diasSr > 0 Then
            ' The days are rounded to a whole number, at least 1. The daily table is applied to
            ' the average daily amount and then multiplied back. Example: 16.4 days and 4,920
            ' taxed give 16 days of 307.50 each. The subsidy is subtracted after rounding, and the
            ' result never goes below 0.
            Dim nDias = Math.Max(1, CInt(Math.Round(diasSr, MidpointRounding.AwayFromZero)))
            Dim isrDiario = modCalculoFiscalNomina.CalcularIsr(cn, "DIARIA", gravadoSr / nDias, fechaBaja)
            Dim subsidio = modCalculoFiscalNomina.CalcularSubsidio(cn, gravadoSr, nDias, fechaBaja).GetValueOrDefault()
            If isrDiario.HasValue Then
                Dim isrSr = Math.Max(0D, Redondear(isrDiario.Value * nDias) - subsidio)
                isrTotal += isrSr
                partes.Add("sueldo y vacaciones " & isrSr.ToString("N2"))
            Else
                ' A missing daily table skips only this first part; the extraordinary and
                ' separation parts still run.
                r.Avisos.Add("ISR: no hay tabla diaria vigente; el salario y las vacaciones se quedaron sin retención.")
            End If
        End If

        ' 2) Extraordinarios: aguinaldo (lo que pasa de 30 UMA), prima
        '    vacacional (lo que pasa de 15 UMA) y, en renuncia, los otros
        '    pagos. Art. 174 RLISR: el ingreso se lleva a mensual (/ 365 × 30.4),
        '    se suma al sueldo mensual, y la diferencia de ISR se aplica en
        '    proporcion al ingreso.
        Dim gravAg = Math.Max(0D, ImporteDe(r, "AGUINALDO") - 30 * uma.Value)
        Dim gravVac = Math.Max(0D, ImporteDe(r, "PRIMA_VAC") - 15 * uma.Value)
        ' Other payments enter here only on RENUNCIA and go to the separation group otherwise, so
        ' each amount is taxed in exactly one of the two groups.
        Dim gravExtra = gravAg + gravVac + If(renunc, otrosPagos, 0D)
        If gravExtra > 0 Then
            Dim isrMensualBruto = gravExtra / 365D * 30.4D
            Dim isrMensualExtra = modCalculoFiscalNomina.CalcularIsr(cn, "MENSUAL", baseBruta + isrMensualBruto, fechaBaja)
            If isrMensualExtra.HasValue Then
                ' This is the art. 174 method. The extra is brought to a monthly amount, and the
                ' ISR increase it causes over the plain monthly salary is divided by that amount.
                ' The resulting rate applies to the whole extra. Example: 3,650 taxed becomes
                ' 304.00 monthly; if the ISR rises by 30.40, the rate is 10% and 365.00 is
                ' withheld.
                Dim isrExtra = Redondear(gravExtra * Math.Max(0D, isrMensualExtra.Value - isrMensual.Value) / isrMensualBruto)
                isrTotal += isrExtra
                partes.Add("aguinaldo/prima vac. gravados " & isrExtra.ToString("N2"))
            End If
        End If

        ' 3) Separacion: 90 dias + los 20 por ano + prima de antiguedad.
        '    Exentos 90 UMA por ano de servicio (mas de medio ano cuenta como
        '    ano); lo demas a la tasa efectiva del ISR del sueldo mensual.
        Dim gravExt = ImporteDe(r, "INDEM_3M") + ImporteDe(r, "INDEM_20D") + ImporteDe(r, "PRIMA_ANT") +
                      If(renunc, 0D, otrosPagos)
        If gravExt > 0 Then
            ' A partial year over one half counts as a whole year, and at least one year is always
            ' exempt. Example: 4 years plus 0.6 gives 5, so 450 UMA are exempt.
            Dim a30 = Math.Max(1, cumplidos + If(fraccion > 0.5D, 1, 0))
            Dim expa = 90D * uma.Value * a30
            Dim gravado = Math.Max(0D, gravExt - expa)
            If gravado > 0 Then
                ' The separation rate is the monthly ISR of the last salary over baseBruta.
                ' baseBruta is positive because Calcular already required sd above 0.
                Dim isrExtra = Redondear(gravado * isrMensual.Value / baseBruta)
                isrTotal += isrExtra
                partes.Add("separación: " & gravado.ToString("N2") & " gravado × tasa " & ((isrMensual.Value / baseBruta) * 100D).ToString("0.00") & "%")
            Else
                partes.Add("separación exenta (" & expa.ToString("N2") & ")")
            End If
        End If

        r.Avisos.Add("ISR calculado con los arts. 93, 96 LISR y 174 RLISR (UMA " & uma.Value.ToString("N2") & "): es una retención estimada; el timbrado del finiquito lo define el contador.")
        If isrTotal > 0 Then
            ' The withholding is capped at what is still available, so ISR alone cannot take the
            ' net below 0.
            Dim bISR = Math.Min(Redondear(isrTotal), disponible)
            Agregar(r, "ISR", "ISR retenido", "DEDUCCION", 0, bISR, String.Join("; ", partes))
            disponible -= bISR
        End If
    End Sub

    ''' <summary>
    ''' Guarda la baja como BORRADOR (o actualiza si ya existia uno). Reemplaza los
    ''' conceptos de un golpe. Regresa el id de la baja.
    ''' </summary>
    Public Function GuardarBorrador(cn As MySqlConnection, r As ResultadoBaja,
                                    motivo As String, fechaCarta As Date?,
                                    observaciones As String, usuario As String) As Integer
        Dim id As Integer
        Using tx = cn.BeginTransaction()
            ' buscar un borrador existente del mismo empleado
            Dim idExistente As Integer = 0
            ' Only the newest draft of the employee is reused. Saving again overwrites its header
            ' and replaces all its concepts.
            Using cmd As New MySqlCommand("SELECT id FROM rh_bajas WHERE id_empleado_real=@e AND estado='BORRADOR' ORDER BY id DESC LIMIT 1", cn, tx)
                cmd.Parameters.AddWithValue("@e", r.IdEmpleado)
                Dim v = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso Not Convert.IsDBNull(v) Then idExistente = Convert.ToInt32(v)
            End Using

            Dim pasarDatos = Sub(cmd As MySqlCommand)
                                 cmd.Parameters.AddWithValue("@e", r.IdEmpleado)
                                 cmd.Parameters.AddWithValue("@t", r.Tipo)
                                 cmd.Parameters.AddWithValue("@m", If(String.IsNullOrWhiteSpace(motivo), CType(DBNull.Value, Object), motivo.Trim()))
                                 cmd.Parameters.AddWithValue("@fc", If(fechaCarta.HasValue, CType(fechaCarta.Value.Date, Object), DBNull.Value))
                                 cmd.Parameters.AddWithValue("@fb", r.FechaBaja)
                                 cmd.Parameters.AddWithValue("@fi", r.FechaIngreso)
                                 cmd.Parameters.AddWithValue("@an", r.AniosServicio)
                                 cmd.Parameters.AddWithValue("@sd", r.SalarioDiario)
                                 cmd.Parameters.AddWithValue("@sdi", r.SalarioDiarioIntegrado)
                                 cmd.Parameters.AddWithValue("@sm", r.SalarioMinimo)
                                 cmd.Parameters.AddWithValue("@dp", r.DiasSalarioPendiente)
                                 cmd.Parameters.AddWithValue("@tp", r.TotalPercepciones)
                                 cmd.Parameters.AddWithValue("@td", r.TotalDeducciones)
                                 cmd.Parameters.AddWithValue("@n", r.Neto)
                                 ' The IMSS reason is derived from the type at save time, and
                                 ' Confirmar later reads it from the row.
                                 cmd.Parameters.AddWithValue("@mi", MotivoImss(r.Tipo))
                                 cmd.Parameters.AddWithValue("@o", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), observaciones.Trim()))
                                 cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                             End Sub

            If idExistente = 0 Then
                Using cmd As New MySqlCommand("INSERT INTO rh_bajas " &
                    "(id_empleado_real, tipo, motivo, fecha_carta, fecha_baja, fecha_ingreso, anios_servicio, salario_diario, salario_diario_integrado, salario_minimo, dias_salario_pendiente, total_percepciones, total_deducciones, neto, estado, motivo_imss, observaciones, usuario) " &
                    "VALUES (@e,@t,@m,@fc,@fb,@fi,@an,@sd,@sdi,@sm,@dp,@tp,@td,@n,'BORRADOR',@mi,@o,@u)", cn, tx)
                    pasarDatos(cmd)
                    cmd.ExecuteNonQuery()
                    id = CInt(cmd.LastInsertedId)
                End Using
            Else
                Using cmd As New MySqlCommand("UPDATE rh_bajas SET " &
                    "id_empleado_real=@e, tipo=@t, motivo=@m, fecha_carta=@fc, fecha_baja=@fb, fecha_ingreso=@fi, anios_servicio=@an, " &
                    "salario_diario=@sd, salario_diario_integrado=@sdi, salario_minimo=@sm, dias_salario_pendiente=@dp, " &
                    "total_percepciones=@tp, total_deducciones=@td, neto=@n, motivo_imss=@mi, observaciones=@o, usuario=@u " &
                    "WHERE id=@id", cn, tx)
                    pasarDatos(cmd)
                    cmd.Parameters.AddWithValue("@id", idExistente)
                    cmd.ExecuteNonQuery()
                End Using
                ' Concepts are deleted and re-inserted in the same transaction, so a failure
                ' leaves the previous draft as it was.
                Using cmd As New MySqlCommand("DELETE FROM rh_baja_conceptos WHERE id_baja=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", idExistente)
                    cmd.ExecuteNonQuery()
                End Using
                id = idExistente
            End If

            Dim ord = 0
            For Each c In r.Conceptos
                ord += 1
                ' orden follows the list order of r.Conceptos, starting at 1.
                Using cmd As New MySqlCommand("INSERT INTO rh_baja_conceptos (id_baja, orden, clave, concepto, tipo, dias, importe, detalle) VALUES (@b,@o,@c,@n,@t,@d,@i,@x)", cn, tx)
                    cmd.Parameters.AddWithValue("@b", id)
                    cmd.Parameters.AddWithValue("@o", ord)
                    cmd.Parameters.AddWithValue("@c", c.Clave)
                    cmd.Parameters.AddWithValue("@n", c.Concepto)
                    cmd.Parameters.AddWithValue("@t", c.Tipo)
                    cmd.Parameters.AddWithValue("@d", c.Dias)
                    cmd.Parameters.AddWithValue("@i", c.Importe)
                    cmd.Parameters.AddWithValue("@x", If(String.IsNullOrEmpty(c.Detalle), DBNull.Value, CType(c.Detalle, Object)))
                    cmd.ExecuteNonQuery()
                End Using
            Next

            tx.Commit()
        End Using
        Return id
    End Function

    ''' <summary>
    ''' Confirma la baja: el empleado queda inactivo, su historia laboral se cierra,
    ''' le genera el movimiento de baja al IMSS. Todo en una sola transaccion:
    ''' se guarda todo o nada.
    ''' </summary>
    Public Sub Confirmar(cn As MySqlConnection, idBaja As Integer, usuario As String)
        Using tx = cn.BeginTransaction()
            Dim idEmp As Integer, fechaBaja As Date, sbc As Decimal, motivoBajaImss As String, estado As String
            ' FOR UPDATE locks the baja row until commit, so two simultaneous confirmations run
            ' one after the other and the second fails the BORRADOR check. Everything below uses
            ' the saved values, not a fresh calculation. An exception before Commit disposes the
            ' transaction and rolls back every step.
            Using cmd As New MySqlCommand("SELECT id_empleado_real, fecha_baja, salario_diario_integrado, motivo_imss, estado FROM rh_bajas WHERE id=@id FOR UPDATE", cn, tx)
                cmd.Parameters.AddWithValue("@id", idBaja)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Throw New InvalidOperationException("La baja no existe.")
                    estado = rd("estado").ToString()
                    If estado <> "BORRADOR" Then Throw New InvalidOperationException("La baja ya está " & estado.ToLowerInvariant() & ".")
                    idEmp = Convert.ToInt32(rd("id_empleado_real"))
                    fechaBaja = Convert.ToDateTime(rd("fecha_baja")).Date
                    sbc = Convert.ToDecimal(rd("salario_diario_integrado"))
                    motivoBajaImss = rd("motivo_imss").ToString()
                End Using
            End Using

            ' 1) el empleado queda inactivo
            Using cmd As New MySqlCommand("UPDATE empleadosreal SET activo=0, fecha_baja=@f, fecha_salida_laboral=@f WHERE id=@e", cn, tx)
                cmd.Parameters.AddWithValue("@f", fechaBaja)
                cmd.Parameters.AddWithValue("@e", idEmp)
                cmd.ExecuteNonQuery()
            End Using

            ' 2) cerrar la historia laboral (adscripcion y salario) con la fecha de la baja
            For Each tabla In {"rh_adscripciones", "rh_salarios"}
                ' The table name comes only from the fixed two-item list. Only the rows still open
                ' get the exit date as their end.
                Using cmd As New MySqlCommand($"UPDATE {tabla} SET vigencia_hasta=@f WHERE id_empleado_real=@e AND vigencia_hasta IS NULL", cn, tx)
                    cmd.Parameters.AddWithValue("@f", fechaBaja)
                    cmd.Parameters.AddWithValue("@e", idEmp)
                    cmd.ExecuteNonQuery()
                End Using
            Next

            ' 3) la baja ante el IMSS
            Using cmd As New MySqlCommand("INSERT INTO rh_imss_movimientos (id_empleado_real, tipo, fecha_movimiento, sbc, motivo_baja, estado) " &
                "SELECT @e,'BAJA',@f,@s,@m,'PENDIENTE' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM rh_imss_movimientos WHERE id_empleado_real=@e AND tipo='BAJA' AND fecha_movimiento=@f)", cn, tx)
                ' The NOT EXISTS guard keeps a second BAJA movement for the same employee and date
                ' from being queued. sbc is the saved integrated daily salary.
                cmd.Parameters.AddWithValue("@e", idEmp)
                cmd.Parameters.AddWithValue("@f", fechaBaja)
                cmd.Parameters.AddWithValue("@s", sbc)
                cmd.Parameters.AddWithValue("@m", motivoBajaImss)
                cmd.ExecuteNonQuery()
            End Using

            ' 3b) DESCONTAR LOS PRESTAMOS QUE QUEDARON A DEBER: se aplican,
            '     del mas antiguo al mas nuevo, como pagos al saldo (cada uno
            '     con su movimiento). Si ya no alcanza, el prestamo se queda
            '     con saldo y se cobra aparte.
            Dim dPres = ImporteConcepto(cn, tx, idBaja, "PRESTAMOS")
            ' The amount applied is the PRESTAMOS concept saved in the draft, not the current
            ' balance. Loans are paid oldest first by fecha_prestamo, then id, each with its own
            ' PAGO movement. A loan that reaches 0 becomes LIQUIDADO.
            If dPres > 0 Then
                Dim activos As New List(Of (Integer, Decimal))()
                Using cmd As New MySqlCommand("SELECT id, saldo_pendiente FROM prestamos_empleados WHERE id_empleado_real=@e AND estado='ACTIVO' ORDER BY fecha_prestamo, id", cn, tx)
                    cmd.Parameters.AddWithValue("@e", idEmp)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            activos.Add((Convert.ToInt32(rd("id")), Convert.ToDecimal(rd("saldo_pendiente"))))
                        End While
                    End Using
                End Using
                Dim porAplicar = dPres
                For Each pr In activos
                    If porAplicar <= 0 Then Exit For
                    Dim ap = Math.Min(porAplicar, pr.Item2)
                    If ap <= 0 Then Continue For
                    Dim nuevoSaldo = pr.Item2 - ap
                    Using cmd As New MySqlCommand("UPDATE prestamos_empleados SET saldo_pendiente=@s, estado=@st WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@s", nuevoSaldo)
                        cmd.Parameters.AddWithValue("@st", If(nuevoSaldo <= 0, "LIQUIDADO", "ACTIVO"))
                        cmd.Parameters.AddWithValue("@id", pr.Item1)
                        cmd.ExecuteNonQuery()
                    End Using
                    Using cmd As New MySqlCommand("INSERT INTO prestamos_empleados_movimientos (id_prestamo, fecha_movimiento, tipo, importe, saldo_despues, referencia, observaciones) VALUES (@id,@f,'PAGO',@i,@s,@r,'Descontado del finiquito')", cn, tx)
                        cmd.Parameters.AddWithValue("@id", pr.Item1)
                        cmd.Parameters.AddWithValue("@f", fechaBaja)
                        cmd.Parameters.AddWithValue("@i", ap)
                        cmd.Parameters.AddWithValue("@s", nuevoSaldo)
                        cmd.Parameters.AddWithValue("@r", "FINIQUITO " & idBaja)
                        cmd.ExecuteNonQuery()
                    End Using
                    porAplicar -= ap
                Next
            End If

            ' 4) un uniforme no devuelto que se descontó en el calculo: se
            '    registra como PERDIDO (por ende adeudo = $0 despues de la
            '    baja). Solo se aplica si ese importe queda saldado por
            '    completo con el pendiente ACTUAL: si entre el calculo y
            '    la confirmacion se entrego ropa, no demos por perdido nada
            '    que no se haya pagado con el finiquito; esos muestran su
            '    adeudo real para hacer el cobro aparte.
            Dim dUni = ImporteConcepto(cn, tx, idBaja, "UNIFORMES")
            ' The 0.01 tolerance absorbs cent rounding between the saved amount and the current
            ' pending value. When the saved amount covers it, every ENTREGADO delivery of the
            ' employee becomes PERDIDO. Otherwise deliveries stay ENTREGADO and keep their debt.
            If dUni > 0 AndAlso dUni >= modRhUniformes.ImportePendiente(cn, idEmp, tx) - 0.01D Then
                Using cmd As New MySqlCommand("UPDATE rh_uniforme_entregas SET estado='PERDIDO', fecha_devolucion=@f, observaciones=@o WHERE id_empleado_real=@e AND estado='ENTREGADO'", cn, tx)
                    cmd.Parameters.AddWithValue("@f", fechaBaja)
                    cmd.Parameters.AddWithValue("@o", "Descontado en el finiquito " & idBaja)
                    cmd.Parameters.AddWithValue("@e", idEmp)
                    cmd.ExecuteNonQuery()
                End Using
            End If

            ' 5) la baja se confirma
            Using cmd As New MySqlCommand("UPDATE rh_bajas SET estado='CONFIRMADA', confirmada_at=NOW(), usuario=@u WHERE id=@id", cn, tx)
                cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                cmd.Parameters.AddWithValue("@id", idBaja)
                cmd.ExecuteNonQuery()
            End Using

            tx.Commit()
        End Using
    End Sub

    Private Function ImporteConcepto(cn As MySqlConnection, tx As MySqlTransaction, idBaja As Integer, clave As String) As Decimal
        Using cmd As New MySqlCommand("SELECT IFNULL(SUM(importe),0) FROM rh_baja_conceptos WHERE id_baja=@b AND clave=@c", cn, tx)
            cmd.Parameters.AddWithValue("@b", idBaja)
            cmd.Parameters.AddWithValue("@c", clave)
            Return Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Marca la baja como PAGADA (el dinero salio de la empresa).</summary>
    Public Function MarcarPagada(cn As MySqlConnection, idBaja As Integer) As Boolean
        ' Only a CONFIRMADA baja moves to PAGADA. It returns False for drafts, already paid bajas
        ' or missing ids.
        Using cmd As New MySqlCommand("UPDATE rh_bajas SET estado='PAGADA', pagada_at=NOW() WHERE id=@id AND estado='CONFIRMADA'", cn)
            cmd.Parameters.AddWithValue("@id", idBaja)
            Return cmd.ExecuteNonQuery() > 0
        End Using
    End Function

    ''' <summary>Borra un borrador junto con sus conceptos.</summary>
    Public Function DescartarBorrador(cn As MySqlConnection, idBaja As Integer) As Boolean
        Using tx = cn.BeginTransaction()
            Dim n As Integer
            Using cmd As New MySqlCommand("DELETE FROM rh_bajas WHERE id=@id AND estado='BORRADOR'", cn, tx)
                cmd.Parameters.AddWithValue("@id", idBaja)
                n = cmd.ExecuteNonQuery()
            End Using
            ' Concepts are deleted only when the header was a draft, so confirmed or paid bajas
            ' keep theirs. The function returns False when nothing was deleted.
            If n > 0 Then
                Using cmd As New MySqlCommand("DELETE FROM rh_baja_conceptos WHERE id_baja=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", idBaja)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            tx.Commit()
            Return n > 0
        End Using
    End Function

    ''' <summary>El ultimo salario minimo que se haya capturado en el sistema.</summary>
    Public Function UltimoSalarioMinimo(cn As MySqlConnection) As Decimal
        ' The value comes from the newest baja by id, drafts included, and zero values are
        ' skipped. With no such row the default applies.
        Using cmd As New MySqlCommand("SELECT salario_minimo FROM rh_bajas WHERE salario_minimo > 0 ORDER BY id DESC LIMIT 1", cn)
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing OrElse Convert.IsDBNull(v) Then Return SalarioMinimoPorOmision
            Return Convert.ToDecimal(v)
        End Using
    End Function

    ''' <summary>Texto sugerido de la carta de renuncia voluntaria.</summary>
    Public Function TextoCartaRenuncia(empresa As String, nombre As String,
                                       puesto As String, fechaCarta As Date,
                                       fechaBaja As Date) As String()
        Dim cargo = If(String.IsNullOrWhiteSpace(puesto), "", " con el puesto de " & puesto.Trim())
        ' The date uses the invariant culture, so its format does not depend on the machine's
        ' culture. A blank puesto drops the job clause. The result is three paragraphs.
        Return {
            "Por medio de la presente, yo, " & nombre & ", presento mi renuncia voluntaria e irrevocable al empleo que desempeño" & cargo & " en " & empresa & ", a partir del " & fechaBaja.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & ".",
            "Manifiesto que mi decisión es libre y personal, que durante la relación de trabajo recibí puntualmente el pago de mi salario y demás prestaciones, y que no se me adeuda cantidad alguna por salarios, tiempo extra, ni otro concepto, salvo lo que se me liquide en el finiquito que se me entregará y que firmaré de conformidad.",
            "Agradezco la oportunidad que se me brindó y me comprometo a entregar los bienes, uniformes, documentos e información a mi cargo antes de la fecha de mi separación."}
    End Function

End Module

''' <summary>Un renglon del finiquito (se guarda en rh_baja_conceptos).</summary>
Public Class ConceptoBaja
    Public Property Clave As String
    Public Property Concepto As String
    Public Property Tipo As String   ' PERCEPCION / DEDUCCION
    Public Property Dias As Decimal
    Public Property Importe As Decimal
    Public Property Detalle As String
End Class

''' <summary>Resultado del calculo de una baja (se guarda en rh_bajas).</summary>
Public Class ResultadoBaja
    Public Property IdEmpleado As Integer
    Public Property Tipo As String
    Public Property FechaBaja As Date
    Public Property FechaIngreso As Date
    Public Property AniosServicio As Decimal
    Public Property SalarioDiario As Decimal
    Public Property SalarioDiarioIntegrado As Decimal
    Public Property SalarioMinimo As Decimal
    Public Property DiasSalarioPendiente As Decimal
    Public ReadOnly Property Conceptos As New List(Of ConceptoBaja)
    Public ReadOnly Property Avisos As New List(Of String)

    Public ReadOnly Property TotalPercepciones As Decimal
        Get
            Return Conceptos.Where(Function(c) c.Tipo = "PERCEPCION").Sum(Function(c) c.Importe)
        End Get
    End Property

    Public ReadOnly Property TotalDeducciones As Decimal
        Get
            Return Conceptos.Where(Function(c) c.Tipo = "DEDUCCION").Sum(Function(c) c.Importe)
        End Get
    End Property

    Public ReadOnly Property Neto As Decimal
        Get
            Return TotalPercepciones - TotalDeducciones
        End Get
    End Property
End Class
