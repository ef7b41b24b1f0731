Imports System.IO
Imports System.Reflection

''' <summary>Pantallas que faltaban: sucursales, empleado, checadores, checadas por empleado, RH.</summary>
<Collection("bd")>
Public Class PantallasTests

    ''' <summary>
    ''' Finds the catalog field whose Columna matches. First throws when the form has no such
    ''' column, so a renamed column fails the test at once.
    ''' </summary>
    Private Shared Function C(f As FormCatalogo, columna As String) As CampoCatalogo
        Return f.Campos.First(Function(x) x.Columna = columna)
    End Function

    ''' <summary>Pulsa el "+" de alta rapida y captura en el catalogo que se abre (modal).</summary>
    Private Shared Sub AltaRapida(boton As Button, llenar As Action(Of FormCatalogo))
        ' The click below opens a modal catalog and does not return until it closes. The 150 ms
        ' timer still fires inside the modal's message loop, and that is what fills the catalog
        ' and saves it.
        Using t As New Timer() With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim cat = Application.OpenForms.OfType(Of FormCatalogo)().FirstOrDefault(Function(x) x.Modal AndAlso x.Visible)
                                   ' Until a visible modal catalog exists, the tick does nothing
                                   ' and waits for the next one.
                                   If cat Is Nothing Then Return
                                   ' The timer stops before filling, so a later tick cannot fill
                                   ' or save a second time while save dialogs are open.
                                   t.Stop()
                                   llenar(cat)
                                   cat.btnGuardar.PerformClick()
                               End Sub
            t.Start()
            boton.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub SucursalDadaDeAltaConElMasQuedaElegida()
        Dim f As New crudJefes()
        f.Show()
        ' Only the name is entered. The other columns checked below come from the values the
        ' catalog saves by default.
        AltaRapida(Privado(Of Button)(f, "btnNuevaSucursal"), Sub(cat) cat.Poner(C(cat, "nombre"), "Sucursal Norte"))
        Dim id = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM sucursales WHERE nombre='Sucursal Norte'"))
        ' After the quick add, crudJefes must select the new branch.
        Assert.Equal(id, Privado(Of ComboBox)(f, "cmbSucursal").SelectedValue)
        Assert.Equal("07:30:00|10|DIAS_TRABAJADOS", BaseDePrueba.Ejecutar("SELECT CONCAT(hora_entrada,'|',tiempo_retardo,'|',modo_dias_nomina) FROM sucursales WHERE id=@p0", id))
        f.Close()
    End Sub

    <Fact>
    Public Sub SucursalEditadaSinYConPeriodoDePago()
        Dim f As New crudSucursales()
        f.Show()
        f.Poner(C(f, "nombre"), "Sucursal Sur")
        ' Guardar returns the row id. Getting the same id on the second save shows that it updated
        ' rather than inserted.
        Dim id = f.Guardar()
        ' Sin periodo elegido, el cambio deja el de omision de la columna.
        f.Poner(C(f, "domicilio"), "Av. Sur 1") : f.Poner(C(f, "id_periodo_default"), Nothing)
        Assert.Equal(id, f.Guardar())
        ' The expected "2" is the default of id_periodo_default.
        Assert.Equal("Av. Sur 1|2", BaseDePrueba.Ejecutar("SELECT CONCAT(domicilio,'|',id_periodo_default) FROM sucursales WHERE id=@p0", id))
        f.Close()
        BaseDePrueba.Ejecutar("INSERT INTO periodos (descripcion) VALUES ('CATORCENAL SUR')")
        Dim periodo = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM periodos"))
        f = New crudSucursales()
        f.Show()
        ' Mostrar loads the existing row, so the following Guardar updates it.
        f.Mostrar(id)
        f.Poner(C(f, "id_periodo_default"), periodo)
        f.Guardar()
        Assert.Equal(periodo, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id_periodo_default FROM sucursales WHERE id=@p0", id)))
        f.Close()
    End Sub

    <Fact>
    Public Sub EmpleadoCreadoEditadoYListado()
        BaseDePrueba.Ejecutar("INSERT INTO empleadosch (numero_checada, nombre) VALUES (8801, 'JULIA RELOJ')")
        ' Nothing opens the form for a new employee, and an id opens that employee for editing.
        Dim alta As New catEmpleadosReal(Nothing)
        alta.Show()
        alta.Poner(C(alta, "nombre"), "Julia") : alta.Poner(C(alta, "apellido"), "Paz")
        ' numero_empleado 8801 equals the clock user's numero_checada. Saving must link that user
        ' to the new employee.
        alta.Poner(C(alta, "numero_empleado"), "8801") : alta.Poner(C(alta, "sueldo"), 1400D)
        Dim id = alta.Guardar()
        alta.Close()
        ' El usuario del reloj con su numero queda enlazado.
        Assert.Equal(id, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id_empleado_real FROM empleadosch WHERE numero_checada=8801")))
        Dim edicion As New catEmpleadosReal(id)
        edicion.Show()
        ' The edit form must load the saved apellido.
        Assert.Equal("Paz", edicion.Leer(C(edicion, "apellido")))
        edicion.Poner(C(edicion, "sueldo"), 1500D)
        Assert.Equal(id, edicion.Guardar())
        edicion.Close()
        Assert.Equal(1500D, Convert.ToDecimal(BaseDePrueba.Ejecutar("SELECT sueldo FROM empleadosreal WHERE id=@p0", id)))
        Dim catalogo As New catalogoEmpleados()
        catalogo.Show()
        ' The new employee must appear in the catalog grid.
        Assert.Contains(Privado(Of DataGridView)(catalogo, "dgvEmpleados").Rows.Cast(Of DataGridViewRow)(), Function(r) Convert.ToInt32(r.Cells("id").Value) = id)
        catalogo.Close()
    End Sub

    <Fact>
    Public Sub ChecadorGuardadoYChecadasDeUnEmpleado()
        Dim f As New altaChecadores()
        f.Show()
        ' Puerto and tipo_checador are not entered, so the expected 4370 and RED come from the
        ' form's defaults.
        f.Poner(C(f, "nombre"), "Entrada principal") : f.Poner(C(f, "ip"), "127.0.0.1") : f.Poner(C(f, "serial"), "ABC9")
        Dim idReloj = f.Guardar()
        f.Mostrar(idReloj)
        Assert.Equal("127.0.0.1|4370|ABC9|RED", String.Join("|", {"ip", "puerto", "serial", "tipo_checador"}.Select(Function(k) f.Leer(C(f, k)).ToString())))
        f.Close()

        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre) VALUES ('Suc checadas')")
        Dim suc = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, id_sucursal) VALUES ('Uno', @p0), ('Otro', @p0)", suc)
        Dim uno = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM empleadosreal WHERE nombre='Uno' AND id_sucursal=@p0", suc))
        ' uno gets two punches in March and one on 1 April, outside the range. The fourth punch
        ' uses @p0 + 1, which is the other employee only if the two ids are consecutive.
        BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, id_reloj, id_sucursal_reloj) VALUES " &
                              "(1, @p0, '2026-03-02 08:00', @p1, @p2), (1, @p0, '2026-03-03 08:00', @p1, @p2), (1, @p0, '2026-04-01 08:00', @p1, @p2), (2, @p0 + 1, '2026-03-02 08:05', @p1, @p2)", uno, idReloj, suc)
        Dim rep As New repChecadasEmpleadoSucursal()
        ' Filters are set before Show so the first load already uses them. March 1 to 31 for uno
        ' leaves 2 rows.
        rep.PrecargarFiltros(suc, uno, New Date(2026, 3, 1), New Date(2026, 3, 31))
        rep.Show()
        Assert.Equal(2, rep.dgvChecadas.Rows.Count)
        rep.Close()
    End Sub

    <Fact>
    Public Sub BajaCalculadaYGuardada()
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, sueldo, tipo_pago, fecha_ingreso) VALUES ('Baja', 3500, 'SEMANAL', '2024-01-01')")
        Dim id = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM empleadosreal"))
        Using cn = BaseDePrueba.Abrir()
            ' A weekly salary of 3500 gives a daily 500. Three unpaid days give a SALARIO of 1500.
            Dim r = modRhBajas.Calcular(cn, id, "RENUNCIA", New Date(2026, 7, 1), 3, 0, False, 0, "", 0, "")
            Assert.Equal(500D, r.SalarioDiario)
            Assert.Equal(1500D, r.Conceptos.Single(Function(x) x.Clave = "SALARIO").Importe)
            ' 7.48 days of the year-end bonus times 500 per day gives 3740.
            Assert.Equal(3740D, r.Conceptos.Single(Function(x) x.Clave = "AGUINALDO").Importe)      ' 15 x 182/365 = 7.48 dias
            ' A resignation pays no indemnity concept.
            Assert.DoesNotContain(r.Conceptos, Function(x) x.Clave.StartsWith("INDEM"))
            Assert.Equal(r.Conceptos.Where(Function(x) x.Tipo = "PERCEPCION").Sum(Function(x) x.Importe) - r.TotalDeducciones, r.Neto)
            Dim despido = modRhBajas.Calcular(cn, id, "DESPIDO_INJUSTIFICADO", New Date(2026, 7, 1), 0, 0, False, 0, "", 0, "")
            ' An unjustified dismissal pays INDEM_3M as 90 days of integrated daily salary.
            Assert.Equal(90 * despido.SalarioDiarioIntegrado, despido.Conceptos.Single(Function(x) x.Clave = "INDEM_3M").Importe)
            Dim idBaja = modRhBajas.GuardarBorrador(cn, r, "Renuncia voluntaria", Nothing, "", "prueba")
            Assert.Equal(r.Neto, Convert.ToDecimal(BaseDePrueba.Ejecutar("SELECT neto FROM rh_bajas WHERE id=@p0", idBaja)))
            ' The draft stores the neto and one row for each concept.
            Assert.Equal(r.Conceptos.Count, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM rh_baja_conceptos WHERE id_baja=@p0", idBaja)))
            ' El borrador de otro empleado con pagos y deducciones capturados: al abrir despues el primero, no los arrastra.
            BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, sueldo, tipo_pago, fecha_ingreso) VALUES ('Baja extras', 3500, 'SEMANAL', '2024-01-01')")
            ' The second employee's draft carries 800 of other payments, labeled "Bono", and 100
            ' of deductions, labeled "Faltante".
            Dim conExtras = modRhBajas.GuardarBorrador(cn, modRhBajas.Calcular(cn, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM empleadosreal")), "RENUNCIA", New Date(2026, 7, 1), 3, 0, False, 800, "Bono", 100, "Faltante"), "", Nothing, "", "prueba")
            Dim f As New rhBajaFiniquito()
            f.Show()
            Dim grid = Privado(Of DataGridView)(f, "dgv")
            ' The extras draft is visited first. The first draft must then show 0, 0 and an empty
            ' label, so nothing is carried over from the previous row.
            For Each baja In {(conExtras, "800|100|Bono"), (idBaja, "0|0|")}
                grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(x) Convert.ToInt32(x.Cells("id").Value) = baja.Item1).Cells("empleado")
                Assert.Equal(baja.Item2, Privado(Of NumericUpDown)(f, "nudOtrosPagos").Value.ToString("0") & "|" & Privado(Of NumericUpDown)(f, "nudOtrasDed").Value.ToString("0") & "|" & Privado(Of TextBox)(f, "txtOtrosPagos").Text)
            Next
            ' Closing is captured in case the form asks something when it closes.
            Dialogos.Capturar(Sub() f.Close())
        End Using
    End Sub

    <Fact>
    Public Sub PerfilDePuestoYVacanteDesdeLaEntrevista()
        BaseDePrueba.Ejecutar("INSERT INTO puestos_empleado (descripcion) VALUES ('Chofer')")
        Dim puesto = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM puestos_empleado"))
        Dim p As New rhPerfilPuesto(puesto)
        p.Show()
        p.Poner(C(p, "mision"), "Entregar a tiempo") : p.Poner(C(p, "riesgo"), "CARRETERA")
        p.Guardar()
        p.Close()
        ' A new form instance for the same job reads the saved mission and risk back from the
        ' database.
        Dim p2 As New rhPerfilPuesto(puesto)
        p2.Show()
        Assert.Equal("Entregar a tiempo|CARRETERA", p2.Leer(C(p2, "mision")).ToString() & "|" & p2.Leer(C(p2, "riesgo")).ToString())
        p2.Close()

        Dim ent As New rhEntrevista()
        ent.Show()
        AltaRapida(Privado(Of Button)(ent, "btnNuevaVacante"), Sub(cat)
                                                                   cat.Poner(C(cat, "id_puesto"), puesto)
                                                                   cat.Poner(C(cat, "motivo"), "Crecimiento")
                                                               End Sub)
        ' The highest id with this motivo is the vacancy just created by the quick add.
        Dim vacante = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM rh_vacantes WHERE motivo='Crecimiento'"))
        ' The interview form must select the new vacancy.
        Assert.Equal(vacante, Privado(Of ComboBox)(ent, "cboVacante").SelectedValue)
        ent.Close()
    End Sub

    <Fact>
    Public Sub DocumentoTurnoYJornada()
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, hora_entrada, hora_salida, tolerancia_min) VALUES ('Expediente', '08:00', '17:00', 10)")
        Dim emp = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM empleadosreal"))
        ' Documento adjunto y leido de vuelta igual.
        Dim archivo = Path.GetTempFileName()
        ' 3000 bytes cycling through 0 to 250 make content whose exact bytes are compared after
        ' the round trip.
        Dim bytes = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 251)).ToArray()
        File.WriteAllBytes(archivo, bytes)
        Dim ex As New rhExpediente()
        ex.Show()
        ex.Poner(C(ex, "id_empleado_real"), emp)
        ex.Poner(C(ex, "id_documento_tipo"), BaseDePrueba.Ejecutar("SELECT id FROM rh_documento_tipos WHERE clave='INE'"))
        ex.PonerArchivo(archivo)
        Dim idDoc = ex.Guardar()
        ' Ver: sin programa con que abrirlo, se avisa y la pantalla sigue.
        Assert.All(Dialogos.Capturar(Sub() Llamar(ex, "Ver", idDoc)), Sub(m) Assert.StartsWith("No fue posible abrir el archivo: ", m))
        ex.Close()
        ' ArchivoATemporal writes the stored document to a temporary file, whose bytes must equal
        ' the original.
        Assert.Equal(bytes, File.ReadAllBytes(rhExpediente.ArchivoATemporal(idDoc)))

        Using cn = BaseDePrueba.Abrir()
            ' Turno vigente segun la fecha.
            BaseDePrueba.Ejecutar("INSERT INTO rh_turnos (clave, nombre, tolerancia_retardo_min) VALUES ('T1','Manana',5), ('T2','Tarde',5)")
            Dim t1 = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM rh_turnos WHERE clave='T1'"))
            Dim t2 = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM rh_turnos WHERE clave='T2'"))
            ' T1 applies from 1 January and T2 from 1 March. 28 February gives T1, 1 March gives
            ' T2 because the start date counts, and a date before any assignment gives 0.
            rhTurnos.AsignarTurno(cn, emp, t1, New Date(2026, 1, 1))
            rhTurnos.AsignarTurno(cn, emp, t2, New Date(2026, 3, 1))
            Assert.Equal(t1, rhTurnos.TurnoVigente(cn, emp, New Date(2026, 2, 28)))
            Assert.Equal(t2, rhTurnos.TurnoVigente(cn, emp, New Date(2026, 3, 1)))
            Assert.Equal(0, rhTurnos.TurnoVigente(cn, emp, New Date(2025, 12, 31)))

            ' Jornada: lunes 2 de marzo 2026, turno T2 de 09:00 a 18:00 con 5 min de tolerancia.
            BaseDePrueba.Ejecutar("INSERT INTO rh_turno_detalle (id_turno, dia_semana, hora_entrada, hora_salida) VALUES (@p0, 1, '09:00', '18:00')", t2)
            ' From 09:20 to 18:30 is 550 minutes worked. Arriving 20 minutes after 09:00 exceeds
            ' the 5-minute tolerance, which gives RETARDO, and leaving 30 minutes after 18:00
            ' counts as extra time.
            BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora) VALUES (9, @p0, '2026-03-02 09:20'), (9, @p0, '2026-03-02 18:30')", emp)
            rhJornadas.Recalcular(cn, emp, New Date(2026, 3, 2))
            Assert.Equal("550|20|30|RETARDO", BaseDePrueba.Ejecutar("SELECT CONCAT(minutos_trabajados,'|',minutos_retardo,'|',minutos_extra,'|',estado) FROM rh_jornadas WHERE id_empleado_real=@p0 AND fecha='2026-03-02'", emp))
            ' 3 March has no punches and must be marked FALTA.
            rhJornadas.Recalcular(cn, emp, New Date(2026, 3, 3))
            Assert.Equal("FALTA", BaseDePrueba.Ejecutar("SELECT estado FROM rh_jornadas WHERE id_empleado_real=@p0 AND fecha='2026-03-03'", emp))
            ' Un dia cubierto por un permiso activo queda ligado a el y no es falta.
            BaseDePrueba.Ejecutar("INSERT INTO permisos_empleados (id_empleado_real, id_sucursal, tipo, fecha_inicio, fecha_fin, dias, estado) VALUES (@p0, 0, 'PERMISO', '2026-03-04', '2026-03-04', 1, 'ACTIVO')", emp)
            rhJornadas.Recalcular(cn, emp, New Date(2026, 3, 4))
            ' The comparison j.id_permiso_empleado = p.id yields 1 only when the day is linked to
            ' that leave.
            Assert.Equal("PERMISO|1", BaseDePrueba.Ejecutar("SELECT CONCAT(j.estado,'|',j.id_permiso_empleado=p.id) FROM rh_jornadas j JOIN permisos_empleados p ON p.id_empleado_real=j.id_empleado_real WHERE j.id_empleado_real=@p0 AND j.fecha='2026-03-04'", emp))
        End Using
    End Sub
End Class
