''' <summary>Estado de la licencia, modulos, limites y marcas de sincronizacion (EmpresaConfiguracion).</summary>
<Collection("bd")>
Public Class LicenciaTests
    Implements IDisposable

    ''' <summary>
    ''' Every change goes to the single configuration row with id 1; the caller's text is placed
    ''' as-is into the SET clause, so it must be valid SQL assignments.
    ''' </summary>
    Private Sub Fila(sets As String)
        BaseDePrueba.Ejecutar("UPDATE empresa_configuracion SET " & sets & " WHERE id=1")
    End Sub

    ''' <summary>
    ''' xUnit disposes the class after each test, so every test starts from an evaluation license
    ''' that began today, with no expiry, no employee or user limits (0) and every module allowed
    ''' and switched on.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Fila("estado_licencia='EVALUACION', licencia_firma=NULL, fecha_inicio_licencia=CURDATE(), fecha_vencimiento_licencia=NULL, limite_empleados=0, limite_usuarios=0, permite_movil=1, permite_fiscal=1, permite_rh=1, modulo_movil_activo=1")
    End Sub

    <Fact>
    Public Sub EvaluacionDentroYFueraDeSuVentana()
        ' A null start date puts the evaluation clock at its start: LicenciaVigente is expected to
        ' fill the date in, which the next query checks.
        Fila("estado_licencia='EVALUACION', fecha_inicio_licencia=NULL")
        Assert.True(EmpresaConfiguracion.LicenciaVigente())
        Assert.NotNull(BaseDePrueba.Ejecutar("SELECT fecha_inicio_licencia FROM empresa_configuracion WHERE id=1"))
        Assert.False(EmpresaConfiguracion.EsLicenciaActiva())
        ' The range 28–30 allows for the day count being taken at different points of the day; the
        ' window is expected to close before 31 days.
        Assert.InRange(EmpresaConfiguracion.DiasRestantesEvaluacion(), 28, 30)
        ' Moving the start 31 days back puts the evaluation past its window, which is rejected as
        ' an expiry and not as a technical failure.
        Fila("fecha_inicio_licencia=DATE_SUB(CURDATE(), INTERVAL 31 DAY)")
        Assert.False(EmpresaConfiguracion.LicenciaVigente())
        Assert.False(EmpresaConfiguracion.UltimoRechazoFueFallaTecnica())
        Assert.StartsWith("EVALUACION_VENCIDA", EmpresaConfiguracion.MotivoUltimoRechazo)
    End Sub

    <Fact>
    Public Sub RevocadaYActivaSinFirmaOConFirmaFalsa()
        ' A revoked license fails both as valid and as revoked, which callers can tell apart.
        Fila("estado_licencia='REVOCADA'")
        Assert.False(EmpresaConfiguracion.LicenciaVigente())
        Assert.True(EmpresaConfiguracion.LicenciaRevocada())
        Fila("estado_licencia='ACTIVO', licencia_firma=NULL")
        Assert.False(EmpresaConfiguracion.LicenciaVigente())
        Assert.Equal("SIN_FIRMA", EmpresaConfiguracion.MotivoUltimoRechazo)
        ' An active license needs a signature that matches the equipment, start and duration
        ' fields; an arbitrary value is rejected with a distinct reason from a missing one.
        Fila("licencia_firma='AAAA', licencia_equipo='X', fecha_inicio_licencia=CURDATE(), duracion_dias_licencia=365")
        Assert.False(EmpresaConfiguracion.LicenciaVigente())
        Assert.Equal("FIRMA_NO_COINCIDE", EmpresaConfiguracion.MotivoUltimoRechazo)
    End Sub

    <Fact>
    Public Sub FallaDeLecturaEsTecnica()
        ' Swapping the connection password makes the license read fail; such a rejection must be
        ' reported as technical. The Finally restores the password so later tests can connect.
        Dim buena = variables.pass
        Try
            variables.pass = "clave-equivocada"
            Assert.False(EmpresaConfiguracion.LicenciaVigente())
            Assert.True(EmpresaConfiguracion.UltimoRechazoFueFallaTecnica())
        Finally
            variables.pass = buena
        End Try
    End Sub

    <Fact>
    Public Sub ModulosLicenciadosYEncendidos()
        ' Mobile needs both the license permission and the on switch; each case turns off one of
        ' the two.
        Fila("permite_movil=0, modulo_movil_activo=1")
        Assert.False(EmpresaConfiguracion.MovilHabilitado())
        Fila("permite_movil=1")
        Assert.True(EmpresaConfiguracion.MovilHabilitado())
        Fila("modulo_movil_activo=0")
        Assert.False(EmpresaConfiguracion.MovilHabilitado())
        ' HR stays enabled because Dispose left permite_rh at 1.
        Assert.True(EmpresaConfiguracion.RhHabilitado())
    End Sub

    <Fact>
    Public Sub LimitesDeEmpleadosYUsuarios()
        Using cn = BaseDePrueba.Abrir()
            BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, activo) VALUES ('Limite A',1),('Limite B',1)")
            Dim activos, limite As Integer
            Fila("limite_empleados=0")
            ' A limit of 0 means no limit, so the check passes however many employees are active.
            Assert.True(EmpresaConfiguracion.VerificarLimiteEmpleados(cn, activos, limite))
            Fila("limite_empleados=1")
            ' With limit 1 and at least the two inserted active employees, the check fails and
            ' fills the out parameters with the limit and the active count.
            Assert.False(EmpresaConfiguracion.VerificarLimiteEmpleados(cn, activos, limite))
            Assert.Equal(1, limite)
            Assert.True(activos >= 2)
            Dim msg As String = ""
            ' superadmin no cuenta; los demas activos llenan el limite.
            Dim usuarios = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM usuarios WHERE usuario<>'superadmin' AND IFNULL(status,1)=1"))
            ' A limit equal to the current count is already full; one more leaves room for a
            ' single user.
            Fila("limite_usuarios=" & usuarios)
            Assert.False(EmpresaConfiguracion.PuedeAgregarUsuario(cn, msg))
            Assert.Contains(usuarios & " usuario", msg)
            Fila("limite_usuarios=" & (usuarios + 1))
            Assert.True(EmpresaConfiguracion.PuedeAgregarUsuario(cn, msg))
            BaseDePrueba.Ejecutar("DELETE FROM empleadosreal WHERE nombre LIKE 'Limite %'")
        End Using
    End Sub

    <Fact>
    Public Sub MarcaDeDescargaYBitacora()
        ' A key that was never saved returns the year-2000 default instead of failing.
        Assert.Equal(New DateTime(2000, 1, 1), EmpresaConfiguracion.ObtenerUltimoPull("prueba_flujo"))
        EmpresaConfiguracion.GuardarUltimoPull("prueba_flujo", New DateTime(2026, 3, 4, 5, 6, 7))
        ' Saving the same key twice keeps only the latest value.
        EmpresaConfiguracion.GuardarUltimoPull("prueba_flujo", New DateTime(2026, 3, 5, 5, 6, 7))
        Assert.Equal(New DateTime(2026, 3, 5, 5, 6, 7), EmpresaConfiguracion.ObtenerUltimoPull("prueba_flujo"))
        Using cn = BaseDePrueba.Abrir()
            Dim id = EmpresaConfiguracion.RegistrarSyncBitacora(cn, "PULL_CHECADAS")
            EmpresaConfiguracion.CerrarSyncBitacora(cn, id, 7, "OK", Nothing)
            ' Closing a log entry stores its state and record count on the row returned when it
            ' was opened.
            Assert.Equal("OK/7", BaseDePrueba.Ejecutar("SELECT CONCAT(estado,'/',registros) FROM sync_vps_bitacora WHERE id=@p0", id))
        End Using
    End Sub
    <Fact>
    Public Sub IsrConLaTablaVigenteMasReciente()
        ' Two bracket rows take effect from one date and a single catch-all row from a later one,
        ' so the tax depends on which table is in force on the given date.
        BaseDePrueba.Ejecutar("INSERT INTO nomina_fiscal_isr_tablas (periodicidad, vigente_desde, limite_inferior, limite_superior, cuota_fija, porcentaje_excedente, activo) VALUES " &
                              "('PRUEBA','2090-01-01',0.01,1000,0,1.92,1), ('PRUEBA','2090-01-01',1000.01,5000,19.2,6.4,1), ('PRUEBA','2091-01-01',0.01,9999,100,10,1)")
        Using cn = BaseDePrueba.Abrir()
            ' 1,500 en la tabla de 2090: 19.20 + (1,500 - 1,000.01) x 6.4%.
            Assert.Equal(51.2D, modCalculoFiscalNomina.CalcularIsr(cn, "PRUEBA", 1500D, New Date(2090, 6, 1)).Value)
            ' La tabla de 2091 reemplaza a la anterior desde su fecha.
            Assert.Equal(250D, modCalculoFiscalNomina.CalcularIsr(cn, "PRUEBA", 1500D, New Date(2091, 6, 1)).Value)
            ' Sin renglon que lo cubra no hay calculo.
            Assert.Null(modCalculoFiscalNomina.CalcularIsr(cn, "PRUEBA", 6000D, New Date(2090, 6, 1)))
        End Using
    End Sub
End Class
