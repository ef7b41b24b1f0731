' STAND-IN for the cloud backup service that RespaldoNubeService talks to (the vendor's server
' cannot be had). It checks the installation key (X-Respaldo-Clave), reports a quota, accepts
' single and multipart uploads through pre-signed PUT URLs on itself (ETag = MD5 of the part),
' lists what was completed and serves it back byte for byte. Files live in a folder of this machine.
Imports System.Security.Cryptography

Public Class RespaldoNube
    Inherits ServidorHttp

    Private ReadOnly clave As String
    Private ReadOnly carpeta As String
    Public Property CuotaBytes As Long = 1L << 30
    Public Property MaxArchivoBytes As Long = 200L << 20
    Public Property TamanoParte As Long = 5L << 20

    Private Class Subida
        Public Nombre As String
        Public Tamano As Long
        Public ReadOnly Partes As New SortedDictionary(Of Integer, Byte())
    End Class
    Private ReadOnly subidas As New Dictionary(Of String, Subida)

    Public Sub New(puerto As Integer, claveInstalacion As String, carpetaDatos As String)
        MyBase.New(puerto)
        clave = New String(claveInstalacion.Where(Function(ch) Char.IsLetterOrDigit(ch)).Select(Function(ch) Char.ToUpperInvariant(ch)).ToArray())
        carpeta = carpetaDatos
        Directory.CreateDirectory(carpeta)
    End Sub

    Private Function Guardados() As List(Of FileInfo)
        Return New DirectoryInfo(carpeta).GetFiles("*__*").OrderBy(Function(f) f.LastWriteTimeUtc).ToList()
    End Function

    Private Shared Function Etag(datos As Byte()) As String
        Using hash = MD5.Create()
            Return """" & BitConverter.ToString(hash.ComputeHash(datos)).Replace("-", "").ToLowerInvariant() & """"
        End Using
    End Function

    Protected Overrides Sub Atender(ctx As HttpListenerContext)
        Dim ruta = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim metodo = ctx.Request.HttpMethod
        ' URLs pre-firmadas: sin clave, como las de un almacen de objetos.
        If ruta(0) = "put" AndAlso metodo = "PUT" Then
            SyncLock subidas
                Dim datos = LeerCuerpo(ctx)
                subidas(ruta(1)).Partes(CInt(ruta(2))) = datos
                ctx.Response.Headers("ETag") = Etag(datos)
            End SyncLock
            Responder(ctx, 200, "")
            Return
        End If
        If ruta(0) = "get" AndAlso metodo = "GET" Then
            Dim f = Guardados().FirstOrDefault(Function(x) x.Name.StartsWith(ruta(1) & "__"))
            If f Is Nothing Then Responder(ctx, 404, "") Else Responder(ctx, 200, File.ReadAllBytes(f.FullName))
            Return
        End If
        If ctx.Request.Headers("X-Respaldo-Clave") <> clave Then
            Responder(ctx, 401, New Dictionary(Of String, Object) From {{"message", "La clave de instalación no es válida."}})
            Return
        End If
        Dim usado = Guardados().Sum(Function(f) f.Length)
        SyncLock subidas
            Select Case metodo & " " & String.Join("/", ruta.Skip(1).Select(Function(p, i) If(i = 1 AndAlso ruta.Length > 3, "{id}", p)))
                Case "GET estado"
                    Responder(ctx, 200, New Dictionary(Of String, Object) From {
                        {"activo", True}, {"motivo", ""}, {"mensaje", "Servicio activo"}, {"cliente", "Cliente de prueba"},
                        {"vence", Date.Today.AddYears(1).ToString("yyyy-MM-dd")}, {"equipo", New Dictionary(Of String, Object) From {{"nombre", Environment.MachineName}}},
                        {"limites", New Dictionary(Of String, Object) From {{"cuotaBytes", CuotaBytes}, {"usadoBytes", usado},
                                                                           {"disponibleBytes", CuotaBytes - usado}, {"maxArchivoBytes", MaxArchivoBytes}}}})
                Case "POST uploads/preflight"
                    Dim estimado = Convert.ToInt64(LeerJson(ctx)("estimatedBytes"))
                    If estimado > CuotaBytes - usado Then Responder(ctx, 413, New Dictionary(Of String, Object) From {{"message", "Sin cuota disponible."}}) Else Responder(ctx, 200, "{}")
                Case "POST uploads/init"
                    Dim d = LeerJson(ctx)
                    Dim id = Guid.NewGuid().ToString("N")
                    subidas(id) = New Subida With {.Nombre = Path.GetFileName(d("fileName").ToString()), .Tamano = Convert.ToInt64(d("sizeBytes"))}
                    Dim unico = subidas(id).Tamano <= TamanoParte
                    Responder(ctx, 200, New Dictionary(Of String, Object) From {
                        {"id", id}, {"mode", If(unico, "single", "multipart")}, {"key", "respaldos/" & subidas(id).Nombre},
                        {"url", Base & "/put/" & id & "/1"}, {"partSize", TamanoParte}})
                Case "POST uploads/{id}/part-urls"
                    Dim id = ruta(2)
                    Dim urls = CType(LeerJson(ctx)("partNumbers"), Object()).Select(Function(n) New Dictionary(Of String, Object) From {{"partNumber", n}, {"url", Base & "/put/" & id & "/" & n}}).ToList()
                    Responder(ctx, 200, New Dictionary(Of String, Object) From {{"urls", urls}})
                Case "POST uploads/{id}/complete"
                    Dim s = subidas(ruta(2))
                    Dim cuerpo = LeerJson(ctx), valor As Object = Nothing
                    Dim partes = If(cuerpo.TryGetValue("parts", valor), TryCast(valor, Object()), Nothing)
                    If partes IsNot Nothing Then
                        For Each p As Dictionary(Of String, Object) In partes
                            If Etag(s.Partes(CInt(p("PartNumber")))) <> p("ETag").ToString() Then Throw New InvalidDataException("ETag de la parte " & p("PartNumber").ToString() & " no coincide.")
                        Next
                    End If
                    Dim todo = s.Partes.Values.SelectMany(Function(b) b).ToArray()
                    If todo.Length <> s.Tamano Then Throw New InvalidDataException("Se recibieron " & todo.Length & " bytes de " & s.Tamano & ".")
                    File.WriteAllBytes(Path.Combine(carpeta, ruta(2) & "__" & s.Nombre), todo)
                    subidas.Remove(ruta(2))
                    Responder(ctx, 200, "{}")
                Case "POST uploads/{id}/abort"
                    subidas.Remove(ruta(2))
                    Responder(ctx, 200, "{}")
                Case "GET uploads"
                    Responder(ctx, 200, New Dictionary(Of String, Object) From {{"uploads", Guardados().Select(Function(f) New Dictionary(Of String, Object) From {
                        {"id", f.Name.Split({"__"}, StringSplitOptions.None)(0)}, {"nombre", f.Name.Split({"__"}, 2, StringSplitOptions.None)(1)},
                        {"size_bytes", f.Length}, {"completed_at", f.LastWriteTime.ToString("yyyy-MM-ddTHH:mm:ss")}, {"propio", True}}).ToList()}})
                Case "POST uploads/{id}/download-url"
                    Responder(ctx, 200, New Dictionary(Of String, Object) From {{"url", Base & "/get/" & ruta(2)}})
                Case Else
                    Responder(ctx, 404, New Dictionary(Of String, Object) From {{"message", "Ruta desconocida"}})
            End Select
        End SyncLock
    End Sub
End Class
