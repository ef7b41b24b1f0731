Imports MySql.Data.MySqlClient

''' <summary>Vacantes abiertas por puesto y sucursal (las usa la entrevista de seleccion).</summary>
Public Class rhVacantes
    Inherits FormCatalogo

    ''' <summary>
    ''' Campos indices follow this order: 0 is id_puesto and 3 is fecha_apertura, the two Validar
    ''' checks.
    ''' </summary>
    Public Sub New()
        Text = "Vacantes" : Tabla = "rh_vacantes"
        Campo("id_puesto", "Puesto", "COMBO", Nothing, Nothing, "SELECT id, descripcion FROM puestos_empleado WHERE IFNULL(activo,1)=1 ORDER BY descripcion")
        Campo("id_sucursal", "Sucursal", "COMBO", Nothing, Nothing, "SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 ORDER BY nombre")
        Campo("plazas", "Plazas", "ENTERO", 1)
        Campo("fecha_apertura", "Fecha de apertura", "FECHA")
        ' DBNull.Value as the default leaves the closing date empty until one is set.
        Campo("fecha_cierre", "Fecha de cierre", "FECHA", DBNull.Value)
        Campo("motivo", "Motivo")
        Campo("solicita", "Quien solicita")
        Campo("estado", "Estado", "LISTA", "ABIERTA", {"ABIERTA", "EN_PROCESO", "CUBIERTA", "CANCELADA"})
        Campo("observaciones", "Observaciones")
        Campo("activo", "Activa", "SINO", 1)
    End Sub

    ''' <summary>
    ''' The checks run in order and the first failing one returns its message; an empty string lets
    ''' the save go on.
    ''' </summary>
    Protected Overrides Function Validar() As String
        If IsDBNull(Leer(Campos(0))) Then Return "Elige el puesto."
        If IsDBNull(Leer(Campos(3))) Then Return "Captura la fecha de apertura."
        Return ""
    End Function

    Protected Overrides Sub DespuesDeGuardar(cn As MySqlConnection, id As Integer)
        ' Runs after every save, so the user and updated_at always show the last user who saved,
        ' not the creator.
        Using cmd As New MySqlCommand("UPDATE rh_vacantes SET usuario_id=@u, usuario=@n, updated_at=NOW() WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@u", Sesion.UsuarioActualID)
            cmd.Parameters.AddWithValue("@n", Sesion.NombreUsuarioActual)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
