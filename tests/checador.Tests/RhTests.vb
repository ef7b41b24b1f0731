''' <summary>Pantallas de recursos humanos, cada una desde su propia captura.</summary>
<Collection("bd")>
Public Class RhTests

    ''' <summary>
    ''' Reuses PrestamosTests.Empleado to create a test employee and ignores the periodo it returns.
    ''' </summary>
    Private Shared Function Empleado(numero As String) As Integer
        Dim periodo As Integer
        Return PrestamosTests.Empleado(numero, periodo)
    End Function

    ''' <summary>Responde un InputBox con el texto dado.</summary>
    Private Shared Function Escribir(texto As String) As Action(Of Form)
        ' Builds a handler for an input dialog. It writes the text into the dialog's first
        ' TextBox, then clicks its AcceptButton, or its first Button when no AcceptButton is set.
        Return Sub(d)
                   d.Controls.OfType(Of TextBox)().First().Text = texto
                   DirectCast(If(d.AcceptButton, d.Controls.OfType(Of Button)().First()), Button).PerformClick()
               End Sub
    End Function

    <Fact>
    Public Sub TipoDeIncidenciaNuevoDuplicadoYClaveDelMotor()
        Dim f As New rhTiposIncidencia()
        f.Show()
        ' The same values are used both times, so the second save hits the duplicate-key check.
        Dim capturar = Sub()
                           Privado(Of TextBox)(f, "txtClave").Text = "permiso_medico"
                           Privado(Of TextBox)(f, "txtNombre").Text = "Permiso médico"
                       End Sub
        capturar()
        Assert.Empty(Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        ' The key was typed in lowercase but is found in uppercase, so saving stores it
        ' uppercased. requiere_autorizacion comes out as 1 without being set.
        Assert.Equal("Permiso médico|1", BaseDePrueba.Ejecutar("SELECT CONCAT(nombre,'|',requiere_autorizacion) FROM rh_incidencia_tipos WHERE clave='PERMISO_MEDICO'"))
        capturar()
        Assert.Equal({"Ya existe un tipo de incidencia con esa clave."}, Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        ' La clave que usa el calculo de nomina no se cambia ni se desactiva.
        Dim grid = Privado(Of DataGridView)(f, "dgvTipos")
        ' Selecting the RETARDO_JUSTIFICADO row loads it into the editor, which must lock the key
        ' and disable deactivation.
        grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("clave").Value) = "RETARDO_JUSTIFICADO").Cells("clave")
        Assert.True(Privado(Of TextBox)(f, "txtClave").ReadOnly)
        Assert.False(Privado(Of Button)(f, "btnDesactivar").Enabled)
        f.Close()
    End Sub

    <Fact>
    Public Sub TipoDeDocumentoQueVenceAparecePorVencer()
        Dim t As New rhDocumentoTipos()
        t.Show()
        ' The lowercase key is read back below as LIC_MANEJO.
        Privado(Of TextBox)(t, "txtClave").Text = "lic_manejo" : Privado(Of TextBox)(t, "txtNombre").Text = "Licencia de manejo"
        Privado(Of CheckBox)(t, "chkObligatorio").Checked = True : Privado(Of CheckBox)(t, "chkVence").Checked = True
        ' The 15 warning days set how far ahead an expiry shows as "Por vencer".
        Privado(Of NumericUpDown)(t, "nudDiasAlerta").Value = 15
        Assert.Empty(Dialogos.Capturar(Sub() Pulsar(t, "btnGuardar")))
        t.Close()
        Dim emp = Empleado("D-1")
        Dim tipo = BaseDePrueba.Ejecutar("SELECT id FROM rh_documento_tipos WHERE clave='LIC_MANEJO'")
        Dim f As New rhDocumentosPorVencer()
        f.Show()
        Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = BaseDePrueba.Ejecutar("SELECT id_sucursal FROM empleadosreal WHERE id=@p0", emp)
        Dim licencia = Function()
                           ' Refreshes on every call and keeps only license rows, since other
                           ' document types share the grid.
                           Pulsar(f, "btnRefrescar")
                           Return Filas(Privado(Of DataGridView)(f, "dgv"), "documento", "situacion", "dias_texto").Where(Function(x) x.StartsWith("Licencia de manejo|")).ToArray()
                       End Function
        ' Obligatorio y sin entregar: falta.
        Assert.Equal({"Licencia de manejo|FALTA|"}, licencia())
        ' Vence dentro de los 15 dias de alerta: por vencer; a 20 dias todavia no se muestra.
        BaseDePrueba.Ejecutar("INSERT INTO rh_empleado_documentos (id_empleado_real, id_documento_tipo, fecha_vencimiento, estado) VALUES (@p0, @p1, DATE_ADD(CURDATE(), INTERVAL 10 DAY), 'ENTREGADO')", emp, tipo)
        ' An expiry at today + 10 is inside the 15-day window, and dias_texto shows 10.
        Assert.Equal({"Licencia de manejo|Por vencer|10"}, licencia())
        ' At today + 20 the expiry is outside the window and the document is delivered, so the row
        ' disappears.
        BaseDePrueba.Ejecutar("UPDATE rh_empleado_documentos SET fecha_vencimiento=DATE_ADD(CURDATE(), INTERVAL 20 DAY) WHERE id_empleado_real=@p0", emp)
        Assert.Empty(licencia())
        f.Close()
    End Sub

    <Fact>
    Public Sub AutorizacionesCreadasAprobadaYRechazadaConMotivo()
        Dim emp = Empleado("A-1")
        ' Creates two one-day paid-absence permits, each with estado ACTIVO, on consecutive days.
        For Each dia In {"2026-04-06", "2026-04-07"}
            BaseDePrueba.Ejecutar("INSERT INTO permisos_empleados (id_empleado_real, id_sucursal, tipo, fecha_inicio, fecha_fin, dias, estado) SELECT id, id_sucursal, 'FALTA_CON_GOCE', @p1, @p1, 1, 'ACTIVO' FROM empleadosreal WHERE id=@p0", emp, dia)
        Next
        Dim f As New rhAutorizaciones()
        f.Show()
        ' Only the ending is checked, because the count can include pending records created by
        ' other tests.
        Assert.EndsWith(" solicitud(es) creadas.", Dialogos.Capturar(Sub() Pulsar(f, "btnSolicitarPendientes")).Single())
        ' A second press creates nothing, so requests are never duplicated.
        Assert.Equal({"0 solicitud(es) creadas."}, Dialogos.Capturar(Sub() Pulsar(f, "btnSolicitarPendientes")))
        Dim grid = Privado(Of DataGridView)(f, "dgv")
        Dim elegir = Sub(dia As String)
                         ' Picks a row by employee and by the date as detalle shows it, in
                         ' dd/MM/yyyy.
                         grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("empleado").Value) = "Emp A-1" AndAlso CStr(r.Cells("detalle").Value).Contains(dia)).Cells("detalle")
                     End Sub
        ' Returns each request as estado:comentario, ordered by the permit's start date.
        Dim estados = Function() BaseDePrueba.Ejecutar("SELECT GROUP_CONCAT(CONCAT(a.estado,':',IFNULL(a.comentario,'')) ORDER BY p.fecha_inicio) FROM rh_autorizaciones a JOIN permisos_empleados p ON p.id=a.entidad_id WHERE a.entidad='permisos_empleados' AND p.id_empleado_real=@p0", emp)
        Assert.Equal("PENDIENTE:,PENDIENTE:", estados())
        elegir("06/04/2026")
        Pulsar(f, "btnAprobar")
        ' Rechazar pide el motivo; vacio no rechaza.
        elegir("07/04/2026")
        ' An empty reason only returns the validation message and leaves both requests unchanged.
        Assert.Equal({"El motivo del rechazo es obligatorio: es lo que le explica al empleado por qué se le negó."}, Dialogos.Capturar(Sub() Pulsar(f, "btnRechazar"), dialogo:=Escribir("")))
        ' The non-empty reason is stored as the request's comentario.
        Dialogos.Capturar(Sub() Pulsar(f, "btnRechazar"), dialogo:=Escribir("Sin cobertura"))
        Assert.Equal("APROBADO:,RECHAZADO:Sin cobertura", estados())
        ' Una resuelta ya no cambia.
        DirectCast(Privado(Of ComboBox)(f, "cboEstado"), ComboBox).SelectedItem = "(todas)"
        elegir("06/04/2026")
        ' Rejecting an already approved request only warns and does not change it.
        Assert.StartsWith("Esa solicitud ya se resolvió.", Dialogos.Capturar(Sub() Pulsar(f, "btnRechazar")).Single())
        f.Close()
    End Sub

    <Fact>
    Public Sub VacacionesDeLeyGeneradasYPrescritasDesdeSuPantalla()
        Dim emp = Empleado("V-1")
        ' Tres aniversarios cumplidos: el primero ya paso sus 18 meses.
        BaseDePrueba.Ejecutar("UPDATE empleadosreal SET fecha_ingreso=DATE_SUB(DATE_SUB(CURDATE(), INTERVAL 3 YEAR), INTERVAL 1 MONTH) WHERE id=@p0", emp)
        Dim f As New rhVacacionesLey()
        f.Show()
        Privado(Of ComboBox)(f, "cboSucursal").SelectedValue = BaseDePrueba.Ejecutar("SELECT id_sucursal FROM empleadosreal WHERE id=@p0", emp)
        Assert.StartsWith("3 periodo(s) nuevos generados.", Dialogos.Capturar(Sub() Pulsar(f, "btnGenerar")).Single())
        ' The balances are 12, 14 and 16 days for years 1 to 3, with ".00" stripped. Year 1
        ' already shows PRESCRITO before anything is prescribed.
        Assert.Equal({"1|12|PRESCRITO", "2|14|Vigente", "3|16|Vigente"}, Filas(Privado(Of DataGridView)(f, "dgv"), "anio_servicio", "dias_saldo", "situacion").Select(Function(x) x.Replace(".00", "")).ToArray())
        ' DialogResult.Yes answers the confirmation prompt.
        Dim msgs = Dialogos.Capturar(Sub() Pulsar(f, "btnPrescribir"), DialogResult.Yes)
        Assert.EndsWith("periodo(s) prescritos.", msgs.Last())
        ' Only year 1 gets a movement: a PRESCRIPCION for its whole 12 days.
        Assert.Equal("1:PRESCRIPCION 12.00", BaseDePrueba.Ejecutar("SELECT GROUP_CONCAT(CONCAT(p.anio_servicio,':',m.tipo,' ',m.dias)) FROM rh_vacacion_movimientos m JOIN rh_vacacion_periodos p ON p.id=m.id_vacacion_periodo WHERE p.id_empleado_real=@p0", emp))
        ' Once prescribed, year 1 drops out of the grid.
        Assert.Equal({"2|14|Vigente", "3|16|Vigente"}, Filas(Privado(Of DataGridView)(f, "dgv"), "anio_servicio", "dias_saldo", "situacion").Select(Function(x) x.Replace(".00", "")).ToArray())
        f.Close()
    End Sub

    <Fact>
    Public Sub HistorialDeSalarioPuestoEImss()
        Dim emp = Empleado("H-1")
        Dim f As New rhHistorialLaboral()
        f.Show()
        ' Loads the employee into the form as if it had been chosen by the user.
        Llamar(f, "AsignarEmpleado", emp)
        ' Sets an amount and a start date, saves, and returns any messages shown.
        Dim salario = Function(sd As Decimal, desde As Date)
                          Privado(Of NumericUpDown)(f, "nudSalarioDiario").Value = sd
                          Privado(Of DateTimePicker)(f, "dtpDesdeSalario").Value = desde
                          Return Dialogos.Capturar(Sub() Pulsar(f, "btnGuardarSalario"))
                      End Function
        Assert.Empty(salario(300D, New Date(2026, 1, 1)))
        ' Una vigencia que no es posterior a la del salario vigente se rechaza.
        Assert.Equal({"El salario vigente empieza el 01/01/2026. La nueva vigencia tiene que ser posterior."}, salario(320D, New Date(2026, 1, 1)))
        ' A later start is accepted and closes the previous salary the day before, on 2026-05-31.
        Assert.Empty(salario(350D, New Date(2026, 6, 1)))
        ' (365 + 15 + 12 x 25%) / 365 = 1.049315
        Assert.Equal("300.00|314.79|2026-01-01|2026-05-31,350.00|367.26|2026-06-01|", BaseDePrueba.Ejecutar("SELECT GROUP_CONCAT(CONCAT(salario_diario,'|',salario_diario_integrado,'|',vigencia_desde,'|',IFNULL(vigencia_hasta,'')) ORDER BY vigencia_desde) FROM rh_salarios WHERE id_empleado_real=@p0", emp))
        ' The IMSS movement uses the newest salary: dated 2026-06-01, with an SBC of 367.26.
        Pulsar(f, "btnGenerarImss")
        Assert.Equal("MODIFICACION_SALARIO|2026-06-01|367.26|PENDIENTE", BaseDePrueba.Ejecutar("SELECT CONCAT(tipo,'|',fecha_movimiento,'|',sbc,'|',estado) FROM rh_imss_movimientos WHERE id_empleado_real=@p0", emp))
        Privado(Of TextBox)(f, "txtMotivoAdsc").Text = "Cambio de turno"
        ' With no puesto or jefe chosen, the grid shows the placeholders "(sin puesto)" and "(sin
        ' jefe)".
        Pulsar(f, "btnGuardarAdsc")
        Assert.Equal({"(sin puesto)|(sin jefe)|Cambio de turno"}, Filas(Privado(Of DataGridView)(f, "dgvAdscripciones"), "puesto", "jefe", "motivo"))
        f.Close()
    End Sub

    <Fact>
    Public Sub CreditoInfonavitConTopeDePorcentaje()
        Dim emp = Empleado("C-1")
        Dim f As New rhCreditos()
        f.Show()
        Llamar(f, "AsignarEmpleado", emp)
        Privado(Of ComboBox)(f, "cboTipoDescuento").SelectedItem = "PORCENTAJE"
        Privado(Of TextBox)(f, "txtNumero").Text = "INF-77"
        Privado(Of NumericUpDown)(f, "nudValor").Value = 120
        ' Any percentage over 100 is refused before saving.
        Assert.Equal({"Un porcentaje mayor a 100 dejaría al empleado sin sueldo. Revisa el valor."}, Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        Privado(Of NumericUpDown)(f, "nudValor").Value = 20
        Privado(Of NumericUpDown)(f, "nudSaldoInicial").Value = 50000 : Privado(Of NumericUpDown)(f, "nudSaldoActual").Value = 50000
        Assert.Empty(Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        ' descuento joins the discount type with the value shown to four decimals. The credit type
        ' comes out as INFONAVIT without being set.
        Assert.Contains("Emp C-1|INFONAVIT|INF-77|PORCENTAJE 20.0000", Filas(Privado(Of DataGridView)(f, "dgv"), "empleado", "tipo", "numero_credito", "descuento"))
        Assert.Equal("INFONAVIT|50000.00|1", BaseDePrueba.Ejecutar("SELECT CONCAT(tipo,'|',saldo_actual,'|',activo) FROM rh_creditos WHERE id_empleado_real=@p0", emp))
        f.Close()
    End Sub

    <Fact>
    Public Sub UniformeEntregadoConComprobanteYDevuelto()
        Dim emp = Empleado("U-1")
        Dim f As New rhUniformes()
        f.Show()
        ' The sizes are comma-separated with a space. The size combo must list them trimmed, as
        ' "CH" and "M".
        Privado(Of TextBox)(f, "txtNombre").Text = "Mandil" : Privado(Of TextBox)(f, "txtTallas").Text = "CH, M"
        Privado(Of NumericUpDown)(f, "nudCosto").Value = 150
        Assert.Empty(Dialogos.Capturar(Sub() Pulsar(f, "btnPrendaGuardar")))
        Llamar(f, "AsignarEmpleado", emp)
        Privado(Of ComboBox)(f, "cboPrenda").SelectedValue = BaseDePrueba.Ejecutar("SELECT id FROM rh_uniforme_prendas WHERE nombre='Mandil'")
        Assert.Equal({"CH", "M"}, Privado(Of ComboBox)(f, "cboTalla").Items.Cast(Of String)().ToArray())
        Privado(Of NumericUpDown)(f, "nudCantidad").Value = 2
        Assert.Empty(Dialogos.Capturar(Sub() Pulsar(f, "btnEntregar")))
        Dim grid = Privado(Of DataGridView)(f, "dgv")
        Dim fila = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("empleado").Value) = "Emp U-1")
        ' The amount is quantity times cost: 2 × 150 = 300.00.
        Assert.Equal("Mandil|CH|300.00|ENTREGADO", String.Join("|", fila.Cells("prenda").Value, fila.Cells("talla").Value, fila.Cells("importe").Value, fila.Cells("estado").Value))
        ' Selecting the row makes the receipt and the return act on this delivery.
        grid.CurrentCell = fila.Cells("prenda")
        Dim documento = ""
        Assert.Equal(1, HojasDeLaVistaPrevia(Sub() Pulsar(f, "btnComprobante"), documento))
        Assert.Equal("Uniforme - Emp U-1", documento)
        Pulsar(f, "btnDevolver")
        Assert.Equal("DEVUELTO", BaseDePrueba.Ejecutar("SELECT estado FROM rh_uniforme_entregas WHERE id_empleado_real=@p0", emp))
        ' The row is found again after the return before the next action.
        grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("empleado").Value) = "Emp U-1").Cells("prenda")
        ' A returned delivery counts as closed and cannot be reported lost.
        Assert.Equal({"Esa entrega ya estaba cerrada."}, Dialogos.Capturar(Sub() Pulsar(f, "btnPerdido")))
        f.Close()
    End Sub

    <Fact>
    Public Sub MinutaImpresaParaFirmaYConSuEscaneo()
        Dim emp = Empleado("M-1")
        Dim f As New rhMinutas()
        f.Show()
        Llamar(f, "AsignarEmpleadoDesdeBusqueda", emp)
        Privado(Of TextBox)(f, "txtAsunto").Text = "Llegadas tarde"
        Privado(Of DateTimePicker)(f, "dtpFecha").Value = New Date(2026, 5, 4)
        Privado(Of CheckBox)(f, "chkCompromiso").Checked = True
        Privado(Of DateTimePicker)(f, "dtpCompromiso").Value = New Date(2026, 5, 1)
        ' A commitment on 1 May comes before the 4 May meeting, so the save is refused.
        Assert.Equal({"La fecha de compromiso no puede ser anterior a la de la reunión."}, Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        Privado(Of DateTimePicker)(f, "dtpCompromiso").Value = New Date(2026, 5, 11)
        Dim documento = ""
        Assert.True(HojasDeLaVistaPrevia(Sub() Pulsar(f, "btnImprimir"), documento) >= 1)
        Assert.Equal("MINUTA DE REUNION - Emp M-1", documento)
        Dim escaneo = IO.Path.Combine(IO.Path.GetTempPath(), "minuta_firmada.png")
        ' Writes seven bytes, which later shows as archivo_bytes 7.
        IO.File.WriteAllBytes(escaneo, {137, 80, 78, 71, 1, 2, 3})
        ' Archivo(escaneo) answers the file dialog with that path, and attaching the file is
        ' expected to tick chkFirmada.
        Dialogos.Capturar(Sub() Pulsar(f, "btnAdjuntar"), dialogo:=Archivo(escaneo))
        Assert.True(Privado(Of CheckBox)(f, "chkFirmada").Checked)
        Assert.Empty(Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        Assert.Equal("Llegadas tarde|1|minuta_firmada.png|7|2026-05-11", BaseDePrueba.Ejecutar("SELECT CONCAT(asunto,'|',firmada,'|',archivo_nombre,'|',archivo_bytes,'|',compromiso_fecha) FROM rh_minutas WHERE id_empleado_real=@p0", emp))
        f.Close()
    End Sub

    <Fact>
    Public Sub PreguntaDelPuestoYEntrevistaConSuHojaFirmada()
        BaseDePrueba.Ejecutar("INSERT INTO puestos_empleado (descripcion, activo) VALUES ('Almacenista', 1)")
        Dim puesto = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM puestos_empleado"))
        Dim b As New rhBancoPreguntas()
        b.Show()
        Privado(Of TextBox)(b, "txtTexto").Text = "¿Ha manejado montacargas?"
        Dim puestos = Privado(Of CheckedListBox)(b, "clbPuestos")
        ' Finds the "Almacenista" item by its text and checks it, linking the question to that
        ' position.
        puestos.SetItemChecked(puestos.Items.Cast(Of Object)().ToList().FindIndex(Function(i) i.ToString() = "Almacenista"), True)
        Assert.Empty(Dialogos.Capturar(Sub() Pulsar(b, "btnGuardar")))
        ' COUNT(*) comes back as a Long, hence 1L.
        Assert.Equal(1L, BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM rh_puesto_pregunta pp JOIN rh_preguntas q ON q.id=pp.id_pregunta WHERE pp.id_puesto=@p0 AND q.texto='¿Ha manejado montacargas?'", puesto))
        b.Close()

        BaseDePrueba.Ejecutar("INSERT INTO rh_vacantes (id_puesto, plazas, fecha_apertura, estado, activo) VALUES (@p0, 1, '2026-04-01', 'ABIERTA', 1)", puesto)
        Dim vacante = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM rh_vacantes"))
        Dim f As New rhEntrevista()
        f.Show()
        Privado(Of TextBox)(f, "txtCandidato").Text = "Luis Candidato"
        Privado(Of ComboBox)(f, "cboVacante").SelectedValue = vacante
        Dim documento = ""
        ' Printing the interview is what creates its rh_entrevistas row, with the position taken
        ' from the chosen vacancy.
        Assert.True(HojasDeLaVistaPrevia(Sub() Pulsar(f, "btnImprimir"), documento) >= 1)
        Assert.Equal(puesto, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id_puesto FROM rh_entrevistas WHERE candidato='Luis Candidato'")))
        Dim hoja = IO.Path.Combine(IO.Path.GetTempPath(), "entrevista_firmada.pdf")
        ' Thirteen ASCII characters give the 13 bytes asserted below.
        IO.File.WriteAllText(hoja, "%PDF-1.4 hoja")
        Dialogos.Capturar(Sub() Pulsar(f, "btnDigitalizar"), dialogo:=Archivo(hoja))
        Assert.Equal("entrevista_firmada.pdf|13", BaseDePrueba.Ejecutar("SELECT CONCAT(archivo_nombre,'|',archivo_bytes) FROM rh_entrevistas WHERE candidato='Luis Candidato'"))
        f.Close()
    End Sub
End Class
