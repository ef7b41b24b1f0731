Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module CifradoConfiguracion

    ' Marcador que identifica a un archivo de configuracion cifrado y la
    ' version del esquema de cifrado utilizada.
    Public Const MarcadorCifrado As String = "WISPCFG1:"

    ' Frase secreta embebida. Combinada con un salt fijo y PBKDF2 para
    ' derivar la llave AES.
    Private ReadOnly Passphrase As String = "CHANGE_ME_PASSPHRASE"
    Private ReadOnly Salt As Byte() = Encoding.UTF8.GetBytes("CHANGE_ME_SALT_16")

    Private Function ObtenerLlave() As Byte()
        Using kdf As New Rfc2898DeriveBytes(Passphrase, Salt, 100000, HashAlgorithmName.SHA256)
            Return kdf.GetBytes(32) ' AES-256
        End Using
    End Function

    Public Function EsContenidoCifrado(contenido As String) As Boolean
        Return contenido IsNot Nothing AndAlso contenido.StartsWith(MarcadorCifrado)
    End Function

    ''' <summary> Cifra un texto plano y devuelve "MARCADOR" + Base64(IV+datos). </summary>
    Public Function Cifrar(textoPlano As String) As String
        Using algoritmo As Aes = Aes.Create()
            algoritmo.Key = ObtenerLlave()
            algoritmo.GenerateIV()
            Using encryptor As ICryptoTransform = algoritmo.CreateEncryptor()
                Dim entrada As Byte() = Encoding.UTF8.GetBytes(textoPlano)
                Dim cifrado As Byte() = encryptor.TransformFinalBlock(entrada, 0, entrada.Length)
                Dim salida As Byte() = New Byte(algoritmo.IV.Length + cifrado.Length - 1) {}
                Buffer.BlockCopy(algoritmo.IV, 0, salida, 0, algoritmo.IV.Length)
                Buffer.BlockCopy(cifrado, 0, salida, algoritmo.IV.Length, cifrado.Length)
                Return MarcadorCifrado & Convert.ToBase64String(salida)
            End Using
        End Using
    End Function

    ''' <summary> Descifra el contenido que inicia con el marcador de cifrado. </summary>
    Public Function Descifrar(contenidoCifrado As String) As String
        Dim datos As Byte() = Convert.FromBase64String(contenidoCifrado.Substring(MarcadorCifrado.Length))
        Using algoritmo As Aes = Aes.Create()
            algoritmo.Key = ObtenerLlave()
            Dim iv As Byte() = New Byte(algoritmo.IV.Length - 1) {}
            Buffer.BlockCopy(datos, 0, iv, 0, iv.Length)
            algoritmo.IV = iv
            Dim cifrado As Byte() = New Byte(datos.Length - iv.Length - 1) {}
            Buffer.BlockCopy(datos, iv.Length, cifrado, 0, cifrado.Length)
            Using decryptor As ICryptoTransform = algoritmo.CreateDecryptor()
                Dim plano As Byte() = decryptor.TransformFinalBlock(cifrado, 0, cifrado.Length)
                Return Encoding.UTF8.GetString(plano)
            End Using
        End Using
    End Function

    ''' <summary> Arma el contenido del archivo de configuracion (formato INI). </summary>
    Public Function ArmarConfiguracion(host As String, puerto As String,
                                       usuario As String, clave As String, baseDatos As String) As String
        Return String.Join(vbLf, {
            $"server={host}",
            $"port={puerto}",
            $"user={usuario}",
            $"password={clave}",
            $"database={baseDatos}"})
    End Function

End Module
