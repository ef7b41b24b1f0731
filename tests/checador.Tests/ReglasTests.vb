Imports System.IO

''' <summary>Reglas que no necesitan base de datos.</summary>
<Collection("bd")>
Public Class ReglasTests
    <Fact>
    Public Sub ColoresDelTemaEnHexadecimal()
        ' Lowercase hex input is accepted, and the conversion back to text uses uppercase with a
        ' leading "#".
        Assert.Equal("#172A4A", TemaVisual.ColorAHex(TemaVisual.HexAColor("#172a4a")))
        ' The "#" is optional, and the colour comes out fully opaque (alpha 255).
        Assert.Equal(Color.FromArgb(255, 0, 185, 140).ToArgb(), TemaVisual.HexAColor("00B98C").ToArgb())
        ' A non-hex digit and a string of the wrong length both raise FormatException.
        Assert.Throws(Of FormatException)(Function() TemaVisual.HexAColor("#12345G"))
        Assert.Throws(Of FormatException)(Function() TemaVisual.HexAColor("#1234"))
    End Sub

    <Fact>
    Public Sub FestivosDeLeySegunElAnio()
        ' FechasDeLey gives records with a Fecha property, and only the dates are compared.
        Dim f2024 = modDiasFestivos.FechasDeLey(2024).Select(Function(x) x.Fecha).ToList()
        Assert.Contains(New Date(2024, 2, 5), f2024)      ' primer lunes de febrero
        Assert.Contains(New Date(2024, 10, 1), f2024)     ' transmision del Ejecutivo (2024 mod 6 = 2)
        ' The same date is not a holiday in 2025.
        Assert.DoesNotContain(New Date(2025, 10, 1), modDiasFestivos.FechasDeLey(2025).Select(Function(x) x.Fecha))
    End Sub

    <Fact>
    Public Sub MarcasDelDiaEntradaComidaYSalida()
        Dim cfg As New modMarcasDelDia.ConfigJornada With {.LimiteLlegada = New TimeSpan(8, 10, 0), .EntradaValidaMin = 30, .ValidaComida = True}
        ' The 8:05 and 8:06 marks both fall before the 8:10 limit, and the entry is the first of
        ' them. The 14:00 and 14:40 marks form a 40-minute meal break.
        Dim dia = modMarcasDelDia.ClasificarDia({New TimeSpan(8, 5, 0), New TimeSpan(8, 6, 0), New TimeSpan(14, 0, 0), New TimeSpan(14, 40, 0), New TimeSpan(18, 0, 0)}, cfg)
        Assert.True(dia.Marcas.JornadaMedible)
        Assert.Equal(New TimeSpan(8, 5, 0), dia.Marcas.Entrada)
        Assert.True(dia.TieneComida)
        Assert.Equal(40, dia.ComidaMinutos)
        ' Una sola marca tardia no es entrada.
        Assert.False(modMarcasDelDia.ClasificarDia({New TimeSpan(11, 0, 0)}, cfg).Marcas.TieneEntrada)
    End Sub

    <Fact>
    Public Sub ConexionesGuardadasIdaYVuelta()
        ' Each run writes into its own temporary folder named with a new GUID.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "conexiones_" & Guid.NewGuid().ToString("N"))
        ' The original paths are saved and restored in Finally, so later tests use the normal
        ' files even if this one fails.
        Dim antes = (modConexionesGuardadas.RutaArchivo, modConexionesGuardadas.RutaEspejo)
        Try
            modConexionesGuardadas.RutaArchivo = Path.Combine(carpeta, "conexiones.json")
            modConexionesGuardadas.RutaEspejo = Path.Combine(carpeta, "cadena.var")
            Dim cfg As New modConexionesGuardadas.ConfiguracionConexiones With {.Activa = "Sucursal 2"}
            cfg.Conexiones.Add(New modConexionesGuardadas.DatosConexion With {.Nombre = "Local", .Clave = "x"})
            ' The password contains a double quote, to check that it survives saving and loading
            ' unchanged.
            cfg.Conexiones.Add(New modConexionesGuardadas.DatosConexion With {.Nombre = "Sucursal 2", .Servidor = "10.0.0.9", .Clave = "p""q", .BaseDatos = "nomina"})
            modConexionesGuardadas.Guardar(cfg)
            Dim leida = modConexionesGuardadas.Cargar()
            Assert.Equal(2, leida.Conexiones.Count)
            Assert.Equal("p""q", leida.ObtenerActiva().Clave)
            Assert.Equal("nomina", leida.ObtenerActiva().BaseDatos)
            ' Guardar also writes the mirror file, and LeerLegado reads the active connection's
            ' server from it.
            Assert.Equal("10.0.0.9", modConexionesGuardadas.LeerLegado(File.ReadAllText(modConexionesGuardadas.RutaEspejo)).Servidor)
        Finally
            modConexionesGuardadas.RutaArchivo = antes.Item1 : modConexionesGuardadas.RutaEspejo = antes.Item2
        End Try
    End Sub
End Class
