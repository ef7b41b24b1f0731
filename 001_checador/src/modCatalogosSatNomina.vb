' ======================================================================
' modCatalogosSatNomina.vb
' Actualización automática de los catálogos fiscales de nómina desde el
' portal oficial del SAT.
'
' El SAT publica el estándar de liquidación de nómina (catNomina.xls).
' De cada hoja sacamos las claves (código + descripción) y las cargamos
' en nomina_fiscal_catalogos.
'
' Si el SAT cambia la URL o el formato del archivo, este módulo reporta
' el error sin tocar los catálogos que ya estaban cargados.
' ======================================================================

Imports System.Data
Imports System.IO
Imports System.Globalization
Imports ExcelDataReader
Imports MySql.Data.MySqlClient

Module modCatalogosSatNomina

    ' Página oficial donde el SAT publica el archivo vigente.
    Public Const UrlCatalogoNomina As String =
        "https://omawww.sat.gob.mx/tramitesyservicios/Paginas/documentos/catNomina.xls"

    ''' <summary>Resultado de la actualización (para mostrar y bitacorear).</summary>
    Public Class ResultadoActualizacionSat
        Public Property Exitoso As Boolean
        Public Property Mensaje As String
        Public Property TotalFilas As Integer
        Public Property PorCatalogo As New List(Of String)
        Public Property Advertencias As New List(Of String)
    End Class

    ' Qué hay que sacar de cada hoja del catálogo y en qué catálogo de la
    ' tabla nomina_fiscal_catalogos queda guardado.
    Private Class MapaHoja
        Public Property Hoja As String
        Public Property Catalogo As String
        Public Property AnchoCodigo As Integer
    End Class

    ''' <summary>
    ''' Tabla hoja del SAT -> catálogo interno + longitud con la que se
    ''' rellenan con ceros los códigos numéricos ("001").
    ''' </summary>
    Private Function ObtenerMapa() As List(Of MapaHoja)
        Return New List(Of MapaHoja) From {
            New MapaHoja With {.Hoja = "c_TipoPercepcion", .Catalogo = "PERCEPTIONS", .AnchoCodigo = 3},
            New MapaHoja With {.Hoja = "c_TipoDeduccion", .Catalogo = "DEDUCTIONS", .AnchoCodigo = 3},
            New MapaHoja With {.Hoja = "c_TipoOtroPago", .Catalogo = "OTHERPAYMENTS", .AnchoCodigo = 3},
            New MapaHoja With {.Hoja = "c_Banco", .Catalogo = "BANKS", .AnchoCodigo = 3},
            New MapaHoja With {.Hoja = "c_TipoContrato", .Catalogo = "CONTRACTTYPES", .AnchoCodigo = 2},
            New MapaHoja With {.Hoja = "c_TipoJornada", .Catalogo = "TYPESOFJOURNEY", .AnchoCodigo = 2},
            New MapaHoja With {.Hoja = "c_TipoRegimen", .Catalogo = "REGIMENTYPES", .AnchoCodigo = 2},
            New MapaHoja With {.Hoja = "c_PeriodicidadPago", .Catalogo = "PAYMENTFREQUENCIES", .AnchoCodigo = 2},
            New MapaHoja With {.Hoja = "c_TipoHoras", .Catalogo = "EXTRAHOURS", .AnchoCodigo = 2},
            New MapaHoja With {.Hoja = "c_TipoIncapacidad", .Catalogo = "INCAPACITIES", .AnchoCodigo = 2},
            New MapaHoja With {.Hoja = "c_RiesgoPuesto", .Catalogo = "POSITIONRISKS", .AnchoCodigo = 1},
            New MapaHoja With {.Hoja = "c_OrigenRecurso", .Catalogo = "ORIGINSOURCES", .AnchoCodigo = 0},
            New MapaHoja With {.Hoja = "c_TipoNomina", .Catalogo = "PAYROLLTYPES", .AnchoCodigo = 0}
        }
    End Function

    ''' <summary>
    ''' Descarga el archivo oficial del SAT y refresca los catálogos. Si se
    ''' pasa urlDirecta se descarga de esa dirección en lugar de la oficial.
    ''' Si la descarga falla o no se lee ninguna clave, reporta el error sin
    ''' tocar lo que ya estaba cargado.
    ''' </summary>
    Public Function ActualizarDesdeSat(cn As MySqlConnection, Optional urlDirecta As String = Nothing) As ResultadoActualizacionSat
        Dim r As New ResultadoActualizacionSat()
        ' This runs before the download, so the table exists even when the update fails later.
        modEstructuraTablas.AsegurarTabla(cn, "nomina_fiscal_catalogos")

        ' Sin urlDirecta, CHECADOR_URL_SAT puede apuntar a otra copia del catalogo; si no, la oficial.
        Dim url As String = If(String.IsNullOrWhiteSpace(urlDirecta), If(Environment.GetEnvironmentVariable("CHECADOR_URL_SAT"), UrlCatalogoNomina), urlDirecta.Trim())
        ' A GUID in the name keeps simultaneous runs from writing to the same temp file.
        Dim rutaTmp As String = Path.Combine(Path.GetTempPath(), "catNomina_" & Guid.NewGuid().ToString("N") & ".xls")

        Try
            ' 1) Descargar el archivo oficial del SAT.
            Try
                DescargarArchivo(url, rutaTmp)
            Catch ex As Exception
                r.Mensaje = "No se pudo descargar el catálogo del SAT (" & url & "): " & ex.Message
                Return r
            End Try

            ' 2) Leer el libro: una hoja por catálogo.
            Dim filas As List(Of (Cat As String, Codigo As String, Descripcion As String)) =
                LeerArchivo(rutaTmp, r.Advertencias)
            ' Returning here skips the save entirely, so an unreadable or reformatted file leaves
            ' the table unchanged.
            If filas.Count = 0 Then
                r.Mensaje = "El archivo se descargó pero no se pudo leer ninguna clave. ¿Cambió el formato del SAT?"
                Return r
            End If

            ' 3) Guardar en la base en una sola transacción.
            GuardarFilas(cn, filas, r)

            r.Exitoso = True
            r.Mensaje = CStr(r.TotalFilas) & " claves actualizadas desde el portal del SAT."
            Return r
        Finally
            ' Delete errors are swallowed so they cannot replace the returned result or a
            ' propagating exception.
            Try
                If File.Exists(rutaTmp) Then File.Delete(rutaTmp)
            Catch : End Try
        End Try
    End Function

    ' ---------------- Descarga ----------------

    Private Sub DescargarArchivo(url As String, rutaDestino As String)
        Try
            ' This adds TLS 1.2 to whatever protocols are already enabled instead of replacing
            ' them. A failure to set it is ignored and the download is still attempted.
            System.Net.ServicePointManager.SecurityProtocol =
                System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
        Catch : End Try
        Using client As New System.Net.Http.HttpClient()
            client.Timeout = TimeSpan.FromMinutes(5)
            ' The call blocks the caller until the response arrives or the 5-minute timeout
            ' expires.
            Using resp = client.GetAsync(url).GetAwaiter().GetResult()
                ' A non-success status throws, and the download Catch turns that into the result
                ' message.
                resp.EnsureSuccessStatusCode()
                Using fs As New FileStream(rutaDestino, FileMode.Create, FileAccess.Write)
                    resp.Content.CopyToAsync(fs).GetAwaiter().GetResult()
                End Using
            End Using
        End Using
    End Sub

    ' ---------------- Lectura del .xls ----------------

    ''' <summary>
    ''' Recorre el libro del SAT y saca, de cada hoja mapeada, las filas
    ''' con clave y descripción. Cada hoja trae la clave y su definición
    ''' en las dos primeras columnas, bajo un título (nombre de la hoja);
    ''' nos saltamos lo anterior al título, las filas sin clave o sin
    ''' descripción y las hojas que no están en el mapa.
    ''' </summary>
    Private Function LeerArchivo(ruta As String, advertencias As List(Of String)) As List(Of (Cat As String, Codigo As String, Descripcion As String))
        Dim salida As New List(Of (Cat As String, Codigo As String, Descripcion As String))
        Dim mapa As List(Of MapaHoja) = ObtenerMapa()
        ' Names are compared ignoring case, matching the lookup above, so casing differences still
        ' count the sheet as present.
        Dim hojasLeidas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Using fsArch As New FileStream(ruta, FileMode.Open, FileAccess.Read)
            Using lector As IExcelDataReader = ExcelReaderFactory.CreateReader(fsArch)
                ' Do...Loop While processes the first sheet before NextResult moves on to the next
                ' one.
                Do
                    Dim hoja As MapaHoja = mapa.FirstOrDefault(
                        Function(m) String.Equals(m.Hoja, lector.Name, StringComparison.OrdinalIgnoreCase))
                    If hoja IsNot Nothing Then
                        hojasLeidas.Add(hoja.Hoja)
                        Dim despuesTitulo As Boolean = False
                        Dim conteoHoja As Integer = 0

                        While lector.Read()
                            Dim codigoRaw As String = TextoCelda(lector, 0)

                            If Not despuesTitulo Then
                                ' Antes de la fila-título (nombre de la hoja).
                                If String.Equals(codigoRaw, hoja.Hoja, StringComparison.OrdinalIgnoreCase) Then
                                    despuesTitulo = True
                                End If
                                Continue While
                            End If

                            ' Ya pasamos el título: las filas con la primera
                            ' columna vacía no traen clave.
                            If String.IsNullOrWhiteSpace(codigoRaw) Then Continue While

                            ' Acepta códigos numéricos (c_Banco) o alfanuméricos
                            ' (c_OrigenRecurso: "IP", "IF").
                            Dim descripcionRaw As String = TextoCelda(lector, 1)
                            If String.IsNullOrWhiteSpace(descripcionRaw) Then Continue While

                            Dim codigo As String = NormalizarCodigo(codigoRaw, hoja.AnchoCodigo)
                            salida.Add((hoja.Catalogo, codigo, Recortar(descripcionRaw, 255)))
                            conteoHoja += 1
                        End While

                        If conteoHoja = 0 Then
                            advertencias.Add("La hoja " & hoja.Hoja & " no aportó ninguna clave (¿cambió su formato?).")
                        End If
                    End If
                Loop While lector.NextResult()
            End Using
        End Using

        ' Hojas que mapeamos pero que el SAT ya no trae: conserva lo que hay.
        For Each m As MapaHoja In mapa
            ' A missing sheet produces no rows, so its catalog is not touched by the save and
            ' keeps its existing data.
            If Not hojasLeidas.Contains(m.Hoja) Then
                advertencias.Add("El archivo del SAT ya no trae la hoja " & m.Hoja & " (catálogo " & m.Catalogo & "): se conservó lo que ya había.")
            End If
        Next

        Return salida
    End Function

    Private Function NormalizarCodigo(valor As String, ancho As Integer) As String
        Dim s As String = valor.Trim()
        Dim n As Double
        ' Only whole numbers are padded. For example, "1" or a numeric cell read as 1.0 becomes
        ' "001" at width 3. Width 0 leaves "1" as is, and alphanumeric codes such as "IP" fail the
        ' parse and pass through unchanged.
        If Double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, n) AndAlso n = Math.Floor(n) Then
            s = CLng(n).ToString(CultureInfo.InvariantCulture)
            If ancho > 0 Then s = s.PadLeft(ancho, "0"c)
        End If
        ' Codes are limited to 10 characters and descriptions to 255 before they are saved.
        Return Recortar(s, 10)
    End Function

    Private Function TextoCelda(lector As IDataReader, indice As Integer) As String
        ' An index past the last column returns Nothing, so a row with a single column is skipped
        ' as having no description.
        If indice < 0 OrElse indice >= lector.FieldCount Then Return Nothing
        Dim v = lector.GetValue(indice)
        If v Is Nothing Then Return Nothing
        ' Converting with the invariant culture keeps any decimal point as ".", which is the form
        ' the invariant-culture TryParse in NormalizarCodigo expects.
        Return Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
    End Function

    Private Function Recortar(s As String, max As Integer) As String
        If String.IsNullOrEmpty(s) Then Return s
        Return If(s.Length > max, s.Substring(0, max), s)
    End Function

    ' ---------------- Persistencia ----------------

    Private Sub GuardarFilas(cn As MySqlConnection, filas As List(Of (Cat As String, Codigo As String, Descripcion As String)), r As ResultadoActualizacionSat)
        Using tx As MySqlTransaction = cn.BeginTransaction()
            Try
                Dim total As Integer = 0
                ' Each catalog becomes one multi-row INSERT with its own command. Parameter
                ' indexes restart at 0 per group without clashing.
                For Each grupo In filas.GroupBy(Function(f) f.Cat)
                    Dim lista = grupo.ToList()
                    Dim sb As New System.Text.StringBuilder(
                        "INSERT INTO nomina_fiscal_catalogos (catalogo, codigo, descripcion, origen, activo, actualizado_at) VALUES ")

                    Using cmd As New MySqlCommand()
                        cmd.Connection = cn
                        cmd.Transaction = tx
                        For i As Integer = 0 To lista.Count - 1
                            If i > 0 Then sb.Append(",")
                            sb.Append(String.Format("(@cat{0},@cod{1},@des{2},'SAT',1,NOW())", i, i, i))
                            cmd.Parameters.AddWithValue(String.Format("@cat{0}", i), lista(i).Cat)
                            cmd.Parameters.AddWithValue(String.Format("@cod{0}", i), lista(i).Codigo)
                            cmd.Parameters.AddWithValue(String.Format("@des{0}", i), lista(i).Descripcion)
                        Next
                        ' Rows for codes already stored are updated instead of duplicated. Codes
                        ' missing from the file are never deleted, so they keep their current
                        ' state.
                        sb.Append(" ON DUPLICATE KEY UPDATE descripcion=VALUES(descripcion), origen='SAT', activo=1, actualizado_at=NOW()")
                        cmd.CommandText = sb.ToString()
                        cmd.ExecuteNonQuery()
                    End Using
                    total += lista.Count
                    r.PorCatalogo.Add(grupo.Key & ": " & lista.Count)
                Next
                ' Commit happens only after every catalog is written, so a failure in any group
                ' rolls back all of them. The exception is rethrown past ActualizarDesdeSat, whose
                ' Finally still deletes the temp file.
                tx.Commit()
                ' TotalFilas stays 0 unless the commit succeeded.
                r.TotalFilas = total
            Catch
                tx.Rollback()
                Throw
            End Try
        End Using
    End Sub

End Module
