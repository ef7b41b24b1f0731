Imports MySql.Data.MySqlClient

''' <summary>
''' Expediente digital del empleado: sus documentos (rh_empleado_documentos) con el archivo
''' guardado en la base, fechas de emision y vencimiento y estado. Un documento no se borra: se da
''' de baja con motivo (permiso rhBajaExpediente).
''' </summary>
Public Class rhExpediente
    Inherits FormCatalogo

    ''' <summary>
    ''' The limit is 10 × 1024 × 1024 = 10,485,760 bytes, and PonerArchivo enforces it.
    ''' </summary>
    Private Const MaximoBytes As Integer = 10 * 1024 * 1024
    ''' <summary>
    ''' archivo holds a file picked but not yet saved. Nothing means the next save leaves the stored
    ''' file untouched. Limpiar, Mostrar and DespuesDeGuardar each reset it.
    ''' </summary>
    Private archivo As Byte(), archivoNombre As String
    Private ReadOnly btnAdjuntar As New Button() With {.Text = "Adjuntar...", .Width = 110}
    Private ReadOnly btnVer As New Button() With {.Text = "Ver", .Width = 110}
    Private ReadOnly lblArchivo As New Label() With {.AutoSize = True}

    Public Sub New()
        ' Documents that were given a baja have activo=0, so this filter hides them from the list.
        Text = "Expediente del empleado" : Tabla = "rh_empleado_documentos" : FiltroLista = "activo=1"
        Campo("id_empleado_real", "Empleado", "COMBO", Nothing, Nothing, "SELECT id, TRIM(CONCAT(nombre,' ',IFNULL(apellido,''))) AS nombre FROM empleadosreal WHERE IFNULL(activo,1)=1 ORDER BY nombre")
        Campo("id_documento_tipo", "Documento", "COMBO", Nothing, Nothing, "SELECT id, nombre FROM rh_documento_tipos WHERE activo=1 ORDER BY nombre")
        Campo("fecha_emision", "Fecha de emision", "FECHA")
        ' The expiry date defaults to DBNull, so a document with no expiry keeps the column empty.
        Campo("fecha_vencimiento", "Vence", "FECHA", DBNull.Value)
        Campo("estado", "Estado", "LISTA", "VIGENTE", {"PENDIENTE", "VIGENTE", "VENCIDO", "RECHAZADO"})
        Campo("observaciones", "Observaciones")
        btnDesactivar.Text = "Dar de baja"
        pnlBotones.Controls.AddRange({btnAdjuntar, btnVer, lblArchivo})
        AddHandler btnAdjuntar.Click, AddressOf Adjuntar
        ' The lambda reads idActual when the button is clicked, so it opens whichever record is
        ' showing at that moment.
        AddHandler btnVer.Click, Sub() Ver(idActual)
    End Sub

    Protected Overrides Sub Limpiar()
        MyBase.Limpiar()
        archivo = Nothing : archivoNombre = Nothing : lblArchivo.Text = "(sin archivo)"
    End Sub

    Protected Friend Overrides Sub Mostrar(id As Integer)
        MyBase.Mostrar(id)
        ' Any pending attachment is dropped when another record is shown, so it cannot be saved
        ' onto the wrong document. The label shows the stored file name. A missing row gives
        ' Nothing, which Convert.ToString turns into "".
        archivo = Nothing
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("SELECT IFNULL(archivo_nombre,'(sin archivo)') FROM rh_empleado_documentos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                lblArchivo.Text = Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Using
    End Sub

    Protected Overrides Function Validar() As String
        ' Campos(0) and Campos(1) are the employee and document type only because of the order of
        ' the Campo calls in the constructor, so reordering those calls changes what is validated.
        ' An empty string means the record is valid.
        If IsDBNull(Leer(Campos(0))) Then Return "Elige el empleado."
        If IsDBNull(Leer(Campos(1))) Then Return "Elige el documento."
        Return ""
    End Function

    ''' <summary>Toma el archivo que se guardara con el documento.</summary>
    Friend Sub PonerArchivo(ruta As String)
        ' The whole file is read into memory before its size is checked. Read errors and the size
        ' error both propagate to the caller; Adjuntar shows them in a message box.
        Dim bytes = IO.File.ReadAllBytes(ruta)
        If bytes.Length > MaximoBytes Then Throw New InvalidOperationException("El archivo pasa de 10 MB; escanéalo con menor resolución.")
        ' Only the file name is kept, not the folder. It later becomes archivo_nombre and part of
        ' the temporary file's name.
        archivo = bytes : archivoNombre = IO.Path.GetFileName(ruta) : lblArchivo.Text = archivoNombre
    End Sub

    Private Sub Adjuntar(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog() With {.Filter = "Documentos|*.pdf;*.jpg;*.jpeg;*.png;*.bmp;*.tif;*.tiff|Todos|*.*"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                PonerArchivo(dlg.FileName)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Every save first stamps the current user and time. The file columns are written only when a
    ''' new file is pending, so editing the other fields keeps the stored file.
    ''' </summary>
    Protected Overrides Sub DespuesDeGuardar(cn As MySqlConnection, id As Integer)
        Using cmd As New MySqlCommand("UPDATE rh_empleado_documentos SET usuario_id=@u, usuario=@n, updated_at=NOW() WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@u", Sesion.UsuarioActualID) : cmd.Parameters.AddWithValue("@n", Sesion.NombreUsuarioActual)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
        If archivo Is Nothing Then Return
        Using cmd As New MySqlCommand("UPDATE rh_empleado_documentos SET archivo_blob=@b, archivo_nombre=@nom, archivo_bytes=@len, hash_sha256=@h WHERE id=@id", cn)
            ' The parameter is typed explicitly as LongBlob so the byte array is sent as binary.
            cmd.Parameters.Add("@b", MySqlDbType.LongBlob).Value = archivo
            cmd.Parameters.AddWithValue("@nom", archivoNombre) : cmd.Parameters.AddWithValue("@len", archivo.Length)
            Using sha = Security.Cryptography.SHA256.Create()
                ' The hash is the SHA-256 of the same bytes that are stored, written as 64
                ' lowercase hex characters without dashes.
                cmd.Parameters.AddWithValue("@h", BitConverter.ToString(sha.ComputeHash(archivo)).Replace("-", "").ToLowerInvariant())
            End Using
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
        ' The pending file is cleared so a later save of the same record does not write the blob
        ' again.
        archivo = Nothing
    End Sub

    ''' <summary>Escribe el archivo guardado en la carpeta temporal y devuelve su ruta ("" si no hay).</summary>
    Friend Shared Function ArchivoATemporal(id As Integer) As String
        Using cn = ObtenerConexion()
            cn.Open()
            ' Requiring a blob means a row that has a name but no file returns "" just like a
            ' missing row.
            Using cmd As New MySqlCommand("SELECT archivo_blob, archivo_nombre FROM rh_empleado_documentos WHERE id=@id AND archivo_blob IS NOT NULL", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return ""
                    Dim carpeta = IO.Path.Combine(IO.Path.GetTempPath(), "checador_expediente")
                    IO.Directory.CreateDirectory(carpeta)
                    ' Prefixing the id keeps documents that share a file name apart. GetFileName
                    ' strips any folder from the stored name. Opening the same document again
                    ' overwrites the earlier copy.
                    Dim ruta = IO.Path.Combine(carpeta, id & "_" & IO.Path.GetFileName(rd.GetString(1)))
                    IO.File.WriteAllBytes(ruta, DirectCast(rd(0), Byte()))
                    Return ruta
                End Using
            End Using
        End Using
    End Function

    Private Sub Ver(id As Integer)
        ' An id of 0 is a record that has not been saved yet, so it has no stored file to open.
        Dim ruta = If(id > 0, ArchivoATemporal(id), "")
        If ruta = "" Then
            MessageBox.Show("El documento no tiene archivo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' UseShellExecute opens the file with the program the system associates with its
            ' extension.
            Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("No fue posible abrir el archivo: " & ex.Message & Environment.NewLine & ruta, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Protected Overrides Sub Desactivar()
        ' With no record showing, there is nothing to give a baja.
        If idActual = 0 Then Return
        If Not Sesion.TienePermiso("rhBajaExpediente") Then
            MessageBox.Show("No tienes permiso para dar de baja documentos del expediente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' InputBox returns "" when cancelled, so cancelling and entering a blank reason both stop
        ' the baja.
        Dim motivo = InputBox("Motivo de la baja del documento:", Text).Trim()
        If motivo = "" Then Return
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("UPDATE rh_empleado_documentos SET activo=0, baja_motivo=@m, baja_usuario=@u, baja_at=NOW() WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@m", motivo) : cmd.Parameters.AddWithValue("@u", Sesion.NombreUsuarioActual)
                cmd.Parameters.AddWithValue("@id", idActual)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Reloading the list makes the document disappear, because of the activo=1 filter. Limpiar
        ' then empties the form.
        CargarLista()
        Limpiar()
    End Sub
End Class
