' Records uniform garments handed to employees and what each employee still owes for them. A
' seeded garment catalog supplies the price, and each delivery copies that price into its own row.
' A delivery stays ENTREGADO until Cerrar moves it, once, to DEVUELTO or PERDIDO. Pendientes and
' ImportePendiente read only ENTREGADO rows, so closing a delivery removes it from the debt. Both
' accept an optional transaction so they can run inside a caller's transaction.
Imports System.Data
Imports MySql.Data.MySqlClient

''' <summary>
''' Uniformes entregados a un empleado. Cada entrega se cierra completa como
''' devuelta o perdida; el saldo pendiente se calcula por entrega.
''' </summary>
Module modRhUniformes

    ''' <summary>
    ''' These values must match the 'ENTREGADO' literal written directly into the SQL of Entregar,
    ''' Cerrar, Pendientes and ImportePendiente.
    ''' </summary>
    Public Const EstadoEntregado As String = "ENTREGADO"
    Public Const EstadoDevuelto As String = "DEVUELTO"
    Public Const EstadoPerdido As String = "PERDIDO"

    ''' <summary>Siembra prendas base (INSERT IGNORE). La empresa edita despues.</summary>
    Public Sub SembrarCatalogo(cn As MySqlConnection)
        ' INSERT IGNORE skips any row the table rejects, such as a duplicate key, instead of
        ' raising an error.
        Dim base = New (nombre As String, tallas As String, costo As Decimal)() _
        {("Playera", "CH,M,G,XG,XXG", 120D), ("Chaleco", "CH,M,G,XG,XXG", 250D), ("Gorra", "Unitalla", 80D)}
        For Each p In base
            Using cmd As New MySqlCommand("INSERT IGNORE INTO rh_uniforme_prendas (nombre, tallas, costo, activo) VALUES (@n, @t, @c, 1)", cn)
                cmd.Parameters.AddWithValue("@n", p.nombre)
                cmd.Parameters.AddWithValue("@t", p.tallas)
                cmd.Parameters.AddWithValue("@c", p.costo)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>Registra una entrega de una prenda. Devuelve el id de la entrega.</summary>
    Public Function Entregar(cn As MySqlConnection, idEmpleado As Integer, idPrenda As Integer,
            talla As String, cantidad As Integer, fecha As Date,
            observaciones As String, usuario As String) As Integer
        ' Zero or negative quantities are rejected before any SQL runs.
        If cantidad <= 0 Then Throw New ArgumentException("La cantidad debe ser mayor a cero.")
        ' INSERT ... SELECT copies the catalog's current costo into costo_unitario, so later
        ' catalog price changes leave existing debts unchanged. If no garment has id @p, the
        ' SELECT yields no row and nothing is inserted.
        Using cmd As New MySqlCommand("INSERT INTO rh_uniforme_entregas (id_empleado_real, id_prenda, talla, cantidad, costo_unitario, fecha_entrega, estado, observaciones, usuario) " &
            "SELECT @e, p.id, @t, @q, p.costo, @f, 'ENTREGADO', @o, @u FROM rh_uniforme_prendas p WHERE p.id=@p", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            cmd.Parameters.AddWithValue("@p", idPrenda)
            ' A blank size is stored as NULL, and any other size is trimmed. Pendientes turns NULL
            ' back into an empty string.
            cmd.Parameters.AddWithValue("@t", If(String.IsNullOrWhiteSpace(talla), CType(DBNull.Value, Object), CType(talla.Trim(), Object)))
            cmd.Parameters.AddWithValue("@q", cantidad)
            cmd.Parameters.AddWithValue("@f", fecha.Date)
            cmd.Parameters.AddWithValue("@o", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones.Trim(), Object)))
            cmd.Parameters.AddWithValue("@u", If(usuario, ""))
            ' Zero affected rows means the garment id matched nothing in the catalog.
            If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("La prenda no existe en el catálogo.")
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>Cierra una sola entrega (devuelta o perdida).</summary>
    Public Function Cerrar(cn As MySqlConnection, idEntrega As Integer, estado As String, fecha As Date) As Boolean
        ' Only the two closing states are accepted, so passing ENTREGADO throws and this method
        ' cannot reopen a delivery.
        If estado <> EstadoDevuelto AndAlso estado <> EstadoPerdido Then
            Throw New ArgumentException("Estado inválido: " & estado)
        End If
        ' The estado='ENTREGADO' guard makes closing one-shot. A second call on the same id, or an
        ' unknown id, updates nothing and returns False.
        Using cmd As New MySqlCommand("UPDATE rh_uniforme_entregas SET estado=@s, fecha_devolucion=@f " &
            "WHERE id=@id AND estado='ENTREGADO'", cn)
            cmd.Parameters.AddWithValue("@s", estado)
            cmd.Parameters.AddWithValue("@f", fecha.Date)
            cmd.Parameters.AddWithValue("@id", idEntrega)
            Return cmd.ExecuteNonQuery() > 0
        End Using
    End Function

    ''' <summary>Entregas aun ENTREGADAS: lo que debe el empleado (suma = deuda).</summary>
    Public Function Pendientes(cn As MySqlConnection, idEmpleado As Integer, Optional tx As MySqlTransaction = Nothing) As DataTable
        Dim dt As New DataTable()
        ' Each row's importe is cantidad times costo_unitario, e.g. 2 Playeras at 120 give 240.
        ' Rows are ordered oldest delivery first, with id breaking ties.
        Using cmd As New MySqlCommand("SELECT u.id, p.nombre AS prenda, IFNULL(u.talla,'') AS talla, u.cantidad, " &
            "u.costo_unitario, u.cantidad * u.costo_unitario AS importe, u.fecha_entrega " &
            "FROM rh_uniforme_entregas u INNER JOIN rh_uniforme_prendas p ON p.id = u.id_prenda " &
            "WHERE u.id_empleado_real=@e AND u.estado='ENTREGADO' " &
            "ORDER BY u.fecha_entrega, u.id", cn, tx)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Saldo pendiente total = suma de entregas aun ENTREGADAS.</summary>
    Public Function ImportePendiente(cn As MySqlConnection, idEmpleado As Integer, Optional tx As MySqlTransaction = Nothing) As Decimal
        ' SUM over no rows is NULL, so IFNULL returns 0 for an employee with nothing pending. For
        ' example, 2 × 120 plus 1 × 250 gives 490.
        Using cmd As New MySqlCommand("SELECT IFNULL(SUM(cantidad * costo_unitario),0) FROM rh_uniforme_entregas WHERE id_empleado_real=@e AND estado='ENTREGADO'", cn, tx)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            Return Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
    End Function
End Module
