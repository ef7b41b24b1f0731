Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports zkemkeeper

Public Module modBuscarChecadoresRed

    Public Const PuertoZk As Integer = 4370
    Public Const TopeDirecciones As Integer = 2048

    ' Redes locales para sugerirle al usuario: una por cada interfaz activa
    ' de la computadora (cableada/inalambrica), ya convertida a su red
    ' (192.168.1.240 -> 192.168.1.0/24).
    Public Function RedesLocales() As List(Of String)
        Dim lista As New List(Of String)()
        ' On any failure, the networks gathered so far are still returned.
        Try
            For Each ni As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If ni.OperationalStatus <> System.Net.NetworkInformation.OperationalStatus.Up _
                    OrElse ni.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Loopback _
                    OrElse ni.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Tunnel Then Continue For
                For Each ua As System.Net.NetworkInformation.UnicastIPAddressInformation In ni.GetIPProperties().UnicastAddresses
                    If ua.Address.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then Continue For
                    Dim octetos() As Byte = ua.Address.GetAddressBytes()
                    ' 169.254.x.x is link-local (no DHCP lease), so it is not a real office
                    ' network.
                    If octetos(0) = 169 AndAlso octetos(1) = 254 Then Continue For
                    Dim prefijo As Integer = ua.PrefixLength
                    If prefijo < 24 Then prefijo = 24
                    Dim red As String = RedDe(ua.Address, prefijo)
                    If Not lista.Contains(red) Then lista.Add(red)
                Next
            Next
        Catch
        End Try
        Return lista
    End Function

    Private Function RedDe(ip As System.Net.IPAddress, prefijo As Integer) As String
        Dim n As UInteger = ANumero(ip)
        ' VB masks shift counts to 5 bits, so shifting by 32 would leave all ones; prefix 0 needs
        ' its own case.
        Dim mascara As UInteger = If(prefijo = 0, 0, (&HFFFFFFFFUI << (32 - prefijo)))
        Return DeNumero(n And mascara).ToString() & "/" & prefijo.ToString()
    End Function

    Private Function ANumero(ip As System.Net.IPAddress) As UInteger
        Dim b() As Byte = ip.GetAddressBytes()
        Return (CUInt(b(0)) << 24) Or (CUInt(b(1)) << 16) Or (CUInt(b(2)) << 8) Or CUInt(b(3))
    End Function

    Private Function DeNumero(n As UInteger) As System.Net.IPAddress
        Return New System.Net.IPAddress(New Byte() {CByte((n >> 24) And 255UI), CByte((n >> 16) And 255UI),
            CByte((n >> 8) And 255UI), CByte(n And 255UI)})
    End Function

    ' Convierte lo que escribe el usuario ("192.168.1.0/24", o varias redes
    ' separadas por coma) en la lista de direcciones a revisar. Devuelve Nothing
    ' y llena 'error' si algo no se entiende, es muy grande o quedaría fuera
    ' de rango.
    Public Function ExpandirRedes(texto As String, ByRef [error] As String) As List(Of String)
        [error] = ""
        Dim lista As New List(Of String)()
        Dim vistas As New HashSet(Of String)()
        Dim partes() As String = (If(texto, "")).Split(New Char() {","c, ";"c, " "c, vbTab, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each parte As String In partes
            Dim seg() As String = parte.Split("/"c)
            Dim baseIp As System.Net.IPAddress = Nothing
            ' With no "/" the prefix defaults to /24.
            Dim prefijo As Integer = 24
            If seg.Length > 2 OrElse Not System.Net.IPAddress.TryParse(seg(0), baseIp) _
                OrElse baseIp.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then
                [error] = "No entiendo la red '" & parte & "'. Se escribe como 192.168.1.0/24."
                Return Nothing
            End If
            If seg.Length = 2 AndAlso Not Integer.TryParse(seg(1), prefijo) Then
                [error] = "No entiendo la red '" & parte & "'. Se escribe como 192.168.1.0/24."
                Return Nothing
            End If
            If prefijo < 16 OrElse prefijo > 30 Then
                [error] = "La red '" & parte & "' es muy grande o muy chica: usa un prefijo entre /16 y /30 (lo normal es /24)."
                Return Nothing
            End If
            Dim mascara As UInteger = &HFFFFFFFFUI << (32 - prefijo)
            Dim baseNum As UInteger = ANumero(baseIp) And mascara
            Dim broadcast As UInteger = baseNum Or (Not mascara)
            ' The network and broadcast addresses are skipped: /24 gives .1 to .254, 254
            ' addresses. Prefix 30 is the narrowest allowed, which still leaves two hosts.
            For n As UInteger = baseNum + 1UI To broadcast - 1UI
                Dim ipStr As String = DeNumero(n).ToString()
                ' Overlapping networks add each address only once.
                If vistas.Add(ipStr) Then lista.Add(ipStr)
                ' The cap counts across all networks typed: one /21 (2046) fits, one /20 (4094) is
                ' rejected.
                If lista.Count > TopeDirecciones Then
                    [error] = "Son mas de " & TopeDirecciones.ToString() & " direcciones: acota la red (por ejemplo a /24)."
                    Return Nothing
                End If
            Next
        Next
        If lista.Count = 0 Then
            [error] = "Escribe la red a revisar, por ejemplo 192.168.1.0/24."
        End If
        If lista.Count = 0 Then Return Nothing
        Return lista
    End Function

    ' Busca, entre las direcciones dadas, las que tienen prendido el puerto del
    ' checador/clon. El progreso reporta cuántas direcciones se revisaron.
    Public Async Function BuscarPuertosAbiertos(ips As List(Of String),
            puertos As IEnumerable(Of Integer),
            progreso As IProgress(Of Integer),
            cancelar As CancellationToken) As Task(Of List(Of KeyValuePair(Of String, Integer)))
        Dim abiertos As New List(Of KeyValuePair(Of String, Integer))()
        Dim candado As New Object()
        Dim revisados As Integer = 0
        Using traba As New SemaphoreSlim(200)
            Dim tareas As New List(Of Task)()
            For Each ip As String In ips
                For Each puerto As Integer In puertos
                    Dim ipCapturada As String = ip
                    Dim puertoCapturado As Integer = puerto
                    tareas.Add(Task.Run(Async Function()
                        ' The wait is outside the Try so Release in Finally only runs for a slot
                        ' that was actually taken; at most 200 probes run at once.
                        Await traba.WaitAsync().ConfigureAwait(False)
                        Try
                            ' A cancelled probe still passes through Finally, so progress reaches
                            ' ips.Count times the number of ports and WhenAll always finishes.
                            If cancelar.IsCancellationRequested Then Return
                            Dim esta As Boolean = Await PuertoAbierto(ipCapturada, puertoCapturado, 800).ConfigureAwait(False)
                            If esta Then
                                SyncLock candado
                                    ' The lock is needed because many tasks add to this List at
                                    ' once.
                                    abiertos.Add(New KeyValuePair(Of String, Integer)(ipCapturada, puertoCapturado))
                                End SyncLock
                            End If
                        Finally
                            traba.Release()
                            If progreso IsNot Nothing Then progreso.Report(Interlocked.Increment(revisados))
                        End Try
                    End Function))
                Next
            Next
            Await Task.WhenAll(tareas).ConfigureAwait(False)
        End Using
        abiertos.Sort(Function(a, b) ANumero(Net.IPAddress.Parse(a.Key)).CompareTo(ANumero(Net.IPAddress.Parse(b.Key))))
        Return abiertos
    End Function

    ' True si un intento de conexion TCP corta entra; false si rechazan, se
    ' pasan del tiempo o la red esta apagada. Timeout corto: en la red esto
    ' decide si el escaneo tarda minutos o 3 horas.
    Private Async Function PuertoAbierto(ip As String, puerto As Integer, milisegundos As Integer) As Task(Of Boolean)
        Using cliente As New TcpClient()
            Try
                Dim intento As Task = cliente.ConnectAsync(ip, puerto)
                ' This observes the connect's exception when the delay wins, so a failure that
                ' comes later is not left as an unobserved task exception.
                intento.ContinueWith(Function(x) x.Exception, TaskContinuationOptions.OnlyOnFaulted)
                Dim ganador As Task = Await Task.WhenAny(intento, Task.Delay(milisegundos)).ConfigureAwait(False)
                ' A faulted connect can also finish first, so it only counts as open if the client
                ' really connected.
                Return (ganador Is intento AndAlso cliente.Connected)
            Catch
                Return False
            End Try
        End Using
    End Function

    ' Lee el numero de serie del checador que responde en esa puerta con la
    ' libreria ZKTeco. Si no responde el checador oficial (por ejemplo es un
    ' clon), o por cualquier accidente, devuelve cadena vacia: que no se halle
    ' el serial no es un error, solo que no se podra decidir por serial.
    Public Function LeerSerial(ip As String, puerto As Integer, machineNumber As Integer) As String
        ' Disconnect in Finally also runs when Connect_Net fails or an exception is thrown.
        Dim z As CZKEM = New CZKEMClass()
        Try
            If Not z.Connect_Net(ip, puerto) Then Return ""
            Dim serial As String = ""
            If z.GetSerialNumber(machineNumber, serial) AndAlso Not String.IsNullOrWhiteSpace(serial) Then
                Return serial.Trim().Replace(vbNullChar, "")
            End If
            Return ""
        Catch
            Return ""
        Finally
            Try
                z.Disconnect()
            Catch
            End Try
        End Try
    End Function

    Public Function MismoSerial(a As String, b As String) As Boolean
        ' Blank serials never match, so two clones without serials are never joined by serial.
        Return Not String.IsNullOrWhiteSpace(a) AndAlso Not String.IsNullOrWhiteSpace(b) AndAlso
            String.Equals(a.Trim(), b.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ' Acomoda los hallazgos contra lo ya registrado. La decision mandona es el
    ' serial cuando lo hay; la IP sirve de pista o se usa cuando el equipo no
    ' da serial (clon).
    Public Function ClasificarHallazgos(encontrados As List(Of Hallazgo),
            registrados As List(Of RelojRegistrado)) As List(Of Hallazgo)
        For Each h As Hallazgo In encontrados
            ' State is reset so classifying the same list again does not keep stale results.
            h.Registrado = Nothing
            h.Candidatos.Clear()
            Dim porSerial As RelojRegistrado = registrados.FirstOrDefault(Function(r) MismoSerial(r.Serial, h.Serial))
            Dim porIp As RelojRegistrado = registrados.FirstOrDefault(Function(r) String.Equals(If(r.Ip, "").Trim(), h.Ip, StringComparison.OrdinalIgnoreCase))
            If porSerial IsNot Nothing Then
                h.Registrado = porSerial
                ' A serial match wins over IP: same IP means already registered, otherwise the
                ' device moved.
                h.Estado = If(String.Equals(If(porSerial.Ip, "").Trim(), h.Ip, StringComparison.OrdinalIgnoreCase), EstadoHallazgo.YaRegistrado, EstadoHallazgo.CambioDeIp)
            ElseIf porIp IsNot Nothing Then
                ' Misma IP pero serial distinto o aun no leido: ahi mismo o por
                ' confirmar (sin serial no hay certeza de que sea el mismo).
                h.Registrado = porIp
                ' Different serials at a registered IP mean another device took that address. If
                ' either serial is missing, it is taken as the same clock.
                h.Estado = If(String.IsNullOrWhiteSpace(porIp.Serial) OrElse String.IsNullOrWhiteSpace(h.Serial), EstadoHallazgo.YaRegistrado, EstadoHallazgo.IpDeOtroEquipo)
            Else
                h.Estado = EstadoHallazgo.Nuevo
            End If
        Next
        ' El serial de un checador puede guardarse bajo una IP vieja; sin esto
        ' un aparato ya registrado cuya IP fue ocupada por un clon nuevo
        ' aparecia tambien como candidato y quien escogio por serial lo movia
        ' a dos puertas a la vez.
        Dim idsYaPuestos As New HashSet(Of Integer)(
            encontrados.Where(Function(x) x.Registrado IsNot Nothing AndAlso x.Estado <> EstadoHallazgo.IpDeOtroEquipo).Select(Function(x) x.Registrado.Id))
        ' Registered clocks whose IP answered in this scan already have their own finding, so they
        ' are not offered as candidates.
        Dim ipsEnEncontrados As New HashSet(Of String)(encontrados.Select(Function(x) x.Ip), StringComparer.OrdinalIgnoreCase)
        Dim noCandidatos As List(Of RelojRegistrado) = registrados.Where(
            Function(r) Not idsYaPuestos.Contains(r.Id) AndAlso Not ipsEnEncontrados.Contains(If(r.Ip, "").Trim())).ToList()
        For Each h As Hallazgo In encontrados.Where(Function(x) x.Estado = EstadoHallazgo.Nuevo)
            h.Candidatos.AddRange(noCandidatos.Where(Function(r)
                ' A registered clock can be a candidate for several new findings at once; the user
                ' picks.
                Return String.IsNullOrWhiteSpace(r.Serial) OrElse String.IsNullOrWhiteSpace(h.Serial) OrElse MismoSerial(r.Serial, h.Serial)
            End Function))
        Next
        Return encontrados
    End Function

    Public Enum EstadoHallazgo
        YaRegistrado
        CambioDeIp
        IpDeOtroEquipo
        Nuevo
    End Enum

    Public Class RelojRegistrado
        Public Id As Integer
        Public Nombre As String
        Public Ip As String
        Public Puerto As Integer
        Public Serial As String
    End Class

    Public Class Hallazgo
        Public Ip As String
        Public Puerto As Integer
        Public Serial As String
        Public Estado As EstadoHallazgo
        Public Registrado As RelojRegistrado
        ' Solo cuando Estado = Nuevo: registrados que quizas son este equipo
        ' con otra IP; el usuario escoge (o no), nunca lo decide solo.
        Public Candidatos As New List(Of RelojRegistrado)()
    End Class

End Module
