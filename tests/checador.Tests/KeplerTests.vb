Imports System.Diagnostics

''' <summary>Bono de cajeras contra la base de Kepler de stubs/kepler (PostgreSQL local).</summary>
<Collection("bd")>
Public Class KeplerTests
    ''' <summary>
    ''' Loads the Kepler sample data into local PostgreSQL, checks the weekly cashier bonus for two
    ''' cashiers, then sends one cashier's bonus to payroll.
    ''' </summary>
    <Fact>
    Public Sub BonoDeLaSemanaYEnvioANomina()
        ' Base de Kepler limpia con los datos de muestra (stubs/kepler/datos.sql).
        Dim carga = Process.Start(New ProcessStartInfo("bash", "../../../../../stubs/kepler/iniciar.sh con-datos") With {.UseShellExecute = False})
        ' The script path is relative to the test's working directory; a non-zero exit means the
        ' sample base was not loaded, so the rest would test nothing.
        carga.WaitForExit()
        Assert.Equal(0, carga.ExitCode)
        Dim c As New modKepler.ConexionKepler With {.Servidor = "127.0.0.1", .Puerto = "5432", .BaseDatos = "kepler", .Usuario = "kepler", .Clave = "kepler"}
        Dim msg As String = ""
        ' Probar reports failure through msg, which becomes the assert message.
        Assert.True(modKepler.Probar(c, msg), msg)

        Dim inf = modKepler.ConsultarBono(c, New Date(2026, 3, 7), New Date(2026, 3, 13), "S1", "")
        Dim fila = Function(cajera As String) inf.Resumen.AsEnumerable().Single(Function(r) r("cajera").ToString() = cajera)
        Dim ana = fila("C1"), luis = fila("C2")
        ' Cashier C1 has 5 days and bonuses 150 + 100 + 100 = 350 with nothing to deduct; C2 gets
        ' only bono_devoluciones 150, has 60 to deduct and shows its reason.
        Assert.Equal("5|150|100|100|350|0|Completo", String.Join("|", New String() {"dias", "bono_devoluciones", "bono_falsob", "bono_partidas", "total", "descontar"}.Select(Function(k) CDec(ana(k)).ToString("0"))) & "|" & ana("porque").ToString())
        Assert.Equal("150|0|0|150|60|Faltante - Partidas", String.Join("|", New String() {"bono_devoluciones", "bono_falsob", "bono_partidas", "total", "descontar"}.Select(Function(k) CDec(luis(k)).ToString("0"))) & "|" & luis("porque").ToString())
        Assert.Equal(10, inf.Detalle.Rows.Count)

        ' Aplicar a la nomina: capturas para la empleada ligada.
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, activo) VALUES ('Ana Kepler', 1)")
        Dim emp = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM empleadosreal"))
        Dim bono = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT id FROM conceptos_nomina WHERE nombre='Partidas'"))
        Using cn = BaseDePrueba.Abrir()
            modKepler.GuardarVinculoCajero(cn, "C1", "ANA PEREZ", emp)
            modKepler.GuardarVinculoConcepto(cn, "bono_partidas", bono)
            ' Only C1 is sent, so exactly one capture is created; its value is C1's bono_partidas
            ' of 100, stored under the Partidas concept linked above.
            Dim envio = modKepler.EnviarANomina(cn, inf.Resumen, {"C1"}, New Date(2026, 3, 7), New Date(2026, 3, 13))
            Assert.Equal(1, envio.Nuevas)
        End Using
        Assert.Equal(100D, Convert.ToDecimal(BaseDePrueba.Ejecutar("SELECT valor FROM prenomina_capturas WHERE id_empleado_real=@p0 AND id_concepto_nomina=@p1", emp, bono)))
    End Sub
End Class
