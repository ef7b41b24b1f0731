Imports MySql.Data.MySqlClient
Imports System.Net.Http
Imports System.Text

''' <summary>
''' The superadmin keeps id 1 everywhere in this module; other code relies on that fixed id rather
''' than on the name.
''' </summary>
Module modSuperadmin

    ' Dos cuentas, dos propósitos distintos:
    '   - superadmin: cuenta de SOPORTE del proveedor (id=1). Su contraseña se
    '     valida contra el portal del proveedor y se cachea localmente para poder
    '     operar sin conexión.
    '   - admin: usuario que administra cada cliente. Se crea en el primer
    '     arranque con acceso a todo salvo a los formularios exclusivos de
    '     superadmin.
    Public Const UsuarioSuperadmin As String = "superadmin" ' cuenta global del proveedor
    Public Const UsuarioAdmin As String = "admin"           ' cuenta por cliente
    Public Const PasswordAdminInicial As String = "admin123"

    ' Valor centinela: indica que aún no se ha validado la contraseña de superadmin
    ' contra el portal.
    Public Const HashSuperadminSinCache As String = "SIN-CACHE-LOCAL"

    ' Portal del proveedor donde se valida la contraseña de superadmin.
    Private Const UrlPortal As String = "https://portal.example"

    ' Formularios de sistema que únicamente superadmin puede abrir.
    Public Function FormulariosExclusivosSuperadmin() As String()
        Return New String() {
            "altaFormularios", "modFormularios", "gestionVpsWeb",
            "inicializarSistema", "rhBajaExpediente"}
    End Function

    ' Formularios de configuración interna del sistema.
    Public Function FormulariosDeSistema() As String()
        Return New String() {"altaFormularios", "modFormularios"}
    End Function

    Public Function TextoCredencialesIniciales() As String
        Return "Usuario: " & UsuarioAdmin & Environment.NewLine &
               "Contraseña: " & PasswordAdminInicial & Environment.NewLine & Environment.NewLine &
               "También queda creada la cuenta '" & UsuarioSuperadmin & "' (soporte del proveedor)."
    End Function

    Public Function EsFormularioExclusivoSuperadmin(nombreFormulario As String) As Boolean
        ' The match ignores case. A Nothing name never matches and returns False.
        Return FormulariosExclusivosSuperadmin().Any(
            Function(f) String.Equals(f, nombreFormulario, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Valida el hash contra el portal del proveedor.
    ' Devuelve True/False si el servidor respondió con certeza, o Nothing si no
    ' hubo conexión (sin internet, para validar).
    Public Function ValidarSuperadminContraPortal(passwordHash As String) As Boolean?
        Try
            Using http As New HttpClient()
                ' A timeout throws and ends in the Catch, so it is reported as "no connection".
                http.Timeout = TimeSpan.FromSeconds(8)
                Dim contenido As New StringContent(
                    "{""hash"":""" & passwordHash & """}", Encoding.UTF8, "application/json")
                ' This waits synchronously. Failures arrive wrapped in an exception, which the
                ' Catch handles.
                ' CHECADOR_URL_PORTAL apunta al portal de otra direccion; sin ella, el de siempre.
                Dim resp = http.PostAsync(If(Environment.GetEnvironmentVariable("CHECADOR_URL_PORTAL"), UrlPortal) & "/api/superadmin/verificar", contenido).Result
                If resp.StatusCode = Net.HttpStatusCode.OK Then Return True
                If resp.StatusCode = Net.HttpStatusCode.Unauthorized Then Return False
                ' Any status other than 200 or 401, such as 500, is treated as uncertain, the same
                ' as being offline.
                Return Nothing
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' Guarda el hash validado en la BD local para poder entrar sin internet en el futuro.
    Public Sub CachearHashSuperadmin(cn As MySqlConnection, passwordHash As String)
        ' Failures are ignored and the previous cached value stays. cn must already be open.
        Try
            Using cmd As New MySqlCommand("UPDATE usuarios SET password_hash = @hash WHERE id = 1", cn)
                cmd.Parameters.AddWithValue("@hash", passwordHash)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ' Garantiza que la cuenta id=1 sea siempre 'superadmin' y esté activa, y que
    ' tenga permiso sobre todos los formularios activos.
    ' Su contraseña no se guarda aquí — se valida contra el portal.
    Public Sub AsegurarUsuarioSuperadmin(cn As MySqlConnection)
        ' Every error is swallowed, and steps that already ran stay applied. The caller gets no
        ' signal.
        Try
            ' Cualquier otra cuenta llamada 'superadmin' se renombra para evitar
            ' choque con los índices únicos, sin borrarla.
            Using cmd As New MySqlCommand("UPDATE usuarios SET usuario = CONCAT('superadmin_dup_', id) WHERE usuario = @sa AND id <> 1", cn)
                cmd.Parameters.AddWithValue("@sa", UsuarioSuperadmin)
                cmd.ExecuteNonQuery()
            End Using
            ' This only runs when id 1 has a different name. Its old hash is replaced by the
            ' sentinel, so no portal-validated hash counts as cached. When id 1 already is
            ' superadmin, its cached hash is kept.
            Using cmd As New MySqlCommand("UPDATE usuarios SET usuario = @sa, password_hash = @sinCache, status = 1 WHERE id = 1 AND usuario <> @sa", cn)
                cmd.Parameters.AddWithValue("@sa", UsuarioSuperadmin)
                cmd.Parameters.AddWithValue("@sinCache", HashSuperadminSinCache)
                cmd.ExecuteNonQuery()
            End Using
            EjecutarSilencioso(cn, "UPDATE usuarios SET status = 1 WHERE id = 1")
            ' Da a superadmin permiso sobre cada formulario activo que aún no tenga.
            EjecutarSilencioso(cn,
                "INSERT INTO permisos (formulario_id, usuario_id, puede_abrir) SELECT f.id, 1, 1 FROM formularios f WHERE f.activo = 1 AND NOT EXISTS (SELECT 1 FROM permisos p WHERE p.formulario_id = f.id AND p.usuario_id = 1)")
        Catch
        End Try
    End Sub

    ' Garantiza que exista un usuario 'admin' activo con acceso a todos los
    ' formularios salvo los exclusivos de superadmin. Respeta que el admin del
    ' cliente haya cambiado el nombre de la cuenta o su contraseña.
    Public Sub AsegurarUsuarioAdmin(cn As MySqlConnection)
        Try
            ' The column must exist before the SELECT below reads it. Otherwise that query throws
            ' and the Catch ends the whole routine.
            AsegurarColumnaAdminCliente(cn)

            ' El admin de este cliente se identifica por la bandera
            ' es_admin_cliente=1; si ninguno la tiene, por el nombre 'admin'.
            Dim idAdmin As Integer = 0
            ' The active flagged user with the lowest id comes first. Otherwise any user named
            ' 'admin' is used, whatever its status. If neither exists the result is NULL and
            ' idAdmin stays 0.
            Using cmd As New MySqlCommand(
                "SELECT COALESCE(" &
                "  (SELECT id FROM usuarios WHERE es_admin_cliente = 1 AND IFNULL(status,1) = 1 ORDER BY id LIMIT 1)," &
                "  (SELECT id FROM usuarios WHERE usuario = @u LIMIT 1))", cn)
                cmd.Parameters.AddWithValue("@u", UsuarioAdmin)
                Dim objId = cmd.ExecuteScalar()
                If objId IsNot Nothing AndAlso Not IsDBNull(objId) Then idAdmin = Convert.ToInt32(objId)
            End Using

            ' Id 1 is left untouched here, so it gets no permission changes and no
            ' es_admin_cliente flag.
            If idAdmin = 1 Then Exit Sub ' la cuenta de soporte nunca debe ser el admin del cliente

            If idAdmin = 0 Then
                ' No existe admin local: se crea con las credenciales iniciales.
                Using cmd As New MySqlCommand("INSERT INTO usuarios (nombre, paterno, materno, usuario, password_hash, pass2, sucursal_id, acceso_todas_sucursales, status) VALUES ('Administrador','','',@u,@hash,'',0,1,1)", cn)
                    cmd.Parameters.AddWithValue("@u", UsuarioAdmin)
                    cmd.Parameters.AddWithValue("@hash", variables.CifrarSHA256(PasswordAdminInicial))
                    cmd.ExecuteNonQuery()
                    idAdmin = Convert.ToInt32(cmd.LastInsertedId)
                End Using
            Else
                ' Sí existe admin local: se asegura que esté activo.
                Using cmd As New MySqlCommand("UPDATE usuarios SET status = 1 WHERE id = @id", cn)
                    cmd.Parameters.AddWithValue("@id", idAdmin)
                    cmd.ExecuteNonQuery()
                End Using
            End If

            ' Da al admin permiso sobre cada formulario activo que no sea exclusivo
            ' de superadmin, y le quita los exclusivos que tuviera.
            Dim listaExclusivos = String.Join(",", FormulariosExclusivosSuperadmin().
                Select(Function(f) "'" & f.Replace("'", "''") & "'"))
            ' The exclusive names are inlined as SQL literals with quotes doubled, giving for
            ' example 'altaFormularios','modFormularios',...
            Using cmd As New MySqlCommand(
                "INSERT INTO permisos (formulario_id, usuario_id, puede_abrir) " &
                "SELECT f.id, @id, 1 FROM formularios f " &
                "WHERE f.activo = 1 AND f.nombre_formulario NOT IN (" & listaExclusivos & ") " &
                "AND NOT EXISTS (SELECT 1 FROM permisos p WHERE p.formulario_id = f.id AND p.usuario_id = @id)", cn)
                cmd.Parameters.AddWithValue("@id", idAdmin)
                cmd.ExecuteNonQuery()
            End Using
            ' The INSERT only skips exclusive forms. This DELETE removes exclusive permissions the
            ' admin already had.
            Using cmd As New MySqlCommand(
                "DELETE p FROM permisos p JOIN formularios f ON f.id = p.formulario_id " &
                "WHERE p.usuario_id = @id AND f.nombre_formulario IN (" & listaExclusivos & ")", cn)
                cmd.Parameters.AddWithValue("@id", idAdmin)
                cmd.ExecuteNonQuery()
            End Using

            ' Marca al admin con la bandera es_admin_cliente y se la quita a
            ' cualquier otro que pudiera tenerla.
            Using cmd As New MySqlCommand("UPDATE usuarios SET es_admin_cliente = 1 WHERE id = @id", cn)
                cmd.Parameters.AddWithValue("@id", idAdmin)
                cmd.ExecuteNonQuery()
            End Using
            ' Together with the previous update, at most one user keeps es_admin_cliente = 1.
            Using cmd As New MySqlCommand("UPDATE usuarios SET es_admin_cliente = 0 WHERE id <> @id AND es_admin_cliente = 1", cn)
                cmd.Parameters.AddWithValue("@id", idAdmin)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ' Agrega la columna es_admin_cliente a usuarios si aún no existe.
    Public Sub AsegurarColumnaAdminCliente(cn As MySqlConnection)
        Try
            Dim existe As Integer = 0
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'usuarios' AND COLUMN_NAME = 'es_admin_cliente'", cn)
                existe = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            If existe > 0 Then Exit Sub
            Using cmd As New MySqlCommand("ALTER TABLE usuarios ADD COLUMN es_admin_cliente TINYINT(1) NOT NULL DEFAULT 0", cn)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    Private Sub EjecutarSilencioso(cn As MySqlConnection, sql As String)
        Try
            Using cmd As New MySqlCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

End Module
