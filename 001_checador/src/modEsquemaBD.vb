Imports MySql.Data.MySqlClient

' Utilidades para consultar y completar la estructura (tablas, columnas,
' indices) de la base actual.
Module modEsquemaBD

    ' True si la tabla indicada ya existe en la base actual.
    Public Function ExisteTabla(cn As MySqlConnection, tabla As String) As Boolean
        ' DATABASE() limits the check to the connection's default schema. Without a default schema
        ' it is NULL and every check returns False.
        Using cmd As New MySqlCommand(
            "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES " &
            "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Public Function ExisteColumna(cn As MySqlConnection, tabla As String, columna As String) As Boolean
        Using cmd As New MySqlCommand(
            "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS " &
            "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND COLUMN_NAME = @c", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Public Function ExisteIndice(cn As MySqlConnection, tabla As String, nombreIndice As String) As Boolean
        Using cmd As New MySqlCommand(
            "SELECT COUNT(*) FROM INFORMATION_SCHEMA.STATISTICS " &
            "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND INDEX_NAME = @i", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@i", nombreIndice)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ' Agrega una columna (con su DDL tal cual, incluyendo su DEFAULT) si no existe.
    ' @param ddlAlter  Sentencia ALTER TABLE completa que aniade SOLO esa columna.
    Public Sub AsegurarColumnaSiFalta(cn As MySqlConnection, tabla As String, columna As String, ddlAlter As String)
        ' ddlAlter runs as given and is not checked against tabla or columna. Errors propagate to
        ' the caller.
        If ExisteColumna(cn, tabla, columna) Then Exit Sub
        Using cmd As New MySqlCommand(ddlAlter, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub AsegurarIndiceSiFalta(cn As MySqlConnection, tabla As String, nombreIndice As String, ddlAlter As String)
        ' Existence is checked by index name only, not by its columns.
        If ExisteIndice(cn, tabla, nombreIndice) Then Exit Sub
        Using cmd As New MySqlCommand(ddlAlter, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Crea un UNIQUE KEY nombrado sobre la tabla, si la tabla existe y el índice
    ' aún no. Si la tabla tiene columna `id`, antes de crearlo borra los registros
    ' duplicados en las columnas indicadas, conservando el de mayor id de cada grupo.
    ' @param columnas  Columnas del UNIQUE en orden.
    Public Sub AsegurarIndiceUnicoSiFalta(cn As MySqlConnection, tabla As String, nombreIndice As String, columnas As String())
        If columnas Is Nothing OrElse columnas.Length = 0 Then Exit Sub
        ' A missing table or an empty column list does nothing.
        If Not ExisteTabla(cn, tabla) OrElse ExisteIndice(cn, tabla, nombreIndice) Then Exit Sub

        Dim tablaSql = tabla.Replace("`", "``")
        If ExisteColumna(cn, tabla, "id") Then
            Dim condicionParidad = String.Join(" AND ",
                columnas.Select(Function(c) "a.`" & c.Replace("`", "``") & "` = b.`" & c.Replace("`", "``") & "`"))
            ' Within each duplicate group, every row with a smaller id is deleted. For ids 3, 5
            ' and 9 this keeps 9. Rows with NULL in any listed column never match, and a UNIQUE
            ' key allows those.
            Using cmd As New MySqlCommand(
                "DELETE a FROM `" & tablaSql & "` a INNER JOIN `" & tablaSql & "` b " &
                "ON " & condicionParidad & " AND a.id < b.id", cn)
                cmd.ExecuteNonQuery()
            End Using
        End If

        ' Without an id column duplicates are not removed, so this ALTER fails if any exist.
        Dim listaColumnas = String.Join(",", columnas.Select(Function(c) "`" & c.Replace("`", "``") & "`"))
        Using cmd As New MySqlCommand(
            "ALTER TABLE `" & tablaSql & "` ADD UNIQUE KEY `" & nombreIndice.Replace("`", "``") & "` (" & listaColumnas & ")", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
