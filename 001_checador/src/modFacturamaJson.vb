' Builds the Facturama request body, as a JSON string, for stamping one employee's payroll CFDI
' from one prenómina. It runs the fiscal calculation first. It then reads the emitter
' configuration, the employee record and the employee's active fiscal row through the same
' connection. Each step is validated in turn, and the first gap adds a message to errores and
' returns Nothing. Once everything is present, nested dictionaries are assembled (issuer,
' receiver, and a payroll complement with perceptions, deductions and other payments) and
' serialized. Each reader is disposed before the next query runs, so the single connection never
' holds two open readers.
Imports MySql.Data.MySqlClient

Module modFacturamaJson

    ' Arma el JSON de timbrado de nómina para Facturama (CfdiType "N", PaymentMethod "PUE")
    ' a partir de un ResultadoCalculoFiscal ya calculado.
    Public Function ArmarJsonTimbrado(cn As MySqlConnection, idPrenomina As Integer, idEmpleadoReal As Integer,
                                       errores As List(Of String)) As String
        ' The calculation runs before any emitter or employee check, so its messages come first;
        ' when it fails, every one of them is copied and nothing else is validated.
        Dim res As modCalculoFiscalNomina.ResultadoCalculoFiscal = modCalculoFiscalNomina.CalcularParaTimbrar(cn, idPrenomina, idEmpleadoReal)
        If Not res.Exitoso Then
            errores.AddRange(res.Errores)
            Return Nothing
        End If

        ' When the emitter cannot be resolved for the prenómina, the lookup's own message is
        ' already in errores, so the caller sees it followed by the generic message below.
        Dim emisor As Dictionary(Of String, String) = ObtenerConfigEmisor(cn, idPrenomina, errores)
        If emisor Is Nothing Then
            errores.Add("No hay configuración del emisor (nomina_fiscal_config) capturada todavía.")
            Return Nothing
        End If
        ' ObtenerConfigEmisor fills all eight keys, turning NULL into "", so these lookups cannot
        ' miss a key; only blank values fail.
        If String.IsNullOrWhiteSpace(emisor("rfc_emisor")) OrElse String.IsNullOrWhiteSpace(emisor("codigo_postal_expedicion")) OrElse
           String.IsNullOrWhiteSpace(emisor("nombre_emisor")) OrElse String.IsNullOrWhiteSpace(emisor("regimen_fiscal_emisor")) Then
            errores.Add("Falta el RFC, nombre, régimen fiscal o código postal de expedición del emisor en la configuración del Módulo Fiscal.")
            Return Nothing
        End If
        ' A 13-character RFC is treated as a natural person. ArmarIssuer and ArmarIssuerNomina use
        ' the same length test to add Curp, so this check keeps the Curp they emit non-blank.
        If emisor("rfc_emisor").Length = 13 AndAlso String.IsNullOrWhiteSpace(emisor("curp_emisor")) Then
            errores.Add("El RFC emisor es de persona física (13 caracteres) -- falta capturar su CURP en la configuración del Módulo Fiscal.")
            Return Nothing
        End If

        Dim empleado As Dictionary(Of String, Object) = ObtenerDatosEmpleado(cn, idEmpleadoReal)
        If empleado Is Nothing Then
            errores.Add("El empleado " & idEmpleadoReal & " no existe en empleadosreal.")
            Return Nothing
        End If
        ' On a single-line If, the statements after the colon run only when the condition holds.
        ' NULL columns arrived as "" and fail here just like blanks.
        If String.IsNullOrWhiteSpace(empleado("RFC")) Then errores.Add("El empleado " & idEmpleadoReal & " no tiene RFC capturado.") : Return Nothing
        If String.IsNullOrWhiteSpace(empleado("CURP")) Then errores.Add("El empleado " & idEmpleadoReal & " no tiene CURP capturado.") : Return Nothing
        ' NSS is demanded under the same condition that makes ArmarIssuerNomina add
        ' EmployerRegistration, so a payroll with a registro patronal always carries an employee
        ' NSS.
        If Not String.IsNullOrWhiteSpace(emisor("registro_patronal")) AndAlso String.IsNullOrWhiteSpace(empleado("NSS")) Then
            errores.Add("El empleado " & idEmpleadoReal & " no tiene NSS capturado (requerido porque el emisor tiene registro patronal).")
            Return Nothing
        End If

        ' No se asume el código postal del patrón: debe ser el del domicilio fiscal del empleado.
        Dim fiscalEmp As Dictionary(Of String, String) = ObtenerFiscalEmpleado(cn, idEmpleadoReal)
        If fiscalEmp Is Nothing Then
            errores.Add("El empleado " & idEmpleadoReal & " no tiene fila en nomina_fiscal_empleados (régimen/tipo de jornada/riesgo de puesto/CfdiUse). Debe darse de alta en el Módulo Fiscal antes de timbrar.")
            Return Nothing
        End If
        ' A missing fiscal row and a blank postal code are reported as separate errors, so the
        ' message tells which of the two to capture.
        Dim cpEmpleado As String = fiscalEmp("codigo_postal")
        If String.IsNullOrWhiteSpace(cpEmpleado) Then
            errores.Add("Falta el código postal del domicilio fiscal del empleado " & idEmpleadoReal & " (nomina_fiscal_empleados.codigo_postal). El SAT lo valida contra el domicilio registrado de ese RFC en su padrón, así que no se puede sustituir por el del patrón.")
            Return Nothing
        End If

        ' Periodicidad de pago SAT: 02=Semanal, 04=Quincenal.
        Dim frecuenciaPago As String = If(res.PeriodicidadSat = "SEMANAL", "02", "04")

        ' FrequencyPayment is "04" for every PeriodicidadSat other than exactly "SEMANAL",
        ' including a blank one. Optional employee fields are added only when non-blank, so empty
        ' strings never reach the JSON.
        Dim employee As New Dictionary(Of String, Object)()
        employee.Add("Curp", empleado("CURP"))
        ' A NULL fecha_ingreso was replaced by Date.Today when read, so in that case the labor
        ' start date is the day the JSON is built.
        employee.Add("StartDateLaborRelations", FormatoFechaFacturama(CDate(empleado("fecha_ingreso_date"))))
        employee.Add("ContractType", fiscalEmp("contrato_tipo_sat"))
        employee.Add("RegimeType", fiscalEmp("regime_type"))
        ' unionizado holds the column's integer as text, so only a stored 1 gives true; 0 or any
        ' other number gives false.
        employee.Add("Unionized", (fiscalEmp("unionizado") = "1"))
        employee.Add("TypeOfJourney", fiscalEmp("tipo_jornada"))
        employee.Add("PositionRisk", fiscalEmp("riesgo_puesto"))
        employee.Add("FrequencyPayment", frecuenciaPago)
        employee.Add("FederalEntityKey", fiscalEmp("entidad_federativa"))
        ' Example: a base salary of 3500.00 over a 7-day period gives a DailySalary of 500.00,
        ' rounded to two decimals.
        employee.Add("DailySalary", Math.Round(res.PercepcionSueldoBase / res.DiasPeriodo, 2))
        If Not String.IsNullOrWhiteSpace(empleado("NSS")) Then employee.Add("SocialSecurityNumber", empleado("NSS"))
        If Not String.IsNullOrWhiteSpace(empleado("numero_empleado")) Then employee.Add("EmployeeNumber", empleado("numero_empleado"))
        If Not String.IsNullOrWhiteSpace(empleado("puesto")) Then employee.Add("Position", empleado("puesto"))
        If Not String.IsNullOrWhiteSpace(empleado("banco")) Then employee.Add("Bank", empleado("banco"))
        If Not String.IsNullOrWhiteSpace(empleado("cuenta_bancaria")) Then employee.Add("BankAccount", empleado("cuenta_bancaria"))

        ' Percepciones: el sueldo base (001) como línea fija, más las percepciones variables del cálculo.
        ' Las horas extra (019) van dentro del propio nodo de percepción (ExtraHours/PaidAmount).
        Dim percepciones As New List(Of Object)()
        ' The base-salary line always comes first and is fully taxed with ExemptAmount 0. The
        ' calculated percepciones follow in their own order.
        percepciones.Add(New Dictionary(Of String, Object) From {
            {"PerceptionType", "001"}, {"Code", "001"}, {"Description", "Sueldos, Salarios Rayas y Jornales"},
            {"TaxedAmount", res.PercepcionSueldoBase}, {"ExemptAmount", 0D}})
        For Each p As modCalculoFiscalNomina.LineaFiscal In res.Percepciones
            Dim linea As New Dictionary(Of String, Object)() From {
                {"PerceptionType", p.Codigo},
                {"Code", p.Codigo},
                {"Description", p.Descripcion},
                {"TaxedAmount", p.ImporteGravado},
                {"ExemptAmount", p.ImporteExento}}
            ' Only overtime lines with positive hours get the subnode. Days falls back to 1 and
            ' HoursType to "01". Math.Round on a Decimal rounds half to even, so 3.5 hours becomes
            ' 4 and 2.5 becomes 2. PaidAmount is the line's full Importe, while TaxedAmount and
            ' ExemptAmount carry the split.
            If p.Codigo = "019" AndAlso p.HorasExtra.HasValue AndAlso p.HorasExtra.Value > 0D Then
                linea.Add("ExtraHours", New List(Of Object) From {
                    New Dictionary(Of String, Object) From {
                        {"Days", If(p.DiasHorasExtra.HasValue AndAlso p.DiasHorasExtra.Value > 0, p.DiasHorasExtra.Value, 1)},
                        {"HoursType", If(String.IsNullOrWhiteSpace(p.TipoHorasSat), "01", p.TipoHorasSat)},
                        {"ExtraHours", Math.Round(p.HorasExtra.Value, 0)},
                        {"PaidAmount", p.Importe}}})
            End If
            percepciones.Add(linea)
        Next

        Dim deducciones As New List(Of Object)()
        For Each d As modCalculoFiscalNomina.LineaFiscal In res.Deducciones
            ' Each deduction line maps straight across, with its Importe becoming Amount. The
            ' Deductions node is emitted even when this list is empty.
            deducciones.Add(New Dictionary(Of String, Object) From {{"DeduccionType", d.Codigo}, {"Code", d.Codigo}, {"Description", d.Descripcion}, {"Amount", d.Importe}})
        Next

        ' Otros pagos: el 002 (Subsidio al empleo) lleva además el subnodo EmploymentSubsidy con el Amount.
        Dim otrosPagos As New List(Of Object)()
        For Each o As modCalculoFiscalNomina.LineaFiscal In res.OtrosPagos
            Dim linea As New Dictionary(Of String, Object)() From {
                {"OtherPaymentType", o.Codigo},
                {"Code", o.Codigo},
                {"Description", o.Descripcion},
                {"Amount", o.Importe}}
            ' For subsidy lines, the subnode carries the subsidy caused: the informative amount of
            ' the minimum-wage case (whose line Importe is 0), otherwise the line's own Importe.
            If o.Codigo = "002" Then
                ' Example: with Importe 0 and an informative amount of 150.00, the line's Amount
                ' stays 0 while the subnode shows 150.00. With no informative value, both show the
                ' line's Importe.
                linea.Add("EmploymentSubsidy", New Dictionary(Of String, Object) From {{"Amount", o.SubsidioCausadoInformativo.GetValueOrDefault(o.Importe)}})
            End If
            otrosPagos.Add(linea)
        Next

        ' The period start is counted back DiasPeriodo − 1 days from the payment date so that both
        ' ends are included. With 7 days it starts 6 days earlier. Type "O" is fixed for every
        ' payroll built here.
        Dim payroll As New Dictionary(Of String, Object)() From {
            {"Type", "O"},
            {"PaymentDate", FormatoFechaFacturama(res.FechaPago)},
            {"InitialPaymentDate", FormatoFechaFacturama(res.FechaPago.AddDays(-(res.DiasPeriodo - 1)))},
            {"FinalPaymentDate", FormatoFechaFacturama(res.FechaPago)},
            {"DaysPaid", res.DiasPeriodo},
            {"Issuer", ArmarIssuerNomina(emisor)},
            {"Employee", employee},
            {"Perceptions", New Dictionary(Of String, Object)() From {{"Details", percepciones}}},
            {"Deductions", New Dictionary(Of String, Object)() From {{"Details", deducciones}}}}
        ' OtherPayments is left out entirely when the calculation produced no other-payment lines,
        ' unlike Perceptions and Deductions.
        If otrosPagos.Count > 0 Then payroll.Add("OtherPayments", otrosPagos)

        ' The Folio comes from the rows already in nomina_fiscal_timbres at the moment the JSON is
        ' built; nothing in this module writes a timbre row. The receiver's RFC and name are
        ' trimmed, and its postal code is the employee's, not the emitter's.
        Dim json As New Dictionary(Of String, Object)() From {
            {"NameId", 1},
            {"ExpeditionPlace", emisor("codigo_postal_expedicion")},
            {"CfdiType", "N"},
            {"PaymentMethod", "PUE"},
            {"Folio", ObtenerFolioSiguiente(cn)},
            {"Issuer", ArmarIssuer(emisor)},
            {"Receiver", New Dictionary(Of String, Object)() From {
                {"Rfc", empleado("RFC").Trim()},
                {"Name", empleado("nombre_completo").Trim()},
                {"CfdiUse", fiscalEmp("cfdi_use")},
                {"FiscalRegime", fiscalEmp("regimen_fiscal_receptor")},
                {"TaxZipCode", cpEmpleado}}},
            {"Complemento", New Dictionary(Of String, Object)() From {{"Payroll", payroll}}}}
        ' Serie is added only when configured, so an emitter without one produces a JSON with no
        ' Serie key.
        If Not String.IsNullOrWhiteSpace(emisor("serie")) Then json.Add("Serie", emisor("serie"))

        ' Dates were already formatted as strings, so the serializer never applies its own date
        ' format. Decimals and Booleans come out as JSON numbers and true/false.
        Return (New System.Web.Script.Serialization.JavaScriptSerializer()).Serialize(json)
    End Function

    ''' <summary>
    ''' This is the comprobante-level issuer. The payroll complement gets its own issuer node from
    ''' ArmarIssuerNomina.
    ''' </summary>
    Private Function ArmarIssuer(emisor As Dictionary(Of String, String)) As Dictionary(Of String, Object)
        Dim issuer As New Dictionary(Of String, Object)() From {
            {"FiscalRegime", emisor("regimen_fiscal_emisor")},
            {"Rfc", emisor("rfc_emisor")},
            {"Name", emisor("nombre_emisor")}}
        If emisor("rfc_emisor").Length = 13 Then
            issuer.Add("Curp", emisor("curp_emisor"))
        End If
        Return issuer
    End Function

    ' En el complemento de Nómina, el patrón se identifica con EmployerRegistration (registro
    ' patronal ante el IMSS). Si el emisor no tiene registro patronal, se omite el nodo.
    Private Function ArmarIssuerNomina(emisor As Dictionary(Of String, String)) As Dictionary(Of String, Object)
        ' With no registro patronal and a 12-character RFC, this returns an empty dictionary,
        ' which is still placed under Payroll as Issuer.
        Dim issuerNomina As New Dictionary(Of String, Object)()
        If Not String.IsNullOrWhiteSpace(emisor("registro_patronal")) Then
            issuerNomina.Add("EmployerRegistration", emisor("registro_patronal").Trim())
        End If
        If emisor("rfc_emisor").Length = 13 Then
            issuerNomina.Add("Curp", emisor("curp_emisor"))
        End If
        Return issuerNomina
    End Function

    Private Function FormatoFechaFacturama(fecha As Date) As String
        ' The T is not a format specifier and is copied literally. A date without a time part
        ' yields 00:00:00, and no time-zone offset is written.
        Return fecha.ToString("yyyy-MM-ddTHH:mm:ss")
    End Function

    Private Function ObtenerFolioSiguiente(cn As MySqlConnection) As Integer
        ' The CAST makes the comparison numeric, so folios "9" and "12" give 13 rather than
        ' comparing as text. An empty table gives 1. A failure in the query is passed on to the
        ' caller.
        Using cmd As New MySqlCommand("SELECT IFNULL(MAX(CAST(folio AS UNSIGNED)), 0) + 1 FROM nomina_fiscal_timbres", cn)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    Private Function ObtenerConfigEmisor(cn As MySqlConnection, idPrenomina As Integer, errores As List(Of String)) As Dictionary(Of String, String)
        ' reusa la resolución del emisor que corresponde a la prenómina
        Dim msg As String = ""
        ' The prenómina decides which configuration row applies. If that row then cannot be read,
        ' Nothing is returned without adding a message, leaving the caller's generic message as
        ' the only one.
        Dim datosEmisor As modFacturamaEmisor.DatosEmisor = modFacturamaEmisor.ObtenerEmisorParaPrenomina(cn, idPrenomina, msg)
        If datosEmisor Is Nothing Then errores.Add(msg) : Return Nothing
        Using cmd As New MySqlCommand("SELECT c.rfc_emisor, c.nombre_emisor, c.regimen_fiscal_emisor, c.codigo_postal_expedicion, c.registro_patronal, c.serie, c.forma_pago, c.curp_emisor FROM nomina_fiscal_config c WHERE c.id=@id", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = datosEmisor.Id
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                ' Every key is always present, and NULL columns become "" through ValorTexto, so
                ' callers can index and trim without null checks.
                Return New Dictionary(Of String, String)() From {
                    {"rfc_emisor", ValorTexto(rd, "rfc_emisor")},
                    {"nombre_emisor", ValorTexto(rd, "nombre_emisor")},
                    {"regimen_fiscal_emisor", ValorTexto(rd, "regimen_fiscal_emisor")},
                    {"codigo_postal_expedicion", ValorTexto(rd, "codigo_postal_expedicion")},
                    {"registro_patronal", ValorTexto(rd, "registro_patronal")},
                    {"serie", ValorTexto(rd, "serie")},
                    {"forma_pago", ValorTexto(rd, "forma_pago")},
                    {"curp_emisor", ValorTexto(rd, "curp_emisor")}}
            End Using
        End Using
    End Function

    Private Function ObtenerDatosEmpleado(cn As MySqlConnection, idEmpleadoReal As Integer) As Dictionary(Of String, Object)
        ' MySQL's CONCAT returns NULL when either name part is NULL, so nombre_completo then
        ' becomes "" through ValorTexto.
        Using cmd As New MySqlCommand("SELECT RFC, CURP, NSS, numero_empleado, puesto, banco, cuenta_bancaria, fecha_ingreso, CONCAT(nombre,' ',apellido) AS nombre_completo FROM empleadosreal WHERE id=@id", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleadoReal
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                Return New Dictionary(Of String, Object)() From {
                    {"RFC", ValorTexto(rd, "RFC")},
                    {"CURP", ValorTexto(rd, "CURP")},
                    {"NSS", ValorTexto(rd, "NSS")},
                    {"numero_empleado", ValorTexto(rd, "numero_empleado")},
                    {"puesto", ValorTexto(rd, "puesto")},
                    {"banco", ValorTexto(rd, "banco")},
                    {"cuenta_bancaria", ValorTexto(rd, "cuenta_bancaria")},
                    {"nombre_completo", ValorTexto(rd, "nombre_completo")},
                    {"fecha_ingreso_date", If(rd("fecha_ingreso") Is DBNull.Value, Date.Today, Convert.ToDateTime(rd("fecha_ingreso")))}}
            End Using
        End Using
    End Function

    Private Function ObtenerFiscalEmpleado(cn As MySqlConnection, idEmpleadoReal As Integer) As Dictionary(Of String, String)
        ' Only a row with activo=1 counts. With several active rows and no ORDER BY, whichever row
        ' the server returns first is used.
        Using cmd As New MySqlCommand("SELECT regimen_fiscal_receptor, regime_type, tipo_jornada, riesgo_puesto, entidad_federativa, codigo_postal, contrato_tipo_sat, unionizado, cfdi_use FROM nomina_fiscal_empleados WHERE id_empleado_real=@id AND activo=1", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleadoReal
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                Return New Dictionary(Of String, String)() From {
                    {"regimen_fiscal_receptor", ValorTexto(rd, "regimen_fiscal_receptor")},
                    {"regime_type", ValorTexto(rd, "regime_type")},
                    {"tipo_jornada", ValorTexto(rd, "tipo_jornada")},
                    {"riesgo_puesto", ValorTexto(rd, "riesgo_puesto")},
                    {"entidad_federativa", ValorTexto(rd, "entidad_federativa")},
                    {"codigo_postal", ValorTexto(rd, "codigo_postal")},
                    {"contrato_tipo_sat", ValorTexto(rd, "contrato_tipo_sat")},
                    {"unionizado", Convert.ToInt32(rd("unionizado")).ToString()},
                    {"cfdi_use", ValorTexto(rd, "cfdi_use")}}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shared by all three readers so that text fields are never Nothing: DBNull becomes "" and any
    ''' other value becomes its ToString form.
    ''' </summary>
    Private Function ValorTexto(rd As MySqlDataReader, columna As String) As String
        Dim v As Object = rd(columna)
        If v Is DBNull.Value Then Return ""
        Return v.ToString()
    End Function

End Module
