' Keeps the receptor's local MySQL database and a remote sync API (the VPS) in step over HTTP.
' Every call sends the X-Sync-Key header, and JSON moves through the DTO classes declared below.
' PullCompleto downloads in a fixed order: branches, employees, number-based homologation,
' checadores, mobile punches, prealtas, photos and resolved mobile attendance; each step has its
' own Try, so a failure adds a message to Errores and the next step still runs. The private map
' _mapaSucursalNubeALocal is cleared at the start of that run, filled by PullSucursales and read
' through TraducirSucursalLocal, so any step that translates a branch id relies on PullSucursales
' having run first. Dated pulls resume from a bookmark read with ObtenerUltimoPull and saved with
' GuardarUltimoPull, while the push paths resume from an id watermark stored in
' sync_push_watermark. The ADMS and celular functions bring device punches into checadas and tie
' device PINs to employees through empleadosch.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Web.Script.Serialization
''' <summary>
''' Because this is a Module, its fields exist once per process and are shared by every caller. The
''' branch map and ChecadasIntegradasPendientes are therefore the same storage for any two sync runs
''' that overlap in time.
''' </summary>
Public Module VpsSyncService

    ' ════════════════════════════════════════════════════════════════════
    '  VpsSyncService  –  Sincronización de datos con el VPS de clientes
    '  móviles.  ESTÁTICO — no requiere instanciación.
    '  Usar:  VpsSyncService.PullCompleto()   (trae empleados, relojes,
    '                                          prealtas y checadas móviles)
    '         VpsSyncService.PushVps()        (sube checadas del reloj)
    ' ════════════════════════════════════════════════════════════════════

    ' -------------------------------------------------------------------
    '  RESULTADOS DE SYNC
    ' -------------------------------------------------------------------
    Public Class ResultadoSync
        ''' <summary>
        ''' Per-step counters for one pull run. A field stays at its initializer of 0 when its step
        ''' is skipped or throws before the assignment, because PullCompleto only writes a counter
        ''' after the step returns.
        ''' </summary>
        Public Property CheckadasNuevas As Integer = 0
        ''' <summary>De las checadas descargadas, cuántas quedaron SIN empleado
        ''' resuelto en el receptor (pendientes de homologar).</summary>
        Public Property CheckadasPendientesHomologar As Integer = 0
        Public Property PrealtasNuevas As Integer = 0
        Public Property UsuariosActualizados As Integer = 0
        Public Property SucursalesActualizadas As Integer = 0
        Public Property EmpleadosActualizados As Integer = 0
        Public Property ChecadoresActualizados As Integer = 0
        Public Property FotosActualizadas As Integer = 0
        ''' <summary>
        ''' Copied from the module-level ChecadasIntegradasPendientes right after
        ''' PullChecadasIntegradas returns. It counts resolved attendance rows that found no active
        ''' local employee by number and were left for a later run.
        ''' </summary>
        Public Property ChecadasIntegradasPendientes As Integer = 0
        ''' <summary>
        ''' Asistencia lista para mostrar, descargada del VPS junto con el cruce
        ''' ya resuelto (un solo registro por marcación, sin duplicados).
        ''' </summary>
        Public Property ChecadasIntegradas As Integer = 0
        ''' <summary>
        ''' Collects one message per failed step. Callers keep adding to it instead of stopping, so
        ''' a result can carry both nonzero counters and errors.
        ''' </summary>
        Public Property Errores As New List(Of String)
        ''' <summary>
        ''' True only when no step added an error. Partial success, such as employees applied but
        ''' punches failed, still reports False.
        ''' </summary>
        Public ReadOnly Property Exitoso As Boolean
            Get
                Return Errores.Count = 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result of PushVps. In the shown code only CheckadasEnviadas and Errores are filled, both
    ''' copied from the ResultadoSync that PushChecadasReloj returns.
    ''' </summary>
    Public Class ResultadoPush
        Public Property EmpleadosEnviados As Integer = 0
        ''' <summary>
        ''' Number of reloj punches the VPS reported as accepted, summed over all batches of the
        ''' push.
        ''' </summary>
        Public Property CheckadasEnviadas As Integer = 0
        Public Property Errores As New List(Of String)
        Public ReadOnly Property Exitoso As Boolean
            Get
                Return Errores.Count = 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Reply of the /api/adms/resumen endpoint. VerificarSincroniaAdms reads only totalRegistros
    ''' and compares it against a local COUNT over the same serial and range.
    ''' </summary>
    Public Class ResumenAdmsDto
        Public Property sn As String
        Public Property desde As String
        Public Property hasta As String
        ''' <summary>
        ''' Count the VPS holds for the requested serial and date range. It is compared for exact
        ''' equality with the local ADMS count.
        ''' </summary>
        Public Property totalRegistros As Integer
    End Class

    ' ════════════════════════════════════════════════════════════════════
    '  PULL  –  Descargar del VPS al receptor
    ' ════════════════════════════════════════════════════════════════════

    ' ── DTOs nueva nomenclatura ──────────────────────────────────────────
    Public Class SucursalSyncDto
        ''' <summary>
        ''' Cloud id of the branch. It becomes the key of _mapaSucursalNubeALocal and the id written
        ''' when the branch is inserted locally.
        ''' </summary>
        Public Property id As Integer
        Public Property nombre As String
        Public Property domicilio As String
        Public Property activo As Boolean
        Public Property horaEntrada As String
        Public Property horaSalida As String
        Public Property tiempoRetardo As Integer
        Public Property ordenImportancia As Integer
    End Class
    ''' <summary>
    ''' Branch catalog reply. An empty or missing registros list makes PullSucursales return 0
    ''' without opening a connection.
    ''' </summary>
    Public Class SucursalRespuestaDto
        Inherits SyncPullBase
        Public Property registros As New List(Of SucursalSyncDto)
    End Class

    ' ── DTO de empleado (pull) ──────────────────────────────────────────
    Public Class EmpleadoSyncDto
        ''' <summary>
        ''' Employee as the cloud sends it on pull. AplicarEmpleadosDeNube keys it by the trimmed
        ''' numeroEmpleado, not by id, and idSucursal is a cloud branch id that gets translated
        ''' before it is stored.
        ''' </summary>
        Public Property id As Integer
        Public Property nombre As String
        Public Property apellido As String
        Public Property numeroEmpleado As String
        ''' <summary>
        ''' Cloud branch id. It goes through TraducirSucursalLocal, so it lands on the matching
        ''' local branch when PullSucursales mapped it earlier in the run, and is used unchanged
        ''' otherwise.
        ''' </summary>
        Public Property idSucursal As Integer
        Public Property activo As Boolean
        Public Property checa As Boolean
        Public Property checaMovil As Boolean
        Public Property horaEntrada As String
        Public Property horaSalida As String
        Public Property diaDescanso As Integer
        Public Property sueldo As Decimal
        Public Property genero As String
    End Class

    ''' <summary>
    ''' Employee pull reply. A null or empty registros list ends PullEmpleados with 0 applied.
    ''' </summary>
    Public Class EmpleadoPullRespuestaDto
        Inherits SyncPullBase
        Public Property registros As New List(Of EmpleadoSyncDto)
    End Class

    ' ── DTOs de checador configurado (pull) ─────────────────────────────
    ''' <summary>
    ''' Checador (reloj físico o móvil) ya configurado en el VPS (tabla resumen
    ''' derivada de las checadas que han llegado). Sirve para tenerlo de alta en saco
    ''' al registrarse en el receptor y así poder sincronizar de inmediato.
    ''' </summary>
    Public Class ChecadorSyncDto
        ''' <summary>
        ''' Serial number of the device. Records with a blank sn are skipped, and a trimmed sn is
        ''' matched against relojes.serial to decide between update and insert.
        ''' </summary>
        Public Property sn As String
        Public Property [alias] As String
        ''' <summary>
        ''' Only the value CELULAR, compared without case, marks a phone checador; any other value,
        ''' including null, is stored as ADMS.
        ''' </summary>
        Public Property tipo As String
        Public Property idSucursal As Integer?
        Public Property sucursal As String
        Public Property ultimaConexion As Date?
        Public Property totalRegistros As Integer
    End Class

    ''' <summary>
    ''' Configured checador reply, consumed only by PullChecadores.
    ''' </summary>
    Public Class ChecadorRespuestaDto
        Inherits SyncPullBase
        Public Property registros As New List(Of ChecadorSyncDto)
    End Class

    ' ── DTOs de asistencia ya resuelta (pull) ───────────────────────────
    ''' <summary>Asistencia móvil lista para mostrar en el receptor, ya cruzada contra su
    ''' catálogo. El VPS manda la cabecera del checado y la referencia al empleado y al
    ''' catálogo por número (idClienteMovil + numeroEmpleado); el receptor resuelve ids.
    ''' fechaDescarga viaja para actualizar su bookmark sin perdidas.</summary>
    Public Class ChecadaIntegradaDto
        ''' <summary>
        ''' Mobile client id. It is stored as checadas.id_cliente_movil, whose unique key makes
        ''' INSERT IGNORE drop a punch that was already integrated, and it is the join key to
        ''' checadas_moviles.
        ''' </summary>
        Public Property idClienteMovil As String
        Public Property idEmpleado As Integer?
        Public Property numeroEmpleado As String
        Public Property numeroChecada As Integer
        Public Property fechaHora As Date
        Public Property tipoMarca As Integer
        Public Property idSucursalReloj As Integer?
        Public Property fechaDescarga As Date
    End Class

    ''' <summary>
    ''' Resolved attendance reply. Its hasta becomes the next bookmark only when every record found
    ''' a local employee.
    ''' </summary>
    Public Class ChecadaIntegradaRespuestaDto
        Inherits SyncPullBase
        Public Property registros As New List(Of ChecadaIntegradaDto)
    End Class

    ''' <summary>Base para las respuestas de pull (paginación por fecha).</summary>
    Public Class SyncPullBase
        ''' <summary>
        ''' Start of the window the server answered for. The dated pulls send their own desde in the
        ''' query string and keep only hasta.
        ''' </summary>
        Public Property desde As Date
        ''' <summary>
        ''' End of the answered window. Most dated pulls store it with GuardarUltimoPull as the
        ''' desde of the next call, so nothing newer than it is asked for again.
        ''' </summary>
        Public Property hasta As Date
        Public Property total As Integer
    End Class
    ''' <summary>
    ''' Mobile punch reply for PullChecadas.
    ''' </summary>
    Public Class CheckadaRespuestaDto
        Inherits SyncPullBase
        Public Property registros As New List(Of CheckadaMovilDto)
    End Class
    ''' <summary>
    ''' Prealta reply for PullPrealtas.
    ''' </summary>
    Public Class PrealtaRespuestaDto
        Inherits SyncPullBase
        Public Property registros As New List(Of PrealtaDto)
    End Class
    ''' <summary>
    ''' Mobile punch with GPS data, photo and biometric verdict. PullChecadas upserts it into
    ''' checadas_moviles keyed by idCliente.
    ''' </summary>
    Public Class CheckadaMovilDto
        Public Property idCliente As String
        ''' <summary>
        ''' Cloud user id of the supervisor. It is used as the local usuario_supervisor_id only when
        ''' usuarioSupervisorLogin is blank or unknown locally.
        ''' </summary>
        Public Property usuarioSupervisorId As Integer
        ''' <summary>
        ''' When this login exists in the local usuarios table, its local id replaces
        ''' usuarioSupervisorId. The dictionary lookup ignores case.
        ''' </summary>
        Public Property usuarioSupervisorLogin As String
        Public Property idSucursal As Integer?
        Public Property idEmpleadoReal As Integer?
        Public Property fechaHoraUtc As Date
        Public Property latitud As Decimal
        Public Property longitud As Decimal
        Public Property precisionMetros As Decimal
        Public Property zonaHoraria As String
        Public Property fotoBase64 As String
        Public Property estadoValidacion As String
        Public Property puntajeBiometrico As Double?
        Public Property resultadoBiometrico As String
        Public Property fechaRecepcion As Date
        Public Property generoDetectado As Integer?
        Public Property edadEstimada As Integer?
        Public Property actualizadoAt As Date?
        ''' <summary>
        ''' Resolved against active local employees by trimmed number. No match leaves
        ''' id_empleado_real NULL, so the punch stays open for a later download.
        ''' </summary>
        Public Property numeroEmpleado As String
    End Class
    ''' <summary>
    ''' Pre-registration of an employee made from the phone. It is upserted into
    ''' empleados_moviles_prealtas keyed by idCliente.
    ''' </summary>
    Public Class PrealtaDto
        Public Property id As Long
        Public Property idCliente As String
        Public Property usuarioSupervisorId As Integer
        Public Property nombre As String
        Public Property apellido As String
        Public Property numeroEmpleado As String
        Public Property idSucursal As Integer
        Public Property latitud As Decimal
        Public Property longitud As Decimal
        Public Property precisionMetros As Decimal
        Public Property fotoBase64 As String
        Public Property observaciones As String
        Public Property estado As String
        Public Property createdAt As Date
    End Class

    ' ── DTOs de push ────────────────────────────────────────────────────
    Public Class EmpleadoPushDto
        ''' <summary>
        ''' Employee as sent to the VPS. It is built from empleadosreal by PushEmpleadoVps for one
        ''' id and by PushEmpleadosPendientes in batches of 30.
        ''' </summary>
        Public Property id As Integer
        Public Property nombre As String
        Public Property apellido As String
        Public Property numeroEmpleado As String
        Public Property idSucursal As Integer
        Public Property activo As Boolean
        Public Property checa As Boolean
        Public Property checaMovil As Boolean
        Public Property fotoBase64 As String
        Public Property horaEntrada As String
        Public Property horaSalida As String
        Public Property diaDescanso As Integer
    End Class

    ''' <summary>
    ''' One form permission of a user. puedeAbrir comes from permisos.puede_abrir compared with 1.
    ''' </summary>
    Public Class PermisoSyncDto
        Public Property formulario As String
        Public Property puedeAbrir As Boolean
    End Class

    ''' <summary>
    ''' Mobile role of a user, taken from the newest movil_supervisores row. It stays Nothing when
    ''' the user has none.
    ''' </summary>
    Public Class MovilSyncDto
        Public Property activo As Boolean
        Public Property sucursal As String
        Public Property empleadoNumero As String
    End Class

    ''' <summary>
    ''' User as sent to the VPS by PushUsuarioVps, with permissions, branch list and mobile role in
    ''' one payload.
    ''' </summary>
    Public Class UsuarioPushDto
        Public Property login As String
        Public Property passwordHash As String
        Public Property nombre As String
        Public Property paterno As String
        Public Property materno As String
        Public Property status As Integer
        Public Property accesoTodasSucursales As Integer
        Public Property permisos As New List(Of PermisoSyncDto)
        ''' <summary>
        ''' PushUsuarioVps fills this with local sucursal ids turned into strings, while
        ''' UsuarioPullDto.sucursales is matched by branch name on the way back in.
        ''' </summary>
        Public Property sucursales As New List(Of String)
        Public Property movil As MovilSyncDto
        Public Property actualizadoEn As String
    End Class

    ''' <summary>
    ''' User pull reply. It is consumed by PullUsuarios, which stores hasta under
    ''' ultima_pull_usuarios after the loop.
    ''' </summary>
    Public Class UsuarioPullRespuestaDto
        Inherits SyncPullBase
        Public Property registros As New List(Of UsuarioPullDto)
    End Class

    ''' <summary>
    ''' User as the cloud returns it. Permissions come as plain form names and the mobile role as
    ''' flat fields.
    ''' </summary>
    Public Class UsuarioPullDto
        Public Property login As String
        Public Property passwordHash As String
        Public Property nombre As String
        Public Property paterno As String
        Public Property materno As String
        Public Property status As Integer
        Public Property accesoTodasSucursales As Integer
        ''' <summary>
        ''' Form names. PullUsuarios replaces all local permissions with these, and a name with no
        ''' active formularios row inserts nothing.
        ''' </summary>
        Public Property permisos As New List(Of String)
        ''' <summary>
        ''' Branch names, resolved locally by exact nombre. A name that has no local branch is
        ''' dropped.
        ''' </summary>
        Public Property sucursales As New List(Of String)
        Public Property movilActivo As Boolean
        Public Property movilSucursal As String
        Public Property movilEmpleadoNumero As String
        ''' <summary>
        ''' Parsed with the invariant culture. When it does not parse, the whole user is skipped and
        ''' is not counted.
        ''' </summary>
        Public Property actualizadoEn As String
    End Class

    ''' <summary>
    ''' Minimal branch record sent by PushSucursalesVps as part of the full catalog.
    ''' </summary>
    Public Class SucursalPushDto
        Public Property id As Integer
        Public Property nombre As String
        Public Property activo As Boolean
    End Class

    ''' <summary>
    ''' Reloj punch sent in batches of 200. id is the local checadas id and drives the push
    ''' watermark.
    ''' </summary>
    Public Class CheckadaRelojPushDto
        Public Property id As Long
        Public Property idEmpleado As Integer?
        ''' <summary>
        ''' LeerChecadasDesde puts 0 here, never Nothing, when numero_checada is NULL, and does the
        ''' same for idEmpleado, idReloj and idSucursal.
        ''' </summary>
        Public Property numeroCecada As Integer?
        ''' <summary>
        ''' Text in the form yyyy-MM-ddTHH:mm:ss with no offset. For example, a stored time of
        ''' 8:05:09 AM on the 3rd of a month is sent as that day's date followed by T08:05:09.
        ''' </summary>
        Public Property fechaHora As String
        Public Property tipoMarca As Integer
        Public Property idReloj As Integer?
        Public Property nombreReloj As String
        Public Property idSucursal As Integer?
        Public Property nombreSucursal As String
        Public Property origenRegistro As String
    End Class

    ''' <summary>
    ''' VPS answer to a batch of reloj punches.
    ''' </summary>
    Public Class PushChecadasRelojRespuestaDto
        Public Property aceptados As Integer
        ''' <summary>
        ''' Highest local id the VPS took. PushChecadasReloj stores it as the new watermark and
        ''' stops when it does not move past the previous one.
        ''' </summary>
        Public Property ultimoId As Long
    End Class

    ' ── DTOs ADMS / celular ─────────────────────────────────────────────
    Public Class CheckadaAdmsDto
        ''' <summary>
        ''' Raw device punch. It is shared by the ADMS pulls, the ADMS range recheck and the celular
        ''' raw pull.
        ''' </summary>
        Public Property id As Long
        Public Property sn As String
        Public Property pin As String
        ''' <summary>
        ''' Kept as text and parsed with DateTime.TryParse under the current culture. A record that
        ''' does not parse is skipped.
        ''' </summary>
        Public Property fechaHora As String
        Public Property tipoMarca As Integer
        Public Property tipoVerificacion As Integer
        Public Property recibidoAt As String
    End Class

    Public Class CheckadaAdmsRespuestaDto
        Inherits SyncPullBase
        Public Property registros As New List(Of CheckadaAdmsDto)
    End Class

    ''' <summary>
    ''' Employee enrolled on an ADMS device. It is returned unchanged by PullEmpleadosAdms after
    ''' filtering by serial.
    ''' </summary>
    Public Class EmpleadoAdmsDto
        Public Property id As Long
        Public Property sn As String
        Public Property pin As String
        Public Property nombre As String
        Public Property privilegio As String
        Public Property tarjeta As String
        Public Property grupo As String
        Public Property recibidoAt As String
    End Class

    ''' <summary>
    ''' Employee with photos for the phone checador. It is used by PullFotosEmpleados and returned
    ''' by PullEmpleadosCelular.
    ''' </summary>
    Public Class EmpleadoCelularDto
        Public Property idEmpleadoReal As Integer
        Public Property numeroEmpleado As String
        Public Property nombre As String
        Public Property apellido As String
        Public Property idSucursal As Integer
        Public Property sueldo As Decimal
        Public Property fotoBase64 As String
        Public Property fotosPerfil As List(Of String)
        ''' <summary>
        ''' Concatenates and trims, so a missing part leaves no stray space. Nothing with apellido
        ''' "Ruiz" gives "Ruiz", and two Nothing parts give a zero-length string.
        ''' </summary>
        Public ReadOnly Property NombreCompleto As String
            Get
                Return (nombre & " " & apellido).Trim()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Page of the empleados-fotos feed. ultimoId becomes the next desdeId, and hayMas False ends
    ''' the paging loop.
    ''' </summary>
    Public Class EmpleadoCelularRespuestaDto
        Public Property desdeId As Integer
        Public Property ultimoId As Integer
        Public Property total As Integer
        ''' <summary>
        ''' Server flag that more pages exist. The loop also stops on its own when ultimoId does not
        ''' advance.
        ''' </summary>
        Public Property hayMas As Boolean
        Public Property registros As List(Of EmpleadoCelularDto)
    End Class

    ''' <summary>
    ''' ADMS employee reply. The server is asked for five years of data across all devices, and the
    ''' serial filter is applied locally.
    ''' </summary>
    Public Class EmpleadoAdmsRespuestaDto
        Inherits SyncPullBase
        Public Property registros As New List(Of EmpleadoAdmsDto)
    End Class

    ''' <summary>
    ''' Backing field of ChecadasIntegradasPendientes. It holds the pending count of the last
    ''' PullChecadasIntegradas that had records to process.
    ''' </summary>
    Private _ChecadasIntegradasPendientes As Integer

    ''' <summary>
    ''' Written by PullChecadasIntegradas and read by PullCompleto right after that call, which is
    ''' how the count reaches ResultadoSync without a ByRef parameter.
    ''' </summary>
    Public Property ChecadasIntegradasPendientes As Integer
        Get
            Return _ChecadasIntegradasPendientes
        End Get
        Set(value As Integer)
            _ChecadasIntegradasPendientes = value
        End Set
    End Property

    ' ── Catálogo: versión de nube → id local ────────────────────────────
    '  El origen del catálogo sincronizado (sucursales) es el VPS. Su id auto‑incremental
    '  NO necesariamente coincide con el del receptor: la nube pudo haber borrado y
    '  recreado filas, y el receptor ya trae sus propias sucursales con sus propios ids.
    '  Los empleados llegan referidos a su sucursal por id de *nube*; para no asignar
    '  un empleado a una sucursal equivocada, se traduce nube→local. El mapeo se arma en
    '  PullSucursales (se busca primero por nombre y luego por id) y los empleados, que se
    '  descargan después en la misma corrida de PullCompleto, se cruzan contra el id local.

    ''' <summary>Mapeo de versión de nube → id local real. Alimentado por PullSucursales
    ''' y consumido por AplicarEmpleadosDeNube en la misma corrida.</summary>
    Private ReadOnly _mapaSucursalNubeALocal As New Dictionary(Of Integer, Integer)()

    ''' <summary>
    ''' Push entry point. It only uploads reloj punches, by delegating to PushChecadasReloj, which
    ''' repeats the same license and config checks itself.
    ''' </summary>
    Public Function PushVps(Optional log As Action(Of String) = Nothing) As ResultadoPush
        Dim res As New ResultadoPush()
        ' With the mobile feature off, it returns an empty result with no error, so Exitoso is
        ' True and nothing was sent.
        If Not EmpresaConfiguracion.MovilHabilitado() Then
            Return res
        End If
        Dim url As String = ""
        Dim clave As String = ""
        ' Missing VPS config is reported as an error here, unlike the disabled-license case above.
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            res.Errores.Add("VPS no configurado o sin licencia móvil.")
            Return res
        End If
        ' Errors from the reloj push are merged so the caller sees them on ResultadoPush.
        Dim resReloj As ResultadoSync = PushChecadasReloj(log)
        res.CheckadasEnviadas = resReloj.CheckadasNuevas
        res.Errores.AddRange(resReloj.Errores)
        Return res
    End Function

    ''' <summary>
    ''' Full download. It does not check MovilHabilitado, only that VPS config exists. The step
    ''' order below matters because later steps read rows and the branch map written by earlier
    ''' ones.
    ''' </summary>
    Public Function PullCompleto(Optional log As Action(Of String) = Nothing) As ResultadoSync
        Dim res As New ResultadoSync()
        Dim url As String = ""
        Dim clave As String = ""
        ' Without config nothing is attempted, and the single error tells the user where to enter
        ' it.
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            res.Errores.Add("VPS no configurado. Ve a Configuración de empresa para ingresar la URL y clave de sincronización.")
            Return res
        End If

        ' Emptied at the start of each run so translations from an earlier run are not reused. If
        ' PullSucursales then fails, the map stays empty and every later translation passes the
        ' cloud id through unchanged.
        _mapaSucursalNubeALocal.Clear()

        Try
            ' Must run first: it fills the cloud-to-local branch map used by the employee,
            ' checador and attendance steps.
            res.SucursalesActualizadas = PullSucursales(url, clave, log)
        Catch ex As Exception
            res.Errores.Add("Sucursales: " & ex.Message)
        End Try

        Try
            ' Runs after branches so employee idSucursal values can be translated. New employees
            ' must exist before the homologation and photo steps look them up by number.
            res.EmpleadosActualizados = PullEmpleados(url, clave, log)
        Catch ex As Exception
            res.Errores.Add("Empleados: " & ex.Message)
        End Try

        Try
            ' The homologation gets its own connection and runs after employees are applied, so
            ' empleadosch rows and unassigned checadas can link to employees inserted a moment
            ' ago.
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Relinks device PINs to employees by number, then backfills id_empleado on
                ' checadas.
                HomologarEmpleadosChPorNumero(cn, log)
            End Using
        Catch ex As Exception
            res.Errores.Add("Homologación: " & ex.Message)
        End Try

        Try
            ' Uses the branch map to attach each downloaded checador to its local branch.
            res.ChecadoresActualizados = PullChecadores(url, clave, log)
        Catch ex As Exception
            res.Errores.Add("Checadores: " & ex.Message)
        End Try

        Try
            ' Mobile punches have to be stored before the attendance step, whose UPDATE joins
            ' checadas_moviles by client id to link the punch and copy its photo.
            res.CheckadasNuevas = PullChecadas(url, clave, log)
        Catch ex As Exception
            res.Errores.Add("Checadas: " & ex.Message)
        End Try

        Try
            ' Prealtas are independent of the other steps. A failure here only adds its own error.
            res.PrealtasNuevas = PullPrealtas(url, clave, log)
        Catch ex As Exception
            res.Errores.Add("Prealtas: " & ex.Message)
        End Try

        Try
            ' Photos go after employees because the UPDATE only hits rows that already exist
            ' locally with a matching number.
            res.FotosActualizadas = PullFotosEmpleados(log)
        Catch ex As Exception
            res.Errores.Add("Fotos: " & ex.Message)
        End Try

        Try
            ' Last step. Employee numbers, branch map and mobile punches are all in place by now,
            ' which lets the most records resolve on this run.
            res.ChecadasIntegradas = PullChecadasIntegradas(url, clave, log)
            ' The pending count is read from the module property that the call above has just set.
            res.ChecadasIntegradasPendientes = ChecadasIntegradasPendientes
        Catch ex As Exception
            res.Errores.Add("Asistencia móvil: " & ex.Message)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Fills empty employee photos from the cloud photo feed. A photo that is already stored
    ''' locally is never replaced.
    ''' </summary>
    Private Function PullFotosEmpleados(log As Action(Of String)) As Integer
        LogMsg(log, "Descargando fotos de empleados…")
        ' An empty serial selects the paged empleados-fotos feed in PullEmpleadosCelular, not the
        ' per-checador list.
        Dim lista As List(Of EmpleadoCelularDto) = PullEmpleadosCelular("")
        If lista Is Nothing OrElse lista.Count = 0 Then
            Return 0
        End If
        Dim aplicadas As Integer = 0
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            For Each emp As EmpleadoCelularDto In lista
                ' Records with no number or no photo are skipped without being counted.
                If String.IsNullOrWhiteSpace(emp.numeroEmpleado) OrElse String.IsNullOrEmpty(emp.fotoBase64) Then Continue For
                Dim bytes As Byte()
                Try
                    ' A string that is not valid base64 skips only this employee and is not
                    ' counted.
                    bytes = Convert.FromBase64String(emp.fotoBase64)
                Catch ex As Exception
                    Continue For
                End Try
                If bytes Is Nothing OrElse bytes.Length = 0 Then Continue For
                ' The WHERE only matches rows whose foto is NULL or zero bytes, so running this
                ' again changes nothing once a photo exists.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "UPDATE empleadosreal SET foto=@foto WHERE TRIM(numero_empleado)=@num AND (foto IS NULL OR OCTET_LENGTH(foto)=0)", cn)
                    cmd.Parameters.AddWithValue("@foto", bytes)
                    cmd.Parameters.AddWithValue("@num", emp.numeroEmpleado.Trim())
                    ' Adds affected rows, so two local rows that share a trimmed number and both
                    ' lack a photo add 2 for one cloud record.
                    aplicadas += cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        LogMsg(log, "Fotos aplicadas: " & aplicadas.ToString() & ".")
        Return aplicadas
    End Function

    ''' <summary>
    ''' Standalone download of checadores. Unlike PullCompleto it throws when config is missing, and
    ''' it returns only the checador count.
    ''' </summary>
    Public Function BajarChecadoresDeNube(Optional log As Action(Of String) = Nothing) As Integer
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            Throw New InvalidOperationException("VPS no configurado. Ve a Configuración de empresa para capturar la URL y la clave de sincronización.")
        End If
        ' Called only to fill the branch map that PullChecadores reads. Its count of new branches
        ' is discarded.
        PullSucursales(url, clave, log)
        Return PullChecadores(url, clave, log)
    End Function

    ''' <summary>
    ''' Maps each cloud branch to a local one, first by trimmed name and then by equal id. It
    ''' inserts only the branches with no match. An existing local branch is never modified, and the
    ''' return value counts inserts only.
    ''' </summary>
    Private Function PullSucursales(url As String, syncKey As String, log As Action(Of String)) As Integer
        LogMsg(log, "Descargando catálogo de sucursales…")
        Dim resp As SucursalRespuestaDto = Deserializar(Of SucursalRespuestaDto)(LlamarApi(url & "/api/sync/sucursales", syncKey))
        ' An empty catalog returns 0 without touching the map, so later translations in the run
        ' fall back to the cloud id.
        If resp.registros Is Nothing OrElse resp.registros.Count = 0 Then
            Return 0
        End If
        Dim nuevas As Integer = 0
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            For Each s As SucursalSyncDto In resp.registros
                Dim idLocal As Integer = 0
                ' A blank name skips the name lookup and goes straight to matching by id.
                If Not String.IsNullOrWhiteSpace(s.nombre) Then
                    ' Both sides are trimmed, so trailing spaces on either side still match. Case
                    ' sensitivity follows the column's collation. Example: cloud {id 7, "Centro"}
                    ' with a local "Centro" at id 3 maps 7 to 3.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id FROM sucursales WHERE TRIM(nombre)=TRIM(@n) LIMIT 1", cn)
                        cmd.Parameters.AddWithValue("@n", s.nombre.Trim())
                        Dim o As Object = cmd.ExecuteScalar()
                        If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                            idLocal = Convert.ToInt32(o)
                        End If
                    End Using
                End If
                ' Reached only when no name matched. An existing local row with the same id is
                ' then taken as the same branch.
                If idLocal = 0 Then
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id FROM sucursales WHERE id=@id LIMIT 1", cn)
                        cmd.Parameters.AddWithValue("@id", s.id)
                        Dim o As Object = cmd.ExecuteScalar()
                        If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                            idLocal = Convert.ToInt32(o)
                        End If
                    End Using
                End If
                ' Mapped branches are logged as kept; only the insert branch below increments
                ' nuevas.
                If idLocal > 0 Then
                    _mapaSucursalNubeALocal(s.id) = idLocal
                    LogMsg(log, "  · Sucursal '" & s.nombre & "' ya existía aquí (id " & CStr(idLocal) & "); se conserva su configuración.")
                Else
                    ' The cloud id is written explicitly, so a new branch gets the same id in both
                    ' places. Empty domicilio and hours are stored as NULL through NullOrStr.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT INTO sucursales (id, nombre, domicilio, activo, hora_entrada, hora_salida, tiempo_retardo, orden_importancia) " &
                        " VALUES (@id,@nombre,@dom,@activo,@he,@hs,@ret,@orden)", cn)
                        cmd.Parameters.AddWithValue("@id", s.id)
                        cmd.Parameters.AddWithValue("@nombre", s.nombre)
                        cmd.Parameters.AddWithValue("@dom", NullOrStr(s.domicilio))
                        cmd.Parameters.AddWithValue("@activo", If(s.activo, 1, 0))
                        cmd.Parameters.AddWithValue("@he", NullOrStr(s.horaEntrada))
                        cmd.Parameters.AddWithValue("@hs", NullOrStr(s.horaSalida))
                        cmd.Parameters.AddWithValue("@ret", s.tiempoRetardo)
                        cmd.Parameters.AddWithValue("@orden", s.ordenImportancia)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' After the insert the local id equals the cloud id, so the mapping is
                    ' identity.
                    _mapaSucursalNubeALocal(s.id) = s.id
                    nuevas += 1
                End If
            Next
        End Using
        LogMsg(log, "Sucursales nuevas aplicadas: " & nuevas.ToString() & ".")
        Return nuevas
    End Function

    ''' <summary>
    ''' Returns the local id mapped for a cloud branch id, or the cloud id unchanged when
    ''' PullSucursales did not map it in this run.
    ''' </summary>
    Private Function TraducirSucursalLocal(idNube As Integer) As Integer
        Dim idLocal As Integer
        If _mapaSucursalNubeALocal.TryGetValue(idNube, idLocal) Then
            Return idLocal
        End If
        ' Fallback used whenever the map is empty, for example after a failed branch step or when
        ' the caller never ran PullSucursales.
        Return idNube
    End Function

    ''' <summary>
    ''' Downloads the full employee list (no date bookmark) and applies it on one connection,
    ''' returning the number of statements that succeeded.
    ''' </summary>
    Private Function PullEmpleados(url As String, syncKey As String, log As Action(Of String)) As Integer
        LogMsg(log, "Descargando empleados de la nube…")
        Dim resp As EmpleadoPullRespuestaDto = Deserializar(Of EmpleadoPullRespuestaDto)(LlamarApi(url & "/api/sync/empleados", syncKey))
        If resp.registros Is Nothing OrElse resp.registros.Count = 0 Then
            Return 0
        End If
        Dim aplicados As Integer
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            aplicados = AplicarEmpleadosDeNube(cn, resp.registros, log)
        End Using
        LogMsg(log, "Empleados aplicados: " & aplicados.ToString() & ".")
        Return aplicados
    End Function

    ''' <summary>
    ''' Friend entry point that applies a cloud employee list on a caller-supplied open connection.
    ''' Each record becomes one UPDATE of an existing row or one INSERT; only statements that ran
    ''' without a MySqlException are counted.
    ''' </summary>
    Friend Function AplicarEmpleadosDeNube(cn As MySql.Data.MySqlClient.MySqlConnection,
                                           registros As List(Of EmpleadoSyncDto),
                                           Optional log As Action(Of String) = Nothing) As Integer
        Dim aplicados As Integer = 0
        If registros Is Nothing Then
            Return 0
        End If
        ' Makes sure empleadosreal exists before the first SELECT against it.
        modEstructuraTablas.AsegurarTabla(cn, "empleadosreal")
        For Each emp As EmpleadoSyncDto In registros
            ' The number is the only matching key, so a record without one cannot be placed and is
            ' skipped uncounted.
            If String.IsNullOrWhiteSpace(emp.numeroEmpleado) Then Continue For
            Dim idLocal As Integer = 0
            Dim sql As String
            ' Picks one row per number: active or NULL activo first, then the newest id. Example:
            ' id 8 with activo 0 and id 12 with NULL activo for number 15 selects 12.
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "SELECT id FROM empleadosreal WHERE TRIM(numero_empleado)=@num ORDER BY IFNULL(activo,1) DESC, id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@num", emp.numeroEmpleado.Trim())
                Dim o As Object = cmd.ExecuteScalar()
                If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                    idLocal = Convert.ToInt32(o)
                End If
            End Using
            ' A positive idLocal selects the fill-only UPDATE described above; zero means no local
            ' row has the number, so a full INSERT is built.
            If idLocal > 0 Then
                ' Local data wins on update: each field is filled only when empty (sueldo 0 counts
                ' as empty; a TIME column is empty only when NULL: comparing it with '' is refused in
                ' strict mode). checa_movil is the exception and always takes the cloud value.
                ' activo, checa and dia_descanso are never changed by this update.
                sql = "UPDATE empleadosreal SET " &
                      "  nombre      = IF(TRIM(IFNULL(nombre,''))='', @nom, nombre), " &
                      "  apellido    = IF(TRIM(IFNULL(apellido,''))='', @ape, apellido), " &
                      "  id_sucursal = IFNULL(id_sucursal, @suc), " &
                      "  checa_movil = @movil, " &
                      "  genero      = IFNULL(genero, @genero), " &
                      "  hora_entrada= IFNULL(hora_entrada, @he), " &
                      "  hora_salida = IFNULL(hora_salida, @hs), " &
                      "  sueldo      = IF(IFNULL(sueldo,0)=0, @sueldo, sueldo) " &
                      " WHERE id=@idLocal"
            Else
                ' The insert path is the only one that writes activo, checa and dia_descanso from
                ' the cloud, and it stamps fecha_alta with the server time.
                sql = "INSERT INTO empleadosreal (nombre, apellido, numero_empleado, id_sucursal, activo, checa, checa_movil, " &
                      "  hora_entrada, hora_salida, dia_descanso, sueldo, genero, fecha_alta) " &
                      " VALUES (@nom,@ape,@num,@suc,@act,@checa,@movil,@he,@hs,@dia,@sueldo,@genero,NOW())"
            End If
            ' Both statements share one parameter list. The UPDATE does not reference @num, @act,
            ' @checa or @dia, which are then left unused.
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@nom", emp.nombre)
                cmd.Parameters.AddWithValue("@ape", NullOrStr(emp.apellido))
                cmd.Parameters.AddWithValue("@num", emp.numeroEmpleado)
                ' The branch is translated here so a new row points to the local branch mapped
                ' earlier. The UPDATE uses it only when the local id_sucursal is NULL.
                cmd.Parameters.AddWithValue("@suc", TraducirSucursalLocal(emp.idSucursal))
                cmd.Parameters.AddWithValue("@act", If(emp.activo, 1, 0))
                cmd.Parameters.AddWithValue("@checa", If(emp.checa, 1, 0))
                cmd.Parameters.AddWithValue("@movil", If(emp.checaMovil, 1, 0))
                cmd.Parameters.AddWithValue("@he", NullOrStr(emp.horaEntrada))
                cmd.Parameters.AddWithValue("@hs", NullOrStr(emp.horaSalida))
                cmd.Parameters.AddWithValue("@dia", emp.diaDescanso)
                cmd.Parameters.AddWithValue("@sueldo", emp.sueldo)
                cmd.Parameters.AddWithValue("@genero", NullOrStr(emp.genero))
                ' @idLocal exists only for the UPDATE text, which is the only one that references
                ' it.
                If idLocal > 0 Then
                    cmd.Parameters.AddWithValue("@idLocal", idLocal)
                End If
                ' Only a MySqlException is caught per employee, so one bad row is logged and
                ' skipped. Any other exception leaves the loop and reaches the caller.
                Try
                    cmd.ExecuteNonQuery()
                    aplicados += 1
                Catch ex As MySql.Data.MySqlClient.MySqlException
                    LogMsg(log, "  · No se pudo aplicar el empleado " & emp.numeroEmpleado & ": " & ex.Message)
                End Try
            End Using
        Next
        Return aplicados
    End Function

    ''' <summary>
    ''' Registers the checadores the cloud knows in relojes. Existing ones, matched by trimmed
    ''' serial, only get empty fields filled; unknown ones are inserted active and marked usa_adms.
    ''' </summary>
    Private Function PullChecadores(url As String, syncKey As String, log As Action(Of String)) As Integer
        LogMsg(log, "Descargando checadores configurados…")
        Dim resp As ChecadorRespuestaDto = Deserializar(Of ChecadorRespuestaDto)(LlamarApi(url & "/api/sync/checadores", syncKey))
        If resp.registros Is Nothing OrElse resp.registros.Count = 0 Then
            Return 0
        End If
        Dim aplicados As Integer = 0
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            modEstructuraTablas.AsegurarTabla(cn, "relojes")
            For Each ch As ChecadorSyncDto In resp.registros
                If String.IsNullOrWhiteSpace(ch.sn) Then Continue For
                ' A null cloud branch stays null. Otherwise it is translated through the run's
                ' branch map before being looked up locally.
                Dim idSucLocal As Integer? = ch.idSucursal
                If idSucLocal.HasValue Then idSucLocal = TraducirSucursalLocal(idSucLocal.Value)
                ' Yields a local branch id or DBNull, so the value can go straight into the
                ' parameters below.
                Dim idSuc As Object = ResolverSucursalLocal(cn, idSucLocal, ch.sucursal)
                ' The phone type is detected once and drives the stored tipo_checador, the ip
                ' marker and the default name.
                Dim esCelular As Boolean = String.Equals(ch.tipo, "CELULAR", StringComparison.OrdinalIgnoreCase)
                Dim tipo As String = If(esCelular, "CELULAR", "ADMS")
                Dim nombre As String = ch.[alias]
                ' A missing alias gets a readable default. For example, sn "X1" of a non-phone
                ' device becomes "Checador X1", and a phone in branch "Norte" becomes "Móvil
                ' Norte".
                If String.IsNullOrWhiteSpace(nombre) Then
                    nombre = If(esCelular, ("Móvil " & ch.sucursal).Trim(), ("Checador " & ch.sn).Trim())
                End If
                ' Zero means no local reloj carries this serial.
                Dim idLocal As Integer = 0
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id FROM relojes WHERE TRIM(serial)=@serial LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@serial", ch.sn.Trim())
                    Dim o As Object = cmd.ExecuteScalar()
                    If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                        idLocal = Convert.ToInt32(o)
                    End If
                End Using
                Try
                    ' Local configuration wins: branch and name are written only where they are
                    ' NULL or blank, and every other column is left as it is.
                    If idLocal > 0 Then
                        ' Both IF expressions test the stored values, so a reloj with a branch and
                        ' a name is left unchanged even though the statement runs.
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                            "UPDATE relojes SET " &
                            "  id_sucursal = IF(id_sucursal IS NULL, @suc, id_sucursal), " &
                            "  nombre      = IF(nombre IS NULL OR TRIM(nombre)='', @nombre, nombre) " &
                            " WHERE id=@id", cn)
                            cmd.Parameters.AddWithValue("@suc", idSuc)
                            cmd.Parameters.AddWithValue("@nombre", nombre)
                            cmd.Parameters.AddWithValue("@id", idLocal)
                            cmd.ExecuteNonQuery()
                        End Using
                        LogMsg(log, "  · " & ch.sn & " ya estaba configurado aquí; se respeta su configuración local.")
                    Else
                        ' The ip column stores the MOVIL or ADMS marker, and port and machine
                        ' number are 0. ObtenerRelojMovilLocal later finds phone relojes by
                        ' ip='MOVIL', and InsertarRegistrosAdms only loads relojes with activo=1
                        ' and usa_adms=1, which this insert sets.
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                            "INSERT INTO relojes (nombre, ip, puerto, serial, machine_number, id_sucursal, activo, usa_adms, tipo_checador) " &
                            " VALUES (@nombre, @ip, 0, @serial, 0, @suc, 1, 1, @tipo)", cn)
                            cmd.Parameters.AddWithValue("@nombre", nombre)
                            cmd.Parameters.AddWithValue("@ip", If(esCelular, "MOVIL", "ADMS"))
                            cmd.Parameters.AddWithValue("@serial", ch.sn)
                            cmd.Parameters.AddWithValue("@suc", idSuc)
                            cmd.Parameters.AddWithValue("@tipo", tipo)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    ' Counts updates and inserts alike, including updates that changed nothing.
                    aplicados += 1
                Catch ex As MySql.Data.MySqlClient.MySqlException
                    LogMsg(log, "  · No se pudo aplicar el checador " & ch.sn & ": " & ex.Message)
                End Try
            Next
        End Using
        LogMsg(log, "Checadores aplicados: " & aplicados.ToString() & ".")
        Return aplicados
    End Function

    ''' <summary>
    ''' Finds a local branch first by exact id and then by exact, untrimmed name. It returns a boxed
    ''' Integer, or DBNull when neither matches or both inputs are missing.
    ''' </summary>
    Private Function ResolverSucursalLocal(cn As MySql.Data.MySqlClient.MySqlConnection, idNube As Integer?, nombreNube As String) As Object
        If idNube.HasValue Then
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id FROM sucursales WHERE id=@id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@id", idNube.Value)
                Dim o As Object = cmd.ExecuteScalar()
                If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                    Return Convert.ToInt32(o)
                End If
            End Using
        End If
        ' Unlike PullSucursales, this name lookup does not trim either side.
        If Not String.IsNullOrWhiteSpace(nombreNube) Then
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id FROM sucursales WHERE nombre=@n LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@n", nombreNube)
                Dim o As Object = cmd.ExecuteScalar()
                If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                    Return Convert.ToInt32(o)
                End If
            End Using
        End If
        ' DBNull rather than Nothing, so callers can bind it directly as a NULL parameter.
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Downloads attendance the VPS has already resolved and inserts one checadas row per mobile
    ''' punch for employees known locally. The bookmark moves back to the first unresolved record so
    ''' it is downloaded again on the next run.
    ''' </summary>
    Private Function PullChecadasIntegradas(url As String, syncKey As String, log As Action(Of String)) As Integer
        ' Bookmark key ultima_pull_integradas, separate from the mobile-punch bookmark, so the two
        ' feeds advance independently.
        Dim desde As DateTime = EmpresaConfiguracion.ObtenerUltimoPull("ultima_pull_integradas")
        LogMsg(log, "Descargando asistencia móvil ya resuelta desde " & desde.ToString("o") & "…")
        Dim resp As ChecadaIntegradaRespuestaDto = Deserializar(Of ChecadaIntegradaRespuestaDto)(
            LlamarApi(url & "/api/sync/checadas-integradas?desde=" & Uri.EscapeDataString(desde.ToString("o")), syncKey))
        ' With no records, the method returns before the bookmark and the pending counter are
        ' written.
        If resp.registros Is Nothing OrElse resp.registros.Count = 0 Then
            Return 0
        End If
        Dim nuevas As Integer = 0
        Dim pendientes As Integer = 0
        Dim primeraPendiente As DateTime? = Nothing
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            ' Adds origen_registro and id_cliente_movil to checadas when missing, because the
            ' INSERT below names both columns.
            AsegurarOrigenChecadas(cn, Nothing)
            For Each reg As ChecadaIntegradaDto In resp.registros
                ' DBNull marks "no local employee yet". Only active employees, or those with NULL
                ' activo, are accepted below.
                Dim idEmp As Object = DBNull.Value
                Dim idReloj As Integer
                ' A blank number never resolves, so that record is always counted as pending.
                If Not String.IsNullOrWhiteSpace(reg.numeroEmpleado) Then
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "SELECT id FROM empleadosreal WHERE TRIM(numero_empleado)=@n AND IFNULL(activo,1)=1 LIMIT 1", cn)
                        cmd.Parameters.AddWithValue("@n", reg.numeroEmpleado.Trim())
                        Dim o As Object = cmd.ExecuteScalar()
                        If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                            idEmp = Convert.ToInt32(o)
                        End If
                    End Using
                End If
                ' Nothing is inserted for a pending record, which keeps checadas free of rows
                ' without an employee from this feed.
                If IsDBNull(idEmp) Then
                    LogMsg(log, "  · Aún sin empleado local con número " & reg.numeroEmpleado & "; queda pendiente para la próxima sincronización.")
                    pendientes += 1
                    ' Keeps the fechaDescarga of the first pending record in response order. That
                    ' value, not the newest, becomes the bookmark.
                    If Not primeraPendiente.HasValue Then
                        primeraPendiente = reg.fechaDescarga
                    End If
                Else
                    ' The reloj branch comes as a cloud id and is translated with the same map the
                    ' employees used.
                    Dim sucLocal As Integer? = reg.idSucursalReloj
                    If sucLocal.HasValue Then sucLocal = TraducirSucursalLocal(sucLocal.Value)
                    ' Finds or creates the per-branch MOVIL reloj, so each phone punch gets a
                    ' reloj id.
                    idReloj = ObtenerRelojMovilLocal(cn, sucLocal)
                    ' INSERT IGNORE lets the unique key on id_cliente_movil drop a punch already
                    ' integrated, returning 0. Downloading the same window twice after a bookmark
                    ' rollback therefore adds no duplicates.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT IGNORE INTO checadas (numero_checada, id_empleado, fecha_hora, tipo_marca, id_reloj, " &
                        "  id_sucursal_reloj, es_excepcion, origen_registro, id_cliente_movil) " &
                        " VALUES (@num, @emp, @fecha, @tipo, @reloj, @suc, @exc, 'MOVIL', @idCliente)", cn)
                        ' Sets es_excepcion to 1 when the employee's home branch differs from the
                        ' reloj branch, and to 0 when either is unknown.
                        cmd.Parameters.AddWithValue("@exc", EsChecadaDeOtraSucursal(cn, idEmp, NullOr(sucLocal)))
                        cmd.Parameters.AddWithValue("@num", reg.numeroChecada)
                        cmd.Parameters.AddWithValue("@emp", idEmp)
                        cmd.Parameters.AddWithValue("@fecha", reg.fechaHora)
                        cmd.Parameters.AddWithValue("@tipo", reg.tipoMarca)
                        cmd.Parameters.AddWithValue("@reloj", idReloj)
                        cmd.Parameters.AddWithValue("@suc", NullOr(sucLocal))
                        cmd.Parameters.AddWithValue("@idCliente", reg.idClienteMovil)
                        ' Adds 1 per new row and 0 per ignored duplicate, so the count is new rows
                        ' only.
                        nuevas += cmd.ExecuteNonQuery()
                    End Using
                    ' The mobile punch (checadas_moviles, pulled earlier in the run) is linked to its
                    ' attendance row and lends it its selfie; the mobile audit reads both.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "UPDATE checadas c JOIN checadas_moviles cm ON cm.id_cliente = c.id_cliente_movil " &
                        " SET cm.id_checada = c.id, c.foto_evidencia_movil = IFNULL(c.foto_evidencia_movil, cm.foto_evidencia) " &
                        " WHERE c.id_cliente_movil = @idCliente", cn)
                        cmd.Parameters.AddWithValue("@idCliente", reg.idClienteMovil)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            Next
            ' Example: the response ends at 10:00 and the first pending record has fechaDescarga
            ' 09:40, so 09:40 is saved and the next call asks again from 09:40. Already inserted
            ' rows are then ignored by the unique key.
            Dim hasta As DateTime = If(primeraPendiente.HasValue, primeraPendiente.Value, resp.hasta)
            EmpresaConfiguracion.GuardarUltimoPull("ultima_pull_integradas", hasta)
        End Using
        ' Published through the module property for PullCompleto to copy into its result.
        ChecadasIntegradasPendientes = pendientes
        LogMsg(log, "Asistencia móvil nueva: " & nuevas.ToString() &
               If(pendientes > 0, "; pendientes de homologar: " & pendientes.ToString() & " (baja empleados del checador y homologa; en la próxima sincronización entran solas).", "."))
        Return nuevas
    End Function

    ''' <summary>
    ''' Returns 1 when the employee's stored branch differs from the reloj branch and 0 otherwise. A
    ''' missing employee, missing branch, NULL stored branch or any query error also gives 0.
    ''' Example: employee in branch 2 punching at a reloj of branch 4 gives 1.
    ''' </summary>
    Private Function EsChecadaDeOtraSucursal(cn As MySql.Data.MySqlClient.MySqlConnection, idEmpleado As Object, idSucursalReloj As Object) As Integer
        If idEmpleado Is Nothing OrElse IsDBNull(idEmpleado) Then
            Return 0
        End If
        ' Callers pass DBNull for an unknown reloj branch, and that case can never be flagged.
        If idSucursalReloj Is Nothing OrElse IsDBNull(idSucursalReloj) Then
            Return 0
        End If
        Try
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id_sucursal FROM empleadosreal WHERE id=@id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@id", idEmpleado)
                Dim o As Object = cmd.ExecuteScalar()
                If o Is Nothing OrElse IsDBNull(o) Then
                    Return 0
                End If
                ' Both sides are converted to Integer, so a boxed Long or Integer from the caller
                ' compares correctly.
                Return If(Convert.ToInt32(o) <> Convert.ToInt32(idSucursalReloj), 1, 0)
            End Using
        Catch ex As Exception
            ' Errors are swallowed so the flag can never stop an insert. They show up only as a 0
            ' flag.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the id of the phone reloj for a branch, creating one on first use. A NULL branch
    ''' gets its own shared reloj.
    ''' </summary>
    Private Function ObtenerRelojMovilLocal(cn As MySql.Data.MySqlClient.MySqlConnection, idSucursal As Integer?) As Integer
        ' Boxed value or DBNull, so one parameter serves both the equality test and the IS NULL
        ' test in the query.
        Dim suc As Object = If(idSucursal.HasValue, CObj(idSucursal.Value), DBNull.Value)
        ' The OR clause is needed because id_sucursal=NULL is never true in SQL; a NULL branch
        ' matches only a reloj whose id_sucursal is also NULL.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT id FROM relojes WHERE ip='MOVIL' AND (id_sucursal=@s OR (@s IS NULL AND id_sucursal IS NULL)) LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@s", suc)
            Dim o As Object = cmd.ExecuteScalar()
            If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                Return Convert.ToInt32(o)
            End If
        End Using
        ' Insert and LAST_INSERT_ID run as one batch on the same connection, so ExecuteScalar
        ' returns the id of the row just created.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "INSERT INTO relojes (nombre, ip, puerto, serial, machine_number, id_sucursal, activo, usa_adms, tipo_checador) " &
            " VALUES ('Movil','MOVIL',0,@serial,0,@s,1,1,'CELULAR'); SELECT LAST_INSERT_ID();", cn)
            ' The serial is derived from the branch: branch 5 gets "MOVIL-5", and no branch gets
            ' "MOVIL-0".
            cmd.Parameters.AddWithValue("@serial", "MOVIL-" & If(idSucursal.HasValue, idSucursal.Value.ToString(), "0"))
            cmd.Parameters.AddWithValue("@s", suc)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Merges cloud users by login with the newer timestamp winning. For each applied user,
    ''' permissions and branch assignments are fully replaced and the mobile supervisor row is
    ''' upserted.
    ''' </summary>
    Private Function PullUsuarios(url As String, syncKey As String, log As Action(Of String)) As Integer
        Dim desde As DateTime = EmpresaConfiguracion.ObtenerUltimoPull("ultima_pull_usuarios")
        LogMsg(log, "Descargando usuarios desde " & desde.ToString("o") & "…")
        Dim resp As UsuarioPullRespuestaDto = Deserializar(Of UsuarioPullRespuestaDto)(
            LlamarApi(url & "/api/sync/usuarios?desde=" & Uri.EscapeDataString(desde.ToString("o")), syncKey))
        LogMsg(log, "Recibidos: " & resp.total.ToString() & " usuarios.")
        If resp.registros.Count = 0 Then
            Return 0
        End If
        Dim actualizados As Integer = 0
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            For Each u As UsuarioPullDto In resp.registros
                Dim fechaNube As DateTime
                ' A user whose actualizadoEn does not parse with the invariant culture is skipped
                ' and not counted.
                If Not DateTime.TryParse(u.actualizadoEn, CultureInfo.InvariantCulture, DateTimeStyles.None, fechaNube) Then Continue For
                Dim idLocal As Integer = 0
                Dim aplicar As Boolean = True
                ' One read gives both the local id and the local timestamp that decides whether
                ' the cloud copy applies.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id, actualizado_en FROM usuarios WHERE usuario=@login LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@login", u.login)
                    Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                        If rd.Read() Then
                            idLocal = Convert.ToInt32(rd("id"))
                            ' The local copy is kept when it is as new as or newer than the cloud
                            ' one. Example: local 10:05 against cloud 10:00 keeps local, and local
                            ' 09:55 takes the cloud copy.
                            If DateTime.Compare(Convert.ToDateTime(rd("actualizado_en")), fechaNube) >= 0 Then
                                aplicar = False
                            End If
                        End If
                    End Using
                End Using
                ' A skipped user keeps its permissions, branches and mobile role untouched as
                ' well.
                If Not aplicar Then Continue For

                ' A new user starts with sucursal_id 0; its real branches come from
                ' usuario_sucursales below.
                If idLocal = 0 Then
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT INTO usuarios (usuario, password_hash, nombre, paterno, materno, status, acceso_todas_sucursales, sucursal_id) VALUES (@login,@hash,@nombre,@pat,@mat,@st,@todas,0)", cn)
                        cmd.Parameters.AddWithValue("@login", u.login)
                        cmd.Parameters.AddWithValue("@hash", u.passwordHash)
                        cmd.Parameters.AddWithValue("@nombre", u.nombre)
                        cmd.Parameters.AddWithValue("@pat", u.paterno)
                        cmd.Parameters.AddWithValue("@mat", u.materno)
                        cmd.Parameters.AddWithValue("@st", u.status)
                        cmd.Parameters.AddWithValue("@todas", u.accesoTodasSucursales)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Runs on the same connection right after the insert, so it returns the new
                    ' user's id.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT LAST_INSERT_ID()", cn)
                        idLocal = Convert.ToInt32(cmd.ExecuteScalar())
                    End Using
                Else
                    ' The cloud copy overwrites names, status, branch scope and password hash, but
                    ' not the login.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "UPDATE usuarios SET nombre=@nombre, paterno=@pat, materno=@mat, status=@st, acceso_todas_sucursales=@todas, password_hash=@hash WHERE id=@id", cn)
                        cmd.Parameters.AddWithValue("@nombre", u.nombre)
                        cmd.Parameters.AddWithValue("@pat", u.paterno)
                        cmd.Parameters.AddWithValue("@mat", u.materno)
                        cmd.Parameters.AddWithValue("@st", u.status)
                        cmd.Parameters.AddWithValue("@todas", u.accesoTodasSucursales)
                        cmd.Parameters.AddWithValue("@hash", u.passwordHash)
                        cmd.Parameters.AddWithValue("@id", idLocal)
                        cmd.ExecuteNonQuery()
                    End Using
                End If

                ' Delete then re-insert makes the cloud list authoritative: a permission absent
                ' from it is removed locally.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("DELETE FROM permisos WHERE usuario_id=@uid", cn)
                    cmd.Parameters.AddWithValue("@uid", idLocal)
                    cmd.ExecuteNonQuery()
                End Using
                ' Each name goes through INSERT ... SELECT, so a form that is unknown or inactive
                ' locally produces no row and raises no error.
                For Each formulario As String In u.permisos
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT IGNORE INTO permisos (usuario_id, formulario_id, puede_abrir) SELECT @uid, id, 1 FROM formularios WHERE nombre_formulario=@form AND IFNULL(activo,1)=1 LIMIT 1", cn)
                        cmd.Parameters.AddWithValue("@uid", idLocal)
                        cmd.Parameters.AddWithValue("@form", formulario)
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' Branch assignments are replaced the same way as permissions.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("DELETE FROM usuario_sucursales WHERE usuario_id=@uid", cn)
                    cmd.Parameters.AddWithValue("@uid", idLocal)
                    cmd.ExecuteNonQuery()
                End Using
                ' Names are resolved by exact nombre, and a name with no local branch is dropped
                ' silently.
                For Each nombreSuc As String In u.sucursales
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT IGNORE INTO usuario_sucursales (usuario_id, sucursal_id) SELECT @uid, id FROM sucursales WHERE nombre=@nombre LIMIT 1", cn)
                        cmd.Parameters.AddWithValue("@uid", idLocal)
                        cmd.Parameters.AddWithValue("@nombre", nombreSuc)
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' A mobile row is written only when the user is active on mobile or has a mobile
                ' branch, so a user with neither keeps any existing row unchanged.
                If u.movilActivo OrElse Not String.IsNullOrWhiteSpace(u.movilSucursal) Then
                    Dim idSuc As Object = DBNull.Value
                    Dim idEmp As Object = DBNull.Value
                    ' The employee is looked up only inside the resolved branch, so it stays NULL
                    ' when the branch name is unknown.
                    If Not String.IsNullOrWhiteSpace(u.movilSucursal) Then
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id FROM sucursales WHERE nombre=@n LIMIT 1", cn)
                            cmd.Parameters.AddWithValue("@n", u.movilSucursal)
                            Dim o As Object = cmd.ExecuteScalar()
                            ' ExecuteScalar returns Nothing when no row matches, which leaves the
                            ' DBNull default in place.
                            If o IsNot Nothing Then
                                idSuc = o
                                If Not String.IsNullOrWhiteSpace(u.movilEmpleadoNumero) Then
                                    Using cmdEmp As New MySql.Data.MySqlClient.MySqlCommand(
                                        "SELECT id FROM empleadosreal WHERE TRIM(numero_empleado)=@n AND id_sucursal=@s LIMIT 1", cn)
                                        cmdEmp.Parameters.AddWithValue("@n", u.movilEmpleadoNumero.Trim())
                                        cmdEmp.Parameters.AddWithValue("@s", idSuc)
                                        Dim oe As Object = cmdEmp.ExecuteScalar()
                                        If oe IsNot Nothing Then
                                            idEmp = oe
                                        End If
                                    End Using
                                End If
                            End If
                        End Using
                    End If
                    ' The upsert relies on a unique key of movil_supervisores to update instead of
                    ' adding a second row, and overwrites employee, branch and active flag.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT INTO movil_supervisores (usuario_id, id_empleado_real, id_sucursal, activo) VALUES (@uid,@emp,@suc,@act) ON DUPLICATE KEY UPDATE id_empleado_real=VALUES(id_empleado_real), id_sucursal=VALUES(id_sucursal), activo=VALUES(activo)", cn)
                        cmd.Parameters.AddWithValue("@uid", idLocal)
                        cmd.Parameters.AddWithValue("@emp", idEmp)
                        cmd.Parameters.AddWithValue("@suc", idSuc)
                        cmd.Parameters.AddWithValue("@act", If(u.movilActivo, 1, 0))
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                actualizados += 1
            Next
            ' The bookmark moves to the server's hasta after the loop, including past users that
            ' were skipped as older or unparsable.
            EmpresaConfiguracion.GuardarUltimoPull("ultima_pull_usuarios", resp.hasta)
        End Using
        LogMsg(log, "Usuarios actualizados: " & actualizados.ToString() & ".")
        Return actualizados
    End Function

    ''' <summary>
    ''' Upserts mobile punches into checadas_moviles from the ultima_pull_checadas bookmark. An
    ''' existing punch only changes while it is still open locally, as described in the comments
    ''' below.
    ''' </summary>
    Private Function PullChecadas(url As String, syncKey As String, log As Action(Of String)) As Integer
        Dim desde As DateTime = EmpresaConfiguracion.ObtenerUltimoPull("ultima_pull_checadas")
        LogMsg(log, "Descargando checadas desde " & desde.ToString("o") & "…")
        Dim resp As CheckadaRespuestaDto = Deserializar(Of CheckadaRespuestaDto)(
            LlamarApi(url & "/api/sync/checadas?desde=" & Uri.EscapeDataString(desde.ToString("o")), syncKey))
        LogMsg(log, "Recibidas: " & resp.total.ToString() & " checadas.")
        If resp.registros.Count = 0 Then
            Return 0
        End If
        ' All local logins are loaded once into a dictionary that ignores case, so each punch maps
        ' its supervisor without a query.
        Dim usuarios As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim nuevas As Integer = 0
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            AsegurarTablaChecadas(cn)
            ' A later duplicate login overwrites an earlier one in the dictionary, so the last row
            ' read wins.
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id, usuario FROM usuarios", cn)
                Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        usuarios(rd.GetString(1)) = rd.GetInt32(0)
                    End While
                End Using
            End Using
            ' Opens a sync log entry that is closed OK or ERROR with the running count, depending
            ' on whether the loop finishes.
            Dim idBitacora As Long = EmpresaConfiguracion.RegistrarSyncBitacora(cn, "PULL_CHECADAS")
            Try
                ' An existing mobile punch is overwritten only while it is still open locally: no
                ' employee assigned and state not VALIDADA or DESCARTADA. It also needs the
                ' incoming copy to bring a resolved employee (@empleado) or be DESCARTADA itself.
                ' @abierta is read from the stored row before the upsert; @empleado and @estado
                ' are the incoming values. Once a punch is resolved here, later downloads never change it.
                Const condResolver As String = "(@abierta = 1 AND (@empleado IS NOT NULL OR @estado = 'DESCARTADA'))"
                For Each m As CheckadaMovilDto In resp.registros
                    ' An invalid base64 photo throws here and ends the loop through the Catch.
                    ' Rows written so far stay, and the bookmark is not moved, so the next run
                    ' downloads the same window again.
                    Dim foto As Byte() = If(String.IsNullOrEmpty(m.fotoBase64), Nothing, Convert.FromBase64String(m.fotoBase64))
                    Dim idEmp As Object = DBNull.Value
                    Dim idSupervisor As Integer
                    ' The employee is resolved fresh on each download. A punch that arrived before
                    ' its employee existed can therefore be resolved by a later run.
                    If Not String.IsNullOrWhiteSpace(m.numeroEmpleado) Then
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                            "SELECT id FROM empleadosreal WHERE TRIM(numero_empleado)=@n AND IFNULL(activo,1)=1 LIMIT 1", cn)
                            cmd.Parameters.AddWithValue("@n", m.numeroEmpleado.Trim())
                            Dim o As Object = cmd.ExecuteScalar()
                            If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                                idEmp = Convert.ToInt32(o)
                            End If
                        End Using
                    End If
                    ' Starts from the cloud user id and switches to the local id only when the
                    ' login is known locally.
                    idSupervisor = m.usuarioSupervisorId
                    If Not String.IsNullOrWhiteSpace(m.usuarioSupervisorLogin) AndAlso usuarios.ContainsKey(m.usuarioSupervisorLogin) Then
                        idSupervisor = usuarios(m.usuarioSupervisorLogin)
                    End If
                    ' Defaults to open. When no stored row exists, the statement inserts, and the
                    ' open flag does not matter.
                    Dim abierta As Integer = 1
                    ' A stored row is open only when it has no employee and its state is neither
                    ' VALIDADA nor DESCARTADA.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "SELECT IF(id_empleado_real IS NULL AND estado_validacion NOT IN ('VALIDADA','DESCARTADA'), 1, 0) FROM checadas_moviles WHERE id_cliente=@id LIMIT 1", cn)
                        cmd.Parameters.AddWithValue("@id", m.idCliente)
                        Dim o As Object = cmd.ExecuteScalar()
                        If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                            abierta = Convert.ToInt32(o)
                        End If
                    End Using
                    ' MySQL applies these SET assignments left to right, and each later IF would
                    ' see columns already changed by earlier ones, so the open state of the
                    ' stored row is read once above and passed as @abierta.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT INTO checadas_moviles (id_cliente,usuario_supervisor_id,id_sucursal,id_empleado_real,fecha_hora_utc, " &
                        " latitud,longitud,precision_metros,zona_horaria,foto_evidencia, " &
                        " estado_validacion,puntaje_biometrico,resultado_biometrico,fecha_recepcion, " &
                        " genero_detectado,edad_estimada,actualizado_at)" &
                        " VALUES(@id,@usuario,@sucursal,@empleado,@fecha, " &
                        "       @lat,@lon,@prec,@zona,@foto, " &
                        "       @estado,@puntaje,@resultado,@recepcion, " &
                        "       @genero,@edad,@actualizado)" &
                        " ON DUPLICATE KEY UPDATE " &
                        " estado_validacion   = IF(" & condResolver & ", @estado,    estado_validacion), " &
                        " puntaje_biometrico  = IF(" & condResolver & ", @puntaje,   puntaje_biometrico), " &
                        " resultado_biometrico= IF(" & condResolver & ", @resultado, resultado_biometrico), " &
                        " genero_detectado    = IF(" & condResolver & ", @genero,    genero_detectado), " &
                        " edad_estimada       = IF(" & condResolver & ", @edad,      edad_estimada), " &
                        " actualizado_at      = IF(" & condResolver & ", @actualizado, actualizado_at), " &
                        " id_empleado_real    = IF(" & condResolver & ", @empleado,  id_empleado_real)", cn)
                        cmd.Parameters.AddWithValue("@id", m.idCliente)
                        cmd.Parameters.AddWithValue("@usuario", idSupervisor)
                        cmd.Parameters.AddWithValue("@sucursal", NullOr(m.idSucursal))
                        cmd.Parameters.AddWithValue("@empleado", idEmp)
                        cmd.Parameters.AddWithValue("@abierta", abierta)
                        cmd.Parameters.AddWithValue("@fecha", m.fechaHoraUtc)
                        cmd.Parameters.AddWithValue("@lat", m.latitud)
                        cmd.Parameters.AddWithValue("@lon", m.longitud)
                        cmd.Parameters.AddWithValue("@prec", m.precisionMetros)
                        cmd.Parameters.AddWithValue("@zona", m.zonaHoraria)
                        cmd.Parameters.AddWithValue("@foto", If(foto Is Nothing, DBNull.Value, CObj(foto)))
                        cmd.Parameters.AddWithValue("@estado", m.estadoValidacion)
                        cmd.Parameters.AddWithValue("@puntaje", NullOr(m.puntajeBiometrico))
                        cmd.Parameters.AddWithValue("@resultado", NullOrStr(m.resultadoBiometrico))
                        cmd.Parameters.AddWithValue("@recepcion", m.fechaRecepcion)
                        cmd.Parameters.AddWithValue("@genero", NullOr(m.generoDetectado))
                        cmd.Parameters.AddWithValue("@edad", NullOr(m.edadEstimada))
                        cmd.Parameters.AddWithValue("@actualizado", If(m.actualizadoAt.HasValue, CObj(m.actualizadoAt.Value), DBNull.Value))
                        ' Only a result of 1 is counted. MySQL reports 1 for a fresh insert and 2
                        ' when ON DUPLICATE KEY updated an existing row.
                        If cmd.ExecuteNonQuery() = 1 Then
                            nuevas += 1
                        End If
                    End Using
                Next
                ' The bookmark moves only after every record was written, in the same Try that
                ' closes the log entry as OK.
                EmpresaConfiguracion.GuardarUltimoPull("ultima_pull_checadas", resp.hasta)
                EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, nuevas, "OK", Nothing)
            Catch ex As Exception
                EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, nuevas, "ERROR", ex.Message)
                Throw
            End Try
        End Using
        LogMsg(log, "Checadas nuevas: " & nuevas.ToString() & ".")
        Return nuevas
    End Function

    ''' <summary>
    ''' Upserts phone pre-registrations from the ultima_pull_prealtas bookmark. Name, surname and
    ''' state always take the cloud values, and the photo only when the cloud sends one.
    ''' </summary>
    Private Function PullPrealtas(url As String, syncKey As String, log As Action(Of String)) As Integer
        Dim desde As DateTime = EmpresaConfiguracion.ObtenerUltimoPull("ultima_pull_prealtas")
        LogMsg(log, "Descargando prealtas desde " & desde.ToString("o") & "…")
        Dim resp As PrealtaRespuestaDto = Deserializar(Of PrealtaRespuestaDto)(
            LlamarApi(url & "/api/sync/prealtas?desde=" & Uri.EscapeDataString(desde.ToString("o")), syncKey))
        LogMsg(log, "Recibidas: " & resp.total.ToString() & " prealtas.")
        If resp.registros.Count = 0 Then
            Return 0
        End If
        Dim nuevas As Integer = 0
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            AsegurarTablaPrealtas(cn)
            Dim idBitacora As Long = EmpresaConfiguracion.RegistrarSyncBitacora(cn, "PULL_PREALTAS")
            Try
                For Each p As PrealtaDto In resp.registros
                    ' As with mobile punches, an invalid photo string throws, the log entry closes
                    ' as ERROR and the bookmark stays where it was.
                    Dim foto As Byte() = If(String.IsNullOrEmpty(p.fotoBase64), Nothing, Convert.FromBase64String(p.fotoBase64))
                    ' The photo keeps its stored value unless the incoming one is non-NULL and
                    ' longer than zero bytes. The prealta keeps its original number, branch,
                    ' location, observations and creation date.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT INTO empleados_moviles_prealtas (id_cliente,usuario_supervisor_id,nombre,apellido,numero_empleado,id_sucursal, " &
                        " latitud,longitud,precision_metros,foto,observaciones,estado,created_at)" &
                        " VALUES(@id,@usuario,@nombre,@apellido,@numero,@sucursal, " &
                        "       @lat,@lon,@prec,@foto,@obs,@estado,@created)" &
                        " ON DUPLICATE KEY UPDATE foto=IF(@foto IS NOT NULL AND OCTET_LENGTH(@foto)>0, @foto, foto), " &
                        "  nombre=VALUES(nombre),apellido=VALUES(apellido),estado=VALUES(estado)", cn)
                        cmd.Parameters.AddWithValue("@id", p.idCliente)
                        cmd.Parameters.AddWithValue("@usuario", p.usuarioSupervisorId)
                        cmd.Parameters.AddWithValue("@nombre", p.nombre)
                        cmd.Parameters.AddWithValue("@apellido", NullOrStr(p.apellido))
                        cmd.Parameters.AddWithValue("@numero", p.numeroEmpleado)
                        cmd.Parameters.AddWithValue("@sucursal", p.idSucursal)
                        cmd.Parameters.AddWithValue("@lat", p.latitud)
                        cmd.Parameters.AddWithValue("@lon", p.longitud)
                        cmd.Parameters.AddWithValue("@prec", p.precisionMetros)
                        cmd.Parameters.AddWithValue("@foto", If(foto Is Nothing, DBNull.Value, CObj(foto)))
                        cmd.Parameters.AddWithValue("@obs", NullOrStr(p.observaciones))
                        cmd.Parameters.AddWithValue("@estado", p.estado)
                        cmd.Parameters.AddWithValue("@created", p.createdAt)
                        ' Adds the raw affected-row count: a new prealta adds 1 and an updated one
                        ' adds 2, as MySQL reports for ON DUPLICATE KEY UPDATE.
                        nuevas += cmd.ExecuteNonQuery()
                    End Using
                Next
                ' Advanced only after the whole list is written, inside the Try that logs OK.
                EmpresaConfiguracion.GuardarUltimoPull("ultima_pull_prealtas", resp.hasta)
                EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, nuevas, "OK", Nothing)
            Catch ex As Exception
                EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, nuevas, "ERROR", ex.Message)
                Throw
            End Try
        End Using
        LogMsg(log, "Prealtas nuevas: " & nuevas.ToString() & ".")
        Return nuevas
    End Function

    ''' <summary>
    ''' Sends one employee to the VPS. Disabled mobile or missing config only logs SIN_VPS, an
    ''' unknown id returns silently, and any other error is logged and recorded in the sync log
    ''' instead of being thrown.
    ''' </summary>
    Public Sub PushEmpleadoVps(idEmpleado As Integer, Optional log As Action(Of String) = Nothing)
        If Not EmpresaConfiguracion.MovilHabilitado() Then
            LogMsg(log, "SIN_VPS")
            Return
        End If
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            LogMsg(log, "SIN_VPS")
            Return
        End If
        Try
            Dim dto As New EmpleadoPushDto()
            Dim json As String
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' NULL hours come back as '' and dia_descanso as 0 from SQL, so the reader below
                ' needs no IsDBNull check for them.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT id, nombre, apellido, numero_empleado, id_sucursal, activo, checa, checa_movil, foto, IFNULL(hora_entrada,'') AS hora_entrada, IFNULL(hora_salida,'') AS hora_salida, IFNULL(dia_descanso,0) AS dia_descanso FROM empleadosreal WHERE id=@id LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@id", idEmpleado)
                    Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                        ' Leaving here inside the Using blocks disposes the reader and connection
                        ' without sending anything.
                        If Not rd.Read() Then
                            Return
                        End If
                        dto.id = Convert.ToInt32(rd("id"))
                        dto.nombre = rd("nombre").ToString()
                        dto.apellido = If(IsDBNull(rd("apellido")), Nothing, rd("apellido").ToString())
                        dto.numeroEmpleado = rd("numero_empleado").ToString()
                        dto.idSucursal = Convert.ToInt32(rd("id_sucursal"))
                        ' A NULL activo or checa is sent as True, matching the IFNULL(...,1)
                        ' defaults of PushEmpleadosPendientes.
                        dto.activo = IsDBNull(rd("activo")) OrElse Convert.ToBoolean(rd("activo"))
                        dto.checa = IsDBNull(rd("checa")) OrElse Convert.ToBoolean(rd("checa"))
                        ' A NULL checa_movil is sent as False, matching IFNULL(checa_movil,0) in
                        ' the batch push.
                        dto.checaMovil = Not IsDBNull(rd("checa_movil")) AndAlso Convert.ToBoolean(rd("checa_movil"))
                        ' The stored image bytes travel as base64 inside the JSON, which is why
                        ' the serializer below lifts its length limit.
                        dto.fotoBase64 = If(IsDBNull(rd("foto")), Nothing, Convert.ToBase64String(DirectCast(rd("foto"), Byte())))
                        Dim horaEntrada As String = rd("hora_entrada").ToString()
                        Dim horaSalida As String = rd("hora_salida").ToString()
                        ' The '' from IFNULL is turned back into Nothing, so a missing hour is
                        ' sent as null, not as an empty string.
                        dto.horaEntrada = If(horaEntrada = "", Nothing, horaEntrada)
                        dto.horaSalida = If(horaSalida = "", Nothing, horaSalida)
                        dto.diaDescanso = Convert.ToInt32(rd("dia_descanso"))
                    End Using
                End Using
            End Using
            ' MaxJsonLength is raised to Integer.MaxValue so a large photo does not make Serialize
            ' throw on the default limit.
            Dim ser As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
            json = ser.Serialize(dto)
            LlamarApiPost(url & "/api/sync/empleado", clave, json)
            LogMsg(log, "Empleado " & idEmpleado.ToString() & " sincronizado al VPS.")
        Catch ex As Exception
            LogMsg(log, "Error al sincronizar empleado " & idEmpleado.ToString() & " — " & ex.Message)
            LogErrorPush("PUSH_EMPLEADO", "id:" & idEmpleado.ToString(), ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' GET with the sync key header and returns the whole body as text. A non-success status makes
    ''' GetResponse throw a WebException, which callers turn into their error messages.
    ''' </summary>
    Private Function LlamarApi(url As String, syncKey As String) As String
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        req.Method = "GET"
        ' Every endpoint call carries the key in X-Sync-Key; ObtenerConfigVps supplies its value.
        req.Headers("X-Sync-Key") = syncKey
        req.Accept = "application/json"
        ' 120 seconds, in milliseconds, to allow large replies such as photo pages.
        req.Timeout = 120000
        ' Only the reader over the response stream is disposed. The body is read to the end before
        ' returning.
        Using sr As New StreamReader(req.GetResponse().GetResponseStream())
            Return sr.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' POST with a UTF-8 JSON body when the reply is not needed. Success means GetResponse did not
    ''' throw.
    ''' </summary>
    Private Sub LlamarApiPost(url As String, syncKey As String, cuerpoJson As String)
        Dim datos As Byte() = Encoding.UTF8.GetBytes(cuerpoJson)
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        req.Method = "POST"
        req.Headers("X-Sync-Key") = syncKey
        req.ContentType = "application/json"
        req.ContentLength = datos.Length
        ' 30 seconds, shorter than the other calls, since single-record posts are small.
        req.Timeout = 30000
        Using st As Stream = req.GetRequestStream()
            st.Write(datos, 0, datos.Length)
        End Using
        ' The response is opened only to confirm success and is closed right away by the Using.
        Using req.GetResponse()
        End Using
    End Sub

    ''' <summary>
    ''' Same as LlamarApiPost but returns the reply body, and uses the 120-second timeout that batch
    ''' uploads need.
    ''' </summary>
    Private Function LlamarApiPostConRespuesta(url As String, syncKey As String, cuerpoJson As String) As String
        Dim datos As Byte() = Encoding.UTF8.GetBytes(cuerpoJson)
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        req.Method = "POST"
        req.Headers("X-Sync-Key") = syncKey
        req.ContentType = "application/json"
        req.ContentLength = datos.Length
        ' Batches of 200 punches can take longer to answer than a single-record post.
        req.Timeout = 120000
        Using st As Stream = req.GetRequestStream()
            st.Write(datos, 0, datos.Length)
        End Using
        Using resp As WebResponse = req.GetResponse()
            Using sr As New StreamReader(resp.GetResponseStream())
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Deserializes with no length cap, because pull replies can carry many base64 photos and the
    ''' default limit would throw.
    ''' </summary>
    Private Function Deserializar(Of T)(json As String) As T
        ' A new serializer is built per call, so no state is shared between calls.
        Dim ser As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Return ser.Deserialize(Of T)(json)
    End Function

    ''' <summary>
    ''' Turns Nothing into DBNull for parameters. A Nullable without a value boxes to Nothing in VB,
    ''' so an empty Integer? also becomes DBNull while 0 stays 0.
    ''' </summary>
    Private Function NullOr(v As Object) As Object
        If v IsNot Nothing Then
            Return v
        End If
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Both Nothing and a zero-length string become DBNull. A string made only of spaces is passed
    ''' through as it is.
    ''' </summary>
    Private Function NullOrStr(v As String) As Object
        If Not String.IsNullOrEmpty(v) Then
            Return v
        End If
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Lets every method take an optional logger. A Nothing logger makes all progress messages
    ''' no-ops.
    ''' </summary>
    Private Sub LogMsg(log As Action(Of String), msg As String)
        If log IsNot Nothing Then
            log.Invoke(msg)
        End If
    End Sub

    ''' <summary>Registra un mensaje de error en la bitácora de sync del receptor.</summary>
    Private Sub LogErrorPush(operacion As String, entidad As String, detalle As String)
        ' A failure while recording the error is swallowed, so the push methods never throw from
        ' their own error handler.
        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Dim idBitacora As Long = EmpresaConfiguracion.RegistrarSyncBitacora(cn, operacion)
                EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, 0, "ERROR", entidad & " — " & detalle)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds origen_registro (default RELOJ) and id_cliente_movil with its unique key to checadas
    ''' when missing. Each check reads INFORMATION_SCHEMA first, so repeated calls change nothing,
    ''' and the optional transaction is passed to every command.
    ''' </summary>
    Public Sub AsegurarOrigenChecadas(cn As MySql.Data.MySqlClient.MySqlConnection,
                                      Optional tx As MySql.Data.MySqlClient.MySqlTransaction = Nothing)
        Dim tieneCol As Integer
        ' The lookup is limited to DATABASE(), so a checadas table in another schema of the server
        ' does not count.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS " &
            "WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='checadas' AND COLUMN_NAME='origen_registro'", cn, tx)
            tieneCol = CInt(cmd.ExecuteScalar())
        End Using
        ' Existing rows take the RELOJ default when the column is added, which is also how
        ' LeerChecadasDesde labels NULLs.
        If tieneCol = 0 Then
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "ALTER TABLE checadas ADD COLUMN origen_registro VARCHAR(10) NOT NULL DEFAULT 'RELOJ'", cn, tx)
                cmd.ExecuteNonQuery()
            End Using
        End If

        ' Column and unique key are added together only when the column is missing, so a table
        ' that already has the column is left as it is.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS " &
            "WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='checadas' AND COLUMN_NAME='id_cliente_movil'", cn, tx)
            If CInt(cmd.ExecuteScalar()) = 0 Then
                Using cmd2 As New MySql.Data.MySqlClient.MySqlCommand(
                    "ALTER TABLE checadas ADD COLUMN id_cliente_movil CHAR(32) NULL", cn, tx)
                    cmd2.ExecuteNonQuery()
                End Using
                ' MySQL unique indexes accept many NULLs, so reloj and ADMS rows without a client
                ' id do not collide; only repeated phone ids are rejected.
                Using cmd3 As New MySql.Data.MySqlClient.MySqlCommand(
                    "ALTER TABLE checadas ADD UNIQUE KEY uq_checadas_cliente_movil(id_cliente_movil)", cn, tx)
                    cmd3.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Called before checadas_moviles is used in PullChecadas.
    ''' </summary>
    Private Sub AsegurarTablaChecadas(cn As MySql.Data.MySqlClient.MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "checadas_moviles")
    End Sub

    Private Sub AsegurarTablaPrealtas(cn As MySql.Data.MySqlClient.MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "empleados_moviles_prealtas")
    End Sub

    ''' <summary>
    ''' Posts the whole local branch catalog as {"sucursales":[...]}. It returns quietly when mobile
    ''' is off, config is missing or there are no branches, and any error is only logged.
    ''' </summary>
    Public Sub PushSucursalesVps(Optional log As Action(Of String) = Nothing)
        If Not EmpresaConfiguracion.MovilHabilitado() Then Return
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then Return
        Try
            Dim lista As New List(Of SucursalPushDto)()
            Dim json As String
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' A NULL activo is read as 1, so such a branch is sent as active.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id, nombre, IFNULL(activo,1) AS activo FROM sucursales ORDER BY id", cn)
                    Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                        While rd.Read()
                            lista.Add(New SucursalPushDto With {
                                .id = Convert.ToInt32(rd("id")),
                                .nombre = rd("nombre").ToString(),
                                .activo = Convert.ToInt32(rd("activo")) = 1})
                        End While
                    End Using
                End Using
            End Using
            ' An empty catalog is not posted at all.
            If lista.Count = 0 Then
                Return
            End If
            Dim ser As New JavaScriptSerializer()
            ' The anonymous type gives the payload its top-level sucursales key.
            json = ser.Serialize(New With {.sucursales = lista})
            LlamarApiPost(url & "/api/sync/sucursales", clave, json)
            LogMsg(log, "Sucursales en VPS: " & CStr(lista.Count) & " actualizadas.")
        Catch ex As Exception
            LogMsg(log, "Aviso: sucursales no sincronizadas — " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uploads employees whose id is above the "empleados" watermark, in batches of 30, and returns
    ''' how many posts succeeded. Only ids above the watermark are sent, so later edits to an
    ''' employee already sent are not picked up here.
    ''' </summary>
    Public Function PushEmpleadosPendientes(Optional log As Action(Of String) = Nothing) As Integer
        If Not EmpresaConfiguracion.MovilHabilitado() Then
            Return 0
        End If
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            Return 0
        End If
        Dim enviados As Integer = 0
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            ' Makes sure the watermark table exists before it is read.
            AsegurarTablaWatermark(cn)
            ' Zero when no watermark row exists yet, so the first run starts from the lowest id.
            Dim desde As Long = ObtenerWatermark(cn, "empleados")
            Try
                Dim ser As New JavaScriptSerializer()
                ser.MaxJsonLength = Integer.MaxValue
                Dim lote As List(Of EmpleadoPushDto)
                ' Each pass reads the next 30 rows above desde. A full batch starts another pass,
                ' and a short batch ends the loop after it is sent.
                Do
                    lote = New List(Of EmpleadoPushDto)()
                    Dim maxId As Long
                    Dim ultimo As Long
                    ' The IFNULL defaults here send NULL activo or checa as true and NULL
                    ' checa_movil as false, the same as PushEmpleadoVps.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "SELECT id, nombre, apellido, numero_empleado, id_sucursal, IFNULL(activo,1) AS activo, IFNULL(checa,1) AS checa, IFNULL(checa_movil,0) AS checa_movil, foto, hora_entrada, hora_salida, IFNULL(dia_descanso,0) AS dia_descanso FROM empleadosreal WHERE id > @desde ORDER BY id LIMIT @lim", cn)
                        cmd.Parameters.AddWithValue("@desde", desde)
                        ' Batch size 30. The Loop While test compares against the same number to
                        ' decide whether more rows may follow.
                        cmd.Parameters.AddWithValue("@lim", 30)
                        Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                            While rd.Read()
                                lote.Add(New EmpleadoPushDto With {
                                    .id = Convert.ToInt32(rd("id")),
                                    .nombre = rd("nombre").ToString(),
                                    .apellido = If(IsDBNull(rd("apellido")), Nothing, rd("apellido").ToString()),
                                    .numeroEmpleado = rd("numero_empleado").ToString(),
                                    .idSucursal = Convert.ToInt32(rd("id_sucursal")),
                                    .activo = Convert.ToBoolean(rd("activo")),
                                    .checa = Convert.ToBoolean(rd("checa")),
                                    .checaMovil = Convert.ToBoolean(rd("checa_movil")),
                                    .fotoBase64 = If(IsDBNull(rd("foto")), Nothing, Convert.ToBase64String(DirectCast(rd("foto"), Byte()))),
                                    .horaEntrada = If(IsDBNull(rd("hora_entrada")), Nothing, rd("hora_entrada").ToString()),
                                    .horaSalida = If(IsDBNull(rd("hora_salida")), Nothing, rd("hora_salida").ToString()),
                                    .diaDescanso = Convert.ToInt32(rd("dia_descanso"))})
                            End While
                        End Using
                    End Using
                    ' No rows above the watermark means everything was already sent.
                    If lote.Count = 0 Then Exit Do
                    ' Used only for the progress message.
                    maxId = lote.Max(Function(x) CLng(x.id))
                    LogMsg(log, "Subiendo empleados al VPS (id " & CStr(desde + 1L) & " al " & CStr(maxId) & ")…")
                    ' Example: desde 100 and a batch of 101 to 130 where the post for 115 fails
                    ' give ultimo 114. The watermark is saved as 114, the loop stops, and the next
                    ' run starts again at 115.
                    ultimo = desde
                    Dim enviadosLote As Integer = 0
                    Dim huboFallo As Boolean = False
                    For Each emp As EmpleadoPushDto In lote
                        ' A failed post is logged and the loop continues; ultimo only moves on
                        ' successful posts that come before any failure in the batch.
                        Try
                            LlamarApiPost(url & "/api/sync/empleado", clave, ser.Serialize(emp))
                            enviados += 1
                            enviadosLote += 1
                            ' In that example enviadosLote still counts the posts after 115 that
                            ' succeeded, so they are added to total_enviados even though they are
                            ' sent again later.
                            If Not huboFallo Then ultimo = emp.id
                        Catch ex As Exception
                            huboFallo = True
                            LogMsg(log, "Aviso: empleado id " & CStr(emp.id) & " — " & ex.Message)
                        End Try
                    Next
                    ' If nothing in the batch was accepted, or a post failed, stop. Otherwise the
                    ' same batch would be read again forever.
                    If ultimo > desde Then
                        ' The watermark is stored after each batch, so progress already made
                        ' survives a later failure in the same run.
                        GuardarWatermark(cn, "empleados", ultimo, enviadosLote)
                        desde = ultimo
                        If huboFallo Then Exit Do
                    Else
                        Exit Do
                    End If
                Loop While lote.Count >= 30
            Catch ex As Exception
                LogMsg(log, "Error en push empleados: " & ex.Message)
            End Try
        End Using
        If enviados > 0 Then
            LogMsg(log, "Empleados nuevos en VPS: " & CStr(enviados) & ".")
        End If
        Return enviados
    End Function

    ''' <summary>
    ''' Uploads local checadas above the "checadas" watermark in batches of 200. The VPS's ultimoId
    ''' becomes the new watermark, and errors go into the result instead of being thrown.
    ''' </summary>
    Public Function PushChecadasReloj(Optional log As Action(Of String) = Nothing) As ResultadoSync
        Dim res As New ResultadoSync()
        If Not EmpresaConfiguracion.MovilHabilitado() Then
            Return res
        End If
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            res.Errores.Add("VPS no configurado.")
            Return res
        End If
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            ' The SELECT reads origen_registro, so the column is created first on databases that
            ' lack it.
            AsegurarOrigenChecadas(cn, Nothing)
            AsegurarTablaWatermark(cn)
            ' Example: watermark 500 reads ids 501 to 700. If the VPS answers ultimoId 700, the
            ' next batch starts at 701.
            Dim desde As Long = ObtenerWatermark(cn, "checadas")
            Dim idBitacora As Long = EmpresaConfiguracion.RegistrarSyncBitacora(cn, "PUSH_CHECADAS_RELOJ")
            Dim total As Integer = 0
            Try
                Dim lote As List(Of CheckadaRelojPushDto)
                Do
                    ' Every origin is read, so mobile and ADMS rows are sent along with reloj
                    ' rows, each labelled by origenRegistro.
                    lote = LeerChecadasDesde(cn, desde, 200)
                    If lote.Count = 0 Then Exit Do
                    LogMsg(log, "Enviando " & CStr(lote.Count) & " checadas al VPS (desde id " & CStr(desde + 1L) & ")…")
                    Dim ser As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
                    ' Wrapped as {"registros":[...]} for the checadas-reloj endpoint.
                    Dim json As String = ser.Serialize(New With {.registros = lote})
                    Dim resp As PushChecadasRelojRespuestaDto = Deserializar(Of PushChecadasRelojRespuestaDto)(
                        LlamarApiPostConRespuesta(url & "/api/sync/checadas-reloj", clave, json))
                    ' The watermark moves only when the VPS reports progress, and total grows by
                    ' what it says it accepted.
                    If resp.ultimoId > desde Then
                        GuardarWatermark(cn, "checadas", resp.ultimoId, resp.aceptados)
                        desde = resp.ultimoId
                        total += resp.aceptados
                        res.CheckadasNuevas += resp.aceptados
                    Else
                        ' An answer that does not pass the current watermark ends the loop, so the
                        ' same batch is not posted again and again.
                        Exit Do
                    End If
                Loop While lote.Count >= 200
                ' The log entry records the accepted total. An exception in any batch closes it as
                ' ERROR while keeping the watermark of batches already done.
                EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, total, "OK", Nothing)
                If total > 0 Then
                    LogMsg(log, "Push reloj: " & CStr(total) & " checadas nuevas en el VPS.")
                Else
                    LogMsg(log, "Push reloj: sin checadas nuevas.")
                End If
            Catch ex As Exception
                res.Errores.Add("Push checadas reloj: " & ex.Message)
                EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, total, "ERROR", ex.Message)
            End Try
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Reads up to limite checadas with id above desdeId in ascending order, joining reloj and
    ''' branch names. Rows missing a reloj or branch get empty names.
    ''' </summary>
    Private Function LeerChecadasDesde(cn As MySql.Data.MySqlClient.MySqlConnection, desdeId As Long, limite As Integer) As List(Of CheckadaRelojPushDto)
        Dim lista As New List(Of CheckadaRelojPushDto)()
        ' The ORDER BY on c.id is what makes the last id of a batch the right watermark candidate.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT c.id, c.id_empleado, c.numero_checada, c.fecha_hora, IFNULL(c.tipo_marca,0) AS tipo_marca, c.id_reloj, IFNULL(r.nombre,'') AS nombre_reloj, c.id_sucursal_reloj, IFNULL(s.nombre,'') AS nombre_sucursal, IFNULL(c.origen_registro,'RELOJ') AS origen_registro FROM checadas c LEFT JOIN relojes r ON r.id = c.id_reloj LEFT JOIN sucursales s ON s.id = c.id_sucursal_reloj WHERE c.id > @desde ORDER BY c.id ASC LIMIT @limite", cn)
            cmd.Parameters.AddWithValue("@desde", desdeId)
            cmd.Parameters.AddWithValue("@limite", limite)
            Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    ' NULL ids become 0 and the date becomes a local text with no offset.
                    lista.Add(New CheckadaRelojPushDto With {
                        .id = Convert.ToInt64(rd("id")),
                        .idEmpleado = If(IsDBNull(rd("id_empleado")), 0, Convert.ToInt32(rd("id_empleado"))),
                        .numeroCecada = If(IsDBNull(rd("numero_checada")), 0, Convert.ToInt32(rd("numero_checada"))),
                        .fechaHora = Convert.ToDateTime(rd("fecha_hora")).ToString("yyyy-MM-ddTHH:mm:ss"),
                        .tipoMarca = Convert.ToInt32(rd("tipo_marca")),
                        .idReloj = If(IsDBNull(rd("id_reloj")), 0, Convert.ToInt32(rd("id_reloj"))),
                        .nombreReloj = rd("nombre_reloj").ToString(),
                        .idSucursal = If(IsDBNull(rd("id_sucursal_reloj")), 0, Convert.ToInt32(rd("id_sucursal_reloj"))),
                        .nombreSucursal = rd("nombre_sucursal").ToString(),
                        .origenRegistro = rd("origen_registro").ToString()})
                End While
            End Using
        End Using
        Return lista
    End Function

    Private Sub AsegurarTablaWatermark(cn As MySql.Data.MySqlClient.MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "sync_push_watermark")
    End Sub

    ''' <summary>
    ''' Returns the last id sent for a feed, or 0 when the row is missing or NULL.
    ''' </summary>
    Private Function ObtenerWatermark(cn As MySql.Data.MySqlClient.MySqlConnection, tabla As String) As Long
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT IFNULL(ultimo_id,0) FROM sync_push_watermark WHERE tabla=@t LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            Dim o As Object = cmd.ExecuteScalar()
            ' Nothing (no row) and DBNull (NULL value) both read as 0.
            Return If(o Is Nothing OrElse IsDBNull(o), 0L, Convert.ToInt64(o))
        End Using
    End Function

    ''' <summary>
    ''' Upserts the watermark of a feed. ultimo_id is overwritten, total_enviados accumulates across
    ''' runs, and ultima_sync records the server time.
    ''' </summary>
    Private Sub GuardarWatermark(cn As MySql.Data.MySqlClient.MySqlConnection, tabla As String, ultimoId As Long, enviados As Integer)
        ' Relies on a unique key on tabla for the ON DUPLICATE KEY branch, and keeps one row per
        ' feed name.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "INSERT INTO sync_push_watermark(tabla,ultimo_id,total_enviados,ultima_sync) VALUES(@t,@id,@tot,NOW()) ON DUPLICATE KEY UPDATE ultimo_id=@id, total_enviados=total_enviados+@tot, ultima_sync=NOW()", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@id", ultimoId)
            cmd.Parameters.AddWithValue("@tot", enviados)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Downloads ADMS device punches from the ultima_pull_adms bookmark and inserts the new ones
    ''' through InsertarRegistrosAdms. Failures are returned in Errores, not thrown.
    ''' </summary>
    Public Function PullChecadasAdms(Optional log As Action(Of String) = Nothing) As ResultadoSync
        Dim res As New ResultadoSync()
        If Not EmpresaConfiguracion.MovilHabilitado() Then
            Return res
        End If
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            res.Errores.Add("VPS no configurado.")
            Return res
        End If
        Try
            ' The bookmark is read before the connection opens, and the server uses it as the
            ' start of the window.
            Dim desde As DateTime = EmpresaConfiguracion.ObtenerUltimoPull("ultima_pull_adms")
            LogMsg(log, "Descargando checadas ADMS desde " & desde.ToString("o") & "…")
            Dim resp As CheckadaAdmsRespuestaDto = Deserializar(Of CheckadaAdmsRespuestaDto)(
                LlamarApi(url & "/api/sync/checadas-adms?desde=" & Uri.EscapeDataString(desde.ToString("o")), clave))
            LogMsg(log, "ADMS recibidas: " & CStr(resp.total) & " registros.")
            ' An empty answer still moves the bookmark to hasta, so the next call does not ask for
            ' the same empty window.
            If resp.registros.Count = 0 Then
                EmpresaConfiguracion.GuardarUltimoPull("ultima_pull_adms", resp.hasta)
                Return res
            End If
            Dim nuevas As Integer = 0
            Dim pendientes As Integer = 0
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Dim idBitacora As Long = EmpresaConfiguracion.RegistrarSyncBitacora(cn, "PULL_ADMS")
                Try
                    ' Runs on one connection with a log entry. The bookmark only moves when the
                    ' inserts finish without throwing.
                    nuevas = InsertarRegistrosAdms(cn, resp.registros, pendientes)
                    EmpresaConfiguracion.GuardarUltimoPull("ultima_pull_adms", resp.hasta)
                    EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, nuevas, "OK", Nothing)
                    res.CheckadasNuevas = nuevas
                    res.CheckadasPendientesHomologar = pendientes
                Catch ex As Exception
                    EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, nuevas, "ERROR", ex.Message)
                    Throw
                End Try
            End Using
            LogMsg(log, "ADMS nuevas en checadas: " & CStr(nuevas) & If(pendientes > 0, " (" & CStr(pendientes) & " pendientes de homologar).", "."))
        Catch ex As Exception
            res.Errores.Add("ADMS: " & ex.Message)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Fills checadas.id_empleado where it is NULL. The first pass goes through the empleadosch
    ''' link of the same reloj and PIN. With no idCh, a second pass matches the punch number
    ''' directly against active-checking employee numbers.
    ''' </summary>
    Public Sub BackfillChecadasIdEmpleado(cn As MySql.Data.MySqlClient.MySqlConnection, Optional idCh As Integer? = Nothing)
        ' Both sides are trimmed text, so PIN 27 matches an empleadosch number stored as "27".
        ' Example: reloj 3, PIN 27, linked to employee 9, sets id_empleado 9.
        Dim sql As String = "UPDATE checadas c INNER JOIN empleadosch ech ON ech.id_reloj_origen = c.id_reloj AND TRIM(ech.numero_checada) = TRIM(CAST(c.numero_checada AS CHAR)) SET c.id_empleado = ech.id_empleado_real WHERE c.id_empleado IS NULL AND ech.id_empleado_real IS NOT NULL"
        If idCh.HasValue Then
            sql &= " AND ech.id = @idCh"
        End If
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, cn)
            If idCh.HasValue Then
                cmd.Parameters.AddWithValue("@idCh", idCh.Value)
            End If
            cmd.ExecuteNonQuery()
        End Using
        ' The direct-number pass runs only for a full backfill, never when a single empleadosch id
        ' is given.
        If Not idCh.HasValue Then
            ' Employees with a blank number or with checa set to 0 are left out of the direct
            ' match.
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "UPDATE checadas c INNER JOIN empleadosreal er ON TRIM(er.numero_empleado) = TRIM(CAST(c.numero_checada AS CHAR)) SET c.id_empleado = er.id WHERE c.id_empleado IS NULL " &
                "  AND er.numero_empleado IS NOT NULL AND TRIM(er.numero_empleado) <> '' " &
                "  AND IFNULL(er.checa, 1) = 1", cn)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Links every unassigned punch with a numeric PIN to one employee. It creates or updates the
    ''' empleadosch link on each reloj where such punches exist, then assigns them, returning the
    ''' number of checadas updated; invalid input returns 0.
    ''' </summary>
    Public Function AdoptarChecadasPorNumero(cn As MySql.Data.MySqlClient.MySqlConnection, idEmpleadoReal As Integer, numeroEmpleado As String) As Integer
        If idEmpleadoReal <= 0 Then
            Return 0
        End If
        If String.IsNullOrWhiteSpace(numeroEmpleado) Then
            Return 0
        End If
        ' The number must parse as an Integer. For example "0042" becomes PIN 42 and matches
        ' numero_checada 42, while "A42" returns 0 without any change.
        Dim pin As Integer
        If Not Integer.TryParse(numeroEmpleado.Trim(), pin) Then
            Return 0
        End If
        ' Only relojes that actually hold unassigned punches with this PIN get a link created or
        ' updated.
        Dim relojes As New List(Of Integer)()
        Dim afectadas As Integer
        ' Rows with a NULL id_reloj are excluded here, so no link is made for them, though the
        ' final UPDATE still assigns them.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT DISTINCT id_reloj FROM checadas WHERE id_empleado IS NULL AND numero_checada = @pin AND id_reloj IS NOT NULL", cn)
            cmd.Parameters.AddWithValue("@pin", pin)
            Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    relojes.Add(Convert.ToInt32(rd(0)))
                End While
            End Using
        End Using
        ' Each reloj gets exactly one outcome: the link is updated when it exists or created when
        ' it does not.
        For Each idReloj As Integer In relojes
            Dim existe As Boolean
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "SELECT COUNT(*) FROM empleadosch WHERE id_reloj_origen=@rel AND numero_checada=@pin", cn)
                cmd.Parameters.AddWithValue("@rel", idReloj)
                cmd.Parameters.AddWithValue("@pin", pin)
                existe = Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
            ' The UPDATE skips rows already pointing to this employee, and replaces a link to a
            ' different employee.
            If existe Then
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "UPDATE empleadosch SET id_empleado_real=@emp WHERE id_reloj_origen=@rel AND numero_checada=@pin AND IFNULL(id_empleado_real,0) <> @emp", cn)
                    cmd.Parameters.AddWithValue("@emp", idEmpleadoReal)
                    cmd.Parameters.AddWithValue("@rel", idReloj)
                    cmd.Parameters.AddWithValue("@pin", pin)
                    cmd.ExecuteNonQuery()
                End Using
            Else
                ' A new link copies name and branch from the employee row. If that employee id
                ' does not exist, the SELECT yields nothing and no link is created.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "INSERT INTO empleadosch (numero_checada, nombre, id_sucursal, activo, id_reloj_origen, id_empleado_real, fecha_sync) SELECT @pin, TRIM(CONCAT(IFNULL(nombre,''),' ',IFNULL(apellido,''))), id_sucursal, 1, @rel, @emp, NOW() FROM empleadosreal WHERE id=@emp", cn)
                    cmd.Parameters.AddWithValue("@pin", pin)
                    cmd.Parameters.AddWithValue("@rel", idReloj)
                    cmd.Parameters.AddWithValue("@emp", idEmpleadoReal)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
        ' Assigns across all relojes, not just those looped above, and only where id_empleado is
        ' still NULL.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "UPDATE checadas SET id_empleado=@emp WHERE id_empleado IS NULL AND numero_checada = @pin", cn)
            cmd.Parameters.AddWithValue("@emp", idEmpleadoReal)
            cmd.Parameters.AddWithValue("@pin", pin)
            afectadas = cmd.ExecuteNonQuery()
        End Using
        Return afectadas
    End Function

    ''' <summary>
    ''' Links every empleadosch row to the employee whose numero_empleado equals the PIN text, then
    ''' backfills checadas. Returns how many links were set or changed.
    ''' </summary>
    Public Function HomologarEmpleadosChPorNumero(cn As MySql.Data.MySqlClient.MySqlConnection, Optional log As Action(Of String) = Nothing) As Integer
        ' The comparison is exact, with no TRIM: PIN 42 matches numero_empleado "42" but not "042"
        ' or " 42". A link pointing to a different employee is overwritten.
        Dim sql As String = "UPDATE empleadosch ech INNER JOIN empleadosreal er ON er.numero_empleado = CAST(ech.numero_checada AS CHAR) SET ech.id_empleado_real = er.id WHERE er.numero_empleado IS NOT NULL AND er.numero_empleado <> '' " &
                            "  AND (ech.id_empleado_real IS NULL OR ech.id_empleado_real <> er.id)"
        Dim homologados As Integer
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, cn)
            homologados = cmd.ExecuteNonQuery()
        End Using
        ' The full backfill also runs when no link changed, so punches whose link already existed
        ' still get their employee.
        BackfillChecadasIdEmpleado(cn, Nothing)
        If homologados > 0 Then
            LogMsg(log, "Homologados por número: " & homologados.ToString() & " empleado(s) del checador.")
        End If
        Return homologados
    End Function

    ''' <summary>
    ''' Branch of a reloj. Both a missing reloj and a NULL branch give 0, which callers treat as "no
    ''' branch".
    ''' </summary>
    Private Function ObtenerSucursalRelojLocal(cn As MySql.Data.MySqlClient.MySqlConnection, idReloj As Integer) As Integer
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT IFNULL(id_sucursal,0) FROM relojes WHERE id=@id LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@id", idReloj)
            Dim o As Object = cmd.ExecuteScalar()
            Return If(o IsNot Nothing AndAlso Not IsDBNull(o), Convert.ToInt32(o), 0)
        End Using
    End Function

    ''' <summary>
    ''' Returns the employee linked to a PIN on a reloj as a boxed Integer, or Nothing when there is
    ''' no link or the link has no employee. Callers test for Nothing, not DBNull.
    ''' </summary>
    Private Function ObtenerIdEmpleadoLocalPorPin(cn As MySql.Data.MySqlClient.MySqlConnection, pin As String, idReloj As Integer) As Object
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT id_empleado_real FROM empleadosch WHERE TRIM(numero_checada)=TRIM(@pin) AND id_reloj_origen=@rel LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@pin", pin)
            cmd.Parameters.AddWithValue("@rel", idReloj)
            Dim o As Object = cmd.ExecuteScalar()
            If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                Return Convert.ToInt32(o)
            End If
            ' Nothing is returned, not DBNull, so InsertarRegistrosAdms can choose the INSERT form
            ' without an employee column.
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' Makes sure an empleadosch row exists for a PIN on a reloj, creating a placeholder named
    ''' 'Checador Online' with no employee. Homologation by number can later link that placeholder.
    ''' </summary>
    Private Sub AsegurarEmpleadoChPorPin(cn As MySql.Data.MySqlClient.MySqlConnection, pin As String, idReloj As Integer, idSucursal As Integer)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT COUNT(*) FROM empleadosch WHERE TRIM(numero_checada)=TRIM(@pin) AND id_reloj_origen=@rel", cn)
            cmd.Parameters.AddWithValue("@pin", pin)
            cmd.Parameters.AddWithValue("@rel", idReloj)
            If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                Return
            End If
        End Using
        ' The placeholder takes the reloj's branch, which is 0 when the reloj has none.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "INSERT INTO empleadosch (numero_checada, nombre, id_sucursal, activo, id_reloj_origen, fecha_sync) VALUES (@pin, 'Checador Online', @suc, 1, @rel, NOW())", cn)
            cmd.Parameters.AddWithValue("@pin", pin)
            cmd.Parameters.AddWithValue("@suc", idSucursal)
            cmd.Parameters.AddWithValue("@rel", idReloj)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Inserts downloaded ADMS punches for known active ADMS relojes, skipping duplicates, and
    ''' returns rows inserted. Through the ByRef parameter it also reports punches left without an
    ''' employee, then recalculates branch openings over the affected dates.
    ''' </summary>
    Private Function InsertarRegistrosAdms(cn As MySql.Data.MySqlClient.MySqlConnection, registros As List(Of CheckadaAdmsDto), ByRef pendientesHomologar As Integer) As Integer
        Dim insertadas As Integer = 0
        pendientesHomologar = 0
        ' Serial to reloj id, ignoring case. Only active relojes with usa_adms and a serial are
        ' loaded, so punches from other devices are skipped.
        Dim relojes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT TRIM(serial), id FROM relojes WHERE activo=1 AND IFNULL(usa_adms,0)=1 AND IFNULL(serial,'')<>''", cn)
            Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    Dim sn As String = rd.GetString(0)
                    If sn.Length > 0 Then
                        relojes(sn) = Convert.ToInt32(rd(1))
                    End If
                End While
            End Using
        End Using
        ' Makes sure origen_registro exists, since every insert below writes 'ADMS' into it.
        AsegurarOrigenChecadas(cn, Nothing)
        For Each reg As CheckadaAdmsDto In registros
            ' An unknown or inactive serial is skipped without counting as pending.
            If Not relojes.ContainsKey(reg.sn) Then Continue For
            Dim idReloj As Integer = relojes(reg.sn)
            Dim idSuc As Integer = ObtenerSucursalRelojLocal(cn, idReloj)
            ' A blank PIN can never be linked, so it counts as pending and nothing is inserted.
            If String.IsNullOrWhiteSpace(reg.pin) Then
                pendientesHomologar += 1
                Continue For
            End If
            ' The placeholder is created before the lookup, so the device's PIN is always on
            ' record for later homologation.
            AsegurarEmpleadoChPorPin(cn, reg.pin, idReloj, idSuc)
            Dim idEmp As Object = ObtenerIdEmpleadoLocalPorPin(cn, reg.pin, idReloj)
            Dim fechaHora As DateTime
            ' A date that does not parse under the current culture is skipped without counting.
            If Not DateTime.TryParse(reg.fechaHora, fechaHora) Then Continue For
            Dim pin As Integer
            ' A non-numeric PIN is stored as 0 in numero_checada, while the placeholder above
            ' keeps the original text.
            If Not Integer.TryParse(reg.pin, pin) Then
                pin = 0
            End If
            ' Duplicates are detected by PIN, time, reloj and mark type, so the same download
            ' applied twice, or a range recheck, inserts nothing new.
            Dim existe As Boolean
            Dim sql As String
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "SELECT COUNT(*) FROM checadas WHERE numero_checada=@pin AND fecha_hora=@fh AND id_reloj=@rel AND IFNULL(tipo_marca,0)=@tipo LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@pin", pin)
                cmd.Parameters.AddWithValue("@fh", fechaHora)
                cmd.Parameters.AddWithValue("@rel", idReloj)
                cmd.Parameters.AddWithValue("@tipo", reg.tipoMarca)
                existe = Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
            ' An existing punch is skipped and changes neither count.
            If existe Then Continue For
            ' Without an employee the column is left out of the INSERT, so id_empleado stays NULL
            ' for the backfill to fill later.
            If idEmp Is Nothing Then
                sql = "INSERT INTO checadas (numero_checada, fecha_hora, tipo_marca, id_reloj, id_sucursal_reloj, es_excepcion, fecha_descarga, origen_registro) VALUES (@pin, @fh, @tipo, @rel, @suc, @exc, NOW(), 'ADMS')"
            Else
                sql = "INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, tipo_marca, id_reloj, id_sucursal_reloj, es_excepcion, fecha_descarga, origen_registro) VALUES (@pin, @emp, @fh, @tipo, @rel, @suc, @exc, NOW(), 'ADMS')"
            End If
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, cn)
                ' A reloj without a branch passes DBNull, which gives flag 0; an unknown employee
                ' gives 0 as well.
                cmd.Parameters.AddWithValue("@exc", EsChecadaDeOtraSucursal(cn, idEmp, If(idSuc = 0, DBNull.Value, CObj(idSuc))))
                cmd.Parameters.AddWithValue("@pin", pin)
                If idEmp IsNot Nothing Then
                    cmd.Parameters.AddWithValue("@emp", idEmp)
                End If
                cmd.Parameters.AddWithValue("@fh", fechaHora)
                cmd.Parameters.AddWithValue("@tipo", reg.tipoMarca)
                cmd.Parameters.AddWithValue("@rel", idReloj)
                cmd.Parameters.AddWithValue("@suc", If(idSuc = 0, DBNull.Value, CObj(idSuc)))
                Dim filas As Integer = cmd.ExecuteNonQuery()
                insertadas += filas
                ' Only rows actually inserted without an employee count as pending.
                If idEmp Is Nothing Then
                    pendientesHomologar += filas
                End If
            End Using
        Next
        ' Openings are recalculated only when something was inserted.
        If insertadas > 0 Then
            ' The range comes from every record with a parsable date, including ones skipped
            ' above. Example: records on the 3rd and the 6th recalculate from the 3rd through the
            ' 6th.
            Dim fechas As List(Of DateTime) = registros.
                Where(Function(r) DateTime.TryParse(r.fechaHora, Nothing)).
                Select(Function(r) DateTime.Parse(r.fechaHora).Date).
                ToList()
            If fechas.Count > 0 Then
                AperturasSucursalService.RecalcularAperturas(cn, fechas.Min(), fechas.Max(), True)
            End If
        End If
        Return insertadas
    End Function

    ''' <summary>
    ''' Returns the trimmed serial of a reloj. A missing reloj and a NULL serial both give the empty
    ''' string, which callers reject.
    ''' </summary>
    Private Function ObtenerSerialReloj(cn As MySql.Data.MySqlClient.MySqlConnection, idReloj As Integer) As String
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT TRIM(IFNULL(serial,'')) FROM relojes WHERE id=@id LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@id", idReloj)
            Dim o As Object = cmd.ExecuteScalar()
            Return If(o IsNot Nothing AndAlso Not IsDBNull(o), o.ToString(), "")
        End Using
    End Function

    ''' <summary>
    ''' Compares the VPS count of one device's records in a range with the local count of ADMS
    ''' checadas for that reloj. Returns (equal, VPS count, local count).
    ''' </summary>
    Public Function VerificarSincroniaAdms(idReloj As Integer, desde As DateTime, hasta As DateTime) As (Boolean, Integer, Integer)
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            Throw New InvalidOperationException("VPS no configurado.")
        End If
        Dim totalVps As Integer
        Dim totalLocal As Integer
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            Dim sn As String = ObtenerSerialReloj(cn, idReloj)
            If sn = "" Then
                Throw New InvalidOperationException("Este reloj no tiene Serial (SN) capturado.")
            End If
            ' The serial is sent to the resumen endpoint with both limits in round-trip format.
            totalVps = Deserializar(Of ResumenAdmsDto)(
                LlamarApi(url & "/api/adms/resumen?sn=" & Uri.EscapeDataString(sn) &
                          "&desde=" & Uri.EscapeDataString(desde.ToString("o")) &
                          "&hasta=" & Uri.EscapeDataString(hasta.ToString("o")), clave)).totalRegistros
            ' BETWEEN includes both limits, and only rows with origen_registro ADMS for this reloj
            ' are counted.
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "SELECT COUNT(*) FROM checadas WHERE id_reloj=@rel AND origen_registro='ADMS' AND fecha_hora BETWEEN @desde AND @hasta", cn)
                cmd.Parameters.AddWithValue("@rel", idReloj)
                cmd.Parameters.AddWithValue("@desde", desde)
                cmd.Parameters.AddWithValue("@hasta", hasta)
                totalLocal = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
        ' Example: VPS 120 and local 118 returns (False, 120, 118), which tells the caller two
        ' punches are missing.
        Return (totalVps = totalLocal, totalVps, totalLocal)
    End Function

    ''' <summary>
    ''' Downloads one device's punches for a date range and inserts those missing locally. The ADMS
    ''' bookmark is left alone, so this can be run again over any window.
    ''' </summary>
    Public Function ReverificarChecadasAdms(idReloj As Integer, desde As DateTime, hasta As DateTime, Optional log As Action(Of String) = Nothing) As ResultadoSync
        Dim res As New ResultadoSync()
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            res.Errores.Add("VPS no configurado.")
            Return res
        End If
        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Dim sn As String = ObtenerSerialReloj(cn, idReloj)
                If sn = "" Then
                    res.Errores.Add("Este reloj no tiene Serial (SN) capturado.")
                    Return res
                End If
                LogMsg(log, "Re-verificando ADMS del " & desde.ToString("dd/MM/yyyy") & " al " & hasta.ToString("dd/MM/yyyy") & "…")
                Dim resp As CheckadaAdmsRespuestaDto = Deserializar(Of CheckadaAdmsRespuestaDto)(
                    LlamarApi(url & "/api/sync/checadas-adms/rango?sn=" & Uri.EscapeDataString(sn) &
                              "&desde=" & Uri.EscapeDataString(desde.ToString("o")) &
                              "&hasta=" & Uri.EscapeDataString(hasta.ToString("o")), clave))
                LogMsg(log, "Registros en el VPS para ese rango: " & CStr(resp.total) & ".")
                ' Logged under its own operation name, separate from the regular ADMS pull.
                Dim idBitacora As Long = EmpresaConfiguracion.RegistrarSyncBitacora(cn, "REVERIFICAR_ADMS")
                Try
                    Dim pendientes As Integer = 0
                    ' The same duplicate check as the regular pull applies, so only punches
                    ' missing locally are inserted.
                    Dim insertadas As Integer = InsertarRegistrosAdms(cn, resp.registros, pendientes)
                    EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, insertadas, "OK", Nothing)
                    res.CheckadasNuevas = insertadas
                    res.CheckadasPendientesHomologar = pendientes
                    LogMsg(log, "Insertadas " & CStr(insertadas) & " checada(s) que faltaban localmente" &
                           If(pendientes > 0, " (" & CStr(pendientes) & " pendientes de homologar).", "."))
                Catch ex As Exception
                    EmpresaConfiguracion.CerrarSyncBitacora(cn, idBitacora, 0, "ERROR", ex.Message)
                    Throw
                End Try
            End Using
        Catch ex As Exception
            res.Errores.Add("Re-verificar ADMS: " & ex.Message)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the employees enrolled on one device, taken from the ADMS feed. It throws when
    ''' config or the serial is missing.
    ''' </summary>
    Public Function PullEmpleadosAdms(idReloj As Integer) As List(Of EmpleadoAdmsDto)
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            Throw New InvalidOperationException("VPS no configurado.")
        End If
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            Dim sn As String = ObtenerSerialReloj(cn, idReloj)
            If sn = "" Then
                Throw New InvalidOperationException("Este reloj no tiene Serial (SN) capturado.")
            End If
            ' A fixed five-year window, sent as UTC, so nearly all enrollments come back
            ' regardless of any bookmark.
            Dim desde As DateTime = DateTime.UtcNow.AddYears(-5)
            ' The reply covers every device; only records whose sn equals this reloj's serial,
            ' ignoring case, are kept.
            Return Deserializar(Of EmpleadoAdmsRespuestaDto)(
                LlamarApi(url & "/api/sync/empleados-adms?desde=" & Uri.EscapeDataString(desde.ToString("o")), clave)).registros.
                Where(Function(r) String.Equals(r.sn, sn, StringComparison.OrdinalIgnoreCase)).
                ToList()
        End Using
    End Function

    ''' <summary>
    ''' Stores phone checador punches in the raw table checadas_celular_crudo from the
    ''' ultima_pull_celular bookmark. Resolved attendance arrives separately through
    ''' PullChecadasIntegradas.
    ''' </summary>
    Public Function PullChecadasCelular(Optional log As Action(Of String) = Nothing) As ResultadoSync
        Dim res As New ResultadoSync()
        If Not EmpresaConfiguracion.MovilHabilitado() Then
            Return res
        End If
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            res.Errores.Add("VPS no configurado.")
            Return res
        End If
        Try
            Dim desde As DateTime = EmpresaConfiguracion.ObtenerUltimoPull("ultima_pull_celular")
            LogMsg(log, "Descargando checadas de celular desde " & desde.ToString("o") & "…")
            Dim resp As CheckadaAdmsRespuestaDto = Deserializar(Of CheckadaAdmsRespuestaDto)(
                LlamarApi(url & "/api/sync/checadas-celular?desde=" & Uri.EscapeDataString(desde.ToString("o")), clave))
            LogMsg(log, "Celular recibidas: " & CStr(resp.total) & " registros.")
            ' An empty answer still advances the bookmark, as in the ADMS pull.
            If resp.registros Is Nothing OrElse resp.registros.Count = 0 Then
                EmpresaConfiguracion.GuardarUltimoPull("ultima_pull_celular", resp.hasta)
                Return res
            End If
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Makes sure the raw table exists before inserting.
                modEstructuraTablas.AsegurarTabla(cn, "checadas_celular_crudo")
                Dim nuevas As Integer = 0
                For Each reg As CheckadaAdmsDto In resp.registros
                    Dim fechaHora As DateTime
                    If Not DateTime.TryParse(reg.fechaHora, fechaHora) Then Continue For
                    Dim recibido As DateTime
                    Dim tieneRecibido As Boolean = DateTime.TryParse(reg.recibidoAt, recibido)
                    ' INSERT IGNORE lets the table's keys drop records already stored, which add 0
                    ' to the count.
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT IGNORE INTO checadas_celular_crudo (id_nube, sn, pin, fecha_hora, recibido_at) VALUES (@idNube, @sn, @pin, @fh, @rec)", cn)
                        cmd.Parameters.AddWithValue("@idNube", reg.id)
                        cmd.Parameters.AddWithValue("@sn", reg.sn)
                        cmd.Parameters.AddWithValue("@pin", NullOrStr(reg.pin))
                        cmd.Parameters.AddWithValue("@fh", fechaHora)
                        cmd.Parameters.AddWithValue("@rec", If(tieneRecibido, CObj(recibido), DBNull.Value))
                        nuevas += cmd.ExecuteNonQuery()
                    End Using
                Next
                res.CheckadasNuevas = nuevas
                LogMsg(log, "Celular (crudo) nuevas: " & nuevas.ToString() & ". La asistencia baja aparte, ya resuelta.")
            End Using
            ' The bookmark moves after the connection closes, and only when no exception was
            ' raised before this point.
            EmpresaConfiguracion.GuardarUltimoPull("ultima_pull_celular", resp.hasta)
        Catch ex As Exception
            res.Errores.Add(ex.Message)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' With a serial, returns the employees of that one checador in a single call. Without one, it
    ''' pages the photo feed 25 at a time from id 0. It throws only when config is missing.
    ''' </summary>
    Public Function PullEmpleadosCelular(Optional serialChecador As String = "") As List(Of EmpleadoCelularDto)
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            Throw New InvalidOperationException("VPS no configurado.")
        End If
        ' The per-checador call returns an empty list, never Nothing, when the reply has no
        ' records.
        If Not String.IsNullOrWhiteSpace(serialChecador) Then
            Dim resp As EmpleadoCelularRespuestaDto = Deserializar(Of EmpleadoCelularRespuestaDto)(
                LlamarApi(url & "/api/sync/empleados-checador?sn=" & Uri.EscapeDataString(serialChecador.Trim()), clave))
            If resp Is Nothing OrElse resp.registros Is Nothing Then
                Return New List(Of EmpleadoCelularDto)()
            End If
            Return resp.registros
        End If
        Dim todos As New List(Of EmpleadoCelularDto)()
        Dim desdeId As Integer = 0
        Dim pagina As Integer = 1
        ' Each page asks for records after desdeId, starting at 0.
        Do
            Dim resp As EmpleadoCelularRespuestaDto = Deserializar(Of EmpleadoCelularRespuestaDto)(
                LlamarApi(url & "/api/sync/empleados-fotos?limite=25&desdeId=" & desdeId.ToString(), clave))
            If resp Is Nothing OrElse resp.registros Is Nothing OrElse resp.registros.Count = 0 Then Exit Do
            todos.AddRange(resp.registros)
            ' Stops when the server says there is no more, or when ultimoId fails to advance, so a
            ' stuck server cannot make it ask for the same page forever. There is also a cap of
            ' 200 requests.
            If Not resp.hayMas OrElse resp.ultimoId <= desdeId Then Exit Do
            desdeId = resp.ultimoId
            pagina += 1
        Loop While pagina <= 200
        Return todos
    End Function

    ''' <summary>
    ''' Checks whether the device serial of a reloj appears in the VPS device list, comparing
    ''' without case. It throws when config or the serial is missing.
    ''' </summary>
    Public Function VerificarRegistroAdms(idReloj As Integer) As Boolean
        Dim url As String = ""
        Dim clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            Throw New InvalidOperationException("VPS no configurado.")
        End If
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            Dim sn As String = ObtenerSerialReloj(cn, idReloj)
            If sn = "" Then
                Throw New InvalidOperationException("Este reloj no tiene Serial (SN) capturado.")
            End If
            Dim json As String = LlamarApi(url & "/api/adms/dispositivos", clave)
            Dim ser As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
            ' The list is read as loose dictionaries. An entry without an sn key is ignored.
            Return ser.Deserialize(Of List(Of Dictionary(Of String, Object)))(json).
                Any(Function(d) d.ContainsKey("sn") AndAlso String.Equals(Convert.ToString(d("sn")), sn, StringComparison.OrdinalIgnoreCase))
        End Using
    End Function

    ''' <summary>
    ''' Asks the VPS to delete a user by login. Missing config returns silently, and failures are
    ''' only written to the sync log.
    ''' </summary>
    Public Sub EliminarUsuarioVps(loginUsuario As String)
        Dim url As String = "", clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then Return
        Try
            ' Body is {"login": value}, built from a dictionary so the key name is fixed.
            LlamarApiPost(url & "/api/sync/usuario/eliminar", clave, New JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {{"login", loginUsuario}}))
        Catch ex As Exception
            LogErrorPush("ELIMINAR_USUARIO", "login:" & loginUsuario, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the user with its permissions, branches and mobile role to the VPS, the way
    ''' PushEmpleadoVps sends an employee.
    ''' </summary>
    Public Sub PushUsuarioVps(loginUsuario As String, Optional log As Action(Of String) = Nothing)
        ' Does not check MovilHabilitado, only the VPS config. Missing config logs SIN_VPS and
        ' returns.
        Dim url As String = "", clave As String = ""
        If Not EmpresaConfiguracion.ObtenerConfigVps(url, clave) Then
            LogMsg(log, "SIN_VPS")
            Return
        End If
        Try
            Dim dto As New UsuarioPushDto()
            Dim idUsuario As Integer
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' IFNULL defaults send a NULL status or branch scope as 1 and NULL surnames as
                ' empty strings.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT id, usuario, password_hash, nombre, IFNULL(paterno,'') AS paterno, IFNULL(materno,'') AS materno, IFNULL(status,1) AS status, IFNULL(acceso_todas_sucursales,1) AS todas, actualizado_en FROM usuarios WHERE usuario=@u LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@u", loginUsuario)
                    Using rd = cmd.ExecuteReader()
                        ' An unknown login returns without posting or logging.
                        If Not rd.Read() Then Return
                        idUsuario = Convert.ToInt32(rd("id"))
                        dto.login = rd("usuario").ToString() : dto.passwordHash = rd("password_hash").ToString()
                        dto.nombre = rd("nombre").ToString() : dto.paterno = rd("paterno").ToString() : dto.materno = rd("materno").ToString()
                        dto.status = Convert.ToInt32(rd("status")) : dto.accesoTodasSucursales = Convert.ToInt32(rd("todas"))
                        ' Sent without an offset. PullUsuarios on the other side parses this kind
                        ' of text with the invariant culture to compare timestamps.
                        dto.actualizadoEn = Convert.ToDateTime(rd("actualizado_en")).ToString("yyyy-MM-ddTHH:mm:ss")
                    End Using
                End Using
                ' Every stored permission is sent with its puede_abrir flag, including those set
                ' to 0.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT f.nombre_formulario, p.puede_abrir FROM permisos p JOIN formularios f ON f.id = p.formulario_id WHERE p.usuario_id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", idUsuario)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            dto.permisos.Add(New PermisoSyncDto With {.formulario = rd.GetString(0), .puedeAbrir = Convert.ToInt32(rd(1)) = 1})
                        End While
                    End Using
                End Using
                ' Branch ids are sent as strings, unlike the pull side, which expects branch
                ' names.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT sucursal_id FROM usuario_sucursales WHERE usuario_id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", idUsuario)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read() : dto.sucursales.Add(rd(0).ToString()) : End While
                    End Using
                End Using
                ' Only the newest mobile row by id is sent. With none, movil stays Nothing and is
                ' serialized as null.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT m.activo, IFNULL(m.id_sucursal,''), IFNULL(e.numero_empleado,'') FROM movil_supervisores m LEFT JOIN empleadosreal e ON e.id = m.id_empleado_real WHERE m.usuario_id=@id ORDER BY m.id DESC LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@id", idUsuario)
                    Using rd = cmd.ExecuteReader()
                        If rd.Read() Then dto.movil = New MovilSyncDto With {.activo = Convert.ToInt32(rd(0)) = 1, .sucursal = rd(1).ToString(), .empleadoNumero = rd(2).ToString()}
                    End Using
                End Using
            End Using
            ' Posted in one call; any error goes to the Catch, which logs it and records a
            ' PUSH_USUARIO entry.
            LlamarApiPost(url & "/api/sync/usuario", clave, New JavaScriptSerializer().Serialize(dto))
            LogMsg(log, "Usuario " & loginUsuario & " sincronizado al VPS.")
        Catch ex As Exception
            LogMsg(log, "Error al sincronizar usuario " & loginUsuario & " — " & ex.Message)
            LogErrorPush("PUSH_USUARIO", "login:" & loginUsuario, ex.Message)
        End Try
    End Sub

End Module
