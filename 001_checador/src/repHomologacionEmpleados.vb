' Shows a Windows Forms report that lists each checker-clock employee record from MySQL next to
' the payroll employee it is linked to, marks each row 'HOMOLOGADO' or 'NO HOMOLOGADO', and
' previews or prints the list. CargarReporte and BuscarReporte each rebuild the grid and then call
' CalcularTotales, so the three read-only counters describe whatever the grid currently holds. The
' print handler reads from the grid and those counters. It keeps its place across pages in
' filaActualImpresion, which the preview and print buttons reset before each job.
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing

Public Class repHomologacionEmpleados
    ''' <summary>
    ''' Index of the next grid row to print. It survives between PrintPage calls so each page
    ''' resumes where the last one stopped, and it returns to 0 once the last row is printed.
    ''' </summary>
    Private filaActualImpresion As Integer = 0
    ''' <summary>
    ''' Counts page breaks in a print job. It is set to 0 when a job begins at row 0 and raised by
    ''' one at each overflow.
    ''' </summary>
    Private totalPaginas As Integer = 0

    Private Sub repHomologacionEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepararFormulario()
        CargarReporte("TODOS")
    End Sub

    ''' <summary>
    ''' Captions for the generic designer controls are set here at run time, along with the print
    ''' settings, so this must run before any load or print.
    ''' </summary>
    Private Sub PrepararFormulario()
        Me.Text = "Reporte de Homologación de Empleados"

        Label1.Text = "Buscar"
        Label2.Text = "Total"
        Label3.Text = "Homologados"
        Label4.Text = "No homologados"

        Button1.Text = "Todos"
        Button2.Text = "Homologados"
        Button3.Text = "No homologados"
        Button4.Text = "Refrescar"
        Button5.Text = "Buscar"
        Button6.Text = "Vista previa"
        Button7.Text = "Imprimir"

        TextBox2.ReadOnly = True
        TextBox3.ReadOnly = True
        TextBox4.ReadOnly = True

        PrepararGrid()

        ' PaperSize uses hundredths of an inch, so 850 by 1100 is an 8.5 by 11 inch sheet, printed
        ' in landscape.
        PrintDocument1.DefaultPageSettings.Landscape = True
        PrintDocument1.DefaultPageSettings.PaperSize = New PaperSize("Carta", 850, 1100)
    End Sub

    ''' <summary>
    ''' CargarReporte and BuscarReporte add values by position in this column order, and
    ''' CalcularTotales and the print code look cells up by these names. Renaming or reordering a
    ''' column must be matched in all of them.
    ''' </summary>
    Private Sub PrepararGrid()
        With DataGridView1
            .Columns.Clear()
            .AutoGenerateColumns = False
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .ReadOnly = True
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .RowHeadersVisible = False
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

            .Columns.Add("numero_empleado_real", "Numero Nomina")
            .Columns.Add("id_empleadoch", "ID CH")
            .Columns.Add("numero_checada", "ID Checador")
            .Columns.Add("nombre_checador", "Nombre Checador")
            .Columns.Add("sucursal", "Sucursal")
            .Columns.Add("reloj", "Reloj")
            .Columns.Add("id_empleado_real", "ID Real")
            .Columns.Add("nombre_empleado_real", "Empleado Real")
            .Columns.Add("estatus_homologacion", "Estatus")

            .Columns("numero_empleado_real").Width = 95
            .Columns("id_empleadoch").Width = 60
            .Columns("numero_checada").Width = 90
            .Columns("nombre_checador").Width = 180
            .Columns("sucursal").Width = 120
            .Columns("reloj").Width = 120
            .Columns("id_empleado_real").Width = 70
            .Columns("nombre_empleado_real").Width = 180
            .Columns("estatus_homologacion").Width = 110
        End With
    End Sub

    Private Sub CargarReporte(tipo As String)
        Try
            DataGridView1.Rows.Clear()

            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()

                ' LEFT JOINs keep checker records that have no branch, clock or linked employee,
                ' and IFNULL turns those missing names into empty strings. The CASE derives the
                ' status only from whether id_empleado_real is null. For an unlinked record CONCAT
                ' yields ' ', which TRIM reduces to an empty name.
                Dim sql As String =
                    "SELECT " &
                    "e.id AS id_empleadoch, " &
                    "e.numero_checada, " &
                    "e.nombre AS nombre_checador, " &
                    "IFNULL(s.nombre,'') AS sucursal, " &
                    "IFNULL(r.nombre,'') AS reloj, " &
                    "e.id_empleado_real, " &
                    "IFNULL(er.numero_empleado,'') AS numero_empleado_real, " &
                    "TRIM(CONCAT(IFNULL(er.nombre,''), ' ', IFNULL(er.apellido,''))) AS nombre_empleado_real, " &
                    "CASE " &
                    "   WHEN e.id_empleado_real IS NULL THEN 'NO HOMOLOGADO' " &
                    "   ELSE 'HOMOLOGADO' " &
                    "END AS estatus_homologacion " &
                    "FROM empleadosch e " &
                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                    "LEFT JOIN relojes r ON r.id = e.id_reloj_origen " &
                    "LEFT JOIN empleadosreal er ON er.id = e.id_empleado_real "

                Select Case tipo
                    Case "HOMOLOGADOS"
                        sql &= "WHERE e.id_empleado_real IS NOT NULL "
                    Case "NO_HOMOLOGADOS"
                        sql &= "WHERE e.id_empleado_real IS NULL "
                End Select

                ' Rows are sorted by branch, then clock, then checker name. In ascending order
                ' MySQL puts NULL branch or clock names first.
                sql &= "ORDER BY s.nombre, r.nombre, e.nombre"

                Using cmd As New MySqlCommand(sql, con)
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            Dim idEmpleadoReal As String = ""
                            If Not IsDBNull(dr("id_empleado_real")) Then
                                idEmpleadoReal = dr("id_empleado_real").ToString()
                            End If

                            ' The returned index is used to color only this row.
                            Dim idx As Integer = DataGridView1.Rows.Add(
                                dr("numero_empleado_real").ToString().Trim(),
                                dr("id_empleadoch").ToString(),
                                dr("numero_checada").ToString(),
                                dr("nombre_checador").ToString(),
                                dr("sucursal").ToString(),
                                dr("reloj").ToString(),
                                idEmpleadoReal,
                                dr("nombre_empleado_real").ToString().Trim(),
                                dr("estatus_homologacion").ToString()
                            )

                            ' Unlinked rows are shaded red and linked rows green, based on the
                            ' status text the query produced.
                            If dr("estatus_homologacion").ToString() = "NO HOMOLOGADO" Then
                                DataGridView1.Rows(idx).DefaultCellStyle.BackColor = Color.MistyRose
                                DataGridView1.Rows(idx).DefaultCellStyle.ForeColor = Color.DarkRed
                            Else
                                DataGridView1.Rows(idx).DefaultCellStyle.BackColor = Color.Honeydew
                                DataGridView1.Rows(idx).DefaultCellStyle.ForeColor = Color.DarkGreen
                            End If
                        End While
                    End Using
                End Using
            End Using

            CalcularTotales()

        Catch ex As Exception
            MessageBox.Show("Error al cargar reporte: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' This runs the same query, row filling and coloring as CargarReporte, but filters by the
    ''' search box instead of by status, so linked and unlinked matches appear together.
    ''' </summary>
    Private Sub BuscarReporte()
        Try
            DataGridView1.Rows.Clear()

            Using con As MySqlConnection = variables.ObtenerConexion()
                con.Open()

                Dim sql As String =
                    "SELECT " &
                    "e.id AS id_empleadoch, " &
                    "e.numero_checada, " &
                    "e.nombre AS nombre_checador, " &
                    "IFNULL(s.nombre,'') AS sucursal, " &
                    "IFNULL(r.nombre,'') AS reloj, " &
                    "e.id_empleado_real, " &
                    "IFNULL(er.numero_empleado,'') AS numero_empleado_real, " &
                    "TRIM(CONCAT(IFNULL(er.nombre,''), ' ', IFNULL(er.apellido,''))) AS nombre_empleado_real, " &
                    "CASE " &
                    "   WHEN e.id_empleado_real IS NULL THEN 'NO HOMOLOGADO' " &
                    "   ELSE 'HOMOLOGADO' " &
                    "END AS estatus_homologacion " &
                    "FROM empleadosch e " &
                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                    "LEFT JOIN relojes r ON r.id = e.id_reloj_origen " &
                    "LEFT JOIN empleadosreal er ON er.id = e.id_empleado_real " &
                    "WHERE " &
                    "e.nombre LIKE @texto OR " &
                    "e.numero_checada LIKE @texto OR " &
                    "IFNULL(s.nombre,'') LIKE @texto OR " &
                    "IFNULL(r.nombre,'') LIKE @texto OR " &
                    "IFNULL(er.nombre,'') LIKE @texto OR " &
                    "IFNULL(er.apellido,'') LIKE @texto " &
                    "ORDER BY s.nombre, r.nombre, e.nombre"

                Using cmd As New MySqlCommand(sql, con)
                    ' The trimmed text is wrapped in % wildcards and bound once, and all six LIKE
                    ' tests share it. For example, 'norte' becomes '%norte%' and matches a branch
                    ' named 'Sucursal Norte'.
                    cmd.Parameters.AddWithValue("@texto", "%" & TextBox1.Text.Trim() & "%")

                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            Dim idEmpleadoReal As String = ""
                            If Not IsDBNull(dr("id_empleado_real")) Then
                                idEmpleadoReal = dr("id_empleado_real").ToString()
                            End If

                            Dim idx As Integer = DataGridView1.Rows.Add(
                                dr("numero_empleado_real").ToString().Trim(),
                                dr("id_empleadoch").ToString(),
                                dr("numero_checada").ToString(),
                                dr("nombre_checador").ToString(),
                                dr("sucursal").ToString(),
                                dr("reloj").ToString(),
                                idEmpleadoReal,
                                dr("nombre_empleado_real").ToString().Trim(),
                                dr("estatus_homologacion").ToString()
                            )

                            If dr("estatus_homologacion").ToString() = "NO HOMOLOGADO" Then
                                DataGridView1.Rows(idx).DefaultCellStyle.BackColor = Color.MistyRose
                                DataGridView1.Rows(idx).DefaultCellStyle.ForeColor = Color.DarkRed
                            Else
                                DataGridView1.Rows(idx).DefaultCellStyle.BackColor = Color.Honeydew
                                DataGridView1.Rows(idx).DefaultCellStyle.ForeColor = Color.DarkGreen
                            End If
                        End While
                    End Using
                End Using
            End Using

            CalcularTotales()

        Catch ex As Exception
            MessageBox.Show("Error al buscar en reporte: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Each row's status cell is read: exactly 'HOMOLOGADO' counts as linked, and anything else
    ''' counts as not linked. For 10 rows with 7 linked, the boxes show 10, 7 and 3.
    ''' </summary>
    Private Sub CalcularTotales()
        Dim total As Integer = DataGridView1.Rows.Count
        Dim homologados As Integer = 0
        Dim noHomologados As Integer = 0

        For Each row As DataGridViewRow In DataGridView1.Rows
            If row.Cells("estatus_homologacion").Value.ToString() = "HOMOLOGADO" Then
                homologados += 1
            Else
                noHomologados += 1
            End If
        Next

        TextBox2.Text = total.ToString()
        TextBox3.Text = homologados.ToString()
        TextBox4.Text = noHomologados.ToString()
    End Sub

    ''' <summary>
    ''' Returns an empty string when the row or the cell value is Nothing, so the print code always
    ''' has text to draw.
    ''' </summary>
    Private Function ValorCelda(fila As DataGridViewRow, nombreColumna As String) As String
        If fila Is Nothing Then Return ""
        If fila.Cells(nombreColumna).Value Is Nothing Then Return ""
        Return fila.Cells(nombreColumna).Value.ToString()
    End Function

    ''' <summary>
    ''' Runs once per printed page. Each page repeats the shared heading, the totals line and the
    ''' column header, then draws rows from filaActualImpresion onward until the next row would not
    ''' fit. At that point it sets HasMorePages and returns, leaving the index on the first
    ''' unprinted row. The final page adds a totals block and resets the index to 0.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintDocument1.PrintPage
        ' Fonts are created for each page and disposed when the handler leaves this block,
        ' including on the early Return at a page break.
        Using fontTitulo As New Font("Arial", 14, FontStyle.Bold),
            fontTotales As New Font("Arial", 9, FontStyle.Regular),
            fontHeader As New Font("Arial", 8, FontStyle.Bold),
            fontRow As New Font("Arial", 8, FontStyle.Regular)

        Dim x As Integer = e.MarginBounds.Left
        Dim alturaRenglon As Integer = 22

        ' Column left edges are running sums of the widths 70, 50, 80, 170, 110, 110, 60, 170 and
        ' 100. So x9 is the left margin plus 820, and the table spans 920 units. The header fills,
        ' outlines and row rectangles all reuse these widths.
        Dim x1 = x
        Dim x2 = x1 + 70
        Dim x3 = x2 + 50
        Dim x4 = x3 + 80
        Dim x5 = x4 + 170
        Dim x6 = x5 + 110
        Dim x7 = x6 + 110
        Dim x8 = x7 + 60
        Dim x9 = x8 + 170

        If filaActualImpresion = 0 Then totalPaginas = 0

        ' The shared header routine receives the graphics, margin bounds and title. Its return
        ' value, converted with CInt, becomes the y where the totals line is drawn.
        Dim y As Integer = CInt(ReporteEncabezado.DibujarEncabezado(
            e.Graphics,
            e.MarginBounds,
            "Homologacion de empleados"
        ))

        e.Graphics.DrawString("Total: " & TextBox2.Text & "   Homologados: " & TextBox3.Text & "   No homologados: " & TextBox4.Text, fontTotales, Brushes.Black, x, y)
        y += 22

        e.Graphics.FillRectangle(Brushes.LightGray, x1, y, 70, alturaRenglon)
        e.Graphics.FillRectangle(Brushes.LightGray, x2, y, 50, alturaRenglon)
        e.Graphics.FillRectangle(Brushes.LightGray, x3, y, 80, alturaRenglon)
        e.Graphics.FillRectangle(Brushes.LightGray, x4, y, 170, alturaRenglon)
        e.Graphics.FillRectangle(Brushes.LightGray, x5, y, 110, alturaRenglon)
        e.Graphics.FillRectangle(Brushes.LightGray, x6, y, 110, alturaRenglon)
        e.Graphics.FillRectangle(Brushes.LightGray, x7, y, 60, alturaRenglon)
        e.Graphics.FillRectangle(Brushes.LightGray, x8, y, 170, alturaRenglon)
        e.Graphics.FillRectangle(Brushes.LightGray, x9, y, 100, alturaRenglon)

        e.Graphics.DrawRectangle(Pens.Black, x1, y, 70, alturaRenglon)
        e.Graphics.DrawRectangle(Pens.Black, x2, y, 50, alturaRenglon)
        e.Graphics.DrawRectangle(Pens.Black, x3, y, 80, alturaRenglon)
        e.Graphics.DrawRectangle(Pens.Black, x4, y, 170, alturaRenglon)
        e.Graphics.DrawRectangle(Pens.Black, x5, y, 110, alturaRenglon)
        e.Graphics.DrawRectangle(Pens.Black, x6, y, 110, alturaRenglon)
        e.Graphics.DrawRectangle(Pens.Black, x7, y, 60, alturaRenglon)
        e.Graphics.DrawRectangle(Pens.Black, x8, y, 170, alturaRenglon)
        e.Graphics.DrawRectangle(Pens.Black, x9, y, 100, alturaRenglon)

        e.Graphics.DrawString("Numero Nomina", fontHeader, Brushes.Black, x1 + 2, y + 4)
        e.Graphics.DrawString("ID CH", fontHeader, Brushes.Black, x2 + 2, y + 4)
        e.Graphics.DrawString("ID Chec.", fontHeader, Brushes.Black, x3 + 2, y + 4)
        e.Graphics.DrawString("Nombre Checador", fontHeader, Brushes.Black, x4 + 2, y + 4)
        e.Graphics.DrawString("Sucursal", fontHeader, Brushes.Black, x5 + 2, y + 4)
        e.Graphics.DrawString("Reloj", fontHeader, Brushes.Black, x6 + 2, y + 4)
        e.Graphics.DrawString("ID Real", fontHeader, Brushes.Black, x7 + 2, y + 4)
        e.Graphics.DrawString("Empleado Real", fontHeader, Brushes.Black, x8 + 2, y + 4)
        e.Graphics.DrawString("Estatus", fontHeader, Brushes.Black, x9 + 2, y + 4)

        y += alturaRenglon

        While filaActualImpresion < DataGridView1.Rows.Count
            Dim row As DataGridViewRow = DataGridView1.Rows(filaActualImpresion)

            ' A row needs 22 units, and 40 are kept free above the bottom margin. With
            ' MarginBounds.Bottom at 750, a row at y 690 would end at 712, which is past 710, so
            ' it moves to the next page.
            If y + alturaRenglon > e.MarginBounds.Bottom - 40 Then
                e.HasMorePages = True
                totalPaginas += 1
                Return
            End If

            Dim c1 = ValorCelda(row, "numero_empleado_real")
            Dim c2 = ValorCelda(row, "id_empleadoch")
            Dim c3 = ValorCelda(row, "numero_checada")
            Dim c4 = ValorCelda(row, "nombre_checador")
            Dim c5 = ValorCelda(row, "sucursal")
            Dim c6 = ValorCelda(row, "reloj")
            Dim c7 = ValorCelda(row, "id_empleado_real")
            Dim c8 = ValorCelda(row, "nombre_empleado_real")
            Dim c9 = ValorCelda(row, "estatus_homologacion")

            e.Graphics.DrawRectangle(Pens.Black, x1, y, 70, alturaRenglon)
            e.Graphics.DrawRectangle(Pens.Black, x2, y, 50, alturaRenglon)
            e.Graphics.DrawRectangle(Pens.Black, x3, y, 80, alturaRenglon)
            e.Graphics.DrawRectangle(Pens.Black, x4, y, 170, alturaRenglon)
            e.Graphics.DrawRectangle(Pens.Black, x5, y, 110, alturaRenglon)
            e.Graphics.DrawRectangle(Pens.Black, x6, y, 110, alturaRenglon)
            e.Graphics.DrawRectangle(Pens.Black, x7, y, 60, alturaRenglon)
            e.Graphics.DrawRectangle(Pens.Black, x8, y, 170, alturaRenglon)
            e.Graphics.DrawRectangle(Pens.Black, x9, y, 100, alturaRenglon)

            ' Each text rectangle starts 2 units inside its cell and is 4 units narrower, so long
            ' text wraps inside its own column instead of running into the next.
            e.Graphics.DrawString(c1, fontRow, Brushes.Black, New RectangleF(x1 + 2, y + 4, 66, alturaRenglon))
            e.Graphics.DrawString(c2, fontRow, Brushes.Black, New RectangleF(x2 + 2, y + 4, 46, alturaRenglon))
            e.Graphics.DrawString(c3, fontRow, Brushes.Black, New RectangleF(x3 + 2, y + 4, 76, alturaRenglon))
            e.Graphics.DrawString(c4, fontRow, Brushes.Black, New RectangleF(x4 + 2, y + 4, 166, alturaRenglon))
            e.Graphics.DrawString(c5, fontRow, Brushes.Black, New RectangleF(x5 + 2, y + 4, 106, alturaRenglon))
            e.Graphics.DrawString(c6, fontRow, Brushes.Black, New RectangleF(x6 + 2, y + 4, 106, alturaRenglon))
            e.Graphics.DrawString(c7, fontRow, Brushes.Black, New RectangleF(x7 + 2, y + 4, 56, alturaRenglon))
            e.Graphics.DrawString(c8, fontRow, Brushes.Black, New RectangleF(x8 + 2, y + 4, 166, alturaRenglon))
            e.Graphics.DrawString(c9, fontRow, Brushes.Black, New RectangleF(x9 + 2, y + 4, 96, alturaRenglon))

            y += alturaRenglon
            filaActualImpresion += 1
        End While

        ' The closing totals are drawn only after the last row. They repeat the three box values
        ' shown at the top of each page.
        y += 20
        e.Graphics.DrawString("Totales finales:", fontHeader, Brushes.Black, x, y)
        y += 18
        e.Graphics.DrawString("Total registros: " & TextBox2.Text, fontRow, Brushes.Black, x, y)
        y += 15
        e.Graphics.DrawString("Homologados: " & TextBox3.Text, fontRow, Brushes.Black, x, y)
        y += 15
        e.Graphics.DrawString("No homologados: " & TextBox4.Text, fontRow, Brushes.Black, x, y)

        ' Resetting here lets the preview dialog's own print button, which runs the pages again,
        ' start from the first row.
        filaActualImpresion = 0
        e.HasMorePages = False
        End Using
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        CargarReporte("TODOS")
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        CargarReporte("HOMOLOGADOS")
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        CargarReporte("NO_HOMOLOGADOS")
    End Sub

    ''' <summary>
    ''' Refresh repeats the search when the box has text and otherwise reloads every record. A
    ''' status filter chosen earlier is not reapplied.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        If TextBox1.Text.Trim() = "" Then
            CargarReporte("TODOS")
        Else
            BuscarReporte()
        End If
    End Sub

    ''' <summary>
    ''' Blank text is refused here. If passed on, it would become '%%', and because the IFNULL
    ''' columns are never null, every record would match.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        If TextBox1.Text.Trim() = "" Then
            MessageBox.Show("Escribe algo para buscar.", "Buscar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            TextBox1.Focus()
            Return
        End If

        BuscarReporte()
    End Sub

    ''' <summary>
    ''' The index is reset before showing the preview, so it starts at the first row even if an
    ''' earlier job stopped partway.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        If DataGridView1.Rows.Count = 0 Then
            MessageBox.Show("No hay datos para mostrar en vista previa.", "Vista previa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            filaActualImpresion = 0
            PrintPreviewDialog1.Document = PrintDocument1
            PrintPreviewDialog1.WindowState = FormWindowState.Maximized
            PrintPreviewDialog1.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Error al mostrar vista previa: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Prints straight to the document's printer with no preview, using the same empty-grid check
    ''' and index reset as the preview button.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        If DataGridView1.Rows.Count = 0 Then
            MessageBox.Show("No hay datos para imprimir.", "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            filaActualImpresion = 0
            PrintDocument1.Print()
        Catch ex As Exception
            MessageBox.Show("Error al imprimir: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
