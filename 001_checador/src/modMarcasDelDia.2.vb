''' <summary>
''' Turns a day's raw clock punches into attendance facts. AgruparMarcas sorts the punches and drops
''' any within MinutosMismaMarca of the last kept one. ClasificarDia takes the first group as the
''' entry if it is at or before the cutoff, and the last group as the exit if it is after it. The
''' groups left in between are read as a lunch break, and lunch length and early exit are checked
''' against a ConfigJornada. TopeEntrada defines the one cutoff shared by EsEntrada, EsSalida and
''' Clasificar.
''' </summary>
Module modMarcasDelDia
    'Tolerancia para tratar dos grupos de marcas cercanos como el mismo evento.
    Public Const MinutosMismaMarca As Integer = 3

    ''' <summary>
    ''' The cutoff is the arrival limit plus the valid-entry window, with a negative window counted
    ''' as 0. Example: 07:40 with 30 minutes gives 08:10.
    ''' </summary>
    Public Function TopeEntrada(ByVal limiteLlegada As TimeSpan, ByVal entradaValidaMin As Integer) As TimeSpan
        Return limiteLlegada.Add(TimeSpan.FromMinutes(Math.Max(0, entradaValidaMin)))
    End Function

    ''' <summary>
    ''' The SQL adds to the employee's own entry time, falling back to the branch time and then to
    ''' 07:30, the branch delay and valid-entry minutes, which default to 10 and 30. With all
    ''' defaults this is 07:30 + 40 min = 08:10, matching predeterminado. predeterminado is also
    ''' returned for an unknown employee, an unparsable value or any error.
    ''' </summary>
    Public Function TopeEntradaEmpleado(ByVal cn As MySql.Data.MySqlClient.MySqlConnection, ByVal idEmpleado As Integer) As TimeSpan
        Dim predeterminado As New TimeSpan(8, 10, 0)
        Try
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT ADDTIME(IFNULL(e.hora_entrada, IFNULL(s.hora_entrada,'07:30:00')), " &
                    "               SEC_TO_TIME((IFNULL(s.tiempo_retardo,10) + IFNULL(s.entrada_valida_min,30)) * 60)) " &
                    "FROM empleadosreal e LEFT JOIN sucursales s ON s.id = e.id_sucursal WHERE e.id = @id", cn)
                cmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                Dim val = cmd.ExecuteScalar()
                If val Is Nothing OrElse IsDBNull(val) Then Return predeterminado
                Dim ts As TimeSpan
                If TimeSpan.TryParse(val.ToString(), ts) Then Return ts
            End Using
        Catch
        End Try
        Return predeterminado
    End Function

    ''' <summary>
    ''' EsEntrada and EsSalida are exact complements, and a punch exactly at the cutoff counts as an
    ''' entry.
    ''' </summary>
    Public Function EsEntrada(ByVal hora As TimeSpan, ByVal limiteLlegada As TimeSpan, ByVal entradaValidaMin As Integer) As Boolean
        Return hora <= TopeEntrada(limiteLlegada, entradaValidaMin)
    End Function

    Public Function EsSalida(ByVal hora As TimeSpan, ByVal limiteLlegada As TimeSpan, ByVal entradaValidaMin As Integer) As Boolean
        Return hora > TopeEntrada(limiteLlegada, entradaValidaMin)
    End Function

    ''' <summary>
    ''' Each bound is checked on its own. A single punch becomes either an entry or an exit, never
    ''' both, and a late first punch yields no entry.
    ''' </summary>
    Public Function Clasificar(ByVal primera As TimeSpan?, ByVal ultima As TimeSpan?,
                               ByVal limiteLlegada As TimeSpan, ByVal entradaValidaMin As Integer) As MarcasDelDia
        Dim resultado As New MarcasDelDia
        Dim tope As TimeSpan = TopeEntrada(limiteLlegada, entradaValidaMin)
        If primera.HasValue AndAlso primera.Value <= tope Then
            resultado.TieneEntrada = True
            resultado.Entrada = primera.Value
        End If
        If ultima.HasValue AndAlso ultima.Value > tope Then
            resultado.TieneSalida = True
            resultado.Salida = ultima.Value
        End If
        Return resultado
    End Function

    Public Function ClasificarDia(ByVal marcas As IEnumerable(Of TimeSpan), ByVal cfg As ConfigJornada) As JornadaDelDia
        Dim resultado As New JornadaDelDia
        ' Nearby repeats are merged first, so a double punch is not read as a lunch break.
        Dim grupos As List(Of TimeSpan) = AgruparMarcas(marcas)
        If grupos.Count = 0 Then Return resultado

        resultado.Marcas = Clasificar(grupos(0), grupos(grupos.Count - 1), cfg.LimiteLlegada, cfg.EntradaValidaMin)

        ' What remains are the punches between entry and exit. Example: 07:55, 14:00, 14:45 and
        ' 18:05 with cutoff 08:10 leave 14:00 and 14:45. A first punch past the cutoff is not
        ' removed, so it is treated as an inner punch.
        Dim internos As New List(Of TimeSpan)(grupos)
        If resultado.Marcas.TieneEntrada Then internos.RemoveAt(0)
        If resultado.Marcas.TieneSalida AndAlso internos.Count > 0 Then internos.RemoveAt(internos.Count - 1)

        If cfg.ValidaComida AndAlso internos.Count > 0 Then
            ' One inner punch means lunch out with no return. With three or more, only the first
            ' and last bound the break, and the middle ones are ignored.
            If internos.Count = 1 Then
                resultado.ComidaIncompleta = True
                resultado.ComidaSale = internos(0)
            Else
                resultado.TieneComida = True
                resultado.ComidaSale = internos(0)
                resultado.ComidaRegresa = internos(internos.Count - 1)
                ' Excess is flagged only beyond lunch plus tolerance, but it is measured from the
                ' plain lunch length. Example: a 60 min lunch with 10 min tolerance and 75 min
                ' taken gives 75 > 70, so MinutosExcedidos = 15.
                Dim limiteComida As Integer = Math.Max(0, cfg.ComidaMinutos) + Math.Max(0, cfg.ComidaToleranciaMin)
                If resultado.ComidaMinutos > limiteComida Then
                    resultado.ComidaExcedida = True
                    resultado.MinutosExcedidos = resultado.ComidaMinutos - Math.Max(0, cfg.ComidaMinutos)
                End If
            End If
        End If

        ' A zero HoraSalida disables the early-exit check, as does a day with no exit punch.
        If cfg.ValidaSalida AndAlso resultado.Marcas.TieneSalida AndAlso cfg.HoraSalida > TimeSpan.Zero Then
            Dim topeTemprano As TimeSpan = cfg.HoraSalida.Subtract(TimeSpan.FromMinutes(Math.Max(0, cfg.SalidaToleranciaMin)))
            If resultado.Marcas.Salida < topeTemprano Then
                resultado.SalidaAnticipada = True
                ' Minutes count from HoraSalida, not from the tolerance bound. Example: with 18:00
                ' and 10 min tolerance, an exit at 17:45 is before 17:50 and gives 15 minutes
                ' early.
                resultado.MinutosAnticipados = CInt((cfg.HoraSalida - resultado.Marcas.Salida).TotalMinutes)
            End If
        End If

        Return resultado
    End Function

    Public Function AgruparMarcas(ByVal marcas As IEnumerable(Of TimeSpan)) As List(Of TimeSpan)
        Dim grupos As New List(Of TimeSpan)
        If marcas Is Nothing Then Return grupos
        ' Each punch is compared with the last kept group, not with its neighbour, and a gap of
        ' exactly 3 minutes is merged. Example: 08:00, 08:02 and 08:04 give 08:00 and 08:04,
        ' because 08:04 is 4 minutes after 08:00. A null input gives an empty list.
        For Each h As TimeSpan In marcas.OrderBy(Function(x) x)
            If grupos.Count = 0 OrElse (h - grupos(grupos.Count - 1)).TotalMinutes > MinutosMismaMarca Then
                grupos.Add(h)
            End If
        Next
        Return grupos
    End Function

    Public Structure MarcasDelDia
        Public TieneEntrada As Boolean
        Public Entrada As TimeSpan
        Public TieneSalida As Boolean
        Public Salida As TimeSpan
        Public ReadOnly Property JornadaMedible As Boolean
            Get
                Return TieneEntrada AndAlso TieneSalida AndAlso Salida > Entrada
            End Get
        End Property
    End Structure

    Public Structure ConfigJornada
        Public LimiteLlegada As TimeSpan
        Public EntradaValidaMin As Integer
        Public ValidaSalida As Boolean
        Public HoraSalida As TimeSpan
        Public SalidaToleranciaMin As Integer
        Public ValidaComida As Boolean
        Public ComidaMinutos As Integer
        Public ComidaToleranciaMin As Integer
    End Structure

    Public Structure JornadaDelDia
        Public Marcas As MarcasDelDia
        Public TieneComida As Boolean
        Public ComidaSale As TimeSpan
        Public ComidaRegresa As TimeSpan
        ''' <summary>
        ''' Whole minutes via CInt, which rounds half to even. The value is 0 unless a lunch has
        ''' both ends, so an incomplete lunch reads as 0.
        ''' </summary>
        Public ReadOnly Property ComidaMinutos As Integer
            Get
                If Not TieneComida Then Return 0
                Return CInt((ComidaRegresa - ComidaSale).TotalMinutes)
            End Get
        End Property
        Public ComidaIncompleta As Boolean
        Public ComidaExcedida As Boolean
        Public MinutosExcedidos As Integer
        Public SalidaAnticipada As Boolean
        Public MinutosAnticipados As Integer
        ''' <summary>
        ''' Only one status is shown, in this priority: exceeded lunch, early exit, missing lunch
        ''' return, complete lunch. A day without inner punches gives an empty string even if the
        ''' entry or exit is missing.
        ''' </summary>
        Public ReadOnly Property EstadoJornada As String
            Get
                If ComidaExcedida Then Return "Comida +" & MinutosExcedidos & " min"
                If SalidaAnticipada Then Return "Salio " & MinutosAnticipados & " min antes"
                If ComidaIncompleta Then Return "Comida sin regreso"
                If TieneComida Then Return "Completa"
                Return ""
            End Get
        End Property
    End Structure
End Module
