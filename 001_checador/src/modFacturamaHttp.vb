' Sends a payroll issuer's credentials to the Facturama REST API, or to the PAC set by
' CHECADOR_URL_PAC, to upload a digital seal certificate, stamp a CFDI and download a stamped
' CFDI's PDF or XML. Each public call resolves credentials through ObtenerConfigFacturama, builds
' a fresh HttpClient with Basic authentication and blocks on the request. Failures come back as
' result objects with Exitoso = False instead of exceptions. Only a successful CSD upload writes
' to the database, stamping csd_cargado_fecha in nomina_fiscal_config, so the connection passed in
' must be open.
Option Strict On
Imports MySql.Data.MySqlClient
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Web.Script.Serialization

Module modFacturamaHttp

    ''' <summary>
    ''' Holds the four emisor values the HTTP calls need: the RFC for the CSD body, the Basic-auth
    ''' user and password, and the flag that picks the sandbox or production host.
    ''' </summary>
    Private Class ConfigFacturama
        Public Property Rfc As String
        Public Property Usuario As String
        Public Property Password As String
        Public Property Sandbox As Boolean
    End Class

    ''' <summary>
    ''' Returns Nothing only when no emisor is passed and no default emisor is found, and each
    ''' public caller checks for that before using the result.
    ''' </summary>
    Private Function ObtenerConfigFacturama(cn As MySqlConnection, Optional emisor As modFacturamaEmisor.DatosEmisor = Nothing) As ConfigFacturama
        ' Si se pasa un emisor, se usan sus propias credenciales Facturama.
        ' Sin emisor explícito usamos el default.
        Dim modoEmisor As modFacturamaEmisor.DatosEmisor =
            If(emisor, modFacturamaEmisor.ObtenerEmisorDefault(cn))
        If modoEmisor Is Nothing Then Return Nothing
        Return New ConfigFacturama With {
            .Rfc = modoEmisor.Rfc,
            .Usuario = modoEmisor.FacturamaUsuario,
            .Password = modoEmisor.FacturamaPassword,
            .Sandbox = modoEmisor.Sandbox
        }
    End Function

    ''' <summary>
    ''' The result becomes HttpClient.BaseAddress, and every request path starts with "/", so any
    ''' path inside CHECADOR_URL_PAC is replaced by the API path. A value that is not an absolute
    ''' URI makes New Uri throw inside the callers' Try blocks, and the caller returns it as a
    ''' communication error.
    ''' </summary>
    Private Function ObtenerBaseUrl(sandbox As Boolean) As String
        ' CHECADOR_URL_PAC apunta a otro PAC (los dos modos); sin ella, los de Facturama.
        Dim otro = Environment.GetEnvironmentVariable("CHECADOR_URL_PAC")
        If Not String.IsNullOrEmpty(otro) Then Return otro
        Return If(sandbox,
                  "https://apisandbox.facturama.mx",
                  "https://api.facturama.mx")
    End Function

#Region "Upload de sello digital (CSD)"

    ' Sube el CSD (.cer / .key y la contraseña de la llave) a Facturama.
    ' El parámetro `emisor` indica para quién se está cargando; si tiene Id,
    ' se anota el éxito en su fila de nomina_fiscal_config; si no se pasa,
    ' en la fila default.
    Public Function CargarCsdFacturama(cn As MySqlConnection,
                                       certificadoBytes As Byte(),
                                       llaveBytes As Byte(),
                                       contrasenaLlave As String,
                                       Optional emisor As modFacturamaEmisor.DatosEmisor = Nothing) As ResultadoCsd
        Dim config = ObtenerConfigFacturama(cn, emisor)
        ' EmisorId efectivo (0 = sin emisor). Sirve para apuntar
        ' el csd_cargado_fecha a la fila correcta.
        Dim emisorId As Integer = If(emisor IsNot Nothing, emisor.Id, 0)
        ' The RFC is checked before the credentials, so an emisor missing both gets the RFC
        ' message.
        If config Is Nothing OrElse String.IsNullOrWhiteSpace(config.Rfc) Then
            Return New ResultadoCsd With {.Exitoso = False, .MensajeError = "Falta capturar el RFC del emisor en la configuración del Módulo Fiscal."}
        End If
        If String.IsNullOrWhiteSpace(config.Usuario) OrElse String.IsNullOrWhiteSpace(config.Password) Then
            Return New ResultadoCsd With {.Exitoso = False, .MensajeError = "Faltan las credenciales de Facturama en la configuración del Módulo Fiscal."}
        End If

        ' The Try covers only the HTTP exchange; the database update after it is outside, so its
        ' errors reach the caller as exceptions.
        Try
            Using client As New HttpClient()
                client.BaseAddress = New Uri(ObtenerBaseUrl(config.Sandbox))
                ' The header value is "usuario:password" encoded as UTF-8 and then Base64, the
                ' standard Basic scheme.
                Dim credenciales As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(config.Usuario & ":" & config.Password))
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", credenciales)

                Dim serializer As New JavaScriptSerializer()
                ' A Nothing certificate or key array makes Convert.ToBase64String throw, and the
                ' Catch below turns that into a failed result.
                Dim body As New Dictionary(Of String, Object) From {
                    {"Rfc", config.Rfc},
                    {"Certificate", Convert.ToBase64String(certificadoBytes)},
                    {"PrivateKey", Convert.ToBase64String(llaveBytes)},
                    {"PrivateKeyPassword", contrasenaLlave}
                }
                Dim jsonBody As String = serializer.Serialize(body)
                Dim content As New StringContent(jsonBody, Encoding.UTF8, "application/json")

                ' GetAwaiter().GetResult() blocks the calling thread and throws the task's own
                ' exception rather than an AggregateException.
                Dim response As HttpResponseMessage = client.PostAsync("/api-lite/csds", content).GetAwaiter().GetResult()
                Dim respuestaStr As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                ' The early return skips the csd_cargado_fecha update, so the date changes only
                ' after the PAC accepts the CSD.
                If Not response.IsSuccessStatusCode Then
                    Return New ResultadoCsd With {.Exitoso = False, .MensajeError = "Facturama rechazó el CSD (" & CInt(response.StatusCode) & "): " & respuestaStr}
                End If
            End Using
        Catch ex As Exception
            Return New ResultadoCsd With {.Exitoso = False, .MensajeError = "Error de comunicación con Facturama: " & ex.Message}
        End Try

        ' Marca el CSD como cargado+validado — guarda la fecha del éxito.
        ' Con emisor → en su fila; sin emisor → en la default.
        Dim sqlMark As String = If(emisorId > 0,
            "UPDATE nomina_fiscal_config SET csd_cargado_fecha=NOW() WHERE id=@id",
            "UPDATE nomina_fiscal_config SET csd_cargado_fecha=NOW() WHERE es_default=1")
        ' An emisor with Id 7 updates only row 7. An emisor passed with Id 0 uploads with its own
        ' credentials but updates the es_default=1 row.
        Using cmdMark As New MySqlCommand(sqlMark, cn)
            If emisorId > 0 Then cmdMark.Parameters.Add("@id", MySqlDbType.Int32).Value = emisorId
            cmdMark.ExecuteNonQuery()
        End Using

        ' MensajeError stays Nothing on success; callers should test Exitoso.
        Return New ResultadoCsd With {.Exitoso = True}
    End Function

    ''' <summary>
    ''' Result of CargarCsdFacturama; MensajeError carries either a validation message, the PAC's
    ''' status code and body, or an exception message.
    ''' </summary>
    Public Class ResultadoCsd
        Public Property Exitoso As Boolean
        Public Property MensajeError As String
    End Class

#End Region

#Region "Timbrado"

    ''' <summary>
    ''' The payload goes to the PAC unchanged; unlike the CSD upload, no RFC is required here
    ''' because the RFC travels inside the caller's JSON.
    ''' </summary>
    Public Function TimbrarCfdi(cn As MySqlConnection, jsonPayload As String, Optional emisor As modFacturamaEmisor.DatosEmisor = Nothing) As ResultadoTimbrado
        Dim config = ObtenerConfigFacturama(cn, emisor)
        If config Is Nothing OrElse String.IsNullOrWhiteSpace(config.Usuario) OrElse String.IsNullOrWhiteSpace(config.Password) Then
            Return New ResultadoTimbrado With {.Exitoso = False, .MensajeError = "Faltan las credenciales de Facturama en la configuración del Módulo Fiscal."}
        End If

        Try
            Using client As New HttpClient()
                client.BaseAddress = New Uri(ObtenerBaseUrl(config.Sandbox))
                Dim credenciales As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(config.Usuario & ":" & config.Password))
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", credenciales)

                Dim content As New StringContent(jsonPayload, Encoding.UTF8, "application/json")
                ' With sandbox off and no CHECADOR_URL_PAC, this posts to the production host's
                ' /api-lite/3/cfdis path.
                Dim response As HttpResponseMessage = client.PostAsync("/api-lite/3/cfdis", content).GetAwaiter().GetResult()
                Dim respuestaStr As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                If Not response.IsSuccessStatusCode Then
                    ' The raw body is also kept on rejection so the caller can read the PAC's
                    ' error details.
                    Return New ResultadoTimbrado With {.Exitoso = False, .MensajeError = "Facturama rechazó el CFDI (" & CInt(response.StatusCode) & "): " & respuestaStr, .RespuestaCruda = respuestaStr}
                End If

                ' The stamped response is returned as raw text; extracting the CFDI id or other
                ' fields is left to the caller.
                Return New ResultadoTimbrado With {.Exitoso = True, .RespuestaCruda = respuestaStr}
            End Using
        Catch ex As Exception
            Return New ResultadoTimbrado With {.Exitoso = False, .MensajeError = "Error de comunicación con Facturama: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Result of TimbrarCfdi; RespuestaCruda is Nothing when an exception occurred before a
    ''' response was read.
    ''' </summary>
    Public Class ResultadoTimbrado
        Public Property Exitoso As Boolean
        Public Property MensajeError As String
        Public Property RespuestaCruda As String
    End Class

#End Region

#Region "Descarga de archivos (PDF / XML)"

    ' Descarga el PDF o XML de un CFDI ya timbrado. La API devuelve el archivo
    ' codificado en Base64.
    Public Function DescargarArchivoCfdi(cn As MySqlConnection, facturamaId As String, tipo As String, Optional emisor As modFacturamaEmisor.DatosEmisor = Nothing) As ResultadoArchivoCfdi
        ' The file is fetched with the credentials and sandbox flag of the emisor that stamped it;
        ' without one, the default emisor's.
        Dim config = ObtenerConfigFacturama(cn, emisor)
        If config Is Nothing OrElse String.IsNullOrWhiteSpace(config.Usuario) OrElse String.IsNullOrWhiteSpace(config.Password) Then
            Return New ResultadoArchivoCfdi With {.Exitoso = False, .MensajeError = "Faltan las credenciales de Facturama en la configuración del Módulo Fiscal."}
        End If

        Try
            Using client As New HttpClient()
                client.BaseAddress = New Uri(ObtenerBaseUrl(config.Sandbox))
                Dim credenciales As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(config.Usuario & ":" & config.Password))
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", credenciales)

                ' For tipo "pdf" and id "abc" the path is /api/Cfdi/pdf/issuedLite/abc; both
                ' values are concatenated as given.
                Dim response As HttpResponseMessage = client.GetAsync("/api/Cfdi/" & tipo & "/issuedLite/" & facturamaId).GetAwaiter().GetResult()
                Dim respuestaStr As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                If Not response.IsSuccessStatusCode Then
                    Return New ResultadoArchivoCfdi With {.Exitoso = False, .MensajeError = "Facturama rechazó la descarga (" & CInt(response.StatusCode) & "): " & respuestaStr}
                End If

                Dim serializer As New JavaScriptSerializer()
                ' A body without a "Content" key, or with text that is not valid Base64, throws
                ' here and is reported through the Catch as a communication error.
                Dim dict As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(respuestaStr)
                Dim contentB64 As String = dict("Content").ToString()
                Dim bytes() As Byte = Convert.FromBase64String(contentB64)
                Return New ResultadoArchivoCfdi With {.Exitoso = True, .Bytes = bytes}
            End Using
        Catch ex As Exception
            Return New ResultadoArchivoCfdi With {.Exitoso = False, .MensajeError = "Error de comunicación con Facturama: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Result of DescargarArchivoCfdi; Bytes holds the decoded file only when Exitoso is True.
    ''' </summary>
    Public Class ResultadoArchivoCfdi
        Public Property Exitoso As Boolean
        Public Property MensajeError As String
        Public Property Bytes As Byte()
    End Class

#End Region

End Module
