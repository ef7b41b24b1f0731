Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Se conecta al portal de descargas para saber si ya hay una version nueva y
''' ofrecerla. La descarga deja el instalador .exe en TEMP y, antes de
''' ejecutarlo en silencio con privilegios de administrador, se verifica su
''' huella SHA-256 contra la que publica el portal. Nunca se instala un archivo
''' cuya huella no coincida o que no se haya podido verificar.
'''
''' Solo consulta el portal por la version mas reciente del producto; no envia
''' datos de la computadora, del negocio ni del usuario.
''' </summary>
Friend Module modActualizacionApp

    ' URL base del portal.
    Public Const UrlPortal As String = "https://descargas.example"

    ' Producto al que pertenece esta aplicacion segun el portal.
    Public Const ProductoChecador As String = "Checador"

    ' Canal de publicacion; vacio es el canal general.
    Public Const CanalActualizacion As String = ""

    ' Segundos maximos de espera para consultar el portal.
    Private Const SegundosEsperaConsulta As Integer = 10

    ' Parametros de instalacion silenciosa del instalador. /RELANZAR=si le pide
    ' al instalador que vuelva a abrir la aplicacion al terminar.
    Public Const ArgumentosInstalador As String = "/SILENT /NORESTART /RELANZAR=si"

    ''' <summary>
    ''' Revisa el portal; si hay version nueva muestra el aviso. Pensado
    ''' para amarrarlo a un boton del menu.
    ''' </summary>
    Public Sub RevisarAPeticion(propietario As Form)
        Dim info As InfoActualizacion = Nothing
        Dim errConsulta As String = ""

        Dim cursorAnterior As Cursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor
        Try
            info = Consultar(ProductoChecador)
        Catch ex As Exception
            errConsulta = ex.Message
        Finally
            Cursor.Current = cursorAnterior
        End Try

        ' No se conecto al portal: avisar y salir; no inventar versiones.
        If errConsulta <> "" OrElse info Is Nothing Then
            MessageBox.Show("No se pudo consultar el portal para saber si hay una version nueva." & If(errConsulta = "", "", vbCrLf & vbCrLf & errConsulta), "Actualizacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Ya estamos en la mas reciente: avisar y salir.
        If Not EsMasNueva(info.Version, ModVersionApp.VersionApp) Then
            MessageBox.Show("Esta instalacion ya tiene la version mas reciente (" & ModVersionApp.VersionApp & ").", "Actualizacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Hay version nueva: se muestra el aviso.
        MostrarAviso(propietario, info)
    End Sub

    ''' <summary>
    ''' Muestra el formulario de aviso para una version nueva.
    ''' </summary>
    Private Sub MostrarAviso(propietario As Form, info As InfoActualizacion)
        Try
            Using aviso As New frmActualizacionDisponible(info)
                If propietario IsNot Nothing AndAlso Not propietario.IsDisposed Then
                    aviso.ShowDialog(CType(propietario, IWin32Window))
                Else
                    aviso.ShowDialog()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("No fue posible mostrar el aviso de actualizacion: " & ex.Message, "Actualizacion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    #Region "Datos del portal"

    Public Class InfoActualizacion
        Public Property Producto As String = ""
        Public Property Version As String = ""
        Public Property Titulo As String = ""
        Public Property Notas As String = ""
        Public Property Url As String = ""
        Public Property TamanoBytes As Long = 0
        Public Property Sha256 As String = ""
        Public Property PublicadaEn As String = ""

        ''' <summary>El tamaño del archivo en MB, listo para enseñarse al cliente.</summary>
        Public ReadOnly Property TamanoLegible As String
            Get
                If TamanoBytes <= 0 Then Return ""
                Return (TamanoBytes / 1024.0 / 1024.0).ToString("0.0") & " MB"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Pide al portal la version mas reciente de un producto. Devuelve
    ''' Nothing si no hay ninguna publicada (el portal responde 404 o la
    ''' respuesta no trae version o url). Lanza excepcion si no hubo conexion.
    ''' Procesa el JSON con JavaScriptSerializer.
    ''' </summary>
    Public Function Consultar(producto As String) As InfoActualizacion
        AsegurarTls()

        ' CHECADOR_URL_ACTUALIZACIONES apunta la consulta a otro portal; sin ella, el de siempre.
        Dim url As String = If(Environment.GetEnvironmentVariable("CHECADOR_URL_ACTUALIZACIONES"), UrlPortal) & "/api/actualizacion/" & Uri.EscapeDataString(producto)
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "GET"
        ' Timeouts are in milliseconds, so 10 seconds become 10000.
        req.Timeout = SegundosEsperaConsulta * 1000
        req.ReadWriteTimeout = SegundosEsperaConsulta * 1000
        req.UserAgent = "Checador/" & ModVersionApp.VersionApp

        Dim cuerpo As String
        Dim datos As Dictionary(Of String, Object)
        Try
            Dim resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            Using resp
                Using lector As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    cuerpo = lector.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse AndAlso
                                      CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound
            ' Only 404 means "nothing published". Any other HTTP status, timeout or network error
            ' propagates to RevisarAPeticion.
            ex.Response.Close()
            Return Nothing
        End Try

        Dim ser As New JavaScriptSerializer()
        datos = TryCast(ser.DeserializeObject(cuerpo), Dictionary(Of String, Object))
        ' Malformed JSON throws. Valid JSON that is not an object, such as an array or a number,
        ' returns Nothing.
        If datos Is Nothing Then Return Nothing

        Dim info As New InfoActualizacion() With {
            .Producto = Texto(datos, "producto"),
            .Version = Texto(datos, "version"),
            .Titulo = Texto(datos, "titulo"),
            .Notas = Texto(datos, "notas"),
            .Url = Texto(datos, "url"),
            .TamanoBytes = Largo(datos, "tamano_bytes"),
            .Sha256 = Texto(datos, "sha256").Trim().ToLowerInvariant(),
            .PublicadaEn = Texto(datos, "publicada_en")
        }

        ' Una respuesta sin version o sin url de descarga no sirve; equivale a
        ' "no hay actualizacion".
        If info.Version = "" OrElse info.Url = "" Then Return Nothing
        Return info
    End Function

    Private Function Texto(d As Dictionary(Of String, Object), clave As String) As String
        If d Is Nothing OrElse Not d.ContainsKey(clave) OrElse d(clave) Is Nothing Then Return ""
        Return Convert.ToString(d(clave))
    End Function

    Private Function Largo(d As Dictionary(Of String, Object), clave As String) As Long
        If d Is Nothing OrElse Not d.ContainsKey(clave) OrElse d(clave) Is Nothing Then Return 0
        Try
            ' A value that cannot be converted gives 0, which TamanoLegible shows as an empty
            ' string.
            Return Convert.ToInt64(d(clave))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Activa TLS 1.2, que el marco no siempre usa de entrada.
    ''' </summary>
    Private Sub AsegurarTls()
        Try
            ' The Or keeps the protocols already enabled and adds TLS 1.2. This setting is
            ' process-wide and affects every later request.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or
                                                   SecurityProtocolType.Tls12
            ServicePointManager.Expect100Continue = False
        Catch
            ' Si no se pudiera subir el protocolo, la conexion al portal
            ' reportara su propio error.
        End Try
    End Sub

    ''' <summary>True si la version remota es mas nueva que la local. Compara
    ''' por partes separadas por punto: numericamente si ambas partes son
    ''' numeros y, si no, alfabeticamente sin distinguir mayusculas. Las partes
    ''' que faltan cuentan como 0 (3.5 = 3.5.0).</summary>
    Public Function EsMasNueva(remota As String, local As String) As Boolean
        ' An empty remote version is never newer. An empty local version makes any remote version
        ' newer.
        If String.IsNullOrWhiteSpace(remota) Then Return False
        If String.IsNullOrWhiteSpace(local) Then Return True

        Dim piezasRemota() As String = remota.Trim().Split(CType("."c, Char))
        Dim piezasLocal() As String = local.Trim().Split(CType("."c, Char))

        For i As Integer = 0 To Math.Max(piezasRemota.Length, piezasLocal.Length) - 1
            Dim r As String = If(i < piezasRemota.Length, piezasRemota(i).Trim(), "0")
            Dim l As String = If(i < piezasLocal.Length, piezasLocal(i).Trim(), "0")
            ' Example: "3.10" against "3.9" compares 10 with 9 numerically, so it is newer. "3.5"
            ' against "3.5.0" fills the missing part with "0" and returns False.
            If r = l Then Continue For

            Dim nr, nl As Integer
            If Integer.TryParse(r, nr) AndAlso Integer.TryParse(l, nl) Then
                If nr = nl Then Continue For
                Return nr > nl
            Else
                ' Parts that are not both numbers compare as text, so "5b" is newer than "5".
                Dim comp As Integer = String.Compare(r, l, StringComparison.OrdinalIgnoreCase)
                If comp = 0 Then Continue For
                Return comp > 0
            End If
        Next

        Return False
    End Function

    #End Region

    #Region "Descarga e instalacion silenciosa"

    ''' <summary>
    ''' Descarga el instalador y comprueba su huella SHA-256. Deja el .exe en
    ''' TEMP y devuelve su ruta.
    ''' </summary>
    Public Function DescargarInstalador(info As InfoActualizacion, avance As Action(Of Integer)) As String
        AsegurarTls()

        ' Solo se instala un .exe; cualquier otro archivo se rechaza y se indica
        ' que la descarga sea a mano.
        If Not info.Url.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("La version " & info.Version & " esta publicada como un archivo que no es un instalador, asi que no se puede instalar sola. Descargala a mano desde https://descargas.example/Descargas")
        End If

        ' Only the length is checked here. The hash comparison after the download rejects any
        ' value that does not match.
        If info.Sha256.Length <> 64 Then
            Throw New Exception("El portal no publico la huella (SHA-256) de este instalador, asi que no se puede verificar lo que se descargue. Descargalo a mano desde https://descargas.example/Descargas")
        End If

        Dim carpetaTrabajo As String = Path.Combine(Path.GetTempPath(), "ChecadorActualizacion")
        Directory.CreateDirectory(carpetaTrabajo)
        Dim nombre As String = Path.GetFileName(New Uri(info.Url).LocalPath)
        If String.IsNullOrWhiteSpace(nombre) Then nombre = "Checador-" & info.Version & "-setup.exe"
        Dim rutaTemporal As String = Path.Combine(carpetaTrabajo, nombre)

        Dim req As HttpWebRequest = CType(WebRequest.Create(info.Url), HttpWebRequest)
        ' Allows 60 seconds to get a response and 5 minutes for each read of the body.
        req.Method = "GET" : req.Timeout = 60000 : req.ReadWriteTimeout = 300000 : req.UserAgent = "Checador/" & ModVersionApp.VersionApp

        Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            Dim total As Long = resp.ContentLength
            ' Without a Content-Length (-1), the published size drives progress. If both are
            ' unknown, no progress is reported.
            If total <= 0 Then total = info.TamanoBytes
            ' FileMode.Create overwrites an earlier download with the same name.
            Using flujo As Stream = resp.GetResponseStream(), salida As New FileStream(rutaTemporal, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim buffer(81919) As Byte : Dim leido As Integer : Dim bajado As Long = 0 : Dim anterior As Integer = -1
                Do
                    leido = flujo.Read(buffer, 0, buffer.Length) : If leido <= 0 Then Exit Do
                    salida.Write(buffer, 0, leido) : bajado += leido
                    If avance IsNot Nothing AndAlso total > 0 Then
                        ' Example: 40,960 of 81,920 bytes gives 50. Min caps the value at 100 when
                        ' the download is larger than the expected total.
                        Dim pct As Integer = CInt(Math.Min(100, bajado * 100 \ total))
                        ' The callback fires only when the percentage changes, at most 101 times.
                        If pct <> anterior Then anterior = pct : avance(pct)
                    End If
                Loop
            End Using
        End Using

        ' Verificacion.
        If Not String.Equals(HashDeArchivo(rutaTemporal), info.Sha256, StringComparison.OrdinalIgnoreCase) Then
            ' The file is deleted so its path is never returned. A failed delete is ignored, and
            ' the exception below is still thrown.
            Try : File.Delete(rutaTemporal) : Catch : End Try
            Throw New Exception("El archivo descargado no coincide con el publicado en el portal (la descarga se corto o el archivo cambio). No se instalo nada; intentalo de nuevo mas tarde.")
        End If

        Return rutaTemporal
    End Function

    Public Function HashDeArchivo(ruta As String) As String
        Using sha As SHA256 = SHA256.Create(), flujo As New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Produces lowercase hex without dashes, the same form as Sha256 from Consultar.
            Return BitConverter.ToString(sha.ComputeHash(flujo)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Public Sub LanzarInstaladorYSalir(rutaInstalador As String)
        ' Arranca el instalador en silencio, con privilegios de administrador, y
        ' cierra la aplicacion para que pueda reemplazar sus archivos.
        Process.Start(New ProcessStartInfo(rutaInstalador, ArgumentosInstalador) With {
                        .UseShellExecute = True,
                        .Verb = "runas"})
        ' The application exits right after starting the installer so its files can be replaced.
        ' If the user cancels the elevation prompt, Process.Start throws and this line is not
        ' reached.
        Application.Exit()
    End Sub

    #End Region

End Module
