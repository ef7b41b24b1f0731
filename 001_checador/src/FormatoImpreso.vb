Imports System.Drawing.Printing

''' <summary>Arma e imprime un documento con el mismo lenguaje visual: el encabezado de la empresa, un bloque de identificación (folio e identificación del reporte), un área de contenido según el tipo de documento (generales, campos, secciones, párrafos, renglones para escribir, notas y firmas) y un pie con la hoja y la fecha en todas las hojas. Se usa como: <c>Dim formato = New FormatoImpreso("NOMBRE")</c>, se le agregan <c>AgregarGenerales</c>, <c>AgregarCampo</c>, <c>AgregarSeccion</c>, <c>AgregarParrafo</c>, <c>AgregarRenglonesParaEscribir</c>, <c>AgregarNota</c> y <c>AgregarFirmas</c>, y al final <c>formato.VistaPrevia(Me)</c> para imprimir.</summary>
Public Class FormatoImpreso

    ''' <summary>
    ''' One entry per Agregar call. Tipo selects which of the other fields Expandir reads.
    ''' </summary>
    Private Class Bloque
        Public Tipo As String = ""            'GENERALES, CAMPO, SECCION, PARRAFO, RAYADO, NOTA, FIRMAS
        Public Titulo As String = ""
        Public Texto As String = ""           'CAMPO usa el valor; SECCION, PARRAFO y NOTA el cuerpo
        Public Pares As List(Of Tuple(Of String, String)) = Nothing
        Public Cuantos As Integer = 0         'sólo RAYADO
    End Class

    ''' <summary>
    ''' The unit of pagination: each row has a fixed height and is never split across sheets.
    ''' </summary>
    Private Class Renglon
        Public Alto As Single
        Public Pintar As Action(Of Graphics, Single, Single, Integer)  'recibe x, y y ancho útil; pinta el renglón completo
        Public EsFirmas As Boolean = False     'el renglón de las firmas: la paginación puede llevarse con él hasta RenglonesQueAcompananLasFirmas renglones de arriba
        Public EsContenido As Boolean = True   'los espacios y las firmas no cuentan como contenido
    End Class
    'Renglones de arriba que bajan junto con las firmas a la hoja nueva para que las firmas no queden solas.
    Private Const RenglonesQueAcompananLasFirmas As Integer = 6

    Public Property Titulo As String = ""
    Public Property Folio As String = ""
    Public Property Identificacion As String = ""
    Public Property NombreDocumento As String = ""

    Private ReadOnly bloques As New List(Of Bloque)

    'fuentes y estado de la paginación; el plan se calcula en la primera hoja y se reutiliza en las siguientes
    Private fEtiqueta As Font, fTexto As Font, fSeccion As Font, fChica As Font, fFirma As Font
    Private plan As List(Of List(Of Renglon)) = Nothing
    Private paginaActual As Integer = 0

    ''' <param name="titulo">El tipo de impresión (OFICIOS, CONSTANCIA LABORAL, PERMISO, ACTA ADMINISTRATIVA, OFICIO DE SANCIÓN). Es el texto que sale en el encabezado.</param>
    Public Sub New(ByVal titulo As String)
        Me.Titulo = titulo
    End Sub

    'GENERALES — bloque de datos en dos columnas, etiqueta y valor en el mismo renglón.
    ''' <param name="pares">Lista de Item1 = la etiqueta que sale en negrita, Item2 = el valor.</param>
    Public Sub AgregarGenerales(ByVal pares As List(Of Tuple(Of String, String)))
        If pares Is Nothing OrElse pares.Count = 0 Then Return
        bloques.Add(New Bloque With {.Tipo = "GENERALES", .Pares = pares})
    End Sub

    'CAMPO — etiqueta en negrita y debajo su valor, que corre con el resto del contenido.
    Public Sub AgregarCampo(ByVal etiqueta As String, ByVal valor As String)
        ' Unlike sections, paragraphs and notes, a field is added even when its value is empty; it
        ' shows "—".
        bloques.Add(New Bloque With {.Tipo = "CAMPO", .Titulo = etiqueta, .Texto = ValorLegible(valor)})
    End Sub

    'SECCION — título con raya de separación y su cuerpo de texto. Con varias secciones el documento se estira solo sin que el llamador lo calcule.
    Public Sub AgregarSeccion(ByVal titulo As String, ByVal texto As String)
        ' A section with a title but no text is left out entirely, title included.
        If String.IsNullOrWhiteSpace(texto) Then Return
        bloques.Add(New Bloque With {.Tipo = "SECCION", .Titulo = titulo, .Texto = texto.Trim()})
    End Sub

    'PARRAFO — cuerpo de texto suelto dentro del contenido, sin título.
    Public Sub AgregarParrafo(ByVal texto As String)
        If String.IsNullOrWhiteSpace(texto) Then Return
        bloques.Add(New Bloque With {.Tipo = "PARRAFO", .Texto = texto.Trim()})
    End Sub

    'RAYADO — renglones en blanco para escribir a mano. La paginación los reparte con el contenido.
    ''' <param name="titulo">Etiqueta que sale arriba; si viene vacío, sólo los renglones.</param>
    Public Sub AgregarRenglonesParaEscribir(ByVal titulo As String, ByVal cuantos As Integer)
        ' Zero or negative counts still produce one line.
        bloques.Add(New Bloque With {.Tipo = "RAYADO", .Titulo = titulo, .Cuantos = Math.Max(1, cuantos)})
    End Sub

    'NOTA — texto en letra chica (7.5 pt) para aclaraciones en medio del contenido, sin meterlas como párrafo grande.
    Public Sub AgregarNota(ByVal texto As String)
        If String.IsNullOrWhiteSpace(texto) Then Return
        bloques.Add(New Bloque With {.Tipo = "NOTA", .Texto = texto.Trim()})
    End Sub

    'FIRMAS — bloque de dos firmas lado a lado (línea, nombre y cargo). Si son más de dos, las extras bajan a otra fila.
    ''' <param name="firmas">Lista de Item1 = cargo que sale debajo del nombre, Item2 = nombre (si viene vacío sale "Nombre y firma").</param>
    Public Sub AgregarFirmas(ByVal firmas As List(Of Tuple(Of String, String)))
        If firmas Is Nothing OrElse firmas.Count = 0 Then Return
        bloques.Add(New Bloque With {.Tipo = "FIRMAS", .Pares = firmas})
    End Sub

    Private Shared Function ValorLegible(ByVal valor As String) As String
        If Not String.IsNullOrWhiteSpace(valor) Then Return valor.Trim()
        ' ValorLegible applies to both CAMPO values and GENERALES values.
        Return "—"  'una raya, no "Ninguno": el dato que falta se ve como que falta
    End Function

    'Muestra la vista previa maximizada del documento, desde donde se puede imprimir.
    Public Sub VistaPrevia(ByVal propietario As IWin32Window)
        ' Clearing the plan means any change to the blocks since the last preview shows up on the
        ' new one.
        plan = Nothing
        paginaActual = 0
        CrearFuentes()
        Try
            Using doc = CrearDocumento()
                Using vp As New PrintPreviewDialog()
                    vp.Document = doc
                    vp.WindowState = FormWindowState.Maximized
                    vp.ShowDialog(propietario)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No fue posible preparar la impresión: " & ex.Message, "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Fonts are released even when the preview fails. They are set back to Nothing.
            SoltarFuentes()
        End Try
    End Sub

    Private Sub CrearFuentes()
        fEtiqueta = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        fTexto = New Font("Segoe UI", 10.0F, FontStyle.Regular)
        fSeccion = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        fChica = New Font("Segoe UI", 7.5F, FontStyle.Regular)
        fFirma = New Font("Segoe UI", 8.5F, FontStyle.Regular)
    End Sub

    Private Sub SoltarFuentes()
        If fEtiqueta IsNot Nothing Then fEtiqueta.Dispose()
        If fTexto IsNot Nothing Then fTexto.Dispose()
        If fSeccion IsNot Nothing Then fSeccion.Dispose()
        If fChica IsNot Nothing Then fChica.Dispose()
        If fFirma IsNot Nothing Then fFirma.Dispose()
        fEtiqueta = Nothing : fTexto = Nothing : fSeccion = Nothing : fChica = Nothing : fFirma = Nothing
    End Sub

    'Resumen de cómo caen las hojas, sólo para pruebas: una cadena por hoja con los renglones, si trae firmas y si trae contenido.
    Public Function ResumenPaginado(ByVal ancho As Integer, ByVal altoUtil As Single) As List(Of String)
        Dim resumen As New List(Of String)
        CrearFuentes()
        Try
            ' The bitmap only supplies a Graphics to measure text with; nothing is drawn on it.
            Using bmp As New Bitmap(8, 8)
                Using g As Graphics = Graphics.FromImage(bmp)
                    ' The width and height passed in must be in the same units as this Graphics
                    ' measures in.
                    For Each hoja In Paginar(Expandir(g, ancho), altoUtil)
                        Dim llevaFirmas As Boolean = False
                        Dim llevaContenido As Boolean = False
                        For Each fila In hoja
                            If fila.EsFirmas Then llevaFirmas = True
                            If fila.EsContenido Then llevaContenido = True
                        Next
                        ' Spacer rows and the signature row do not count as content, so a sheet
                        ' holding only signatures reports contenido=no.
                        resumen.Add("renglones=" & hoja.Count.ToString() & " firmas=" & If(llevaFirmas, "si", "no") & " contenido=" & If(llevaContenido, "si", "no"))
                    Next
                End Using
            End Using
        Finally
            SoltarFuentes()
        End Try
        Return resumen
    End Function

    Public Function CrearDocumento() As PrintDocument
        Dim doc As New PrintDocument()
        doc.DocumentName = If(String.IsNullOrWhiteSpace(NombreDocumento), Titulo, NombreDocumento)
        'márgenes en centésimas de pulgada: izquierdo, derecho, arriba y abajo
        AddHandler doc.QueryPageSettings, Sub(s, q) q.PageSettings.Margins = New Margins(70, 60, 60, 55)
        AddHandler doc.PrintPage, AddressOf PintarPagina
        AddHandler doc.EndPrint, Sub() SoltarFuentes()
        ' BeginPrint also clears the state in case the previous pass stopped before its last
        ' sheet.
        AddHandler doc.BeginPrint, Sub()
                                       plan = Nothing
                                       paginaActual = 0
                                   End Sub
        Return doc
    End Function

    Private Sub PintarPagina(remitente As Object, e As PrintPageEventArgs)
        ' Fonts are created here only when fTexto is Nothing.
        If fTexto Is Nothing Then CrearFuentes() 'al imprimir sin vista previa las fuentes aún no existen
        Dim izq As Integer = e.MarginBounds.Left
        Dim ancho As Integer = e.MarginBounds.Width
        'encabezado de la empresa; regresa la y donde empieza el bloque identificación
        Dim y As Single = ReporteEncabezado.DibujarEncabezado(e.Graphics, e.MarginBounds, Titulo)
        'bloque identificación: identificación a la izquierda, folio a la derecha y debajo una raya tenue de cierre
        y = PintarIdentificacion(e.Graphics, izq, y, ancho)
        'pie de hoja
        Dim lineaPie As Single = fChica.GetHeight(e.Graphics) + 10
        ' Content ends here, leaving room for one line of small print plus 10 points for the
        ' footer.
        Dim yPieMaximo As Single = e.MarginBounds.Bottom - lineaPie
        'contenido. El plan de paginación se calcula una sola vez con el ancho y el alto útil de la primera hoja y se reutiliza en las siguientes.
        If plan Is Nothing Then paginaActual = 0 : plan = Paginar(Expandir(e.Graphics, ancho), yPieMaximo - y)
        If paginaActual < plan.Count Then
            For Each fila As Renglon In plan(paginaActual)
                fila.Pintar(e.Graphics, izq, y, ancho)
                y += fila.Alto
            Next
        End If
        ' The footer text starts 4 points below yPieMaximo, and PintarPie draws its rule at y - 4.
        ' That rule falls exactly where the content area ends.
        PintarPie(e.Graphics, izq, e.MarginBounds.Bottom - lineaPie + 4, ancho, paginaActual + 1, Math.Max(1, plan.Count))
        paginaActual += 1
        e.HasMorePages = paginaActual < plan.Count
        ' Clearing the plan after the last sheet means the next pass starts from sheet 1 with a
        ' fresh plan. That pass can be the preview dialog redrawing or the print sent from it.
        If Not e.HasMorePages Then plan = Nothing : paginaActual = 0
    End Sub


    'IDENTIFICACION a la izquierda y folio a la derecha, en letra chica; abajo, una raya tenue que cierra lo de arriba. Si no hay ninguno de los dos, no se pinta nada.
    Private Function PintarIdentificacion(g As Graphics, izq As Integer, y As Single, ancho As Integer) As Single
        Dim llevaFolio As Boolean = Not String.IsNullOrWhiteSpace(Folio)
        Dim llevaIdentificacion As Boolean = Not String.IsNullOrWhiteSpace(Identificacion)
        ' With neither folio nor identification, content starts right under the header.
        If Not llevaFolio AndAlso Not llevaIdentificacion Then Return y
        'alto del renglón de identificación
        Dim altoRenglon As Single = fChica.GetHeight(g) + 6
        'identificación a la izquierda y folio a la derecha, en el mismo renglón y con la misma letra
        If llevaIdentificacion Then g.DrawString(Identificacion, fChica, Brushes.Black, izq, y + 2)
        If llevaFolio Then
            Dim sf As SizeF = g.MeasureString(Folio, fChica)
            g.DrawString(Folio, fChica, Brushes.Black, izq + ancho - sf.Width, y + 2)  'alineado con el renglón de la identificación
        End If
        y += altoRenglon
        'raya tenue de cierre
        g.DrawLine(Pens.Gainsboro, izq, y, izq + ancho, y)
        ' The 8 points separate the rule from the content below it.
        Return y + 8
    End Function

    'PIE — raya tenue; a la izquierda, la fecha y hora de impresión y quién imprimió; a la derecha, la hoja.
    Private Sub PintarPie(g As Graphics, izq As Integer, y As Single, ancho As Integer, hoja As Integer, hojas As Integer)
        g.DrawLine(Pens.Gainsboro, izq, y - 4, izq + ancho, y - 4)
        ' When there is no user name, the " por" part is left out of the footer.
        Dim usuario As String = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
        Dim fecha As String = "Impreso el " & Date.Now.ToString("dd/MM/yyyy HH:mm") & If(usuario = "", "", " por " & usuario)
        g.DrawString(fecha, fChica, Brushes.Gray, izq, y)
        Dim paginas As String = "Hoja " & hoja.ToString() & " de " & hojas.ToString()
        Dim sz As SizeF = g.MeasureString(paginas, fChica)
        g.DrawString(paginas, fChica, Brushes.Gray, izq + ancho - sz.Width, y)
    End Sub

    'Convierte cada bloque en renglones y los regresa en orden, con su alto y la forma de pintado ya amarrada a sus datos. Los textos se parten en líneas según el texto real y el ancho, así un párrafo largo puede repartirse en varias hojas sin salirse del área imprimible. Las rayas para escribir se pintan en plateado para que se vean tenues.
    Private Function Expandir(ByVal g As Graphics, ByVal ancho As Integer) As List(Of Renglon)
        Dim renglones As New List(Of Renglon)
        Dim altoTexto As Single = fTexto.GetHeight(g)
        Dim altoEtiqueta As Single = fEtiqueta.GetHeight(g)
        For Each b In bloques
            Select Case b.Tipo
                Case "GENERALES"
                    'dos pares por renglón; el valor que no cabe se trunca con puntos suspensivos.
                    Dim mitad As Integer = CInt((ancho - 20) / 2)
                    For i As Integer = 0 To b.Pares.Count - 1 Step 2
                        Dim par = b.Pares(i)
                        ' With an odd number of pairs, the last row has only the left column.
                        Dim parDos = If(i + 1 < b.Pares.Count, b.Pares(i + 1), Nothing)
                        renglones.Add(New Renglon With {.Alto = altoTexto + 4, .Pintar = Sub(gr, x, y, an)
                                                                                             Me.PintarPar(gr, x, y, mitad, par)
                                                                                             If parDos IsNot Nothing Then Me.PintarPar(gr, x + mitad + 20, y, mitad, parDos)
                                                                                         End Sub})
                    Next
                    ' Spacers separate blocks and are not content, yet they can land at the start
                    ' or end of a sheet.
                    renglones.Add(Espacio(8))
                Case "CAMPO"
                    'la etiqueta en su renglón y debajo las líneas del valor.
                    Dim etiquetaCampo As String = b.Titulo
                    renglones.Add(New Renglon With {.Alto = altoEtiqueta + 2, .Pintar = Sub(gr, x, y, an)
                                                                                            gr.DrawString(etiquetaCampo, Me.fEtiqueta, Brushes.Black, x, y)
                                                                                        End Sub})
                    AgregarLineas(renglones, g, b.Texto, fTexto, ancho, altoTexto)
                    renglones.Add(Espacio(8))
                Case "SECCION"
                    ' The title is uppercased once here, and the same string is used for both
                    ' drawing and measuring the underline.
                    Dim tituloSeccion As String = b.Titulo.ToUpperInvariant()
                    renglones.Add(New Renglon With {.Alto = altoEtiqueta + 8, .Pintar = Sub(gr, x, y, an)
                                                                                            gr.DrawString(tituloSeccion, Me.fSeccion, Brushes.Black, x, y)
                                                                                            Dim sf As SizeF = gr.MeasureString(tituloSeccion, Me.fSeccion)
                                                                                            ' The rule sits 1 point under the measured title,
                                                                                            ' inside the altoEtiqueta + 8 row height.
                                                                                            gr.DrawLine(Pens.Gainsboro, x, y + sf.Height + 1, x + an, y + sf.Height + 1)
                                                                                        End Sub})
                    AgregarLineas(renglones, g, b.Texto, fTexto, ancho, altoTexto)
                    renglones.Add(Espacio(10))
                Case "PARRAFO"
                    AgregarLineas(renglones, g, b.Texto, fTexto, ancho, altoTexto)
                    renglones.Add(Espacio(10))
                Case "RAYADO"
                    Dim tituloBloque As String = b.Titulo
                    If Not String.IsNullOrWhiteSpace(tituloBloque) Then
                        renglones.Add(New Renglon With {.Alto = altoEtiqueta + 8, .Pintar = Sub(gr, x, y, an)
                                                                                                gr.DrawString(tituloBloque.ToUpperInvariant(), Me.fSeccion, Brushes.Black, x, y)
                                                                                            End Sub})
                    End If
                    For k As Integer = 1 To b.Cuantos
                        ' Each handwriting line is 26 high with the rule at 20, which leaves 6
                        ' points of space below the rule before the next line.
                        renglones.Add(New Renglon With {.Alto = 26, .Pintar = Sub(gr, x, y, an)
                                                                                  gr.DrawLine(Pens.Silver, x, y + 20, x + an, y + 20)  'la linea se pinta dentro de la altura del renglon, para que entre un renglon y el siguiente quede aire
                                                                              End Sub})
                    Next
                    renglones.Add(Espacio(10))
                Case "NOTA"
                    'en letra chica, partida en líneas como el resto del texto.
                    AgregarLineas(renglones, g, b.Texto, fChica, ancho, fChica.GetHeight(g))
                    renglones.Add(Espacio(6))
                Case "FIRMAS"
                    Dim firmas = b.Pares
                    Dim filas As Integer = CInt(Math.Ceiling(firmas.Count / 2))
                    ' The whole signature block is a single row, so it is never split across
                    ' sheets. For example, 3 signatures make 2 rows, so the block is 20 + 2 × 92 =
                    ' 204 tall. The 20 and the 92 must match the offset in this lambda and the
                    ' step in PintarFirmas.
                    renglones.Add(New Renglon With {.Alto = 20 + filas * 92, .EsFirmas = True, .EsContenido = False, .Pintar = Sub(gr, x, y, an)
                                                                                                                                   Me.PintarFirmas(gr, x, y + 20, an, firmas)
                                                                                                                               End Sub})
            End Select
        Next
        Return renglones
    End Function

    'Renglón vacío, sin texto ni contenido; se usa entre bloques del contenido.
    Private Function Espacio(ByVal alto As Single) As Renglon
        Return New Renglon With {.Alto = alto, .EsContenido = False, .Pintar = Sub(gr, x, y, an)
                                                                                  End Sub}
    End Function

    'Pinta un par etiqueta + valor, donde el valor se trunca con puntos suspensivos si no cabe en el espacio que queda.
    Private Sub PintarPar(g As Graphics, x As Single, y As Single, ancho As Integer, par As Tuple(Of String, String))
        Dim etiqueta As String = par.Item1 & ": "
        g.DrawString(etiqueta, fEtiqueta, Brushes.Black, x, y + 1)
        Dim sz As SizeF = g.MeasureString(etiqueta, fEtiqueta)
        Dim fmt As New StringFormat() With {.Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
        ' The value takes the width left after the label, with a minimum of 20. NoWrap keeps it on
        ' one line, and anything that does not fit ends in an ellipsis.
        g.DrawString(ValorLegible(par.Item2), fTexto, Brushes.Black, New RectangleF(x + sz.Width, y, Math.Max(20, ancho - sz.Width), sz.Height + 6), fmt)
    End Sub

    'Parte el texto en líneas según el ancho y agrega un renglón por cada una.
    Private Sub AgregarLineas(ByVal lista As List(Of Renglon), ByVal g As Graphics, ByVal texto As String, ByVal fuente As Font, ByVal ancho As Integer, ByVal altoLinea As Single)
        For Each linea In PartirEnLineas(g, texto, fuente, ancho)
            ' Rows are drawn after Expandir returns, so each lambda keeps its own copy of the text
            ' and font for its line.
            Dim l = linea, f = fuente
            lista.Add(New Renglon With {.Alto = altoLinea + 1, .Pintar = Sub(gr, x, y, an)
                                                                            gr.DrawString(l, f, Brushes.Black, x, y)
                                                                        End Sub})
        Next
    End Sub

    'Corta un texto en líneas de como máximo ancho puntos, respetando los saltos que ya haya escrito el usuario con Enter y cortando las líneas más largas en el último espacio para no dividir palabras; si una palabra sola no cabe, hace el corte de golpe.
    Private Function PartirEnLineas(ByVal g As Graphics, ByVal texto As String, ByVal fuente As Font, ByVal ancho As Integer) As List(Of String)
        Dim lineas As New List(Of String)
        If texto Is Nothing Then Return lineas
        ' CRLF and lone CR are normalized to LF, so every line break the user typed starts a new
        ' paragraph. Blank lines are kept as empty lines, which take up their own height.
        For Each parrafo In texto.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
            Dim resto As String = parrafo.TrimEnd()
            If resto = "" Then
                lineas.Add("")
                Continue For
            End If
            Dim seguro As Integer = 0
            Do While resto.Length > 0
                seguro += 1
                ' This cap counts cuts within a single paragraph. Any part of a paragraph that
                ' still remains after 2000 lines is not added.
                If seguro > 2000 Then Exit Do  'candado contra un ciclo sin fin
                If g.MeasureString(resto, fuente).Width <= ancho Then lineas.Add(resto) : Exit Do
                ' Starting at 1 means every cut takes at least one character, even when that
                ' character alone is wider than ancho, so resto always shrinks.
                Dim corte As Integer = 1  'busca el mayor prefijo del texto restante que cabe en ancho
                Do While corte < resto.Length AndAlso g.MeasureString(resto.Substring(0, corte + 1), fuente).Width <= ancho
                    corte += 1
                Loop
                If corte < resto.Length Then  'retrocede al último espacio para no romper la palabra en dos
                    ' The search starts at index corte, the first character that does not fit. If
                    ' that character is a space, the cut falls right there and the line uses the
                    ' full width. A space at index 0 is ignored so that no empty line is produced.
                    Dim posEspacio As Integer = resto.LastIndexOf(" "c, Math.Min(corte, resto.Length - 1))
                    If posEspacio > 0 Then corte = posEspacio
                End If
                lineas.Add(resto.Substring(0, corte).TrimEnd())
                ' TrimStart removes the space where the cut was made, so the next line does not
                ' start with blank space.
                resto = resto.Substring(corte).TrimStart()
            Loop
        Next
        Return lineas
    End Function

    'Pinta firmas en dos columnas: dos por fila, las extras bajan a la fila siguiente.
    Private Sub PintarFirmas(ByVal g As Graphics, ByVal x As Single, ByVal y As Single, ByVal ancho As Integer, ByVal firmas As List(Of Tuple(Of String, String)))
        ' Two columns with a 60-point gap between them. For example, ancho = 680 gives columns of
        ' 310, and the second column starts at x + 370.
        Dim anchoFirma As Integer = CInt((ancho - 60) / 2)
        Dim i As Integer = 0
        Do While i < firmas.Count
            PintarFirma(g, x, y, anchoFirma, firmas(i))
            If i + 1 < firmas.Count Then PintarFirma(g, x + anchoFirma + 60, y, anchoFirma, firmas(i + 1))
            ' 92 must stay equal to the per-row height used in Expandir for FIRMAS, or the drawing
            ' will overflow the reserved space.
            y += 92
            i += 2
        Loop
    End Sub

    'Pinta un bloque de firma: la línea, debajo el nombre y debajo el cargo.
    Private Sub PintarFirma(ByVal g As Graphics, ByVal x As Single, ByVal y As Single, ByVal ancho As Integer, ByVal firma As Tuple(Of String, String))
        ' The cargo is drawn at yNombre + 20, which is y + 66. That stays inside the 92 reserved
        ' for each row.
        Dim yNombre As Single = y + 46
        'línea para firmar
        g.DrawLine(Pens.Black, x, yNombre, x + ancho, yNombre)
        'nombre
        Dim nombre As String = If(String.IsNullOrWhiteSpace(firma.Item2), "Nombre y firma", firma.Item2.Trim())
        g.DrawString(nombre, fFirma, Brushes.Black, x, yNombre + 4)
        'cargo
        g.DrawString(firma.Item1, fChica, Brushes.DimGray, x, yNombre + 20)
    End Sub

    'Acomoda los renglones en hojas hasta llenar su alto útil. Si las firmas no caben, bajan a la hoja siguiente llevándose hasta RenglonesQueAcompananLasFirmas renglones de arriba, para no quedar solas.
    Private Function Paginar(ByVal renglones As List(Of Renglon), ByVal altoUtil As Single) As List(Of List(Of Renglon))
        Dim paginas As New List(Of List(Of Renglon))
        ' Each signature row may pull rows back onto the next sheet only once. Without this set,
        ' signatures that still do not fit on the new sheet would pull the same rows back again
        ' and again, and pagination would never end.
        Dim cortesEnFirmas As New HashSet(Of Renglon)
        Dim i As Integer = 0
        Do While i < renglones.Count
            Dim hoja As New List(Of Renglon)
            Dim restante As Single = altoUtil
            Do While i < renglones.Count
                Dim fila As Renglon = renglones(i)
                If fila.Alto <= restante Then
                    hoja.Add(fila)
                    restante -= fila.Alto
                    i += 1
                ElseIf hoja.Count = 0 Then
                    'el renglón es más alto que la hoja entera y nunca va a caber; va solo en la hoja para que no se pierda
                    hoja.Add(fila)
                    i += 1
                    Exit Do
                ElseIf fila.EsFirmas AndAlso Not cortesEnFirmas.Contains(fila) Then
                    'las firmas bajan con hasta RenglonesQueAcompananLasFirmas renglones de esta hoja; si la hoja sólo tiene uno, bajan solas.
                    Dim llevarse = Math.Min(RenglonesQueAcompananLasFirmas, hoja.Count - 1)
                    If llevarse <= 0 Then
                        Exit Do
                    Else
                        hoja.RemoveRange(hoja.Count - llevarse, llevarse)
                        ' Rewinding the index makes the removed rows go through the loop again, so
                        ' they land at the top of the next sheet ahead of the signatures.
                        i -= llevarse
                        cortesEnFirmas.Add(fila)
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            paginas.Add(hoja)
        Loop
        ' An empty document still yields one sheet, so PintarPagina always has a plan(0) to
        ' reference and the footer reads "Hoja 1 de 1".
        If paginas.Count = 0 Then
            paginas.Add(New List(Of Renglon)()) 'documento vacío; imprime una hoja con encabezado, identificación y pie.
        End If
        Return paginas
    End Function

End Class
