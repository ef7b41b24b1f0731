' Writes audit rows to the bitacora table, stamping each one with the current session user; table
' creation goes through modEstructuraTablas.AsegurarTabla.
Imports MySql.Data.MySqlClient

Module modBitacoraNomina
    ''' <summary>
    ''' Crea la tabla 'bitacora' con su esquema si todavía no existe.
    ''' </summary>
    Public Sub AsegurarTablaBitacora(cn As MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "bitacora")
    End Sub

    Public Sub RegistrarBitacora(cn As MySqlConnection, accion As String, tabla As String,
                                 registroId As Integer, descripcion As String,
                                 Optional tx As MySqlTransaction = Nothing)
        Dim sql As String = "INSERT INTO bitacora(usuario_id, usuario, accion, tabla, registro_id, descripcion) " &
                            "VALUES(@usuario_id, @usuario, @accion, @tabla, @registro_id, @descripcion)"
        Using cmd As New MySqlCommand(sql, cn)
            ' Attaching tx makes the log row commit or roll back together with the caller's
            ' changes; without tx the insert runs on cn alone.
            If tx IsNot Nothing Then cmd.Transaction = tx
            ' A session user id of 0 or less is stored as NULL rather than 0.
            cmd.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
            ' A blank or missing user name is stored as an empty string, never NULL.
            cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
            cmd.Parameters.Add("@accion", MySqlDbType.VarChar).Value = accion
            cmd.Parameters.Add("@tabla", MySqlDbType.VarChar).Value = tabla
            ' A registroId of 0 or less is stored as NULL, for actions not tied to one record.
            cmd.Parameters.Add("@registro_id", MySqlDbType.Int32).Value = If(registroId > 0, CType(registroId, Object), DBNull.Value)
            cmd.Parameters.Add("@descripcion", MySqlDbType.Text).Value = descripcion
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
