Imports System.Runtime.CompilerServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base de datos de pruebas (checador_pruebas en el MariaDB local): se crea una vez por corrida
''' con la primera instalacion del propio programa, y las pruebas la usan en orden.
''' </summary>
Public Class BaseDePrueba
    Public Const Nombre As String = "checador_pruebas"

    Public Sub New()
        Dim datos As New modConexionesGuardadas.DatosConexion With {
            .Nombre = "Pruebas", .Servidor = "127.0.0.1", .Puerto = "3306", .Usuario = "root", .Clave = "CHANGE_ME", .BaseDatos = Nombre}
        ' La ventana de acceso toma la conexion activa del archivo de conexiones guardadas.
        Dim carpeta = IO.Path.Combine(IO.Path.GetTempPath(), "checador_pruebas_conexiones")
        modConexionesGuardadas.RutaArchivo = IO.Path.Combine(carpeta, "conexiones.json")
        modConexionesGuardadas.RutaEspejo = IO.Path.Combine(carpeta, "cadena.var")
        Dim cfg As New modConexionesGuardadas.ConfiguracionConexiones With {.Activa = datos.Nombre}
        cfg.Conexiones.Add(datos)
        modConexionesGuardadas.Guardar(cfg)
        variables.AplicarConexion(datos)
        Sesion.AccesoTodasSucursales = True
        Using cn As New MySqlConnection(New MySqlConnectionStringBuilder(variables.ObtenerCadenaConexion()) With {.Database = ""}.ConnectionString)
            cn.Open()
            Call New MySqlCommand("DROP DATABASE IF EXISTS " & Nombre, cn).ExecuteNonQuery()
        End Using
        Assert.True(modAdminSistema.EjecutarInicializarPrimeraInstalacion("EMPRESARIAL", 0, 0, True, True, True))
    End Sub

    ''' <summary>Ejecuta SQL en la base de pruebas y devuelve el primer valor.</summary>
    Public Shared Function Ejecutar(sql As String, ParamArray valores() As Object) As Object
        Using cn = Abrir()
            Using cmd As New MySqlCommand(sql, cn)
                For i = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, valores(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Shared Function Abrir() As MySqlConnection
        Dim cn = variables.ObtenerConexion()
        cn.Open()
        Return cn
    End Function
End Class

<CollectionDefinition("bd")>
Public Class ColeccionBd
    Implements ICollectionFixture(Of BaseDePrueba)
End Class
