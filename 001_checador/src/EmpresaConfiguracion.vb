Imports MySql.Data.MySqlClient

''' <summary>
''' Datos de la empresa (renglon unico id=1 de empresa_configuracion): estado de la licencia,
''' modulos, limites, tema activo, enlace al VPS y su bitacora de sincronizacion.
''' </summary>
Public Module EmpresaConfiguracion

    ''' <summary>
    ''' The evaluation lasts this many days counted from the recorded start day, so the last valid
    ''' day is start + 29.
    ''' </summary>
    Private Const DiasEvaluacion As Integer = 30

    ''' <summary>
    ''' These three fields are written only by LicenciaVigente and reset at its start, so they
    ''' describe only the most recent call. They are shared module state for the whole process.
    ''' </summary>
    Private _motivo As String
    Private _fallaTecnica As Boolean
    Private _revocada As Boolean

    ''' <summary>Motivo del ultimo rechazo de LicenciaVigente (Nothing si fue vigente).</summary>
    Public ReadOnly Property MotivoUltimoRechazo As String
        Get
            Return _motivo
        End Get
    End Property

    Public Function UltimoRechazoFueFallaTecnica() As Boolean
        Return _fallaTecnica
    End Function

    Public Function LicenciaRevocada() As Boolean
        Return _revocada
    End Function

    ' Bases (servidor|base) cuya tabla ya se aseguro en esta corrida: se revisa una vez, no en
    ' cada consulta de licencia o de modulo.
    Private ReadOnly basesAseguradas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The key is server|database, so each database on the same server is ensured once.
    ''' AsegurarTabla runs outside the lock, so concurrent first calls may each run it. The key is
    ''' added only after it returns, so if it throws, the next call tries again.
    ''' </summary>
    Public Sub AsegurarEstructura(cn As MySqlConnection)
        Dim clave = cn.DataSource & "|" & cn.Database
        SyncLock basesAseguradas
            If basesAseguradas.Contains(clave) Then Return
        End SyncLock
        modEstructuraTablas.AsegurarTabla(cn, "empresa_configuracion")
        SyncLock basesAseguradas
            basesAseguradas.Add(clave)
        End SyncLock
    End Sub

    ''' <summary>
    ''' If there is no id=1 row, Rows(0) throws. Callers that wrap this in Try turn that into their
    ''' failure value (False, -1, "" or the default theme).
    ''' </summary>
    Private Function LeerRenglon(cn As MySqlConnection) As DataRow
        AsegurarEstructura(cn)
        Using da As New MySqlDataAdapter("SELECT * FROM empresa_configuracion WHERE id=1", cn)
            Dim dt As New DataTable()
            da.Fill(dt)
            Return dt.Rows(0)
        End Using
    End Function

    ''' <summary>
    ''' NULL becomes "" here and 0 in Entero, so a NULL limit reads as 0, which the limit checks
    ''' treat as no limit.
    ''' </summary>
    Private Function Texto(r As DataRow, col As String) As String
        Return If(IsDBNull(r(col)), "", r(col).ToString())
    End Function

    Private Function Entero(r As DataRow, col As String) As Integer
        Return If(IsDBNull(r(col)), 0, Convert.ToInt32(r(col)))
    End Function

    ''' <summary>
    ''' Ultimo dia valido de la licencia o de la evaluacion. En evaluacion, el primer acceso
    ''' queda registrado como fecha_inicio_licencia. Nothing si la licencia activa no trae fecha.
    ''' </summary>
    Private Function Vencimiento(cn As MySqlConnection, r As DataRow) As Date?
        ' For ACTIVO the start day counts as day 1. With duracion_dias_licencia 365, the last
        ' valid day is start + 364. With no start date there is no expiry at all.
        If Texto(r, "estado_licencia") = "ACTIVO" Then
            If IsDBNull(r("fecha_inicio_licencia")) Then Return Nothing
            Return Convert.ToDateTime(r("fecha_inicio_licencia")).Date.AddDays(Entero(r, "duracion_dias_licencia") - 1)
        End If
        ' Every non-ACTIVO state, revoked included, stamps the start on first use. The database
        ' gets CURDATE(), and IS NULL keeps a start already set by another session. The in-memory
        ' row gets today so the calculation below can use it.
        If IsDBNull(r("fecha_inicio_licencia")) Then
            Using cmd As New MySqlCommand("UPDATE empresa_configuracion SET fecha_inicio_licencia=CURDATE() WHERE id=1 AND fecha_inicio_licencia IS NULL", cn)
                cmd.ExecuteNonQuery()
            End Using
            r("fecha_inicio_licencia") = Date.Today
        End If
        ' An explicit expiry date replaces the 30 days and is exclusive: the last valid day is the
        ' day before it.
        If Not IsDBNull(r("fecha_vencimiento_licencia")) Then Return Convert.ToDateTime(r("fecha_vencimiento_licencia")).Date.AddDays(-1)
        ' Example: start on day D gives a last valid day of D+29. On D+30, Today > ven and the
        ' evaluation is rejected.
        Return Convert.ToDateTime(r("fecha_inicio_licencia")).Date.AddDays(DiasEvaluacion - 1)
    End Function

    ''' <summary>
    ''' True si el sistema puede usarse: evaluacion dentro de sus 30 dias, o licencia ACTIVO con
    ''' firma valida y sin vencer. Deja el motivo del rechazo en MotivoUltimoRechazo.
    ''' </summary>
    Public Function LicenciaVigente() As Boolean
        ' Cleared first so a rejection from an earlier call never survives a successful one.
        _motivo = Nothing : _fallaTecnica = False : _revocada = False
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Dim r = LeerRenglon(cn)
                Dim estado = Texto(r, "estado_licencia")
                ' Revocation is tested before anything else and returns before Vencimiento, so a
                ' revoked licence never stamps an evaluation start here.
                If estado = "REVOCADA" Then
                    _revocada = True : _motivo = "REVOCADA"
                    Return False
                End If
                ' Only ACTIVO needs a signature. Any other state, including an empty one, goes
                ' straight to the evaluation expiry below.
                If estado = "ACTIVO" Then
                    If Texto(r, "licencia_firma").Trim() = "" Then _motivo = "SIN_FIRMA" : Return False
                    ' The start date reaches the signature check as yyyy-MM-dd text, or "" when
                    ' NULL. The permite_* columns arrive as Booleans that are True only for 1.
                    Dim fechaInicio = If(IsDBNull(r("fecha_inicio_licencia")), "", Convert.ToDateTime(r("fecha_inicio_licencia")).ToString("yyyy-MM-dd"))
                    If Not LicenciaSeguridad.VerificarFirmaBD(Texto(r, "nombre"), Texto(r, "licencia_equipo"), Texto(r, "version_sistema"),
                            Texto(r, "version_licencia"), estado, Entero(r, "limite_empleados"),
                            Entero(r, "permite_movil") = 1, Entero(r, "permite_fiscal") = 1, Entero(r, "licencia_formato"),
                            Texto(r, "serie_licencia"), fechaInicio, Entero(r, "limite_usuarios"), Entero(r, "duracion_dias_licencia"),
                            Texto(r, "licencia_firma"), Entero(r, "permite_rh") = 1) Then
                        _motivo = "FIRMA_NO_COINCIDE"
                        Return False
                    End If
                End If
                ' For evaluation this call may write fecha_inicio_licencia. For ACTIVO without a
                ' start date, ven has no value and the licence passes.
                Dim ven = Vencimiento(cn, r)
                If ven.HasValue AndAlso Date.Today > ven.Value Then
                    ' The motive is the code, a space, then the last valid day as yyyy-MM-dd.
                    _motivo = If(estado = "ACTIVO", "LICENCIA_ACTIVA_VENCIDA ", "EVALUACION_VENCIDA ") & ven.Value.ToString("yyyy-MM-dd")
                    Return False
                End If
                Return True
            End Using
        Catch ex As Exception
            ' Any exception (connection, missing row, conversion) is marked as a technical failure
            ' so callers can tell it apart from a real rejection.
            _fallaTecnica = True
            _motivo = "ERROR: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Dias que quedan (licencia o evaluacion); negativo si no hay vencimiento.</summary>
    Public Function DiasRestantesEvaluacion() As Integer
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Return DiasRestantes(cn, LeerRenglon(cn))
            End Using
        Catch
            ' -1 is also the no-expiry value, so an error and an open-ended licence look the same
            ' to callers.
            Return -1
        End Try
    End Function

    Private Function DiasRestantes(cn As MySqlConnection, r As DataRow) As Integer
        Dim ven = Vencimiento(cn, r)
        If Not ven.HasValue Then Return -1
        ' Days from today to the last valid day, floored at 0. Last day today+5 gives 5, today
        ' gives 0, and any day after expiry also gives 0.
        Return Math.Max(0, CInt((ven.Value - Date.Today).TotalDays))
    End Function

    ''' <summary>
    ''' Opens its own connection and ensures the table. A NULL, a missing row or any exception
    ''' returns porOmision, so with no database EsLicenciaActiva is False and ObtenerEdicion is
    ''' "ESCRITORIO".
    ''' </summary>
    Private Function Valor(sql As String, Optional porOmision As Object = Nothing) As Object
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                AsegurarEstructura(cn)
                Using cmd As New MySqlCommand(sql, cn)
                    Dim v = cmd.ExecuteScalar()
                    Return If(v Is Nothing OrElse IsDBNull(v), porOmision, v)
                End Using
            End Using
        Catch
            Return porOmision
        End Try
    End Function

    Public Function EsLicenciaActiva() As Boolean
        Return Convert.ToString(Valor("SELECT estado_licencia FROM empresa_configuracion WHERE id=1", "")) = "ACTIVO"
    End Function

    Public Function ObtenerEdicion() As String
        Return Convert.ToString(Valor("SELECT version_licencia FROM empresa_configuracion WHERE id=1", "ESCRITORIO"))
    End Function

    Public Function ObtenerResumenLicenciaBarraEstado() As String
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Dim r = LeerRenglon(cn)
                Dim estado = Texto(r, "estado_licencia")
                If estado = "" Then Return ""
                ' DiasRestantes runs before the state is checked, so on a non-ACTIVO row, revoked
                ' included, it can stamp the evaluation start.
                Dim dias = DiasRestantes(cn, r)
                Dim resumen = "Licencia " & Texto(r, "version_licencia") & " · " & If(estado = "ACTIVO", "Activa", If(estado = "REVOCADA", "Revocada", "Evaluacion"))
                ' The day count is left out for revoked licences and when there is no expiry (-1).
                If dias >= 0 AndAlso estado <> "REVOCADA" Then resumen &= " · " & dias & " dia(s) restante(s)"
                Return resumen
            End Using
        Catch
            Return ""
        End Try
    End Function

    Public Function MovilHabilitado() As Boolean
        ' Availability of each module is delegated to modModulosSistema by the names movil, fiscal
        ' and rh.
        Return modModulosSistema.Disponible("movil")
    End Function

    Public Function FiscalHabilitado() As Boolean
        Return modModulosSistema.Disponible("fiscal")
    End Function

    Public Function RhHabilitado() As Boolean
        Return modModulosSistema.Disponible("rh")
    End Function

    ''' <summary>Empleados activos contra el limite de la licencia (0 = sin limite).</summary>
    Public Function VerificarLimiteEmpleados(cn As MySqlConnection, ByRef activos As Integer, ByRef limite As Integer) As Boolean
        ' Uses the caller's open connection. A NULL activo counts as active. Reaching the limit
        ' still passes: limite 10 with 10 active gives True, and 11 gives False. Both ByRef values
        ' are filled in every case so the caller can show them.
        AsegurarEstructura(cn)
        Using cmd As New MySqlCommand("SELECT limite_empleados FROM empresa_configuracion WHERE id=1", cn)
            limite = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM empleadosreal WHERE IFNULL(activo,1)=1", cn)
            activos = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        Return limite <= 0 OrElse activos <= limite
    End Function

    ''' <summary>Hay lugar para un usuario mas segun limite_usuarios (0 = sin limite; superadmin no cuenta).</summary>
    Public Function PuedeAgregarUsuario(cn As MySqlConnection, ByRef mensaje As String) As Boolean
        ' This asks for room for one more user, so it uses <, unlike the employee check. With a
        ' limit of 5, 4 users gives True and 5 fills mensaje and gives False. mensaje is left
        ' untouched when True is returned.
        AsegurarEstructura(cn)
        Dim limite As Integer, usuarios As Integer
        Using cmd As New MySqlCommand("SELECT limite_usuarios FROM empresa_configuracion WHERE id=1", cn)
            limite = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If limite <= 0 Then Return True
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM usuarios WHERE usuario<>@sa AND IFNULL(status,1)=1", cn)
            cmd.Parameters.AddWithValue("@sa", modSuperadmin.UsuarioSuperadmin)
            usuarios = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If usuarios < limite Then Return True
        mensaje = "Tu licencia permite " & limite & " usuario(s) y ya tienes " & usuarios & ". Desactiva un usuario o amplia tu licencia."
        Return False
    End Function

    ''' <summary>Carga en TemaVisual el tema guardado en empresa_configuracion.tema_*.</summary>
    Public Sub CargarTemaActivo()
        ' Starts from the first predefined theme and overrides only colours whose tema_* column is
        ' non-empty. An exception, such as an invalid hex raising FormatException, stops reading
        ' but keeps the colours already read.
        Dim t = TemaVisual.TemasPredet()(0)
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Dim r = LeerRenglon(cn)
                ' The column name is "tema_" plus col, so leer("fila_alterna", ...) reads
                ' tema_fila_alterna.
                Dim leer = Function(col As String, actual As Color) If(Texto(r, "tema_" & col) = "", actual, TemaVisual.HexAColor(Texto(r, "tema_" & col)))
                t.Primario = leer("primario", t.Primario) : t.Secundario = leer("secundario", t.Secundario)
                t.Acento = leer("acento", t.Acento) : t.FondoClaro = leer("fondo_claro", t.FondoClaro)
                t.TextoPrincipal = leer("texto_principal", t.TextoPrincipal) : t.Borde = leer("borde", t.Borde)
                t.FilaAlterna = leer("fila_alterna", t.FilaAlterna) : t.Peligro = leer("peligro", t.Peligro)
                t.Alerta = leer("alerta", t.Alerta) : t.FondoMdi = leer("fondo_mdi", t.FondoMdi)
            End Using
        Catch
        End Try
        ' Runs even after a failure, so TemaVisual always receives a complete theme.
        TemaVisual.CargarTema(t)
    End Sub

    ''' <summary>URL (sin "/" final) y clave del VPS; False si falta alguna o no hay modulo movil.</summary>
    Public Function ObtenerConfigVps(ByRef url As String, ByRef clave As String) As Boolean
        ' Both values are cleared first so a failed read leaves them empty. A trailing "/" or "//"
        ' is removed. url and clave are still filled when False is returned because the movil
        ' module is off.
        url = "" : clave = ""
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Dim r = LeerRenglon(cn)
                url = Texto(r, "vps_url").Trim().TrimEnd("/"c)
                clave = Texto(r, "vps_sync_key").Trim()
            End Using
        Catch
        End Try
        Return url <> "" AndAlso clave <> "" AndAlso MovilHabilitado()
    End Function

    Public Sub GuardarConfigVps(url As String, clave As String)
        Using cn = ObtenerConexion()
            cn.Open()
            AsegurarEstructura(cn)
            Using cmd As New MySqlCommand("UPDATE empresa_configuracion SET vps_url=@u, vps_sync_key=@k WHERE id=1", cn)
                ' A blank or whitespace value is stored as NULL, anything else trimmed. There is
                ' no Try here, so errors reach the caller.
                cmd.Parameters.AddWithValue("@u", If(String.IsNullOrWhiteSpace(url), CObj(DBNull.Value), url.Trim()))
                cmd.Parameters.AddWithValue("@k", If(String.IsNullOrWhiteSpace(clave), CObj(DBNull.Value), clave.Trim()))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Marca de la ultima descarga de un flujo del VPS (2000-01-01 si nunca).</summary>
    Public Function ObtenerUltimoPull(clave As String) As DateTime
        Using cn = ObtenerConexion()
            cn.Open()
            AsegurarTabla(cn, "sync_vps_estado")
            Using cmd As New MySqlCommand("SELECT valor FROM sync_vps_estado WHERE clave=@c", cn)
                cmd.Parameters.AddWithValue("@c", clave)
                Dim v = cmd.ExecuteScalar()
                ' A missing row or NULL value falls back to 2000-01-01 as the first mark.
                Return If(v Is Nothing OrElse IsDBNull(v), New DateTime(2000, 1, 1), Convert.ToDateTime(v))
            End Using
        End Using
    End Function

    Public Sub GuardarUltimoPull(clave As String, valor As DateTime)
        Using cn = ObtenerConexion()
            cn.Open()
            AsegurarTabla(cn, "sync_vps_estado")
            ' Inserts the first time and overwrites the value afterwards. ON DUPLICATE KEY only
            ' matches when clave has a unique or primary key.
            Using cmd As New MySqlCommand("INSERT INTO sync_vps_estado (clave, valor) VALUES (@c,@v) ON DUPLICATE KEY UPDATE valor=@v", cn)
                cmd.Parameters.AddWithValue("@c", clave)
                cmd.Parameters.AddWithValue("@v", valor)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function RegistrarSyncBitacora(cn As MySqlConnection, operacion As String) As Long
        ' Opens a log entry on the caller's open connection and returns its AUTO_INCREMENT id.
        ' Pass that id to CerrarSyncBitacora to record the end. This method does not ensure the
        ' table.
        Using cmd As New MySqlCommand("INSERT INTO sync_vps_bitacora (operacion) VALUES (@o)", cn)
            cmd.Parameters.AddWithValue("@o", operacion)
            cmd.ExecuteNonQuery()
            Return cmd.LastInsertedId
        End Using
    End Function

    Public Sub CerrarSyncBitacora(cn As MySqlConnection, id As Long, registros As Integer, estado As String, detalle As String)
        ' fecha_fin uses the server's NOW(). A detalle of Nothing is stored as NULL.
        Using cmd As New MySqlCommand("UPDATE sync_vps_bitacora SET fecha_fin=NOW(), registros=@r, estado=@e, detalle=@d WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@r", registros)
            cmd.Parameters.AddWithValue("@e", estado)
            cmd.Parameters.AddWithValue("@d", If(detalle, CObj(DBNull.Value)))
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
