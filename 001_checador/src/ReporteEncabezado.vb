' Draws a shared report header with company data and prints a DataGridView as a paginated table
' beneath it. CargarEmpresa reads row id=1 of empresa_configuracion once and keeps it in module
' fields until InvalidarCache; LogoEmpresa, NombreEmpresa and DibujarEncabezado all load through
' it. CrearDocumentoDataGridView wires PrintDocument events that call DibujarEncabezado on each
' page and keep the next row to print in a local shared across pages. ImprimirDataGridView shows
' that document in a maximized preview dialog.
Imports System.Drawing.Printing
Imports System.IO
Imports MySql.Data.MySqlClient

Public Module ReporteEncabezado

    ' ── Datos de la empresa (cacheados de empresa_configuracion, id=1) ──
    Private _nombre As String = ""
    Private _direccion As String = ""
    Private _telefono As String = ""
    Private _rfc As String = ""
    Private _logo As Image = Nothing
    ''' <summary>
    ''' Set after the first load attempt, whether it failed or not; while it is True, no query is
    ''' made.
    ''' </summary>
    Private _cargado As Boolean = False

    ''' <summary>
    ''' Call this after the company configuration changes so the next access reloads. The cached
    ''' logo is disposed here, so an Image previously returned by LogoEmpresa must not be used
    ''' afterwards.
    ''' </summary>
    Public Sub InvalidarCache()
        _cargado = False
        If _logo IsNot Nothing Then _logo.Dispose()
        _logo = Nothing
    End Sub

    ''' <summary>
    ''' Any error, such as no connection, is swallowed and _cargado is still set. The fields keep
    ''' their previous values (empty at start), and no retry happens until InvalidarCache.
    ''' </summary>
    Private Sub CargarEmpresa()
        If _cargado Then Exit Sub
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand(
                        "SELECT nombre, direccion, telefono, rfc, logo FROM empresa_configuracion WHERE id=1", cn)
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            _nombre = reader("nombre").ToString()
                            _direccion = reader("direccion").ToString()
                            _telefono = reader("telefono").ToString()
                            _rfc = reader("rfc").ToString()
                            If Not IsDBNull(reader("logo")) Then
                                Dim b As Byte() = DirectCast(reader("logo"), Byte())
                                Using ms As New MemoryStream(b)
                                    Using tmp As Image = Image.FromStream(ms)
                                        ' Copying into a new Bitmap detaches the image from the
                                        ' stream, which Image.FromStream otherwise needs open for
                                        ' the image's lifetime; this lets the stream and the
                                        ' temporary image be disposed.
                                        _logo = New Bitmap(tmp)
                                    End Using
                                End Using
                            End If
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
        _cargado = True
    End Sub

    ''' <summary>Devuelve la imagen del logo de la empresa (puede ser Nothing).</summary>
    Public Function LogoEmpresa() As Image
        CargarEmpresa()
        Return _logo
    End Function

    ''' <summary>Devuelve el nombre de la empresa.</summary>
    Public Function NombreEmpresa() As String
        CargarEmpresa()
        Return _nombre
    End Function

    ''' <summary>
    ''' Dibuja el logo, nombre, dirección, teléfono, RFC, fecha/hora, título y una línea
    ''' separadora. Devuelve la coordenada Y donde debe comenzar el contenido posterior.
    ''' </summary>
    Public Function DibujarEncabezado(g As Graphics, bounds As Rectangle, titulo As String) As Single
        CargarEmpresa()

        Dim x As Single = bounds.Left
        Dim y As Single = bounds.Top
        Dim maxH As Single = 65F

        ' ── Logo ──
        If _logo IsNot Nothing Then
            ' The logo box is 65 units high, and its width follows the aspect ratio capped at 100:
            ' a 300×100 logo would be 195 wide and is squeezed to 100, while a 50×100 logo stays
            ' 32.5 wide.
            Dim w As Single = Math.Min(maxH * (CSng(_logo.Width) / CSng(_logo.Height)), 100.0F)
            g.DrawImage(_logo, New RectangleF(x, y, w, maxH))
            ' Text starts 12 units right of the logo, or at the left edge when there is no logo.
            x += w + 12
        End If

        ' ── Nombre empresa ──
        Using fBold As New Font("Arial", 13, FontStyle.Bold)
            g.DrawString(_nombre, fBold, Brushes.Black, x, y)
        End Using

        ' Address and contact lines stack 13 units apart, starting 18 below the name; blank ones
        ' take no space.
        Dim lineY As Single = y + 18
        Using fSmall As New Font("Arial", 8)
            If Not String.IsNullOrWhiteSpace(_direccion) Then
                g.DrawString(_direccion, fSmall, Brushes.DimGray, x, lineY)
                lineY += 13
            End If
            Dim contacto As String = ""
            If Not String.IsNullOrWhiteSpace(_telefono) Then contacto &= "Tel: " & _telefono & "   "
            If Not String.IsNullOrWhiteSpace(_rfc) Then contacto &= "RFC: " & _rfc
            If contacto.Length > 0 Then
                g.DrawString(contacto.Trim(), fSmall, Brushes.DimGray, x, lineY)
                lineY += 13
            End If
        End Using

        ' Content continues below whichever is lower, the logo box or the text lines, plus 8.
        ' Example: with top 30 and both lines present, lineY = 30+18+13+13 = 74 and the logo
        ' bottom is 95, giving 103.
        Dim afterLogo As Single = Math.Max(y + maxH, lineY) + 8

        ' ── Fecha/hora impresión ──
        Using fDate As New Font("Arial", 7.5F)
            Dim fechaTexto = "Impreso: " & Date.Now.ToString("dd/MM/yyyy HH:mm")
            Dim szF = g.MeasureString(fechaTexto, fDate)
            ' Right-aligned at the top edge by subtracting the measured width from the right
            ' bound.
            g.DrawString(fechaTexto, fDate, Brushes.Gray, bounds.Right - szF.Width, bounds.Top)
        End Using

        ' ── Título del reporte ──
        Using fTitle As New Font("Arial", 11, FontStyle.Bold)
            Dim szT = g.MeasureString(titulo, fTitle)
            ' Centered across the full bounds, not the space right of the logo.
            g.DrawString(titulo, fTitle, Brushes.Black, bounds.Left + (bounds.Width - szT.Width) / 2, afterLogo)
            afterLogo += szT.Height + 4
        End Using

        ' ── Línea separadora ──
        Using pSep As New Pen(Color.FromArgb(80, 80, 80), 1.5F)
            g.DrawLine(pSep, bounds.Left, afterLogo, bounds.Right, afterLogo)
        End Using
        afterLogo += 8

        ' The returned Y is 8 below the separator, where callers begin their content.
        Return afterLogo
    End Function

    ' ── Façade público ───────────────────────────────────────────────────────

    ''' <summary>
    ''' Abre vista previa con el mismo formato: logo, datos de empresa, fecha,
    ''' línea separadora, tabla con encabezados y footer de total de registros.
    ''' Se repite automáticamente en varias páginas si es necesario.
    ''' </summary>
    Public Sub ImprimirDataGridView(grid As DataGridView, titulo As String,
                                    Optional paisaje As Boolean = True,
                                    Optional subtitulo As String = "")
        Dim doc = CrearDocumentoDataGridView(grid, titulo, paisaje, subtitulo)
        ' Errors raised while the preview renders pages are shown in a message box instead of
        ' propagating to the caller.
        Try
            Using dlg As New PrintPreviewDialog
                dlg.Document = doc
                dlg.WindowState = FormWindowState.Maximized
                dlg.ShowDialog()
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al generar la vista previa: " & ex.Message,
                            "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Crea un PrintDocument configurado con el formato estándar de reporte
    ''' (encabezado con logo, tabla paginada, pie con total de registros).
    ''' </summary>
    Public Function CrearDocumentoDataGridView(grid As DataGridView, titulo As String,
                                               Optional paisaje As Boolean = True,
                                               Optional subtitulo As String = "") As PrintDocument
        ' Captured by the event lambdas, it survives across PrintPage calls and marks the row
        ' where the next page resumes.
        Dim filaActual As Integer = 0
        If Not String.IsNullOrWhiteSpace(subtitulo) Then titulo &= "  |  " & subtitulo

        Dim doc As New PrintDocument()
        ' Reset on each print run, so printing from the preview starts again at the first row
        ' instead of after the last previewed one.
        AddHandler doc.BeginPrint, Sub(s, e) filaActual = 0
        ' Applied before every page: orientation follows paisaje, and margins are 30 hundredths of
        ' an inch on each side.
        AddHandler doc.QueryPageSettings, Sub(s, e)
                                              e.PageSettings.Landscape = paisaje
                                              e.PageSettings.Margins = New Margins(30, 30, 30, 30)
                                          End Sub
        AddHandler doc.PrintPage, Sub(s, e)
                                      Dim g = e.Graphics

                                      ' ── 1. Encabezado (logo, empresa, título, fecha) ──
                                      Dim y As Single = DibujarEncabezado(g, e.MarginBounds, titulo)

                                      ' ── 2. Tabla ──
                                      Dim fHeader As New Font("Arial", 8, FontStyle.Bold)
                                      Dim fRow As New Font("Arial", 8)
                                      Try
                                          ' Row height is the row font height plus 4, used for
                                          ' both the header band and the data rows.
                                          Dim rUI As Single = fRow.GetHeight(g) + 4

                                          Dim cols As New List(Of DataGridViewColumn)
                                          For Each c As DataGridViewColumn In grid.Columns
                                              If c.Visible Then cols.Add(c)
                                          Next
                                          ' With no visible columns, the page holds only the
                                          ' report header; HasMorePages stays False, so printing
                                          ' ends.
                                          If cols.Count = 0 Then Exit Sub

                                          Dim anchoTotal As Single = cols.Sum(Function(c) CSng(c.Width))
                                          ' Column widths scale proportionally to fill the margin
                                          ' width: grid widths 100, 200 and 100 on a 1000-wide
                                          ' area give esc 2.5 and widths 250, 500 and 250.
                                          Dim esc As Single = e.MarginBounds.Width / anchoTotal
                                          Dim widths As Single() = New Single(cols.Count - 1) {}
                                          For i = 0 To cols.Count - 1
                                              widths(i) = cols(i).Width * esc
                                          Next

                                          ' Encabezado de columnas
                                          Using bgH As New SolidBrush(Color.FromArgb(226, 238, 247))
                                              g.FillRectangle(bgH, e.MarginBounds.Left, y, e.MarginBounds.Width, rUI)
                                          End Using
                                          Dim cX As Single = e.MarginBounds.Left
                                          ' Column headers repeat on each page because this runs
                                          ' in every PrintPage call; text is kept on one line and
                                          ' trimmed with an ellipsis.
                                          For i = 0 To cols.Count - 1
                                              Dim rc As New RectangleF(cX + 2, y + 2, widths(i) - 4, rUI)
                                              Dim sf As New StringFormat With {.Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
                                              g.DrawString(cols(i).HeaderText, fHeader, Brushes.Black, rc, sf)
                                              cX += widths(i)
                                          Next
                                          Using pHdr As New Pen(Color.SteelBlue, 1.2F)
                                              g.DrawLine(pHdr, e.MarginBounds.Left, y + rUI, e.MarginBounds.Right, y + rUI)
                                          End Using
                                          y += rUI

                                          ' Filas de datos
                                          Dim bgT As New SolidBrush(Color.FromArgb(245, 249, 253))
                                          Dim hasRows As Boolean = grid.Rows.Count > 0
                                          While filaActual < grid.Rows.Count
                                              ' Shading follows the absolute row index, so the
                                              ' banding stays consistent across pages.
                                              If filaActual Mod 2 = 1 Then
                                                  g.FillRectangle(bgT, e.MarginBounds.Left, y, e.MarginBounds.Width, rUI)
                                              End If
                                              cX = e.MarginBounds.Left
                                              For i = 0 To cols.Count - 1
                                                  ' Null cell values print as empty; cells are looked
                                                  ' up by the column's grid Index because cols holds
                                                  ' only the visible columns.
                                                  Dim val = If(grid.Rows(filaActual).Cells(cols(i).Index).Value?.ToString(), "")
                                                  Dim rc As New RectangleF(cX + 2, y + 2, widths(i) - 4, rUI)
                                                  Dim sf As New StringFormat With {.Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
                                                  g.DrawString(val, fRow, Brushes.Black, rc, sf)
                                                  cX += widths(i)
                                              Next
                                              g.DrawLine(Pens.WhiteSmoke, e.MarginBounds.Left, y + rUI, e.MarginBounds.Right, y + rUI)
                                              y += rUI
                                              filaActual += 1

                                              ' Breaks once fewer than two row heights remain
                                              ' above the bottom margin, leaving room for the
                                              ' total line; filaActual already points past the row
                                              ' just drawn, so the next page resumes there.
                                              If y > e.MarginBounds.Bottom - rUI * 2 Then
                                                  bgT.Dispose()
                                                  e.HasMorePages = True
                                                  Exit Sub
                                              End If
                                          End While
                                          bgT.Dispose()

                                          ' ── 3. Sin registros ──
                                          If Not hasRows Then
                                              ' Shown only when the grid has no rows at all.
                                              g.DrawString("Sin datos para mostrar.", fRow, Brushes.Gray, e.MarginBounds.Left, y + 8)
                                          Else
                                              ' The total counts every grid row and appears only
                                              ' on the last page.
                                              y += 6
                                              g.DrawString("Total: " & grid.Rows.Count.ToString() & " registros",
                                                           fRow, Brushes.Gray, e.MarginBounds.Left, y)
                                          End If

                                          e.HasMorePages = False
                                      Finally
                                          fHeader.Dispose() : fRow.Dispose()
                                      End Try
                                  End Sub
        Return doc
    End Function

End Module
