' Builds a payroll CFDI, stamps it through the modFacturamaHttp layer and records each attempt,
' successful or not, as one row in nomina_fiscal_timbres. TimbrarYGuardar builds the JSON, picks
' the issuer and calls the stamping service, then passes the result to GuardarTimbre.
' GuardarTimbre reads the stamp metadata from the response, downloads the XML, generates the PDF
' and computes totals before the INSERT. After a successful insert it records the annual exemption
' consumption against the new row id. Every step runs on the same open connection, which the
' caller must supply already open.
Imports MySql.Data.MySqlClient

''' <summary>
''' Orquestación de timbrado y persistencia dentro de nomina_fiscal_timbres.
''' </summary>
Module modFacturamaTimbres

    ''' <summary>
    ''' Arma el JSON, lo timbra, descarga el XML, genera el PDF y guarda el registro en BD.
    ''' </summary>
    Public Function TimbrarYGuardar(ByVal cn As MySqlConnection, ByVal idPrenomina As Integer, ByVal idEmpleadoReal As Integer, ByVal usuario As String) As modFacturamaHttp.ResultadoTimbrado
        ' ArmarJsonTimbrado fills this list when it fails; the messages are joined with "; ", so
        ' ["a","b"] becomes the stored error text "a; b".
        Dim errores As New List(Of String)
        Dim json As String = modFacturamaJson.ArmarJsonTimbrado(cn, idPrenomina, idEmpleadoReal, errores)

        ' When the JSON cannot be built, the attempt is still saved as an ERROR row, with no
        ' request JSON and no issuer, so failed builds leave a trace.
        If json Is Nothing Then
            ' No se pudo armar el CFDI → registrar error sin timbrar
            Dim resError As New modFacturamaHttp.ResultadoTimbrado With {.Exitoso = False, .MensajeError = String.Join("; ", errores)}
            GuardarTimbre(cn, idPrenomina, idEmpleadoReal, Nothing, usuario, resError)
            Return resError
        End If

        ' Selección de emisor
        Dim motivoSeleccion As String = ""
        ' The same issuer object goes to both stamping and GuardarTimbre, so the later XML
        ' download uses the account that stamped the CFDI.
        Dim emisor = modFacturamaEmisor.ObtenerEmisorParaPrenomina(cn, idPrenomina, motivoSeleccion)
        Dim resultado = modFacturamaHttp.TimbrarCfdi(cn, json, emisor)

        GuardarTimbre(cn, idPrenomina, idEmpleadoReal, json, usuario, resultado, emisor)
        Return resultado
    End Function

    ''' <summary>Inserta el registro en nomina_fiscal_timbres y, si hubo éxito, descarga el XML y genera el PDF.</summary>
    Private Sub GuardarTimbre(ByVal cn As MySqlConnection, ByVal idPrenomina As Integer, ByVal idEmpleadoReal As Integer, _
                              ByVal requestJson As String, ByVal usuario As String, ByVal resultado As modFacturamaHttp.ResultadoTimbrado, _
                              Optional ByVal emisor As modFacturamaEmisor.DatosEmisor = Nothing)

        ' Datos extraídos de la respuesta
        Dim facturamaId As String = Nothing
        ' These stay Nothing on failure and are turned into DBNull when bound below.
        Dim uuid As String = Nothing
        Dim serie As String = Nothing
        Dim folio As String = Nothing
        ' These start as DBNull.Value so they can be bound to the INSERT as they are when no value
        ' is obtained.
        Dim fechaTimbrado As Object = DBNull.Value
        Dim xml As Object = DBNull.Value
        Dim pdf As Object = DBNull.Value

        ' Metadata, XML and PDF are gathered only for a stamped CFDI; ERROR rows keep every one of
        ' them NULL.
        If resultado.Exitoso Then
            ' 1) Extraer metadatos del JSON de respuesta (Id, UUID, Serie, Folio, Fecha)
            Try
                ' Any exception in this block is swallowed, and fields assigned before it keep
                ' their values. Id, Serie and Folio are read first, so a date that
                ' Convert.ToDateTime rejects still leaves facturamaId set for the download, but
                ' uuid stays Nothing.
                Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim dict As System.Collections.Generic.Dictionary(Of String, Object) = _
                    jss.Deserialize(Of System.Collections.Generic.Dictionary(Of String, Object))(resultado.RespuestaCruda)
                facturamaId = TryObtenerTexto(dict, "Id")
                serie = TryObtenerTexto(dict, "Serie")
                folio = TryObtenerTexto(dict, "Folio")
                Dim fechaTxt As String = TryObtenerTexto(dict, "Date")
                If Not String.IsNullOrWhiteSpace(fechaTxt) Then fechaTimbrado = Convert.ToDateTime(fechaTxt)
                ' UUID está dentro de Complement.TaxStamp.Uuid
                Dim complemento As Dictionary(Of String, Object) = TryObtenerDict(dict, "Complement")
                Dim timbre As Dictionary(Of String, Object) = TryObtenerDict(complemento, "TaxStamp")
                uuid = TryObtenerTexto(timbre, "Uuid")
            Catch
                ' silencioso: si la respuesta viene incompleta, seguimos con lo que tengamos
            End Try

            ' 2) Descargar XML de Facturama
            If Not String.IsNullOrWhiteSpace(facturamaId) Then
                ' The download needs the provider Id, so a response without "Id" stores no XML and
                ' therefore no PDF.
                Dim rXml = modFacturamaHttp.DescargarArchivoCfdi(cn, facturamaId, "xml", emisor)
                If rXml.Exitoso Then
                    xml = System.Text.Encoding.UTF8.GetString(rXml.Bytes)
                End If
            End If

            ' 3) Generar PDF a partir del XML timbrado
            If TypeOf xml Is String Then
                Try
                    pdf = modGenerarPdfCfdiNomina.GenerarPdfCfdiNomina(cn, CStr(xml))
                Catch
                    ' si falla, no aportamos PDF (queda DBNull)
                End Try
            End If
        End If

        ' Calcular totales
        Dim totalPerc As Object = DBNull.Value
        Dim totalDed As Object = DBNull.Value
        Dim idFiscalRegistrado As Long = 0
        ' Totals are computed for both stamped and ERROR rows; if the calculation fails, both
        ' columns are stored as NULL.
        Dim calcFiscal = modCalculoFiscalNomina.CalcularParaTimbrar(cn, idPrenomina, idEmpleadoReal)
        If calcFiscal.Exitoso Then
            totalPerc = calcFiscal.TotalPercepciones
            totalDed = calcFiscal.TotalDeducciones
        End If

        ' INSERT en nomina_fiscal_timbres
        Using cmd As New MySqlCommand("INSERT INTO nomina_fiscal_timbres " & _
            "(id_prenomina, id_empleado_real, estado, facturama_id, uuid, serie, folio, fecha_timbrado, " & _
            "total_percepciones, total_deducciones, xml, pdf, request_json, error_detalle, usuario) " & _
            "VALUES (@idPrenomina, @idEmpleado, @estado, @facturamaId, @uuid, @serie, @folio, @fecha, " & _
            "@totalPercepciones, @totalDeducciones, @xml, @pdf, @requestJson, @error, @usuario)", cn)
            cmd.Parameters.Add("@idPrenomina", MySqlDbType.Int32).Value = idPrenomina
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleadoReal
            cmd.Parameters.Add("@estado", MySqlDbType.VarChar).Value = If(resultado.Exitoso, "TIMBRADO", "ERROR")
            ' The CType to Object gives both branches of If a common type so DBNull and String can
            ' be mixed.
            cmd.Parameters.Add("@facturamaId", MySqlDbType.VarChar).Value = If(facturamaId Is Nothing, CType(DBNull.Value, Object), facturamaId)
            cmd.Parameters.Add("@uuid", MySqlDbType.VarChar).Value = If(uuid Is Nothing, CType(DBNull.Value, Object), uuid)
            cmd.Parameters.Add("@serie", MySqlDbType.VarChar).Value = If(serie Is Nothing, CType(DBNull.Value, Object), serie)
            cmd.Parameters.Add("@folio", MySqlDbType.VarChar).Value = If(folio Is Nothing, CType(DBNull.Value, Object), folio)
            cmd.Parameters.Add("@fecha", MySqlDbType.DateTime).Value = fechaTimbrado
            cmd.Parameters.Add("@totalPercepciones", MySqlDbType.Decimal).Value = totalPerc
            cmd.Parameters.Add("@totalDeducciones", MySqlDbType.Decimal).Value = totalDed
            cmd.Parameters.Add("@xml", MySqlDbType.LongText).Value = xml
            cmd.Parameters.Add("@pdf", MySqlDbType.LongBlob).Value = pdf
            cmd.Parameters.Add("@requestJson", MySqlDbType.LongText).Value = If(requestJson Is Nothing, CType(DBNull.Value, Object), requestJson)
            ' error_detalle is filled only on failure; the exemption warning below may later
            ' append to it on a stamped row.
            cmd.Parameters.Add("@error", MySqlDbType.Text).Value = If(resultado.Exitoso, CType(DBNull.Value, Object), resultado.MensajeError)
            ' A blank or whitespace user is stored as NULL rather than as an empty string.
            cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(usuario), CType(DBNull.Value, Object), usuario)

            cmd.ExecuteNonQuery()
            idFiscalRegistrado = cmd.LastInsertedId
        End Using

        ' Solo si el CFDI se timbró Y guardamos correctamente el registro, registramos el consumo de exención anual
        If resultado.Exitoso AndAlso calcFiscal.Exitoso AndAlso idFiscalRegistrado > 0 Then
            Try
                modCalculoFiscalNomina.RegistrarConsumoExencion(cn, idFiscalRegistrado, idEmpleadoReal, _
                                                               calcFiscal.FechaPago, calcFiscal.Percepciones)
            Catch ex As Exception
                ' El CFDI ya quedó timbrado; solo avisamos en error_detalle que no se pudo registrar el consumo fiscal
                Try
                    ' IFNULL lets CONCAT append to a NULL error_detalle; without it CONCAT would
                    ' return NULL and the warning would be lost.
                    Using cmdLog As New MySqlCommand("UPDATE nomina_fiscal_timbres SET error_detalle = " & _
                        "CONCAT(IFNULL(error_detalle,''), @msg) WHERE id=@id", cn)
                        cmdLog.Parameters.Add("@msg", MySqlDbType.Text).Value = " [AVISO] El CFDI se timbró correctamente pero no se pudo registrar el consumo de exención anual: " & ex.Message & ". Revisar nomina_fiscal_exencion_consumo antes del siguiente pago de aguinaldo/prima vacacional/PTU."
                        cmdLog.Parameters.Add("@id", MySqlDbType.Int64).Value = idFiscalRegistrado
                        cmdLog.ExecuteNonQuery()
                    End Using
                Catch
                    ' si tampoco se pudo registrar el aviso, continuamos sin bloquear al usuario
                End Try
            End Try
        End If
    End Sub

    Private Function TryObtenerDict(ByVal dict As System.Collections.Generic.Dictionary(Of String, Object), ByVal clave As String) As System.Collections.Generic.Dictionary(Of String, Object)
        ' Returns Nothing for a missing key or a value that is not a nested dictionary, so callers
        ' can chain lookups without checks.
        If dict Is Nothing OrElse Not dict.ContainsKey(clave) Then Return Nothing
        Return TryCast(dict(clave), System.Collections.Generic.Dictionary(Of String, Object))
    End Function

    Private Function TryObtenerTexto(ByVal dict As System.Collections.Generic.Dictionary(Of String, Object), ByVal clave As String) As String
        ' Any non-null value is turned into text with ToString, so a numeric Folio of 123 becomes
        ' "123".
        If dict Is Nothing OrElse Not dict.ContainsKey(clave) OrElse dict(clave) Is Nothing Then Return Nothing
        Return dict(clave).ToString()
    End Function

End Module
