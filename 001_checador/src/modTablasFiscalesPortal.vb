' Downloads an official tax-table package from the payroll portal, checks its SHA-256 fingerprint
' against the one the portal sends, and inserts each item into its nomina_fiscal_* MySQL table
' without duplicating rows already stored. Actualizar drives the flow: it fetches the body,
' fingerprints it with ExtraerItems and HashHex, parses the JSON, then calls Insertar once per
' item. Insertar routes by the item's tabla name to Ejecutar or Existe, and Dec and Txt convert
' the JSON values into parameters. Vigencias reads back one summary row per table and start date
' for display. The outcome travels in ResultadoTablas.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization

Public Module modTablasFiscalesPortal

    ''' <summary>
    ''' Default endpoint, used only when the CHECADOR_URL_PORTAL environment variable is not set.
    ''' </summary>
    Public Const UrlTablas As String = "https://portal.example/api/tablas-fiscales"

    ' ---------- Actualizar ----------

    Public Function Actualizar() As ResultadoTablas
        ' Estado starts as no_comprobado, so every early return below reports failure; only the
        ' end of the method sets nueva or al_dia.
        Dim r As New ResultadoTablas() With {.Estado = "no_comprobado"}

        Dim cuerpo As String
        Dim items As String
        Try
            ' Adds TLS 1.2 to the protocols already enabled instead of replacing them; any error
            ' is swallowed, so the request is still attempted with the runtime defaults.
            Dim seguridad = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            ServicePointManager.SecurityProtocol = seguridad
        Catch
        End Try
        Try
            ' CHECADOR_URL_PORTAL apunta al portal de otra direccion; sin ella, el de siempre.
            Dim portal = Environment.GetEnvironmentVariable("CHECADOR_URL_PORTAL")
            ' The override is a base address, and the API path is appended to it.
            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(If(portal Is Nothing, UrlTablas, portal & "/api/tablas-fiscales")), HttpWebRequest)
            ' Both timeouts are in milliseconds, 20 seconds each, for connecting and for reading
            ' the body.
            req.Timeout = 20000
            req.ReadWriteTimeout = 20000
            req.UserAgent = "Checador/3.698"
            Using resp As WebResponse = req.GetResponse()
                Using sr As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    cuerpo = sr.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            ' A network failure, a timeout or an HTTP error status from GetResponse all end here,
            ' before anything is parsed or written.
            r.Mensaje = "No se pudo comprobar (no hay conexion con el portal): " & ex.Message
            Return r
        End Try

        ' items keeps the raw text of the items array exactly as sent, because the fingerprint
        ' must cover the portal's own characters; re-serializing parsed objects could change
        ' spacing or key order.
        items = ExtraerItems(cuerpo)
        Dim ser As New JavaScriptSerializer() With {.MaxJsonLength = Int32.MaxValue}
        Dim data As Dictionary(Of String, Object)
        Try
            ' TryCast yields Nothing when the top-level JSON is not an object, which the next
            ' check reports as an incomplete package.
            data = TryCast(ser.DeserializeObject(cuerpo), Dictionary(Of String, Object))
        Catch
            r.Mensaje = "No se pudo comprobar: respuesta ilegible del portal."
            Return r
        End Try
        ' An empty items string means ExtraerItems found no "items": key, or no closing brace
        ' after it.
        If data Is Nothing OrElse items = "" OrElse Not data.ContainsKey("sha256") Then
            r.Mensaje = "No se pudo comprobar: el portal no mando el paquete completo."
            Return r
        End If

        ' A mismatch returns before the database is opened, so a fingerprint failure writes
        ' nothing.
        Dim huella As String = HashHex(items)
        ' HashHex produces lowercase hex, so the portal's value is lowercased before the
        ' comparison.
        If huella <> Convert.ToString(data("sha256")).ToLowerInvariant() Then
            r.Mensaje = "No se importo nada: la huella del paquete no coincide con la del portal."
            Return r
        End If

        ' Only each ISR bracket table is imported in a transaction: other rows inserted before an
        ' exception remain, and a later run skips them as duplicates.
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' Each item needs tabla, vigente_desde, contenido and fuente; a missing key or a
                ' wrong type throws and is caught below, while rows already inserted stay in
                ' place.
                For Each el In DirectCast(data("items"), IEnumerable)
                    Dim it = DirectCast(el, Dictionary(Of String, Object))
                    Dim c = DirectCast(it("contenido"), Dictionary(Of String, Object))
                    ' ParseExact with the invariant culture accepts only a hyphenated four-digit
                    ' year, two-digit month and two-digit day, whatever the Windows regional
                    ' settings are.
                    Dim desde = Date.ParseExact(Convert.ToString(it("vigente_desde")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                    ' Agregadas sums affected-row counts, so a package whose rows already exist
                    ' adds 0.
                    r.Agregadas += Insertar(cn, Convert.ToString(it("tabla")), desde, c, Convert.ToString(it("fuente")))
                Next
            End Using
        Catch ex As Exception
            r.Mensaje = "No se pudo importar: " & ex.Message
            Return r
        End Try

        ' Zero new rows is not a failure: the tables are reported as already current.
        If r.Agregadas > 0 Then
            r.Estado = "nueva"
            r.Mensaje = "Se agregaron " & r.Agregadas & " registro(s) de tablas fiscales oficiales."
        Else
            r.Estado = "al_dia"
            r.Mensaje = "Las tablas fiscales ya estan al dia."
        End If
        Return r
    End Function

    ''' <summary>
    ''' Takes the text after "items": up to, but not including, the last closing brace of the body.
    ''' For {"sha256":"ab","items":[1,2]}, p points at "items":, p + 8 skips those 8 characters, and
    ''' the result is [1,2].
    ''' </summary>
    Private Function ExtraerItems(cuerpo As String) As String
        Dim p As Integer = cuerpo.IndexOf("""items"":", StringComparison.Ordinal)
        If p < 0 Then Return ""
        Dim u As Integer = cuerpo.LastIndexOf("}"c)
        ' Also covers a body with no closing brace at all, where u is -1.
        If u <= p Then Return ""
        Return cuerpo.Substring(p + 8, u - (p + 8))
    End Function

    ''' <summary>
    ''' Each of the 32 hash bytes becomes two lowercase hex digits, so byte 10 becomes 0a and the
    ''' result is 64 characters long.
    ''' </summary>
    Private Function HashHex(texto As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim h As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(texto))
            Dim s As New StringBuilder()
            For Each b In h
                s.Append(b.ToString("x2"))
            Next
            Return s.ToString()
        End Using
    End Function

    ' ---------- Insercion interna por tabla (idempotente) ----------

    Private Function Dec(c As Dictionary(Of String, Object), k As String) As Object
        ' A missing or null value becomes DBNull, which is written as SQL NULL. Numbers are
        ' converted with the invariant culture, so a decimal point is read the same under any
        ' regional setting.
        If c Is Nothing OrElse Not c.ContainsKey(k) OrElse c(k) Is Nothing Then Return DBNull.Value
        Return Convert.ToDecimal(c(k), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An empty string counts as absent. The defecto value replaces it when one is given; otherwise
    ''' the column gets NULL.
    ''' </summary>
    Private Function Txt(c As Dictionary(Of String, Object), k As String, Optional defecto As String = Nothing) As Object
        If c Is Nothing OrElse Not c.ContainsKey(k) OrElse c(k) Is Nothing OrElse Convert.ToString(c(k)) = "" Then
            Return If(defecto Is Nothing, CType(DBNull.Value, Object), CType(defecto, Object))
        End If
        Return Convert.ToString(c(k))
    End Function

    Private Function Ejecutar(cn As MySqlConnection, sql As String, ParamArray p() As Object) As Integer
        Using cmd As New MySqlCommand(sql, cn)
            ' Arguments come in name, value pairs. For ("@d", desde, "@v", x), i takes 0 and 2,
            ' which adds @d and @v.
            For i As Integer = 0 To p.Length - 1 Step 2
                cmd.Parameters.AddWithValue(Convert.ToString(p(i)), p(i + 1))
            Next
            ' Returns the affected-row count. A row skipped by INSERT IGNORE reports 0, so
            ' Insertar counts only the rows that are new.
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function Existe(cn As MySqlConnection, sql As String, ParamArray p() As Object) As Boolean
        Using cmd As New MySqlCommand(sql, cn)
            For i As Integer = 0 To p.Length - 1 Step 2
                cmd.Parameters.AddWithValue(Convert.ToString(p(i)), p(i + 1))
            Next
            ' ExecuteScalar returns the count as an Object, and it is converted to Int64 before
            ' the test for greater than zero.
            Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Accepts the boolean true (Convert.ToString gives True), the text true in any case, 1 or "1";
    ''' anything else, including a missing key, is false.
    ''' </summary>
    Private Function EsVerdadero(f As Dictionary(Of String, Object), k As String) As Boolean
        If Not f.ContainsKey(k) OrElse f(k) Is Nothing Then Return False
        Dim v = Convert.ToString(f(k)).ToLowerInvariant()
        Return v = "true" OrElse v = "1"
    End Function

    ''' <summary>
    ''' Returns the number of rows actually inserted for one package item. A tabla name that matches
    ''' no case and lacks the isr_ prefix is skipped and returns 0.
    ''' </summary>
    Private Function Insertar(cn As MySqlConnection, tabla As String, desde As Date, c As Dictionary(Of String, Object), fuente As String) As Integer
        Select Case tabla
            Case "salario_minimo"
                Return Ejecutar(cn, "INSERT IGNORE INTO nomina_fiscal_salario_minimo (vigente_desde, valor_diario, activo) VALUES (@d,@v,1)",
                    "@d", desde, "@v", Dec(c, "valor_diario"))
            Case "uma"
                Return Ejecutar(cn, "INSERT IGNORE INTO nomina_fiscal_uma_valores (vigente_desde, valor_diario, valor_mensual, valor_anual, activo) VALUES (@d,@a,@b,@e,1)",
                    "@d", desde, "@a", Dec(c, "valor_diario"), "@b", Dec(c, "valor_mensual"), "@e", Dec(c, "valor_anual"))
            Case "subsidio"
                ' subsidio uses a plain INSERT, so a duplicate is avoided by first checking for a
                ' row with the same start date.
                If Existe(cn, "SELECT COUNT(*) FROM nomina_fiscal_subsidio_config WHERE vigente_desde=@d", "@d", desde) Then Return 0
                Return Ejecutar(cn, "INSERT INTO nomina_fiscal_subsidio_config (vigente_desde, porcentaje_uma_mensual, limite_ingreso_mensual, nota, activo) VALUES (@d,@p,@l,@n,1)",
                    "@d", desde, "@p", Dec(c, "porcentaje_uma_mensual"), "@l", Dec(c, "limite_ingreso_mensual"), "@n", "Portal: " & fuente)
            Case "imss"
                Dim n = 0
                ' contenido.conceptos is a list of rows, each inserted on its own with INSERT
                ' IGNORE.
                For Each el In DirectCast(c("conceptos"), IEnumerable)
                    Dim f = DirectCast(el, Dictionary(Of String, Object))
                    ' A missing descripcion becomes empty text rather than NULL, and a missing
                    ' articulo_fundamento takes the item's fuente.
                    n += Ejecutar(cn, "INSERT IGNORE INTO nomina_fiscal_imss_tasas (concepto, descripcion, base_calculo, porcentaje, articulo_fundamento, vigente_desde, activo) VALUES (@c,@de,@b,@p,@a,@d,1)",
                        "@c", Txt(f, "concepto"), "@de", Txt(f, "descripcion", ""), "@b", Txt(f, "base_calculo"), "@p", Dec(f, "porcentaje"), "@a", Txt(f, "articulo_fundamento", fuente), "@d", desde)
                Next
                Return n
            Case "exenciones"
                Dim n = 0
                For Each el In DirectCast(c("filas"), IEnumerable)
                    Dim f = DirectCast(el, Dictionary(Of String, Object))
                    Dim hasta As Object = DBNull.Value
                    ' An absent, null or empty vigente_hasta leaves that column NULL.
                    If f.ContainsKey("vigente_hasta") AndAlso f("vigente_hasta") IsNot Nothing AndAlso Convert.ToString(f("vigente_hasta")) <> "" Then
                        hasta = Date.ParseExact(Convert.ToString(f("vigente_hasta")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                    End If
                    ' requiere_forma_general is stored as 1 or 0 through EsVerdadero.
                    n += Ejecutar(cn, "INSERT IGNORE INTO nomina_fiscal_exenciones (clave_sat, descripcion, tipo_regla, porcentaje_exento, veces_uma_diaria, periodo_tope, requiere_forma_general, fundamento, nota, vigente_desde, vigente_hasta, activo) VALUES (@c,@de,@t,@p,@u,@pt,@r,@fu,@n,@d,@h,1)",
                        "@c", Txt(f, "clave_sat"), "@de", Txt(f, "descripcion", ""), "@t", Txt(f, "tipo_regla"), "@p", Dec(f, "porcentaje_exento"), "@u", Dec(f, "veces_uma_diaria"), "@pt", Txt(f, "periodo_tope"), "@r", If(EsVerdadero(f, "requiere_forma_general"), 1, 0), "@fu", Txt(f, "fundamento", fuente), "@n", Txt(f, "nota"), "@d", desde, "@h", hasta)
                Next
                Return n
            Case Else
                If tabla.StartsWith("isr_", StringComparison.Ordinal) Then
                    ' Uppercases the text after isr_: isr_mensual gives MENSUAL, and isr_diario
                    ' gives DIARIO, which then becomes DIARIA.
                    Dim periodicidad As String = tabla.Substring(4).ToUpperInvariant().Replace("DIARIO", "DIARIA")
                    ' A table already stored for that periodicidad and start date is skipped
                    ' whole, so brackets from two runs are never mixed.
                    If Existe(cn, "SELECT COUNT(*) FROM nomina_fiscal_isr_tablas WHERE periodicidad=@p AND vigente_desde=@d", "@p", periodicidad, "@d", desde) Then Return 0
                    Dim n = 0
                    ' If a row insert throws, disposing the transaction without Commit rolls back
                    ' every bracket of this table.
                    Using tx As MySqlTransaction = cn.BeginTransaction()
                        For Each el In DirectCast(c("filas"), IEnumerable)
                            Dim f = DirectCast(el, Dictionary(Of String, Object))
                            n += Ejecutar(cn, "INSERT INTO nomina_fiscal_isr_tablas (periodicidad, vigente_desde, limite_inferior, limite_superior, cuota_fija, porcentaje_excedente, activo) VALUES (@p,@d,@li,@ls,@cf,@pe,1)",
                                "@p", periodicidad, "@d", desde, "@li", Dec(f, "limite_inferior"), "@ls", Dec(f, "limite_superior"), "@cf", Dec(f, "cuota_fija"), "@pe", Dec(f, "porcentaje_excedente"))
                        Next
                        tx.Commit()
                    End Using
                    Return n
                End If
                Return 0
        End Select
    End Function

    ' ---------- Consulta ----------

    Public Function Vigencias() As DataTable
        Dim dt As New DataTable()
        Using cn = variables.ObtenerConexion()
            cn.Open()
            ' The column names tabla, vigente_desde and detalle come from the first SELECT, and
            ' the form reads them by name. ORDER BY applies to the whole union: newest date first,
            ' then table name. ISR rows are grouped per periodicidad and date, and IMSS and
            ' exenciones per date, giving row counts.
            Const sql As String =
                "SELECT 'Salario minimo' AS tabla, vigente_desde, CONCAT('$ ', valor_diario, ' diario') AS detalle" & _
                " FROM nomina_fiscal_salario_minimo WHERE activo=1 UNION ALL " & _
                "SELECT 'UMA', vigente_desde, CONCAT('$ ', valor_diario, ' diario')" & _
                " FROM nomina_fiscal_uma_valores WHERE activo=1 UNION ALL " & _
                "SELECT 'Subsidio al empleo', vigente_desde, CONCAT(porcentaje_uma_mensual, '% UMA mensual, limite $ ', limite_ingreso_mensual)" & _
                " FROM nomina_fiscal_subsidio_config WHERE activo=1 UNION ALL " & _
                "SELECT CONCAT('ISR ', LOWER(periodicidad)), vigente_desde, CONCAT(COUNT(*), ' tramos')" & _
                " FROM nomina_fiscal_isr_tablas WHERE activo=1 GROUP BY periodicidad, vigente_desde UNION ALL " & _
                "SELECT 'IMSS', vigente_desde, CONCAT(COUNT(*), ' conceptos')" & _
                " FROM nomina_fiscal_imss_tasas WHERE activo=1 GROUP BY vigente_desde UNION ALL " & _
                "SELECT 'Exenciones', vigente_desde, CONCAT(COUNT(*), ' claves')" & _
                " FROM nomina_fiscal_exenciones WHERE activo=1 GROUP BY vigente_desde" & _
                " ORDER BY vigente_desde DESC, tabla"
            Using da As New MySqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Class ResultadoTablas
        ''' <summary>
        ''' no_comprobado after any failure, nueva when rows were added, al_dia when none were
        ''' needed.
        ''' </summary>
        Public Estado As String
        Public Mensaje As String
        ''' <summary>
        ''' Number of rows inserted in this run.
        ''' </summary>
        Public Agregadas As Integer
    End Class

End Module
