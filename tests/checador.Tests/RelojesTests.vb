Imports System.IO

''' <summary>Checadores: sincronizacion contra el reloj de stubs/zkemkeeper y enlace automatico.</summary>
<Collection("bd")>
Public Class RelojesTests

    ''' <summary>
    ''' Runs one synchronization through the sincronizarRelojes form and returns the strings
    ''' Dialogos.Capturar collected while it ran. Through resumen it also hands back one
    ''' "nombre|estado|leidos|nuevos" string per grid row; callers that only need the messages leave
    ''' it out.
    ''' </summary>
    Private Shared Function Sincronizar(Optional ByRef resumen As String() = Nothing) As List(Of String)
        Dim f As New sincronizarRelojes()
        f.Show()
        ' The start date is fixed at 2026-01-01, so the fixture's 2025-12-31 log line falls
        ' outside the range and only the two 2026 lines count.
        f.dtpDesde.Value = New Date(2026, 1, 1)
        Dim msgs = Dialogos.Capturar(Sub()
                                         ' The click starts the sync, and the loop below treats a
                                         ' disabled Button1 as a sync still in progress.
                                         f.Button1.PerformClick()
                                         Dim limite = Date.Now.AddSeconds(60)
                                         ' Polls until Button1 is enabled again or 60 seconds
                                         ' pass. Application.DoEvents keeps the form's work and
                                         ' its UI updates moving on this thread. On timeout the
                                         ' grid is read as it stands.
                                         While Not f.Button1.Enabled AndAlso Date.Now < limite
                                             Application.DoEvents() : Threading.Thread.Sleep(20)
                                         End While
                                     End Sub)
        ' Read only after the wait, so each clock's row holds its final state.
        resumen = Filas(Privado(Of DataGridView)(f, "DataGridView1"), "nombre", "estado", "leidos", "nuevos")
        f.Close()
        Return msgs
    End Function

    <Fact>
    Public Sub SincronizarInsertaCadaChecadaUnaVez()
        ' ZKEM_DATOS points at a temp folder with one text file per clock, named ip_port.txt. A
        ' clock with no file there is expected to show up as unreachable.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "zkem_pruebas")
        Directory.CreateDirectory(carpeta)
        Environment.SetEnvironmentVariable("ZKEM_DATOS", carpeta)
        File.WriteAllLines(Path.Combine(carpeta, "127.0.0.1_4370.txt"), {
            "serial=SN-PRUEBA", "user|501|Pedro Reloj||0|1",
            "log|501|1|0|2026-02-02 08:01:00|0", "log|501|1|1|2026-02-02 17:02:00|0", "log|501|1|0|2025-12-31 08:00:00|0"})
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET permite_movil=0 WHERE id=1")
        ' Deactivating every existing clock first leaves only the three inserted below active, so
        ' the summary rows are predictable.
        BaseDePrueba.Ejecutar("UPDATE relojes SET activo=0")
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre) VALUES ('Suc reloj')")
        ' Adds three active clocks in the new branch, with the branch id passed as @p0. One has a
        ' fixture file, one is on port 4999 with no file, and one has usa_adms=1 and no IP.
        BaseDePrueba.Ejecutar("INSERT INTO relojes (nombre, ip, puerto, machine_number, activo, tipo_checador, usa_adms, id_sucursal) VALUES ('Reloj prueba','127.0.0.1',4370,1,1,'RED',0,@p0), ('Reloj apagado','127.0.0.1',4999,1,1,'RED',0,@p0), ('Reloj adms','',0,1,1,'RED',1,@p0)", BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        ' Employee number 501 exists, so the clock user 501 has someone to be linked to.
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, numero_empleado, activo) VALUES ('Pedro', '501', 1)")
        Try
            Dim resumen As String() = Nothing
            Dim primera = Sincronizar(resumen)
            ' Only the two 2026 lines are inserted. The failure text joins every captured message
            ' so a mismatch can be read directly.
            Assert.True(primera.Any(Function(m) m.Contains("Insertados:   2")), String.Join("|", primera))
            ' El reloj que no contesta queda sin conexion, el ADMS con el resultado del VPS; el otro, procesado con sus cuentas.
            Assert.Equal({"Reloj adms|ADMS OK|0|0", "Reloj apagado|SIN CONEXION|0|0", "Reloj prueba|PROCESADO|2|2"}, resumen.Where(Function(r) r.StartsWith("Reloj ")).OrderBy(Function(r) r).ToArray())
            ' Counting through relojes confirms the rows are tied to the right clock id, not just
            ' present.
            Assert.Equal(2, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM checadas c JOIN relojes r ON r.id=c.id_reloj WHERE r.nombre='Reloj prueba'")))
            ' The clock user 501 must end up in empleadosch linked to the employee whose
            ' numero_empleado is "501".
            Assert.Equal("501", BaseDePrueba.Ejecutar("SELECT e.numero_empleado FROM empleadosch ch JOIN empleadosreal e ON e.id=ch.id_empleado_real WHERE ch.numero_checada=501").ToString())
            ' El reloj puede dar el numero con ceros a la izquierda: sigue siendo la misma checada.
            File.WriteAllText(Path.Combine(carpeta, "127.0.0.1_4370.txt"), File.ReadAllText(Path.Combine(carpeta, "127.0.0.1_4370.txt")).Replace("log|501|1|0|2026-02-02", "log|0501|1|0|2026-02-02"))
            Dim segunda = Sincronizar()
            ' Both 2026 lines come back as duplicates, including the padded one, and nothing new
            ' is inserted.
            Assert.Contains(segunda, Function(m) m.Contains("Insertados:   0") AndAlso m.Contains("Duplicados:   2"))
            Assert.Equal(2, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM checadas c JOIN relojes r ON r.id=c.id_reloj WHERE r.nombre='Reloj prueba'")))
        Finally
            ' Runs whether or not the asserts passed. It restores the configuration and
            ' deactivates all clocks so later tests in the "bd" collection start clean.
            BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET permite_movil=1 WHERE id=1")
            BaseDePrueba.Ejecutar("UPDATE relojes SET activo=0")
        End Try
    End Sub

    <Fact>
    Public Sub BusquedaEnLaRedIdentificaMueveYAgrega()
        ' Uses the same fixture folder. Here each file carries only a serial, which is what
        ' identifies a found clock.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "zkem_pruebas")
        Directory.CreateDirectory(carpeta)
        Environment.SetEnvironmentVariable("ZKEM_DATOS", carpeta)
        ' Tres relojes de prueba contestan en 127.0.1.1-3: uno registrado, uno que cambio de IP y uno nuevo.
        Dim escuchas As New List(Of Net.Sockets.TcpListener)
        For n = 1 To 3
            File.WriteAllLines(Path.Combine(carpeta, "127.0.1." & n & "_4370.txt"), {"serial=SN-RED-" & n})
            escuchas.Add(New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.1." & n), 4370))
            escuchas.Last().Start()
        Next
        BaseDePrueba.Ejecutar("INSERT INTO relojes (nombre, ip, puerto, serial, machine_number, activo, tipo_checador, usa_adms) VALUES ('Reloj fijo','127.0.1.1',4370,'SN-RED-1',1,0,'RED',0), ('Reloj movido','127.0.1.9',4370,'SN-RED-2',1,0,'RED',0)")
        Dim alta As New altaChecadores()
        alta.Show()
        Dim filas As String() = Nothing
        Try
            ' BuscarEnRed opens buscarChecadoresRed. The dialogo callback drives that dialog while
            ' it is open and fills filas from inside it.
            Dim msgs = Dialogos.Capturar(Sub() Llamar(alta, "BuscarEnRed", alta, EventArgs.Empty), dialogo:=
                Sub(d)
                    Dim b = DirectCast(d, buscarChecadoresRed)
                    Privado(Of TextBox)(b, "txtRedes").Text = "127.0.1.0/29"
                    Pulsar(b, "btnBuscar")
                    Dim limite = Date.Now.AddSeconds(30)
                    ' The private buscando flag is polled the same way as the sync button, for up
                    ' to 30 seconds.
                    While Privado(Of Boolean)(b, "buscando") AndAlso Date.Now < limite
                        Application.DoEvents() : Threading.Thread.Sleep(20)
                    End While
                    Dim grid = Privado(Of DataGridView)(b, "grid")
                    filas = Dialogos.Filas(grid, "ip", "serial", "estado", "accion")
                    ' Rows are found by IP so the two actions below do not depend on row order.
                    Dim fila = Function(ip As String) grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("ip").Value) = ip)
                    Llamar(b, "grid_CellContentClick", grid, New DataGridViewCellEventArgs(grid.Columns("accion").Index, fila("127.0.1.2").Index))
                    ' The new clock's row Tag goes to AgregarNuevo, which must leave the alta form
                    ' prefilled with that clock's data.
                    Llamar(b, "AgregarNuevo", fila("127.0.1.3").Tag)
                End Sub)
            ' An empty list means no message box appeared during the search, the update or the
            ' add.
            Assert.Empty(msgs)
            Assert.Equal({"127.0.1.1|SN-RED-1|Ya registrado: Reloj fijo|", "127.0.1.2|SN-RED-2|Es Reloj movido, que estaba en 127.0.1.9|Actualizar IP"}, filas.Take(2).ToArray())
            Assert.StartsWith("127.0.1.3|SN-RED-3|No registrado", filas(2))
            Assert.Equal("127.0.1.2", BaseDePrueba.Ejecutar("SELECT ip FROM relojes WHERE nombre='Reloj movido'"))
            ' El nuevo llega al catalogo con su IP y su serial.
            alta.Poner(alta.Campos.First(Function(c) c.Columna = "nombre"), "Reloj nuevo")
            ' Only the name was typed, so the IP, port and serial that get saved must come from
            ' the prefill.
            alta.Guardar()
            Assert.Equal("127.0.1.3|4370", BaseDePrueba.Ejecutar("SELECT CONCAT(ip,'|',puerto) FROM relojes WHERE serial='SN-RED-3'"))
        Finally
            alta.Close()
            ' Stopping the listeners frees port 4370 on those addresses. The clocks found here are
            ' then deactivated.
            escuchas.ForEach(Sub(l) l.Stop())
            BaseDePrueba.Ejecutar("UPDATE relojes SET activo=0 WHERE ip LIKE '127.0.1.%'")
        End Try
    End Sub

    <Fact>
    Public Sub EnlaceAutomaticoPorNumeroPorNombreOAlta()
        ' The values 3 and 5 are the ones the employee created by Resolver is expected to copy
        ' from this branch.
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre, dia_descanso, dias_trabajados_periodo) VALUES ('Suc enlace', 3, 5)")
        Dim suc = BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales")
        ' Luis has number 701 but a different spelling on the clock. Maria Lopez has an empty
        ' number, so only her name can match.
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, numero_empleado, activo) VALUES ('Luis', '701', 1), ('Maria Lopez', '', 1)")
        ' These three clock users cover three cases. 701 should link by number, 702 by name
        ' despite different capitalization, and 703 has no match, so a new employee must be
        ' created.
        BaseDePrueba.Ejecutar("INSERT INTO empleadosch (numero_checada, nombre, id_sucursal) VALUES (701, 'LUIS R', @p0), (702, 'MARIA LOPEZ', @p0), (703, 'Checador Online', @p0)", suc)
        Dim r As modHomologacionAutomatica.Resultado
        Using cn = BaseDePrueba.Abrir()
            ' Resolver only receives the connection, so it works over every unlinked clock user in
            ' the database. That is why the counts below are lower bounds.
            r = modHomologacionAutomatica.Resolver(cn)
        End Using
        Assert.True(r.HuboAlgo)
        Assert.True(r.Altas >= 1 AndAlso r.Enlazados >= 2)
        ' 701 links to Luis by number even though the clock name reads "LUIS R".
        Assert.Equal("Luis", BaseDePrueba.Ejecutar("SELECT e.nombre FROM empleadosch ch JOIN empleadosreal e ON e.id=ch.id_empleado_real WHERE ch.numero_checada=701"))
        ' 702 matches by name alone, with capitalization ignored.
        Assert.Equal("Maria Lopez", BaseDePrueba.Ejecutar("SELECT e.nombre FROM empleadosch ch JOIN empleadosreal e ON e.id=ch.id_empleado_real WHERE ch.numero_checada=702"))
        ' El alta toma la jornada de su sucursal.
        Assert.Equal("Checador Online 703|3|5", BaseDePrueba.Ejecutar("SELECT CONCAT(e.nombre,'|',e.dia_descanso,'|',e.dias_trabajados_periodo) FROM empleadosch ch JOIN empleadosreal e ON e.id=ch.id_empleado_real WHERE ch.numero_checada=703"))
    End Sub
End Class
