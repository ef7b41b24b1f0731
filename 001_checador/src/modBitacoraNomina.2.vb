Imports MySql.Data.MySqlClient

Module modBitacoraNomina

    ''' <summary>
    ''' Garantiza la tabla bitacora.
    ''' </summary>
    Sub AsegurarTablaBitacora(cn As MySqlConnection)
        AsegurarTabla(cn, "bitacora")
    End Sub

    ''' <summary>
    ''' Deja una migaja del movimiento. Si se pasa la transacción que cambió
    ''' los datos, el movimiento y su bitácora quedan juntos o no queda ninguno.
    ''' </summary>
    Sub RegistrarBitacora(cn As MySqlConnection, accion As String, tabla As String, registroId As Integer, descripcion As String, Optional tx As MySqlTransaction = Nothing)
        Dim sql As String = "INSERT INTO bitacora(usuario_id, usuario, accion, tabla, registro_id, descripcion) VALUES(@usuario_id, @usuario, @accion, @tabla, @registro_id, @descripcion)"
        Using cmd As New MySqlCommand(sql, cn)
            ' With tx, this entry commits or rolls back together with the change. Without it, the
            ' entry is written on its own and stays even if the caller's change later fails.
            If tx IsNot Nothing Then cmd.Transaction = tx
            ' When no user is logged in (ID 0 or below), NULL is stored instead of 0.
            cmd.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
            ' A blank user name is stored as an empty string, not NULL.
            cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
            cmd.Parameters.Add("@accion", MySqlDbType.VarChar).Value = accion
            cmd.Parameters.Add("@tabla", MySqlDbType.VarChar).Value = tabla
            ' A registroId of 0 or below is stored as NULL.
            cmd.Parameters.Add("@registro_id", MySqlDbType.Int32).Value = If(registroId > 0, CType(registroId, Object), DBNull.Value)
            cmd.Parameters.Add("@descripcion", MySqlDbType.Text).Value = descripcion
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
