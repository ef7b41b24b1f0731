''' <summary>Prenomina: calculo de una semana con checadas, horario y una regla.</summary>
<Collection("bd")>
Public Class NominaTests
    <Fact>
    Public Sub SemanaConFaltaRetardoYReglaDePuntualidad()
        ' The weekly period is created only if it is missing, so the test can run on a database
        ' that already has it.
        BaseDePrueba.Ejecutar("INSERT INTO periodos (descripcion, dias, estatus) SELECT 'Semanal', 7, 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM periodos WHERE descripcion='Semanal')")
        Dim per = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM periodos WHERE descripcion='Semanal'"))
        ' Branch schedule is 08:00–17:00 with a 10-minute late tolerance and day 0 as the rest
        ' day.
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre, hora_entrada, hora_salida, tiempo_retardo, dia_descanso, id_periodo_default, dia_inicio_semana) VALUES ('Suc nomina', '08:00', '17:00', 10, 0, @p0, 1)", per)
        Dim suc = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, apellido, numero_empleado, sueldo, tipo_pago, id_periodo, id_sucursal, hora_entrada, hora_salida, dia_descanso, fecha_ingreso, activo) VALUES " &
                              "('Puntual','A','901',1400,'SEMANAL',@p0,@p1,'08:00','17:00',0,'2025-01-01',1), ('Tarde','B','902',1400,'SEMANAL',@p0,@p1,'08:00','17:00',0,'2025-01-01',1)", per, suc)
        Dim a = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM empleadosreal WHERE numero_empleado='901'"))
        Dim b = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM empleadosreal WHERE numero_empleado='902'"))
        ' C descuenta turnos incompletos y el martes sale a las 12.
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, apellido, numero_empleado, sueldo, tipo_pago, id_periodo, id_sucursal, hora_entrada, hora_salida, dia_descanso, fecha_ingreso, activo, calcula_turnos_incompletos) VALUES ('Medio','C','903',1400,'SEMANAL',@p0,@p1,'08:00','17:00',0,'2025-01-01',1,1)", per, suc)
        Dim medio = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM empleadosreal WHERE numero_empleado='903'"))
        ' Lunes 2 a sabado 7 de marzo: A checa todo a tiempo; B llega tarde el miercoles y falta el sabado.
        For d = 0 To 5
            Dim dia = New Date(2026, 3, 2).AddDays(d)
            ' 7.9 and 17.1 hours are 07:54 and 17:06, inside the schedule on both ends.
            BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, id_sucursal_reloj) VALUES (901, @p0, @p1, @p3), (901, @p0, @p2, @p3)", a, dia.AddHours(7.9), dia.AddHours(17.1), suc)
            ' C leaves at 12:00 on the second day (d = 1), about half of the 9-hour shift.
            BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, id_sucursal_reloj) VALUES (903, @p0, @p1, @p3), (903, @p0, @p2, @p3)", medio, dia.AddHours(7.9), dia.AddHours(If(d = 1, 12, 17.1)), suc)
            ' B gets no punches on the sixth day, which counts as an absence.
            If d = 5 Then Continue For
            ' On the third day (d = 2) B arrives at 08:30, 30 minutes late and past the 10-minute
            ' tolerance.
            BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, id_sucursal_reloj) VALUES (902, @p0, @p1, @p3), (902, @p0, @p2, @p3)", b, dia.AddHours(If(d = 2, 8.5, 7.9)), dia.AddHours(17.1), suc)
        Next
        ' Bono de puntualidad de 200 (regla sembrada: sin pago si retardos > 0), asignado a los dos.
        BaseDePrueba.Ejecutar("UPDATE conceptos_nomina SET valor=200 WHERE nombre='Puntualidad'")
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal_conceptos_nomina (id_empleado_real, id_concepto_nomina, activo) SELECT e.id, c.id, 1 FROM empleadosreal e, conceptos_nomina c WHERE e.id IN (@p0, @p1) AND c.nombre='Puntualidad'", a, b)

        ' Prestamo de A: 1,000 con descuento de 250 por semana.
        BaseDePrueba.Ejecutar("INSERT INTO prestamos_empleados (id_empleado_real, id_periodo, fecha_prestamo, monto_total, monto_descuento, saldo_pendiente, periodicidad, estado) VALUES (@p0, @p1, '2026-02-01', 1000, 250, 1000, 'Semanal', 'ACTIVO')", a, per)

        Dim f As New preNomina()
        ' Opening the form and choosing branch and start date must raise no dialog; any captured
        ' text becomes the assertion message.
        Dim msgs = Dialogos.Capturar(Sub()
                                         f.Show()
                                         Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = suc
                                         Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2026, 3, 2)
                                     End Sub)
        Assert.True(msgs.Count = 0, String.Join("|", msgs))
        ' The end date is filled in from the 7-day period: start plus 6 days.
        Assert.Equal(New Date(2026, 3, 8), Privado(Of DateTimePicker)(f, "dtpFin").Value.Date)
        Dim dt = Privado(Of DataTable)(f, "prenominaCompleta")
        Dim fila = Function(id As Integer) dt.AsEnumerable().Single(Function(r) CInt(r("id_empleado")) = id)
        Dim cifras = Function(r As DataRow) String.Join("|", {"dias_trabajados", "faltas", "retardos"}.Select(Function(k) r(k).ToString()).Concat(
                                                    {"bonos", "descuento_faltas", "neto"}.Select(Function(k) CDec(r(k)).ToString("0.00"))))
        ' A: 1,400 pay + 200 bonus − 250 loan instalment = 1,350.
        Assert.Equal("6|0|0|200.00|0.00|1350.00", cifras(fila(a)))
        Assert.Equal(250D, CDec(fila(a)("prestamos")))
        ' En la vista previa el prestamo de A sale una sola vez entre sus deducciones.
        Dim deducciones As String() = Nothing
        ' The preview is opened with False, then the captured dialog selects A and reads its
        ' deduction rows.
        Dialogos.Capturar(Sub() Llamar(f, "MostrarVistaPrevia", False), dialogo:=Sub(d)
                                                                               Dim emps = Privado(Of DataGridView)(d, "dgvEmpleados")
                                                                               emps.CurrentCell = emps.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_empleado").Value) = a).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                                                                               deducciones = Filas(Privado(Of DataGridView)(d, "dgvDeducciones"), "concepto", "importe")
                                                                               d.Close()
                                                                           End Sub)
        Assert.Equal({"Prestamos|250"}, deducciones)
        ' B: one absence costs 1,400 / 6 = 233.33, leaving 1,166.67, and the late arrival removes
        ' the bonus.
        Assert.Equal("5|1|1|0.00|233.33|1166.67", cifras(fila(b)))      ' 1400 / 6 dias por la falta
        ' C: half of 233.33 is 116.665, shown as 116.66, leaving 1,283.34.
        Assert.Equal("6|0|0|0.00|116.66|1283.34", cifras(fila(medio)))      ' medio dia de 1400 / 6


        ' Cerrar aplica el descuento del prestamo; reabrir lo revierte.
        Dim cierre = Dialogos.Capturar(Sub() Llamar(f, "GuardarPrenomina", True), DialogResult.Yes)
        Dim idPre = Privado(Of Integer)(f, "prenominaActualId")
        Assert.Equal("CERRADA", BaseDePrueba.Ejecutar("SELECT estado FROM prenominas WHERE id=@p0", idPre))
        ' The close applies one instalment to the loan: 1,000 − 250 = 750, with exactly one
        ' movement referencing this payroll.
        Assert.Equal(750D, Convert.ToDecimal(BaseDePrueba.Ejecutar("SELECT saldo_pendiente FROM prestamos_empleados WHERE id_empleado_real=@p0", a)))
        Assert.Equal(1, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM prestamos_empleados_movimientos WHERE referencia=@p0", "PRENOMINA-" & idPre)))
        ' Reporte de conceptos ganados: A gano la puntualidad y se le desconto el prestamo; B perdio el bono y pago su falta.
        Dim rep As New repConceptosNominaGanados()
        rep.Show()
        Privado(Of ComboBox)(rep, "cboSucursal").SelectedValue = suc
        Privado(Of DateTimePicker)(rep, "dtpInicio").Value = New Date(2026, 3, 1)
        Privado(Of DateTimePicker)(rep, "dtpFin").Value = New Date(2026, 3, 31)
        ' The report shows every applied, earned or lost concept per employee; B's lost bonus
        ' shows with amount 0.
        Assert.Equal({"Medio C|Turno incompleto|Aplicado|116.66", "Puntual A|Puntualidad|Ganado|200.00", "Puntual A|Prestamo|Aplicado|250.00", "Tarde B|Puntualidad|Perdido|0.00", "Tarde B|Descuento por faltas|Aplicado|233.33"},
                     Filas(Privado(Of DataGridView)(rep, "dgvConceptos"), "empleado", "concepto", "resultado", "importe"))
        rep.Close()
        ' RevertirCierrePrenomina works inside the caller's transaction; nothing is kept until the
        ' commit, which restores the balance and reopens the payroll.
        Using cn = BaseDePrueba.Abrir(), tx = cn.BeginTransaction()
            Llamar(f, "RevertirCierrePrenomina", cn, tx, idPre)
            tx.Commit()
        End Using
        Assert.Equal(1000D, Convert.ToDecimal(BaseDePrueba.Ejecutar("SELECT saldo_pendiente FROM prestamos_empleados WHERE id_empleado_real=@p0", a)))
        Assert.Equal("ABIERTA", BaseDePrueba.Ejecutar("SELECT estado FROM prenominas WHERE id=@p0", idPre))

        ' Cerrar con "Todas" las sucursales se niega.
        Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = 0
        Assert.Contains("Para cerrar prenomina debes seleccionar una sucursal especifica. No se puede cerrar con 'Todas'.",
                        Dialogos.Capturar(Sub() Llamar(f, "GuardarPrenomina", True)))
        Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = suc

        ' Justificar la falta y el retardo de B, darle un bono de una sola vez, diferir el prestamo de A y guardar el avance.
        Dim grid = Privado(Of DataGridView)(f, "dgvPrenomina")
        ' Selecting a visible cell in an employee's row makes that row current for the buttons
        ' that act on it.
        Dim elegir = Sub(id As Integer) grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_empleado").Value) = id).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        elegir(b)
        ' Un dia justificado como "Trabajo sin checar" contaria como retardo; como permiso autorizado, no.
        Dialogos.Capturar(Sub() Pulsar(f, "btnJustificarFalta"), dialogo:=Sub(d)
                                                                            ' The justification dialog has one combo box; the
                                                                            ' reason chosen decides whether the day still counts
                                                                            ' as late.
                                                                            d.Controls.OfType(Of ComboBox)().Single().SelectedItem = "Permiso autorizado"
                                                                            d.DialogResult = DialogResult.OK
                                                                        End Sub)
        ' The one-off concept is inserted with value 0 and editable in payroll; the amount comes
        ' from the dialog.
        BaseDePrueba.Ejecutar("INSERT INTO conceptos_nomina (nombre, tipo, tipo_valor, valor, tipo_aplicacion, editable_prenomina, activo) VALUES ('Bono unico', 'BONO', 'MONTO', 0, 'CAPTURA_NOMINA', 1, 1)")
        elegir(b)
        ' The one-off concept is added for B: 75 with the note entered in the dialog.
        Dialogos.Capturar(Sub() Llamar(f, "BtnConceptoUnico_Click", Nothing, EventArgs.Empty), dialogo:=Sub(d)
                                                                                                        Dim cbo = d.Controls.OfType(Of ComboBox)().Single()
                                                                                                        cbo.SelectedIndex = cbo.FindString("Bono unico")
                                                                                                        d.Controls.OfType(Of NumericUpDown)().Single().Value = 75
                                                                                                        d.Controls.OfType(Of TextBox)().Single().Text = "Inventario"
                                                                                                        d.DialogResult = DialogResult.OK
                                                                                                    End Sub)
        elegir(a)
        ' Deferring A's loan removes this week's instalment, given the reason typed in the dialog.
        Dialogos.Capturar(Sub() Pulsar(f, "btnDiferirPrestamo"), dialogo:=Sub(d)
                                                                             d.Controls.OfType(Of TextBox)().First().Text = "Semana corta"
                                                                             d.DialogResult = DialogResult.OK
                                                                         End Sub)
        ' Saving with False keeps the payroll open and recalculates it.
        Dialogos.Capturar(Sub() Llamar(f, "GuardarPrenomina", False), DialogResult.Yes)
        dt = Privado(Of DataTable)(f, "prenominaCompleta")
        ' A now keeps the full 1,400 + 200 = 1,600, because the instalment was deferred.
        Assert.Equal("6|0|0|200.00|0.00|1600.00", cifras(fila(a)))
        ' With the absence and the late arrival justified, B gets the full pay and bonus plus the
        ' one-off 75: 1,400 + 275 = 1,675.
        Assert.Equal("6|0|0|275.00|0.00|1675.00", cifras(fila(b)))

        ' Impresiones: resumen, un recibo, todos los recibos y etiquetas de sobres, en vista previa.
        Dim vistas As New List(Of String)
        Dim imprimir = Sub(boton As String)
                           Dim avisos = Dialogos.Capturar(Sub() Pulsar(f, boton), dialogo:=Sub(d)
                                                                                          If TypeOf d Is PrintPreviewDialog Then
                                                                                              Dim doc = DirectCast(d, PrintPreviewDialog).Document
                                                                                              ' Each preview is recorded as document name and page
                                                                                              ' count, then closed so the next button can run.
                                                                                              vistas.Add(doc.DocumentName & ":" & Impresion.Hojas(doc))
                                                                                              d.Close()
                                                                                          ElseIf TypeOf d Is reciboNominaEmpleado Then
                                                                                              ' Fuera del Tick, para que el Timer atienda la vista previa que abre.
                                                                                              d.BeginInvoke(Sub()
                                                                                                                Pulsar(d, "btnVistaPrevia")
                                                                                                                d.Close()
                                                                                                            End Sub)
                                                                                          Else
                                                                                              ' Any other dialog is accepted with OK.
                                                                                              d.DialogResult = DialogResult.OK
                                                                                          End If
                                                                                      End Sub)
                           Assert.True(avisos.Count = 0, String.Join("|", avisos))
                       End Sub
        For Each boton In {"btnVistaResumen", "btnReciboEmpleado", "btnVistaRecibos", "btnEtiquetas"}
            imprimir(boton)
        Next
        ' All receipts together fill two pages, and the single receipt, the summary and the labels
        ' one each.
        Assert.Equal({"Resumen prenomina Suc nomina 02/03/2026 - 08/03/2026:1", "Recibos de nomina:1", "Recibos de nomina:2", "Etiquetas de nomina:1"}, vistas)

        ' Una semana sin nadie que pagar se niega con el aviso de la pantalla.
        Dim vacia = Dialogos.Capturar(Sub()
                                          Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2020, 3, 2)
                                          ' Moving to an old week and deactivating every employee
                                          ' of the branch leaves nobody to calculate.
                                          BaseDePrueba.Ejecutar("UPDATE empleadosreal SET activo=0 WHERE id_sucursal=@p0", suc)
                                          ' The recalculation is called directly with zeros before
                                          ' trying to save the empty result.
                                          Llamar(f, "CalcularPrenomina", 0, 0)
                                          Llamar(f, "GuardarPrenomina", False)
                                      End Sub)
        Assert.Contains("No hay prenomina para guardar.", vacia)
        f.Close()
    End Sub
End Class

''' <summary>Catalogos de nomina: puestos, jefes, variables, reglas, conceptos y periodos desde sus pantallas.</summary>
<Collection("bd")>
Public Class CatalogosNominaTests
    <Fact>
    Public Sub PuestoJefeVariableReglaConceptoYPeriodo()
        ' Editar un registro activo lo deja activo; uno inactivo, inactivo.
        Dim editar = Sub(f As Form, grid As String, id As Integer)
                         Dim g = Privado(Of DataGridView)(f, grid)
                         Llamar(f, grid & "_CellClick", Nothing, New DataGridViewCellEventArgs(0, g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id").Value) = id).Index))
                         Dialogos.Capturar(Sub() Llamar(f, "Actualizar"))
                     End Sub
        Dim puestos As New crudPuestosEmpleado()
        puestos.Show()
        Privado(Of TextBox)(puestos, "txtDescripcion").Text = "Cajero"
        Llamar(puestos, "Guardar")
        Dim idPuesto = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM puestos_empleado WHERE descripcion='Cajero'"))
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, id_puesto, puesto) VALUES ('Con puesto', @p0, 'Cajero')", idPuesto)
        ' Renombrar el puesto lo copia a sus empleados.
        Dim filaPuesto = Privado(Of DataGridView)(puestos, "dgvPuestos").Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id").Value) = idPuesto).Index
        Llamar(puestos, "dgvPuestos_CellClick", Nothing, New DataGridViewCellEventArgs(0, filaPuesto))
        Privado(Of TextBox)(puestos, "txtDescripcion").Text = "Cajero A"
        ' Renaming the position also updates the text copy stored on its employees.
        Llamar(puestos, "Actualizar")
        Assert.Equal("Cajero A", BaseDePrueba.Ejecutar("SELECT puesto FROM empleadosreal WHERE nombre='Con puesto'"))
        puestos.Close()
        ' The position edited while active stays active.
        Assert.Equal(1, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT activo FROM puestos_empleado WHERE id=@p0", idPuesto)))
        BaseDePrueba.Ejecutar("INSERT INTO puestos_empleado (descripcion, activo) VALUES ('Puesto retirado', 0)")
        Dim idRetirado = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM puestos_empleado"))
        puestos = New crudPuestosEmpleado()
        puestos.Show()
        editar(puestos, "dgvPuestos", idRetirado)
        puestos.Close()
        ' Editing an inactive position keeps it inactive.
        Assert.Equal(0, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT activo FROM puestos_empleado WHERE id=@p0", idRetirado)))

        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre) VALUES ('Suc jefes')")
        Dim suc = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        Dim emp = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM empleadosreal WHERE nombre='Con puesto'"))
        Dim jefes As New crudJefes()
        jefes.Show()
        ' The same employee and branch are saved twice; the second save must be refused.
        Dim dosVeces = Dialogos.Capturar(Sub()
                                             For i = 1 To 2
                                                 Privado(Of ComboBox)(jefes, "cmbEmpleado").SelectedValue = emp
                                                 Privado(Of ComboBox)(jefes, "cmbSucursal").SelectedValue = suc
                                                 Llamar(jefes, "GuardarOActualizar")
                                             Next
                                         End Sub)
        Assert.Equal({"Jefe guardado correctamente.", "Este empleado ya esta registrado como jefe activo en esa sucursal."}, dosVeces)
        ' The refusal leaves exactly one active boss row.
        Assert.Equal(1L, BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM jefes WHERE id_empleado=@p0 AND id_sucursal=@p1", emp, suc))
        jefes.Close()

        Dim variablesF As New crudVariablesNomina()
        variablesF.Show()
        Privado(Of TextBox)(variablesF, "txtNombre").Text = "horas_extra"
        Privado(Of TextBox)(variablesF, "txtDescripcion").Text = "Horas extra de la semana"
        Privado(Of ComboBox)(variablesF, "cboTipoDato").SelectedItem = "NUMERO"
        Privado(Of ComboBox)(variablesF, "cboOrigen").SelectedItem = "CAPTURA_NOMINA"
        Llamar(variablesF, "Guardar")
        ' The new variable is edited unchanged; its active flag must stay 1.
        editar(variablesF, "dgvVariables", Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM variables_nomina WHERE nombre='horas_extra'")))
        variablesF.Close()
        Assert.Equal(1, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT activo FROM variables_nomina WHERE nombre='horas_extra'")))

        Dim reglas As New crudReglasNomina()
        reglas.Show()
        Privado(Of TextBox)(reglas, "txtNombre").Text = "Paga extra desde 5 horas"
        ' The rule's field list offers the variable just created.
        Privado(Of ComboBox)(reglas, "cboCampo").SelectedValue = "horas_extra"
        Privado(Of ComboBox)(reglas, "cboOperador").SelectedItem = ">="
        Privado(Of TextBox)(reglas, "txtValorCondicion").Text = "5"
        Privado(Of ComboBox)(reglas, "cboAccion").SelectedItem = "PAGAR_CONCEPTO"
        Llamar(reglas, "Guardar")
        Dim idRegla = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM reglas_nomina WHERE nombre='Paga extra desde 5 horas'"))
        editar(reglas, "dgvReglas", idRegla)
        reglas.Close()
        Assert.Equal(1, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT activo FROM reglas_nomina WHERE id=@p0", idRegla)))
        ' Saving a rule stores its condition and its action in separate tables, linked by the rule
        ' id.
        Assert.Equal("horas_extra >= 5 PAGAR_CONCEPTO", BaseDePrueba.Ejecutar("SELECT CONCAT(c.campo,' ',c.operador,' ',c.valor,' ',a.accion) FROM reglas_nomina_condiciones c JOIN reglas_nomina_acciones a ON a.id_regla=c.id_regla WHERE c.id_regla=@p0", idRegla))

        Dim conceptos As New crudConceptosNomina()
        conceptos.Show()
        Privado(Of TextBox)(conceptos, "txtDescripcion").Text = "Tiempo extra"
        Privado(Of NumericUpDown)(conceptos, "numValor").Value = 300
        ' The rule is chosen by its name, and the concept keeps both its rule code and that rule's
        ' id.
        Llamar(conceptos, "SeleccionarReglaPorNombre", "Paga extra desde 5 horas")
        Llamar(conceptos, "Guardar")
        conceptos.Close()
        Assert.Equal("300.00|NINGUNA|" & idRegla, BaseDePrueba.Ejecutar("SELECT CONCAT(valor,'|',regla_codigo,'|',id_regla_nomina) FROM conceptos_nomina WHERE nombre='Tiempo extra'"))

        Dim periodos As New crudPeriodos()
        periodos.Show()
        ' The description is saved trimmed, so the lookup by its bare text finds it.
        Privado(Of TextBox)(periodos, "txtDescripcion").Text = "  Catorcena  "
        Privado(Of NumericUpDown)(periodos, "numDias").Value = 14
        Pulsar(periodos, "btnGuardar")
        Assert.Equal(14, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT dias FROM periodos WHERE descripcion='Catorcena'")))
        periodos.Close()
    End Sub
End Class
