' Builds a one-page Letter PDF payroll receipt from a stamped CFDI 4.0 payroll XML string and
' returns the file as a byte array. GenerarPdfCfdiNomina parses the XML once and draws the page
' top to bottom, in this order: header, issuer and receiver columns, fiscal data, worker data,
' perception, deduction and other-payment tables, totals, a QR block with the fiscal strings, and
' a footer. A running y coordinate is passed into each drawing helper, and each helper returns the
' y where the next element starts. The open MySqlConnection is only read, for the company logo and
' for catalog descriptions. Any lookup failure falls back to the raw code, or to no logo.
Imports System.IO
Imports System.Text
Imports MySql.Data.MySqlClient
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports QRCoder

Module modGenerarPdfCfdiNomina

    ''' <summary>
    ''' The three XML namespaces match the CFDI 4.0 root, the payroll 1.2 complement and the digital
    ''' stamp. Every element lookup below must be qualified with one of them, or it returns Nothing.
    ''' </summary>
    Private ReadOnly nsCfdi As XNamespace = "http://www.sat.gob.mx/cfd/4"
    Private ReadOnly nsNomina As XNamespace = "http://www.sat.gob.mx/nomina12"
    Private ReadOnly nsTfd As XNamespace = "http://www.sat.gob.mx/TimbreFiscalDigital"

    ''' <summary>
    ''' The caller must supply a CFDI that has a Complemento holding both the stamp and a Nomina
    ''' element. Both are dereferenced without checks, so their absence throws before any drawing.
    ''' The caller owns the connection and must have it open.
    ''' </summary>
    Public Function GenerarPdfCfdiNomina(cn As MySqlConnection, xmlCfdi As String) As Byte()
        '================== PARSEO DEL XML ==================
        Dim xml As XElement = XDocument.Parse(xmlCfdi).Root
        Dim emisor As XElement = xml.Element(nsCfdi + "Emisor")
        Dim receptor As XElement = xml.Element(nsCfdi + "Receptor")
        Dim complemento As XElement = xml.Element(nsCfdi + "Complemento")
        Dim timbre As XElement = complemento.Element(nsTfd + "TimbreFiscalDigital")
        Dim nomina As XElement = complemento.Element(nsNomina + "Nomina")
        Dim nominaEmisor As XElement = nomina.Element(nsNomina + "Emisor")
        Dim nominaReceptor As XElement = nomina.Element(nsNomina + "Receptor")
        ' Percepciones, Deducciones and OtrosPagos may be absent. Each is tested for Nothing where
        ' its table is drawn.
        Dim percepciones As XElement = nomina.Element(nsNomina + "Percepciones")
        Dim deducciones As XElement = nomina.Element(nsNomina + "Deducciones")
        Dim otrosPagos As XElement = nomina.Element(nsNomina + "OtrosPagos")

        '================== CREACIÓN DEL DOCUMENTO PDF ==================
        ResolvedorFuentesPdf.Instalar()
        Dim doc As New PdfDocument()
        Dim pg As PdfPage = doc.AddPage()
        ' The size must be set before the width is read on the next lines. Letter gives a width of
        ' 612 points, so anchoUtil is 612 - 56 = 556 and the right column starts at xDer = 306 + 8
        ' = 314.
        pg.Size = PageSize.Letter
        Dim gfx As XGraphics = XGraphics.FromPdfPage(pg)

        Dim margen As Double = 28
        Dim pgAncho As Double = pg.Width.Point
        Dim anchoUtil As Double = pgAncho - margen * 2
        Dim xIzq As Double = margen
        Dim xDer As Double = pgAncho / 2.0 + 8

        '================== PALETA ==================
        Dim bPrim As New XSolidBrush(XColor.FromArgb(180, 55, 90))
        Dim bGris As New XSolidBrush(XColor.FromArgb(100, 100, 100))
        Dim fTitulo As New XFont("Arial", 15, XFontStyleEx.Bold)
        Dim fEmisor As New XFont("Arial", 9.5, XFontStyleEx.Bold)
        Dim fLabel As New XFont("Arial", 7.5, XFontStyleEx.Bold)
        Dim fValor As New XFont("Arial", 8, XFontStyleEx.Regular)
        Dim fTabla As New XFont("Arial", 6.3, XFontStyleEx.Regular)
        Dim fTablaB As New XFont("Arial", 6.3, XFontStyleEx.Bold)

        ' yTop is the shared vertical cursor, in points from the top of the page. Every section
        ' advances it through the values returned by the helpers.
        Dim yTop As Double = margen

        '================== LOGO ==================
        Dim logoBytes As Byte() = ObtenerLogoEmpresa(cn)
        ' The logo is scaled to a fixed height of 40 points, and its width keeps the pixel aspect
        ' ratio. A 300x100 image becomes 120 wide and is drawn at x = 612 - 28 - 120 = 464, flush
        ' with the right margin. If the bytes cannot be decoded, the exception is swallowed and
        ' the receipt is produced without a logo.
        If logoBytes IsNot Nothing Then
            Try
                Using ms As New MemoryStream(logoBytes)
                    Using img As XImage = XImage.FromStream(ms)
                        Dim altoLogo As Double = 40
                        Dim anchoLogo As Double = altoLogo * (CDbl(img.PixelWidth) / CDbl(img.PixelHeight))
                        gfx.DrawImage(img, pgAncho - margen - anchoLogo, yTop, anchoLogo, altoLogo)
                    End Using
                End Using
            Catch
            End Try
        End If

        '================== TÍTULO + FOLIO ==================
        gfx.DrawString("RECIBO DE NÓMINA", fTitulo, bPrim, New XPoint(xIzq, yTop + 13))
        ' Serie and Folio are joined with a space. A missing attribute leaves that part empty. The
        ' folio is right-aligned at baseline yTop + 55, which is 83, below the 40-point logo band.
        ' The header then advances yTop by only 46.
        Dim textoFolio As String = "FOLIO: " & Atrib(xml, "Serie") & " " & Atrib(xml, "Folio")
        DibujarDerecha(gfx, textoFolio, fValor, XBrushes.Black, pgAncho - margen, yTop + 55)
        yTop += 46

        '================== EMISOR + RECEPTOR ==================
        Dim yEmi As Double = yTop
        gfx.DrawString("Emisor:", fLabel, XBrushes.Black, New XPoint(xIzq, yEmi + 7))
        yEmi += 10
        gfx.DrawString(Atrib(emisor, "Nombre"), fEmisor, XBrushes.Black, New XPoint(xIzq, yEmi + 8))
        yEmi += 12
        gfx.DrawString(Atrib(emisor, "Rfc"), fValor, XBrushes.Black, New XPoint(xIzq, yEmi + 7))
        yEmi += 13
        yEmi = FilaEtiqueta(gfx, xIzq, yEmi, fLabel, fValor, "Lugar de Expedición:", Atrib(xml, "LugarExpedicion"))
        ' CatDesc turns the regime code into "code - description" when the catalog has that code.
        yEmi = FilaEtiqueta(gfx, xIzq, yEmi, fLabel, fValor, "Régimen Fiscal:", CatDesc(cn, "FISCALREGIMENS", Atrib(emisor, "RegimenFiscal")))
        yEmi = FilaEtiqueta(gfx, xIzq, yEmi, fLabel, fValor, "Efecto del comprobante:", Atrib(xml, "TipoDeComprobante") & " - Nómina")

        Dim yRec As Double = yTop
        gfx.DrawString("Receptor:", fLabel, XBrushes.Black, New XPoint(xDer, yRec + 7))
        yRec += 10
        gfx.DrawString(Atrib(receptor, "Nombre"), fEmisor, XBrushes.Black, New XPoint(xDer, yRec + 8))
        yRec += 12
        gfx.DrawString(Atrib(receptor, "Rfc"), fValor, XBrushes.Black, New XPoint(xDer, yRec + 7))
        yRec += 13
        yRec = FilaEtiqueta(gfx, xDer, yRec, fLabel, fValor, "Código postal:", Atrib(receptor, "DomicilioFiscalReceptor"))
        yRec = FilaEtiqueta(gfx, xDer, yRec, fLabel, fValor, "Uso del CFDI:", CatDesc(cn, "CFDIUSES", Atrib(receptor, "UsoCFDI")))
        yRec = FilaEtiqueta(gfx, xDer, yRec, fLabel, fValor, "Régimen Fiscal:", CatDesc(cn, "FISCALREGIMENS", Atrib(receptor, "RegimenFiscalReceptor")))

        ' Taking the larger of the two column cursors places the separator below whichever column
        ' came out taller.
        yTop = Math.Max(yEmi, yRec) + 4
        yTop = LineaSeparadora(gfx, xIzq, pgAncho - margen, yTop)

        '================== DATOS FISCALES ==================
        yTop = FilaEtiqueta(gfx, xIzq, yTop, fLabel, fValor, "Folio Fiscal:", Atrib(timbre, "UUID"))
        yTop = FilaEtiqueta(gfx, xIzq, yTop, fLabel, fValor, "Fecha / Hora de Emisión:", FormatoFecha(Atrib(xml, "Fecha")))
        yTop = FilaEtiqueta(gfx, xIzq, yTop, fLabel, fValor, "No. de Certificado Digital:", Atrib(xml, "NoCertificado"))
        yTop += 3
        yTop = LineaSeparadora(gfx, xIzq, pgAncho - margen, yTop)

        '================== DATOS DEL TRABAJADOR ==================
        Dim yD As Double = yTop
        yD = FilaEtiqueta(gfx, xIzq, yD, fLabel, fValor, "Registro Patronal:", Atrib(nominaEmisor, "RegistroPatronal"))
        yD = FilaEtiqueta(gfx, xIzq, yD, fLabel, fValor, "No. Empleado:", Atrib(nominaReceptor, "NumEmpleado"))
        yD = FilaEtiqueta(gfx, xIzq, yD, fLabel, fValor, "CURP:", Atrib(nominaReceptor, "Curp"))
        yD = FilaEtiqueta(gfx, xIzq, yD, fLabel, fValor, "No. Seguro Social:", Atrib(nominaReceptor, "NumSeguridadSocial"))
        yD = FilaEtiqueta(gfx, xIzq, yD, fLabel, fValor, "Departamento:", Atrib(nominaReceptor, "Departamento"))
        yD = FilaEtiqueta(gfx, xIzq, yD, fLabel, fValor, "Banco:", Atrib(nominaReceptor, "Banco"))
        yD = FilaEtiqueta(gfx, xIzq, yD, fLabel, fValor, "CLABE:", Atrib(nominaReceptor, "CuentaBancaria"))
        ' The integrated daily salary is prefixed with "$" but is not passed through Moneda, so it
        ' prints exactly as written in the XML.
        yD = FilaEtiqueta(gfx, xIzq, yD, fLabel, fValor, "Salario Diario Integrado:", "$" & Atrib(nominaReceptor, "SalarioDiarioIntegrado"))

        Dim yP As Double = yTop
        yP = FilaEtiqueta(gfx, xDer, yP, fLabel, fValor, "Fecha de Pago:", FormatoFecha(Atrib(nomina, "FechaPago")))
        yP = FilaEtiqueta(gfx, xDer, yP, fLabel, fValor, "Fecha Inicial de Pago:", FormatoFecha(Atrib(nomina, "FechaInicialPago")))
        yP = FilaEtiqueta(gfx, xDer, yP, fLabel, fValor, "Fecha Final de Pago:", FormatoFecha(Atrib(nomina, "FechaFinalPago")))
        yP = FilaEtiqueta(gfx, xDer, yP, fLabel, fValor, "No. de Días Pagados:", Atrib(nomina, "NumDiasPagados"))
        yP = FilaEtiqueta(gfx, xDer, yP, fLabel, fValor, "Fecha Inicio Rel. Laboral:", FormatoFecha(Atrib(nominaReceptor, "FechaInicioRelLaboral")))
        yP = FilaEtiqueta(gfx, xDer, yP, fLabel, fValor, "Puesto:", Atrib(nominaReceptor, "Puesto"))
        yP = FilaEtiqueta(gfx, xDer, yP, fLabel, fValor, "Tipo de Contrato:", CatDesc(cn, "CONTRACTTYPES", Atrib(nominaReceptor, "TipoContrato")))
        yP = FilaEtiqueta(gfx, xDer, yP, fLabel, fValor, "Tipo de Jornada:", CatDesc(cn, "TYPESOFJOURNEY", Atrib(nominaReceptor, "TipoJornada")))
        yP = FilaEtiqueta(gfx, xDer, yP, fLabel, fValor, "Periodicidad de Pago:", CatDesc(cn, "PAYMENTFREQUENCIES", Atrib(nominaReceptor, "PeriodicidadPago")))

        yTop = Math.Max(yD, yP) + 4
        yTop = LineaSeparadora(gfx, xIzq, pgAncho - margen, yTop)

        '================== PERCEPCIONES ==================
        yTop = TituloTabla(gfx, xIzq, yTop, fLabel, "Percepciones")
        ' Column widths are fractions of anchoUtil and add up to 1. With 556 points, Clave is
        ' 55.6, Concepto 305.8, and Gravado and Exento are 97.3 each.
        Dim anchosPerc() As Double = {0.1, 0.55, 0.175, 0.175}
        ' The Percepciones title and header are drawn even when the XML has no perceptions, so
        ' that table always appears. The deductions and other-payment tables below appear only
        ' when they have rows.
        yTop = EncabezadoTabla(gfx, xIzq, yTop, anchoUtil, fTablaB, {"Clave", "Concepto", "Gravado", "Exento"}, anchosPerc)
        If percepciones IsNot Nothing Then
            For Each p As XElement In percepciones.Elements(nsNomina + "Percepcion")
                yTop = FilaTabla(gfx, xIzq, yTop, anchoUtil, fTabla,
                                 {Atrib(p, "Clave"), Atrib(p, "Concepto"), Moneda(Atrib(p, "ImporteGravado")), Moneda(Atrib(p, "ImporteExento"))},
                                 anchosPerc, {False, False, True, True})
            Next
        End If
        yTop += 3

        '================== DEDUCCIONES ==================
        If deducciones IsNot Nothing AndAlso deducciones.Elements(nsNomina + "Deduccion").Any() Then
            Dim anchosDed() As Double = {0.1, 0.7, 0.2}
            yTop = TituloTabla(gfx, xIzq, yTop, fLabel, "Deducciones")
            yTop = EncabezadoTabla(gfx, xIzq, yTop, anchoUtil, fTablaB, {"Clave", "Concepto", "Importe"}, anchosDed)
            For Each d As XElement In deducciones.Elements(nsNomina + "Deduccion")
                yTop = FilaTabla(gfx, xIzq, yTop, anchoUtil, fTabla,
                                 {Atrib(d, "Clave"), Atrib(d, "Concepto"), Moneda(Atrib(d, "Importe"))},
                                 anchosDed, {False, False, True})
            Next
            yTop += 3
        End If

        '================== OTROS PAGOS ==================
        If otrosPagos IsNot Nothing AndAlso otrosPagos.Elements(nsNomina + "OtroPago").Any() Then
            Dim anchosOp() As Double = {0.1, 0.6, 0.15, 0.15}
            yTop = TituloTabla(gfx, xIzq, yTop, fLabel, "Otros Pagos")
            yTop = EncabezadoTabla(gfx, xIzq, yTop, anchoUtil, fTablaB, {"Clave", "Concepto", "Subsidio Causado", "Importe"}, anchosOp)
            For Each o As XElement In otrosPagos.Elements(nsNomina + "OtroPago")
                ' SubsidioAlEmpleo is optional per OtroPago. When it is absent, Atrib returns ""
                ' and Moneda turns that into "0.00".
                Dim sub0 As XElement = o.Element(nsNomina + "SubsidioAlEmpleo")
                yTop = FilaTabla(gfx, xIzq, yTop, anchoUtil, fTabla,
                                 {Atrib(o, "Clave"), Atrib(o, "Concepto"), Moneda(Atrib(sub0, "SubsidioCausado")), Moneda(Atrib(o, "Importe"))},
                                 anchosOp, {False, False, True, True})
            Next
            yTop += 3
        End If

        yTop = LineaSeparadora(gfx, xIzq, pgAncho - margen, yTop)

        '================== TOTALES ==================
        Dim fTotalB As New XFont("Arial", 11, XFontStyleEx.Bold)
        ' The total is right-aligned on the same row as Subtotal and does not move yTop. The
        ' Subtotal row below then supplies the row advance.
        DibujarDerecha(gfx, "Total: $" & Moneda(Atrib(xml, "Total")), fTotalB, XBrushes.Black, pgAncho - margen, yTop + 9)
        yTop = FilaEtiqueta(gfx, xIzq, yTop, fLabel, fValor, "Subtotal:", "$" & Moneda(Atrib(xml, "SubTotal")))
        ' The Descuento row is drawn only when the attribute exists and is not blank.
        If Not String.IsNullOrWhiteSpace(Atrib(xml, "Descuento")) Then
            yTop = FilaEtiqueta(gfx, xIzq, yTop, fLabel, fValor, "Descuento:", "$" & Moneda(Atrib(xml, "Descuento")))
        End If
        yTop = FilaEtiqueta(gfx, xIzq, yTop, fLabel, fValor, "Método de Pago:", CatDesc(cn, "PAYMENTMETHODS", Atrib(xml, "MetodoPago")))
        yTop += 4
        yTop = LineaSeparadora(gfx, xIzq, pgAncho - margen, yTop)

        '================== SECCIÓN QR + DATOS FISCALES ==================
        Dim yBloque As Double = yTop + 4
        ' The QR code encodes the verification URL built from the total, both RFCs, the UUID and
        ' the tail of the CFD seal.
        Dim urlVer As String = ArmarUrlVerificacion(Atrib(xml, "Total"), Atrib(emisor, "Rfc"), Atrib(receptor, "Rfc"), Atrib(timbre, "UUID"), Atrib(timbre, "SelloCFD"))
        Dim qrSize As Double = 78

        ' The QR bitmap is written to memory as PNG and the stream is rewound before XImage reads
        ' it. Without the rewind, reading would start at the end of the stream. The image is drawn
        ' at a fixed 78x78 points, whatever its pixel size.
        Using bmpQr As Bitmap = GenerarImagenQr(urlVer)
            Using msQr As New MemoryStream()
                bmpQr.Save(msQr, Imaging.ImageFormat.Png)
                msQr.Position = 0
                Using imgQr As XImage = XImage.FromStream(msQr)
                    gfx.DrawImage(imgQr, xIzq, yBloque, qrSize, qrSize)
                End Using
            End Using
        End Using

        '--- Cadenas fiscales con fuente de 6.3 pt, saltos automáticos de línea ---
        Dim xFiscal As Double = xIzq + qrSize + 10
        Dim anchoFiscal As Double = pgAncho - margen - xFiscal
        Dim yI As Double = yBloque

        yI = BloqueTextoLargo(gfx, xFiscal, yI, anchoFiscal, fTablaB, fTabla, "Cadena Original del complemento de Certificación Digital del SAT", ArmarCadenaOriginalTfd(timbre))
        yI = BloqueTextoLargo(gfx, xFiscal, yI, anchoFiscal, fTablaB, fTabla, "Sello Digital del CFDI", Atrib(timbre, "SelloCFD"))
        yI = BloqueTextoLargo(gfx, xFiscal, yI, anchoFiscal, fTablaB, fTabla, "Sello Digital del SAT", Atrib(timbre, "SelloSAT"))

        ' The block ends below whichever is lower: the QR plus 4 points, or the last wrapped line
        ' of the three fiscal strings.
        yTop = Math.Max(yBloque + qrSize + 4, yI)
        yTop = FilaEtiqueta(gfx, xIzq, yTop, fLabel, fValor, "Fecha / Hora de Certificación:", FormatoFecha(Atrib(timbre, "FechaTimbrado")))
        ' FilaEtiqueta has already advanced yTop, so this right-column row falls one row below the
        ' certification date, not beside it. The PAC row then follows one row lower again, on the
        ' left.
        yTop = FilaEtiqueta(gfx, xDer, yTop, fLabel, fValor, "No. Serie Certificado SAT:", Atrib(timbre, "NoCertificadoSAT"))
        yTop = FilaEtiqueta(gfx, xIzq, yTop, fLabel, fValor, "RFC del PAC:", Atrib(timbre, "RfcProvCertif"))

        '================== PIE ==================
        Dim piePie As String = "Este documento es una representación impresa de un CFDI."
        Dim fPie As New XFont("Arial", 7.5, XFontStyleEx.Italic)
        ' The footer sits at a fixed baseline 28 points above the bottom edge, 792 - 28 = 764 on
        ' Letter. It does not depend on yTop.
        DibujarCentrado(gfx, piePie, fPie, bGris, pgAncho, pg.Height.Point - margen)

        '================== EXPORTAR A MEMORIA ==================
        Using salida As New MemoryStream()
            ' Passing False keeps the MemoryStream open after saving, so ToArray can still read
            ' the finished bytes inside the Using.
            doc.Save(salida, False)
            Return salida.ToArray()
        End Using
    End Function

    '################################################################
    '#                      FUNCIONES AUXILIARES                    #
    '################################################################

    Private Function Atrib(elem As XElement, nombre As String) As String
        If elem Is Nothing Then Return ""
        Dim a = elem.Attribute(nombre)
        Return If(a Is Nothing, "", a.Value)
    End Function

    ''' <summary>
    ''' The date is parsed with the invariant culture and reformatted as day/month/year followed by
    ''' the time. Text that does not parse, including "", is returned unchanged.
    ''' </summary>
    Private Function FormatoFecha(iso As String) As String
        Dim f As DateTime
        If DateTime.TryParse(iso, Globalization.CultureInfo.InvariantCulture,
                             Globalization.DateTimeStyles.None, f) Then
            Return f.ToString("dd/MM/yyyy - HH:mm:ss")
        End If
        Return iso
    End Function

    ''' <summary>
    ''' The amount is parsed with the invariant culture and formatted with two decimals and
    ''' thousands separators, so "1234.5" becomes "1,234.50". Blank input becomes "0.00". Non-blank
    ''' text that does not parse is returned as is.
    ''' </summary>
    Private Function Moneda(valor As String) As String
        Dim d As Decimal
        If Decimal.TryParse(valor, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then
            Return d.ToString("N2", Globalization.CultureInfo.InvariantCulture)
        End If
        Return If(String.IsNullOrWhiteSpace(valor), "0.00", valor)
    End Function

    ''' <summary>
    ''' The logo is read from configuration row id=1. A missing row, a NULL value, a non-binary
    ''' column or any database error all produce Nothing, and the receipt is then drawn without a
    ''' logo.
    ''' </summary>
    Private Function ObtenerLogoEmpresa(cn As MySqlConnection) As Byte()
        Try
            Using cmd As New MySqlCommand("SELECT logo FROM empresa_configuracion WHERE id=1", cn)
                Dim r = cmd.ExecuteScalar()
                If r IsNot Nothing AndAlso Not IsDBNull(r) Then Return DirectCast(r, Byte())
            End Using
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' CatDesc looks up a code in the named fiscal catalog with a parameterized query. A blank code
    ''' returns "". A hit returns "code - description", for example "X - Desc". A missing row or any
    ''' error returns the bare code, so the receipt always shows at least the code.
    ''' </summary>
    Private Function CatDesc(cn As MySqlConnection, catalogo As String, codigo As String) As String
        If String.IsNullOrWhiteSpace(codigo) Then Return ""
        Try
            Using cmd As New MySqlCommand("SELECT descripcion FROM nomina_fiscal_catalogos WHERE catalogo=@c AND codigo=@k LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@c", catalogo)
                cmd.Parameters.AddWithValue("@k", codigo)
                Dim r = cmd.ExecuteScalar()
                If r IsNot Nothing AndAlso Not IsDBNull(r) Then
                    Return codigo & " - " & r.ToString()
                End If
            End Using
        Catch
        End Try
        Return codigo
    End Function

    ''' <summary>
    ''' The stamp's original string is built as a pipe-delimited sequence with version 1.1 first,
    ''' enclosed by double pipes at both ends. Missing stamp attributes leave empty fields between
    ''' the pipes.
    ''' </summary>
    Private Function ArmarCadenaOriginalTfd(timbre As XElement) As String
        Return "||1.1|" & Atrib(timbre, "UUID") & "|" & Atrib(timbre, "FechaTimbrado") &
               "|" & Atrib(timbre, "RfcProvCertif") & "|" & Atrib(timbre, "SelloCFD") &
               "|" & Atrib(timbre, "NoCertificadoSAT") & "||"
    End Function

    Private Function ArmarUrlVerificacion(total As String, rfcEmisor As String, rfcReceptor As String,
                                          uuid As String, selloCfd As String) As String
        ' tt carries the total as formatted by Moneda, so it can contain thousands separators. fe
        ' is the last 8 characters of the CFD seal, or the whole seal if it is shorter. Only the
        ' two RFCs are URL-escaped.
        Dim totalFmt As String = Moneda(total)
        Dim fe As String = If(selloCfd.Length >= 8, selloCfd.Substring(selloCfd.Length - 8), selloCfd)
        Return "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" & uuid &
               "&re=" & Uri.EscapeDataString(rfcEmisor) & "&rr=" & Uri.EscapeDataString(rfcReceptor) & "&tt=" & totalFmt & "&fe=" & fe
    End Function

    ''' <summary>
    ''' The QR uses error-correction level M and 6 pixels per module. The returned Bitmap belongs to
    ''' the caller, which disposes of it in its Using block.
    ''' </summary>
    Private Function GenerarImagenQr(texto As String) As Bitmap
        Using gen As New QRCodeGenerator()
            Dim dat = gen.CreateQrCode(texto, QRCodeGenerator.ECCLevel.M)
            Using qrCode As New QRCode(dat)
                Return qrCode.GetGraphic(6)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' FilaEtiqueta draws one label/value row with its baseline at y + 7. The value starts right
    ''' after the label's measured width plus one space. A blank value is not drawn, so only the
    ''' label shows. Each row advances 10 points.
    ''' </summary>
    Private Function FilaEtiqueta(gfx As XGraphics, x As Double, y As Double,
                                  fEtiqueta As XFont, fValor As XFont,
                                  etiqueta As String, valor As String) As Double
        gfx.DrawString(etiqueta, fEtiqueta, XBrushes.Black, New XPoint(x, y + 7))
        If Not String.IsNullOrWhiteSpace(valor) Then
            Dim wEt As Double = gfx.MeasureString(etiqueta & " ", fEtiqueta).Width
            gfx.DrawString(valor, fValor, XBrushes.Black, New XPoint(x + wEt, y + 7))
        End If
        Return y + 10
    End Function

    ''' <summary>
    ''' The text is placed so that its measured width ends exactly at xDerecha.
    ''' </summary>
    Private Sub DibujarDerecha(gfx As XGraphics, texto As String, f As XFont, brocha As XBrush,
                               xDerecha As Double, y As Double)
        Dim w As Double = gfx.MeasureString(texto, f).Width
        gfx.DrawString(texto, f, brocha, New XPoint(xDerecha - w, y))
    End Sub

    ''' <summary>
    ''' The text is centered across the full page width, not the area inside the margins.
    ''' </summary>
    Private Sub DibujarCentrado(gfx As XGraphics, texto As String, f As XFont, brocha As XBrush,
                                anchoPag As Double, y As Double)
        Dim w As Double = gfx.MeasureString(texto, f).Width
        gfx.DrawString(texto, f, brocha, New XPoint((anchoPag - w) / 2.0, y))
    End Sub

    ''' <summary>
    ''' LineaSeparadora draws a light gray rule 0.75 points thick and returns y + 6, which leaves a
    ''' small gap before the next section.
    ''' </summary>
    Private Function LineaSeparadora(gfx As XGraphics, x1 As Double, x2 As Double, y As Double) As Double
        gfx.DrawLine(New XPen(XColor.FromArgb(190, 190, 190), 0.75), x1, y, x2, y)
        Return y + 6
    End Function

    Private Function TituloTabla(gfx As XGraphics, x As Double, y As Double, f As XFont, titulo As String) As Double
        gfx.DrawString(titulo, f, XBrushes.Black, New XPoint(x, y + 7))
        Return y + 10
    End Function

    ''' <summary>
    ''' EncabezadoTabla draws a shaded band 10 points tall behind the headers and returns y + 11,
    ''' leaving a 1-point gap before the first row. anchosPct must have at least as many entries as
    ''' encabezados.
    ''' </summary>
    Private Function EncabezadoTabla(gfx As XGraphics, x As Double, y As Double, anchoTotal As Double,
                                     f As XFont, encabezados() As String, anchosPct() As Double) As Double
        gfx.DrawRectangle(New XSolidBrush(XColor.FromArgb(235, 235, 240)), x, y, anchoTotal, 10)
        Dim cx As Double = x
        For i As Integer = 0 To encabezados.Length - 1
            Dim cancho As Double = anchoTotal * anchosPct(i)
            gfx.DrawString(encabezados(i), f, XBrushes.Black, New XPoint(cx + 2, y + 7))
            cx += cancho
        Next
        Return y + 11
    End Function

    ''' <summary>
    ''' valores, anchosPct and alinearDerecha are indexed together, so the two arrays must be at
    ''' least as long as valores. Right-aligned cells are measured and end 2 points inside the
    ''' column's right edge. Left-aligned cells start 2 points in, inside a rectangle 4 points
    ''' narrower than the column.
    ''' </summary>
    Private Function FilaTabla(gfx As XGraphics, x As Double, y As Double, anchoTotal As Double,
                               f As XFont, valores() As String, anchosPct() As Double,
                               alinearDerecha() As Boolean) As Double
        Dim cx As Double = x
        For i As Integer = 0 To valores.Length - 1
            Dim cancho As Double = anchoTotal * anchosPct(i)
            If alinearDerecha(i) Then
                Dim w As Double = gfx.MeasureString(valores(i), f).Width
                gfx.DrawString(valores(i), f, XBrushes.Black, New XPoint(cx + cancho - w - 2, y + 6))
            Else
                gfx.DrawString(valores(i), f, XBrushes.Black,
                               New XRect(cx + 2, y, cancho - 4, 10), XStringFormats.TopLeft)
            End If
            cx += cancho
        Next
        ' Rows advance 9 points even though the left-aligned rectangle is 10 tall, so consecutive
        ' rows are packed tightly.
        Return y + 9
    End Function

    ''' <summary>
    ''' Dibuja un bloque de texto largo (título en negrita + valor dividido en líneas
    ''' por caracteres, sin respetar palabras) y devuelve el y de fin.
    ''' </summary>
    Private Function BloqueTextoLargo(gfx As XGraphics, x As Double, y As Double, ancho As Double,
                                      fTitulo As XFont, fTexto As XFont, titulo As String, texto As String) As Double
        ' The title's baseline is at y + 6, and the first text line starts 8 points lower. Each
        ' wrapped line then takes 7 points, and 2 extra points follow the block. A 3-line seal
        ' therefore uses 8 + 21 + 2 = 31 points.
        gfx.DrawString(titulo, fTitulo, XBrushes.Black, New XPoint(x, y + 6))
        y += 8
        For Each linea As String In EnvolverPorCaracteres(gfx, texto, fTexto, ancho)
            gfx.DrawString(linea, fTexto, XBrushes.Black, New XPoint(x, y + 6))
            y += 7
        Next
        Return y + 2
    End Function

    ''' <summary>
    ''' Divide un texto en líneas cortando directamente por carácter
    ''' cuando se supera el ancho máximo, sin respetar palabras.
    ''' </summary>
    Private Function EnvolverPorCaracteres(gfx As XGraphics, texto As String, f As XFont, anchoMax As Double) As List(Of String)
        ' Empty or Nothing text returns an empty list, so BloqueTextoLargo draws only the title.
        Dim res As New List(Of String)
        If String.IsNullOrEmpty(texto) Then Return res
        Dim cur As New StringBuilder()
        For Each ch As Char In texto
            cur.Append(ch)
            ' The whole pending line is re-measured after each character. When adding a character
            ' pushes the width past anchoMax, that character is removed, the line is emitted, and
            ' the character starts the next line. No line exceeds the width unless a single
            ' character does.
            If gfx.MeasureString(cur.ToString(), f).Width > anchoMax Then
                cur.Length -= 1
                res.Add(cur.ToString())
                cur.Clear()
                cur.Append(ch)
            End If
        Next
        ' The leftover characters form the last line. They are never wider than anchoMax, because
        ' any overflow was already split off in the loop.
        If cur.Length > 0 Then res.Add(cur.ToString())
        Return res
    End Function

End Module
