Imports PdfSharp.Fonts

''' <summary>
''' Fuentes para los PDF del CFDI (PDFsharp) donde no hay fuentes de Windows (Mono en Linux):
''' cualquier familia se toma de DejaVu Sans (paquete fonts-dejavu-core de Debian), con su
''' negrita y su cursiva. En Windows no se instala y PDFsharp usa las del sistema.
''' </summary>
Friend Class ResolvedorFuentesPdf
    Implements IFontResolver

    Private Const Carpeta As String = "/usr/share/fonts/truetype/dejavu/"

    Friend Shared Sub Instalar()
        If Environment.OSVersion.Platform = PlatformID.Win32NT OrElse GlobalFontSettings.FontResolver IsNot Nothing Then Return
        GlobalFontSettings.FontResolver = New ResolvedorFuentesPdf()
    End Sub

    Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Return New FontResolverInfo("DejaVuSans" & If(bold, "-Bold", "") & If(italic, If(bold, "Oblique", "-Oblique"), ""))
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
        Return IO.File.ReadAllBytes(Carpeta & faceName & ".ttf")
    End Function
End Class
