Imports MySql.Data.MySqlClient

''' <summary>
''' Catalogo de los modulos opcionales y su apagado centralizado. El apagador es
''' doble: la licencia (columnas permite_* de empresa_configuracion) manda; las
''' columnas modulo_*_activo son el interruptor por cliente que se puede apagar sin
''' tocar la licencia.
''' </summary>
Public Module modModulosSistema

    ''' <summary>
    ''' ColumnaLicencia and ColumnaInterruptor are inserted straight into SQL text, so they must be
    ''' exact column names.
    ''' </summary>
    Public Class DefinicionModulo
        Public Property Clave As String
        Public Property Nombre As String
        Public Property ColumnaLicencia As String
        Public Property ColumnaInterruptor As String
        Public Property Descripcion As String
    End Class

    ''' <summary>
    ''' A new list is built on every call, so changes to the returned objects are not kept.
    ''' </summary>
    Public Function Modulos() As List(Of DefinicionModulo)
        Return New List(Of DefinicionModulo) From {
            New DefinicionModulo With {.Clave = "movil", .Nombre = "Movil",
             .ColumnaLicencia = "permite_movil", .ColumnaInterruptor = "modulo_movil_activo",
             .Descripcion = "App movil de campo: checadas con GPS y foto, prealtas de empleado y su revision."},
            New DefinicionModulo With {.Clave = "fiscal", .Nombre = "Fiscal",
             .ColumnaLicencia = "permite_fiscal", .ColumnaInterruptor = "modulo_fiscal_activo",
             .Descripcion = "Timbrado del CFDI de nomina via Facturama, con sus catalogos del SAT."},
            New DefinicionModulo With {.Clave = "rh", .Nombre = "Recursos Humanos",
             .ColumnaLicencia = "permite_rh", .ColumnaInterruptor = "modulo_rh_activo",
             .Descripcion = "Expediente digital, turnos y jornadas, vacaciones de ley, creditos y autorizaciones."}
        }
    End Function

    Public Function Definicion(ByVal clave As String) As DefinicionModulo
        ' The key is matched case-insensitively. An unknown key gives Nothing.
        Return Modulos().FirstOrDefault(Function(m) String.Equals(m.Clave, clave, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Licencia comercial del modulo (columnas permite_*).</summary>
    Public Function Licenciado(ByVal cn As MySqlConnection, ByVal clave As String) As Boolean
        Dim mod_ = Definicion(clave)
        If mod_ Is Nothing Then Return False
        Try
            ' A NULL license, a missing row or any error counts as not licensed.
            Using cmd As New MySqlCommand($"SELECT IFNULL({mod_.ColumnaLicencia},0) FROM empresa_configuracion WHERE id=1", cn)
                Dim r = cmd.ExecuteScalar()
                Return r IsNot Nothing AndAlso Not IsDBNull(r) AndAlso Convert.ToInt32(r) = 1
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Interruptor por cliente que se puede apagar sin tocar la licencia.</summary>
    Public Function Encendido(ByVal cn As MySqlConnection, ByVal clave As String) As Boolean
        Dim mod_ = Definicion(clave)
        If mod_ Is Nothing Then Return False
        Try
            ' A NULL switch, a missing row or any error counts as on. Availability is still
            ' blocked by the license check.
            Using cmd As New MySqlCommand($"SELECT IFNULL({mod_.ColumnaInterruptor},1) FROM empresa_configuracion WHERE id=1", cn)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing OrElse IsDBNull(r) Then Return True
                Return Convert.ToInt32(r) = 1
            End Using
        Catch
            Return True
        End Try
    End Function

    ''' <summary>Un modulo esta disponible solo si hay licencia Y el interruptor esta encendido.</summary>
    Public Function Disponible(ByVal cn As MySqlConnection, ByVal clave As String) As Boolean
        ' The switch is not queried when there is no license.
        Return Licenciado(cn, clave) AndAlso Encendido(cn, clave)
    End Function

    ''' <summary>Forma conveniente que abre su propia conexion. Usarla solo fuera de
    ''' otra conexion abierta: MySQL Connector/NET pide conexiones separadas.</summary>
    Public Function Disponible(ByVal clave As String) As Boolean
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Any failure opening, preparing or reading reports the module as unavailable.
                EmpresaConfiguracion.AsegurarEstructura(cn)
                Return Disponible(cn, clave)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Guarda los interruptores. Solo afecta los modulos que el cliente tiene
    ''' licenciados: apagar uno sin licencia no altera nada, asi que no se escribe.</summary>
    Public Sub GuardarInterruptores(ByVal cn As MySqlConnection, ByVal estados As Dictionary(Of String, Boolean), ByVal usuario As String)
        EmpresaConfiguracion.AsegurarEstructura(cn)
        For Each par In estados
            Dim mod_ = Definicion(par.Key)
            ' Unknown keys are ignored.
            If mod_ Is Nothing Then Continue For
            Using cmd As New MySqlCommand(
                $"UPDATE empresa_configuracion SET {mod_.ColumnaInterruptor} = @v, updated_at = NOW(), updated_by = @u " &
                $"WHERE id = 1 AND IFNULL({mod_.ColumnaLicencia},0) = 1", cn)
                cmd.Parameters.AddWithValue("@v", If(par.Value, 1, 0))
                cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>Forma conveniente que abre su propia conexion.</summary>
    Public Sub GuardarInterruptores(ByVal estados As Dictionary(Of String, Boolean), ByVal usuario As String)
        Using cn As MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            GuardarInterruptores(cn, estados, usuario)
        End Using
    End Sub

End Module
