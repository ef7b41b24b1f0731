''' <summary>Asistencia por sucursal, checadas por checador y aperturas de sucursal sobre el mismo dia.</summary>
<Collection("bd")>
Public Class ReportesAsistenciaTests

    ''' <summary>Sucursal de 08:00 con tres empleados el martes 10/03/2026: uno a tiempo (abre), uno tarde y uno sin checar.</summary>
    Private Shared Function Sucursal(nombre As String, ByRef reloj As Integer) As Integer
        ' Entry time is 08:00 with settings of 10 and 30 minutes. The tests expect a check at
        ' 08:05 to count as on time and one at 08:25 as late.
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre, hora_entrada, tiempo_retardo, entrada_valida_min) VALUES (@p0, '08:00', 10, 30)", nombre)
        Dim suc = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        BaseDePrueba.Ejecutar("INSERT INTO relojes (nombre, ip, id_sucursal, activo) VALUES (@p0, '127.0.0.1', @p1, 1)", "Reloj " & nombre, suc)
        ' The branch's single clock id is returned through reloj so tests can filter by it.
        reloj = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM relojes"))
        For Each emp In {"Abre", "Tarde", "Falta"}
            ' Each employee's apellido is the branch name, which is why the rows read "Abre Norte"
            ' and so on.
            BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, apellido, id_sucursal, dia_descanso, activo) VALUES (@p0, @p1, @p2, 0, 1)", emp, nombre, suc)
        Next
        ' On 2026-03-10 (a Tuesday), only Abre (08:05) and Tarde (08:25) get a check, both with
        ' id_empleado set. Falta gets none.
        BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, id_reloj, id_sucursal_reloj, origen_registro) " &
                              "SELECT 90, id, IF(nombre='Abre', '2026-03-10 08:05', '2026-03-10 08:25'), @p1, @p0, 'RELOJ' FROM empleadosreal WHERE id_sucursal=@p0 AND nombre<>'Falta'", suc, reloj)
        Return suc
    End Function

    <Fact>
    Public Sub AsistenciaPorSucursalFiltraEImprime()
        Dim reloj As Integer
        Dim suc = Sucursal("Norte", reloj)
        Dim f As New repAsistenciaSucursal()
        f.Show()
        ' Changing the date and the branch must refresh the grid by itself, because the rows are
        ' read with no button press.
        Privado(Of DateTimePicker)(f, "DateTimePickerFecha").Value = New Date(2026, 3, 10)
        Privado(Of ComboBox)(f, "ComboBoxSucursales").SelectedValue = suc
        Dim grid = Privado(Of DataGridView)(f, "DataGridViewEmpleados")
        ' This re-reads the grid on every call, so each assert sees the current filter.
        Dim visibles = Function() Filas(grid, "nombre_completo", "hora_checada", "estado")
        Assert.Equal({"Abre Norte|08:05:00|En tiempo", "Tarde Norte|08:25:00|Retardo", "Falta Norte||Falta"}, visibles())
        Privado(Of ComboBox)(f, "ComboBoxEstado").SelectedValue = "FALTARON"
        Assert.Equal({"Falta Norte||Falta"}, visibles())
        Dim documento = ""
        ' The print preview must produce exactly one page.
        Assert.Equal(1, HojasDeLaVistaPrevia(Sub() Pulsar(f, "btnImprimir"), documento))
        f.Close()
    End Sub

    <Fact>
    Public Sub ChecadasDeUnSoloChecador()
        Dim reloj, otro As Integer
        Sucursal("Sur", reloj)
        ' A second branch with its own clock and checks adds rows that the clock filter must leave
        ' out.
        Sucursal("Oriente", otro)
        Dim f As New repChecadasPorChecador()
        f.Show()
        Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2026, 3, 10)
        Privado(Of DateTimePicker)(f, "dtpFin").Value = New Date(2026, 3, 10)
        Privado(Of ComboBox)(f, "cboChecador").SelectedValue = reloj
        Dim grid = Privado(Of DataGridView)(f, "dgvChecadas")
        ' Only Sur's two checks appear, the later one first, and both are linked to an employee.
        Assert.Equal({"Tarde Sur|Reloj Sur|Sí", "Abre Sur|Reloj Sur|Sí"}, Filas(grid, "empleado", "checador", "homologado"))
        Assert.Equal("Registros: 2", Privado(Of Label)(f, "lblResumen").Text)
        ' Rango al reves: se avisa y no se consulta.
        Assert.Equal({"La fecha inicial no puede ser mayor a la fecha final."}, Dialogos.Capturar(Sub() Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2026, 3, 11)))
        f.Close()
    End Sub

    <Fact>
    Public Sub AperturasRecalculadasDesdeElHistorico()
        Dim reloj As Integer
        Dim suc = Sucursal("Poniente", reloj)
        ' Una apertura guardada de antes para el lunes, sin checada que la respalde: el historico la quita.
        BaseDePrueba.Ejecutar("INSERT INTO sucursales_aperturas_diarias (id_sucursal, fecha, hora_apertura) VALUES (@p0, '2026-03-09', '07:55')", suc)
        Dim f As New repAperturasSucursal()
        f.Show()
        Privado(Of DateTimePicker)(f, "dtpInicio").Value = New Date(2026, 3, 9)
        Privado(Of DateTimePicker)(f, "dtpFin").Value = New Date(2026, 3, 10)
        Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = suc
        Assert.Equal({"Historico de aperturas actualizado."}, Dialogos.Capturar(Sub() Pulsar(f, "btnActualizarHistorico")))
        Dim grid = Privado(Of DataGridView)(f, "dgvAperturas")
        ' The grid has one row per day in the range: the 10th was opened on time by Abre at 08:05,
        ' and the 9th had no opening.
        Assert.Equal({"08:05:00|Abre Poniente|En tiempo", "||Sin apertura"}, Filas(grid, "hora_apertura", "encargado", "estado"))
        ' Only the 10th is still stored, which confirms the recalculation removed the 9th.
        Assert.Equal("2026-03-10", BaseDePrueba.Ejecutar("SELECT GROUP_CONCAT(fecha) FROM sucursales_aperturas_diarias WHERE id_sucursal=@p0", suc))
        Dim documento = ""
        Assert.Equal(1, HojasDeLaVistaPrevia(Sub() Pulsar(f, "btnImprimir"), documento))
        f.Close()
    End Sub
End Class
