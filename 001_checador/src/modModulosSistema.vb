Imports MySql.Data.MySqlClient

''' <summary>
''' Modulos del sistema que se compran por separado sobre la plataforma base.
''' La pareja "licencia + interruptor" permite vender modulos a la medida:
''' solo un modulo licenciado puede encenderse.
''' </summary>
Public Module modModulosSistema

    ''' <summary>Definicion de un modulo: llave de licencia e interruptor.</summary>
    Public Class DefinicionModulo
        Public Property Clave As String
        Public Property Nombre As String
        Public Property ColumnaLicencia As String
        Public Property ColumnaInterruptor As String
        Public Property Descripcion As String
    End Class

    ''' <summary>Catalogo canonico de modulos vendibles. Agregar aqui un modulo nuevo.</summary>
    Public Function Modulos() As List(Of DefinicionModulo)
        ' A new list is built on each call, so callers cannot alter the catalog. Both column names
        ' are placed directly into SQL text and must exist in empresa_configuracion.
        Return New List(Of DefinicionModulo) From {
            New DefinicionModulo With {
                .Clave = "movil", .Nombre = "Movil", .ColumnaLicencia = "permite_movil",
                .ColumnaInterruptor = "modulo_movil_activo",
                .Descripcion = "App movil de campo: checadas con GPS y foto, prealtas de empleado y su revision."},
            New DefinicionModulo With {
                .Clave = "fiscal", .Nombre = "Fiscal", .ColumnaLicencia = "permite_fiscal",
                .ColumnaInterruptor = "modulo_fiscal_activo",
                .Descripcion = "Timbrado del CFDI de nomina via Facturama, con sus catalogos del SAT."},
            New DefinicionModulo With {
                .Clave = "rh", .Nombre = "Recursos Humanos", .ColumnaLicencia = "permite_rh",
                .ColumnaInterruptor = "modulo_rh_activo",
                .Descripcion = "Expediente digital, turnos y jornadas, vacaciones de ley, creditos y autorizaciones."}
        }
    End Function

    Public Function Definicion(clave As String) As DefinicionModulo
        ' Match is case-insensitive; an unknown key gives Nothing.
        Return Modulos().FirstOrDefault(Function(m) String.Equals(m.Clave, clave, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Lo que el superadmin promete en el contrato (columna permite_*). Fail-closed.</summary>
    Public Function Licenciado(cn As MySqlConnection, clave As String) As Boolean
        Dim def = Definicion(clave)
        If def Is Nothing Then Return False
        Try
            ' The column name comes only from the catalog, since unknown keys already returned
            ' above. A NULL value, a missing row or any error counts as unlicensed.
            Using cmd As New MySqlCommand($"SELECT IFNULL({def.ColumnaLicencia},0) FROM empresa_configuracion WHERE id=1", cn)
                Dim v = cmd.ExecuteScalar()
                Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToInt32(v) = 1
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Lo que la empresa tiene prendido. Fail-open.</summary>
    Public Function Encendido(cn As MySqlConnection, clave As String) As Boolean
        Dim def = Definicion(clave)
        If def Is Nothing Then Return False
        Try
            ' Fail-open: a NULL switch, a missing row or any error counts as on. Disponible still
            ' requires a license, so this only affects licensed modules.
            Using cmd As New MySqlCommand($"SELECT IFNULL({def.ColumnaInterruptor},1) FROM empresa_configuracion WHERE id=1", cn)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Return True
                Return Convert.ToInt32(v) = 1
            End Using
        Catch
            Return True
        End Try
    End Function

    ''' <summary>El modulo existe para operar AHORA. Es el filtro de todo acceso funcional.</summary>
    Public Function Disponible(cn As MySqlConnection, clave As String) As Boolean
        ' AndAlso skips the switch query when the module is unlicensed.
        Return Licenciado(cn, clave) AndAlso Encendido(cn, clave)
    End Function

    ''' <summary>Conveniencia que abre su propia conexion.</summary>
    Public Function Disponible(clave As String) As Boolean
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                EmpresaConfiguracion.AsegurarEstructura(cn)
                Return Disponible(cn, clave)
            End Using
        Catch
            ' Any exception, including a failed connection, counts as unavailable.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prende o apaga los interruptores de los modulos LICENCIADOS. Se niega a
    ''' encender uno no licenciado (integridad del negocio). Registra estado y
    ''' quien lo cambio.
    ''' </summary>
    Public Sub GuardarInterruptores(cn As MySqlConnection, estados As Dictionary(Of String, Boolean), usuario As String)
        EmpresaConfiguracion.AsegurarEstructura(cn)
        For Each kv In estados
            Dim def = Definicion(kv.Key)
            ' Unknown keys are skipped silently.
            If def Is Nothing Then Continue For
            Using cmd As New MySqlCommand(
                $"UPDATE empresa_configuracion SET {def.ColumnaInterruptor} = @v, updated_at = NOW(), updated_by = @u " &
                $"WHERE id = 1 AND IFNULL({def.ColumnaLicencia},0) = 1", cn)
                cmd.Parameters.AddWithValue("@v", If(kv.Value, 1, 0))
                cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Unlike Disponible, errors here reach the caller.
    ''' </summary>
    Public Sub GuardarInterruptores(estados As Dictionary(Of String, Boolean), usuario As String)
        Using cn As MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            GuardarInterruptores(cn, estados, usuario)
        End Using
    End Sub
End Module
