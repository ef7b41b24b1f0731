' Copies employee photos from a ZK time clock into their database records without writing anything
' to the clock. BajarFotos first loads the clock's active checking employees over a short-lived
' connection. It then asks the device for all photos at once into a fresh temp folder, and for
' each employee falls back through a matching file, individual download, base64 data and a by-name
' buffer until one yields bytes. Each photo found is saved only if the record still has none,
' counts come back in ResultadoFotos, and the temp folder is removed in Finally whatever happens.
Imports MySql.Data.MySqlClient
Imports zkemkeeper

Module modFotosChecador

    ''' <summary>
    ''' Pairs the trimmed clock PIN, which names the photo on the device, with the employee id whose
    ''' record receives it.
    ''' </summary>
    Private Class EmpleadoConPin
        Public Property NumeroChecada As String
        Public Property IdEmpleadoReal As Integer
    End Class

    ''' <summary>
    ''' Actualizadas counts employees for whom bytes were found and GuardarFotoEmpleado was called;
    ''' SinFoto counts those where all four sources came back empty.
    ''' </summary>
    Public Class ResultadoFotos
        Public Property Actualizadas As Integer
        Public Property SinFoto As Integer
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>Empleados checadores del reloj; con soloSinFoto, solo los que no tienen foto.</summary>
    Private Function EmpleadosDelReloj(cn As MySqlConnection, idReloj As Integer, soloSinFoto As Boolean) As List(Of EmpleadoConPin)
        Dim lista As New List(Of EmpleadoConPin)
        ' IFNULL defaults let rows with null activo or checa count as 1 and a null type count as
        ' 2. The PIN is cast to CHAR so numeric values can be trimmed and tested for blanks. With
        ' soloSinFoto, both NULL and zero-length blobs mean no photo, the same test
        ' GuardarFotoEmpleado uses.
        Dim sql As String = "SELECT ech.numero_checada, er.id AS id_empleado_real " & _
                            "FROM empleadosch ech " & _
                            "INNER JOIN empleadosreal er ON er.id = ech.id_empleado_real " & _
                            "WHERE ech.id_reloj_origen = @id_reloj " & _
                            "AND IFNULL(er.activo, 1) = 1 " & _
                            "AND IFNULL(er.checa, 1) = 1 " & _
                            "AND IFNULL(er.id_tipo_empleado_checada, 2) = 2 " & _
                            "AND ech.numero_checada IS NOT NULL " & _
                            "AND TRIM(CAST(ech.numero_checada AS CHAR)) <> '' " & _
                            If(soloSinFoto, "AND (er.foto IS NULL OR OCTET_LENGTH(er.foto) = 0) ", "")

        Using cmd As New MySqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@id_reloj", idReloj)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    lista.Add(New EmpleadoConPin() With {.NumeroChecada = dr("numero_checada").ToString().Trim(), .IdEmpleadoReal = CInt(dr("id_empleado_real"))})
                End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Baja las fotos del reloj y las guarda en la base, sin tocar el disco del
    ''' checador. Por cada empleado prueba varias formas antes de rendirse: el
    ''' archivo en carpeta temporal, la descarga individual, la data en base64
    ''' y la pedida por nombre.
    ''' </summary>
    Public Function BajarFotos(zk As CZKEM, idReloj As Integer, machineNumber As Integer, Optional soloSinFoto As Boolean = True) As ResultadoFotos
        Dim resultado As New ResultadoFotos()
        ' The GUID gives each call its own folder, so files from another run cannot be matched;
        ' format "N" is 32 hex digits without dashes.
        Dim carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "checador_fotos_" & Guid.NewGuid().ToString("N"))
        Try
            Dim empleados As List(Of EmpleadoConPin)
            ' The connection is disposed before any device call, so none stays open while photos
            ' are fetched; each save opens its own.
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                empleados = EmpleadosDelReloj(cn, idReloj, soloSinFoto)
            End Using
            ' An empty list returns zero counts and an empty Mensaje without creating the folder
            ' or calling the device.
            If empleados.Count = 0 Then Return resultado

            IO.Directory.CreateDirectory(carpeta)
            'Se piden todas de una vez; si el firmware no lo soporta se continúa
            'y después se busca por empleado.
            Try
                zk.GetAllUserPhoto(machineNumber, carpeta & "\")
            Catch
                ' Si falla, se intenta de forma individual.
            End Try

            For Each emp In empleados
                Dim foto As Byte() = Nothing
                ' The bulk-downloaded file is tried first; a missing or zero-length file drops
                ' through to the next source.
                Dim archivo As String = BuscarFotoDescargada(carpeta, emp.NumeroChecada)
                If archivo <> "" Then foto = IO.File.ReadAllBytes(archivo)

                If foto Is Nothing OrElse foto.Length = 0 Then
                    ' Each fallback runs only when every earlier source left foto Nothing or
                    ' empty.
                    foto = FotoAArchivo(zk, machineNumber, emp.NumeroChecada, carpeta) 'respaldo descarga individual
                End If
                If foto Is Nothing OrElse foto.Length = 0 Then
                    foto = FotoBase64(zk, machineNumber, emp.NumeroChecada)
                End If
                If foto Is Nothing OrElse foto.Length = 0 Then
                    foto = FotoPorNombre(zk, machineNumber, emp.NumeroChecada) 'Respaldo
                End If

                If foto IsNot Nothing AndAlso foto.Length > 0 Then
                    GuardarFotoEmpleado(emp.IdEmpleadoReal, foto)
                    resultado.Actualizadas += 1
                Else
                    resultado.SinFoto += 1
                End If
            Next
            ' For example, 10 employees with 7 photos found gives "Fotos: 7 guardadas, 3 sin
            ' foto".
            resultado.Mensaje = "Fotos: " & resultado.Actualizadas & " guardadas, " & resultado.SinFoto & " sin foto"

            ' Si no se logró sacar ninguna, se anexa el diagnóstico para ver la falla.
            If resultado.Actualizadas = 0 Then
                ' Runs only when nothing was saved, and before Finally deletes the folder, because
                ' it also counts the files downloaded there.
                Dim diag As String = Diagnostico(zk, machineNumber, carpeta)
                If diag <> "" Then resultado.Mensaje &= vbCrLf & diag
            End If

        Catch ex As Exception
            ' Any database, file or save exception replaces Mensaje, while the counts reached so
            ' far are kept.
            resultado.Mensaje = "Error fotos: " & ex.Message
        Finally
            Try
                ' Cleanup errors are swallowed so they cannot replace the result already built.
                If IO.Directory.Exists(carpeta) Then IO.Directory.Delete(carpeta, True)
            Catch
            End Try
        End Try
        Return resultado
    End Function

    ''' <summary>Archivo en carpeta que corresponda al empleado.</summary>
    Public Function BuscarFotoDescargada(carpeta As String, numeroChecada As String) As String
        ' Estándar: pin.extensión.
        For Each ext In {".jpg", ".jpeg", ".bmp"}
            ' Exact names come first, so PIN 15 tries 15.jpg, 15.jpeg and 15.bmp in that order.
            Dim estandar As String = IO.Path.Combine(carpeta, numeroChecada & ext)
            If IO.File.Exists(estandar) Then Return estandar
        Next

        ' A scan follows: the name must equal the PIN ignoring case or end in "-PIN" or "_PIN". So
        ' "3_15.jpg" matches PIN 15, but "15.jpg" does not match PIN 5, since a separator is
        ' required.
        For Each f In IO.Directory.GetFiles(carpeta)
            Dim extension As String = IO.Path.GetExtension(f).ToLowerInvariant()
            Dim nombre As String = IO.Path.GetFileNameWithoutExtension(f).Trim()
            If extension = ".jpg" OrElse extension = ".jpeg" OrElse extension = ".bmp" Then
                If String.Equals(nombre, numeroChecada, StringComparison.OrdinalIgnoreCase) _
                   OrElse nombre.EndsWith("-" & numeroChecada, StringComparison.OrdinalIgnoreCase) _
                   OrElse nombre.EndsWith("_" & numeroChecada, StringComparison.OrdinalIgnoreCase) Then
                    Return f
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>Foto de un usuario por descarga individual.</summary>
    Public Function FotoAArchivo(zk As CZKEM, machineNumber As Integer, numeroChecada As String, carpeta As String) As Byte()
        ' Each extension is tried as the on-device name; success needs a True return and the file
        ' on disk, and an exception moves on to the next extension.
        For Each ext In {".jpg", ".jpeg", ".bmp"}
            Dim nombre As String = numeroChecada & ext
            Try
                If zk.DownloadUserPhoto(machineNumber, nombre, carpeta & "\") Then
                    Dim archivo As String = IO.Path.Combine(carpeta, nombre)
                    If IO.File.Exists(archivo) Then Return IO.File.ReadAllBytes(archivo)
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>Foto de un usuario en base64.</summary>
    Public Function FotoBase64(zk As CZKEM, machineNumber As Integer, numeroChecada As String) As Byte()
        For Each ext In {".jpg", ".jpeg", ".bmp"}
            Dim nombre As String = numeroChecada & ext
            Try
                Dim datos As String = ""
                Dim tamano As Integer = 0
                ' Needs a True return and a non-empty string; a failed base64 decode is swallowed
                ' and the next extension is tried, while tamano is not read.
                If zk.DownloadUserPhotoDataStr(machineNumber, nombre, datos, tamano) AndAlso datos <> "" Then
                    Try
                        Return Convert.FromBase64String(datos)
                    Catch
                    End Try
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>Último respaldo: pide la foto al checador por nombre de archivo.</summary>
    Public Function FotoPorNombre(zk As CZKEM, machineNumber As Integer, numeroChecada As String) As Byte()
        For Each nombre In {numeroChecada & ".jpg", numeroChecada & ".jpeg", numeroChecada & ".bmp"}
            Try
                ' The upper bound 1024*1024\2-1 gives 524,288 bytes. bufer(0) is passed by
                ' reference as the start of the buffer, longitud receives the byte count, and only
                ' that many bytes are copied; a count above the buffer size makes Array.Copy
                ' throw, which moves on to the next name.
                Dim bufer(1024 * 1024 \ 2 - 1) As Byte
                Dim longitud As Integer = 0
                If zk.GetPhotoByName(machineNumber, nombre, bufer(0), longitud) AndAlso longitud > 0 Then
                    Dim foto(longitud - 1) As Byte
                    Array.Copy(bufer, foto, longitud)
                    Return foto
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>Resumen compacto de lo que reconoce el checador, para saber la causa si no se pudo sacar ninguna foto.</summary>
    Public Function Diagnostico(zk As CZKEM, machineNumber As Integer, carpeta As String) As String
        Dim partes As New List(Of String)
        Try
            Dim fotos As Integer = 0, fotosTemp As Integer = 0, fotosRostro As Integer = 0
            ' Each count is added only when its call returns True; an exception skips the
            ' remaining device counts but still allows the file count below.
            If zk.GetPhotoCount(machineNumber, fotos, 0) Then partes.Add("fotos flag 0: " & fotos.ToString())
            If zk.GetPhotoCount(machineNumber, fotosTemp, 1) Then partes.Add("fotos flag 1: " & fotosTemp.ToString())
            If zk.GetUserFacePhotoCount(machineNumber, fotosRostro) Then partes.Add("fotos rostro: " & fotosRostro.ToString())
        Catch
        End Try
        Try
            Dim archivos() As String = IO.Directory.GetFiles(carpeta)
            partes.Add("archivos descargados: " & archivos.Length.ToString())
        Catch
        End Try
        ' An empty string tells BajarFotos to append nothing.
        If partes.Count = 0 Then Return ""
        Return String.Join(vbCrLf, partes)
    End Function

    ''' <summary>Guarda la foto solo en el expediente del empleado, si aún no tiene. No toca el checador.</summary>
    Public Sub GuardarFotoEmpleado(idEmpleadoReal As Integer, foto As Byte())
        Using cn As MySqlConnection = ObtenerConexion()
            cn.Open()
            ' The WHERE guard keeps an existing photo even when BajarFotos ran with soloSinFoto
            ' False, so such a call still counts the employee in Actualizadas while changing no
            ' row.
            Using cmd As New MySqlCommand("UPDATE empleadosreal SET foto = @foto WHERE id = @id AND (foto IS NULL OR OCTET_LENGTH(foto) = 0)", cn)
                cmd.Parameters.Add("@foto", MySqlDbType.Blob).Value = foto
                cmd.Parameters.AddWithValue("@id", idEmpleadoReal)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
