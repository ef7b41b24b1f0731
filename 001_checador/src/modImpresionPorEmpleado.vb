Imports System.Drawing.Printing

''' <summary>
''' Impresion a papel carta del reporte por empleado.
'''
''' Usa el mismo encabezado que <see cref="ReporteEncabezado"/> y solo dibuja
''' texto y lineas, sin imagenes de fondo ni cuadros de color.
'''
''' El contenido por empleado (encabezado, detalle, conceptos con sus importes,
''' bonos, deducciones y neto) lo arma quien llama. Este modulo solo pagina y
''' dibuja esos bloques, sin repetir ninguna formula de negocio.
''' </summary>
Public Module modImpresionPorEmpleado

    ''' <summary>
    ''' Un concepto ya formateado, listo para dibujarse en papel.
    ''' </summary>
    Public Class ConceptoImpreso
        Public Property Concepto As String = ""
        Public Property EsBono As Boolean = True
        Public Property Importe As Decimal = 0D
        Public Property Variable As Boolean = False
        ''' <summary>Nota corta opcional.</summary>
        Public Property Nota As String = ""

        ''' <summary>Importe ya formateado, o "según captura" si es variable con importe todavia en cero.</summary>
        Public ReadOnly Property Texto As String
            Get
                ' Only a zero amount gets the legend. Once captured, a variable amount prints as
                ' currency, and a zero still adds nothing to Bonos or Deducciones.
                If Variable AndAlso Importe = 0D Then Return "según captura"
                ' "C2" follows the current culture's currency symbol and separators.
                Return Importe.ToString("C2")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Un bloque de un empleado: su encabezado, su detalle y los conceptos a
    ''' imprimir.
    ''' </summary>
    Public Class BloqueEmpleado
        Public Property Encabezado As String = ""
        Public Property Detalle As String = ""
        Public ReadOnly Property Conceptos As New List(Of ConceptoImpreso)

        Public ReadOnly Property Bonos As Decimal
            Get
                Return Conceptos.Where(Function(c) c.EsBono).Sum(Function(c) c.Importe)
            End Get
        End Property

        Public ReadOnly Property Deducciones As Decimal
            Get
                Return Conceptos.Where(Function(c) Not c.EsBono).Sum(Function(c) c.Importe)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Abre la vista previa de impresion con los bloques dados. titulo y subtitulo
    ''' forman el encabezado que se repite arriba de cada pagina. Si no hay
    ''' bloques, avisa y no hace nada.
    ''' </summary>
    Public Sub Imprimir(bloques As List(Of BloqueEmpleado), titulo As String, subtitulo As String, propietario As IWin32Window)
        ' Nothing is treated the same as an empty list.
        If bloques Is Nothing OrElse bloques.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir con los filtros de arriba.", titulo, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim doc As PrintDocument = CrearDocumento(bloques, titulo, subtitulo)
        Try
            Using vista As New PrintPreviewDialog()
                vista.Document = doc
                vista.WindowState = FormWindowState.Maximized
                vista.ShowDialog(propietario)
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al generar la vista previa: " & ex.Message, "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Construye el PrintDocument listo para imprimir o para la vista previa.
    ''' </summary>
    Public Function CrearDocumento(bloques As List(Of BloqueEmpleado), titulo As String, subtitulo As String) As PrintDocument
        Dim indice As Integer = 0
        Dim doc As New PrintDocument()
        AddHandler doc.BeginPrint, Sub(s, ev)
                                       ' The preview renders the document again when the user
                                       ' prints from it, so each pass must restart at the first
                                       ' employee. Without this reset, a second pass would begin
                                       ' past the end and print only the closing count line.
                                       indice = 0
                                   End Sub
        AddHandler doc.QueryPageSettings, Sub(s, ev)
                                              ev.PageSettings.Landscape = False
                                              ' Margins are in hundredths of an inch, so 40 is 0.4
                                              ' inch. They are set per page so that printer
                                              ' defaults do not change the layout.
                                              ev.PageSettings.Margins = New Margins(40, 40, 40, 40)
                                          End Sub
        AddHandler doc.PrintPage, Sub(s, ev)
                                      Dim fechas As String = titulo
                                      If Not String.IsNullOrWhiteSpace(subtitulo) Then
                                          fechas &= "  |  " & subtitulo
                                      End If
                                      ' The header is drawn on every page because this handler
                                      ' runs once per page. The returned y is where employee
                                      ' blocks may start.
                                      Dim y As Single = ReporteEncabezado.DibujarEncabezado(ev.Graphics, ev.MarginBounds, fechas)

                                      Using fNombre As New Font("Arial", 9.5, FontStyle.Bold), fDetalle As New Font("Arial", 7.5), fConcepto As New Font("Arial", 8.5), fAporte As New Font("Arial", 8.5, FontStyle.Bold)
                                          Dim izquierdo As Single = ev.MarginBounds.Left
                                          Dim derecho As Single = ev.MarginBounds.Right
                                          Dim inicio As Single = y
                                          ' Every row, the employee header and the totals line are
                                          ' measured in multiples of this value. The fit check
                                          ' above only holds while the drawing below keeps to the
                                          ' same steps.
                                          Dim altoLinea As Single = fConcepto.GetHeight(ev.Graphics) + 3
                                          Dim sf As New StringFormat() With {.Alignment = StringAlignment.Far}

                                          ' indice lives outside the handler. A page that runs out
                                          ' of room resumes here, with the same employee, on the
                                          ' next PrintPage call.
                                          Do While indice < bloques.Count
                                              Dim b As BloqueEmpleado = bloques(indice)
                                              ' Cabeza + una linea por concepto + linea de totales + margen; si no cabe,
                                              ' se sigue en otra hoja. Asi el bloque no se parte entre dos paginas.
                                              Dim alto As Single = altoLinea * (2 + b.Conceptos.Count) + altoLinea * 1.6F + 10

                                              ' When the block does not fit, the page ends without
                                              ' advancing indice, so the block is drawn whole at
                                              ' the top of the next page. Example: with altoLinea
                                              ' 15 and 3 concepts, 15×5 + 15×1.6 + 10 = 109 points
                                              ' are reserved. A block taller than an empty page is
                                              ' drawn anyway, since no later page would hold it.
                                              If y + alto > ev.MarginBounds.Bottom AndAlso y > inicio Then
                                                  ev.HasMorePages = True
                                                  Return
                                              End If

                                              ' Encabezado y, a la derecha, el detalle.
                                              ev.Graphics.DrawString(b.Encabezado, fNombre, Brushes.Black, izquierdo, y)
                                              If b.Detalle <> "" Then
                                                  ev.Graphics.DrawString(b.Detalle, fDetalle, Brushes.DimGray, New RectangleF(izquierdo, y + 1, derecho - izquierdo, altoLinea), sf)
                                              End If
                                              y += altoLinea
                                              ev.Graphics.DrawLine(Pens.Gainsboro, izquierdo, y, derecho, y)
                                              y += 3

                                              ' Cada concepto en su linea: marca de bono o deduccion, nombre, nota y
                                              ' el importe o leyenda alineado a la derecha.
                                              For Each c In b.Conceptos
                                                  ' Neto below subtracts Deducciones from Bonos, so
                                                  ' deduction amounts are kept positive and the sign
                                                  ' here is only printed.
                                                  Dim marca As String = If(c.EsBono, "   + ", "   − ")
                                                  Dim texto As String = marca & c.Concepto
                                                  If c.Nota <> "" Then texto &= "   (" & c.Nota & ")"
                                                  ev.Graphics.DrawString(texto, fConcepto, Brushes.Black, izquierdo + 8, y)

                                                  ' Gray matches the "según captura" text that Texto
                                                  ' gives for a variable concept still at zero.
                                                  Dim tono As Brush = If(c.Variable AndAlso c.Importe = 0D, Brushes.Gray, If(c.EsBono, Brushes.Black, Brushes.Maroon))
                                                  ev.Graphics.DrawString(c.Texto, fConcepto, tono, New RectangleF(izquierdo, y, derecho - izquierdo, altoLinea), sf)
                                                  y += altoLinea
                                              Next

                                              ' Linea de totales al pie del empleado.
                                              Dim totales As String = "Bonos " & b.Bonos.ToString("C2")
                                              ' Deductions and net appear only when some deduction
                                              ' is positive. Otherwise the line shows just Bonos.
                                              If b.Deducciones > 0D Then totales &= "    Deducciones " & b.Deducciones.ToString("C2") & "    Neto " & (b.Bonos - b.Deducciones).ToString("C2")
                                              ev.Graphics.DrawString(totales, fAporte, Brushes.Black, New RectangleF(izquierdo, y + 2, derecho - izquierdo, altoLinea), sf)
                                              ' Must stay equal to the altoLinea * 1.6F + 10
                                              ' reserved in alto, or blocks will overflow the
                                              ' bottom margin or leave gaps.
                                              y += altoLinea * 1.6F + 10

                                              indice += 1
                                          Loop

                                          ' Al cierre, cuantos empleados se reportaron.
                                          ev.Graphics.DrawString("Empleados en este reporte: " & bloques.Count, fDetalle, Brushes.Gray, izquierdo, y + 6)
                                          ev.HasMorePages = False
                                      End Using
                                  End Sub
        Return doc
    End Function
End Module
