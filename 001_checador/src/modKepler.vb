Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes
Imports MySql.Data.MySqlClient

Public Module modKepler

    ' =====================================================================
    ' Bono de las cajeras con los datos del punto de venta Kepler (PostgreSQL),
    ' y su envío a la prenómina.
    ' =====================================================================

    ' Las consultas del resumen y del detalle vienen incrustadas en el programa (recursos .sql).
    '
    ' {AA} = los dos últimos dígitos del año del fin de rango (tabla de tickets del año);
    ' {AA_ANT} = los del año anterior.
    Public Const ConsultaResumen As String = "bono_cajera_resumen.sql" ' El bono por cajera.
    Public Const ConsultaDetalle As String = "bono_cajera_detalle.sql" ' Corte por corte.
    ''' <summary>
    ''' The window runs from 56 days before ini through fin. The amount is made positive. concat_ws
    ''' skips nulls, so a refund whose sale is not found gets an empty pago_venta.
    ''' </summary>
    Public Const ConsultaDevoluciones As String = "SELECT trim(d.c1) AS suc, d.c9::date AS fecha, trim(d.c6) AS folio, d.c5::int AS tipo, " & _
        "abs(d.c16) AS importe, trim(coalesce(d.c67::text, '')) AS usuario, trim(coalesce(d.c69::text, '')) AS hora, " & _
        "v.c9::date AS fecha_venta, " & _
        "concat_ws(',', " & _
        " (SELECT string_agg(DISTINCT trim(p.k_tipomov), ',') FROM k95.pos95m2_{AA_ANT} p WHERE p.k_sucursal = v.c1 AND p.k_caja IN (SELECT c.k_caja FROM k95.pos95caja c WHERE c.k_sucursal = v.c1) AND p.k_genero = v.c2 AND p.k_naturaleza = v.c3 AND p.k_grupo = v.c4 AND p.k_tipo = v.c5 AND p.k_folio = v.c6), " & _
        " (SELECT string_agg(DISTINCT trim(p.k_tipomov), ',') FROM k95.pos95m2_{AA} p WHERE p.k_sucursal = v.c1 AND p.k_caja IN (SELECT c.k_caja FROM k95.pos95caja c WHERE c.k_sucursal = v.c1) AND p.k_genero = v.c2 AND p.k_naturaleza = v.c3 AND p.k_grupo = v.c4 AND p.k_tipo = v.c5 AND p.k_folio = v.c6)) AS pago_venta " & _
        "FROM k95.kdm1 d LEFT JOIN k95.kdm1 v ON v.c1 = d.c1 AND v.c2 = 'U' AND v.c3 = d.c36 AND v.c4 = d.c37 AND v.c5 = d.c38 AND v.c6 = d.c39 " & _
        "WHERE d.c2 = 'U' AND d.c3 = 'A' AND d.c4 = '20' AND d.c43 <> 'C' " & _
        "AND d.c9 >= @ini - 56 AND d.c9 < @fin + 1 AND (@suc = '' OR d.c1 = @suc)"
    ' pago_venta: las formas de cobro (k_tipomov) del ticket de la venta, buscadas en la tabla
    ' pos95m2 del año anterior y en la del año.
    Public Const ConsultaMovimientos As String = "SELECT trim(h.k_sucursal) AS suc, trim(h.k_caja) AS caja, trim(h.k_folio_apertura) AS apertura, " & _
        "trim(h.k_tipomovimiento) AS mov, h.k_monto AS monto, trim(coalesce(h.k_supervisor, '')) AS quien, trim(coalesce(h.k_hora, '')) AS hora " & _
        "FROM k95.pos95historico h WHERE h.k_tipomovimiento IN ('DEP', 'COB') AND h.k_fecha >= @ini - 57 AND h.k_fecha < @fin + 2 " & _
        "AND (@suc = '' OR h.k_sucursal = @suc)"
    ''' <summary>
    ''' DISTINCT ON keeps one row per branch, register and opening, the one with the earliest date.
    ''' The window is the 56 days before ini, ending the day before it. The closing row (CIE)
    ''' supplies the cashier.
    ''' </summary>
    Public Const ConsultaAntecedentes As String = "SELECT trim(h.k_cajero) AS cajera, o.k_fecha::date AS fecha, " & _
        "trim(o.k_sucursal) AS sucursal, trim(o.k_caja) AS caja, trim(o.k_folio_apertura) AS apertura, " & _
        "coalesce(o.k_dev, 0) AS devoluciones, " & _
        "coalesce(o.k_total_diferencia, 0) AS falsob FROM " & _
                                              "(SELECT DISTINCT ON (k_sucursal, k_caja, k_folio_apertura) * FROM k95.pos95cortes " & _
                                              "      WHERE k_fecha >= @ini - 56 AND k_fecha < @ini AND (@suc = '' OR k_sucursal = @suc) " & _
                                              "      ORDER BY k_sucursal, k_caja, k_folio_apertura, k_fecha) o " & _
                                              "JOIN k95.pos95historico h ON h.k_sucursal = o.k_sucursal AND h.k_caja = o.k_caja " & _
                                              "AND h.k_folio_apertura = o.k_folio_apertura AND h.k_tipomovimiento = 'CIE'"
    ' Los parámetros del bono que tiene Kepler en kdconfig (BONOCAJA).
    Public Const ConsultaParametros As String = "SELECT trim(c2) AS cve, trim(c3) AS val " & _
        "FROM k95.kdconfig WHERE c1 = 'BONOCAJA'"

    ' Los resultados del resumen que se pueden enviar a la nómina. `Pista' es una palabra que debe
    ' venir en el nombre del concepto, ya normalizado con Palabras.
    Public ReadOnly Resultados() As ResultadoBono = {
        New ResultadoBono With {.Clave = "bono_devoluciones", .Titulo = "Bono por devoluciones", .TipoConcepto = "BONO", .Pista = "DEVOLU"},
        New ResultadoBono With {.Clave = "bono_falsob", .Titulo = "Bono por faltante / sobrante", .TipoConcepto = "BONO", .Pista = "FALTANTE"},
        New ResultadoBono With {.Clave = "bono_partidas", .Titulo = "Bono por partidas", .TipoConcepto = "BONO", .Pista = "PARTIDA"},
        New ResultadoBono With {.Clave = "descontar", .Titulo = "Descuento por faltante de caja", .TipoConcepto = "DEDUCCION", .Pista = "FALTANTE"}}

    ''' <summary>Conexión a Kepler (kepler_conexion, id=1). Mientras no tiene servidor ni base de
    ''' datos, <see cref="Configurada"/> es falso.</summary>
    Public Class ConexionKepler
        Public Property Servidor As String = ""
        Public Property Puerto As String = "5432"
        Public Property BaseDatos As String = ""
        Public Property Usuario As String = "postgres"
        ' Se guarda cifrada.
        Public Property Clave As String = ""
        Public ReadOnly Property Configurada As Boolean
            Get
                ' Only the server and the database decide this. Port, user and password may still
                ' be empty.
                Return Not String.IsNullOrWhiteSpace(Servidor) AndAlso
                       Not String.IsNullOrWhiteSpace(BaseDatos)
            End Get
        End Property
        Public ReadOnly Property Etiqueta As String
            Get
                If Not Configurada Then Return "Kepler sin configurar"
                Return $"Kepler: {BaseDatos} en {Servidor} · sólo lectura"
            End Get
        End Property
    End Class

    ''' <summary>Lo que trae el informe del bono: las tablas leídas de Kepler y los parámetros.</summary>
    Public Class InformeBono
        Public Property Resumen As DataTable
        Public Property Detalle As DataTable
        Public Property Devoluciones As DataTable
        Public Property Movimientos As DataTable
        Public Property Antecedentes As DataTable
        Public ReadOnly Property Parametros As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function Parametro(clave As String) As Decimal
            Dim valor As Decimal
            ' Parsed in the invariant culture, so the decimal mark must be a point. A missing or
            ' unparsable value throws instead of falling back to 0.
            If Parametros.ContainsKey(clave) AndAlso Decimal.TryParse(Parametros(clave), NumberStyles.Number, CultureInfo.InvariantCulture, valor) Then
                Return valor
            End If
            Throw New InvalidOperationException($"Falta el parámetro {clave} del bono (kdconfig BONOCAJA).")
        End Function
    End Class

    ' Una posible explicación de un faltante; gana la de menor Fuerza y, entre ellas, la de menor resto.
    Private Class Explicacion
        Public Clave As String
        Public Folio As String
        Public Texto As String
        Public Resto As Decimal
        Public Fuerza As Integer
    End Class

    Public Class ResultadoBono
        Public Property Clave As String
        Public Property Titulo As String
        Public Property TipoConcepto As String
        Public Property Pista As String
    End Class

    ''' <summary>Lee la conexión guardada; cualquier cosa que falle (aún no hay tabla, no hay fila) es
    ''' "no está configurada".</summary>
    Public Function Cargar() As ConexionKepler
        ' Any failure, including a decryption error, is reported as a connection that is not set
        ' up.
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Return Cargar(cn)
            End Using
        Catch
            Return New ConexionKepler()
        End Try
    End Function

    Public Function Cargar(cn As MySqlConnection) As ConexionKepler
        AsegurarTabla(cn, "kepler_conexion")
        Using cmd As New MySqlCommand("SELECT servidor, puerto, base_datos, usuario, IFNULL(clave,'') FROM kepler_conexion WHERE id = 1", cn)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return New ConexionKepler()
                Dim clave As String = dr.GetString(4)
                ' Only values that look encrypted are decrypted. A plain value is used as it is,
                ' and it gets encrypted the next time the connection is saved.
                If CifradoConfiguracion.EsContenidoCifrado(clave) Then clave = CifradoConfiguracion.Descifrar(clave)
                Return New ConexionKepler With {.Servidor = dr.GetString(0), .Puerto = dr.GetString(1),
                    .BaseDatos = dr.GetString(2), .Usuario = dr.GetString(3), .Clave = clave}
            End Using
        End Using
    End Function

    Public Sub Guardar(c As ConexionKepler)
        Using cn = variables.ObtenerConexion()
            cn.Open()
            Guardar(cn, c)
        End Using
    End Sub

    Public Sub Guardar(cn As MySqlConnection, c As ConexionKepler)
        AsegurarTabla(cn, "kepler_conexion")
        Using cmd As New MySqlCommand("INSERT INTO kepler_conexion(id, servidor, puerto, base_datos, usuario, clave, usuario_mod) " &
                "VALUES(1, @s, @p, @b, @u, @c, @m) ON DUPLICATE KEY UPDATE servidor=@s, puerto=@p, base_datos=@b, usuario=@u, clave=@c, usuario_mod=@m", cn)
            cmd.Parameters.Add("@s", MySqlDbType.VarChar).Value = If(c.Servidor, "").Trim()
            ' An empty port is saved as 5432.
            cmd.Parameters.Add("@p", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(c.Puerto), "5432", c.Puerto.Trim())
            cmd.Parameters.Add("@b", MySqlDbType.VarChar).Value = If(c.BaseDatos, "").Trim()
            cmd.Parameters.Add("@u", MySqlDbType.VarChar).Value = If(c.Usuario, "").Trim()
            ' The password is always stored encrypted, even when it is empty.
            cmd.Parameters.Add("@c", MySqlDbType.VarChar).Value = CifradoConfiguracion.Cifrar(If(c.Clave, ""))
            cmd.Parameters.Add("@m", MySqlDbType.VarChar).Value = If(Sesion.NombreUsuarioActual, "")
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    '' =====================================================================
    '' Lectura de Kepler — siempre sólo lectura, y comprobada al abrir.
    '' =====================================================================

    Friend Function CadenaSoloLectura(c As ConexionKepler) As String
        Dim puerto As Integer
        Return New NpgsqlConnectionStringBuilder With {
            .Host = If(c.Servidor, "").Trim(),
            .Port = If(Integer.TryParse(c.Puerto, puerto) AndAlso puerto > 0, puerto, 5432),
            .Database = If(c.BaseDatos, "").Trim(),
            .Username = If(c.Usuario, "").Trim(),
            .Password = If(c.Clave, ""),
            .Timeout = 8,
            .CommandTimeout = 180,
            .ApplicationName = "checador (solo lectura)",
            .Options = "-c default_transaction_read_only=on"}.ConnectionString
    End Function

    Friend Function AbrirSoloLectura(c As ConexionKepler) As NpgsqlConnection
        If Not c.Configurada Then Throw New InvalidOperationException("La conexión a Kepler no está configurada (Kepler > Conexión a Kepler).")
        Dim cn As New NpgsqlConnection(CadenaSoloLectura(c))
        cn.Open()
        Try
            Using probar As New NpgsqlCommand("SHOW transaction_read_only", cn)
                Dim solo = Convert.ToString(probar.ExecuteScalar())
                ' If the server did not keep the session read-only, the connection is closed and
                ' never handed out.
                If Not String.Equals(solo, "on", StringComparison.OrdinalIgnoreCase) _
                    Then Throw New InvalidOperationException("La sesión con Kepler no quedó en sólo lectura; por seguridad no se usa.")
            End Using
            Return cn
        Catch
            cn.Dispose()
            Throw
        End Try
    End Function

    Private Function LeerSoloLectura(c As ConexionKepler, consultas As IList(Of String), preparar As Action(Of NpgsqlCommand)) As List(Of DataTable)
        Dim tablas As New List(Of DataTable)()
        Using cn = AbrirSoloLectura(c)
            Using tx = cn.BeginTransaction()
                ' La transacción también queda de sólo lectura, antes de traer ninguna tabla.
                Using eso As New NpgsqlCommand("SET TRANSACTION READ ONLY", cn, tx)
                    eso.ExecuteNonQuery()
                End Using
                For Each texto In consultas
                    Using cmd As New NpgsqlCommand(texto, cn, tx)
                        If preparar IsNot Nothing Then preparar(cmd)
                        Dim dt As New DataTable()
                        Using dr = cmd.ExecuteReader(CommandBehavior.Default)
                            dt.Load(dr)
                        End Using
                        tablas.Add(dt)
                    End Using
                Next
                ' Ninguna consulta escribe; al final se deshace todo.
                tx.Rollback()
            End Using
        End Using
        Return tablas
    End Function

    Public Function Probar(c As ConexionKepler, ByRef mensaje As String) As Boolean
        Try
            Using cn = AbrirSoloLectura(c)
                Using cmd As New NpgsqlCommand(
                    "SELECT current_setting('server_version'), COALESCE((SELECT rolsuper FROM pg_roles WHERE rolname = current_user), false), (SELECT count(*) FROM k95.pos95cajero)", cn)
                    Using dr = cmd.ExecuteReader(CommandBehavior.Default)
                        dr.Read()
                        ' Assumes the query always returns one row: the version, whether the user
                        ' is a superuser, and the cashier count.
                        Dim servidor = dr.GetString(0), superusuario = dr.GetBoolean(1), cajeros = dr.GetInt64(2)
                        mensaje = $"Conectado a {c.BaseDatos} en {c.Servidor} (PostgreSQL {servidor}), {cajeros} cajeros. " &
                            "La sesión quedó en SÓLO LECTURA."
                        If superusuario Then _
                            mensaje &= $" Aviso: '{c.Usuario}' es superusuario; lo más seguro es un usuario de Kepler que sólo tenga permiso de consultar."
                    End Using
                End Using
            End Using
            Return True
        Catch ex As Exception
            mensaje = DescribirError(ex)
            Return False
        End Try
    End Function

    ''' <summary>Traduce un error de Kepler a un mensaje para el usuario.</summary>
    Public Function DescribirError(ex As Exception) As String
        Dim pg = TryCast(ex, PostgresException)
        ' Only the exception and its direct inner one are checked for a server error. Timeouts are
        ' searched through the whole chain.
        If pg Is Nothing AndAlso ex.InnerException IsNot Nothing _
            Then pg = TryCast(ex.InnerException, PostgresException)
        If pg IsNot Nothing Then
            Select Case pg.SqlState
                Case "28P01" : Return "Kepler respondió, pero rechazó el usuario o la contraseña."
                Case "28000" : Return "Kepler respondió, pero no deja entrar desde este equipo (falta una línea en pg_hba.conf del servidor): " & pg.MessageText
                Case "3D000" : Return "Kepler respondió, pero no existe esa base de datos."
                Case "42P01" : Return "Kepler no tiene una de las tablas que pide la consulta (la de tickets del año, pos95m1_AA, o el esquema k95): " & pg.MessageText
                Case "25006" : Return "Kepler rechazó una escritura: la sesión es de sólo lectura."
                Case Else : Return "Kepler devolvió un error: " & pg.MessageText
            End Select
        End If
        Dim raiz As Exception = ex
        While raiz IsNot Nothing
            If TypeOf raiz Is TimeoutException _
                Then Return "Kepler tardó demasiado en contestar (más de 3 minutos). Pide un rango de fechas más corto."
            raiz = raiz.InnerException
        End While
        ' This module's own InvalidOperationException messages are already meant for the user.
        If TypeOf ex Is InvalidOperationException Then Return ex.Message
        Return "No se pudo conectar con Kepler: " & ex.Message
    End Function

    Public Function LeerRecurso(nombre As String) As String
        ' The embedded resource must carry exactly this manifest name, prefix included, or this
        ' throws.
        Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("Kepler." & nombre)
            If stream Is Nothing Then Throw New InvalidOperationException("No viene incrustada la consulta " & nombre & ".")
            Using lector As New StreamReader(stream, Encoding.UTF8)
                Return lector.ReadToEnd()
            End Using
        End Using
    End Function

    ' Completa AA (año del fin de rango) y AA_ANT (el año anterior) en una consulta del .sql.
    Public Function TextoConsulta(nombre As String, fin As Date) As String
        ' Example: an end year of 2025 gives "25", and the year before gives "24".
        Dim aa = (fin.Year Mod 100).ToString("00", CultureInfo.InvariantCulture)
        Dim aaAnt = ((fin.Year - 1) Mod 100).ToString("00", CultureInfo.InvariantCulture)
        Return LeerRecurso(nombre).Replace("{AA_ANT}", aaAnt).Replace("{AA}", aa)
    End Function

    ''' <summary>Informe del bono de las cajeras entre dos fechas: el resumen por cajera, su detalle
    ''' y los parámetros (los de la consulta, y encima los de kdconfig), ya explicado y recalculado.</summary>
    Public Function ConsultarBono(c As ConexionKepler, ini As Date, fin As Date, suc As String, cajera As String) As InformeBono
        If fin.Date < ini.Date Then Throw New ArgumentException("La fecha final es anterior a la inicial.")
        ' Kepler guarda los tickets en una tabla por año: sólo se leen la del año y la del anterior.
        If ini.Date.AddDays(-7).Year < fin.Year - 1 _
            Then Throw New ArgumentException("El rango no puede abarcar más de dos años: Kepler guarda los tickets en una tabla por año.")
        ' Las cinco consultas y los parámetros, en una sola lectura.
        Dim consultas As New List(Of String) From {
            TextoConsulta(ConsultaResumen, fin), TextoConsulta(ConsultaDetalle, fin),
            ConAnio(ConsultaDevoluciones, fin), ConsultaMovimientos, ConsultaAntecedentes, ConsultaParametros
        }
        ' A parameter is added only when its name appears in the text, so the kdconfig query gets
        ' none. An empty branch means all branches.
        Dim tablas = LeerSoloLectura(c, consultas,
            Sub(cmd)
                Dim texto = cmd.CommandText
                If texto.Contains("@ini") Then _
                    cmd.Parameters.Add(New NpgsqlParameter("ini", NpgsqlDbType.Date) With {.Value = ini.Date})
                If texto.Contains("@fin") Then _
                    cmd.Parameters.Add(New NpgsqlParameter("fin", NpgsqlDbType.Date) With {.Value = fin.Date})
                If texto.Contains("@suc") Then _
                    cmd.Parameters.Add(New NpgsqlParameter("suc", NpgsqlDbType.Text) With {.Value = If(suc, "").Trim()})
                If texto.Contains("@cajera") Then _
                    cmd.Parameters.Add(New NpgsqlParameter("cajera", NpgsqlDbType.Text) With {.Value = If(cajera, "").Trim()})
            End Sub)
        ' The tables are taken by position, so the order of the consultas list must stay the same.
        Dim informe As New InformeBono With {.Resumen = tablas(0), .Detalle = tablas(1), .Devoluciones = tablas(2),
                                             .Movimientos = tablas(3), .Antecedentes = tablas(4)}
        ' The defaults written into the summary query come first. A kdconfig value with the same
        ' key, in any case, overrides them. Rows with an empty key are ignored.
        For Each defecto In ParametrosPorOmision()
            informe.Parametros(defecto.Key) = defecto.Value
        Next
        For Each fila As DataRow In tablas(5).Rows
            Dim clave As String = fila("cve").ToString().Trim()
            If clave <> "" Then informe.Parametros(clave) = fila("val").ToString().Trim()
        Next
        ' El tablero edita los resultados a mano.
        For Each tabla In {informe.Resumen, informe.Detalle, informe.Antecedentes}
            For Each columna As DataColumn In tabla.Columns
                columna.ReadOnly = False
            Next
        Next
        ' The order matters. Recalcular and MarcarRevisar read es_devolucion with CBool, so
        ' Explicar must have filled it first, or DBNull makes them throw.
        ProponerExplicaciones(informe)
        Recalcular(informe)
        Return informe
    End Function

    ' Las listas para elegir la cajera y la sucursal.
    Public Function ListarCajeros(c As ConexionKepler) As DataTable
        Dim consulta As String = "SELECT trim(k_cajero) AS cajero, trim(coalesce(k_nombre, '')) AS nombre FROM k95.pos95cajero ORDER BY 1"
        Return LeerSoloLectura(c, New List(Of String) From {consulta}, Nothing)(0)
    End Function

    Public Function ListarSucursales(c As ConexionKepler) As List(Of String)
        Dim consulta As String = "SELECT DISTINCT trim(k_sucursal) AS suc FROM k95.pos95cortes WHERE k_fecha >= current_date - 400 ORDER BY 1"
        Return LeerSoloLectura(c, New List(Of String) From {consulta}, Nothing)(0).AsEnumerable() _
            .Select(Function(r) r(0).ToString()).Where(Function(s) s <> "").ToList()
    End Function

    ''' <summary>Semana por omisión del informe: la que cierra el último viernes antes de hoy.</summary>
    Public Function UltimaSemanaCerrada(hoy As Date) As (DateTime, DateTime)
        ' Yesterday is the latest possible end. Run on a Friday, the week ends the previous
        ' Friday. Run on a Saturday, it ends the day before. The week runs Saturday to Friday.
        Dim fechaFin = hoy.Date.AddDays(-1)
        While fechaFin.DayOfWeek <> DayOfWeek.Friday : fechaFin = fechaFin.AddDays(-1) : End While
        Return (fechaFin.AddDays(-6), fechaFin)
    End Function

    ' La semana del bono para una nómina: la que cierra el último viernes hasta el fin de la nómina.
    Public Function SemanaDeBonoParaNomina(inicioNomina As Date, finNomina As Date) As (DateTime, DateTime)
        ' If the payroll ends on a Friday, that day is the end of the week.
        Dim fechaFin = finNomina.Date
        While fechaFin.DayOfWeek <> DayOfWeek.Friday : fechaFin = fechaFin.AddDays(-1) : End While
        Return (fechaFin.AddDays(-6), fechaFin)
    End Function

    ' Completa {AA} y {AA_ANT} en una consulta escrita en este módulo.
    Public Function ConAnio(texto As String, fin As Date) As String
        Dim aa = (fin.Year Mod 100).ToString("00", CultureInfo.InvariantCulture)
        Dim aaAnt = ((fin.Year - 1) Mod 100).ToString("00", CultureInfo.InvariantCulture)
        Return texto.Replace("{AA_ANT}", aaAnt).Replace("{AA}", aa)
    End Function

    ' El valor por omisión de cada parámetro, leído de la consulta del resumen.
    Public Function ParametrosPorOmision() As Dictionary(Of String, String)
        Dim defaults As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' This takes each parameter's default from the summary query text, in the shape cve =
        ' 'TOL_FALT' limit 1), '50'). If that shape changes, the default is lost, and Parametro
        ' throws unless kdconfig has the key.
        For Each m As Match In Regex.Matches(LeerRecurso(ConsultaResumen), "cve\s*=\s*'(\w+)'\s+limit 1\),\s*'([^']*)'\)")
            defaults(m.Groups(1).Value) = m.Groups(2).Value
        Next
        Return defaults
    End Function

    ''' <summary>Cómo se cobró la venta de una devolución cuando no fue sólo en efectivo, o "" si
    ''' fue sólo en efectivo.</summary>
    Private Function FormaNoEfectivo(tipoDevolucion As Integer, pago As String) As String
        ' Codes are trimmed and upper-cased. An empty list returns "", which is treated as paid in
        ' cash, unless the refund type is 1.
        Dim mov As List(Of String) = If(pago, "").Split(","c) _
            .Select(Function(x) x.Trim().ToUpperInvariant()).Where(Function(x) x <> "").ToList()
        ' The checks go in priority order: credit, then card, then transfer, then anything other
        ' than EFE.
        If tipoDevolucion = 1 OrElse mov.Contains("CRE") Then Return "a crédito"
        If mov.Any(Function(x) x = "TA" OrElse x = "TC" OrElse x = "TD") Then Return "con tarjeta"
        If mov.Contains("TRA") Then Return "por transferencia"
        ' Cualquier otra forma de pago que no sea efectivo.
        If mov.Any(Function(x) x <> "EFE") Then Return "no cobrada en efectivo"
        Return ""
    End Function

    ' Propone la explicación de los faltantes del detalle y de los antecedentes.
    Public Sub ProponerExplicaciones(inf As InformeBono)
        Explicar(inf, inf.Detalle)
        If inf.Antecedentes IsNot Nothing Then Explicar(inf, inf.Antecedentes)
    End Sub

    Private Sub Explicar(inf As InformeBono, d As DataTable)
        If Not d.Columns.Contains("dev_folio") Then d.Columns.Add("dev_folio", GetType(String))
        If Not d.Columns.Contains("explica") Then d.Columns.Add("explica", GetType(String))
        If Not d.Columns.Contains("es_devolucion") Then d.Columns.Add("es_devolucion", GetType(Boolean))
        Dim tolerancia As Decimal = inf.Parametro("TOL_FALT")
        ' Each refund or movement can explain only one shortfall. The set lives for one call, so
        ' Detalle and Antecedentes each draw from all refunds and movements separately.
        Dim usadas As New HashSet(Of String)()
        For Each r As DataRow In d.Rows
            ' Every call clears all explanations first, including ones marked by hand on the
            ' dashboard, and then proposes them again from scratch.
            r("es_devolucion") = False
            r("dev_folio") = DBNull.Value : r("explica") = DBNull.Value
        Next
        ' Shortfalls are taken largest first, so the biggest one gets first pick of the refunds
        ' and movements. Only rows short by more than the tolerance are candidates. For example,
        ' with TOL_FALT 10, a falsob of -8 is never explained.
        Dim candidaturas = (From r In d.AsEnumerable() Where Dec(r("falsob")) < -tolerancia Order By Dec(r("falsob"))).ToList()
        For Each r In candidaturas
            Dim AF As Decimal = -Dec(r("falsob")), dev As Decimal = Dec(r("devoluciones"))
            Dim suc As String = r("sucursal").ToString().Trim(), caja As String = r("caja").ToString().Trim()
            Dim apertura As String = r("apertura").ToString().Trim()
            Dim fecha As Date = CDate(r("fecha")).Date
            Dim candidatas As New List(Of Explicacion)()
            For Each dv As DataRow In inf.Devoluciones.Rows
                If dv("suc").ToString().Trim() <> suc Then Continue For
                If CDate(dv("fecha")).Date <> fecha Then Continue For
                Dim dvFolio As String = "D:" & suc & "|" & dv("folio").ToString()
                If usadas.Contains(dvFolio) Then Continue For
                Dim dvImporte As Decimal = Dec(dv("importe")), usuario As String = $"{dv("usuario")} {dv("hora")}".Trim()
                ' Strength 1 is a refund, on the shift's date, of a sale from an earlier day whose
                ' amount matches the shortfall within tolerance. When the sale was not found,
                ' fecha_venta is null and this case is skipped.
                If Not IsDBNull(dv("fecha_venta")) AndAlso CDate(dv("fecha_venta")).Date < fecha _
                AndAlso Math.Abs(AF - dvImporte) <= tolerancia Then
                    candidatas.Add(New Explicacion With {.Clave = dvFolio, .Folio = dv("folio").ToString(),
                        .Fuerza = 1, .Resto = AF - dvImporte,
                        .Texto = $"Devolución {dv("folio")} de una venta del {CDate(dv("fecha_venta")):dd/MM/yyyy} ({dvImporte.ToString("N2", CultureInfo.InvariantCulture)}) · {usuario}"})
                End If
                Dim forma As String = FormaNoEfectivo(Convert.ToInt32(dv("tipo")), dv("pago_venta").ToString())
                ' Venta no cobrada sólo en efectivo: el faltante puede ser el importe de la devolución,
                ' solo o junto con las devoluciones del corte.
                If forma <> "" Then
                    ' The shortfall may equal the refund alone, or the refund plus the shift's own
                    ' refunds. For example, shortfall 500, refund 300 and shift refunds 200 give a
                    ' remainder of 0 on the second try. Each try that fits adds a strength-3
                    ' candidate.
                    Dim recortes() As Decimal = {AF - dvImporte, AF - dvImporte - dev}
                    For Each r2 In recortes
                        If Math.Abs(r2) <= tolerancia Then candidatas.Add(New Explicacion With {
                            .Clave = dvFolio, .Folio = dv("folio").ToString(), .Fuerza = 3, .Resto = r2,
                            .Texto = $"Devolución {dv("folio")} de una venta {forma} ({dvImporte.ToString("N2", CultureInfo.InvariantCulture)}) · {usuario}"})
                    Next
                End If
            Next
            ' Un depósito o cobro que debió ser retiro cuenta doble: el faltante es dos veces su monto.
            If inf.Movimientos IsNot Nothing Then
                For Each mt As DataRow In inf.Movimientos.Rows
                    If mt("suc").ToString() <> suc OrElse mt("caja").ToString() <> caja _
                       OrElse mt("apertura").ToString() <> apertura Then Continue For
                    Dim monto As Decimal = Dec(mt("monto"))
                    ' The key includes the hour and the amount. Two movements of the same amount
                    ' at the same hour on one opening share a key, so only one of them can be
                    ' used.
                    Dim movClave As String = $"M:{suc}|{caja}|{apertura}|{mt("hora")}|{monto}"
                    ' Strength 2 needs the shortfall to be about twice the movement. For example,
                    ' shortfall 400 and a deposit of 200 leave a remainder of 0. A deposit of 197
                    ' with tolerance 5 leaves 6 and does not qualify.
                    If usadas.Contains(movClave) OrElse Math.Abs(AF - 2 * monto) > tolerancia Then Continue For
                    Dim tipo As String = If(mt("mov").ToString() = "DEP", "Depósito", "Cobro")
                    candidatas.Add(New Explicacion With {
                        .Clave = movClave,
                        .Folio = $"{mt("mov")} {monto.ToString("N2", CultureInfo.InvariantCulture)}",
                        .Fuerza = 2, .Resto = AF - 2 * monto,
                        .Texto = $"{tipo} de {monto.ToString("N2", CultureInfo.InvariantCulture)} que debió ser retiro (cuenta doble) · {mt("quien")} {mt("hora")}".Trim()})
                Next
            End If
            ' Se toma la de menor Fuerza y, entre ellas, la que deja menos resto.
            Dim mejor As Explicacion = candidatas.OrderBy(Function(x) x.Fuerza).ThenBy(Function(x) Math.Abs(x.Resto)).FirstOrDefault()
            If mejor IsNot Nothing Then
                usadas.Add(mejor.Clave) : r("dev_folio") = mejor.Folio : r("explica") = mejor.Texto : r("es_devolucion") = True
            End If
        Next
    End Sub

    ''' <summary>Marca los faltantes graves (más de 10 veces la tolerancia y sin explicación) que hay
    ''' que revisar: si ese día otras cajas de la sucursal también quedaron cortas, o si el faltante
    ''' pasa de 20 tolerancias y de 5 veces el mayor de las 8 semanas anteriores. En el resumen
    ''' quedan `revisar` y `antecedente` (los faltantes sin explicar de las 8 semanas).
    ''' Sólo marca; no cambia los importes.</summary>
    Public Sub MarcarRevisar(inf As InformeBono)
        Dim det = inf.Detalle, res = inf.Resumen
        If Not det.Columns.Contains("revisar") Then det.Columns.Add("revisar", GetType(String))
        If Not res.Columns.Contains("revisar") Then res.Columns.Add("revisar", GetType(String))
        If Not res.Columns.Contains("antecedente") Then res.Columns.Add("antecedente", GetType(String))
        Dim tolerancia As Decimal = inf.Parametro("TOL_FALT")
        ' Un faltante grave: más de 10 veces la tolerancia y sin explicación.
        Dim umbralGrave As Decimal = 10 * tolerancia
        ' The threshold is ten times the tolerance. With TOL_FALT 10, only an unexplained
        ' shortfall above 100 is serious.
        Dim esGrave As Func(Of DataRow, Boolean) =
            Function(t) Not CBool(t("es_devolucion")) AndAlso -Dec(t("falsob")) > umbralGrave
        Dim via As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        Dim nGraves As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim sumaGraves As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        If inf.Antecedentes IsNot Nothing Then
            For Each t As DataRow In inf.Antecedentes.Rows
                ' Los faltantes ya explicados no cuentan en los antecedentes.
                If t.Table.Columns.Contains("es_devolucion") AndAlso Not IsDBNull(t("es_devolucion")) AndAlso CBool(t("es_devolucion")) Then Continue For
                Dim c As String = t("cajera").ToString().Trim()
                Dim af As Decimal = -Dec(t("falsob"))
                ' The highest shortfall starts at 0, so a cashier with only surpluses has 0.
                ' nGraves counts shortfalls above the tolerance, not above the serious threshold.
                If Not via.ContainsKey(c) Then
                    via(c) = 0 : nGraves(c) = 0 : sumaGraves(c) = 0
                End If
                If af > via(c) Then via(c) = af
                If af > tolerancia Then
                    nGraves(c) += 1 : sumaGraves(c) += af
                End If
            Next
        End If
        For Each r As DataRow In det.Rows
            Dim avisos As New List(Of String)()
            r("revisar") = DBNull.Value
            If esGrave(r) Then
                Dim af As Decimal = -Dec(r("falsob"))
                Dim suc As String = r("sucursal").ToString().Trim(), caja As String = r("caja").ToString().Trim()
                Dim fecha As Date = CDate(r("fecha")).Date
                Dim ese As String = r("cajera").ToString().Trim()
                ' This lists other registers in the same branch on the same day that are also
                ' seriously short. Another cashier on the same register does not count.
                Dim otras = (From t In det.AsEnumerable() Where t IsNot r AndAlso t("sucursal").ToString().Trim() = suc AndAlso CDate(t("fecha")).Date = fecha AndAlso t("caja").ToString().Trim() <> caja AndAlso esGrave(t)).ToList()
                If otras.Count > 0 _
                    Then avisos.Add("ese día también quedó corta " & String.Join(", ", otras.Select(Function(o) $"{o("caja").ToString().Trim()} ({(-Dec(o("falsob"))).ToString("N2", CultureInfo.InvariantCulture)})")))
                Dim saliaVia As Decimal = If(via.ContainsKey(ese), via(ese), 0D)
                ' Both conditions must hold. With tolerance 10, the shortfall must exceed 200 and
                ' also five times the larger of the previous highest and the tolerance. A previous
                ' highest of 30 needs more than 200, and 60 needs more than 300.
                If af > 2 * umbralGrave AndAlso af > 5 * Math.Max(saliaVia, tolerancia) _
                        Then avisos.Add($"muy por encima de lo normal: su mayor faltante de las 8 semanas anteriores fue {Math.Max(saliaVia, 0D).ToString("N2", CultureInfo.InvariantCulture)}")
            End If
            If avisos.Count > 0 Then r("revisar") = String.Join("; ", avisos)
        Next
        For Each r As DataRow In res.Rows
            Dim c As String = r("cajera").ToString().Trim()
            Dim faltas = (From t In det.AsEnumerable() Where String.Equals(t("cajera").ToString().Trim(), c, StringComparison.OrdinalIgnoreCase) AndAlso Not IsDBNull(t("revisar"))).ToList()
            If faltas.Count = 0 Then
                r("revisar") = DBNull.Value
            Else
                r("revisar") = String.Join(" | ", faltas.Select(Function(t) $"{CDate(t("fecha")):dd/MM} {t("caja").ToString().Trim()} {(-Dec(t("falsob"))).ToString("N2", CultureInfo.InvariantCulture)}: {t("revisar")}"))
            End If
            r("antecedente") = If(nGraves.ContainsKey(c) AndAlso nGraves(c) > 0,
                $"{nGraves(c)} faltantes sin explicar ({sumaGraves(c).ToString("N2", CultureInfo.InvariantCulture)}) en 8 sem.", "ningún faltante sin explicar en 8 sem.")
        Next
    End Sub

    Public Sub Recalcular(inf As InformeBono)
        MarcarRevisar(inf)
        Dim res = inf.Resumen
        ' La primera vez se guarda lo que calculó Kepler (descuento, bono por faltante, total y
        ' motivo) antes de recalcular con los parámetros y las explicaciones.
        If Not res.Columns.Contains("desc_kepler") Then
            res.Columns.Add("desc_kepler", GetType(Decimal))
            res.Columns.Add("bono_falsob_kepler", GetType(Decimal))
            res.Columns.Add("total_kepler", GetType(Decimal))
            res.Columns.Add("porque_kepler", GetType(String))
            res.Columns.Add("devoluciones_excusadas", GetType(String))
            For Each rA As DataRow In res.Rows
                rA("desc_kepler") = Dec(rA("descontar"))
                rA("bono_falsob_kepler") = Dec(rA("bono_falsob"))
                rA("total_kepler") = Dec(rA("total"))
                rA("porque_kepler") = rA("porque").ToString()
            Next
        End If
        Dim falsobFijo As Decimal = inf.Parametro("BONO_FALSOB")
        Dim minDias As Decimal = inf.Parametro("MIN_DIAS")
        For Each r As DataRow In res.Rows
            Dim c As String = r("cajera").ToString().Trim()
            ' Sólo se descuentan los faltantes que no explica una devolución o un movimiento.
            Dim rCaja = (From t In inf.Detalle.AsEnumerable() Where String.Equals(t("cajera").ToString().Trim(), c, StringComparison.OrdinalIgnoreCase)).ToList()
            ' A shift marked by hand with no explanation text shows as "marcado a mano".
            Dim excusadas = (From t In rCaja Where CBool(t("es_devolucion"))).ToList()
            Dim sinDevolucion = (From t In rCaja Where Not CBool(t("es_devolucion"))).ToList()
            ' The deduction is the sum of the detail's descontar over the shifts that are not
            ' excused. The summary's own descontar from the query is replaced.
            Dim descontar As Decimal = sinDevolucion.Sum(Function(t) Dec(t("descontar")))
            Dim bonoDev As Decimal = Dec(r("bono_devoluciones"))
            ' El bono por devoluciones y el de partidas vienen de la consulta.
            Dim bonoPartidas As Decimal = Dec(r("bono_partidas"))
            ' The flat shortfall bonus is paid only when nothing is deducted. Any deduction, even
            ' 0.01, drops it to 0.
            Dim bonoFalsob As Decimal = If(descontar = 0, falsobFijo, 0D)
            ' Con menos días que MIN_DIAS no hay bono.
            Dim dias As Integer = Convert.ToInt32(r("dias"))
            ' Below MIN_DIAS the total is 0, but descontar is still written and will still be
            ' sent. For example, with MIN_DIAS 4, a cashier with 3 days gets total 0 and the
            ' reason "Solo 3 dias".
            Dim coja As Boolean = dias < minDias
            r("descontar") = descontar
            r("bono_falsob") = bonoFalsob
            ' Example: devoluciones bonus 100, partidas bonus 50 and BONO_FALSOB 150, with nothing
            ' deducted, give a total of 300.
            r("total") = If(coja, 0D, bonoDev + bonoFalsob + bonoPartidas)
            Dim motivos As New List(Of String)()
            If coja Then motivos.Add("Solo " & dias & " dias")
            If bonoDev = 0 Then motivos.Add("Devoluciones")
            If bonoFalsob = 0 Then motivos.Add("Faltante")
            If bonoPartidas = 0 Then motivos.Add("Partidas")
            r("porque") = If(motivos.Count = 0, "Completo", String.Join(" - ", motivos))
            r("devoluciones_excusadas") = String.Join("; ",
                excusadas.Select(Function(t) $"{CDate(t("fecha")):dd/MM} faltante {Dec(t("descontar")).ToString("N2", CultureInfo.InvariantCulture)}: {If(IsDBNull(t("explica")), "marcado a mano", t("explica").ToString())}"))
        Next
    End Sub

    ' Lo que ya está capturado en la prenómina del periodo para un empleado: si hay algo, la suma
    ' de los bonos y la de los descuentos.
    Public Function CapturadoEnNomina(cn As MySqlConnection, idEmpleado As Integer, fechaReferencia As Date) As (Boolean, Decimal, Decimal)
        Dim ligas As Dictionary(Of String, Integer) = VinculosConceptos(cn)
        ' With no linked concept, this reports nothing captured without reading the period.
        If ligas.Count = 0 Then Return (False, 0D, 0D)
        AsegurarTabla(cn, "prenomina_capturas")
        Dim periodo = PeriodoDeNomina(cn, idEmpleado, fechaReferencia)
        Dim hay As Boolean = False
        Dim bonos As Decimal = 0D
        Dim descuentos As Decimal = 0D
        For Each rb In Resultados
            Dim idConcepto As Integer
            If Not ligas.TryGetValue(rb.Clave, idConcepto) Then Continue For
            Using cmd As New MySqlCommand(
                "SELECT IFNULL(pc.valor,0), IFNULL(pc.factor,0), IFNULL(c.factor,0), UPPER(IFNULL(c.tipo_calculo,'')) FROM prenomina_capturas pc " &
                "JOIN conceptos_nomina c ON c.id = pc.id_concepto_nomina WHERE pc.id_empleado_real=@e AND pc.id_concepto_nomina=@c " &
                "AND pc.fecha_inicio=@i AND pc.fecha_fin=@f AND pc.activo=1 AND IFNULL(pc.cancelado,0)=0 LIMIT 1", cn)
                cmd.Parameters.Add("@e", MySqlDbType.Int32).Value = idEmpleado
                cmd.Parameters.Add("@c", MySqlDbType.Int32).Value = idConcepto
                cmd.Parameters.Add("@i", MySqlDbType.Date).Value = periodo.Inicio
                cmd.Parameters.Add("@f", MySqlDbType.Date).Value = periodo.Fin
                Using dr = cmd.ExecuteReader()
                    ' Leaving here closes the reader and moves on to the next result. A result
                    ' with no active, non-cancelled capture adds nothing.
                    If Not dr.Read() Then Continue For
                    hay = True
                    Dim valor As Decimal = Convert.ToDecimal(dr(0))
                    Dim factor As Decimal = Convert.ToDecimal(dr(1))
                    Dim baseConcepto As Decimal = Convert.ToDecimal(dr(2))
                    Dim tipoCalculo As String = dr.GetString(3)
                    ' For FACTOR or DIAS concepts, the amount is the factor, or valor when the
                    ' factor is 0, times the concept's base. For example, factor 2.5 and base 120
                    ' give 300. Otherwise it is valor.
                    Dim importe As Decimal = If((tipoCalculo.Contains("FACTOR") OrElse tipoCalculo.Contains("DIAS")) AndAlso baseConcepto > 0,
                        If(factor > 0, factor, valor) * baseConcepto, valor)
                    If rb.TipoConcepto = "BONO" Then
                        bonos += importe
                    Else
                        descuentos += importe
                    End If
                End Using
            End Using
        Next
        Return (hay, bonos, descuentos)
    End Function

    '' =====================================================================
    '' Vínculos con la nómina: cajera -> empleado, resultado -> concepto.
    '' =====================================================================

    Public Sub AsegurarTablas(cn As MySqlConnection)
        AsegurarTabla(cn, "kepler_cajeros")
        AsegurarTabla(cn, "kepler_bono_conceptos")
    End Sub

    Public Function VinculosCajeros(cn As MySqlConnection) As Dictionary(Of String, Integer)
        Dim res As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New MySqlCommand("SELECT k_cajero, id_empleado_real FROM kepler_cajeros WHERE id_empleado_real IS NOT NULL", cn)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' Keys are compared without regard to case. A repeated code keeps the last
                    ' row.
                    res(dr.GetString(0)) = dr.GetInt32(1)
                End While
            End Using
        End Using
        Return res
    End Function

    ' Sin empleado (id <= 0) se borra el vínculo de la cajera.
    Public Sub GuardarVinculoCajero(cn As MySqlConnection, cajero As String, nombreKepler As String, idEmpleado As Integer)
        ' An id of 0 or less deletes the link instead of saving it.
        If idEmpleado <= 0 Then
            Using cmd As New MySqlCommand("DELETE FROM kepler_cajeros WHERE k_cajero=@c", cn)
                cmd.Parameters.Add("@c", MySqlDbType.VarChar).Value = cajero.Trim()
                cmd.ExecuteNonQuery()
            End Using
            Return
        End If
        Using cmd As New MySqlCommand("INSERT INTO kepler_cajeros(k_cajero, nombre_kepler, id_empleado_real, usuario) " &
                                      "VALUES(@c, @n, @e, @u) ON DUPLICATE KEY UPDATE nombre_kepler=@n, id_empleado_real=@e, usuario=@u", cn)
            cmd.Parameters.Add("@c", MySqlDbType.VarChar).Value = cajero.Trim()
            cmd.Parameters.Add("@n", MySqlDbType.VarChar).Value = If(nombreKepler, "").Trim()
            cmd.Parameters.Add("@e", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@u", MySqlDbType.VarChar).Value = If(Sesion.NombreUsuarioActual, "")
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Qué concepto de nómina recibe cada resultado del informe: clave del resultado -> id de
    ' `conceptos_nomina`.
    Public Function VinculosConceptos(cn As MySqlConnection) As Dictionary(Of String, Integer)
        Dim res As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New MySqlCommand("SELECT resultado, id_concepto_nomina FROM kepler_bono_conceptos WHERE id_concepto_nomina IS NOT NULL", cn)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    res(dr.GetString(0)) = dr.GetInt32(1)
                End While
            End Using
        End Using
        Return res
    End Function

    ' Sin concepto (id <= 0) se borra el vínculo de ese resultado.
    Public Sub GuardarVinculoConcepto(cn As MySqlConnection, resultado As String, idConcepto As Integer)
        ' An id of 0 or less deletes the link for that result.
        If idConcepto <= 0 Then
            Using cmd As New MySqlCommand("DELETE FROM kepler_bono_conceptos WHERE resultado=@r", cn)
                cmd.Parameters.Add("@r", MySqlDbType.VarChar).Value = resultado
                cmd.ExecuteNonQuery()
            End Using
            Return
        End If
        Using cmd As New MySqlCommand("INSERT INTO kepler_bono_conceptos(resultado, id_concepto_nomina, usuario) " &
                                      "VALUES(@r, @c, @u) ON DUPLICATE KEY UPDATE id_concepto_nomina=@c, usuario=@u", cn)
            cmd.Parameters.Add("@r", MySqlDbType.VarChar).Value = resultado
            cmd.Parameters.Add("@c", MySqlDbType.Int32).Value = idConcepto
            cmd.Parameters.Add("@u", MySqlDbType.VarChar).Value = If(Sesion.NombreUsuarioActual, "")
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Los conceptos activos y editables en prenómina de un tipo, sin los de préstamo.
    Public Function ConceptosElegibles(cn As MySqlConnection, tipo As String) As DataTable
        Dim dt As New DataTable()
        Using da As New MySqlDataAdapter(
            "SELECT id, nombre, tipo, tipo_calculo, IFNULL(factor,0) AS factor FROM conceptos_nomina " &
            "WHERE IFNULL(activo,1)=1 AND IFNULL(editable_prenomina,0)=1 AND UPPER(tipo)=@t " &
            "AND UPPER(IFNULL(tipo_aplicacion,'')) <> 'PRESTAMO' ORDER BY nombre", cn)
            da.SelectCommand.Parameters.Add("@t", MySqlDbType.VarChar).Value = tipo.ToUpperInvariant()
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ' Un nombre reducido a sus palabras, en mayúsculas y sin acentos, para comparar los nombres
    ' de Kepler con los de la nómina.
    Public Function Palabras(texto As String) As List(Of String)
        Dim buf As New StringBuilder()
        ' FormD separa los acentos, que se quitan; lo que no es letra queda como espacio.
        Dim d = If(texto, "").Normalize(System.Text.NormalizationForm.FormD)
        For Each ch As Char In d
            If CharUnicodeInfo.GetUnicodeCategory(ch) <> UnicodeCategory.NonSpacingMark _
                Then buf.Append(If(Char.IsLetter(ch), Char.ToUpperInvariant(ch), " "c))
        Next
        Return buf.ToString().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    ' Propone el id del empleado de una cajera: cada palabra de 3 o más letras de la cajera debe
    ' ser el inicio de alguna palabra del empleado. Si más de un empleado cuadra, no propone nada.
    Public Function ProponerEmpleado(nombreKepler As String, empleados As DataTable, columnaId As String, columnaNombre As String) As Integer
        ' Words shorter than 3 letters are ignored. A name made only of such words proposes
        ' nothing.
        Dim palabrasCajera = (From p In Palabras(nombreKepler) Where p.Length >= 3).ToList()
        If palabrasCajera.Count = 0 Then Return 0
        Dim id As Integer = 0
        For Each fila As DataRow In empleados.Rows
            Dim palabrasEmp As List(Of String) = Palabras(fila(columnaNombre).ToString())
            ' Prefix match: the cashier word GUAD matches GUADALUPE, but LUPE does not.
            If palabrasCajera.All(Function(b) palabrasEmp.Any(Function(p) p.StartsWith(b, StringComparison.Ordinal))) Then
                ' A second match makes it ambiguous, so nothing is proposed.
                If id <> 0 Then Return 0
                id = Convert.ToInt32(fila(columnaId))
            End If
        Next
        Return id
    End Function

    ' Propone el concepto cuyo nombre trae la `Pista' del resultado; sólo si hay uno solo.
    Public Function ProponerConcepto(r As ResultadoBono, conceptos As DataTable) As Integer
        Dim candidatos = (From f In conceptos.AsEnumerable()
                          Where String.Join(" ", Palabras(f("nombre").ToString())).Contains(r.Pista)).ToList()
        If candidatos.Count <> 1 Then Return 0
        Return Convert.ToInt32(candidatos(0)("id"))
    End Function

    ' El periodo de nómina de la sucursal del empleado que contiene la fecha.
    Public Function PeriodoDeNomina(cn As MySqlConnection, idEmpleado As Integer, fechaReferencia As Date) As (Inicio As Date, Fin As Date, IdSucursal As Integer)
        Dim idSucursal As Integer = 0
        Using cmd As New MySqlCommand("SELECT IFNULL(id_sucursal,0) FROM empleadosreal WHERE id=@id", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleado
            Dim valor As Object = cmd.ExecuteScalar()
            ' An unknown employee or a missing branch uses branch 0 to choose the period
            ' configuration.
            If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then idSucursal = Convert.ToInt32(valor)
        End Using
        Dim configuracion = NominaSucursalService.ObtenerConfiguracionPeriodo(cn, idSucursal)
        Dim rango = NominaSucursalService.PeriodoQueContiene(fechaReferencia.Date, configuracion.Item1, configuracion.Item2)
        Return (rango.Item1, rango.Item2, idSucursal)
    End Function

    ' =====================================================================
    ' Envío de los resultados a la prenómina, como capturas (prenomina_capturas) del periodo
    ' de nómina que contiene el fin de la semana del informe.
    ' =====================================================================

    Public Class ResultadoEnvio
        Public Property Nuevas As Integer          ' capturas nuevas
        Public Property Actualizadas As Integer    ' ya estaban y se cambió su valor
        Public Property SinCambio As Integer       ' ya estaban, mismo valor, no se tocaron
        Public Property Empleados As Integer       ' empleados a los que se les cargó algo
        Public ReadOnly Property Omitidos As New List(Of String)
        ' Los periodos de nómina a los que se envió.
        Public ReadOnly Property Periodos As New SortedSet(Of String)
        ''' <summary>Resumen legible de lo que pasó.</summary>
        Public Function Describir() As String
            Dim s As New StringBuilder()
            s.AppendLine($"{Empleados} empleado(s): {Nuevas} captura(s) nueva(s), {Actualizadas} actualizada(s), {SinCambio} sin cambio.")
            If Periodos.Count > 0 Then s.AppendLine("Nómina: " & String.Join(", ", Periodos) & ".")
            If Omitidos.Count > 0 Then
                s.AppendLine()
                s.AppendLine("No se enviaron:")
                For Each o In Omitidos : s.AppendLine("  · " & o) : Next
            End If
            Return s.ToString().TrimEnd()
        End Function
    End Class

    ''' <summary>Envía el bono de las cajeras elegidas a la prenómina del periodo que contiene el fin
    ''' de la semana, como capturas en `prenomina_capturas` de los conceptos ligados a cada resultado.
    ''' Si el concepto se calcula por FACTOR o DIAS, el importe va en 0 y la cantidad en el factor.
    ''' No toca una prenómina cerrada ni una captura dada de baja a mano.</summary>
    Public Function EnviarANomina(cn As MySqlConnection, resumen As DataTable, cajeras As IEnumerable(Of String), ini As Date, fin As Date) As ResultadoEnvio
        AsegurarTablas(cn)
        AsegurarTabla(cn, "prenomina_capturas")
        modBitacoraNomina.AsegurarTablaBitacora(cn)
        Dim res As New ResultadoEnvio()
        Dim seleccionadas As New HashSet(Of String)(cajeras.Select(Function(x) x.Trim()), StringComparer.OrdinalIgnoreCase)
        Dim ligas As Dictionary(Of String, Integer) = VinculosCajeros(cn)
        Dim ligasNomina As Dictionary(Of String, Integer) = VinculosConceptos(cn)
        ' With no result linked to a concept, nothing could be sent, so this stops before touching
        ' the payroll data.
        If ligasNomina.Count = 0 Then Throw New InvalidOperationException("Ningún resultado del informe está ligado a un concepto de nómina (Kepler > Vínculos).")
        ' Los conceptos ligados que están activos: nombre, si se calcula por FACTOR o DIAS, su
        ' factor y si es editable en prenómina.
        Dim datosConcepto As New Dictionary(Of Integer, (Nombre As String, FacDAS As Boolean, Base As Decimal, Editable As Boolean))
        For Each idC In ligasNomina.Values.Distinct()
            Using cmdC As New MySqlCommand("SELECT nombre, UPPER(IFNULL(tipo_calculo,'')), IFNULL(factor,0), IFNULL(editable_prenomina,0), IFNULL(activo,1) FROM conceptos_nomina WHERE id=@id", cn)
                cmdC.Parameters.Add("@id", MySqlDbType.Int32).Value = idC
                Using dr = cmdC.ExecuteReader()
                    ' Only active concepts are kept. A linked concept that is missing or inactive
                    ' is reported later for each employee.
                    If dr.Read() AndAlso Convert.ToInt32(dr(4)) = 1 Then
                        Dim tc As String = dr.GetString(1)
                        datosConcepto(idC) = (dr.GetString(0), tc.Contains("FACTOR") OrElse tc.Contains("DIAS"),
                            Convert.ToDecimal(dr(2)), Convert.ToInt32(dr(3)) = 1)
                    End If
                End Using
            End Using
        Next
        ' Los totales de cada resultado, sumados por empleado.
        Dim porEmp As New Dictionary(Of Integer, (Totales As Dictionary(Of String, Decimal), Cajeras As List(Of String)))
        Dim nota As New Dictionary(Of Integer, List(Of String))
        For Each r As DataRow In resumen.Rows
            Dim c As String = r("cajera").ToString().Trim()
            If Not seleccionadas.Contains(c) Then Continue For
            Dim idEmp As Integer
            If Not ligas.TryGetValue(c, idEmp) Then res.Omitidos.Add($"{c}: no está ligado a un empleado.") : Continue For
            ' Several cashier codes linked to one employee add up into a single capture per
            ' concept.
            If Not porEmp.ContainsKey(idEmp) Then porEmp(idEmp) = (New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase), New List(Of String)())
            Dim acum = porEmp(idEmp) : acum.Cajeras.Add(c)
            If resumen.Columns.Contains("devoluciones_excusadas") AndAlso r("devoluciones_excusadas").ToString() <> "" Then
                If Not nota.ContainsKey(idEmp) Then nota(idEmp) = New List(Of String)()
                nota(idEmp).Add(r("devoluciones_excusadas").ToString())
            End If
            ' Con el total en cero no se paga ningún bono; el descuento sí va.
            Dim todo As Decimal = Dec(r("total"))
            For Each rs In Resultados
                ' Every Clave in Resultados must be a column of the summary, or this indexer
                ' throws.
                Dim v As Decimal = Dec(r(rs.Clave))
                ' When the total is 0 (too few days, or every bonus at 0), no bonus is sent, but
                ' the deduction still goes.
                If rs.TipoConcepto = "BONO" AndAlso todo = 0 Then v = 0
                acum.Totales(rs.Clave) = If(acum.Totales.ContainsKey(rs.Clave), acum.Totales(rs.Clave), 0D) + v
            Next
        Next
        Using tx = cn.BeginTransaction()
            For Each par In porEmp
                Dim idEmp = par.Key, totales = par.Value.Totales, cajerasEmp = String.Join("+", par.Value.Cajeras)
                ' The pay period is the one that contains the end of the report week, in the
                ' employee's branch.
                Dim periodo = PeriodoDeNomina(cn, idEmp, fin)
                If PrenominaCerrada(cn, tx, periodo.IdSucursal, periodo.Inicio, periodo.Fin) Then res.Omitidos.Add($"{cajerasEmp}: la prenómina del {periodo.Inicio:dd/MM/yyyy} al {periodo.Fin:dd/MM/yyyy} ya está cerrada.") : Continue For
                ' An employee is counted once the period is open, even if every concept is later
                ' skipped.
                res.Empleados += 1
                res.Periodos.Add($"{periodo.Inicio:dd/MM/yyyy} al {periodo.Fin:dd/MM/yyyy}")
                ' La nota de la captura dice que viene de Kepler y qué faltantes no se descontaron.
                Dim nDev As String = $"Kepler: bono de cajeros del {ini:dd/MM/yyyy} al {fin:dd/MM/yyyy} ({cajerasEmp})"
                If nota.ContainsKey(idEmp) Then nDev &= ". No se descontó: " & String.Join("; ", nota(idEmp))
                ' The note is kept to 250 characters: 247 plus "...".
                If nDev.Length > 250 Then nDev = nDev.Substring(0, 247) & "..."
                For Each rb In Resultados
                    Dim idConcepto As Integer
                    If Not ligasNomina.TryGetValue(rb.Clave, idConcepto) Then Continue For
                    If Not datosConcepto.ContainsKey(idConcepto) Then res.Omitidos.Add($"{cajerasEmp}: el concepto ligado a '{rb.Titulo}' ya no existe o está inactivo.") : Continue For
                    Dim c = datosConcepto(idConcepto)
                    If Not c.Editable Then res.Omitidos.Add($"{cajerasEmp}: '{c.Nombre}' no es editable en prenómina; la nómina no leería el importe.") : Continue For
                    ' Rounds half away from zero, so 12.345 becomes 12.35.
                    Dim valor As Decimal = Math.Round(totales(rb.Clave), 2, MidpointRounding.AwayFromZero)
                    ' Concepto por FACTOR o DIAS: el importe va en 0 y la cantidad en el factor.
                    Dim vv = valor
                    Dim xx As Object = DBNull.Value
                    If c.FacDAS AndAlso c.Base > 0 Then
                        vv = 0
                        ' For a concept calculated by FACTOR or DIAS, the amount is turned into a
                        ' quantity of the concept's base. For example, 300 with base 120 gives
                        ' factor 2.5, rounded to 4 decimals, and valor 0.
                        xx = Math.Round(valor / c.Base, 4, MidpointRounding.AwayFromZero)
                    End If
                    Dim ya = CapturaExistente(cn, tx, idEmp, idConcepto, periodo.Inicio, periodo.Fin)
                    ' A capture marked cancelled is never overwritten, whatever the new value.
                    If ya.existe AndAlso ya.canceladaMano Then res.Omitidos.Add($"{cajerasEmp}: '{c.Nombre}' se dio de baja a mano en esa prenómina; no se tocó.") : Continue For
                    ' No new capture is made for 0. An existing one is updated to 0 instead of
                    ' being deleted.
                    If Not ya.existe AndAlso valor = 0 Then Continue For
                    Dim yaValor As Decimal = If(ya.existe, ya.valor, 0D)
                    Dim yaXX As Decimal = If(ya.existe, ya.xx, 0D)
                    ' A factor stored as NULL reads as 0, so it matches a DBNull factor, and an
                    ' unchanged capture is counted without writing.
                    If ya.existe AndAlso yaValor = vv AndAlso yaXX = If(IsDBNull(xx), 0D, CDec(xx)) Then res.SinCambio += 1 : Continue For
                    ' Una captura por empleado, concepto y periodo; nunca se borra.
                    Using cmd5 As New MySqlCommand(
                        "INSERT INTO prenomina_capturas(id_empleado_real, id_concepto_nomina, fecha_inicio, fecha_fin, valor, factor, aprobado_regla, autorizo_nota, " &
                        "autorizo_usuario, cancelado, activo) VALUES(@e, @c, @i, @f, @v, @x, 0, @n, @u, 0, 1) " &
                        "ON DUPLICATE KEY UPDATE valor=@v, factor=@x, autorizo_nota=@n, autorizo_usuario=@u, activo=1, updated_at=NOW()", cn, tx)
                        cmd5.Parameters.Add("@e", MySqlDbType.Int32).Value = idEmp
                        cmd5.Parameters.Add("@c", MySqlDbType.Int32).Value = idConcepto
                        cmd5.Parameters.Add("@i", MySqlDbType.Date).Value = periodo.Inicio
                        cmd5.Parameters.Add("@f", MySqlDbType.Date).Value = periodo.Fin
                        cmd5.Parameters.Add("@v", MySqlDbType.Decimal).Value = vv
                        cmd5.Parameters.Add("@x", MySqlDbType.Decimal).Value = xx
                        cmd5.Parameters.Add("@n", MySqlDbType.VarChar).Value = nDev
                        cmd5.Parameters.Add("@u", MySqlDbType.VarChar).Value = If(Sesion.NombreUsuarioActual, "")
                        cmd5.ExecuteNonQuery()
                    End Using
                    If ya.existe Then res.Actualizadas += 1 Else res.Nuevas += 1
                    ' The id is read back inside the same transaction, so it is found whether the
                    ' row was inserted or updated.
                    Dim idCap As Integer = CapturaExistente(cn, tx, idEmp, idConcepto, periodo.Inicio, periodo.Fin).id
                    ' Bitácora: quién lo mandó, de dónde sale y el valor anterior.
                    modBitacoraNomina.RegistrarBitacora(cn, "BONO_CAJEROS_KEPLER", "prenomina_capturas", idCap,
                        $"{nDev}. Concepto: {c.Nombre}, periodo: {periodo.Inicio:dd/MM/yyyy} - {periodo.Fin:dd/MM/yyyy}, " &
                        "importe: " & valor.ToString("N2", CultureInfo.InvariantCulture) &
                        If(ya.existe, " (antes " & ya.valor.ToString("N2", CultureInfo.InvariantCulture) &
                            If(ya.xx <> 0, " x " & ya.xx.ToString("0.####", CultureInfo.InvariantCulture), "") & ")", ""), tx)
                Next
            Next
            ' Nothing is kept until this commit. An exception anywhere before it disposes the
            ' transaction without committing, so nothing from this send is saved.
            tx.Commit()
        End Using
        Return res
    End Function

    Private Function PrenominaCerrada(cn As MySqlConnection, tx As MySqlTransaction, idSucursal As Integer, inicio As Date, fin As Date) As Boolean
        ' A period is closed when any prenomina for that branch with exactly these dates has the
        ' state CERRADA.
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM prenominas WHERE id_sucursal=@s AND fecha_inicio=@i AND fecha_fin=@f AND UPPER(estado)='CERRADA'", cn, tx)
            cmd.Parameters.Add("@s", MySqlDbType.Int32).Value = idSucursal
            cmd.Parameters.Add("@i", MySqlDbType.Date).Value = inicio
            cmd.Parameters.Add("@f", MySqlDbType.Date).Value = fin
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>La captura de un empleado en un concepto y un periodo. `canceladaMano` es la bandera
    ''' `cancelado`; `xx` es el factor.</summary>
    Private Function CapturaExistente(cn As MySqlConnection, tx As MySqlTransaction, idEmp As Integer, idConcepto As Integer, inicio As Date, fin As Date) As (existe As Boolean, id As Integer, valor As Decimal, xx As Decimal, canceladaMano As Boolean)
        ' Cancelled captures are read here too, so they can be skipped instead of overwritten.
        Using cmd As New MySqlCommand(
            "SELECT id, IFNULL(valor,0), IFNULL(factor,0), IFNULL(cancelado,0) FROM prenomina_capturas " &
            "WHERE id_empleado_real=@e AND id_concepto_nomina=@c AND fecha_inicio=@i AND fecha_fin=@f LIMIT 1", cn, tx)
            cmd.Parameters.Add("@e", MySqlDbType.Int32).Value = idEmp
            cmd.Parameters.Add("@c", MySqlDbType.Int32).Value = idConcepto
            cmd.Parameters.Add("@i", MySqlDbType.Date).Value = inicio
            cmd.Parameters.Add("@f", MySqlDbType.Date).Value = fin
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return (False, 0, 0D, 0D, False)
                Return (True, Convert.ToInt32(dr(0)), Convert.ToDecimal(dr(1)), Convert.ToDecimal(dr(2)), Convert.ToInt32(dr(3)) = 1)
            End Using
        End Using
    End Function

    ' Un valor de una tabla como Decimal; nulo es cero.
    Friend Function Dec(v As Object) As Decimal
        ' Values are converted in the invariant culture. Null and DBNull give 0.
        If v Is Nothing OrElse IsDBNull(v) Then Return 0D
        Return Convert.ToDecimal(v, CultureInfo.InvariantCulture)
    End Function

End Module
