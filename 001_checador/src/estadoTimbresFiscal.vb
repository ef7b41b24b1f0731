' Shows stamped payroll receipts (CFDI) in a searchable grid and opens their XML or PDF, filling
' in either file when the row lacks it. The Load handler builds the layout at runtime and fills
' the grid. The state combo, the search button and every action that changes stored data call
' CargarGrid again. Each action reads the selected row's hidden id through ObtenerIdSeleccionado
' and opens its own connection. ObtenerOdescargarArchivoBinario is the single source of file
' bytes: it reads the stored copy, builds a PDF from the XML, or downloads the XML and saves the
' result.
Imports MySql.Data.MySqlClient

Public Class estadoTimbresFiscal

    Private Sub estadoTimbresFiscal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Text = "Estado de CFDIs (timbres)"
        ClientSize = New Size(1180, 620)
        MinimumSize = New Size(900, 500)
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(New Label() With {.Text = "Estado:", .Left = 20, .Top = 20, .AutoSize = True})

        cboEstado.Items.AddRange(New Object() {"Todos", "TIMBRADO", "ERROR", "PENDIENTE"})
        cboEstado.SelectedIndex = 0
        cboEstado.SetBounds(80, 17, 150, 24)
        Controls.Add(cboEstado)

        Controls.Add(New Label() With {.Text = "Empleado/periodo:", .Left = 250, .Top = 20, .AutoSize = True})
        txtBuscar.SetBounds(370, 17, 300, 24)
        btnBuscar.SetBounds(680, 15, 90, 26)
        Controls.AddRange(New Control() {txtBuscar, btnBuscar})

        dgvTimbres.SetBounds(20, 56, 1140, 460)
        dgvTimbres.ReadOnly = True
        dgvTimbres.AllowUserToAddRows = False
        dgvTimbres.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvTimbres.MultiSelect = False
        dgvTimbres.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(dgvTimbres)

        btnVerXml.SetBounds(20, 526, 110, 34)
        btnVerPdf.SetBounds(140, 526, 110, 34)
        btnVerError.SetBounds(260, 526, 110, 34)
        btnReintentar.SetBounds(380, 526, 130, 34)
        Controls.AddRange(New Control() {btnVerXml, btnVerPdf, btnVerError, btnReintentar})

        CargarGrid()
    End Sub

    Private Sub btnBuscar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBuscar.Click
        CargarGrid()
    End Sub

    Private Sub cboEstado_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboEstado.SelectedIndexChanged
        CargarGrid()
    End Sub

    ''' <summary>
    ''' Rebinds the grid to a fresh DataTable on each call, so rows reflect whatever was just saved
    ''' or re-stamped.
    ''' </summary>
    Private Sub CargarGrid()
        Dim dt As New DataTable()
        Using cn = checador.variables.ObtenerConexion()
            cn.Open()
            Dim sql As String =
                "SELECT t.id, e.numero_empleado AS numero, CONCAT(e.nombre,' ',e.apellido) AS empleado, " &
                "DATE_FORMAT(p.fecha_inicio,'%d/%m/%Y') AS periodo_inicio, DATE_FORMAT(p.fecha_fin,'%d/%m/%Y') AS periodo_fin, " &
                "t.estado, t.uuid, t.folio, t.fecha_timbrado, t.total_percepciones, t.total_deducciones, " &
                "t.facturama_id, (t.xml IS NOT NULL) AS tiene_xml, (t.pdf IS NOT NULL) AS tiene_pdf, IFNULL(t.error_detalle,'') AS error_detalle " &
                "FROM nomina_fiscal_timbres t " &
                "INNER JOIN prenominas p ON p.id = t.id_prenomina " &
                "INNER JOIN empleadosreal e ON e.id = t.id_empleado_real " &
                "WHERE (@estado = 'Todos' OR t.estado = @estado) " &
                "AND (@filtro = '' OR e.nombre LIKE CONCAT('%',@filtro,'%') OR e.apellido LIKE CONCAT('%',@filtro,'%')) " &
                "ORDER BY t.id DESC LIMIT 500"
            Using cmd As New MySqlCommand(sql, cn)
                cmd.Parameters.Add("@estado", MySqlDbType.VarString).Value = cboEstado.SelectedItem.ToString()
                cmd.Parameters.Add("@filtro", MySqlDbType.VarString).Value = txtBuscar.Text.Trim()
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        dgvTimbres.DataSource = dt
        ' Hidden columns stay in the DataTable, which is why ObtenerIdSeleccionado and
        ' btnVerError_Click can still read "id" and "error_detalle" from the current row. Contains
        ' guards against a query that lacks one of them.
        For Each columna In New String() {"id", "facturama_id", "tiene_xml", "tiene_pdf", "error_detalle"}
            If dgvTimbres.Columns.Contains(columna) Then dgvTimbres.Columns(columna).Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row is current, so callers can simply return without showing a
    ''' message.
    ''' </summary>
    Private Function ObtenerIdSeleccionado() As Long?
        If dgvTimbres.CurrentRow Is Nothing OrElse dgvTimbres.CurrentRow.Cells("id").Value Is Nothing Then
            Return Nothing
        End If
        Return CLng(dgvTimbres.CurrentRow.Cells("id").Value)
    End Function

    Private Sub btnVerXml_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnVerXml.Click
        Dim id = ObtenerIdSeleccionado()
        If id Is Nothing Then Return
        Using cn = checador.variables.ObtenerConexion()
            cn.Open()
            Dim xml = ObtenerOdescargarArchivo(cn, id.Value, "xml")
            If xml Is Nothing Then Return
            ' The name depends only on the row id, so opening the same receipt again overwrites
            ' the previous temp copy.
            Dim ruta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cfdi_" & CStr(id.Value) & ".xml")
            System.IO.File.WriteAllText(ruta, xml)
            AbrirArchivo(ruta)  ' el visor XML predeterminado del sistema lo abre
        End Using
    End Sub

    Private Sub btnVerPdf_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnVerPdf.Click
        Dim id = ObtenerIdSeleccionado()
        If id Is Nothing Then Return
        Using cn = checador.variables.ObtenerConexion()
            cn.Open()
            Dim bytesPdf = ObtenerOdescargarArchivoBinario(cn, id.Value, "pdf")
            If bytesPdf Is Nothing Then Return
            Dim ruta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cfdi_" & CStr(id.Value) & ".pdf")
            System.IO.File.WriteAllBytes(ruta, bytesPdf)
            AbrirArchivo(ruta)  ' abre el PDF con el visor predeterminado
        End Using
    End Sub

    ' The file stays in the temp folder when no program can open it.
    Private Sub AbrirArchivo(ruta As String)
        Try
            Process.Start(ruta)
        Catch ex As Exception
            MessageBox.Show("No fue posible abrir el archivo: " & ex.Message & Environment.NewLine & ruta, Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Regresa el texto del archivo (o Nothing); si aun no estaba en BD se obtiene
    ' y se guarda, para que las siguientes veces se lea de local.
    Private Function ObtenerOdescargarArchivo(ByVal cn As MySqlConnection, ByVal id As Long, ByVal tipo As String) As String
        Dim bytes = ObtenerOdescargarArchivoBinario(cn, id, tipo)
        If bytes Is Nothing Then Return Nothing
        Return System.Text.Encoding.UTF8.GetString(bytes)
    End Function

    ' Regresa los bytes del archivo (XML o PDF). Si ya esta en BD lo lee directo; si
    ' no, el PDF se genera a partir del XML y el XML se descarga de Facturama, y se
    ' guardan. Si no se puede obtener, manda un mensaje en lugar de fallar en silencio.
    Private Function ObtenerOdescargarArchivoBinario(ByVal cn As MySqlConnection, ByVal id As Long, ByVal tipo As String) As Byte()
        ' Only the literals "xml" or "pdf" are ever concatenated into the SQL below. Any other
        ' tipo falls back to the pdf column.
        Dim columna As String = If(tipo = "xml", "xml", "pdf")
        Dim facturamaId As String = Nothing
        Dim valor As Object = Nothing
        Dim idPrenomina As Integer = 0
        ' A missing row returns Nothing without a message. The reader is closed before any further
        ' command runs, because the PDF branch below reuses this same connection for a nested call
        ' and for UPDATEs.
        Using cmd As New MySqlCommand("SELECT facturama_id, " & columna & ", id_prenomina FROM nomina_fiscal_timbres WHERE id=@id", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int64).Value = id
            Using r As MySqlDataReader = cmd.ExecuteReader()
                If Not r.Read() Then Return Nothing
                If Not r.IsDBNull(0) Then facturamaId = r.GetString(0)
                If Not r.IsDBNull(1) Then valor = r.GetValue(1)
                idPrenomina = r.GetInt32(2)
            End Using
        End Using
        If valor IsNot Nothing Then
            ' Ya estaba en BD
            If tipo = "xml" Then
                ' The XML column is read as text and turned back into UTF-8 bytes, while the PDF
                ' column is returned as the stored byte array.
                Return System.Text.Encoding.UTF8.GetBytes(valor.ToString())
            End If
            Return CType(valor, Byte())
        End If
        If tipo = "pdf" Then
            ' El PDF se arma aqui a partir del XML en BD, sin volver a llamar a Facturama.
            Dim xml = ObtenerOdescargarArchivo(cn, id, "xml")
            If String.IsNullOrWhiteSpace(xml) Then Return Nothing  ' ya aviso ObtenerOdescargarArchivo
            Dim pdfBytes As Byte()
            Try
                pdfBytes = modGenerarPdfCfdiNomina.GenerarPdfCfdiNomina(cn, xml)
            Catch ex As Exception
                MessageBox.Show("No se pudo generar el PDF a partir del XML: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try
            ' The generated PDF is stored as a blob so later requests skip generation.
            Using cmdUpd As New MySqlCommand("UPDATE nomina_fiscal_timbres SET pdf=@valor WHERE id=@id", cn)
                cmdUpd.Parameters.Add("@valor", MySqlDbType.LongBlob).Value = pdfBytes
                cmdUpd.Parameters.Add("@id", MySqlDbType.Int64).Value = id
                cmdUpd.ExecuteNonQuery()
            End Using
            CargarGrid()
            Return pdfBytes
        End If
        ' Only XML requests reach this point, because PDF requests return inside the branch above.
        ' Without a Facturama id there is nothing to download, so the user is warned instead.
        If String.IsNullOrWhiteSpace(facturamaId) Then
            MessageBox.Show("Este timbre no tiene identificador de Facturama; no se puede descargar el " & tipo.ToUpper() & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If
        ' The file is fetched with the account of the emisor that stamps this prenomina's receipts.
        Dim resultado = modFacturamaHttp.DescargarArchivoCfdi(cn, facturamaId, tipo, modFacturamaEmisor.ObtenerEmisorParaPrenomina(cn, idPrenomina, ""))
        If Not resultado.Exitoso Then
            MessageBox.Show("No se pudo descargar el " & tipo.ToUpper() & " de Facturama: " & resultado.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If
        ' Here columna is "xml", so the downloaded bytes are saved as UTF-8 text. This matches how
        ' the stored-copy branch above decodes it.
        Using cmdUpd As New MySqlCommand("UPDATE nomina_fiscal_timbres SET " & columna & "=@valor WHERE id=@id", cn)
            cmdUpd.Parameters.Add("@valor", MySqlDbType.LongText).Value = System.Text.Encoding.UTF8.GetString(resultado.Bytes)
            cmdUpd.Parameters.Add("@id", MySqlDbType.Int64).Value = id
            cmdUpd.ExecuteNonQuery()
        End Using
        ' Rebinding may move the grid's current row. The calling handlers already hold the id, so
        ' they are not affected.
        CargarGrid()
        Return resultado.Bytes
    End Function

    Private Sub btnVerError_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnVerError.Click
        If dgvTimbres.CurrentRow IsNot Nothing Then
            ' The value comes from the hidden column filled by CargarGrid, which turns NULL into
            ' an empty string. The DBNull check only matters if that query changes.
            Dim detalle = dgvTimbres.CurrentRow.Cells("error_detalle").Value
            MessageBox.Show(If(detalle Is Nothing OrElse detalle Is DBNull.Value, "(sin detalle de error)", detalle.ToString()),
                            "Detalle del error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub btnReintentar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReintentar.Click
        If dgvTimbres.CurrentRow Is Nothing Then Return
        ' The state is taken from the grid as it was last loaded, not re-read from the database. A
        ' row whose state changed since the last refresh is judged on the old value.
        If dgvTimbres.CurrentRow.Cells("estado").Value.ToString() <> "ERROR" Then
            MessageBox.Show("Solo se puede reintentar un timbre con estado ERROR.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = ObtenerIdSeleccionado()
        If id Is Nothing Then Return
        Using cn = checador.variables.ObtenerConexion()
            cn.Open()
            Dim idPrenomina As Integer
            Dim idEmpleadoReal As Integer
            ' Re-stamping needs the prenomina and the employee, not the timbre id, so both are
            ' looked up from the row.
            Using cmd As New MySqlCommand("SELECT id_prenomina, id_empleado_real FROM nomina_fiscal_timbres WHERE id=@id", cn)
                cmd.Parameters.Add("@id", MySqlDbType.Int64).Value = id.Value
                Using r As MySqlDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then Return
                    idPrenomina = r.GetInt32("id_prenomina")
                    idEmpleadoReal = r.GetInt32("id_empleado_real")
                End Using
            End Using
            ' The current session user's name is passed along with the stamp request. Success and
            ' failure are only reported here; whatever TimbrarYGuardar stores is shown by the
            ' reload below.
            Dim resultado = modFacturamaTimbres.TimbrarYGuardar(cn, idPrenomina, idEmpleadoReal, Sesion.NombreUsuarioActual)
            If resultado.Exitoso Then
                MessageBox.Show("Timbrado correctamente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Sigue fallando: " & resultado.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Using
        ' This runs after the connection is disposed, and CargarGrid opens its own. The early
        ' return when the row is gone skips it.
        CargarGrid()
    End Sub

End Class
