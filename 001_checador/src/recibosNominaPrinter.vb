' Draws payroll receipts, one per row of the summary table, onto a PrintDocument that can be
' previewed or printed. Each PrintPage call takes rows through the shared indiceEmpleado counter,
' which BeginPrint resets, and lays out one or two receipts per sheet depending on whether punches
' are included. A receipt combines the summary row, the per-employee concept tables passed in, and
' extra data read from MySQL: tax identifiers, integrated salary, loan balances and punches. Each
' lookup is cached per employee, so a preview followed by a print does not query again. Null or
' unparseable values and failed queries fall back to zero or empty text.
Imports System.Drawing.Printing

Public Class recibosNominaPrinter
    ' ==========================================
    ' MEDIDAS DEL RECIBO. El bloque completo mide ANCHO_RECIBO puntos de ancho
    ' y cada renglon mide ALTO_FILA puntos de alto. La hoja se imprime horizontal
    ' (Carta): sin checadas van dos recibos por hoja (arriba y abajo); con checadas,
    ' uno por hoja.
    Private Const ALTO_FILA As Integer = 14
    ''' <summary>
    ''' Width of the receipt body: the perceptions table starts at the left margin, the deductions
    ''' table ends at this offset, the header line is right-aligned within it, and the signature box
    ''' starts 20 units past it.
    ''' </summary>
    Private Const ANCHO_RECIBO As Integer = 720
    ' Maximo de caracteres para la etiqueta de un concepto de percepcion.
    Private Const MAX_ETIQUETA_CONCEPTO As Integer = 58

    ' ==========================================
    ' DATOS DEL REPORTE
    ' ==========================================
    Private ReadOnly resumen As DataTable                          ' una fila por empleado
    ''' <summary>
    ''' Concept rows keyed by employee id; an employee with no entry gets no itemised perceptions
    ''' beyond the summary amounts.
    ''' </summary>
    Private ReadOnly detalles As Dictionary(Of Integer, DataTable) ' id_empleado -> conceptos
    ''' <summary>
    ''' Period bounds are stored without time of day (see the constructor), so they line up with the
    ''' date-only keys and the SQL date parameters used in the lookups.
    ''' </summary>
    Private ReadOnly fechaInicio As Date
    Private ReadOnly fechaFin As Date
    ''' <summary>
    ''' When True, every receipt gets a full sheet with the punch table below it; when False, two
    ''' fixed-height receipts share a sheet.
    ''' </summary>
    Private ReadOnly incluirChecadas As Boolean
    ' Controla si en la observacion de las percepciones se muestra quien las autorizo.
    Private ReadOnly mostrarQuienAutorizo As Boolean
    ''' <summary>
    ''' Index of the next summary row to draw; PrintPage advances it and BeginPrint resets it, and
    ''' it is the only drawing state carried from page to page.
    ''' </summary>
    Private indiceEmpleado As Integer = 0
    ''' <summary>
    ''' Per-employee lookup caches keyed by id_empleado. They live as long as this instance and are
    ''' never cleared, so their results are reused by later preview or print runs, including the
    ''' empty or zero values stored after a failed query.
    ''' </summary>
    Private ReadOnly checadasCache As New Dictionary(Of Integer, DataTable)
    Private ReadOnly saldosPrestamoCache As New Dictionary(Of Integer, Decimal)
    ''' <summary>
    ''' RFC, CURP and NSS, in that order, as built by ObtenerDatosEmpleado.
    ''' </summary>
    Private ReadOnly datosEmpleadoCache As New Dictionary(Of Integer, String())
    Private ReadOnly sbcCache As New Dictionary(Of Integer, Decimal)
    ''' <summary>
    ''' Sum of the loans granted inside the period, from ObtenerPrestamosDelPeriodo.
    ''' </summary>
    Private ReadOnly prestamosPeriodoCache As New Dictionary(Of Integer, Decimal)

    ' Formatos de texto de una sola linea.
    Private ReadOnly aDerecha As New StringFormat() With {
        .Alignment = StringAlignment.Far,
        .LineAlignment = StringAlignment.Center,
        .FormatFlags = StringFormatFlags.NoWrap
    }
    ''' <summary>
    ''' The formats are shared by every draw call; NoWrap keeps each text on one line, clipped by
    ''' its layout rectangle instead of wrapping into the next row.
    ''' </summary>
    Private ReadOnly aIzquierda As New StringFormat() With {
        .Alignment = StringAlignment.Near,
        .LineAlignment = StringAlignment.Center,
        .FormatFlags = StringFormatFlags.NoWrap
    }
    Private ReadOnly alCentro As New StringFormat() With {
        .Alignment = StringAlignment.Center,
        .LineAlignment = StringAlignment.Center,
        .FormatFlags = StringFormatFlags.NoWrap
    }

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach BeginPrint and PrintPage; the same document
    ''' object serves both the preview and the print dialog.
    ''' </summary>
    Private WithEvents documento As New PrintDocument

    ''' <summary>
    ''' The summary rows are read by column name: id_empleado, numero, empleado, sucursal,
    ''' dias_trabajados, sueldo_base, bonos, neto, prestamos, descuento_faltas, deducciones and
    ''' adelantos, plus an optional viajes column. Both flags default to off.
    ''' </summary>
    Public Sub New(ByVal dtResumen As DataTable, ByVal detallesEmpleado As Dictionary(Of Integer, DataTable), ByVal inicio As Date, ByVal fin As Date, Optional ByVal conChecadas As Boolean = False, Optional ByVal conQuienAutorizo As Boolean = False)
        resumen = dtResumen
        detalles = detallesEmpleado
        ' Dropping the time keeps the day-by-day loop and the dictionary lookups on midnight
        ' dates, which is what the DATE() results of the punch query are compared against.
        fechaInicio = inicio.Date
        fechaFin = fin.Date
        incluirChecadas = conChecadas
        mostrarQuienAutorizo = conQuienAutorizo

        documento.DocumentName = "Recibos de nomina"
        ' PaperSize is in hundredths of an inch, so 850 x 1100 is letter. With Landscape the page
        ' is 1100 wide by 850 tall, and 35-unit margins leave a MarginBounds of 1030 x 780.
        documento.DefaultPageSettings.PaperSize = New PaperSize("Carta", 850, 1100)
        documento.DefaultPageSettings.Landscape = True
        documento.DefaultPageSettings.Margins = New Margins(35, 35, 35, 35)
    End Sub

    ''' <summary>
    ''' Rendering inside the preview runs the BeginPrint/PrintPage sequence, filling the caches that
    ''' a later Imprimir reuses.
    ''' </summary>
    Public Sub MostrarVistaPrevia(ByVal owner As IWin32Window)
        Using preview As New PrintPreviewDialog()
            preview.Document = documento
            preview.Text = "Vista previa de recibos"
            preview.Width = 1000
            preview.Height = 760
            preview.StartPosition = FormStartPosition.CenterParent
            preview.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>
    ''' Prints only after the user confirms; the dialog applies the chosen printer and settings to
    ''' the same document before Print runs it.
    ''' </summary>
    Public Sub Imprimir(ByVal owner As IWin32Window)
        Using dialogo As New PrintDialog()
            dialogo.Document = documento
            dialogo.UseEXDialog = True
            If dialogo.ShowDialog(owner) = DialogResult.OK Then
                documento.Print()
            End If
        End Using
    End Sub

    Private Sub documento_BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs) Handles documento.BeginPrint
        ' Each preview or print run starts from the first employee. Without this reset, a print
        ' after a preview would find the index already at the end and produce one empty page.
        indiceEmpleado = 0
    End Sub

    ''' <summary>
    ''' Called once per sheet by the print system; draws the next one or two receipts and reports
    ''' whether another sheet follows.
    ''' </summary>
    Private Sub documento_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs) Handles documento.PrintPage
        Dim g As Graphics = e.Graphics
        ' Receipts are placed inside the margins, while the cut line below uses the full page
        ' bounds.
        Dim area As Rectangle = e.MarginBounds

        If incluirChecadas Then
            ' Con checadas el recibo crece en alto, por lo que va uno por hoja.
            If indiceEmpleado < resumen.Rows.Count Then
                ' At most one receipt per page in this mode, because the punch table may extend
                ' down to area.Bottom.
                DibujarRecibo(g, resumen.Rows(indiceEmpleado), area)
                indiceEmpleado += 1
            End If
        Else
            ' Sin checadas el recibo es fijo: dos recibos por hoja, uno arriba y otro
            ' abajo, separados por una linea de corte.
            Dim topeHoja = e.PageBounds.Top + e.PageBounds.Height \ 2
            ' Splits the margin area into two equal halves with a 16-unit gap. With the default
            ' landscape letter settings the area is 780 tall, so each half is (780-16)\2 = 382.
            ' The lower half starts 398 below the top, and the cut line at the page midpoint (425)
            ' falls inside the gap from 417 to 433.
            Dim altoCelda = (area.Height - 16) \ 2
            Dim tercio1 As New Rectangle(area.Left, area.Top, area.Width, altoCelda)
            Dim tercio2 As New Rectangle(area.Left, area.Top + altoCelda + 16, area.Width, altoCelda)
            DibujarLineaCorte(g, e.PageBounds.Left + 25, topeHoja, e.PageBounds.Width - 50)
            ' Each half is filled only if rows remain, so an odd employee count leaves the lower
            ' half blank on the last sheet.
            If indiceEmpleado < resumen.Rows.Count Then
                DibujarRecibo(g, resumen.Rows(indiceEmpleado), tercio1)
                indiceEmpleado += 1
            End If
            If indiceEmpleado < resumen.Rows.Count Then
                DibujarRecibo(g, resumen.Rows(indiceEmpleado), tercio2)
                indiceEmpleado += 1
            End If
        End If

        ' Paging continues while unprinted rows remain. With an empty summary, one page is still
        ' produced, holding only the cut line when punches are off.
        e.HasMorePages = (indiceEmpleado < resumen.Rows.Count)
    End Sub

    ' ==========================================
    ' DIBUJO DEL RECIBO (un empleado por recibo)
    ' ==========================================
    Private Sub DibujarLineaCorte(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer)
        ' Dotted gray guide for cutting the sheet into its two receipts.
        Using p As New Pen(Color.Gray)
            p.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
            g.DrawLine(p, x, y, x + ancho, y)
        End Using
    End Sub

    ''' <summary>
    ''' Draws one employee's receipt top-down from the area's top-left corner, advancing y by fixed
    ''' steps. Beyond that position, the area is used only for its right edge (signature box) and,
    ''' with punches, its width and bottom. The fonts created here are disposed when the receipt is
    ''' finished.
    ''' </summary>
    Private Sub DibujarRecibo(ByVal g As Graphics, ByVal empleado As DataRow, ByVal area As Rectangle)
        ' Tipografias del recibo: titulo, etiquetas, valores, negritas y observaciones.
        Using fTitulo As New Font("Arial", 10.0F, FontStyle.Bold),
              fPeq As New Font("Arial", 6.8F, FontStyle.Regular),
              fNormal As New Font("Arial", 7.5F, FontStyle.Regular),
              fBold As New Font("Arial", 7.5F, FontStyle.Bold),
              fObs As New Font("Arial", 6.2F, FontStyle.Regular)

            ' Summary values go through ValorEntero and ValorDecimal, so a null or unparseable
            ' cell draws as 0.
            Dim idEmpleado As Integer = ValorEntero(empleado("id_empleado"))
            Dim numero As String = empleado("numero").ToString()
            Dim nombre As String = empleado("empleado").ToString()
            Dim sucursal As String = empleado("sucursal").ToString()

            ' Holds RFC, CURP and NSS; the entries are empty when the employee is not found or the
            ' query fails.
            Dim datos = ObtenerDatosEmpleado(idEmpleado)
            Dim diasTrabajados As Integer = ValorEntero(empleado("dias_trabajados"))
            Dim sueldoBase As Decimal = ValorDecimal(empleado("sueldo_base"))
            ' Daily ordinary salary is base pay divided by days worked: 3,500.00 over 7 days gives
            ' 500.00. Zero days shows 0.00 instead of dividing by zero.
            Dim salarioDiario As Decimal = If(diasTrabajados > 0, sueldoBase / diasTrabajados, 0D)

            Dim x As Integer = area.Left
            Dim y As Integer = area.Top

            ' === Encabezado del recibo ===
            ' A la izquierda el logo, "RECIBO DE NOMINA" y el nombre de la empresa; a la
            ' derecha, en el primer renglon, numero, sucursal y periodo del empleado.
            Dim textX As Integer = x
            ' The logo is optional; when LogoEmpresa returns Nothing, the title starts at the left
            ' margin.
            Dim logoEmp As Image = ReporteEncabezado.LogoEmpresa()
            If logoEmp IsNot Nothing Then
                Dim hLogo As Integer = 18
                ' The logo is scaled to 18 high with its aspect ratio kept, and its width is
                ' capped at 70. A 200 x 50 image gives 18 x 4 = 72, so it is drawn 70 x 18.
                Dim wLogo As Integer = CInt(Math.Min(hLogo * (CSng(logoEmp.Width) / CSng(logoEmp.Height)), 70.0F))
                g.DrawImage(logoEmp, New Rectangle(x, y, wLogo, hLogo))
                textX = x + wLogo + 6
            End If
            g.DrawString("RECIBO DE NOMINA", fTitulo, Brushes.Black, textX, y)
            Dim nombreEmpresa As String = ReporteEncabezado.NombreEmpresa()
            If nombreEmpresa <> "" Then
                g.DrawString(nombreEmpresa, fObs, Brushes.DimGray, textX, y + 13)
            End If
            ' Shares the title's row but is right-aligned across the full receipt width.
            g.DrawString("No. " & numero & "    " & sucursal & "    Periodo: " & fechaInicio.ToString("dd/MM/yyyy") & " - " & fechaFin.ToString("dd/MM/yyyy"),
                         fBold, Brushes.Black, New RectangleF(x, y + 1, ANCHO_RECIBO, ALTO_FILA), aDerecha)
            ' 24 clears the title plus the company-name line drawn 13 below it.
            y += 24

            ' === Bloque de identidad del empleado (4 renglones) ===
            Dim xVal As Integer = x + 430
            ' The left column of fields starts at x (108 label + 300 box) and the right column at
            ' x + 430 (120 label + 170 box), so together they span 720, matching ANCHO_RECIBO.
            DibujarCampo(g, "Nombre del empleado:", nombre, x, y, 108, 300, fPeq, fNormal, aIzquierda)
            DibujarCampo(g, "Dias trabajados", diasTrabajados.ToString(), xVal, y, 120, 170, fPeq, fNormal, alCentro)
            y += 16
            ' RFC and CURP share one box; Trim removes the separator when either value is empty.
            DibujarCampo(g, "R.F.C. / CURP:", (datos(0) & "  " & datos(1)).Trim(), x, y, 108, 300, fPeq, fNormal, aIzquierda)
            DibujarCampo(g, "F. de Pago", fechaFin.ToString("dd/MM/yyyy"), xVal, y, 120, 170, fPeq, fNormal, alCentro)
            y += 16
            DibujarCampo(g, "No. Afil. IMSS:", datos(2), x, y, 108, 300, fPeq, fNormal, aIzquierda)
            DibujarCampo(g, "Salario diario ordinario", salarioDiario.ToString("N2"), xVal, y, 120, 170, fPeq, fNormal, aDerecha)
            y += 16
            ' Integrated salary comes from the SBC history lookup; the left slot of this row stays
            ' empty.
            DibujarCampo(g, "Salario diario integrado", ObtenerSbc(idEmpleado).ToString("N2"), xVal, y, 120, 170, fPeq, fNormal, aDerecha)
            ' The extra 6 units separate the identity block from the tables.
            y += 22

            ' === Tablas de percepciones y deducciones ===
            Const anchoTabla As Integer = 350
            ' Perceptions sit at the left edge and deductions are right-aligned to ANCHO_RECIBO: x
            ' + 720 - 350 = x + 370, leaving a 20-unit gap between the two 350-wide tables.
            Dim xDeducciones As Integer = x + ANCHO_RECIBO - anchoTabla
            Dim totalPercepciones As Decimal = 0D
            Dim totalDeducciones As Decimal = 0D
            ' The ByRef total is set inside the CrearPercepciones call, an earlier argument than
            ' totalPercepciones, so the table receives the computed total; the same totals feed
            ' the summary rows below.
            Dim altoPercepciones As Integer = DibujarTabla(g, "PERCEPCIONES", CrearPercepciones(empleado, totalPercepciones), x, y, anchoTabla, "Total de percepciones", totalPercepciones, fBold, fNormal)
            Dim altoDeducciones As Integer = DibujarTabla(g, "DEDUCCIONES", CrearDeducciones(empleado, totalDeducciones), xDeducciones, y, anchoTabla, "Total de deducciones", totalDeducciones, fBold, fNormal)
            ' Both tables start at the same y, and the next block starts below the taller one plus
            ' 8.
            y += Math.Max(altoPercepciones, altoDeducciones) + 8

            ' === Resumen: Percepciones - Deducciones = Neto a pagar ===
            Dim neto As Decimal = ValorDecimal(empleado("neto"))
            ' The summary block sits under the deductions column, with rows at y, y+14 and y+32 (4
            ' extra units before the net row); the footer then starts at y+54.
            DibujarRenglonResumen(g, "Percepciones", totalPercepciones.ToString("N2"), xDeducciones, y, anchoTabla, fNormal, False)
            DibujarRenglonResumen(g, "(-) Deducciones", totalDeducciones.ToString("N2"), xDeducciones, y + ALTO_FILA, anchoTabla, fNormal, False)
            ' Net is taken from the summary row as given; it is not recomputed from the two totals
            ' shown above it.
            DibujarRenglonResumen(g, "NETO A PAGAR", neto.ToString("C2"), xDeducciones, y + ALTO_FILA * 2 + 4, anchoTabla, fBold, True)
            Dim yPie As Integer = y + ALTO_FILA * 3 + 12

            ' === Recibi la cantidad de / firma del empleado ===
            DibujarCampo(g, "Recibi la cantidad de:", neto.ToString("C2"), x, yPie, 108, 242, fPeq, fNormal, aIzquierda)
            g.DrawString("A mi entera satisfaccion por los conceptos que se relacionan en este recibo",
                         fObs, Brushes.Black, New RectangleF(x, yPie + ALTO_FILA + 3, 460, 12), aIzquierda)

            ' Caja a la derecha con la firma del trabajador.
            Dim xFirma As Integer = x + ANCHO_RECIBO + 20
            ' The signature box fills the space to the right of the receipt body and is drawn only
            ' when wider than 120. With the default layout the margin area ends at 1065 and the
            ' box starts at 35+740 = 775, giving a width of 290.
            Dim anchoFirma As Integer = area.Right - xFirma
            If anchoFirma > 120 Then
                ' The box starts 12 above the top of the summary block and is 60 tall, so it sits
                ' beside the summary rows; the signature line is at 48, with the employee number
                ' and name under it.
                Dim yCaja As Integer = y - 12
                g.DrawRectangle(Pens.Black, xFirma, yCaja, anchoFirma, 60)
                g.DrawString("Firma del trabajador", fNormal, Brushes.Black, New RectangleF(xFirma, yCaja + 4, anchoFirma, 12), alCentro)
                g.DrawLine(Pens.Black, xFirma + 12, yCaja + 48, xFirma + anchoFirma - 12, yCaja + 48)
                g.DrawString(numero & " - " & nombre, fObs, Brushes.Black, New RectangleF(xFirma, yCaja + 49, anchoFirma, 11), alCentro)
            End If

            ' === Checadas (solo si el reporte lo pide) ===
            If incluirChecadas Then
                ' The punch table starts 24 below the 'Recibi' field and stops at the bottom
                ' margin.
                DibujarTablaChecadas(g, empleado, x, yPie + ALTO_FILA + 24, area.Width, area.Bottom, fBold, fObs)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The label occupies the first anchoEtiqueta units and the boxed value follows, so a field is
    ''' anchoEtiqueta + anchoCaja wide; the value is inset 3 units on each side.
    ''' </summary>
    Private Sub DibujarCampo(ByVal g As Graphics, ByVal etiqueta As String, ByVal valor As String, ByVal x As Integer, ByVal y As Integer, ByVal anchoEtiqueta As Integer, ByVal anchoCaja As Integer, ByVal fEtiqueta As Font, ByVal fValor As Font, ByVal formato As StringFormat)
        g.DrawString(etiqueta, fEtiqueta, Brushes.Black, New RectangleF(x, y, anchoEtiqueta, 14), aIzquierda)
        Dim xCaja As Integer = x + anchoEtiqueta
        g.DrawRectangle(Pens.Black, xCaja, y, anchoCaja, ALTO_FILA)
        g.DrawString(valor, fValor, Brushes.Black, New RectangleF(xCaja + 3, y, anchoCaja - 6, 14), formato)
    End Sub

    ' Dibuja una tabla (titulo + renglones + renglon de total) y regresa su alto real,
    ' de modo que las dos tablas del recibo quedan alineadas por sus bordes superiores
    ' sin importar cuantos renglones tenga cada una.
    Private Function DibujarTabla(ByVal g As Graphics, ByVal titulo As String, ByVal dt As DataTable, ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer, ByVal etiquetaTotal As String, ByVal total As Decimal, ByVal fTitulo As Font, ByVal fValor As Font) As Integer
        Dim yInicio = y

        ' Renglon con el titulo de la tabla en negritas.
        Using fill As New SolidBrush(Color.FromArgb(225, 238, 248))
            g.FillRectangle(fill, x, y, ancho, ALTO_FILA)
        End Using
        g.DrawRectangle(Pens.Black, x, y, ancho, ALTO_FILA)
        g.DrawString(titulo, fTitulo, Brushes.Black, New RectangleF(x + 4, y, ancho - 8, 14), aIzquierda)
        y += ALTO_FILA

        For Each fila As DataRow In dt.Rows
            ' Only the concepto and importe columns are read, matching the shape built by
            ' CrearTablaConceptos.
            DibujarRenglonConcepto(g, fila("concepto").ToString(), ValorDecimal(fila("importe")).ToString("N2"), x, y, ancho, fValor, False)
            y += ALTO_FILA
        Next

        ' Renglon de total (concepto y monto en negritas).
        DibujarRenglonConcepto(g, etiquetaTotal, total.ToString("N2"), x, y, ancho, fValor, True)
        y += ALTO_FILA

        ' Height is (rows + 2) x ALTO_FILA: 5 concept rows give 7 x 14 = 98.
        Return y - yInicio
    End Function

    ' Renglon de concepto con monto, cada uno en su caja (concepto a la izquierda,
    ' monto a la derecha). El renglon de total va en negritas y cursivas.
    Private Sub DibujarRenglonConcepto(ByVal g As Graphics, ByVal concepto As String, ByVal importe As String, ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer, ByVal fuente As Font, ByVal esTotal As Boolean)
        ' The amount box is a fixed 100 wide at the right and the concept box takes the rest, for
        ' example 250 of a 350 table.
        Dim anchoMonto As Integer = 100
        g.DrawRectangle(Pens.Black, x, y, ancho - anchoMonto, ALTO_FILA)
        g.DrawRectangle(Pens.Black, x + ancho - anchoMonto, y, anchoMonto, ALTO_FILA)
        ' A derived font is created for each row and disposed right after drawing.
        Using fdo As Font = If(esTotal, New Font(fuente, FontStyle.Bold Or FontStyle.Italic), New Font(fuente, FontStyle.Regular))
            g.DrawString(concepto, fdo, Brushes.Black, New RectangleF(x + 4, y, ancho - anchoMonto - 8, 14), aIzquierda)
            g.DrawString(importe, fdo, Brushes.Black, New RectangleF(x + ancho - anchoMonto + 3, y, anchoMonto - 6, 14), aDerecha)
        End Using
    End Sub

    ' Renglon del resumen final (Percepciones / (-) Deducciones / Neto a pagar): la
    ' etiqueta va a la izquierda y el valor en su propia caja alineada a la derecha;
    ' el renglon de Neto a pagar queda resaltado.
    Private Sub DibujarRenglonResumen(ByVal g As Graphics, ByVal etiqueta As String, ByVal valor As String, ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer, ByVal fuente As Font, ByVal resaltar As Boolean)
        Dim anchoMonto As Integer = 100
        Dim xCaja As Integer = x + ancho - anchoMonto
        If resaltar Then
            Using fill As New SolidBrush(Color.FromArgb(225, 238, 248))
                g.FillRectangle(fill, x, y, ancho - anchoMonto, ALTO_FILA)
            End Using
            g.DrawRectangle(Pens.Black, x, y, ancho - anchoMonto, ALTO_FILA)
        End If
        g.DrawString(etiqueta, fuente, Brushes.Black, New RectangleF(x + 4, y, ancho - anchoMonto - 8, 14), aIzquierda)
        g.DrawRectangle(Pens.Black, xCaja, y, anchoMonto, ALTO_FILA)
        g.DrawString(valor, fuente, Brushes.Black, New RectangleF(xCaja + 3, y, anchoMonto - 6, 14), aDerecha)
    End Sub

    ''' <summary>
    ''' Shared shape of both concept tables consumed by DibujarTabla.
    ''' </summary>
    Private Function CrearTablaConceptos() As DataTable
        Dim t As New DataTable
        t.Columns.Add("concepto", GetType(String))
        t.Columns.Add("importe", GetType(Decimal))
        Return t
    End Function

    ''' <summary>
    ''' Builds the perceptions rows and returns the total through ByRef. Row order is salary, each
    ''' trip, the trip adjustment, each variable bonus, the bonus residual, then Extras and
    ''' Subsidio, which are always shown even at 0.00. The residual rows absorb whatever is not
    ''' itemised, so the displayed rows add up to sueldo_base + bonos + viajes.
    ''' </summary>
    Private Function CrearPercepciones(ByVal empleado As DataRow, ByRef total As Decimal) As DataTable
        Dim t = CrearTablaConceptos()
        Dim idEmpleado As Integer = ValorEntero(empleado("id_empleado"))
        Dim sueldoBase As Decimal = ValorDecimal(empleado("sueldo_base"))
        Dim bonos As Decimal = ValorDecimal(empleado("bonos"))
        ' viajes is optional in the summary; a missing or null column counts as 0.
        Dim viajes As Decimal = DecimalDe(empleado, "viajes")
        Dim extras As Decimal = 0D, subsidio As Decimal = 0D
        Dim viajeros As New List(Of KeyValuePair(Of String, Decimal))
        Dim bonosVariables As New List(Of KeyValuePair(Of String, Decimal))

        ' Percepciones de los detalles del empleado: extras y subsidio se acumulan por
        ' separado; los viajes se enlistan uno a uno; y cualquier otra percepcion variable
        ' se enlista con su etiqueta antes del renglon "Bono".
        If detalles.ContainsKey(idEmpleado) Then
            For Each row As DataRow In detalles(idEmpleado).Rows
                Dim tipo As String = row("tipo").ToString()
                ' Only rows whose tipo is accepted by modConceptoNomina.EsPercepcion are
                ' considered; all other rows are ignored here.
                If Not modConceptoNomina.EsPercepcion(tipo) Then Continue For

                ' Las percepciones con origen ASISTENCIA no se enlistan ni se acumulan.
                If TextoDe(row, "origen").Equals("ASISTENCIA", StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim concepto As String = row("concepto").ToString()
                Dim importe As Decimal = ValorDecimal(row("importe"))
                ' Classification order matters: a trip is listed even if its concept mentions
                ' 'extra' or 'subsidio', and a concept containing both words counts as extra.
                If modConceptoNomina.EsViaje(tipo) Then
                    ' Zero-amount trips and zero-amount variable bonuses are left out of the
                    ' lists.
                    If importe <> 0 Then viajeros.Add(New KeyValuePair(Of String, Decimal)(EtiquetaViaje(concepto, row), importe))
                ElseIf concepto.IndexOf("extra", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    extras += importe
                ElseIf concepto.IndexOf("subsidio", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    subsidio += importe
                ElseIf importe <> 0 Then
                    bonosVariables.Add(New KeyValuePair(Of String, Decimal)(EtiquetaPercepcion(concepto, TextoDe(row, "observacion")), importe))
                End If
            Next
        End If

        t.Rows.Add("Salario ordinario", sueldoBase)
        ' El renglon propio de viajes solo muestra la diferencia entre el total de viajes
        ' y los viajes enlistados.
        Dim detallesViajes As Decimal = 0D
        For Each viajero In viajeros
            t.Rows.Add(viajero.Key, viajero.Value)
            detallesViajes += viajero.Value
        Next
        ' Trip adjustment: viajes 900 with listed trips of 400 and 200 shows a Viajes row of 300.
        ' If the listed trips account for all 900, the row is omitted; with no listed trips, the
        ' full 900 is shown.
        Dim ajusteViajes As Decimal = viajes - detallesViajes
        If ajusteViajes <> 0D OrElse (viajes <> 0D AndAlso viajeros.Count = 0) Then t.Rows.Add("Viajes", ajusteViajes)
        ' El renglon "Bono" muestra el residuo de los bonos; cuando hay bonos variables
        ' enlistados se oculta si ese residuo es 0.00.
        Dim detallesBonos As Decimal = 0D
        For Each bono In bonosVariables
            t.Rows.Add(bono.Key, bono.Value)
            detallesBonos += bono.Value
        Next
        ' The bonus residual removes everything itemised from bonos. Bonos 1,000 with extras 300,
        ' subsidio 100 and variable bonuses of 400 leaves 200; the residual is negative when
        ' itemised amounts exceed bonos.
        Dim ajusteBonos As Decimal = bonos - extras - subsidio - detallesBonos
        ' With no variable bonuses the Bono row is always shown, even at 0.00.
        If bonosVariables.Count = 0 OrElse ajusteBonos <> 0D Then t.Rows.Add("Bono", ajusteBonos)

        t.Rows.Add("Extras", extras)
        t.Rows.Add("Subsidio al empleo", subsidio)
        ' The total comes from the summary columns, not from summing the rows; extras and subsidio
        ' count only through bonos.
        total = sueldoBase + bonos + viajes
        Return t
    End Function

    ' Etiqueta de un concepto de percepcion: el nombre del concepto seguido, cuando hay
    ' observacion distinta del concepto, de un guion y la observacion preparada por
    ' modObservacionRecibo.ParaReciboPercepcion. Una etiqueta muy larga se recorta.
    Private Function EtiquetaPercepcion(ByVal concepto As String, ByVal observacion As String) As String
        ' The observation is prepared together with the show-who-authorised flag. It is appended
        ' only when non-empty and not equal to the concept, ignoring case.
        Dim obs As String = modObservacionRecibo.ParaReciboPercepcion(observacion, mostrarQuienAutorizo)
        Dim etiqueta As String = concepto
        If obs <> "" AndAlso Not concepto.Equals(obs, StringComparison.OrdinalIgnoreCase) Then
            etiqueta &= " - " & obs
        End If
        ' Labels over 58 characters are cut to their first 55, trailing spaces are removed and
        ' '...' is added, so the result is at most 58 characters.
        If etiqueta.Length > MAX_ETIQUETA_CONCEPTO Then etiqueta = etiqueta.Substring(0, 55).TrimEnd & "..."
        Return etiqueta
    End Function

    ' Etiqueta del renglon de un viaje: concepto (con la cantidad de viajes entre
    ' parentesis cuando es mas de uno) mas la observacion.
    Private Function EtiquetaViaje(ByVal concepto As String, ByVal fila As DataRow) As String
        ' captura_factor is optional; a missing or null value, or any factor up to 1, shows no
        ' count. A factor of 3 gives 'concept (3 viajes)' and 2.5 gives '(2.5 viajes)'.
        Dim factor As Decimal = DecimalDe(fila, "captura_factor")
        Dim etiqueta As String = concepto
        If factor > 1 Then etiqueta &= " (" & factor.ToString("0.##") & " viajes)"
        Dim obs As String = modObservacionRecibo.ParaReciboPercepcion(TextoDe(fila, "observacion"), mostrarQuienAutorizo)
        If obs <> "" AndAlso Not concepto.Equals(obs, StringComparison.OrdinalIgnoreCase) Then etiqueta &= " - " & obs
        If etiqueta.Length > MAX_ETIQUETA_CONCEPTO Then etiqueta = etiqueta.Substring(0, 55).TrimEnd & "..."
        Return etiqueta
    End Function

    ''' <summary>
    ''' Reads an optional column: an absent column and a null value both yield 0, so tables without
    ''' the column are accepted.
    ''' </summary>
    Private Function DecimalDe(ByVal fila As DataRow, ByVal columna As String) As Decimal
        If Not fila.Table.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return 0D
        Return ValorDecimal(fila(columna))
    End Function

    ''' <summary>
    ''' Same as DecimalDe for text: an absent column or a null value yields empty text.
    ''' </summary>
    Private Function TextoDe(ByVal fila As DataRow, ByVal columna As String) As String
        If Not fila.Table.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return ""
        Return fila(columna).ToString()
    End Function

    ''' <summary>
    ''' Builds the deductions rows and returns through ByRef only what is deducted this period:
    ''' abono + faltas + other deductions + advances. Adeudo, Prestamo and Nueva deuda are
    ''' loan-balance rows that always appear but are not part of the total.
    ''' </summary>
    Private Function CrearDeducciones(ByVal empleado As DataRow, ByRef total As Decimal) As DataTable
        Dim t = CrearTablaConceptos()
        Dim idEmpleado As Integer = ValorEntero(empleado("id_empleado"))
        Dim abono As Decimal = ValorDecimal(empleado("prestamos"))
        Dim descuentoFaltas As Decimal = ValorDecimal(empleado("descuento_faltas"))
        Dim otras As Decimal = ValorDecimal(empleado("deducciones"))
        Dim adelantos As Decimal = ValorDecimal(empleado("adelantos"))
        Dim prestamosPeriodo As Decimal = ObtenerPrestamosDelPeriodo(idEmpleado)
        ' Balance after this payroll, already net of this period's payment (see
        ' ObtenerSaldoPrestamosDespuesNomina).
        Dim deudaDespuesNomina = ObtenerSaldoPrestamosDespuesNomina(empleado)

        ' Opening debt is rebuilt backwards as the after-payroll balance plus this payment minus
        ' loans granted in the period, floored at 0. After-payroll 800, payment 200 and new loans
        ' 500 give 500.
        Dim saldoAdeudo As Decimal = Math.Max(0D, deudaDespuesNomina + abono - prestamosPeriodo)
        t.Rows.Add("Adeudo", saldoAdeudo)
        t.Rows.Add("Prestamo", prestamosPeriodo)
        t.Rows.Add("Abono", abono)
        t.Rows.Add("Nueva deuda", deudaDespuesNomina)

        ' These three rows appear only when positive, but the total adds the three amounts
        ' whatever their sign.
        If descuentoFaltas > 0 Then t.Rows.Add("Descuento por faltas", descuentoFaltas)
        If otras > 0 Then t.Rows.Add("Otras deducciones", otras)
        If adelantos > 0 Then t.Rows.Add("Adelantos", adelantos)
        total = abono + descuentoFaltas + otras + adelantos
        Return t
    End Function

    ' ==========================================
    ' DATOS DEL EMPLEADO (RFC, CURP, NSS, SBC) -- consultas acotadas, con cache
    ' ==========================================
    Private Function ObtenerDatosEmpleado(ByVal idEmpleado As Integer) As String()
        ' Cached per employee, including the empty result stored after a failure.
        If datosEmpleadoCache.ContainsKey(idEmpleado) Then Return datosEmpleadoCache(idEmpleado)
        Dim datos = {"", "", ""}
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' IFNULL turns missing values into empty text; an unknown id leaves all three
                ' entries empty.
                Using cm As New MySql.Data.MySqlClient.MySqlCommand("SELECT IFNULL(RFC,'') AS rfc, IFNULL(CURP,'') AS curp, IFNULL(NSS,'') AS nss FROM empleadosreal WHERE id=@id", cn)
                    cm.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                    Using dr = cm.ExecuteReader()
                        If dr.Read() Then datos = {dr("rfc").ToString(), dr("curp").ToString(), dr("nss").ToString()}
                    End Using
                End Using
            End Using
        Catch
            ' Any connection or query failure falls back to empty strings, and that fallback is
            ' cached too.
            datos = {"", "", ""}
        End Try
        datosEmpleadoCache(idEmpleado) = datos
        Return datos
    End Function

    ''' <summary>
    ''' Integrated salary in force at the period end, taken from the latest active history entry
    ''' whose vigente_desde is on or before fechaFin. With no entry, ExecuteScalar gives Nothing,
    ''' which ValorDecimal maps to 0.
    ''' </summary>
    Private Function ObtenerSbc(ByVal idEmpleado As Integer) As Decimal
        If sbcCache.ContainsKey(idEmpleado) Then Return sbcCache(idEmpleado)
        Dim sbc As Decimal = 0D
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using cm As New MySql.Data.MySqlClient.MySqlCommand("SELECT sbc FROM nomina_fiscal_sbc_historico WHERE id_empleado_real=@id AND activo=1 AND vigente_desde <= @fecha ORDER BY vigente_desde DESC LIMIT 1", cn)
                    cm.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                    cm.Parameters.Add("@fecha", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fechaFin
                    sbc = ValorDecimal(cm.ExecuteScalar())
                End Using
            End Using
        Catch
            sbc = 0D
        End Try
        sbcCache(idEmpleado) = sbc
        Return sbc
    End Function

    ''' <summary>
    ''' Total of loans whose fecha_prestamo falls within the period, with both bounds inclusive;
    ''' CrearDeducciones uses it to separate new loans from the opening debt.
    ''' </summary>
    Private Function ObtenerPrestamosDelPeriodo(ByVal idEmpleado As Integer) As Decimal
        If prestamosPeriodoCache.ContainsKey(idEmpleado) Then Return prestamosPeriodoCache(idEmpleado)
        Dim total As Decimal = 0D
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using cm As New MySql.Data.MySqlClient.MySqlCommand("SELECT IFNULL(SUM(monto_total),0) FROM prestamos_empleados WHERE id_empleado_real=@id AND fecha_prestamo BETWEEN @inicio AND @fin", cn)
                    cm.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                    cm.Parameters.Add("@inicio", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fechaInicio
                    cm.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fechaFin
                    total = ValorDecimal(cm.ExecuteScalar())
                End Using
            End Using
        Catch
            total = 0D
        End Try
        prestamosPeriodoCache(idEmpleado) = total
        Return total
    End Function

    ''' <summary>
    ''' If the period already has a PRENOMINA- payment recorded, the stored balance already reflects
    ''' it and is returned as is. Otherwise the payroll payment is subtracted, floored at 0: a
    ''' balance of 1,000 with a payment of 200 gives 800, and with a payment of 1,200 gives 0.
    ''' </summary>
    Private Function ObtenerSaldoPrestamosDespuesNomina(ByVal empleado As DataRow) As Decimal
        Dim idEmpleado As Integer = ValorEntero(empleado("id_empleado"))
        Dim saldoActual As Decimal = ObtenerSaldoPrestamos(idEmpleado)
        If YaExisteDescuentoPrestamoNomina(idEmpleado) Then Return saldoActual
        Return Math.Max(0D, saldoActual - ValorDecimal(empleado("prestamos")))
    End Function

    Private Function ObtenerSaldoPrestamos(ByVal idEmpleado As Integer) As Decimal
        If saldosPrestamoCache.ContainsKey(idEmpleado) Then Return saldosPrestamoCache(idEmpleado)
        Dim saldo As Decimal = 0D
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' Only active loans with a positive pending balance are summed.
                Using cm As New MySql.Data.MySqlClient.MySqlCommand("SELECT IFNULL(SUM(saldo_pendiente),0) FROM prestamos_empleados WHERE id_empleado_real=@id AND estado='ACTIVO' AND saldo_pendiente > 0", cn)
                    cm.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                    saldo = ValorDecimal(cm.ExecuteScalar())
                End Using
            End Using
        Catch
            saldo = 0D
        End Try
        saldosPrestamoCache(idEmpleado) = saldo
        Return saldo
    End Function

    ''' <summary>
    ''' Not cached, so each call opens its own connection. Returns True when any PAGO movement dated
    ''' in the period, on one of this employee's loans, has a reference starting with 'PRENOMINA-'.
    ''' On failure it returns False, which makes the caller subtract the payment.
    ''' </summary>
    Private Function YaExisteDescuentoPrestamoNomina(ByVal idEmpleado As Integer) As Boolean
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using cm As New MySql.Data.MySqlClient.MySqlCommand("SELECT COUNT(*) FROM prestamos_empleados_movimientos m INNER JOIN prestamos_empleados p ON p.id = m.id_prestamo WHERE p.id_empleado_real=@id AND m.tipo='PAGO' AND m.fecha_movimiento BETWEEN @inicio AND @fin AND IFNULL(m.referencia,'') LIKE 'PRENOMINA-%'", cn)
                    cm.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                    cm.Parameters.Add("@inicio", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fechaInicio
                    cm.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fechaFin
                    Return ValorEntero(cm.ExecuteScalar()) > 0
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ' ==========================================
    ' CHECADAS DEL EMPLEADO (solo cuando se incluyen)
    ' ==========================================
    Private Sub DibujarTablaChecadas(ByVal g As Graphics, ByVal empleado As DataRow, ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer, ByVal limiteY As Integer, ByVal fuenteTitulo As Font, ByVal fuente As Font)
        ' Draws the title and header row, then one 11-high row per day, stopping before any row
        ' that would cross limiteY; days that do not fit are not drawn.
        g.DrawString("CHECADAS DEL PERIODO", fuenteTitulo, Brushes.Black, x, y)
        y += 12
        Dim tablaAncho As Integer = Math.Min(ancho, 650)
        ' The fixed columns take 112+52+52+70 = 286 and the checker column takes the rest. With
        ' the default 1030-wide area the table is capped at 650, leaving 364 for that column.
        Dim anchos = New Integer() {112, 52, 52, 70, tablaAncho - 286}
        DibujarFilaChecada(g, x, y, tablaAncho, New String() {"Fecha", "Entrada", "Salida", "Estado", "Checador"}, anchos, fuente, True)
        y += 11
        For Each row As DataRow In CargarChecadasEmpleado(empleado).Rows
            If y + 11 > limiteY Then Exit For
            DibujarFilaChecada(g, x, y, tablaAncho, New String() {row("fecha").ToString(), row("hora_entrada").ToString(), row("hora_salida").ToString(), row("estado").ToString(), row("checador").ToString()}, anchos, fuente, False)
            y += 11
        Next
    End Sub

    ''' <summary>
    ''' Cells are laid out left to right; anchos is indexed once per text, so it needs at least as
    ''' many entries as textos.
    ''' </summary>
    Private Sub DibujarFilaChecada(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal anchoTotal As Integer, ByVal textos As String(), ByVal anchos As Integer(), ByVal fuente As Font, ByVal encabezado As Boolean)
        Dim xActual As Integer = x
        ' Header rows get the same light-blue fill as table titles; data rows are filled white
        ' across the full width.
        Using fill As New SolidBrush(If(encabezado, Color.FromArgb(225, 238, 248), Color.White))
            g.FillRectangle(fill, x, y, anchoTotal, 11)
        End Using
        For i As Integer = 0 To textos.Length - 1
            Dim anchoCelda As Integer = anchos(i)
            g.DrawRectangle(Pens.Black, xActual, y, anchoCelda, 11)
            g.DrawString(textos(i), fuente, Brushes.Black, New RectangleF(xActual + 2, y, anchoCelda - 4, 11), aIzquierda)
            xActual += anchoCelda
        Next
    End Sub

    ''' <summary>
    ''' Builds one row per calendar day, from the period start to the earlier of the period end and
    ''' today, skipping the employee's rest day; the result is cached per employee.
    ''' </summary>
    Private Function CargarChecadasEmpleado(ByVal empleado As DataRow) As DataTable
        Dim idEmpleado As Integer = ValorEntero(empleado("id_empleado"))
        If checadasCache.ContainsKey(idEmpleado) Then Return checadasCache(idEmpleado)
        Dim dtChecadas As DataTable = CrearTablaChecadas()
        ' Punches are matched either by employee id or by this trimmed employee number compared
        ' with numero_checada.
        Dim numero As String = empleado("numero").ToString().Trim()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Dim diaDescanso As Integer = 0
                Using cmDescanso As New MySql.Data.MySqlClient.MySqlCommand("SELECT IFNULL(dia_descanso,0) FROM empleadosreal WHERE id=@id", cn)
                    cmDescanso.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                    ' dia_descanso is compared with DayOfWeek, where Sunday is 0; a null stored
                    ' value becomes 0 through IFNULL.
                    diaDescanso = ValorEntero(cmDescanso.ExecuteScalar())
                End Using
                ' La primera marca del dia hasta el tope de entrada cuenta como entrada; la
                ' ultima despues del tope, como salida.
                Dim topeEntrada As TimeSpan = modMarcasDelDia.TopeEntradaEmpleado(cn, idEmpleado)
                ' Keyed by the midnight dates that DATE() returns, so they compare equal to
                ' fechaActual.
                Dim checadasPorFecha As New Dictionary(Of Date, DataRow)
                ' One row per day. The earliest time counts as entry only if it is not later than
                ' the limit, and the latest as exit only if it is later. With a 12:00 limit, marks
                ' at 08:02 and 17:30 give 08:02 / 17:30, while a lone 13:00 mark gives no entry
                ' and an exit of 13:00. The clock name is the smallest name among that day's
                ' clocks.
                Dim sql As String = "SELECT DATE(c.fecha_hora) AS fecha, " &
                    " CASE WHEN MIN(TIME(c.fecha_hora)) <= @tope THEN MIN(TIME(c.fecha_hora)) ELSE NULL END AS entrada, " &
                    " CASE WHEN MAX(TIME(c.fecha_hora)) >  @tope THEN MAX(TIME(c.fecha_hora)) ELSE NULL END AS salida," &
                    " MIN(IFNULL(r.nombre,'')) AS reloj" &
                    " FROM checadas c LEFT JOIN relojes r ON r.id = c.id_reloj" &
                    " WHERE DATE(c.fecha_hora) BETWEEN @inicio AND @fin" &
                    " AND (c.id_empleado=@idEmpleado OR TRIM(CAST(c.numero_checada AS CHAR))=@numero)" &
                    " GROUP BY DATE(c.fecha_hora)"
                Using cm As New MySql.Data.MySqlClient.MySqlCommand(sql, cn)
                    cm.Parameters.Add("@inicio", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fechaInicio
                    cm.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fechaFin
                    cm.Parameters.Add("@idEmpleado", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idEmpleado
                    cm.Parameters.Add("@numero", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = numero
                    cm.Parameters.Add("@tope", MySql.Data.MySqlClient.MySqlDbType.Time).Value = topeEntrada
                    Using dr = cm.ExecuteReader()
                        While dr.Read()
                            Dim fila As DataRow = dtChecadas.NewRow()
                            Dim fecha As Date = CDate(dr("fecha"))
                            fila("fecha") = fecha.ToString("ddd dd/MM/yyyy", System.Globalization.CultureInfo.CurrentCulture)
                            fila("hora_entrada") = FormatearHora(dr("entrada"))
                            fila("hora_salida") = FormatearHora(dr("salida"))
                            ' Every day with at least one punch is marked Checada, even when its
                            ' entry or exit is blank.
                            fila("estado") = "Checada"
                            fila("checador") = dr("reloj").ToString()
                            fila("observacion") = ""
                            checadasPorFecha(fecha) = fila
                        End While
                    End Using
                End Using
                Dim fechaActual As Date = fechaInicio
                ' Days after today are not listed, so a period that ends in the future shows only
                ' elapsed days.
                Dim fechaCorte As Date = If(fechaFin > Date.Today, Date.Today, fechaFin)
                ' Los dias festivos del periodo se cargan de una sola consulta y se
                ' consultan por fecha.
                Dim festivos As Dictionary(Of Date, String) = modDiasFestivos.Cargar(cn, fechaInicio, fechaCorte)
                While fechaActual <= fechaCorte
                    ' Rest days are skipped entirely, even when punches exist for them.
                    If CInt(fechaActual.DayOfWeek) <> diaDescanso Then
                        ' Per-day precedence is punches, then holiday (its name goes to the
                        ' observacion column), then absence.
                        If checadasPorFecha.ContainsKey(fechaActual) Then
                            dtChecadas.Rows.Add(checadasPorFecha(fechaActual))
                        ElseIf festivos.ContainsKey(fechaActual) Then
                            dtChecadas.Rows.Add(fechaActual.ToString("ddd dd/MM/yyyy", System.Globalization.CultureInfo.CurrentCulture), "", "", "Festivo", "", festivos(fechaActual))
                        Else
                            dtChecadas.Rows.Add(fechaActual.ToString("ddd dd/MM/yyyy", System.Globalization.CultureInfo.CurrentCulture), "", "", "Falta", "", "Sin checada")
                        End If
                    End If
                    fechaActual = fechaActual.AddDays(1)
                End While
            End Using
        Catch ex As Exception
            ' Any failure appends an Error row carrying the exception message, and the table is
            ' cached like a normal result.
            dtChecadas.Rows.Add("Error", "", "", "Error", "", ex.Message)
        End Try
        checadasCache(idEmpleado) = dtChecadas
        Return dtChecadas
    End Function

    ''' <summary>
    ''' All columns hold text already formatted for display; the column order matches the positional
    ''' Rows.Add calls in CargarChecadasEmpleado.
    ''' </summary>
    Private Function CrearTablaChecadas() As DataTable
        Dim t As New DataTable
        t.Columns.Add("fecha", GetType(String))
        t.Columns.Add("hora_entrada", GetType(String))
        t.Columns.Add("hora_salida", GetType(String))
        t.Columns.Add("estado", GetType(String))
        t.Columns.Add("checador", GetType(String))
        t.Columns.Add("observacion", GetType(String))
        Return t
    End Function

    ''' <summary>
    ''' Values from the query's TIME columns, such as 08:02:00, are reparsed and shown as 08:02.
    ''' Nulls give empty text, and values that do not parse are shown unchanged.
    ''' </summary>
    Private Function FormatearHora(ByVal valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Dim ts As TimeSpan
        If TimeSpan.TryParse(valor.ToString(), ts) Then Return ts.ToString("hh\:mm")
        Return valor.ToString()
    End Function

    ''' <summary>
    ''' Accepts any object by its text. It tries the current culture first, then the invariant
    ''' culture, with NumberStyles.Any, so currency symbols, signs and group separators are allowed;
    ''' text that parses in neither gives 0.
    ''' </summary>
    Private Function ValorDecimal(ByVal valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim numero As Decimal
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, numero) Then Return numero
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, numero) Then Return numero
        Return 0D
    End Function

    ''' <summary>
    ''' Parses the text as a plain integer; nulls and text such as '3.5' give 0.
    ''' </summary>
    Private Function ValorEntero(ByVal valor As Object) As Integer
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Dim numero As Integer
        If Integer.TryParse(valor.ToString(), numero) Then Return numero
        Return 0
    End Function
End Class
