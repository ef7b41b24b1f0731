' STAND-IN for the vendor portal (its official tax tables route and its superadmin check). It
' serves <carpeta>/tablas-fiscales.json, a file {"items":[...]} that a test or a tryer writes, as
' {"sha256":<SHA-256 of the text after "items":>, "items":[...]}; a file that carries its own
' "sha256" is served with that one. The superadmin check accepts only the SHA-256 hash it was
' started with (200) and refuses any other (401).
Imports System.Security.Cryptography
Imports System.Text

Public Class Portal
    Inherits ServidorHttp

    Private ReadOnly carpeta As String
    Private ReadOnly hashSuperadmin As String

    Public Sub New(puerto As Integer, carpetaDatos As String, hashAceptado As String)
        MyBase.New(puerto)
        carpeta = carpetaDatos
        hashSuperadmin = hashAceptado
        Directory.CreateDirectory(carpeta)
    End Sub

    Protected Overrides Sub Atender(ctx As HttpListenerContext)
        Select Case ctx.Request.HttpMethod & " " & ctx.Request.Url.AbsolutePath
            Case "POST /api/superadmin/verificar"
                Dim ok = String.Equals(Convert.ToString(LeerJson(ctx)("hash")), hashSuperadmin, StringComparison.OrdinalIgnoreCase)
                Responder(ctx, If(ok, 200, 401), "{}")
            Case "GET /api/tablas-fiscales"
                Dim archivo = Path.Combine(carpeta, "tablas-fiscales.json")
                If Not File.Exists(archivo) Then Responder(ctx, 404, "") : Return
                Dim datos = DirectCast(Json.DeserializeObject(File.ReadAllText(archivo)), Dictionary(Of String, Object))
                Dim items = Json.Serialize(datos("items"))
                Dim huella As Object = Nothing
                If Not datos.TryGetValue("sha256", huella) Then
                    Using sha = SHA256.Create()
                        huella = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(items))).Replace("-", "").ToLowerInvariant()
                    End Using
                End If
                Responder(ctx, 200, "{""sha256"":""" & huella.ToString() & """,""items"":" & items & "}")
            Case Else
                Responder(ctx, 404, "")
        End Select
    End Sub
End Class
