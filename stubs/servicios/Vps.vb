' STAND-IN for the company's VPS sync server (VpsSyncService; mobile app and ADMS cloud clocks
' push to it). It checks X-Sync-Key, keeps everything it is sent (clock punches, employees,
' branches, users) and answers the pulls from what it holds, filtered by desde/sn/paging, in the
' shapes the program parses. Its data lives in one JSON file of collections, which a test or a
' tryer writes (e.g. {"celular":[{"id":1,"sn":"CEL1","pin":"5","fechaHora":"...","recibidoAt":"..."}]}).
Imports System.Globalization

Public Class Vps
    Inherits ServidorHttp

    Private ReadOnly clave As String
    Private ReadOnly archivo As String

    ' ruta de pull -> (coleccion, campo de fecha que compara con desde; Nothing = todo)
    Private Shared ReadOnly Pulls As New Dictionary(Of String, (Coleccion As String, Campo As String)) From {
        {"sync/sucursales", ("sucursales", Nothing)}, {"sync/empleados", ("empleados", Nothing)}, {"sync/checadores", ("checadores", Nothing)},
        {"sync/checadas", ("checadas", "fechaRecepcion")}, {"sync/prealtas", ("prealtas", "createdAt")},
        {"sync/checadas-integradas", ("integradas", "fechaDescarga")}, {"sync/usuarios", ("usuarios", "actualizadoEn")},
        {"sync/checadas-adms", ("adms", "recibidoAt")}, {"sync/empleados-adms", ("empleadosAdms", "recibidoAt")},
        {"sync/checadas-celular", ("celular", "recibidoAt")}}

    Public Sub New(puerto As Integer, claveSync As String, archivoDatos As String)
        MyBase.New(puerto)
        clave = claveSync
        archivo = archivoDatos
    End Sub

    Private Function Datos() As Dictionary(Of String, Object)
        If Not File.Exists(archivo) Then Return New Dictionary(Of String, Object)
        Return DirectCast(Json.DeserializeObject(File.ReadAllText(archivo)), Dictionary(Of String, Object))
    End Function

    Private Shared Function Lista(d As Dictionary(Of String, Object), nombre As String) As List(Of Dictionary(Of String, Object))
        Dim v As Object = Nothing
        If Not d.TryGetValue(nombre, v) OrElse v Is Nothing Then Return New List(Of Dictionary(Of String, Object))
        Return CType(v, Object()).Cast(Of Dictionary(Of String, Object)).ToList()
    End Function

    Private Shared Function Fecha(v As Object) As Date
        Return Date.Parse(Convert.ToString(v), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
    End Function

    Private Shared Function Texto(d As Dictionary(Of String, Object), campo As String) As String
        Dim v As Object = Nothing
        Return If(d.TryGetValue(campo, v), Convert.ToString(v, CultureInfo.InvariantCulture), "")
    End Function

    Private Sub Upsert(d As Dictionary(Of String, Object), coleccion As String, campoId As String, elemento As Dictionary(Of String, Object))
        Dim l = Lista(d, coleccion)
        l.RemoveAll(Function(x) Texto(x, campoId) = Texto(elemento, campoId))
        l.Add(elemento)
        d(coleccion) = l
    End Sub

    Protected Overrides Sub Atender(ctx As HttpListenerContext)
        If ctx.Request.Headers("X-Sync-Key") <> clave Then
            Responder(ctx, 401, New Dictionary(Of String, Object) From {{"message", "Clave de sincronizacion invalida"}})
            Return
        End If
        Dim ruta = ctx.Request.Url.AbsolutePath.Trim("/"c)
        If ruta.StartsWith("api/") Then ruta = ruta.Substring(4)
        Dim q = ctx.Request.QueryString
        Dim ahora = Date.Now
        SyncLock Me
            Dim d = Datos()
            If ctx.Request.HttpMethod = "POST" Then
                Dim cuerpo = LeerJson(ctx)
                Dim respuesta As Object = "{}"
                Select Case ruta
                    Case "sync/checadas-reloj"
                        Dim regs = CType(cuerpo("registros"), Object()).Cast(Of Dictionary(Of String, Object)).ToList()
                        Dim l = Lista(d, "checadasReloj")
                        l.AddRange(regs.Where(Function(r) Not l.Any(Function(x) Texto(x, "id") = Texto(r, "id"))))
                        d("checadasReloj") = l
                        respuesta = New Dictionary(Of String, Object) From {{"aceptados", regs.Count}, {"ultimoId", If(regs.Count = 0, 0L, regs.Max(Function(r) Convert.ToInt64(r("id"))))}}
                    Case "sync/empleado" : Upsert(d, "empleados", "id", cuerpo)
                    Case "sync/sucursales"
                        For Each s In CType(cuerpo("sucursales"), Object()).Cast(Of Dictionary(Of String, Object))
                            Upsert(d, "sucursales", "id", s)
                        Next
                    Case "sync/usuario"
                        cuerpo("actualizadoEn") = ahora.ToString("yyyy-MM-ddTHH:mm:ss")
                        Upsert(d, "usuarios", "login", cuerpo)
                    Case "sync/usuario/eliminar"
                        Dim l = Lista(d, "usuarios")
                        l.RemoveAll(Function(x) Texto(x, "login") = Texto(cuerpo, "login"))
                        d("usuarios") = l
                    Case Else
                        Responder(ctx, 404, "") : Return
                End Select
                File.WriteAllText(archivo, Json.Serialize(d))
                Responder(ctx, 200, respuesta)
                Return
            End If
            Select Case ruta
                Case "adms/dispositivos"
                    Responder(ctx, 200, Lista(d, "dispositivos"))
                Case "adms/resumen", "sync/checadas-adms/rango"
                    Dim desde = Fecha(q("desde")), hasta = Fecha(q("hasta"))
                    Dim regs = Lista(d, "adms").Where(Function(x) Texto(x, "sn") = q("sn") AndAlso Fecha(x("fechaHora")) >= desde AndAlso Fecha(x("fechaHora")) <= hasta).ToList()
                    If ruta = "adms/resumen" Then
                        Responder(ctx, 200, New Dictionary(Of String, Object) From {{"sn", q("sn")}, {"desde", q("desde")}, {"hasta", q("hasta")}, {"totalRegistros", regs.Count}})
                    Else
                        Responder(ctx, 200, New Dictionary(Of String, Object) From {{"desde", q("desde")}, {"hasta", q("hasta")}, {"total", regs.Count}, {"registros", regs}})
                    End If
                Case "sync/empleados-fotos", "sync/empleados-checador"
                    Dim desdeId = If(q("desdeId") Is Nothing, 0L, CLng(q("desdeId")))
                    Dim limite = If(q("limite") Is Nothing, Integer.MaxValue, CInt(q("limite")))
                    Dim todos = Lista(d, "fotos").Where(Function(x) q("sn") Is Nothing OrElse Texto(x, "sn") = q("sn")).
                        Where(Function(x) CLng(x("idEmpleadoReal")) > desdeId).OrderBy(Function(x) CLng(x("idEmpleadoReal"))).ToList()
                    Dim pagina = todos.Take(limite).ToList()
                    Responder(ctx, 200, New Dictionary(Of String, Object) From {{"desdeId", desdeId}, {"ultimoId", If(pagina.Count = 0, desdeId, CLng(pagina.Last()("idEmpleadoReal")))},
                                                                                {"total", todos.Count}, {"hayMas", todos.Count > pagina.Count}, {"registros", pagina}})
                Case Else
                    If Not Pulls.ContainsKey(ruta) Then Responder(ctx, 404, "") : Return
                    Dim p = Pulls(ruta)
                    Dim desde = If(q("desde") Is Nothing, Date.MinValue, Fecha(q("desde")))
                    If q("desde") IsNot Nothing AndAlso Fecha(q("desde")).Kind = DateTimeKind.Utc Then desde = desde.ToLocalTime()
                    Dim regs = Lista(d, p.Coleccion).Where(Function(x) p.Campo Is Nothing OrElse (Fecha(x(p.Campo)) > desde AndAlso Fecha(x(p.Campo)) <= ahora)).ToList()
                    Responder(ctx, 200, New Dictionary(Of String, Object) From {{"desde", desde.ToString("yyyy-MM-ddTHH:mm:ss")}, {"hasta", ahora.ToString("yyyy-MM-ddTHH:mm:ss")},
                                                                                {"total", regs.Count}, {"registros", regs}})
            End Select
        End SyncLock
    End Sub
End Class
