' Recalculates the pre-payroll for the selected period and branch, building one summary row per
' employee plus a per-employee table of concept lines. CalcularPrenomina validates the selections
' and date range, then uses one MySQL connection for everything: it shows a saved CERRADA
' pre-payroll as is, blocks when a later closing of the same type exists, or otherwise calculates
' live. In the live path, each employee's attendance drives base pay and absence discounts, and
' assigned or captured concepts add bonuses, trips and deductions. A cap then splits the available
' earnings among deductions, advances and loans before the net is taken. Results go into
' prenominaCompleta, detallesPorEmpleado and retardosPorEmpleado before the grid-refresh calls
' run, and the two Seleccionar methods then restore the previous selection.
Imports MySql.Data.MySqlClient

Partial Public Class preNomina
    Inherits Form
    ' Per-calc retardos date list; cleared each CalcularPrenomina

    Private Sub CalcularPrenomina(Optional idEmpleadoPreservar As Integer = 0, Optional idConceptoPreservar As Integer = 0)
        ' Exits silently while cargando is set, or while the period combo has no value or still
        ' holds a DataRowView instead of a scalar id. CInt further down would fail on a
        ' DataRowView.
        If cargando OrElse cboPeriodo.SelectedValue Is Nothing OrElse TypeOf cboPeriodo.SelectedValue Is DataRowView Then
            Exit Sub
        End If

        ' The same guard applies to the branch combo, and it runs before any pending edits are
        ' touched.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then
            Exit Sub
        End If

        ' When the user navigates to a DIFFERENT prenomina period (date range changed),
        ' drop all in-memory pending user edits so they don't leak into the next period's
        ' calculation. Edits are preserved only when the recalc is for the same period.
        AjustarRangoPeriodo(dtpInicio.Value.Date)
        ' AjustarRangoPeriodo runs before this comparison, so the dates compared are the ones it
        ' leaves in the pickers. If either bound differs from the period the pending edits belong
        ' to, all four pending collections are dropped together.
        If dtpInicio.Value.Date <> _deferralPeriodoInicio OrElse dtpFin.Value.Date <> _deferralPeriodoFin Then
            _pendingDeferrals.Clear()
            _pendingPrestamoDeferrals.Clear()
            _pendingJustificaciones.Clear()
            _pendingRetardos.Clear()
        End If

        ' This check comes after the pending-edit reset, so an inverted range that differs from
        ' the stored period still discards the pending edits before the warning appears.
        If dtpInicio.Value.Date > dtpFin.Value.Date Then
            MessageBox.Show("La fecha inicial no puede ser mayor a la fecha final.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The guards above ensure both SelectedValue properties are scalar ids here, so CInt
        ' converts them directly.
        Dim idPeriodo As Integer = CInt(cboPeriodo.SelectedValue)
        Dim idSucursal As Integer = CInt(cboSucursal.SelectedValue)
        Dim resultados As DataTable = CrearTablaResultado()
        ' Both per-employee dictionaries are emptied at the start of every run, so each entry is
        ' rebuilt only from this calculation.
        detallesPorEmpleado.Clear()
        retardosPorEmpleado.Clear()

        Try
            ' Every helper below shares this single open connection. The Using block disposes it
            ' on every exit path, including each Exit Sub inside it.
            Using conn As MySqlConnection = ObtenerConexion()
                conn.Open()
                ' These Asegurar calls run before any query that reads the tables or configuration
                ' they name.
                AsegurarTabla(conn, "empleadosreal")
                AsegurarTablaCapturas(conn)
                AsegurarTablaJustificaciones(conn)
                AsegurarTablaVacaciones(conn)
                AsegurarTablasPrenomina(conn)
                AsegurarEstructuraReglasYConceptos(conn)
                NominaSucursalService.AsegurarConfiguracionRedondeo(conn)
                AsegurarTablaPrestamosDiferidos(conn)

                ' A value of 0 or less means nothing is saved for this period, branch and date
                ' range. That case is shown as "SIN GUARDAR" further down.
                Dim idPrenomina As Integer = ObtenerPrenominaId(conn, idPeriodo, idSucursal, dtpInicio.Value.Date, dtpFin.Value.Date)
                ' Siempre cargar prenominas CERRADAS guardadas (autoritativas).
                If idPrenomina > 0 AndAlso ObtenerEstadoPrenomina(conn, idPrenomina).Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
                    ' A closed pre-payroll is shown from its stored rows. Attendance, concepts,
                    ' the license check and the cap split are all skipped.
                    CargarPrenominaGuardada(conn, idPrenomina, resultados)
                    prenominaActualId = idPrenomina
                    prenominaEstado = "CERRADA"
                    prenominaCompleta = resultados
                    AplicarFiltroIncidencias()
                    ActualizarEstadoControlesPrenomina()
                    MostrarDetalleSeleccionado()
                    ' This return skips the selection-restoring steps at the end, so
                    ' idEmpleadoPreservar and idConceptoPreservar have no effect for a closed
                    ' pre-payroll.
                    Exit Sub
                End If

                ' Si hay un cierre POSTERIOR del mismo tipo para esta sucursal/quincena,
                ' bloquear toda edicion.
                If ExisteCierrePosteriorMismoTipo(conn, idPeriodo, idSucursal, dtpFin.Value.Date) Then
                    ' In the blocked state, prenominaCompleta is Nothing and both dictionaries are
                    ' emptied, so the grids have nothing to show. The state fields are set before
                    ' the refresh calls that read them.
                    MostrarBloqueoPorCierre(conn, idPeriodo, idSucursal, dtpFin.Value.Date)
                    prenominaActualId = 0
                    prenominaEstado = "BLOQUEADA"
                    prenominaCompleta = Nothing
                    detallesPorEmpleado.Clear()
                    retardosPorEmpleado.Clear()
                    AplicarFiltroIncidencias()
                    ActualizarEstadoControlesPrenomina()
                    Exit Sub
                End If

                ' Para BORRADOR/GUARDADA/SIN GUARDAR recalculamos en vivo.
                AdvertirNominaAnteriorSinCerrar(conn, idSucursal, dtpInicio.Value.Date, dtpFin.Value.Date)
                ' Advances are adjusted to the period before the license check, so this still runs
                ' when the calculation is refused just below.
                AjustarAdelantosAlPeriodo(conn, idSucursal)

                ' Verificar límite de licencia ANTES de cualquier cálculo:
                ' si los empleados activos superan el límite, mostrar aviso con
                ' instrucciones y salir (no se calcula la prenómina para nadie).
                Dim limiteActivos As Integer = 0
                Dim limiteMaximo As Integer = 0
                If Not EmpresaConfiguracion.VerificarLimiteEmpleados(conn, limiteActivos, limiteMaximo) Then
                    ' For example, 55 active employees with a limit of 50 gives 5 employees to
                    ' deactivate in the message.
                    Dim desactivarQue As Integer = limiteActivos - limiteMaximo
                    MessageBox.Show("No es posible calcular la prenómina." & Environment.NewLine &
                                    "Tienes " & limiteActivos & " empleados activos, pero tu licencia permite " & limiteMaximo & "." & Environment.NewLine &
                                    "Desactiva " & desactivarQue & " empleado(s) en el catálogo de empleados para poder calcular.",
                                    "Límite de licencia excedido", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' prenominaActualId, prenominaEstado and prenominaCompleta are assigned only
                    ' after this check, so a refused calculation leaves them with their previous
                    ' values.
                    Exit Sub
                End If

                prenominaActualId = idPrenomina
                ' The state is read again only for an existing pre-payroll. A CERRADA state
                ' already returned above.
                prenominaEstado = If(idPrenomina > 0, ObtenerEstadoPrenomina(conn, idPrenomina), "SIN GUARDAR")
                AperturasSucursalService.RecalcularAperturas(conn, dtpInicio.Value.Date, dtpFin.Value.Date, False)
                ' Concepts are loaded once and reused for every employee. Employees are filtered
                ' by both period and branch.
                Dim conceptos As DataTable = CargarConceptos(conn, idPeriodo)
                Dim empleados As DataTable = CargarEmpleados(conn, idPeriodo, idSucursal)

                For Each empleadoRow As DataRow In empleados.Rows
                    Dim idEmpleado As Integer = CInt(empleadoRow("id"))
                    Dim detalle As DataTable = CrearTablaDetalle()
                    ' The raw sueldo feeds every salary-based calculation. Each derived amount
                    ' passes through AjustarImporte with the employee's own mode and decimals.
                    Dim sueldo As Decimal = ValorDecimal(empleadoRow("sueldo"))
                    Dim tipoPago As String = empleadoRow("tipo_pago").ToString()
                    ' Modo de redondeo y decimales de la nomina del empleado.
                    Dim modoRedondeo As String = empleadoRow("modo_redondeo_nomina").ToString()
                    ' A missing decimals value becomes 0.
                    Dim decimalesRedondeo As Integer = ValorEntero(empleadoRow("decimales_nomina"), 0)
                    ' Attendance drives the base pay, the absence and half-day discounts, the rule
                    ' variables, the holiday and overtime pay, and the late-arrival dates stored
                    ' per employee.
                    Dim asistencia As AsistenciaPeriodo = CalcularAsistenciaEmpleado(conn, empleadoRow)
                    ' Concept amounts below are computed from this rounded base, not from the raw
                    ' sueldo.
                    Dim sueldoBase As Decimal = NominaSucursalService.AjustarImporte(CalcularSueldoBase(sueldo, tipoPago, empleadoRow, asistencia), modoRedondeo, decimalesRedondeo)
                    Dim descuentoFaltas As Decimal = NominaSucursalService.AjustarImporte(CalcularDescuentoFaltas(sueldo, tipoPago, empleadoRow, asistencia), modoRedondeo, decimalesRedondeo)
                    ' These variables are what ReglaPermiteConcepto evaluates for each concept.
                    Dim variables As Dictionary(Of String, Object) = CrearVariables(empleadoRow, asistencia)
                    Dim bonos As Decimal = 0
                    Dim viajes As Decimal = 0
                    Dim deduccionesEmpleado As Decimal = 0
                    ' Deducciones capturadas, con su fila en el detalle en el orden en que salieron.
                    ' Si el tope no alcanza para todas, se descuenta primero la de arriba; a las
                    ' que no alcancen se les descuenta solo lo que cabe.
                    Dim deduccionesCaptura As New List(Of (Fila As Integer, Importe As Decimal))
                    Dim tienePrestamoDiferido As Boolean

                    For Each concepto As DataRow In conceptos.Rows
                        ' The same concept DataRow is shared by all employees and passed to the
                        ' two lookups below. Its captura_* fields are read afterwards, so it is
                        ' cleared first for each employee.
                        LimpiarEstadoConcepto(concepto)
                        Dim asignadoAlEmpleado As Boolean = ConceptoAsignadoAlEmpleado(conn, idEmpleado, CInt(concepto("id")), dtpInicio.Value.Date, dtpFin.Value.Date, concepto)
                        Dim capturaAplica As Boolean = CapturaConceptoPrenomina(conn, idEmpleado, CInt(concepto("id")), dtpInicio.Value.Date, dtpFin.Value.Date, concepto)
                        Dim tipoAplicacion As String = concepto("tipo_aplicacion").ToString().ToUpperInvariant()

                        ' Los prestamos se calculan aparte (CalcularPrestamos).
                        If tipoAplicacion = "PRESTAMO" Then Continue For

                        ' A concept is considered only if it is assigned to the employee for the
                        ' period or has a capture in the period.
                        If Not asignadoAlEmpleado AndAlso Not capturaAplica Then Continue For

                        Dim capturaAutorizada As Boolean = ValorBooleano(concepto("captura_aprobado"))
                        Dim permiteConceptoRegla As Boolean = ReglaPermiteConcepto(concepto, variables)

                        ' A cancelled capture takes precedence over both the rule and the
                        ' authorization. For example, note "x" and user "y" produce a 0-amount row
                        ' reading "Dado de baja: x — y".
                        If ValorBooleano(concepto("captura_cancelado")) Then
                            Dim notaCanc As String = If(IsDBNull(concepto("captura_cancelado_nota")), "", concepto("captura_cancelado_nota").ToString().Trim())
                            Dim usuarioCanc As String = If(IsDBNull(concepto("captura_cancelado_usuario")), "", concepto("captura_cancelado_usuario").ToString().Trim())
                            AgregarDetalle(detalle, concepto, tipoAplicacion, 0, "Dado de baja" & If(String.IsNullOrWhiteSpace(notaCanc), "", ": " & notaCanc) & If(String.IsNullOrWhiteSpace(usuarioCanc), "", " — " & usuarioCanc))
                            Continue For
                        End If

                        ' An authorized capture skips this branch even when the rule rejects the
                        ' concept, so it still gets an amount.
                        If Not permiteConceptoRegla AndAlso Not capturaAutorizada Then
                            ' Sin autorizacion manual y fuera de regla: importe 0.
                            AgregarDetalle(detalle, concepto, tipoAplicacion, 0, "No aplica por regla")
                            Continue For
                        End If

                        Dim importe As Decimal = NominaSucursalService.AjustarImporte(CalcularImporteConcepto(concepto, sueldoBase), modoRedondeo, decimalesRedondeo)
                        ' Con importe 0 se muestra igual si el concepto es de captura en nomina
                        ' o tiene captura del periodo, para poder capturarlo o autorizarlo
                        ' desde la prenomina.
                        Dim forzarCapturaVacia As Boolean = (tipoAplicacion = "CAPTURA_NOMINA") OrElse capturaAplica

                        ' Concepts that are neither capture-type nor captured, and come out at 0,
                        ' add no row at all.
                        If importe <> 0 OrElse forzarCapturaVacia Then
                            Dim tipoConcepto As String = concepto("tipo").ToString()
                            Dim esDeduccion As Boolean = modConceptoNomina.EsDeduccion(tipoConcepto)
                            ' Deduction is tested first, then trip, then perception. A type
                            ' matching none still gets a detail row but adds to no total.
                            If esDeduccion Then
                                deduccionesEmpleado += importe
                            ElseIf modConceptoNomina.EsViaje(tipoConcepto) Then
                                viajes += importe
                            ElseIf modConceptoNomina.EsPercepcion(tipoConcepto) Then
                                bonos += importe
                            End If

                            Dim observ As String = ""
                            ' Only authorized captures get an observation. Everything else gets an
                            ' empty one.
                            If capturaAutorizada Then
                                Dim notaAut As String = If(IsDBNull(concepto("captura_autorizo_nota")), "", concepto("captura_autorizo_nota").ToString().Trim())
                                Dim usuarioAut As String = If(IsDBNull(concepto("captura_autorizo_usuario")), "", concepto("captura_autorizo_usuario").ToString().Trim())
                                observ = "Autorizado" & If(String.IsNullOrWhiteSpace(notaAut), "", ": " & notaAut) & If(String.IsNullOrWhiteSpace(usuarioAut), "", " — " & usuarioAut)
                            End If
                            AgregarDetalle(detalle, concepto, tipoAplicacion, importe, observ)

                            ' Se guarda la fila de cada deduccion con importe para ajustarla
                            ' si el tope no alcanza.
                            If esDeduccion AndAlso importe > 0 Then
                                ' The index recorded is that of the last row in the detail table,
                                ' taken right after AgregarDetalle, so it is read before any other
                                ' row is added.
                                deduccionesCaptura.Add((detalle.Rows.Count - 1, importe))
                            End If
                        End If
                    Next

                    ' This flag is used only when no loan amount appears, to add an informational
                    ' row instead.
                    tienePrestamoDiferido = PrestamoDiferido(conn, idEmpleado, idPeriodo)
                    Dim importePrestamos As Decimal = NominaSucursalService.AjustarImporte(CalcularPrestamos(conn, idEmpleado, idPeriodo), modoRedondeo, decimalesRedondeo)

                    ' Adelantos pendientes que se descuentan en este periodo.
                    Dim adelantosDelPeriodo As List(Of (IdPrestamo As Integer, Importe As Decimal)) = CargarAdelantosDelPeriodo(conn, idEmpleado)
                    If descuentoFaltas > 0 Then
                        Dim obsFaltas As String = asistencia.Faltas & " falta(s) descontadas"
                        If asistencia.SinGoceSueldo > 0 Then obsFaltas &= " + " & asistencia.SinGoceSueldo & " dia(s) de permiso sin goce de sueldo"
                        ' Synthetic attendance rows use concept id 0, and
                        ' SeleccionarConceptoDetalle is only called with ids greater than 0.
                        AgregarDetalle(detalle, 0, "Descuento por faltas", "DEDUCCION", "ASISTENCIA", "Faltas del periodo", "", 0D, 0D, 0D, "No", "No", descuentoFaltas, obsFaltas, "No")
                    End If
                    If asistencia.MediosDias > 0 Then
                        Dim descuentoMedios As Decimal = NominaSucursalService.AjustarImporte(CalcularDescuentoMediosDias(sueldo, tipoPago, empleadoRow, asistencia), modoRedondeo, decimalesRedondeo)
                        If descuentoMedios > 0 Then
                            AgregarDetalle(detalle, 0, "Turno incompleto", "DEDUCCION", "ASISTENCIA", "Turno menor a jornada", "", 0D, 0D, 0D, "No", "No", descuentoMedios, asistencia.MediosDias & " turno(s) incompleto(s) — medio día c/u", "No")
                            ' The half-day discount is added into descuentoFaltas, so the summary
                            ' column, the cap base and the net all include it.
                            descuentoFaltas += descuentoMedios
                        End If
                    End If

                    If asistencia.Justificadas > 0 Then
                        ' Informational rows carry 0 and change no total.
                        AgregarDetalle(detalle, 0, "Faltas justificadas", "INFO", "ASISTENCIA", "Justificacion de asistencia", "", 0D, 0D, 0D, "Si", "No", 0D, asistencia.Justificadas & " fecha(s) justificadas", "No")
                    End If

                    ' Descansos obligatorios (LFT art. 74): se pagan y no son falta.
                    If asistencia.Festivos > 0 Then
                        AgregarDetalle(detalle, 0, "Días festivos", "INFO", "ASISTENCIA", "Descanso obligatorio (LFT art. 74)", "", 0D, 0D, 0D, "Si", "No", 0D, asistencia.Festivos & " día(s) de descanso obligatorio pagado(s), no son falta", "No")
                    End If

                    ' Festivos trabajados (LFT art. 75) se pagan al doble SOLO si el empleado
                    ' lo tiene activado (campo festivo_pago_doble). Se carga como BONO automatico.
                    If asistencia.FestivosTrabajados > 0 AndAlso ValorEntero(empleadoRow("festivo_pago_doble"), 0) = 1 Then
                        ' Holiday pay is the daily wage × 2 × holidays worked. For example, a
                        ' daily wage of 400 with 1 holiday worked gives 800, added to bonos. It
                        ' applies only when festivo_pago_doble equals 1.
                        Dim sueldoDiarioFestivo As Decimal = CalcularSueldoDiario(sueldo, tipoPago, empleadoRow, asistencia)
                        Dim pagoFestivoDoble As Decimal = NominaSucursalService.AjustarImporte(sueldoDiarioFestivo * 2D * asistencia.FestivosTrabajados, modoRedondeo, decimalesRedondeo)
                        If pagoFestivoDoble > 0 Then
                            bonos += pagoFestivoDoble
                            AgregarDetalle(detalle, 0, "Festivo trabajado", "BONO", "ASISTENCIA", "Calc. auto", "", 0D, 0D, 0D, "Si", "No", pagoFestivoDoble, asistencia.FestivosTrabajados & " festivo(s) trabajado(s) x salario doble (LFT art. 75)", "No")
                        End If
                    End If

                    If asistencia.HorasExtras > 0 Then
                        ' Overtime pay is added to bonos only when it comes out positive, and the
                        ' hours and days also go into the SAT overtime columns.
                        Dim pagoHorasExtras As Decimal = NominaSucursalService.AjustarImporte(CalcularPagoHorasExtras(sueldo, tipoPago, empleadoRow, asistencia), modoRedondeo, decimalesRedondeo)
                        If pagoHorasExtras > 0 Then
                            bonos += pagoHorasExtras
                            ' Tipo de horas SAT "01".
                            AgregarDetalleHorasExtra(detalle, "Horas extras", "BONO", "ASISTENCIA", "Calc. auto", "Si", "No", pagoHorasExtras, asistencia.HorasExtras.ToString("0.00") & " h extra en " & asistencia.DiasConHorasExtras & " dia(s) x tarifa doble", asistencia.HorasExtras, asistencia.DiasConHorasExtras, "01")
                        End If
                    End If

                    ' The totals are rounded again after summing amounts that were already rounded
                    ' individually.
                    bonos = NominaSucursalService.AjustarImporte(bonos, modoRedondeo, decimalesRedondeo)
                    viajes = NominaSucursalService.AjustarImporte(viajes, modoRedondeo, decimalesRedondeo)
                    deduccionesEmpleado = NominaSucursalService.AjustarImporte(deduccionesEmpleado, modoRedondeo, decimalesRedondeo)

                    ' Tope: la base disponible (ingresos - faltas) se reparte entre deducciones,
                    ' adelantos y prestamos; lo que no cabe se reporta en la fila.
                    Dim repartoTope As modTopeDeudas.RepartoDeudas = modTopeDeudas.RepartirDescuentos(
                        sueldoBase + bonos + viajes - descuentoFaltas, deduccionesEmpleado,
                        adelantosDelPeriodo.Select(Function(ad) NominaSucursalService.AjustarImporte(ad.Importe, modoRedondeo, decimalesRedondeo)), importePrestamos)
                    ' The cap base is sueldoBase + bonos + viajes − descuentoFaltas. From here on,
                    ' deduccionesEmpleado holds only what the split allowed, not what was
                    ' computed.
                    deduccionesEmpleado = repartoTope.Deducciones

                    ' Si el tope no alcanzo para todas las deducciones capturadas, se muestra el
                    ' pago real en la fila y se aclara cuanto no se cobro (ese remanente no se
                    ' arrastra al siguiente periodo).
                    If repartoTope.DeduccionesNoCobradas > 0 AndAlso deduccionesCaptura.Count > 0 Then
                        ' The original deduction amounts, in row order, are split against the
                        ' total the cap allowed, giving one payment per recorded row at the same
                        ' index.
                        Dim pagosDed As List(Of Decimal) = modTopeDeudas.RepartirEnOrden(deduccionesCaptura.Select(Function(f) f.Importe).ToList(), repartoTope.Deducciones)
                        For iDed As Integer = 0 To deduccionesCaptura.Count - 1
                            Dim ded As (Fila As Integer, Importe As Decimal) = deduccionesCaptura(iDed)
                            ' Rows paid in full keep their amount and observation unchanged.
                            If pagosDed(iDed) < ded.Importe Then
                                Dim filaPago As DataRow = detalle.Rows(ded.Fila)
                                Dim obsOri As String = If(IsDBNull(filaPago("observacion")), "", filaPago("observacion").ToString())
                                ' The cell is overwritten with the amount actually charged. For
                                ' example, a payment of 100 against 200 produces "se descuenta
                                ' $100.00 de $200.00" and reports $100.00 as not carried forward.
                                filaPago("importe") = pagosDed(iDed)
                                filaPago("observacion") = (If(String.IsNullOrWhiteSpace(obsOri), "", obsOri & " — ") &
                                    "NO SE COBRO COMPLETO: se descuenta " & pagosDed(iDed).ToString("C2") & " de " & ded.Importe.ToString("C2") &
                                    " porque el sueldo del periodo no alcanza. Los " & (ded.Importe - pagosDed(iDed)).ToString("C2") & " restantes NO se arrastran: revisa el importe capturado o registralo como prestamo.")
                            End If
                        Next
                    End If

                    ' Adelantos: solo se cobran los que caben dentro del tope; el resto queda
                    ' para el proximo periodo.
                    Dim adelantosCobrados As Decimal = repartoTope.Adelantos
                    Dim adelantosPospuestos As Decimal = repartoTope.AdelantosPospuestos
                    Dim prestamosCobrados As Decimal = repartoTope.Prestamos
                    ' An advances row appears whenever something was charged or postponed. The
                    ' observation keeps its default text when nothing was postponed.
                    If adelantosCobrados > 0 OrElse adelantosPospuestos > 0 Then
                        Dim obsAdelantos As String = "Adelantos pendientes hasta " & dtpFin.Value.Date.ToString("dd/MM/yyyy")
                        If adelantosPospuestos > 0 Then
                            ' ¿un adelanto individual excede por si solo el sueldo del periodo?
                            ' Un adelanto se descuenta completo en UNA sola nomina (no se divide),
                            ' asi que tampoco cabria en el periodo que viene.
                            Dim ingresosTope As Decimal = sueldoBase + bonos + viajes - descuentoFaltas
                            ' Only the largest single rounded advance is compared with the
                            ' period's earnings. For example, earnings of 3,000 against an advance
                            ' of 3,500 produce the "cannot be collected" text, while smaller
                            ' advances get the partial-charge text.
                            Dim adelantoMasGrande As Decimal = 0
                            For Each ad In adelantosDelPeriodo
                                Dim importeAd As Decimal = NominaSucursalService.AjustarImporte(ad.Importe, modoRedondeo, decimalesRedondeo)
                                If importeAd > adelantoMasGrande Then adelantoMasGrande = importeAd
                            Next
                            If adelantoMasGrande > ingresosTope Then
                                obsAdelantos = "NO SE VA A PODER COBRAR: hay un adelanto de " & adelantoMasGrande.ToString("C2") & " y en todo el periodo gano " & ingresosTope.ToString("C2") &
                                    ". Un adelanto se descuenta completo en una sola nomina, asi que tampoco va a caber el periodo que viene. Cancelalo y registralo como PRESTAMO con un abono por periodo."
                            Else
                                obsAdelantos = "Se descuenta " & adelantosCobrados.ToString("C2") & " de " & (adelantosCobrados + adelantosPospuestos).ToString("C2") &
                                    ": el sueldo del periodo no alcanza. Quedan " & adelantosPospuestos.ToString("C2") & " para el proximo periodo."
                            End If
                        End If
                        ' The row is a DEDUCCION carrying the charged amount when something was
                        ' charged; otherwise it is INFO with 0. The "Si"/"No" flag switches with
                        ' the type.
                        AgregarDetalle(detalle, 0, "Adelantos", If(adelantosCobrados > 0, "DEDUCCION", "INFO"), "ADELANTO", "Adelantos pendientes", "", 0D, 0D, 0D, If(adelantosCobrados > 0, "No", "Si"), "No", adelantosCobrados, obsAdelantos, "No")
                    ElseIf _pendingDeferrals.ContainsKey(idEmpleado) Then
                        ' Adelanto prorrogado: el descuento se pospuso al siguiente periodo.
                        ' Se muestra como INFO para que no quede "huerfano" en la prenomina sin razon visible.
                        Dim adelantosBruto As Decimal = NominaSucursalService.AjustarImporte(ObtenerImporteAdelantosBruto(conn, idEmpleado), modoRedondeo, decimalesRedondeo)
                        If adelantosBruto > 0 Then
                            Dim razonDiferido As String = _pendingDeferrals(idEmpleado).Motivo
                            AgregarDetalle(detalle, 0, "Adelantos (prorrogado)", "INFO", "ADELANTO", "Prorrogado", "", 0D, 0D, 0D, "Si", "No", 0D, "Adelanto de " & adelantosBruto.ToString("C2") & " diferido. Motivo: " & razonDiferido, "No")
                        End If
                    End If

                    ' Préstamos: solo el importe que cabe se cobra; el resto queda pendiente para el siguiente periodo.
                    If prestamosCobrados > 0 OrElse importePrestamos > 0 Then
                        Dim obsPrestamos As String = "Descuento sugerido por prestamos activos"
                        ' For example, loans of 500 with 300 charged produce "Se descuenta $300.00
                        ' de $500.00" and leave $200.00 pending.
                        If prestamosCobrados < importePrestamos Then
                            obsPrestamos = "Se descuenta " & prestamosCobrados.ToString("C2") & " de " & importePrestamos.ToString("C2") & ": el sueldo del periodo no alcanza. Quedan " & (importePrestamos - prestamosCobrados).ToString("C2") & " pendientes para el proximo periodo."
                        End If
                        AgregarDetalle(detalle, 0, "Prestamo", If(prestamosCobrados > 0, "DEDUCCION", "INFO"), "PRESTAMO", "Prestamo activo", "", 0D, 0D, 0D, If(prestamosCobrados > 0, "No", "Si"), "No", prestamosCobrados, obsPrestamos, "No")
                    ElseIf tienePrestamoDiferido Then
                        ' Prestamo diferido: el descuento se posterga al siguiente periodo.
                        ' Se muestra como INFO para que no quede "huerfano" en la prenomina.
                        AgregarDetalle(detalle, 0, "Prestamo diferido", "INFO", "PRESTAMO", "Descuento omitido", "", 0D, 0D, 0D, "Si", "No", 0D, "Descuento de prestamo diferido para este periodo", "No")
                    End If

                    ' The net subtracts the charged loans and advances, not the requested amounts,
                    ' and it is rounded once more.
                    Dim neto As Decimal = NominaSucursalService.AjustarImporte(sueldoBase + bonos + viajes - descuentoFaltas - deduccionesEmpleado - prestamosCobrados - adelantosCobrados, modoRedondeo, decimalesRedondeo)
                    Dim detalleTope As String = ""
                    ' Only parts greater than zero are listed. For example, postponed advances of
                    ' 200 alone give "No cupo: adelantos $200.00".
                    If repartoTope.HuboTope Then
                        Dim partesTope As New List(Of String)
                        If repartoTope.DeduccionesNoCobradas > 0 Then partesTope.Add("deducciones " & repartoTope.DeduccionesNoCobradas.ToString("C2"))
                        If repartoTope.AdelantosPospuestos > 0 Then partesTope.Add("adelantos " & repartoTope.AdelantosPospuestos.ToString("C2"))
                        If repartoTope.PrestamosPospuestos > 0 Then partesTope.Add("prestamo " & repartoTope.PrestamosPospuestos.ToString("C2"))
                        detalleTope = "No cupo: " & String.Join(", ", partesTope)
                    End If

                    ' The values are added by position and must follow CrearTablaResultado's
                    ' column order. numero_empleado lands in "numero", and detalleTope lands in
                    ' "tope".
                    resultados.Rows.Add(idEmpleado, CInt(empleadoRow("id_sucursal")), empleadoRow("empleado").ToString(), empleadoRow("numero_empleado").ToString(), empleadoRow("sucursal").ToString(), tipoPago, sueldoBase, asistencia.DiasTrabajados, asistencia.Faltas, asistencia.Justificadas, asistencia.Retardos, bonos, viajes, descuentoFaltas, deduccionesEmpleado, prestamosCobrados, adelantosCobrados, neto, detalleTope)
                    detallesPorEmpleado(idEmpleado) = detalle
                    retardosPorEmpleado(idEmpleado) = asistencia.FechasRetardo
                Next
            End Using

            ' The results are published only after the connection closes and every employee has
            ' been processed.
            prenominaCompleta = resultados
            AplicarFiltroIncidencias()
            ActualizarEstadoControlesPrenomina()
            ' The employee is reselected before MostrarDetalleSeleccionado so the detail shown
            ' belongs to that employee. The concept search comes after, because it scans the
            ' detail grid that call fills.
            If idEmpleadoPreservar > 0 Then
                SeleccionarEmpleado(idEmpleadoPreservar)
            End If
            MostrarDetalleSeleccionado()
            If idConceptoPreservar > 0 Then
                SeleccionarConceptoDetalle(idConceptoPreservar)
            End If
        Catch ex As Exception
            ' The error text includes both the message and the full exception. A clipboard failure
            ' is swallowed so the message box still appears.
            Dim textoError As String = "Error al calcular prenomina: " & ex.Message & Environment.NewLine & Environment.NewLine & ex.ToString()
            Try
                Clipboard.SetText(textoError)
            Catch
            End Try
            MessageBox.Show(textoError & Environment.NewLine & Environment.NewLine & "(Este texto ya se copió al portapapeles — Ctrl+V para pegarlo.)", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the summary grid for the first row whose id_empleado matches and makes its "empleado"
    ''' cell current. If no row matches, the selection stays as it was.
    ''' </summary>
    Private Sub SeleccionarEmpleado(idEmpleado As Integer)
        For Each row As DataGridViewRow In dgvPrenomina.Rows
            ' The new-row placeholder and empty id cells are skipped before the id is converted.
            If Not row.IsNewRow AndAlso row.Cells("id_empleado").Value IsNot Nothing AndAlso ValorEntero(row.Cells("id_empleado").Value, 0) = idEmpleado Then
                dgvPrenomina.CurrentCell = row.Cells("empleado")
                row.Selected = True
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds the first detail row with the given concept id, selects it and loads its capture
    ''' values through CargarCapturaDesdeDetalle. No match leaves the detail grid unchanged.
    ''' </summary>
    Private Sub SeleccionarConceptoDetalle(idConcepto As Integer)
        For Each row As DataGridViewRow In dgvDetalle.Rows
            If Not row.IsNewRow AndAlso row.Cells("id_concepto").Value IsNot Nothing AndAlso ValorEntero(row.Cells("id_concepto").Value, 0) = idConcepto Then
                dgvDetalle.CurrentCell = row.Cells("concepto")
                row.Selected = True
                CargarCapturaDesdeDetalle()
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' The column order here is the positional contract used by resultados.Rows.Add in
    ''' CalcularPrenomina. Changing one means changing the other.
    ''' </summary>
    Private Function CrearTablaResultado() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id_empleado", GetType(Integer))
        dt.Columns.Add("id_sucursal", GetType(Integer))
        dt.Columns.Add("empleado", GetType(String))
        dt.Columns.Add("numero", GetType(String))
        dt.Columns.Add("sucursal", GetType(String))
        dt.Columns.Add("tipo_pago", GetType(String))
        dt.Columns.Add("sueldo_base", GetType(Decimal))
        dt.Columns.Add("dias_trabajados", GetType(Integer))
        dt.Columns.Add("faltas", GetType(Integer))
        dt.Columns.Add("justificadas", GetType(Integer))
        dt.Columns.Add("retardos", GetType(Integer))
        dt.Columns.Add("bonos", GetType(Decimal))
        dt.Columns.Add("viajes", GetType(Decimal))
        dt.Columns.Add("descuento_faltas", GetType(Decimal))
        dt.Columns.Add("deducciones", GetType(Decimal))
        dt.Columns.Add("prestamos", GetType(Decimal))
        dt.Columns.Add("adelantos", GetType(Decimal))
        dt.Columns.Add("neto", GetType(Decimal))
        dt.Columns.Add("tope", GetType(String))
        Return dt
    End Function

    ''' <summary>
    ''' This is the layout of each employee's concept lines, with id_concepto 0 marking the
    ''' calculated attendance, advance and loan rows.
    ''' </summary>
    Private Function CrearTablaDetalle() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id_concepto", GetType(Integer))
        dt.Columns.Add("concepto", GetType(String))
        dt.Columns.Add("tipo", GetType(String))
        dt.Columns.Add("origen", GetType(String))
        dt.Columns.Add("regla", GetType(String))
        dt.Columns.Add("tipo_calculo", GetType(String))
        dt.Columns.Add("factor_base", GetType(Decimal))
        dt.Columns.Add("captura_valor", GetType(Decimal))
        dt.Columns.Add("captura_factor", GetType(Decimal))
        dt.Columns.Add("aprobado", GetType(String))
        dt.Columns.Add("editable_prenomina", GetType(String))
        dt.Columns.Add("removible", GetType(String))
        dt.Columns.Add("importe", GetType(Decimal))
        dt.Columns.Add("observacion", GetType(String))
        ' Columnas SAT de horas extra.
        dt.Columns.Add("horas_extra", GetType(Decimal))
        dt.Columns.Add("dias_horas_extra", GetType(Integer))
        dt.Columns.Add("tipo_horas_sat", GetType(String))
        Return dt
    End Function

End Class
