Imports System.Reflection

''' <summary>Prenomina: calculo de una semana con checadas, horario y una regla.</summary>
<Collection("bd")>
Public Class NominaTests
    <Fact>
    Public Sub SemanaConFaltaRetardoYReglaDePuntualidad()
        BaseDePrueba.Ejecutar("INSERT INTO periodos (descripcion, dias, estatus) SELECT 'Semanal', 7, 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM periodos WHERE descripcion='Semanal')")
        Dim per = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM periodos WHERE descripcion='Semanal'"))
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre, hora_entrada, hora_salida, tiempo_retardo, dia_descanso, id_periodo_default, dia_inicio_semana) VALUES ('Suc nomina', '08:00', '17:00', 10, 0, @p0, 1)", per)
        Dim suc = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, apellido, numero_empleado, sueldo, tipo_pago, id_periodo, id_sucursal, hora_entrada, hora_salida, dia_descanso, fecha_ingreso, activo) VALUES " &
                              "('Puntual','A','901',1400,'SEMANAL',@p0,@p1,'08:00','17:00',0,'2025-01-01',1), ('Tarde','B','902',1400,'SEMANAL',@p0,@p1,'08:00','17:00',0,'2025-01-01',1)", per, suc)
        Dim a = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM empleadosreal WHERE numero_empleado='901'"))
        Dim b = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM empleadosreal WHERE numero_empleado='902'"))
        ' Lunes 2 a sabado 7 de marzo: A checa todo a tiempo; B llega tarde el miercoles y falta el sabado.
        For d = 0 To 5
            Dim dia = New Date(2026, 3, 2).AddDays(d)
            BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, id_sucursal_reloj) VALUES (901, @p0, @p1, @p3), (901, @p0, @p2, @p3)", a, dia.AddHours(7.9), dia.AddHours(17.1), suc)
            If d = 5 Then Continue For
            BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, id_sucursal_reloj) VALUES (902, @p0, @p1, @p3), (902, @p0, @p2, @p3)", b, dia.AddHours(If(d = 2, 8.5, 7.9)), dia.AddHours(17.1), suc)
        Next
        ' Bono de puntualidad de 200 (regla sembrada: sin pago si retardos > 0), asignado a los dos.
        BaseDePrueba.Ejecutar("UPDATE conceptos_nomina SET valor=200 WHERE nombre='Puntualidad'")
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal_conceptos_nomina (id_empleado_real, id_concepto_nomina, activo) SELECT e.id, c.id, 1 FROM empleadosreal e, conceptos_nomina c WHERE e.id IN (@p0, @p1) AND c.nombre='Puntualidad'", a, b)

        ' Prestamo de A: 1,000 con descuento de 250 por semana.
        BaseDePrueba.Ejecutar("INSERT INTO prestamos_empleados (id_empleado_real, id_periodo, fecha_prestamo, monto_total, monto_descuento, saldo_pendiente, periodicidad, estado) VALUES (@p0, @p1, '2026-02-01', 1000, 250, 1000, 'Semanal', 'ACTIVO')", a, per)

        Dim f As New preNomina()
        Dim msgs = Dialogos.Capturar(Sub()
                                         f.Show()
                                         Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = suc
                                         Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2026, 3, 2)
                                     End Sub)
        Assert.True(msgs.Count = 0, String.Join("|", msgs))
        Assert.Equal(New Date(2026, 3, 8), Privado(Of DateTimePicker)(f, "dtpFin").Value.Date)
        Dim dt = Privado(Of DataTable)(f, "prenominaCompleta")
        Dim fila = Function(id As Integer) dt.AsEnumerable().Single(Function(r) CInt(r("id_empleado")) = id)
        Dim cifras = Function(r As DataRow) String.Join("|", {"dias_trabajados", "faltas", "retardos"}.Select(Function(k) r(k).ToString()).Concat(
                                                    {"bonos", "descuento_faltas", "neto"}.Select(Function(k) CDec(r(k)).ToString("0.00"))))
        Assert.Equal("6|0|0|200.00|0.00|1350.00", cifras(fila(a)))
        Assert.Equal(250D, CDec(fila(a)("prestamos")))
        Assert.Equal("5|1|1|0.00|233.33|1166.67", cifras(fila(b)))      ' 1400 / 6 dias por la falta


        ' Cerrar aplica el descuento del prestamo; reabrir lo revierte.
        Dim cierre = Dialogos.Capturar(Sub() f.GetType().GetMethod("GuardarPrenomina", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {True}), DialogResult.Yes)
        Dim idPre = Privado(Of Integer)(f, "prenominaActualId")
        Assert.Equal("CERRADA", BaseDePrueba.Ejecutar("SELECT estado FROM prenominas WHERE id=@p0", idPre))
        Assert.Equal(750D, Convert.ToDecimal(BaseDePrueba.Ejecutar("SELECT saldo_pendiente FROM prestamos_empleados WHERE id_empleado_real=@p0", a)))
        Assert.Equal(1, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM prestamos_empleados_movimientos WHERE referencia=@p0", "PRENOMINA-" & idPre)))
        Using cn = BaseDePrueba.Abrir(), tx = cn.BeginTransaction()
            f.GetType().GetMethod("RevertirCierrePrenomina", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {cn, tx, idPre})
            tx.Commit()
        End Using
        Assert.Equal(1000D, Convert.ToDecimal(BaseDePrueba.Ejecutar("SELECT saldo_pendiente FROM prestamos_empleados WHERE id_empleado_real=@p0", a)))
        Assert.Equal("ABIERTA", BaseDePrueba.Ejecutar("SELECT estado FROM prenominas WHERE id=@p0", idPre))

        ' Una semana sin nadie que pagar se niega con el aviso de la pantalla.
        Dim vacia = Dialogos.Capturar(Sub()
                                          Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2020, 3, 2)
                                          BaseDePrueba.Ejecutar("UPDATE empleadosreal SET activo=0 WHERE id_sucursal=@p0", suc)
                                          f.GetType().GetMethod("CalcularPrenomina", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {0, 0})
                                          f.GetType().GetMethod("GuardarPrenomina", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {False})
                                      End Sub)
        Assert.Contains("No hay prenomina para guardar.", vacia)
        f.Close()
    End Sub
End Class
