' Keeps a list of named MySQL connections in a JSON master file and mirrors the active one into a
' single-connection file in the older key=value format. Cargar reads the master, decrypting it
' when CifradoConfiguracion recognizes its content as encrypted, and falls back to migrating the
' mirror when the master is missing, unparsable or has no entries. Every change (Activar,
' MarcarExito, CambiarBaseDeLaActiva) reloads from disk, edits one entry and calls Guardar, which
' rewrites both files. Encryption is kept once present because DebeCifrar checks the existing
' files before each write. Both paths are module-level properties that every read and write uses,
' so they must be set before the first load.
Imports System.IO
Imports MySql.Data.MySqlClient

Public Module modConexionesGuardadas

    ''' <summary>
    ''' Default location of the master file; TomarCarpetaDelEntorno can replace it at startup.
    ''' </summary>
    Public Const RutaPredeterminada As String = "C:\ruta\conexiones.json"

    ''' <summary>Archivo maestro en JSON. Empieza en la ruta predeterminada
    ''' y puede apuntarse a otro archivo.</summary>
    Public Property RutaArchivo As String = RutaPredeterminada

    ''' <summary>Espejo en el formato antiguo de una sola conexión, con los
    ''' datos de la conexión activa.</summary>
    Public Property RutaEspejo As String = "C:\ruta\cadena.var"

    ''' <summary>
    ''' Donde no hay unidad C: (Mono en Linux), la variable CHECADOR_RUTA senala la carpeta de las
    ''' conexiones guardadas; sin ella quedan las rutas de arriba. Se llama al arrancar.
    ''' </summary>
    Friend Sub TomarCarpetaDelEntorno()
        ' Both files move together into the same folder, so the master and its mirror never end up
        ' split across locations.
        Dim carpeta = Environment.GetEnvironmentVariable("CHECADOR_RUTA")
        If String.IsNullOrEmpty(carpeta) Then Return
        RutaArchivo = Path.Combine(carpeta, "conexiones.json")
        RutaEspejo = Path.Combine(carpeta, "cadena.var")
    End Sub

    ''' <summary>Una conexión guardada.</summary>
    Public Class DatosConexion
        Public Property Nombre As String = ""      ' etiqueta que pone el usuario
        Public Property Servidor As String = "127.0.0.1"
        Public Property Puerto As String = "3306"
        Public Property Usuario As String = "root"
        Public Property Clave As String = ""
        Public Property BaseDatos As String = "checador"
        ' Último momento en que esta conexión se probó y funcionó. Vacío si nunca.
        Public Property UltimoExito As String = ""

        ''' <summary>
        ''' A connection counts as verified only once MarcarExito has stored a timestamp; a blank or
        ''' whitespace value means untested.
        ''' </summary>
        Public ReadOnly Property Verificada As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(UltimoExito)
            End Get
        End Property

        ' Etiqueta legible para mostrar en la app o en la pantalla de inicio.
        Public ReadOnly Property Etiqueta As String
            Get
                Dim ubicacion As String =
                    If(If(Nombre, "").Contains(BaseDatos),
                       Servidor,
                       String.Format("{0} en {1}", BaseDatos, Servidor))
                Dim e As String = String.Format("{0}  ·  {1}", Nombre, ubicacion)
                If Not Verificada Then e += "  (sin probar)"
                Return e
            End Get
        End Property

        ''' <summary>Cadena de conexión MySQL lista para abrir una conexión.</summary>
        Public Function Cadena(Optional segundosEspera As Integer = 0) As String
            ' A zero or negative wait adds no timeout clause, so the driver's default applies;
            ' Probar passes 6.
            Dim espera As String = If(segundosEspera > 0,
                                      String.Format("Connection Timeout={0};", segundosEspera),
                                      "")
            ' The password goes through DbConnectionStringBuilder so that values with semicolons,
            ' quotes or equals signs are quoted and cannot break the surrounding key=value string;
            ' the other fields are inserted as they are.
            Dim pwd As New System.Data.Common.DbConnectionStringBuilder()
            pwd("Pwd") = If(Clave, "")
            Return String.Format("Server={0};Port={1};Database={2};Uid={3};{4};SslMode=Preferred;{5}",
                          Servidor, Puerto, BaseDatos, Usuario, pwd.ConnectionString, espera)
        End Function

        Public Overrides Function ToString() As String
            Return Etiqueta
        End Function

        ''' <summary>
        ''' Field-by-field copy, so a form can edit the copy and leave the loaded entry untouched
        ''' until it is saved.
        ''' </summary>
        Public Function Clonar() As DatosConexion
            Return New DatosConexion With {
                .Nombre = Me.Nombre, .Servidor = Me.Servidor, .Puerto = Me.Puerto,
                .Usuario = Me.Usuario, .Clave = Me.Clave, .BaseDatos = Me.BaseDatos,
                .UltimoExito = Me.UltimoExito}
        End Function
    End Class

    ''' <summary>La configuración completa: lista de conexiones + cuál es la activa.</summary>
    Public Class ConfiguracionConexiones
        ''' <summary>
        ''' Matched against entry names without regard to case; it may name an entry that no longer
        ''' exists.
        ''' </summary>
        Public Property Activa As String = ""      ' nombre de la conexión activa
        Public Property Conexiones As New List(Of DatosConexion)

        ''' <summary>Devuelve la conexión activa; la primera si no hay activa.</summary>
        Public Function ObtenerActiva() As DatosConexion
            ' Returns Nothing only when the list is empty or missing; Guardar then writes no
            ' mirror.
            If Conexiones Is Nothing OrElse Conexiones.Count = 0 Then
                Return Nothing
            End If
            For Each c As DatosConexion In Conexiones
                If String.Equals(c.Nombre, Activa, StringComparison.OrdinalIgnoreCase) Then
                    Return c
                End If
            Next
            ' An unknown or blank Activa falls back to the first entry, so any non-empty
            ' configuration always yields an active connection.
            Return Conexiones(0)
        End Function
    End Class

    ''' <summary>
    ''' Lee las conexiones guardadas. Intenta primero el JSON maestro. Si no
    ''' existe o está corrupto, busca el archivo legado de una sola conexión
    ''' y lo migra automáticamente al nuevo formato.
    ''' </summary>
    Public Function Cargar() As ConfiguracionConexiones
        ' File.ReadAllText is outside the Try, so an I/O error on an existing master propagates to
        ' the caller rather than triggering migration over it.
        If File.Exists(RutaArchivo) Then
            Dim raw As String = File.ReadAllText(RutaArchivo).Trim()
            Try
                If CifradoConfiguracion.EsContenidoCifrado(raw) Then
                    raw = CifradoConfiguracion.Descifrar(raw)
                End If
                Dim cfg As ConfiguracionConexiones = DeserializarJson(raw)
                ' A master that parses but has zero connections counts as unusable and is replaced
                ' by the migrated one.
                If cfg IsNot Nothing AndAlso cfg.Conexiones.Count > 0 Then
                    Return cfg
                End If
            Catch
                ' Contenido corrupto: cae en la migración; un archivo que no se pudo leer no.
            End Try
        End If

        ' The mirror, or default values when it is missing, becomes the new single-entry
        ' configuration, and it is saved at once so the next load finds the master.
        Dim migrada As ConfiguracionConexiones = MigrarDesdeArchivoLegado()
        Try
            Guardar(migrada)
        Catch
        End Try
        Return migrada
    End Function

    ''' <summary>Lee el archivo legado de una sola conexión (key=value o por líneas)
    ''' y lo convierte en una ConfiguracionConexiones con una entrada de nombre
    ''' sugerido. Usado en la migración automática.</summary>
    Public Function MigrarDesdeArchivoLegado() As ConfiguracionConexiones
        Dim cfg As New ConfiguracionConexiones()

        Dim d As DatosConexion = Nothing
        ' Any read or decryption failure leaves d as Nothing, so migration always produces one
        ' entry, made of defaults if needed.
        Try
            If File.Exists(RutaEspejo) Then
                Dim raw As String = File.ReadAllText(RutaEspejo).Trim()
                If CifradoConfiguracion.EsContenidoCifrado(raw) Then
                    raw = CifradoConfiguracion.Descifrar(raw)
                End If
                d = LeerLegado(raw)
            End If
        Catch
        End Try

        If d Is Nothing Then
            d = New DatosConexion()
        End If
        ' The name is always replaced with the suggested one, because the legacy format stores
        ' none.
        d.Nombre = NombreSugerido(d)

        cfg.Conexiones.Add(d)
        cfg.Activa = d.Nombre
        Return cfg
    End Function

    ''' <summary>Interpreta el contenido en formato legado.</summary>
    Public Function LeerLegado(contenido As String) As DatosConexion
        If String.IsNullOrWhiteSpace(contenido) Then Return Nothing

        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim posicionales As New List(Of String)

        ' Line endings are normalized first so files written with CRLF, CR or LF all split into
        ' the same lines.
        Dim lineas As String() = contenido.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
        For Each rawLine As String In lineas
            Dim ln As String = rawLine.Trim()
            If ln = "" OrElse ln.StartsWith("#") Then Continue For
            If ln.Contains("=") Then
                ' Splitting into at most two parts keeps any later '=' inside the value, as in a
                ' password like "a=b".
                Dim partes As String() = ln.Split(New Char() {"="c}, 2)
                ' Keys are matched without regard to case, and a repeated key keeps its last
                ' value.
                valores(partes(0).Trim()) = partes(1).Trim()
            Else
                posicionales.Add(ln)
            End If
        Next

        ' Lines without '=' are read in order as server, port, user, password and database, each
        ' used only if the key=value form did not already supply it. Example: "db1", "3307",
        ' "admin" gives server db1, port 3307, user admin, and the default password and database.
        If posicionales.Count > 0 AndAlso Not valores.ContainsKey("server") Then valores("server") = posicionales(0)
        If posicionales.Count > 1 AndAlso Not valores.ContainsKey("port") Then valores("port") = posicionales(1)
        If posicionales.Count > 2 AndAlso Not valores.ContainsKey("user") Then valores("user") = posicionales(2)
        If posicionales.Count > 3 AndAlso Not valores.ContainsKey("password") Then valores("password") = posicionales(3)
        If posicionales.Count > 4 AndAlso Not valores.ContainsKey("database") Then valores("database") = posicionales(4)

        Dim d As New DatosConexion()
        ' The aliases are tried in the order listed. Because positional values are stored under
        ' "server", a first positional line takes precedence over a host= or ip= line.
        d.Servidor = Valor(valores, d.Servidor, "server", "servidor", "host", "ip")
        d.Puerto = Valor(valores, d.Puerto, "port", "puerto")
        d.Usuario = Valor(valores, d.Usuario, "user", "usuario", "uid")
        d.Clave = Valor(valores, d.Clave, "password", "pass", "pwd", "clave")
        d.BaseDatos = Valor(valores, d.BaseDatos, "database", "base", "bd", "dbname")
        Return d
    End Function

    ''' <summary>
    ''' Returns the first alias whose value is not blank; blank values fall back to the field's
    ''' default rather than clearing it.
    ''' </summary>
    Private Function Valor(valores As Dictionary(Of String, String), valorDefault As String,
                           ParamArray claves() As String) As String
        For Each c As String In claves
            If valores.ContainsKey(c) AndAlso Not String.IsNullOrWhiteSpace(valores(c)) Then
                Return valores(c)
            End If
        Next
        Return valorDefault
    End Function

    ''' <summary>Nombre sugerido: "Local" si el servidor es el local, el servidor
    ''' en mayúsculas si es remoto; se añade la BD si no es la predeterminada.</summary>
    Public Function NombreSugerido(d As DatosConexion) As String
        Dim srv As String = (If(d.Servidor, "")).Trim()
        Dim nombre As String
        ' These spellings of the local machine all give "Local"; any other server is shown
        ' upper-cased, so "srv01" gives "SRV01".
        If srv = "" OrElse srv = "127.0.0.1" OrElse srv = "localhost" OrElse srv = "::1" OrElse srv = "." Then
            nombre = "Local"
        Else
            nombre = srv.ToUpperInvariant()
        End If
        ' Example: server srv01 with database "ventas" gives "SRV01 · ventas"; the default
        ' "checador" adds nothing.
        If Not String.Equals(d.BaseDatos, "checador", StringComparison.OrdinalIgnoreCase) Then
            nombre += " · " & d.BaseDatos
        End If
        Return nombre
    End Function

    ''' <summary>Garantiza un nombre disponible dentro de la configuración. Si
    ''' el propuesto ya existe, anexa un sufijo numérico.</summary>
    Public Function NombreUnico(cfg As ConfiguracionConexiones, propuesto As String) As String
        Dim n As String = (If(propuesto, "")).Trim()
        If n = "" Then n = "Conexión"
        Dim candidato As String = n
        Dim i As Integer = 2
        ' The comparison ignores case and the suffix starts at 2: if "Local" and "Local (2)" are
        ' taken, the result is "Local (3)".
        Do While cfg.Conexiones.Any(Function(c) String.Equals(c.Nombre, candidato, StringComparison.OrdinalIgnoreCase))
            candidato = String.Format("{0} ({1})", n, i)
            i += 1
        Loop
        Return candidato
    End Function

    ''' <summary>Escribe la configuración en JSON, actualiza el espejo legado
    ''' y cifra el texto cuando ya está habilitado el cifrado.</summary>
    Public Sub Guardar(cfg As ConfiguracionConexiones)
        ' An empty configuration is never written, so the master never holds zero connections.
        If cfg Is Nothing OrElse cfg.Conexiones Is Nothing OrElse cfg.Conexiones.Count = 0 Then Return

        Dim dir As String = Path.GetDirectoryName(RutaArchivo)
        If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If

        Dim txt As String = SerializarJson(cfg)
        ' The decision is made from the files as they exist before this write, so an encrypted
        ' master stays encrypted after every save.
        If DebeCifrar() Then
            txt = CifradoConfiguracion.Cifrar(txt)
        End If
        ' UTF8Encoding(False) writes no byte-order mark, which keeps the leading text intact for
        ' EsContenidoCifrado and for the JSON reader.
        File.WriteAllText(RutaArchivo, txt, New System.Text.UTF8Encoding(False))
        ' The mirror is written after the master, so its own DebeCifrar check sees the master that
        ' was just written.
        EscribirEspejo(cfg.ObtenerActiva())
    End Sub

    ''' <summary>
    ''' The master takes precedence; the mirror is consulted only when there is no master. A read
    ''' error or no files means plain text.
    ''' </summary>
    Private Function DebeCifrar() As Boolean
        Try
            If File.Exists(RutaArchivo) Then
                Return CifradoConfiguracion.EsContenidoCifrado(File.ReadAllText(RutaArchivo).Trim())
            End If
            If File.Exists(RutaEspejo) Then
                Return CifradoConfiguracion.EsContenidoCifrado(File.ReadAllText(RutaEspejo).Trim())
            End If
        Catch
        End Try
        Return False
    End Function

    Private Sub EscribirEspejo(d As DatosConexion)
        If d Is Nothing Then Return
        ' Failures here are swallowed, so a mirror that cannot be written does not undo or fail
        ' the master save.
        Try
            Dim dir As String = Path.GetDirectoryName(RutaEspejo)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
            Dim txt As String = CifradoConfiguracion.ArmarConfiguracion(d.Servidor, d.Puerto, d.Usuario, d.Clave, d.BaseDatos)
            If DebeCifrar() Then
                txt = CifradoConfiguracion.Cifrar(txt)
            End If
            File.WriteAllText(RutaEspejo, txt, New System.Text.UTF8Encoding(False))
        Catch
        End Try
    End Sub

    ''' <summary>Activa la conexión con ese nombre, la deja cargada en las
    ''' variables globales y la marca como la activa.</summary>
    Public Function Activar(nombre As String) As DatosConexion
        ' It reloads from disk instead of using any in-memory configuration, so only saved entries
        ' can be activated.
        Dim cfg As ConfiguracionConexiones = Cargar()
        Dim d As DatosConexion = cfg.Conexiones.FirstOrDefault(Function(c) String.Equals(c.Nombre, nombre, StringComparison.OrdinalIgnoreCase))
        ' For an unknown name nothing is saved and the global settings are left unchanged.
        If d Is Nothing Then Return Nothing

        ' The stored spelling of the name is used, not the caller's casing.
        cfg.Activa = d.Nombre
        Guardar(cfg)

        ' Aplica la conexión en las variables globales, sin reabrir la aplicación.
        variables.AplicarConexion(d)
        Return d
    End Function

    ''' <summary>Registra que la conexión identificada por nombre acaba de
    ''' funcionar.</summary>
    Public Sub MarcarExito(nombre As String)
        Try
            Dim cfg As ConfiguracionConexiones = Cargar()
            Dim d As DatosConexion = cfg.Conexiones.FirstOrDefault(Function(x) String.Equals(x.Nombre, nombre, StringComparison.OrdinalIgnoreCase))
            If d Is Nothing Then Return
            ' Local time in a sortable format; any non-blank value makes the entry Verificada.
            d.UltimoExito = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
            Guardar(cfg)
        Catch
            ' Nunca rompe por un problema de archivos.
        End Try
    End Sub

    ''' <summary>Cambia sólo la base de datos en la conexión activa.</summary>
    Public Sub CambiarBaseDeLaActiva(nombreBd As String)
        Try
            Dim cfg As ConfiguracionConexiones = Cargar()
            Dim actual As DatosConexion = cfg.ObtenerActiva()
            If actual Is Nothing Then Return
            actual.BaseDatos = nombreBd
            ' The new database has not been tested, so the entry goes back to showing "(sin
            ' probar)".
            actual.UltimoExito = ""
            Guardar(cfg)
            ' Global settings are updated only after the save succeeds; any error skips this step
            ' silently.
            variables.AplicarConexion(actual)
        Catch
        End Try
    End Sub

    Public Function Probar(d As DatosConexion, ByRef mensaje As String) As Boolean
        Try
            ' A six-second timeout keeps a test from hanging on an unreachable host. Using closes
            ' the connection as soon as the test succeeds.
            Using conn As New MySqlConnection(d.Cadena(6))
                conn.Open()
                mensaje = String.Format("Conectado a {0} en {1}.", d.BaseDatos, d.Servidor)
                Return True
            End Using
        Catch ex As MySqlException
            ' Error 1045 (access denied) and 1049 (unknown database) both mean the server
            ' answered, so they get their own messages apart from network failures.
            Select Case ex.Number
                Case 1045
                    mensaje = "El servidor respondió, pero rechazó el usuario o la contraseña."
                Case 1049
                    mensaje = String.Format("El servidor respondió, pero no existe la base de datos '{0}'.", d.BaseDatos)
                Case Else
                    mensaje = "No se pudo conectar: " & ex.Message
            End Select
            ' A test result is not recorded here; MarcarExito stores a success separately.
            Return False
        Catch ex As Exception
            mensaje = "No se pudo conectar: " & ex.Message
            Return False
        End Try
    End Function

    ' ---- JSON: se escribe a mano y se lee con JavaScriptSerializer ----

    Public Function SerializarJson(cfg As ConfiguracionConexiones) As String
        ' Every value is written as a JSON string, including the port, with the same key names
        ' DeserializarJson reads. The last object is written without a trailing comma so the array
        ' stays valid.
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("{")
        sb.AppendLine(String.Format("  ""activa"": ""{0}"",", Escapar(cfg.Activa)))
        sb.AppendLine("  ""conexiones"": [")
        For i As Integer = 0 To cfg.Conexiones.Count - 1
            Dim d As DatosConexion = cfg.Conexiones(i)
            sb.AppendLine("    {")
            sb.AppendLine(String.Format("      ""nombre"": ""{0}"",", Escapar(d.Nombre)))
            sb.AppendLine(String.Format("      ""server"": ""{0}"",", Escapar(d.Servidor)))
            sb.AppendLine(String.Format("      ""port"": ""{0}"",", Escapar(d.Puerto)))
            sb.AppendLine(String.Format("      ""user"": ""{0}"",", Escapar(d.Usuario)))
            sb.AppendLine(String.Format("      ""password"": ""{0}"",", Escapar(d.Clave)))
            sb.AppendLine(String.Format("      ""database"": ""{0}"",", Escapar(d.BaseDatos)))
            sb.AppendLine(String.Format("      ""ultimo_exito"": ""{0}""", Escapar(d.UltimoExito)))
            sb.AppendLine(If(i = cfg.Conexiones.Count - 1, "    }", "    },"))
        Next
        sb.AppendLine("  ]")
        sb.Append("}")
        Return sb.ToString()
    End Function

    Public Function DeserializarJson(texto As String) As ConfiguracionConexiones
        If String.IsNullOrWhiteSpace(texto) Then Return Nothing
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        ' DeserializeObject returns a Dictionary(Of String, Object) for a JSON object, so a
        ' top-level array or plain value yields Nothing here.
        Dim root As Dictionary(Of String, Object) = TryCast(js.DeserializeObject(texto), Dictionary(Of String, Object))
        If root Is Nothing Then Return Nothing

        Dim cfg As New ConfiguracionConexiones()
        If root.ContainsKey("activa") AndAlso root("activa") IsNot Nothing Then
            cfg.Activa = root("activa").ToString()
        End If

        Dim lista As Object() = TryCast(If(root.ContainsKey("conexiones"), root("conexiones"), Nothing), Object())
        If lista Is Nothing Then Return cfg

        ' Items that are not objects are skipped instead of failing the whole load.
        For Each o As Object In lista
            Dim fila As Dictionary(Of String, Object) = TryCast(o, Dictionary(Of String, Object))
            If fila Is Nothing Then Continue For
            Dim d As New DatosConexion()
            d.Nombre = LeerTexto(fila, "nombre", d.Nombre)
            d.Servidor = LeerTexto(fila, "server", d.Servidor)
            d.Puerto = LeerTexto(fila, "port", d.Puerto)
            d.Usuario = LeerTexto(fila, "user", d.Usuario)
            d.Clave = LeerTexto(fila, "password", d.Clave)
            d.BaseDatos = LeerTexto(fila, "database", d.BaseDatos)
            d.UltimoExito = LeerTexto(fila, "ultimo_exito", "")
            ' Unnamed entries get a suggested name that is checked only against the entries
            ' already added above them.
            If String.IsNullOrWhiteSpace(d.Nombre) Then
                d.Nombre = NombreUnico(cfg, NombreSugerido(d))
            End If
            cfg.Conexiones.Add(d)
        Next
        Return cfg
    End Function

    Private Function LeerTexto(fila As Dictionary(Of String, Object), clave As String, valorDefault As String) As String
        If Not fila.ContainsKey(clave) OrElse fila(clave) Is Nothing Then Return valorDefault
        Dim v As String = fila(clave).ToString()
        ' A blank value falls back to the default, so "port": "" becomes "3306". Password and
        ' ultimo_exito keep their blank, so an empty password or a never-tested entry is preserved
        ' on reload.
        If String.IsNullOrWhiteSpace(v) AndAlso clave <> "password" AndAlso clave <> "ultimo_exito" Then Return valorDefault
        Return v
    End Function

    Private Function Escapar(s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In s
            Select Case ch
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case ControlChars.Lf : sb.Append("\n")
                Case ControlChars.Cr : sb.Append("\r")
                Case ControlChars.Tab : sb.Append("\t")
                Case Else
                    If AscW(ch) < 32 Then
                        sb.Append("\u" & AscW(ch).ToString("x4"))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

End Module
