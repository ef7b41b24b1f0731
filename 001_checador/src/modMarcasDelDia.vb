' Turns a day's clock marks into an entry, an exit, a lunch out/in pair and an early-leave flag.
' Everything hinges on one cutoff from TopeEntrada, the arrival limit plus the valid-entry
' minutes. The first mark at or before the cutoff is the entry, and the last mark after it is the
' exit. ClasificarDia first collapses near-duplicate marks with AgruparMarcas, then uses
' Clasificar for the ends. The marks left in between are treated as lunch, and the lunch length
' and exit time are checked against ConfigJornada. TopeEntradaEmpleado reads the same kind of
' cutoff from the database, preferring the employee's own hora_entrada over the branch's.
Imports MySql.Data.MySqlClient

''' <summary>
''' Regla única de marcas del día.
''' </summary>
Public Module modMarcasDelDia

    ''' <summary>
    ''' A mark 3 minutes or less after the last kept mark is dropped; a gap of 3.5 minutes keeps it.
    ''' </summary>
    Public Const MinutosMismaMarca As Integer = 3

    ''' <summary>
    ''' Negative minutes count as zero; a limit of 08:10 plus 30 gives 08:40.
    ''' </summary>
    Public Function TopeEntrada(ByVal limiteLlegada As TimeSpan, ByVal entradaValidaMin As Integer) As TimeSpan
        Return limiteLlegada.Add(TimeSpan.FromMinutes(Math.Max(0, entradaValidaMin)))
    End Function

    ''' <summary>Tope de entrada del empleado (hora_entrada + retardo + entrada válida).</summary>
    Public Function TopeEntradaEmpleado(ByVal cn As MySqlConnection, ByVal idEmpleado As Integer) As TimeSpan
        ' Returned when the employee is missing, the value is NULL or unparseable, or the query
        ' throws; every exception is swallowed.
        Dim fallback As TimeSpan = New TimeSpan(8, 10, 0)
        Try
            Using cmd As New MySqlCommand(
                "SELECT ADDTIME(IFNULL(e.hora_entrada, IFNULL(s.hora_entrada,'07:30:00')), " &
                "               SEC_TO_TIME((IFNULL(s.tiempo_retardo,10) + IFNULL(s.entrada_valida_min,30)) * 60)) " &
                "FROM empleadosreal e LEFT JOIN sucursales s ON s.id = e.id_sucursal WHERE e.id = @id", cn)
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleado
                Dim raw As Object = cmd.ExecuteScalar()
                If raw Is Nothing OrElse IsDBNull(raw) Then Return fallback
                Dim tope As TimeSpan
                If TimeSpan.TryParse(raw.ToString(), tope) Then Return tope
            End Using
        Catch
        End Try
        Return fallback
    End Function

    ''' <summary>
    ''' EsEntrada and EsSalida are exact complements around the same cutoff, so every hour is
    ''' exactly one of them.
    ''' </summary>
    Public Function EsEntrada(ByVal hora As TimeSpan,
                              ByVal limiteLlegada As TimeSpan,
                              ByVal entradaValidaMin As Integer) As Boolean
        Return hora <= TopeEntrada(limiteLlegada, entradaValidaMin)
    End Function

    Public Function EsSalida(ByVal hora As TimeSpan,
                             ByVal limiteLlegada As TimeSpan,
                             ByVal entradaValidaMin As Integer) As Boolean
        Return hora > TopeEntrada(limiteLlegada, entradaValidaMin)
    End Function

    ''' <summary>
    ''' With a single mark, primera and ultima are equal, so it becomes either the entry or the
    ''' exit, never both. If every mark is at or before the cutoff, there is no exit.
    ''' </summary>
    Public Function Clasificar(ByVal primera As TimeSpan?,
                               ByVal ultima As TimeSpan?,
                               ByVal limiteLlegada As TimeSpan,
                               ByVal entradaValidaMin As Integer) As MarcasDelDia
        Dim res As New MarcasDelDia()
        Dim tope As TimeSpan = TopeEntrada(limiteLlegada, entradaValidaMin)
        If primera.HasValue AndAlso primera.Value <= tope Then
            res.TieneEntrada = True
            res.Entrada = primera.Value
        End If
        If ultima.HasValue AndAlso ultima.Value > tope Then
            res.TieneSalida = True
            res.Salida = ultima.Value
        End If
        Return res
    End Function

    ''' <summary>
    ''' Each mark is compared to the last kept mark, not the previous raw one. So 08:00, 08:02,
    ''' 08:04, 08:06 reduce to 08:00 and 08:04.
    ''' </summary>
    Public Function AgruparMarcas(ByVal marcas As IEnumerable(Of TimeSpan)) As List(Of TimeSpan)
        Dim resultado As New List(Of TimeSpan)
        If marcas Is Nothing Then Return resultado
        For Each h In marcas.OrderBy(Function(x) x)
            If resultado.Count = 0 OrElse (h - resultado(resultado.Count - 1)).TotalMinutes > MinutosMismaMarca Then
                resultado.Add(h)
            End If
        Next
        Return resultado
    End Function

    Public Function ClasificarDia(ByVal marcas As IEnumerable(Of TimeSpan), ByVal cfg As ConfigJornada) As JornadaDelDia
        Dim resultado As New JornadaDelDia()
        Dim grp As List(Of TimeSpan) = AgruparMarcas(marcas)
        If grp.Count = 0 Then Return resultado

        resultado.Marcas = Clasificar(grp(0), grp(grp.Count - 1), cfg.LimiteLlegada, cfg.EntradaValidaMin)
        ' With a cutoff of 08:40, grouped marks 07:58, 13:00, 13:50 and 18:05 leave 13:00 and
        ' 13:50 as lunch. When there is no entry, the first mark stays among these middle marks.
        Dim medios As List(Of TimeSpan) = New List(Of TimeSpan)(grp)
        If resultado.Marcas.TieneEntrada Then medios.RemoveAt(0)
        If resultado.Marcas.TieneSalida AndAlso medios.Count > 0 Then medios.RemoveAt(medios.Count - 1)

        If cfg.ValidaComida AndAlso medios.Count > 0 Then
            ' With three or more middle marks, only the first and last are used as lunch out and
            ' return.
            If medios.Count = 1 Then
                resultado.ComidaIncompleta = True
                resultado.ComidaSale = medios(0)
            Else
                resultado.TieneComida = True
                resultado.ComidaSale = medios(0)
                resultado.ComidaRegresa = medios(medios.Count - 1)
                ' Continuing the example, 30 minutes plus 10 of tolerance allows 40. The 50-minute
                ' lunch exceeds it, and the excess is 20 minutes, measured against the base 30
                ' without the tolerance.
                Dim totalCom As Integer = Math.Max(0, cfg.ComidaMinutos) + Math.Max(0, cfg.ComidaToleranciaMin)
                If resultado.ComidaMinutos > totalCom Then
                    resultado.ComidaExcedida = True
                    resultado.MinutosExcedidos = resultado.ComidaMinutos - Math.Max(0, cfg.ComidaMinutos)
                End If
            End If
        End If

        ' A HoraSalida of zero turns the check off. With 18:00 and 10 minutes of tolerance, an
        ' exit at 17:40 is before 17:50 and reports 20 minutes, counted from 18:00.
        If cfg.ValidaSalida AndAlso resultado.Marcas.TieneSalida AndAlso cfg.HoraSalida > TimeSpan.Zero Then
            Dim topeSalida As TimeSpan = cfg.HoraSalida.Subtract(TimeSpan.FromMinutes(Math.Max(0, cfg.SalidaToleranciaMin)))
            If resultado.Marcas.Salida < topeSalida Then
                resultado.SalidaAnticipada = True
                resultado.MinutosAnticipados = CInt((cfg.HoraSalida - resultado.Marcas.Salida).TotalMinutes)
            End If
        End If

        Return resultado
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

    Public Structure JornadaDelDia
        Public Marcas As MarcasDelDia
        Public TieneComida As Boolean
        Public ComidaSale As TimeSpan
        Public ComidaRegresa As TimeSpan
        Public ComidaIncompleta As Boolean
        Public ComidaExcedida As Boolean
        Public MinutosExcedidos As Integer
        Public SalidaAnticipada As Boolean
        Public MinutosAnticipados As Integer
        Public ReadOnly Property ComidaMinutos As Integer
            Get
                If Not TieneComida Then Return 0
                Return CInt((ComidaRegresa - ComidaSale).TotalMinutes)
            End Get
        End Property
        ''' <summary>
        ''' When several flags are set, only one message shows: lunch excess first, then early exit,
        ''' then lunch without return. The result is empty when there is no lunch information.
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

End Module
