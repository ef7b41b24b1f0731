' Validates a signed license file for this machine and builds the request text used to obtain one.
' TryLeerLicencia reads key=value lines through LeerArchivo and picks the format from the header.
' It then decrypts each field with DescifrarCampo, compares the machine id with ObtenerIdEquipo,
' rebuilds the signed text with CanonicoDeFormato and checks it against the RSA public key before
' it fills a LicenciaFirmada. VerificarFirmaBD repeats the signature check from values stored in
' the database, so both paths must produce identical canonical text.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Result of a successful TryLeerLicencia: Empresa and VersionSistema hold decoded text, Equipo
''' holds the hex machine id, and the rest come from decrypted fields.
''' </summary>
Public Class LicenciaFirmada
    Public Property Empresa As String
    Public Property Equipo As String
    Public Property VersionSistema As String
    Public Property Edicion As String
    Public Property Estado As String
    Public Property LimiteEmpleados As Integer
    Public Property MovilHabilitado As Boolean
    ''' <summary>
    ''' False for format 1 licenses, which carry no fiscal field; RhHabilitado is likewise False
    ''' below format 3.
    ''' </summary>
    Public Property FiscalHabilitado As Boolean
    Public Property RhHabilitado As Boolean
    ''' <summary>
    ''' 1, 2 or 3, taken from the header; VerificarFirmaBD needs the same number to rebuild the
    ''' signed text.
    ''' </summary>
    Public Property FormatoLicencia As Integer
    Public Property Serie As String
    ''' <summary>
    ''' Base64 RSA signature kept as read, so it can be stored and checked again later with
    ''' VerificarFirmaBD.
    ''' </summary>
    Public Property Firma As String
    ' Vigencia temporal y limite de usuarios
    Public Property FechaInicio As Date
    Public Property LimiteUsuarios As Integer
    Public Property DuracionDias As Integer
End Class

Public Module LicenciaSeguridad
    ''' <summary>
    ''' RSA public key in the XML form that RSACryptoServiceProvider.FromXmlString reads; it can
    ''' only verify signatures.
    ''' </summary>
    Private Const ClavePublica As String =
        "<RSAKeyValue><Modulus>rwuoN5ss1B+KQagnk7H38cn47LVoZGnA2VgNCxh" &
        "oJwfzBsRU6vHRWVhEbc7BqIZqinYukfCUWglZybJ6SBs9qCtKtVrRWZQpC20QcaBZ" &
        "biMS7T7/WmUtD1A3LEox+U1sHMhF6JUwFtOMDetR+HndRgbsqql9XdtG7mg5j+2X" &
        "ViZ2Ce6yKdHnj47FlHfKHqv+HNHHaKusuamOuspscoI30pOIfY1Qaa559TsPQt4B" &
        "j87PAC9XauCnmZLdQEQllvUTymyHA7DeyrCERmxjyPMOhcoJf2VxMMcuon7jtNdW" &
        "fa6gyDWR1HWdBO2OG95jMEoBEuWVL/peERyRqbsc6cYfzQ==" &
        "</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    ''' <summary>
    ''' AES key used for every encrypted field in DescifrarCampo; its byte count must be a valid AES
    ''' key size or assigning Aes.Key throws.
    ''' </summary>
    Private ReadOnly LicAesKey As Byte() = Encoding.UTF8.GetBytes("REPLACE_WITH_32_BYTE_LICENSE_KEY")

    ''' <summary>
    ''' Joins the upper-cased machine name and the OS version string with a bar and hashes them with
    ''' SHA-256, giving 64 uppercase hex digits; a rename or an OS version change yields a new id,
    ''' and existing licenses then fail the equipo check.
    ''' </summary>
    Public Function ObtenerIdEquipo() As String
        Using sha As SHA256 = SHA256.Create()
            Dim origen = Environment.MachineName.Trim().ToUpperInvariant() & "|" & Environment.OSVersion.VersionString
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(origen))).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' A fixed first line, then empresa and version_sistema as Base64 of their UTF-8 bytes (null
    ''' becomes empty) and the machine id as plain hex, one per line.
    ''' </summary>
    Public Function CrearSolicitud(empresa As String, versionSistema As String) As String
        Return "CHECADOR-REQUEST-1" & Environment.NewLine &
            "empresa=" & ConvertirBase64(empresa) & Environment.NewLine &
            "equipo=" & ObtenerIdEquipo() & Environment.NewLine &
            "version_sistema=" & ConvertirBase64(versionSistema)
    End Function

    ''' <summary>
    ''' Sets licencia and returns True only when every step passes; on any failure, including
    ''' exceptions from Base64, decryption or number and date parsing, it returns False with a
    ''' message in mensaje and leaves licencia unchanged.
    ''' </summary>
    Public Function TryLeerLicencia(ruta As String, ByRef licencia As LicenciaFirmada, ByRef mensaje As String) As Boolean
        Try
            Dim pares = LeerArchivo(ruta)
            ' A missing or unknown header gives format 0 and stops before any field is read.
            Dim formatoLic = FormatoDeCabecera(If(pares.ContainsKey("cabecera"), pares("cabecera"), ""))
            If formatoLic = 0 Then
                mensaje = "El archivo no es una licencia de Checador valida."
                Return False
            End If

            ' The field set grows with the format: format 1 has these seven plus the four newer
            ' ones, format 2 adds fiscal, and format 3 adds fiscal and rh; all of them are
            ' encrypted.
            Dim camposCifradosFormato = New List(Of String) From {"empresa", "equipo", "version_sistema", "edicion", "estado", "limite", "movil"}
            If formatoLic >= 2 Then camposCifradosFormato.Add("fiscal")
            If formatoLic >= 3 Then camposCifradosFormato.Add("rh")
            ' Nuevos campos cifrados: serie, fecha_inicio, limite_usuarios, duracion_dias
            camposCifradosFormato.AddRange(New String() {"serie", "fecha_inicio", "limite_usuarios", "duracion_dias"})

            Dim camposEsperados = New List(Of String)(camposCifradosFormato)
            camposEsperados.Add("firma")

            ' Every required field is checked before any decryption, so a missing one yields a
            ' named message instead of a key exception.
            For Each campo In camposEsperados
                If Not pares.ContainsKey(campo) Then
                    mensaje = "La licencia no incluye el campo " & campo & "."
                    Return False
                End If
            Next

            Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each campo In camposCifradosFormato
                ' Values stay as decrypted text; empresa and version_sistema are still Base64 here
                ' because the signature covers that encoded form.
                valores(campo) = DescifrarCampo(pares(campo))
            Next
            ' Verificar que la licencia corresponde a este equipo
            If valores("equipo") <> ObtenerIdEquipo() Then
                mensaje = "La licencia fue emitida para otro equipo."
                Return False
            End If
            ' Verificar firma digital RSA (el canónico difiere según el formato)
            Dim canonico = CanonicoDeFormato(formatoLic, valores)
            ' The signature is checked over the UTF-8 bytes of the canonical text with SHA-256;
            ' changing any character of a field, or the field order in the canonical builders,
            ' makes it fail.
            Using rsa As New RSACryptoServiceProvider()
                rsa.FromXmlString(ClavePublica)
                Dim firmaValida As Boolean = rsa.VerifyData(
                    Encoding.UTF8.GetBytes(canonico),
                    "SHA256",
                    Convert.FromBase64String(pares("firma")))
                If Not firmaValida Then
                    mensaje = "La firma digital de la licencia no es valida."
                    Return False
                End If
            End Using

            ' Format 1 has no fiscal or rh key in valores; AndAlso skips those lookups, so the
            ' format test must stay first. fecha_inicio must match yyyy-MM-dd exactly, and CInt
            ' must parse the numeric fields, or the exception lands in the Catch.
            licencia = New LicenciaFirmada With {
                .Empresa = ConvertirTexto(valores("empresa")),
                .Equipo = valores("equipo"),
                .VersionSistema = ConvertirTexto(valores("version_sistema")),
                .Edicion = valores("edicion"),
                .Estado = valores("estado"),
                .LimiteEmpleados = CInt(valores("limite")),
                .MovilHabilitado = valores("movil") = "1",
                .FiscalHabilitado = (formatoLic >= 2) AndAlso valores("fiscal") = "1",
                .RhHabilitado = (formatoLic >= 3) AndAlso valores("rh") = "1",
                .FormatoLicencia = formatoLic,
                .Serie = valores("serie"),
                .Firma = pares("firma"),
                .FechaInicio = Date.ParseExact(valores("fecha_inicio"), "yyyy-MM-dd", Nothing),
                .LimiteUsuarios = CInt(valores("limite_usuarios")),
                .DuracionDias = CInt(valores("duracion_dias"))
            }
            Return True
        Catch ex As Exception
            mensaje = "No fue posible validar la licencia: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a case-insensitive map: the trimmed first line goes under the key cabecera, and each
    ''' later line is split at its first '='. Lines without '=' or starting with it are skipped, and
    ''' a repeated key keeps its last value. Example: "limite = 50" gives limite → "50". An empty
    ''' file yields an empty map.
    ''' </summary>
    Private Function LeerArchivo(ruta As String) As Dictionary(Of String, String)
        Dim pares As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim lineas = File.ReadAllLines(ruta)
        If lineas.Length > 0 Then pares("cabecera") = lineas(0).Trim()
        For indice = 1 To lineas.Length - 1
            Dim posicion = lineas(indice).IndexOf("="c)
            If posicion > 0 Then
                pares(lineas(indice).Substring(0, posicion).Trim()) = lineas(indice).Substring(posicion + 1).Trim()
            End If
        Next
        Return pares
    End Function

    ' Retorna el formato de licencia segun la cabecera. 1 = original, 2 = con fiscal, 3 = con fiscal y rh; 0 = desconocido.
    Private Function FormatoDeCabecera(cabecera As String) As Integer
        ' The comparison is exact and case-sensitive, so a header that differs only in casing
        ' returns 0.
        Select Case cabecera
            Case "CHECADOR-LICENSE-1" : Return 1
            Case "CHECADOR-LICENSE-2" : Return 2
            Case "CHECADOR-LICENSE-3" : Return 3
            Case Else : Return 0
        End Select
    End Function

    ' Reconstruye el texto firmado según el formato de la licencia.
    Private Function CanonicoDeFormato(formato As Integer, valores As Dictionary(Of String, String)) As String
        ' Any number other than 2 or 3 uses the format 1 text.
        Select Case formato
            Case 2 : Return ContenidoFirmadoV2(valores)
            Case 3 : Return ContenidoFirmadoV3(valores)
            Case Else : Return ContenidoFirmado(valores)
        End Select
    End Function

    ''' <summary>
    ''' Lines are joined by LF in a fixed order with no trailing newline; this must match the signed
    ''' text byte for byte, so reordering fields or changing separators invalidates existing
    ''' licenses.
    ''' </summary>
    Private Function ContenidoFirmado(valores As Dictionary(Of String, String)) As String
        Return "CHECADOR-LICENSE-1" & vbLf &
            "empresa=" & valores("empresa") & vbLf &
            "equipo=" & valores("equipo") & vbLf &
            "version_sistema=" & valores("version_sistema") & vbLf &
            "edicion=" & valores("edicion") & vbLf &
            "estado=" & valores("estado") & vbLf &
            "limite=" & valores("limite") & vbLf &
            "movil=" & valores("movil") & vbLf &
            "serie=" & valores("serie") & vbLf &
            "fecha_inicio=" & valores("fecha_inicio") & vbLf &
            "limite_usuarios=" & valores("limite_usuarios") & vbLf &
            "duracion_dias=" & valores("duracion_dias")
    End Function

    ''' <summary>
    ''' Same as format 1, with fiscal inserted after movil.
    ''' </summary>
    Private Function ContenidoFirmadoV2(valores As Dictionary(Of String, String)) As String
        Return "CHECADOR-LICENSE-2" & vbLf &
            "empresa=" & valores("empresa") & vbLf &
            "equipo=" & valores("equipo") & vbLf &
            "version_sistema=" & valores("version_sistema") & vbLf &
            "edicion=" & valores("edicion") & vbLf &
            "estado=" & valores("estado") & vbLf &
            "limite=" & valores("limite") & vbLf &
            "movil=" & valores("movil") & vbLf &
            "fiscal=" & valores("fiscal") & vbLf &
            "serie=" & valores("serie") & vbLf &
            "fecha_inicio=" & valores("fecha_inicio") & vbLf &
            "limite_usuarios=" & valores("limite_usuarios") & vbLf &
            "duracion_dias=" & valores("duracion_dias")
    End Function

    ''' <summary>
    ''' Same as format 2, with rh inserted after fiscal.
    ''' </summary>
    Private Function ContenidoFirmadoV3(valores As Dictionary(Of String, String)) As String
        Return "CHECADOR-LICENSE-3" & vbLf &
            "empresa=" & valores("empresa") & vbLf &
            "equipo=" & valores("equipo") & vbLf &
            "version_sistema=" & valores("version_sistema") & vbLf &
            "edicion=" & valores("edicion") & vbLf &
            "estado=" & valores("estado") & vbLf &
            "limite=" & valores("limite") & vbLf &
            "movil=" & valores("movil") & vbLf &
            "fiscal=" & valores("fiscal") & vbLf &
            "rh=" & valores("rh") & vbLf &
            "serie=" & valores("serie") & vbLf &
            "fecha_inicio=" & valores("fecha_inicio") & vbLf &
            "limite_usuarios=" & valores("limite_usuarios") & vbLf &
            "duracion_dias=" & valores("duracion_dias")
    End Function

    ''' <summary>
    ''' Expects Base64 of a 16-byte IV followed by ciphertext, decrypted with the default Aes mode
    ''' and padding (CBC, PKCS7). Example: 48 decoded bytes give a 16-byte IV and 32 bytes of
    ''' ciphertext. Fewer than 16 bytes makes the copy throw, and a wrong key usually shows up as a
    ''' padding error.
    ''' </summary>
    Private Function DescifrarCampo(valor As String) As String
        Dim bytes = Convert.FromBase64String(valor)
        Using algoritmo = Aes.Create()
            algoritmo.Key = LicAesKey
            Dim iv(15) As Byte
            Buffer.BlockCopy(bytes, 0, iv, 0, 16)
            algoritmo.IV = iv
            ' An upper bound of bytes.Length − 17 gives an array of bytes.Length − 16 elements.
            Dim texto(bytes.Length - 17) As Byte
            Buffer.BlockCopy(bytes, 16, texto, 0, bytes.Length - 16)
            Using decryptor = algoritmo.CreateDecryptor()
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(texto, 0, texto.Length))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Null becomes empty, so the result is never null.
    ''' </summary>
    Public Function ConvertirBase64(texto As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(If(texto, "")))
    End Function

    ''' <summary>
    ''' Inverse of ConvertirBase64; it is applied to empresa and version_sistema only after the
    ''' signature has been verified.
    ''' </summary>
    Private Function ConvertirTexto(base64 As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(base64))
    End Function

    ' Verifica la firma digital contra los valores almacenados en la tabla 'licencia' de la BD.
    ' formatoLicencia: 1 = original, 2 = con fiscal, 3 = con fiscal y rh.
    Public Function VerificarFirmaBD(
            empresa As String, equipo As String, versionSistema As String,
            edicion As String, estado As String, limite As Integer,
            movil As Boolean, fiscal As Boolean, formatoLicencia As Integer, serie As String,
            fechaInicio As String, limiteUsuarios As Integer, duracionDias As Integer,
            firma As String, Optional rh As Boolean = False) As Boolean
        ' Rebuilds the decrypted form from plain database values: empresa and versionSistema are
        ' re-encoded to Base64 and booleans become "1" or "0", matching what was signed. The
        ' fiscal and rh entries are unused by formats that lack them. Any exception, such as bad
        ' Base64 in firma, returns False.
        Try
            ' An empty machine id or signature fails before any RSA work.
            If String.IsNullOrWhiteSpace(equipo) OrElse String.IsNullOrWhiteSpace(firma) Then Return False
            Dim valores As New Dictionary(Of String, String) From {
                {"empresa",           ConvertirBase64(empresa)},
                {"equipo",            equipo},
                {"version_sistema",   ConvertirBase64(versionSistema)},
                {"edicion",           edicion},
                {"estado",            estado},
                {"limite",            limite.ToString()},
                {"movil",             If(movil, "1", "0")},
                {"fiscal",            If(fiscal, "1", "0")},
                {"rh",                If(rh, "1", "0")},
                {"serie",             serie},
                {"fecha_inicio",      fechaInicio},
                {"limite_usuarios",   limiteUsuarios.ToString()},
                {"duracion_dias",     duracionDias.ToString()}
            }
            Dim canonico = CanonicoDeFormato(formatoLicencia, valores)
            Using rsa As New RSACryptoServiceProvider()
                rsa.FromXmlString(ClavePublica)
                Return rsa.VerifyData(
                    Encoding.UTF8.GetBytes(canonico),
                    "SHA256",
                    Convert.FromBase64String(firma))
            End Using
        Catch
            Return False
        End Try
    End Function
End Module
