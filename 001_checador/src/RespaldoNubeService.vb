' Backs up the local MySQL database to a remote backup API and lists or downloads earlier uploads,
' using settings kept in row id=1 of empresa_configuracion. GenerarYSubirRespaldo drives the
' upload: it reads the settings, checks the service status and quota, builds a local .sql dump,
' zips it, then sends it as one signed PUT or as numbered parts. Every JSON call goes through
' LlamarApi, which adds the normalized installation key as a header and turns HTTP errors into
' exceptions carrying the server's message. The Tomar* helpers read the loosely typed dictionaries
' that JavaScriptSerializer returns and fall back to empty values when a field is missing.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports MySql.Data.MySqlClient

''' <summary>Cliente del servicio de respaldos en la nube.
''' Convierte el respaldo local en .sql.zip, lo sube contra la API y permite listar/descargar.
''' Usa HttpWebRequest y el JavaScriptSerializer nativo de .NET 4.x.</summary>
Public Module RespaldoNubeService

    ''' <summary>
    ''' Fallback base URL, used when the stored URL is blank, both when reading settings and when
    ''' building each request in LlamarApi.
    ''' </summary>
    Public Const ApiUrlPorDefecto As String = "https://backups.example"

    ' Cantidad máxima de números de parte que se piden a la API en cada petición de URLs.
    Private Const PartesPorPeticion As Integer = 100

#Region "Objetos de datos"

    ''' <summary>Configuración guardada del respaldo a la nube (tabla empresa_configuracion).</summary>
    Public Class ConfigRespaldoNube
        ''' <summary>
        ''' Only GenerarYSubirRespaldo acts on this flag; the listing and download calls run
        ''' whatever its value.
        ''' </summary>
        Public Property Habilitado As Boolean
        Public Property ApiUrl As String = ApiUrlPorDefecto
        ''' <summary>
        ''' Holds the key in plain text in memory: it is decrypted on read and encrypted again by
        ''' GuardarConfigRespaldoNube.
        ''' </summary>
        Public Property Clave As String = ""
        ''' <summary>
        ''' Set only by GenerarYSubirRespaldo after a successful upload; GuardarConfigRespaldoNube
        ''' never writes it.
        ''' </summary>
        Public Property UltimoRespaldo As DateTime?
    End Class

    ''' <summary>Estado devuelto por GET /api/estado: qué hay disponible para este equipo.</summary>
    Public Class EstadoRespaldo
        Public Property Activo As Boolean
        Public Property Motivo As String = ""
        Public Property Mensaje As String = ""
        Public Property Cliente As String = ""
        Public Property Equipo As String = ""
        Public Property Vence As DateTime?
        ''' <summary>
        ''' The byte limits come from the "limites" sub-object and stay 0 when the API leaves them
        ''' out, so GenerarYSubirRespaldo then rejects any non-empty zip.
        ''' </summary>
        Public Property CuotaBytes As Long
        Public Property UsadoBytes As Long
        Public Property DisponibleBytes As Long
        Public Property MaxArchivoBytes As Long
    End Class

    ''' <summary>Un respaldo ya subido a la nube.</summary>
    Public Class RespaldoEnNube
        Public Property Id As String = ""
        Public Property Nombre As String = ""
        Public Property Bytes As Long
        ''' <summary>
        ''' Taken from completed_at; stays Nothing when that field is missing or can't be parsed.
        ''' </summary>
        Public Property Fecha As DateTime?
        Public Property EsPropio As Boolean
    End Class

#End Region

#Region "Configuración (tabla empresa_configuracion)"

    ''' <summary>Lee la configuración del respaldo a la nube desde MySQL.</summary>
    Public Function ObtenerConfigRespaldoNube() As ConfigRespaldoNube
        ' Starts from the class defaults, so any failure below returns: disabled, default URL,
        ' empty key, no last-backup date.
        Dim cfg As New ConfigRespaldoNube()
        Try
            Using conexion As MySqlConnection = variables.ObtenerConexion()
                conexion.Open()
                ' Called before the SELECT so the table and its columns exist on a first run.
                modEstructuraTablas.AsegurarTabla(conexion, "empresa_configuracion")
                Using comando As New MySqlCommand("SELECT respaldo_nube_habilitado, IFNULL(respaldo_nube_api_url,''), IFNULL(respaldo_nube_clave,''), respaldo_nube_ultimo_respaldo FROM empresa_configuracion WHERE id=1", conexion)
                    Using lector As MySqlDataReader = comando.ExecuteReader()
                        If lector.Read() Then
                            cfg.Habilitado = Convert.ToBoolean(lector.GetValue(0))
                            Dim url As String = lector.GetString(1).Trim()
                            ' Strips trailing slashes so LlamarApi can append paths that start
                            ' with "/" without doubling them.
                            cfg.ApiUrl = If(url = "", ApiUrlPorDefecto, url.TrimEnd("/"c))
                            Dim claveGuardada As String = lector.GetString(2)
                            ' Older rows may hold the key unencrypted, so decryption runs only
                            ' when the stored text is recognised as encrypted.
                            cfg.Clave = If(CifradoConfiguracion.EsContenidoCifrado(claveGuardada), CifradoConfiguracion.Descifrar(claveGuardada), claveGuardada)
                            If Not lector.IsDBNull(3) Then cfg.UltimoRespaldo = lector.GetDateTime(3)
                        End If
                    End Using
                End Using
            End Using
        Catch
            ' Si la tabla está vacía o aún no existe, se devuelven los valores por defecto.
        End Try
        Return cfg
    End Function

    ''' <summary>Guarda la configuración del respaldo a la nube en empresa_configuracion.</summary>
    Public Sub GuardarConfigRespaldoNube(ByVal cfg As ConfigRespaldoNube)
        ' Unlike the read, errors here are not caught, so the caller sees a failed save. It only
        ' updates row id=1 and never inserts it.
        Using conexion As MySqlConnection = variables.ObtenerConexion()
            conexion.Open()
            modEstructuraTablas.AsegurarTabla(conexion, "empresa_configuracion")
            Using comando As New MySqlCommand("UPDATE empresa_configuracion SET respaldo_nube_habilitado=@hab, respaldo_nube_api_url=@url, respaldo_nube_clave=@clave WHERE id=1", conexion)
                comando.Parameters.AddWithValue("@hab", If(cfg.Habilitado, 1, 0))
                ' Blank values are stored as NULL; on the next read the IFNULL turns them back
                ' into the default URL and an empty key.
                comando.Parameters.AddWithValue("@url", If(String.IsNullOrWhiteSpace(cfg.ApiUrl), DBNull.Value, CObj(cfg.ApiUrl.Trim().TrimEnd("/"c))))
                ' The key is normalized before encryption, so what is stored is the same text
                ' later sent in the request header.
                comando.Parameters.AddWithValue("@clave", If(String.IsNullOrWhiteSpace(cfg.Clave), DBNull.Value, CObj(CifradoConfiguracion.Cifrar(NormalizarClave(cfg.Clave)))))
                comando.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>La API acepta la clave en cualquier formato (con o sin guiones); se guarda normalizada.</summary>
    Public Function NormalizarClave(ByVal clave As String) As String
        ' Keeps only letters and digits and upper-cases them, for example "ab-12 cd" becomes
        ' "AB12CD".
        If clave Is Nothing Then Return ""
        Dim sb As New StringBuilder()
        For Each c As Char In clave
            If Char.IsLetterOrDigit(c) Then sb.Append(Char.ToUpperInvariant(c))
        Next
        Return sb.ToString()
    End Function

#End Region

#Region "API (endpoints)"

    ''' <summary>Consulta GET /api/estado. Devuelve Nothing si no hay conexión o la clave es inválida.</summary>
    Public Function ObtenerEstado(ByVal cfg As ConfigRespaldoNube, ByRef mensaje As String) As EstadoRespaldo
        ' Returns without a network call when no key is set, because the API would reject the
        ' request anyway.
        If String.IsNullOrWhiteSpace(cfg.Clave) Then
            mensaje = "Falta capturar la clave de instalación que te dio el proveedor."
            Return Nothing
        End If
        Try
            ' The top-level fields come from the root object, and the quota fields from the nested
            ' "limites" and "equipo" objects. A missing nested object yields empty text or 0
            ' rather than an error.
            Dim r = DeserializarObjeto(LlamarApi("GET", cfg, "/api/estado", Nothing))
            Dim limites = TomarObjeto(r, "limites")
            Dim equipo = TomarObjeto(r, "equipo")
            Dim estado As New EstadoRespaldo() With {
                .Activo = TomarBool(r, "activo"),
                .Motivo = TomarTexto(r, "motivo"),
                .Mensaje = TomarTexto(r, "mensaje"),
                .Cliente = TomarTexto(r, "cliente"),
                .Equipo = TomarTexto(equipo, "nombre"),
                .Vence = TomarFecha(r, "vence"),
                .CuotaBytes = TomarLargo(limites, "cuotaBytes"),
                .UsadoBytes = TomarLargo(limites, "usadoBytes"),
                .DisponibleBytes = TomarLargo(limites, "disponibleBytes"),
                .MaxArchivoBytes = TomarLargo(limites, "maxArchivoBytes")
            }
            ' Even on success, mensaje receives the server's own text, which callers can show when
            ' Activo is False.
            mensaje = estado.Mensaje
            Return estado
        Catch ex As Exception
            ' LlamarApi has already replaced network errors with the server's message, so this
            ' text can be shown to the user directly.
            mensaje = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>Verifica la conexión con la API: status, cuota e identificación del equipo.</summary>
    Public Function ProbarConexion(ByVal cfg As ConfigRespaldoNube, ByRef mensaje As String) As Boolean
        ' Nothing means either no key or a failed call; ObtenerEstado has already filled mensaje
        ' in both cases.
        Dim estado = ObtenerEstado(cfg, mensaje)
        If estado Is Nothing Then Return False
        If Not estado.Activo Then
            mensaje = "El servicio de respaldos no está disponible para este equipo: " & estado.Mensaje
            Return False
        End If
        mensaje = "Conexión correcta." & vbCrLf & vbCrLf &
                  "Cliente: " & estado.Cliente & vbCrLf &
                  "Equipo: " & estado.Equipo & vbCrLf &
                  If(estado.Vence.HasValue, "Vigencia: hasta el " & estado.Vence.Value.ToString("dd/MM/yyyy") & vbCrLf, "") &
                  "Espacio usado: " & FormatearBytes(estado.UsadoBytes) & " de " & FormatearBytes(estado.CuotaBytes) &
                  " (disponible " & FormatearBytes(estado.DisponibleBytes) & ")" & vbCrLf &
                  "Máximo por respaldo: " & FormatearBytes(estado.MaxArchivoBytes)
        Return True
    End Function

    ''' <summary>Genera el respaldo local (.sql), lo comprime, verifica el límite y lo sube.</summary>
    Public Function GenerarYSubirRespaldo(ByRef mensaje As String) As Boolean
        ' Declared outside the Try so the Finally block can delete the zip. If the work fails
        ' before compressing, zip stays "" and BorrarSiExiste does nothing.
        Dim sql As String = ""
        Dim zip As String = ""
        Try
            Dim cfg As ConfigRespaldoNube = ObtenerConfigRespaldoNube()
            If Not cfg.Habilitado Then
                mensaje = "El respaldo a la nube no está habilitado."
                Return False
            End If
            If String.IsNullOrWhiteSpace(cfg.Clave) Then
                mensaje = "El respaldo a la nube está habilitado pero falta capturar la clave de instalación."
                Return False
            End If

            ' 1) Estado: confirmar servicio activo y leer la cuota.
            Dim estadoMsg As String = ""
            ' The status is fetched before any local work, so an inactive service or a bad key
            ' costs no dump or compression.
            Dim estado As EstadoRespaldo = ObtenerEstado(cfg, estadoMsg)
            If estado Is Nothing Then
                mensaje = "No se pudo consultar el servicio de respaldos: " & estadoMsg
                Return False
            End If
            If Not estado.Activo Then
                mensaje = "El servicio de respaldos no está disponible para este equipo: " & estado.Mensaje
                Return False
            End If

            ' 2) Generar el respaldo local.
            Dim dirMsg As String = ""
            ' An empty string means the local dump failed; dirMsg carries the reason and, on
            ' success, the text appended to the final message.
            sql = modMigraciones.IntentarRespaldoAutomatico(dirMsg)
            If sql = "" Then
                mensaje = "No se pudo generar el respaldo local, así que no se subió nada a la nube: " & dirMsg
                Return False
            End If

            ' 3) Comprimir a .sql.zip y comparar el peso contra cuota/límite ANTES de gastar tráfico.
            zip = ComprimirRespaldo(sql)
            Dim bytesZip As Long = New FileInfo(zip).Length
            ' For example, a 5 MB zip with MaxArchivoBytes at 4 MB stops here without any upload.
            ' The per-file limit is checked before the remaining quota.
            If bytesZip > estado.MaxArchivoBytes Then
                mensaje = "El respaldo comprimido pesa " & FormatearBytes(bytesZip) &
                          " y el máximo por archivo de este equipo es " & FormatearBytes(estado.MaxArchivoBytes) & "."
                Return False
            End If
            If bytesZip > estado.DisponibleBytes Then
                mensaje = "El respaldo comprimido pesa " & FormatearBytes(bytesZip) &
                          " y solo quedan " & FormatearBytes(estado.DisponibleBytes) & " de cuota disponible."
                Return False
            End If

            ' Pre-flight con el tamaño estimado.
            LlamarApi("POST", cfg, "/api/uploads/preflight",
                      Serializar(New Dictionary(Of String, Object) From {{"estimatedBytes", bytesZip}}))

            ' 4) Iniciar la subida. En multipart la API firma las URLs de parte por lotes.
            Dim nombreArchivo As String = Path.GetFileName(zip)
            ' The init response decides the upload path: "mode", the upload "id" used in the later
            ' paths, the storage "key" shown in the final message, and either a single "url" or a
            ' "partSize".
            Dim init = DeserializarObjeto(LlamarApi("POST", cfg, "/api/uploads/init",
                Serializar(New Dictionary(Of String, Object) From {
                    {"fileName", nombreArchivo},
                    {"sizeBytes", bytesZip},
                    {"contentType", "application/zip"}})))

            Dim idSubida As String = TomarTexto(init, "id")
            Dim modo As String = TomarTexto(init, "mode")
            Dim clave As String = TomarTexto(init, "key")

            Try
                ' Any mode other than "single" is treated as multipart.
                If modo = "single" Then
                    ' Ruta corta: un solo PUT y un complete normal.
                    SubirTramo(TomarTexto(init, "url"), zip, 0, bytesZip, "application/zip")
                    LlamarApi("POST", cfg, "/api/uploads/" & idSubida & "/complete", "{}")
                Else
                    ' The complete call receives the list of PartNumber/ETag pairs, in the order
                    ' in which the parts were sent.
                    Dim etags As List(Of Object) = SubirMultipart(cfg, idSubida, zip, bytesZip, TomarLargo(init, "partSize"))
                    LlamarApi("POST", cfg, "/api/uploads/" & idSubida & "/complete",
                              Serializar(New Dictionary(Of String, Object) From {{"parts", etags}}))
                End If
            Catch
                ' No dejar esperando una subida incompleta.
                Try
                    ' A failure of the abort itself is ignored, so the original upload error is
                    ' the one rethrown.
                    LlamarApi("POST", cfg, "/api/uploads/" & idSubida & "/abort", "{}")
                Catch
                End Try
                ' Rethrowing sends control to the outer Catch, which builds the user message, and
                ' the Finally still deletes the zip.
                Throw
            End Try

            ' 5) Marca de tiempo local del último respaldo en la nube.
            Try
                ' The upload has already succeeded, so a failure to record the timestamp is
                ' ignored and does not turn the result into an error.
                Using conexion As MySqlConnection = variables.ObtenerConexion()
                    conexion.Open()
                    Using cmd As New MySqlCommand("UPDATE empresa_configuracion SET respaldo_nube_ultimo_respaldo=NOW() WHERE id=1", conexion)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch
            End Try

            mensaje = "Respaldo subido a la nube (" & FormatearBytes(bytesZip) & "): " & clave & vbCrLf & dirMsg
            Return True
        Catch ex As Exception
            mensaje = "No se pudo subir el respaldo a la nube: " & ex.Message
            Return False
        Finally
            ' El respaldo local se conserva; solo se quita el zip temporal.
            BorrarSiExiste(zip)
        End Try
    End Function

    ''' <summary>Lista los respaldos subidos al prefijo de este cliente en la nube.</summary>
    Public Function ListarRespaldosNube(ByVal cfg As ConfigRespaldoNube, ByRef mensaje As String) As List(Of RespaldoEnNube)
        ' Always returns a list, never Nothing. An empty list together with a non-empty mensaje
        ' means the call failed.
        Dim lista As New List(Of RespaldoEnNube)()
        mensaje = ""
        If String.IsNullOrWhiteSpace(cfg.Clave) Then
            mensaje = "Falta capturar la clave de instalación."
            Return lista
        End If
        Try
            Dim r = DeserializarObjeto(LlamarApi("GET", cfg, "/api/uploads", Nothing))
            ' Elements that are not JSON objects are skipped. Field names follow the API's
            ' snake_case here, unlike the camelCase of the status call.
            For Each elem In TomarLista(r, "uploads")
                Dim d = TryCast(elem, Dictionary(Of String, Object))
                If d Is Nothing Then Continue For
                lista.Add(New RespaldoEnNube() With {
                    .Id = TomarTexto(d, "id"),
                    .Nombre = TomarTexto(d, "nombre"),
                    .Bytes = TomarLargo(d, "size_bytes"),
                    .Fecha = TomarFecha(d, "completed_at"),
                    .EsPropio = TomarBool(d, "propio")
                })
            Next
        Catch ex As Exception
            mensaje = ex.Message
        End Try
        Return lista
    End Function

    ''' <summary>Descarga un respaldo por streaming a disco. Nada cruza por memoria.</summary>
    Public Function DescargarRespaldo(ByVal cfg As ConfigRespaldoNube, ByVal idRespaldo As String, ByVal rutaDestino As String, ByRef mensaje As String) As Boolean
        mensaje = ""
        Try
            ' The API returns a signed URL, and the file is then fetched straight from it without
            ' the key header.
            Dim info = DeserializarObjeto(LlamarApi("POST", cfg, "/api/uploads/" & idRespaldo & "/download-url", "{}"))
            Dim url As String = TomarTexto(info, "url")
            If String.IsNullOrWhiteSpace(url) Then
                mensaje = "El servidor no devolvió una URL de descarga."
                Return False
            End If

            AsegurarTls()
            Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            req.Method = "GET"
            ' The 2-minute timeout covers connecting and getting the response; the 10-minute
            ' read/write timeout covers each read of a large body.
            req.Timeout = 120000
            req.ReadWriteTimeout = 600000
            Using respuesta As WebResponse = req.GetResponse()
                Using flujo As Stream = respuesta.GetResponseStream()
                    ' Escribir a un archivo temporal y mover al final para no dejar uno parcial.
                    Dim temporal As String = rutaDestino & ".parcial"
                    BorrarSiExiste(temporal)
                    Using archivo As FileStream = File.Create(temporal)
                        ' Copies in 80 KB blocks, so memory use does not grow with the size of the
                        ' backup.
                        flujo.CopyTo(archivo, 81920)
                    End Using
                    BorrarSiExiste(rutaDestino)
                    File.Move(temporal, rutaDestino)
                End Using
            End Using
            Return True
        Catch ex As Exception
            mensaje = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Subidas (multipart de 100 partes por petición)"

    ''' <summary>Sube el archivo en partes, pidiendo cada lote de URLs de parte justo antes de usarlo.</summary>
    Private Function SubirMultipart(ByVal cfg As ConfigRespaldoNube, ByVal idSubida As String,
                                    ByVal archivo As String, ByVal tamano As Long, ByVal tamanoParte As Long) As List(Of Object)
        ' Without a part size, the part count and offsets can't be computed.
        If tamanoParte <= 0 Then Throw New InvalidOperationException("La API no indicó el tamaño de parte.")
        ' For example, 250 bytes with a part size of 100 gives Ceiling(2.5) = 3 parts.
        Dim totalPartes As Integer = CInt(Math.Ceiling(tamano / CDbl(tamanoParte)))
        Dim etags As New List(Of Object)()

        Dim parte As Integer = 1
        While parte <= totalPartes
            ' Números de parte consecutivos de este lote.
            Dim numeros As New List(Of Object)()
            ' Asks for at most PartesPorPeticion URLs at a time. With 250 parts the batches are
            ' 1-100, 101-200 and 201-250, each requested just before it is used.
            Dim hasta As Integer = Math.Min(parte + PartesPorPeticion - 1, totalPartes)
            For i As Integer = parte To hasta
                numeros.Add(i)
            Next

            Dim resp = DeserializarObjeto(LlamarApi("POST", cfg, "/api/uploads/" & idSubida & "/part-urls",
                           Serializar(New Dictionary(Of String, Object) From {{"partNumbers", numeros}})))
            Dim urls = TomarLista(resp, "urls")

            For Each elem In urls
                Dim u = TryCast(elem, Dictionary(Of String, Object))
                If u Is Nothing Then Continue For
                ' The offset comes from the partNumber the API echoes back, not from the element's
                ' position in the list.
                Dim numero As Integer = CInt(TomarLargo(u, "partNumber"))
                ' Integer times Long is computed as Long, so large files don't overflow. For part
                ' 3 of 100-byte parts the offset is 200.
                Dim desplazamiento As Long = (numero - 1) * tamanoParte
                ' Only the last part can be shorter: min(100, 250 - 200) = 50 bytes.
                Dim largo As Long = Math.Min(tamanoParte, tamano - desplazamiento)
                Dim etag As String = SubirTramo(TomarTexto(u, "url"), archivo, desplazamiento, largo, Nothing)
                ' The key names PartNumber and ETag are sent to the complete endpoint exactly as
                ' written here.
                etags.Add(New Dictionary(Of String, Object) From {{"PartNumber", numero}, {"ETag", etag}})
            Next
            ' Moves to the first number of the next batch; the loop ends once the last part has
            ' been uploaded.
            parte = hasta + 1
        End While
        Return etags
    End Function

    ''' <summary>PUT de un tramo del archivo contra la URL firmada. Devuelve el ETag de la respuesta.</summary>
    Private Function SubirTramo(ByVal url As String, ByVal archivo As String,
                                ByVal desde As Long, ByVal largo As Long, ByVal contentType As String) As String
        AsegurarTls()
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "PUT"
        ' A fixed ContentLength together with disabled write buffering lets the body stream from
        ' disk instead of being held in memory.
        req.ContentLength = largo
        ' Content-Type solo se declara si se indicó uno.
        If Not String.IsNullOrEmpty(contentType) Then req.ContentType = contentType
        req.AllowWriteStreamBuffering = False
        req.Timeout = 300000
        req.ReadWriteTimeout = 900000

        Using archivoLocal As New FileStream(archivo, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Each call opens its own read-only handle and seeks to the part's starting offset.
            archivoLocal.Seek(desde, SeekOrigin.Begin)
            Using flujoPeticion As Stream = req.GetRequestStream()
                Dim buffer(81919) As Byte
                Dim restante As Long = largo
                ' Sends at most largo bytes in blocks of up to 81,920 bytes, and stops early if
                ' the file ends first.
                While restante > 0
                    Dim aLeer As Integer = CInt(Math.Min(CLng(buffer.Length), restante))
                    Dim leidos As Integer = archivoLocal.Read(buffer, 0, aLeer)
                    If leidos <= 0 Then Exit While
                    flujoPeticion.Write(buffer, 0, leidos)
                    restante -= leidos
                End While
            End Using
        End Using

        Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            ' Returns the header exactly as received, quotes included, or Nothing when the server
            ' sends none.
            Return resp.Headers("ETag")
        End Using
    End Function

#End Region

#Region "Zip y limpieza"

    Private Function ComprimirRespaldo(ByVal archivoSql As String) As String
        ' Replaces the last extension, so "x.sql" becomes "x.zip". The single entry inside keeps
        ' the .sql file name.
        Dim zip As String = Path.ChangeExtension(archivoSql, ".zip")
        BorrarSiExiste(zip)
        ' Create mode needs a file that does not exist yet, hence the delete just before.
        Using almacen As ZipArchive = ZipFile.Open(zip, ZipArchiveMode.Create)
            ZipFileExtensions.CreateEntryFromFile(almacen, archivoSql, Path.GetFileName(archivoSql), CompressionLevel.Optimal)
        End Using
        Return zip
    End Function

    ''' <summary>
    ''' Deletes a file if it exists. An empty path is ignored and delete errors are swallowed, so
    ''' this can run from Finally without hiding the real error.
    ''' </summary>
    Private Sub BorrarSiExiste(ByVal ruta As String)
        If String.IsNullOrEmpty(ruta) Then Return
        Try
            If File.Exists(ruta) Then File.Delete(ruta)
        Catch
        End Try
    End Sub

#End Region

#Region "Servicio API (HttpWebRequest + JavaScriptSerializer)"

    Private Function LlamarApi(ByVal metodo As String, ByVal cfg As ConfigRespaldoNube,
                               ByVal ruta As String, ByVal cuerpoJson As String) As String
        AsegurarTls()
        ' Builds the full URL from the base and a path that starts with "/", using the default
        ' base when the stored one is blank.
        Dim req As HttpWebRequest = CType(WebRequest.Create(
            If(String.IsNullOrWhiteSpace(cfg.ApiUrl), ApiUrlPorDefecto, cfg.ApiUrl.TrimEnd("/"c)) & ruta), HttpWebRequest)
        req.Method = metodo
        ' Every API call identifies the installation by this normalized key header.
        req.Headers("X-Respaldo-Clave") = NormalizarClave(cfg.Clave)
        req.Accept = "application/json"
        req.Timeout = 120000
        req.ReadWriteTimeout = 120000
        ' GET calls pass Nothing and send no body; POST calls without data send "{}".
        If cuerpoJson IsNot Nothing Then
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(cuerpoJson)
            req.ContentType = "application/json"
            req.ContentLength = bytes.Length
            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Try
            Using respuesta As WebResponse = req.GetResponse()
                Using lector As New StreamReader(respuesta.GetResponseStream())
                    Return lector.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException
            ' Only HTTP and network errors are wrapped with the server's message; other exceptions
            ' propagate unchanged.
            Throw New InvalidOperationException(MensajeDeError(ex), ex)
        End Try
    End Function

    ''' <summary>
    ''' Prefers the JSON "message" field, then the raw body, then the exception's own text. A body
    ''' that is not valid JSON makes deserializing throw, so that case falls through to ex.Message.
    ''' </summary>
    Private Function MensajeDeError(ByVal ex As WebException) As String
        Try
            If ex.Response IsNot Nothing Then
                Using lector As New StreamReader(ex.Response.GetResponseStream())
                    Dim cuerpo As String = lector.ReadToEnd()
                    Dim r = DeserializarObjeto(cuerpo)
                    Dim mensaje As String = TomarTexto(r, "message")
                    If mensaje <> "" Then Return mensaje
                    If cuerpo.Trim() <> "" Then Return cuerpo.Trim()
                End Using
            End If
        Catch
        End Try
        Return ex.Message
    End Function

    Private Sub AsegurarTls()
        Try
            ' Adds TLS 1.2 with OR, so protocols already enabled stay on. The setting applies to
            ' the whole process.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            ' Sends request bodies at once instead of waiting for a 100-Continue reply first.
            ServicePointManager.Expect100Continue = False
        Catch
        End Try
    End Sub

#End Region

#Region "JSON y conversiones"

    Private Function Serializar(ByVal valor As Object) As String
        ' Raises the default size limit so long part lists serialize without error.
        Dim serializador As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Return serializador.Serialize(valor)
    End Function

    Private Function DeserializarObjeto(ByVal json As String) As Dictionary(Of String, Object)
        Dim serializador As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        ' Valid JSON that is not an object, such as an array or a number, becomes an empty
        ' dictionary; invalid JSON throws.
        Return If(TryCast(serializador.DeserializeObject(json), Dictionary(Of String, Object)),
                  New Dictionary(Of String, Object)())
    End Function

    Private Function TomarObjeto(ByVal d As Dictionary(Of String, Object), ByVal clave As String) As Dictionary(Of String, Object)
        If d Is Nothing OrElse Not d.ContainsKey(clave) Then Return New Dictionary(Of String, Object)()
        Return If(TryCast(d(clave), Dictionary(Of String, Object)),
                  New Dictionary(Of String, Object)())
    End Function

    Private Function TomarLista(ByVal d As Dictionary(Of String, Object), ByVal clave As String) As Object()
        If d Is Nothing OrElse Not d.ContainsKey(clave) Then Return New Object(-1) {}
        ' JavaScriptSerializer turns JSON arrays into Object(), so any other value for the key
        ' yields an empty array.
        Return If(TryCast(d(clave), Object()),
                  New Object(-1) {})
    End Function

    Private Function TomarTexto(ByVal d As Dictionary(Of String, Object), ByVal clave As String) As String
        If d Is Nothing OrElse Not d.ContainsKey(clave) OrElse d(clave) Is Nothing Then Return ""
        Return Convert.ToString(d(clave))
    End Function

    Private Function TomarBool(ByVal d As Dictionary(Of String, Object), ByVal clave As String) As Boolean
        If d Is Nothing OrElse Not d.ContainsKey(clave) OrElse d(clave) Is Nothing Then Return False
        Return Convert.ToBoolean(d(clave))
    End Function

    Private Function TomarLargo(ByVal d As Dictionary(Of String, Object), ByVal clave As String) As Long
        If d Is Nothing OrElse Not d.ContainsKey(clave) OrElse d(clave) Is Nothing Then Return 0
        Try
            ' JSON numbers may come back as Integer, Long or Decimal. Convert handles each, and
            ' values that can't be converted give 0.
            Return Convert.ToInt64(d(clave))
        Catch
            Return 0
        End Try
    End Function

    Private Function TomarFecha(ByVal d As Dictionary(Of String, Object), ByVal clave As String) As DateTime?
        Dim texto As String = TomarTexto(d, clave)
        If texto = "" Then Return Nothing
        Dim fecha As DateTime
        ' Parses with the current culture; text that can't be parsed gives Nothing instead of an
        ' error.
        If DateTime.TryParse(texto, fecha) Then Return fecha
        Return Nothing
    End Function

    Public Function FormatearBytes(ByVal bytes As Long) As String
        If bytes <= 0 Then Return "0 B"
        Dim unidades() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim valor As Double = bytes
        Dim i As Integer = 0
        ' Divides by 1024 until the value drops below 1024 or the unit reaches TB. For example,
        ' 1536 becomes "1.5 KB" and 500 stays "500 B".
        While valor >= 1024 AndAlso i < unidades.Length - 1
            valor /= 1024
            i += 1
        End While
        Return valor.ToString(If(i = 0, "0", "0.##")) & " " & unidades(i)
    End Function

#End Region

End Module
