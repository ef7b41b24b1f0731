' Prints one payroll label per row of a summary table, on a letter sheet laid out as a 10-by-3
' grid. The constructor sorts the rows by branch and number and fixes the page setup. Preview and
' print share one PrintDocument: BeginPrint resets a row cursor, and each PrintPage draws up to 30
' labels starting at that cursor. DibujarEtiqueta stacks the company name and the data lines from
' DibujarDato, then places the total at the bottom of the label.
Imports System.Drawing.Printing

Public Class etiquetasNominaPrinter

    ' Tamano y acomodo de las etiquetas fisicas: 10 renglones x 3 columnas
    ' sobre hoja carta, en centesimas de pulgada.
    Private Const COLUMNAS As Integer = 3
    Private Const RENGLONES As Integer = 10
    Private Const ANCHO_ETIQUETA As Integer = 263
    Private Const ALTO_ETIQUETA As Integer = 98
    ''' <summary>
    ''' The horizontal step exceeds the label width by 12, which leaves the gap between columns. The
    ''' third column ends at 20 + 2*275 + 263 = 833, inside the 850-wide sheet.
    ''' </summary>
    Private Const PASO_X As Integer = 275
    ''' <summary>
    ''' The last row ends at 50 + 9*100 + 98 = 1048, inside the 1100-high sheet.
    ''' </summary>
    Private Const PASO_Y As Integer = 100
    Private Const MARGEN_IZQ As Integer = 20
    Private Const MARGEN_SUP As Integer = 50
    Private Const SANGRIA As Integer = 6

    Private ReadOnly filas As List(Of DataRow)
    Private ReadOnly empresa As String
    ''' <summary>
    ''' Cursor into filas that persists across PrintPage calls, so each page continues where the
    ''' previous one stopped.
    ''' </summary>
    Private indice As Integer = 0

    Private ReadOnly aIzquierda As New StringFormat() With {
        .Alignment = StringAlignment.Near,
        .LineAlignment = StringAlignment.Near,
        .Trimming = StringTrimming.EllipsisCharacter
    }

    Private WithEvents documento As New PrintDocument()

    Public Sub New(dtResumen As DataTable)

        ' Within each sucursal, numero sorts by numeric value, so "2" comes before "10".
        filas = dtResumen.AsEnumerable().
                OrderBy(Function(f) f("sucursal").ToString(), StringComparer.CurrentCultureIgnoreCase).
                ThenBy(Function(f) ClaveNumero(f("numero"))).
                ThenBy(Function(f) f("numero").ToString(), StringComparer.CurrentCultureIgnoreCase).ToList()
        empresa = ReporteEncabezado.NombreEmpresa()

        documento.DocumentName = "Etiquetas de nomina"

        ' Carta, vertical, con margen nulo: las medidas salen de la posicion exacta
        ' de las etiquetas, no de lo que el controlador reporte como area imprimible.
        documento.DefaultPageSettings.PaperSize = New PaperSize("Carta", 850, 1100)
        documento.DefaultPageSettings.Landscape = False
        documento.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)
        documento.OriginAtMargins = False

    End Sub

    ''' <summary>
    ''' Values that do not parse as numbers get Decimal.MaxValue, so they sort after all numeric
    ''' ones. The following text ThenBy then orders them among themselves. Parsing follows the
    ''' current culture.
    ''' </summary>
    Private Shared Function ClaveNumero(valor As Object) As Decimal
        Dim n As Decimal
        If Decimal.TryParse(Convert.ToString(valor), n) Then Return n
        Return Decimal.MaxValue
    End Function

    Public Sub MostrarVistaPrevia(owner As IWin32Window)

        Using vista As New PrintPreviewDialog()
            vista.Document = documento
            vista.Text = "Vista previa de etiquetas"
            vista.Width = 1000
            vista.Height = 760
            vista.StartPosition = FormStartPosition.CenterParent
            vista.ShowDialog(owner)
        End Using

    End Sub

    Public Sub Imprimir(owner As IWin32Window)

        Using dlg As New PrintDialog()
            dlg.Document = documento
            dlg.UseEXDialog = True

            If dlg.ShowDialog(owner) = DialogResult.OK Then documento.Print()
        End Using

    End Sub

    Private Sub documento_BeginPrint(sender As Object, e As PrintEventArgs) Handles documento.BeginPrint
        ' Preview and print render the same document again. Without this reset, a second run would
        ' start with the cursor at the end and produce a single empty page.
        indice = 0
    End Sub

    Private Sub documento_PrintPage(sender As Object, e As PrintPageEventArgs) Handles documento.PrintPage

        Dim g As Graphics = e.Graphics

        ' Se lleva el origen al borde fisico del papel para que el margen
        ' fisico de la impresora no desplace las etiquetas.
        Dim desfaseX As Single = 0
        Dim desfaseY As Single = 0
        Try
            desfaseX = e.PageSettings.HardMarginX
            desfaseY = e.PageSettings.HardMarginY
        Catch ex As InvalidPrinterException
        End Try
        ' Shifting by the hard margin measures coordinates from the paper edge. If no valid
        ' printer is available, the offset stays zero.
        g.TranslateTransform(-desfaseX, -desfaseY)

        Using fEmpresa As New Font("Arial", 8.5F, FontStyle.Bold),
              fEtiqueta As New Font("Arial", 7.0F, FontStyle.Bold),
              fValor As New Font("Arial", 7.0F, FontStyle.Regular),
              fTotal As New Font("Arial", 10.5F, FontStyle.Bold)

            For r As Integer = 0 To RENGLONES - 1

                For c As Integer = 0 To COLUMNAS - 1

                    ' This exits only the column loop. The remaining rows still iterate, but each
                    ' one exits at once, so a partial last page simply stops drawing.
                    If indice >= filas.Count Then Exit For

                    Dim x As Integer = MARGEN_IZQ + c * PASO_X
                    Dim y As Integer = MARGEN_SUP + r * PASO_Y
                    DibujarEtiqueta(g, filas(indice), x, y, fEmpresa, fEtiqueta, fValor, fTotal)
                    indice += 1

                Next

            Next

        End Using

        ' For example, with 65 rows, page one draws rows 0 to 29, page two draws 30 to 59, and
        ' page three draws 60 to 64 and ends the job.
        e.HasMorePages = indice < filas.Count

    End Sub

    Private Sub DibujarEtiqueta(g As Graphics, fila As DataRow, x As Integer, y As Integer,
                                fEmpresa As Font, fEtiqueta As Font, fValor As Font, fTotal As Font)

        ' The 12 is the 6-unit indent on each side, which leaves 251 for text.
        Dim ancho As Single = ANCHO_ETIQUETA - 12
        Dim cx As Single = x + SANGRIA
        Dim cy As Single = y + 4

        g.DrawString(empresa, fEmpresa, Brushes.Black, cx, cy, StringFormat.GenericTypographic)
        cy += 15

        cy += DibujarDato(g, "Área Laboral: ", fila("sucursal").ToString(), cx, cy, ancho, fEtiqueta, fValor, 1)
        cy += DibujarDato(g, "Número: ", fila("numero").ToString(), cx, cy, ancho, fEtiqueta, fValor, 1)
        ' The return value is ignored because this is the last stacked line. The worker name may
        ' wrap to two lines, while the total keeps its fixed position at y + 81.
        DibujarDato(g, "Trabajador: ", fila("empleado").ToString(), cx, cy, ancho, fEtiqueta, fValor, 2)

        ' A null net amount prints as zero, in the current culture's currency format.
        Dim neto As Decimal = If(IsDBNull(fila("neto")), 0D, Convert.ToDecimal(fila("neto")))
        g.DrawString("TOTAL: " & neto.ToString("C2"), fTotal, Brushes.Black,
                     New RectangleF(cx, y + ALTO_ETIQUETA - 17, ancho, 15), aIzquierda)

    End Sub

    ' La etiqueta va en negrita y el valor queda en una caja alineada arriba a la
    ' izquierda, de hasta maxRenglones lineas.
    Private Function DibujarDato(g As Graphics, etiqueta As String, valor As String,
                                 x As Single, y As Single, ancho As Single,
                                 fEtiqueta As Font, fValor As Font, maxRenglones As Integer) As Single

        ' The label is measured with the same typographic format used to draw it, so the value box
        ' starts 3 units past the visible label text.
        Dim etW As Single = g.MeasureString(etiqueta.TrimEnd(), fEtiqueta, 1000, StringFormat.GenericTypographic).Width + 3
        g.DrawString(etiqueta.TrimEnd(), fEtiqueta, Brushes.Black, x, y, StringFormat.GenericTypographic)

        Dim alto As Single = fValor.GetHeight(g) * maxRenglones
        Dim caja As New RectangleF(x + etW, y, ancho - etW, alto)
        g.DrawString(valor, fValor, Brushes.Black, caja, aIzquierda)

        ' This returns one line height plus 1 even when maxRenglones allows wrapping. Callers that
        ' advance by it assume the value took a single line.
        Return fValor.GetHeight(g) + 1

    End Function

End Class
