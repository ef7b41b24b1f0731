''' <summary>Prestamos, adelantos, vacaciones y permisos desde sus pantallas.</summary>
<Collection("bd")>
Public Class PrestamosTests

    ''' <summary>Un empleado semanal de una sucursal nueva; devuelve su id y el del periodo.</summary>
    Friend Shared Function Empleado(numero As String, ByRef periodo As Integer) As Integer
        ' The SEMANAL period is inserted only when no row with that description exists, so every
        ' test that calls Empleado shares a single period row instead of adding a duplicate.
        BaseDePrueba.Ejecutar("INSERT INTO periodos (descripcion, dias, estatus) SELECT 'SEMANAL', 7, 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM periodos WHERE descripcion='SEMANAL')")
        periodo = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM periodos WHERE descripcion='SEMANAL'"))
        ' Each call adds a new branch named after the employee number, which gives each test its
        ' own branch to filter by in the screens and reports.
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre, id_periodo_default) VALUES (@p0, @p1)", "Suc " & numero, periodo)
        ' The branch is taken as MAX(id) from sucursales, which relies on the insert just above
        ' being the newest branch. @p0 fills both the surname and the employee number, so the
        ' employee displays as "Emp " plus the number.
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, apellido, numero_empleado, sueldo, id_periodo, id_sucursal, fecha_ingreso, activo) VALUES ('Emp', @p0, @p0, 1400, @p1, (SELECT MAX(id) FROM sucursales), '2020-01-06', 1)", numero, periodo)
        ' The employee is looked up by number, so each test passes its own number (PR1, AD1, VA1,
        ' PE1, RP1) to find only the row it just inserted.
        Return Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM empleadosreal WHERE numero_empleado=@p0", numero))
    End Function

    ''' <summary>
    ''' Joins total, pending balance and state into one "monto|saldo|estado" string, so a single
    ''' assertion checks all three columns, e.g. "1000.00|750.00|ACTIVO".
    ''' </summary>
    Private Shared Function Prestamo(id As Integer) As String
        Return BaseDePrueba.Ejecutar("SELECT CONCAT(monto_total,'|',saldo_pendiente,'|',estado) FROM prestamos_empleados WHERE id=@p0", id).ToString()
    End Function

    <Fact>
    Public Sub PrestamoDescuentoAbonoReestructuraLiquidacionYCancelacion()
        Dim per As Integer
        Dim emp = Empleado("PR1", per)
        Dim f As New prestamosEmpleados()
        f.Show()
        ' Fills the loan form with the employee, the weekly period, the given amount and a fixed
        ' 250 discount per payroll. It is reused for every loan the test creates.
        Dim capturar = Sub(monto As Decimal)
                           Privado(Of CampoEmpleado)(f, "campoEmp").Establecer(emp)
                           Privado(Of ComboBox)(f, "cboPeriodo").SelectedValue = per
                           Privado(Of NumericUpDown)(f, "numMonto").Value = monto
                           Privado(Of NumericUpDown)(f, "numDescuento").Value = 250
                       End Sub

        ' Con 30 dias de requisito y ninguna nomina cerrada, el prestamo pide autorizar la excepcion; sin autorizarla no se guarda.
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET dias_elegibilidad_prestamo=30")
        ' The action runs while the eligibility-exception prompt is answered No. Capturar returns
        ' the messages it shows, and the assertion below expects exactly one.
        Dim aviso = Dialogos.Capturar(Sub()
                                          capturar(1000)
                                          Llamar(f, "GuardarPrestamo")
                                      End Sub, DialogResult.No)
        ' The requirement is reset to 0 before the assertions, so a failing assertion cannot leave
        ' the 30-day rule in place for the loans saved later.
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET dias_elegibilidad_prestamo=0")
        Assert.Contains("no cumple el requisito", aviso.Single())
        ' COUNT(*) comes back as a Long, so the expected value is written as 0L.
        Assert.Equal(0L, BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM prestamos_empleados WHERE id_empleado_real=@p0", emp))

        ' With the requirement now at 0, the same capture saves without any prompt.
        capturar(1000)
        Llamar(f, "GuardarPrestamo")
        Dim id = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM prestamos_empleados WHERE id_empleado_real=@p0", emp))
        ' A new loan starts with its pending balance equal to its total.
        Assert.Equal("1000.00|1000.00|ACTIVO", Prestamo(id))
        Llamar(f, "SeleccionarPrestamoPorId", id)
        ' One discount of the configured 250 gives 1000 - 250 = 750.
        Pulsar(f, "btnRegistrarDescuento")
        Assert.Equal("1000.00|750.00|ACTIVO", Prestamo(id))

        ' Abono de 100 en su dialogo.
        Dialogos.Capturar(Sub() Pulsar(f, "btnAbono"), dialogo:=Sub(d)
                                                                     ' The payment dialog holds a single numeric field,
                                                                     ' so Single() finds the amount box.
                                                                     d.Controls.OfType(Of NumericUpDown)().Single().Value = 100
                                                                     d.DialogResult = DialogResult.OK
                                                                 End Sub)
        ' The 100 payment gives 750 - 100 = 650.
        Assert.Equal("1000.00|650.00|ACTIVO", Prestamo(id))

        ' Reestructura: abono extra de 50 y sobreprestamo de 500: 650 -> 600 -> 1100.
        Dim reestructura = Dialogos.Capturar(Sub() Pulsar(f, "btnReestructurar"), dialogo:=Sub(d)
                                                                                               ' The numeric fields are picked by their order in
                                                                                               ' Controls: index 1 takes the extra payment and
                                                                                               ' index 2 the additional loan, while index 0 keeps
                                                                                               ' its value.
                                                                                               Dim nums = d.Controls.OfType(Of NumericUpDown)().ToList()
                                                                                               nums(1).Value = 50 : nums(2).Value = 500
                                                                                               d.Controls.OfType(Of TextBox)().Single().Text = "Ajuste"
                                                                                               d.DialogResult = DialogResult.OK
                                                                                           End Sub)
        Assert.Contains("Reestructuracion aplicada correctamente.", reestructura)
        ' The total grows by the additional loan (1000 + 500 = 1500). The balance drops by the
        ' payment, then grows by the new loan (650 - 50 + 500 = 1100).
        Assert.Equal("1500.00|1100.00|ACTIVO", Prestamo(id))
        ' The statement is parsed as text. Lines after the header that starts with "Fecha " are
        ' kept, and the last word of each is taken as the movement type. Both sides are sorted, so
        ' only the set of five movements is compared, not their order.
        Dim estado = CStr(Llamar(f, "ObtenerEstadoCuenta"))
        Assert.Equal({"PRESTAMO", "DESCUENTO", "ABONO", "REESTRUCTURA", "SOBREPRESTAMO"}.OrderBy(Function(x) x),
                     estado.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).SkipWhile(Function(l) Not l.StartsWith("Fecha ")).Skip(1).Select(Function(l) l.Trim().Split(" "c).Last()).OrderBy(Function(x) x))

        ' Settling is confirmed with Yes. The balance goes to 0 while the total stays at 1500.
        Dialogos.Capturar(Sub() Pulsar(f, "btnLiquidar"), DialogResult.Yes)
        Assert.Equal("1500.00|0.00|LIQUIDADO", Prestamo(id))

        ' Otro prestamo, cancelado con su motivo: el saldo queda, sale de la nomina.
        capturar(400)
        Llamar(f, "GuardarPrestamo")
        ' MAX(id) is needed because this employee now has two loans.
        Dim otro = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM prestamos_empleados WHERE id_empleado_real=@p0", emp))
        Llamar(f, "SeleccionarPrestamoPorId", otro)
        ' Un diferimiento del prestamo se anula desde la pantalla.
        BaseDePrueba.Ejecutar("INSERT INTO prenomina_prestamos_diferidos (id_empleado_real, id_periodo, fecha_inicio, fecha_fin, motivo) VALUES (@p0, @p1, '2026-03-07', '2026-03-13', 'Prueba')", emp, per)
        ' Several dialogs can be captured here (the confirmation and the result), so only the last
        ' message is checked.
        Dim anulado = Dialogos.Capturar(Sub() Llamar(f, "AnularDiferimiento"), DialogResult.Yes)
        Assert.Contains("Diferimiento anulado.", anulado.Last())
        Assert.Equal(0L, BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM prenomina_prestamos_diferidos WHERE id_empleado_real=@p0 AND activo=1", emp))
        ' The confirmation is answered Yes, and the reason dialog is filled with its single text
        ' box before accepting.
        Dialogos.Capturar(Sub() Pulsar(f, "btnCancelar"), DialogResult.Yes, Sub(d)
                                                                             d.Controls.OfType(Of TextBox)().Single().Text = "Error de captura"
                                                                             d.DialogResult = DialogResult.OK
                                                                         End Sub)
        ' Cancelling leaves the 400 balance as it was and only changes the state.
        Assert.Equal("400.00|400.00|CANCELADO", Prestamo(otro))
        f.Close()
    End Sub

    ''' <summary>
    ''' Makes the row whose id cell matches the current cell. First() throws when no such row is
    ''' loaded, which fails the test if the grid's filter hides the record.
    ''' </summary>
    Private Shared Sub Elegir(grid As DataGridView, id As Integer)
        grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id").Value) = id).Cells("id")
    End Sub

    <Fact>
    Public Sub AdelantoEnLaSemanaDeSuFechaCanceladoYReabierto()
        Dim per As Integer
        Dim emp = Empleado("AD1", per)
        Dim f As New adelantosEmpleados()
        f.Show()
        ' Two advances are saved on the same date, 300 and then 200, with the fields refilled
        ' before each save.
        For Each cantidad In {300D, 200D}
            Privado(Of CampoEmpleado)(f, "campoEmp").Establecer(emp)
            Privado(Of DateTimePicker)(f, "dtpFecha").Value = New Date(2026, 3, 11)
            Privado(Of NumericUpDown)(f, "numCantidad").Value = cantidad
            Llamar(f, "Guardar")
        Next
        ' Semana de lunes a domingo que contiene el miercoles 11.
        Assert.Equal("2026-03-09|2026-03-15|ACTIVO", BaseDePrueba.Ejecutar("SELECT CONCAT(fecha_nomina_inicio,'|',fecha_nomina_fin,'|',estado) FROM adelantos_empleados WHERE id_empleado_real=@p0 AND cantidad=300", emp))
        Dim a300 = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM adelantos_empleados WHERE id_empleado_real=@p0 AND cantidad=300", emp))
        ' The 200 advance is assumed to get the next auto-increment id, because it was saved right
        ' after the 300 one in the loop.
        Dim a200 = a300 + 1

        Privado(Of ComboBox)(f, "cboFiltro").SelectedItem = "TODOS"
        Elegir(Privado(Of DataGridView)(f, "dgvAdelantos"), a300)
        Dialogos.Capturar(Sub() Pulsar(f, "btnCancelar"), DialogResult.Yes, Sub(d)
                                                                             d.Controls.OfType(Of TextBox)().Single().Text = "Duplicado"
                                                                             d.DialogResult = DialogResult.OK
                                                                         End Sub)
        Assert.Equal("CANCELADO", BaseDePrueba.Ejecutar("SELECT estado FROM adelantos_empleados WHERE id=@p0", a300))

        ' Uno ya descontado por la nomina no se cancela; reabrirlo lo deja pendiente de cobro.
        BaseDePrueba.Ejecutar("UPDATE adelantos_empleados SET aplicado=1 WHERE id=@p0", a200)
        ' The grid is reloaded so it reflects the aplicado flag that was just set in the database
        ' before the row is selected.
        Llamar(f, "CargarAdelantos")
        Elegir(Privado(Of DataGridView)(f, "dgvAdelantos"), a200)
        ' CancelarConBitacora is called directly, with Yes to confirm and a reason entered. The
        ' refusal message is expected among the captured messages.
        Dim negado = Dialogos.Capturar(Sub() Llamar(f, "CancelarConBitacora"), DialogResult.Yes, Sub(d)
                                                                                                  d.Controls.OfType(Of TextBox)().Single().Text = "Otro"
                                                                                                  d.DialogResult = DialogResult.OK
                                                                                              End Sub)
        Assert.Contains("No se puede cancelar un adelanto que ya fue descontado. Usa Reabrir si necesitas corregirlo.", negado)
        Dialogos.Capturar(Sub() Pulsar(f, "btnReabrir"), DialogResult.Yes)
        ' Reopening clears aplicado, keeps the state ACTIVO and leaves no payroll start date.
        ' IFNULL turns that into an empty string, so the expected text ends in "|".
        Assert.Equal("0|ACTIVO|", BaseDePrueba.Ejecutar("SELECT CONCAT(aplicado,'|',estado,'|',IFNULL(fecha_nomina_inicio,'')) FROM adelantos_empleados WHERE id=@p0", a200))
        f.Close()
    End Sub

    <Fact>
    Public Sub VacacionesConFormatoParaFirmaYTomadasYaNoSeCancelan()
        Dim per As Integer
        Dim emp = Empleado("VA1", per)
        Dim f As New vacacionesEmpleados()
        f.Show()
        ' The branch combo is set to the employee's own branch, read from empleadosreal.
        Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = CInt(BaseDePrueba.Ejecutar("SELECT id_sucursal FROM empleadosreal WHERE id=@p0", emp))
        Privado(Of CampoEmpleado)(f, "campoEmpleado").Establecer(emp)
        Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2026, 3, 10)
        Privado(Of DateTimePicker)(f, "dtpFin").Value = New Date(2026, 3, 14)
        ' From 10 to 14 March counted inclusively gives the 5 days checked below.
        Assert.Equal({"Vacaciones registradas."}, Dialogos.Capturar(Sub() Llamar(f, "GuardarVacaciones")))
        Dim id = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM vacaciones_empleados WHERE id_empleado_real=@p0", emp))
        Assert.Equal("5|GOZADAS|ACTIVO", BaseDePrueba.Ejecutar("SELECT CONCAT(dias,'|',tipo,'|',estado) FROM vacaciones_empleados WHERE id=@p0", id))

        Elegir(Privado(Of DataGridView)(f, "dgvVacaciones"), id)
        Dim nombre = ""
        ' HojasDeLaVistaPrevia returns the number of pages in the print preview and hands the
        ' document name back through its second argument.
        Assert.Equal(1, Impresion.HojasDeLaVistaPrevia(Sub() Pulsar(f, "btnFormato"), nombre))
        ' The document name is "Vacaciones - " followed by the employee's name and surname as
        ' inserted by Empleado.
        Assert.Equal("Vacaciones - Emp VA1", nombre)

        ' Ya tomadas, no se cancelan aunque se pida con motivo.
        Dialogos.Capturar(Sub() Pulsar(f, "btnMarcarTomada"), DialogResult.Yes)
        ' The same row is selected again after marking it taken, so CancelarVacaciones acts on
        ' this record.
        Elegir(Privado(Of DataGridView)(f, "dgvVacaciones"), id)
        Dim negado = Dialogos.Capturar(Sub() Llamar(f, "CancelarVacaciones"), dialogo:=Sub(d)
                                                                                             d.Controls.OfType(Of TextBox)().First().Text = "Cambio de fechas"
                                                                                             d.DialogResult = DialogResult.OK
                                                                                         End Sub)
        Assert.Contains("Solo se pueden cancelar vacaciones activas que no hayan sido tomadas ni pagadas.", negado)
        ' After the refused cancellation the record is marked taken (tomada 1) and is still
        ' ACTIVO.
        Assert.Equal("1|ACTIVO", BaseDePrueba.Ejecutar("SELECT CONCAT(tomada,'|',estado) FROM vacaciones_empleados WHERE id=@p0", id))
        f.Close()
    End Sub

    <Fact>
    Public Sub PermisoSinGoceYIncapacidadQueExigeSuActa()
        Dim per As Integer
        Dim emp = Empleado("PE1", per)
        Dim f As New permisosEmpleados()
        f.Show()
        Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = CInt(BaseDePrueba.Ejecutar("SELECT id_sucursal FROM empleadosreal WHERE id=@p0", emp))
        ' The leave type is chosen by reading each item's Codigo property through late-bound
        ' CallByName. The end date is 2 + dias, so starting on the 3rd it covers exactly dias
        ' days: 3 gives 3 to 5 March.
        Dim capturar = Sub(clave As String, dias As Integer)
                           Privado(Of CampoEmpleado)(f, "campoEmpleado").Establecer(emp)
                           Dim tipo = Privado(Of ComboBox)(f, "cboTipo")
                           tipo.SelectedItem = tipo.Items.Cast(Of Object)().First(Function(t) CallByName(t, "Codigo", CallType.Get).ToString() = clave)
                           Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2026, 3, 3)
                           Privado(Of DateTimePicker)(f, "dtpFin").Value = New Date(2026, 3, 2 + dias)
                       End Sub
        capturar("FALTA_SIN_GOCE", 3)
        Assert.Equal({"Permiso registrado (3 dia(s))."}, Dialogos.Capturar(Sub() Llamar(f, "GuardarPermiso")))
        Assert.Equal("0|3|ACTIVO", BaseDePrueba.Ejecutar("SELECT CONCAT(con_goce_sueldo,'|',dias,'|',estado) FROM permisos_empleados WHERE id_empleado_real=@p0 AND tipo='FALTA_SIN_GOCE'", emp))

        ' La incapacidad exige un acta del empleado: sin ella no se guarda; con ella queda ligada.
        capturar("INCAPACIDAD_CON_GOCE", 1)
        ' The first incapacity save has no record (acta) for the employee yet, so one refusal
        ' message is expected and nothing is stored.
        Assert.StartsWith("El tipo 'Incapacidad con goce de sueldo' exige un acta", Dialogos.Capturar(Sub() Llamar(f, "GuardarPermiso")).Single())
        ' An ACTA record for the employee is inserted so the next save has a record to link.
        BaseDePrueba.Ejecutar("INSERT INTO rh_minutas (id_empleado_real, tipo, fecha, asunto) VALUES (@p0, 'ACTA', '2026-03-03', 'Incapacidad IMSS')", emp)
        capturar("INCAPACIDAD_CON_GOCE", 1)
        Dialogos.Capturar(Sub() Llamar(f, "GuardarPermiso"))
        ' The saved leave must point to the record just inserted, the newest id in rh_minutas.
        Assert.Equal(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM rh_minutas"), BaseDePrueba.Ejecutar("SELECT id_minuta FROM permisos_empleados WHERE id_empleado_real=@p0 AND tipo='INCAPACIDAD_CON_GOCE'", emp))

        ' Cancelar pide el motivo.
        Dim id = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM permisos_empleados WHERE id_empleado_real=@p0 AND tipo='FALTA_SIN_GOCE'", emp))
        Elegir(Privado(Of DataGridView)(f, "dgvPermisos"), id)
        Assert.Contains("Permiso cancelado.", Dialogos.Capturar(Sub() Pulsar(f, "btnCancelar"), dialogo:=Sub(d)
                                                                                                       d.Controls.OfType(Of TextBox)().First().Text = "Se presento"
                                                                                                       d.DialogResult = DialogResult.OK
                                                                                                   End Sub))
        ' The cancelled leave keeps the reason typed in the dialog.
        Assert.Equal("CANCELADO|Se presento", BaseDePrueba.Ejecutar("SELECT CONCAT(estado,'|',motivo_cancelacion) FROM permisos_empleados WHERE id=@p0", id))
        f.Close()
    End Sub

    <Fact>
    Public Sub ReportesDeEmpleadosPrestamosYAdelantos()
        Dim per As Integer
        Dim emp = Empleado("RP1", per)
        Dim suc = CInt(BaseDePrueba.Ejecutar("SELECT id_sucursal FROM empleadosreal WHERE id=@p0", emp))
        ' An inactive employee in the same branch, used by the general report to test the
        ' former-employees checkbox.
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, numero_empleado, id_sucursal, activo) VALUES ('Baja', 'RP2', @p0, 0)", suc)
        ' A loan of 1000 with 600 still pending, so the report's paid column should show 1000 -
        ' 600 = 400.
        BaseDePrueba.Ejecutar("INSERT INTO prestamos_empleados (id_empleado_real, id_periodo, fecha_prestamo, monto_total, monto_descuento, saldo_pendiente, periodicidad, estado) VALUES (@p0, @p1, '2026-03-02', 1000, 100, 600, 'SEMANAL', 'ACTIVO')", emp, per)
        ' Two advances: 300 active and applied, and 150 cancelled and not applied. The APLICADOS
        ' filter must return only the 300 one.
        BaseDePrueba.Ejecutar("INSERT INTO adelantos_empleados (id_empleado_real, id_sucursal, fecha, cantidad, estado, aplicado) VALUES (@p0, @p1, '2026-03-04', 300, 'ACTIVO', 1), (@p0, @p1, '2026-03-05', 150, 'CANCELADO', 0)", emp, suc)
        ' Sets the branch and the whole of March 2026 on any report form that has these three
        ' controls.
        Dim marzo = Sub(f As Form)
                        Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = suc
                        Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2026, 3, 1)
                        Privado(Of DateTimePicker)(f, "dtpFin").Value = New Date(2026, 3, 31)
                    End Sub

        Dim prestamos As New repPrestamosEmpleados()
        prestamos.Show()
        marzo(prestamos)
        Privado(Of ComboBox)(prestamos, "cboEstado").SelectedItem = "TODOS"
        Pulsar(prestamos, "btnConsultar")
        ' Only the one loan inserted above matches this branch and month.
        Assert.StartsWith("Prestamos: 1    Monto: ", Privado(Of Label)(prestamos, "lblResumen").Text)
        Assert.Equal(400D, CDec(Privado(Of DataGridView)(prestamos, "dgvPrestamos").Rows(0).Cells("pagado").Value))
        prestamos.Close()

        Dim adelantos As New repAdelantosEmpleados()
        adelantos.Show()
        marzo(adelantos)
        Privado(Of ComboBox)(adelantos, "cboEstado").SelectedItem = "APLICADOS"
        Pulsar(adelantos, "btnConsultar")
        Dim filas = Privado(Of DataGridView)(adelantos, "dgvAdelantos").Rows.Cast(Of DataGridViewRow)()
        Assert.Equal({300D}, filas.Select(Function(r) CDec(r.Cells("cantidad").Value)))
        adelantos.Close()

        ' Reporte general: la baja solo aparece al pedirla; se imprime en vista previa.
        Dim general As New repEmpleadosGeneral()
        general.Show()
        Privado(Of ComboBox)(general, "cboSucursal").SelectedValue = suc
        ' The grid refreshes when the branch is chosen, without pressing a button. Only the active
        ' employee is listed until chkBajas is checked, and then there are 2 rows.
        Assert.Equal(1, Privado(Of DataGridView)(general, "dgvEmpleados").Rows.Count)
        Privado(Of CheckBox)(general, "chkBajas").Checked = True
        Assert.Equal(2, Privado(Of DataGridView)(general, "dgvEmpleados").Rows.Count)
        Dim nombre = ""
        ' Printing the general report must produce a single page in the preview.
        Assert.Equal(1, Impresion.HojasDeLaVistaPrevia(Sub() Pulsar(general, "btnImprimir"), nombre))
        general.Close()
    End Sub
End Class
