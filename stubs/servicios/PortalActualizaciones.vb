' STAND-IN for the vendor's update portal (modActualizacionApp): serves the published-version JSON
' of a product from <carpeta>/<producto>.json (404 when there is none, i.e. nothing published) and
' the installer files of that folder under /descargas/<archivo>. A test or a tryer writes both.
Public Class PortalActualizaciones
    Inherits ServidorHttp

    Private ReadOnly carpeta As String

    Public Sub New(puerto As Integer, carpetaDatos As String)
        MyBase.New(puerto)
        carpeta = carpetaDatos
        Directory.CreateDirectory(carpeta)
    End Sub

    Protected Overrides Sub Atender(ctx As HttpListenerContext)
        Dim ruta = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim archivo As String = Nothing
        If ruta.Length = 3 AndAlso ruta(0) = "api" AndAlso ruta(1) = "actualizacion" Then
            archivo = Path.Combine(carpeta, Path.GetFileName(Uri.UnescapeDataString(ruta(2))) & ".json")
        ElseIf ruta.Length = 2 AndAlso ruta(0) = "descargas" Then
            archivo = Path.Combine(carpeta, Path.GetFileName(Uri.UnescapeDataString(ruta(1))))
        End If
        If archivo Is Nothing OrElse Not File.Exists(archivo) Then
            Responder(ctx, 404, "")
        Else
            Responder(ctx, 200, File.ReadAllBytes(archivo))
        End If
    End Sub
End Class
