Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>CFDI de nomina: el PDF que se arma del XML timbrado, bajo Mono.</summary>
<Collection("bd")>
Public Class FiscalTests
    ''' <summary>
    ''' Builds a minimal stamped payroll CFDI by hand and checks that the PDF generator turns it
    ''' into a real PDF whose text carries the stamp's UUID.
    ''' </summary>
    <Fact>
    Public Sub PdfDelCfdiLlevaElUuid()
        Const uuid As String = "1A2B3C4D-0000-4000-8000-ABCDEF012345"
        ' The amounts agree with each other: SubTotal 3500 minus Descuento 120 gives Total 3380,
        ' matching the single 3500 perception and the 120 deduction. The UUID sits in the
        ' TimbreFiscalDigital node inside Complemento, and it is the value the last assert looks
        ' for in the PDF text.
        Dim xml = "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/4"" xmlns:nomina12=""http://www.sat.gob.mx/nomina12"" xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" " &
                  "Serie=""N"" Folio=""7"" Fecha=""2026-03-13T10:00:00"" SubTotal=""3500.00"" Descuento=""120.00"" Total=""3380.00"" TipoDeComprobante=""N"" MetodoPago=""PUE"" LugarExpedicion=""37000"">" &
                  "<cfdi:Emisor Rfc=""EKU9003173C9"" Nombre=""EMPRESA PRUEBA"" RegimenFiscal=""601""/>" &
                  "<cfdi:Receptor Rfc=""XAXX010101000"" Nombre=""ANA RUIZ"" DomicilioFiscalReceptor=""37000"" RegimenFiscalReceptor=""605"" UsoCFDI=""CN01""/>" &
                  "<cfdi:Complemento><nomina12:Nomina FechaPago=""2026-03-13"" FechaInicialPago=""2026-03-07"" FechaFinalPago=""2026-03-13"" NumDiasPagados=""7"">" &
                  "<nomina12:Emisor RegistroPatronal=""A1234567890""/><nomina12:Receptor Curp=""XEXX010101HNEXXXA4"" NumEmpleado=""15"" PeriodicidadPago=""02""/>" &
                  "<nomina12:Percepciones><nomina12:Percepcion Clave=""001"" Concepto=""Sueldo"" ImporteGravado=""3500.00"" ImporteExento=""0.00""/></nomina12:Percepciones>" &
                  "<nomina12:Deducciones><nomina12:Deduccion Clave=""002"" Concepto=""ISR"" Importe=""120.00""/></nomina12:Deducciones></nomina12:Nomina>" &
                  "<tfd:TimbreFiscalDigital UUID=""" & uuid & """ FechaTimbrado=""2026-03-13T10:00:05"" RfcProvCertif=""FIN1203015JA"" SelloCFD=""QUJDREVGR0g="" NoCertificadoSAT=""30001000000500003456"" SelloSAT=""U0FU""/>" &
                  "</cfdi:Complemento></cfdi:Comprobante>"
        Dim pdf As Byte()
        Using cn = BaseDePrueba.Abrir()
            ' The generator takes an open connection as well as the XML string; the Using closes
            ' that connection once the bytes are in hand.
            pdf = modGenerarPdfCfdiNomina.GenerarPdfCfdiNomina(cn, xml)
        End Using
        ' Every PDF file starts with the bytes %PDF, so this confirms the output is a PDF before
        ' its text is searched.
        Assert.Equal("%PDF", Encoding.ASCII.GetString(pdf, 0, 4))
        ' The UUID is searched for in the decompressed stream text, because page content in a PDF
        ' is usually Flate-compressed and would not show up in the raw bytes.
        Assert.Contains(uuid, TextoDelPdf(pdf))
    End Sub

    ''' <summary>El texto de los flujos del PDF, descomprimidos cuando vienen con FlateDecode.</summary>
    Private Shared Function TextoDelPdf(pdf As Byte()) As String
        ' ISO-8859-1 maps every byte to exactly one char, so any index in crudo is also the byte
        ' offset in pdf; the MemoryStream slice below depends on that.
        Dim crudo = Encoding.GetEncoding("ISO-8859-1").GetString(pdf)
        ' The builder starts with the raw text, so uncompressed streams and plain objects are
        ' searchable too; decompressed streams are appended after it.
        Dim sb As New StringBuilder(crudo)
        Dim i = crudo.IndexOf("stream" & vbLf)
        While i >= 0
            ' Skips the 6 characters of stream plus the line feed; for a keyword at offset 100,
            ' the data starts at 107.
            Dim ini = i + 7
            If crudo(i + 6) = vbCr Then ini += 1
            ' fin is the offset of the endstream keyword that closes this stream's data.
            Dim fin = crudo.IndexOf("endstream", ini)
            ' Streams that are not deflate data can make the decompressor throw; they are skipped,
            ' and their text is already in the builder from the raw copy.
            Try
                ' A FlateDecode stream begins with a 2-byte zlib header, which DeflateStream does
                ' not read, so the slice starts 2 bytes in and is 2 bytes shorter. With data at
                ' 107 and endstream at 500, it reads 391 bytes starting at 109.
                Using ms As New MemoryStream(pdf, ini + 2, fin - ini - 2), z As New DeflateStream(ms, CompressionMode.Decompress), r As New StreamReader(z, Encoding.GetEncoding("ISO-8859-1"))
                    sb.Append(r.ReadToEnd())
                End Using
            Catch
            End Try
            ' The search resumes after the 9 characters of endstream, so each stream is visited
            ' once; the loop ends when no further stream keyword follows.
            i = crudo.IndexOf("stream" & vbLf, fin + 9)
        End While
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Runs a local portal that serves tablas-fiscales.json from a fresh temp folder and points the
    ''' program at it through CHECADOR_URL_PORTAL.
    ''' </summary>
    <Fact>
    Public Sub TablasOficialesDelPortalYSuHuella()
        Dim carpeta = Path.Combine(Path.GetTempPath(), "portal_" & Guid.NewGuid().ToString("N"))
        ' The portal is given only the SHA-256 of the support key, computed by the program's own
        ' CifrarSHA256; the superadmin checks at the end are made against it.
        Dim portal As New Servicios.Portal(18554, carpeta, variables.CifrarSHA256("clave-soporte"))
        portal.Iniciar()
        Environment.SetEnvironmentVariable("CHECADOR_URL_PORTAL", portal.Base)
        Try
            ' One minimum-salary row with a far-future start date, so the queries below can pick
            ' out exactly this row by its date.
            Dim items = "[{""tabla"":""salario_minimo"",""vigente_desde"":""2090-01-01"",""fuente"":""prueba"",""contenido"":{""valor_diario"":999.5}}]"
            ' This copy carries a sha256 field that does not match the items, so Actualizar must
            ' refuse it: its message mentions the huella and no row with that date is stored.
            File.WriteAllText(Path.Combine(carpeta, "tablas-fiscales.json"), "{""sha256"":""" & New String("a"c, 64) & """,""items"":" & items & "}")
            Dim malo = modTablasFiscalesPortal.Actualizar()
            Assert.Contains("huella", malo.Mensaje)
            Assert.Equal(0, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM nomina_fiscal_salario_minimo WHERE vigente_desde='2090-01-01'")))
            ' Without a sha256 field the same items are accepted. The first update adds 1 row with
            ' valor_diario 999.5, and a second update of the same file adds 0, so repeated updates
            ' do not duplicate rows.
            File.WriteAllText(Path.Combine(carpeta, "tablas-fiscales.json"), "{""items"":" & items & "}")
            Assert.Equal(1, modTablasFiscalesPortal.Actualizar().Agregadas)
            Assert.Equal(999.5D, Convert.ToDecimal(BaseDePrueba.Ejecutar("SELECT valor_diario FROM nomina_fiscal_salario_minimo WHERE vigente_desde='2090-01-01'")))
            Assert.Equal(0, modTablasFiscalesPortal.Actualizar().Agregadas)
            ' Verificacion del superadmin contra el portal.
            Assert.True(modSuperadmin.ValidarSuperadminContraPortal(variables.CifrarSHA256("clave-soporte")))
            Assert.False(modSuperadmin.ValidarSuperadminContraPortal(variables.CifrarSHA256("otra")))
        Finally
            ' Cleared and stopped in Finally, so a failed assert does not leave later tests
            ' pointed at a stopped portal.
            Environment.SetEnvironmentVariable("CHECADOR_URL_PORTAL", Nothing)
            portal.Detener()
        End Try
    End Sub
    ''' <summary>
    ''' Stamps payroll receipts of a closed pre-payroll through a local PAC service, then checks the
    ''' stored PDF and XML, the viewer screen, a refused login and a branch with its own issuer.
    ''' </summary>
    <Fact>
    Public Sub TimbradoDeUnaNominaCerradaYRechazo()
        Dim carpeta = Path.Combine(Path.GetTempPath(), "pac_" & Guid.NewGuid().ToString("N"))
        Dim pac As New Servicios.Pac(18555, "usuario-pac", "secreto", carpeta)
        pac.Iniciar()
        Environment.SetEnvironmentVariable("CHECADOR_URL_PAC", pac.Base)
        Try
            ' Clearing es_default on every existing config leaves the row inserted next as the
            ' only default; its PAC user and password are the ones given to the local PAC.
            BaseDePrueba.Ejecutar("UPDATE nomina_fiscal_config SET es_default=0")
            BaseDePrueba.Ejecutar("INSERT INTO nomina_fiscal_config (es_default, rfc_emisor, nombre_emisor, regimen_fiscal_emisor, codigo_postal_expedicion, serie, facturama_usuario, facturama_password, activo) " &
                                  "VALUES (1, 'EKU9003173C9', 'EMPRESA PRUEBA', '601', '37000', 'N', 'usuario-pac', 'secreto', 1)")
            ' Empleados dados de alta en su pantalla, con fecha de ingreso, RFC, CURP y NSS.
            Dim alta = Function(nombre As String, numero As String)
                           ' Each employee is saved through the catalogue screen itself, so the
                           ' screen's save path is exercised; Guardar returns the new id, which
                           ' the fiscal rows below need.
                           Dim f As New catEmpleadosReal(Nothing)
                           f.Show()
                           For Each v In {("nombre", CObj(nombre)), ("apellido", "Timbre"), ("numero_empleado", numero), ("fecha_ingreso", New Date(2024, 1, 1)),
                                          ("RFC", "XAXX010101000"), ("CURP", "XEXX010101MNEXXXA8"), ("NSS", "12345678901")}
                               f.Poner(f.Campos.First(Function(c) c.Columna = v.Item1), v.Item2)
                           Next
                           Dim id = f.Guardar()
                           f.Close()
                           ' Fiscal data for the receipt: postal code and state, plus an SBC of
                           ' 550 in effect from the same date as the hiring date.
                           BaseDePrueba.Ejecutar("INSERT INTO nomina_fiscal_empleados (id_empleado_real, codigo_postal, entidad_federativa) VALUES (@p0, '37000', 'GUA')", id)
                           BaseDePrueba.Ejecutar("INSERT INTO nomina_fiscal_sbc_historico (id_empleado_real, sbc, vigente_desde) VALUES (@p0, 550, '2024-01-01')", id)
                           Return id
                       End Function
            Dim emp = alta("Rosa", "77"), conFalta = alta("Beto", "78")
            ' The pre-payroll is saved as CERRADA. MAX(id) finds it because the assembly disables
            ' test parallelization, so no other test inserts at the same time.
            BaseDePrueba.Ejecutar("INSERT INTO prenominas (id_periodo, id_sucursal, fecha_inicio, fecha_fin, estado) VALUES (1, 0, '2026-03-07', '2026-03-13', 'CERRADA')")
            Dim pre = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM prenominas"))
            ' Rosa gana 300 diarios los 7 dias; Beto falto un dia.
            BaseDePrueba.Ejecutar("INSERT INTO prenomina_detalle (id_prenomina, id_empleado_real, empleado, tipo_pago, sueldo_base, dias_trabajados, neto) VALUES (@p0, @p1, 'Rosa Timbre', 'SEMANAL', 2100, 7, 2100), (@p0, @p2, 'Beto Timbre', 'SEMANAL', 3500, 6, 3000)", pre, emp, conFalta)
            ' The absent employee's 3500 base minus this 500 absence deduction gives the 3000 net
            ' stored above; the full-week employee has no concept rows.
            BaseDePrueba.Ejecutar("INSERT INTO prenomina_detalle_conceptos (id_prenomina, id_empleado_real, id_concepto_nomina, concepto, tipo, origen, importe) VALUES (@p0, @p1, 0, 'Descuento por faltas', 'DEDUCCION', 'ASISTENCIA', 500)", pre, conFalta)
            Using cn = BaseDePrueba.Abrir()
                ' Con su fecha de ingreso, Rosa tiene periodos de vacaciones de ley.
                modRhVacacionesLey.SembrarEsquemaLey(cn)
                modRhVacacionesLey.GenerarPeriodos(cn, 0, New Date(2026, 3, 13))
                Assert.True(Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT COUNT(*) FROM rh_vacacion_periodos WHERE id_empleado_real=@p0", emp)) > 0)
                ' The employee with the deduction is stamped first and must succeed too; the
                ' full-week employee stamped next is the one whose rows the rest of the test
                ' reads.
                Dim faltas = modFacturamaTimbres.TimbrarYGuardar(cn, pre, conFalta, "prueba")
                Assert.True(faltas.Exitoso, faltas.MensajeError)
                Dim r = modFacturamaTimbres.TimbrarYGuardar(cn, pre, emp, "prueba")
                Assert.True(r.Exitoso, r.MensajeError)
                ' The UUID comes from the TIMBRADO row of this pre-payroll and employee, and the
                ' PDF and XML are read back by that UUID, so both must carry it.
                Dim uuid = BaseDePrueba.Ejecutar("SELECT uuid FROM nomina_fiscal_timbres WHERE id_prenomina=@p0 AND id_empleado_real=@p1 AND estado='TIMBRADO'", pre, emp).ToString()
                Dim pdf = DirectCast(BaseDePrueba.Ejecutar("SELECT pdf FROM nomina_fiscal_timbres WHERE uuid=@p0", uuid), Byte())
                Dim xml = BaseDePrueba.Ejecutar("SELECT xml FROM nomina_fiscal_timbres WHERE uuid=@p0", uuid).ToString()
                Assert.Contains(uuid, TextoDelPdf(pdf))
                Assert.Contains(uuid, xml)
                ' Salario minimo: el subsidio causado va en el XML y en el PDF.
                Assert.Contains("SubsidioCausado=""123.34""", xml)
                Assert.Contains("123.34", TextoDelPdf(pdf))
                ' Ver XML / Ver PDF: el archivo queda en la carpeta temporal y, si no hay con que abrirlo, se avisa.
                Dim estado As New estadoTimbresFiscal()
                estado.Show()
                Dim timbres = Privado(Of DataGridView)(estado, "dgvTimbres")
                Dim idTimbre = BaseDePrueba.Ejecutar("SELECT id FROM nomina_fiscal_timbres WHERE uuid=@p0", uuid)
                ' Selects the grid row of this stamp by its id, so the view buttons act on it.
                timbres.CurrentCell = timbres.Rows.Cast(Of DataGridViewRow)().First(Function(f) Convert.ToInt64(f.Cells("id").Value) = Convert.ToInt64(idTimbre)).Cells("id")
                For Each ver In {"btnVerXml", "btnVerPdf"}
                    ' Capturar answers any message box the click opens. The only notice allowed is
                    ' the cannot-open one, and no message at all also passes, since All holds on
                    ' an empty list.
                    Dim avisos = Dialogos.Capturar(Sub() Pulsar(estado, ver))
                    Assert.True(avisos.All(Function(m) m.StartsWith("No fue posible abrir el archivo: ")), String.Join("|", avisos))
                Next
                estado.Close()
                ' The PDF is written to the temp folder as cfdi_ plus the stamp id, whether or not
                ' a viewer could open it.
                Assert.True(File.Exists(Path.Combine(Path.GetTempPath(), "cfdi_" & idTimbre.ToString() & ".pdf")))

                ' With a wrong password on the default issuer, the stamp fails and an ERROR row is
                ' stored; the newest one must mention 401, the HTTP status for refused
                ' credentials.
                BaseDePrueba.Ejecutar("UPDATE nomina_fiscal_config SET facturama_password='otra' WHERE rfc_emisor='EKU9003173C9'")
                Assert.False(modFacturamaTimbres.TimbrarYGuardar(cn, pre, emp, "prueba").Exitoso)
                Assert.Contains("401", BaseDePrueba.Ejecutar("SELECT error_detalle FROM nomina_fiscal_timbres WHERE id_prenomina=@p0 AND estado='ERROR' ORDER BY id DESC LIMIT 1", pre).ToString())
                ' La sucursal con su propio emisor y su cuenta: se timbra y el XML se baja con esa misma cuenta.
                BaseDePrueba.Ejecutar("INSERT INTO nomina_fiscal_config (es_default, rfc_emisor, nombre_emisor, regimen_fiscal_emisor, codigo_postal_expedicion, serie, facturama_usuario, facturama_password, activo) " &
                                      "VALUES (0, 'XIA190128J61', 'EMPRESA SUCURSAL', '601', '37000', 'S', 'usuario-pac', 'secreto', 1)")
                ' Links branch 99 to the config just inserted (the highest id) and moves the
                ' pre-payroll to that branch.
                BaseDePrueba.Ejecutar("INSERT INTO nomina_fiscal_emisor_sucursal (id_sucursal, id_config) SELECT 99, MAX(id) FROM nomina_fiscal_config")
                BaseDePrueba.Ejecutar("UPDATE prenominas SET id_sucursal=99 WHERE id=@p0", pre)
                ' This succeeds even though the default issuer still has the wrong password, which
                ' shows that the branch's own account is used; the newest TIMBRADO XML carries the
                ' branch series S.
                Dim porSucursal = modFacturamaTimbres.TimbrarYGuardar(cn, pre, emp, "prueba")
                Assert.True(porSucursal.Exitoso, porSucursal.MensajeError)
                Assert.Contains("Serie=""S""", BaseDePrueba.Ejecutar("SELECT IFNULL(xml,'') FROM nomina_fiscal_timbres WHERE id_prenomina=@p0 AND estado='TIMBRADO' ORDER BY id DESC LIMIT 1", pre).ToString())
            End Using
        Finally
            ' Same cleanup as in the portal test: the variable is cleared and the service stopped
            ' even when an assert fails.
            Environment.SetEnvironmentVariable("CHECADOR_URL_PAC", Nothing)
            pac.Detener()
        End Try
    End Sub
    ''' <summary>
    ''' Serves a pipe-separated catalogue file from a local service at the address in
    ''' CHECADOR_URL_SAT and checks how ActualizarDesdeSat stores it.
    ''' </summary>
    <Fact>
    Public Sub CatalogoDelSat()
        Dim datos = Path.GetTempFileName()
        ' Lines are catalogue|code|description. The asserts below expect c_TipoPercepcion and
        ' c_TipoDeduccion to be stored as PERCEPTIONS and DEDUCTIONS, code 2 to be padded to 002,
        ' and the accented text to be kept.
        File.WriteAllLines(datos, {"c_TipoPercepcion|1|Sueldos, Salarios Rayas y Jornales", "c_TipoPercepcion|2|Gratificación Anual (Aguinaldo)", "c_TipoDeduccion|2|ISR"})
        Dim sat As New Servicios.Sat(18556, datos)
        sat.Iniciar()
        Environment.SetEnvironmentVariable("CHECADOR_URL_SAT", sat.Base & "/catNomina.xls")
        Try
            Using cn = BaseDePrueba.Abrir()
                Dim r = modCatalogosSatNomina.ActualizarDesdeSat(cn)
                Assert.True(r.Exitoso, r.Mensaje)
            End Using
            Assert.Equal("Gratificación Anual (Aguinaldo)", BaseDePrueba.Ejecutar("SELECT descripcion FROM nomina_fiscal_catalogos WHERE catalogo='PERCEPTIONS' AND codigo='002'"))
            Assert.Equal("ISR", BaseDePrueba.Ejecutar("SELECT descripcion FROM nomina_fiscal_catalogos WHERE catalogo='DEDUCTIONS' AND codigo='002'"))
        Finally
            Environment.SetEnvironmentVariable("CHECADOR_URL_SAT", Nothing)
            sat.Detener()
        End Try
    End Sub
End Class
