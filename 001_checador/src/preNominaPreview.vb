' A payroll preview window that lists one row per employee and shows the selected employee's
' earnings, deductions and attendance, with a printable landscape summary. The constructor stores
' the summary table, the per-employee detail tables, the period and branch texts and a close-mode
' flag, then lays out the form and loads data. A view table is derived from the summary and merged
' with active loan balances read from MySQL. Changing the selection rebuilds the three lower
' grids. Printing takes a fresh copy of the view table and draws it page by page, with
' printRowIndex carrying the position from one page to the next.
Imports System.Data
Imports MySql.Data.MySqlClient

Partial Public Class preNominaPreview

    ''' <summary>
    ''' One row per employee, read by column name: id_empleado, empleado, numero, sucursal,
    ''' tipo_pago, the four attendance counts, sueldo_base, bonos, descuento_faltas, deducciones,
    ''' adelantos, prestamos and neto. A missing column makes the DataRow indexer throw when the
    ''' view is built.
    ''' </summary>
    Private ReadOnly resumen As DataTable
    ''' <summary>
    ''' Keyed by employee id, and each table is read for tipo, origen, concepto, importe and
    ''' observacion. An employee with no key only gets the rows built from the summary columns.
    ''' </summary>
    Private ReadOnly detalles As Dictionary(Of Integer, DataTable)
    Private ReadOnly periodoTexto As String
    Private ReadOnly sucursalTexto As String
    ''' <summary>
    ''' Chooses the confirm button's caption and whether the Regresar button is shown.
    ''' </summary>
    Private ReadOnly modoCierre As Boolean

    ''' <summary>
    ''' Print snapshot and cursor. PrepararDocumentoImpresion rebuilds the snapshot before each
    ''' preview or print, and printRowIndex is the next row to draw, kept between PrintPage calls.
    ''' </summary>
    Private printRows As DataTable
    Private printRowIndex As Integer

    ''' <summary>
    ''' The fields must be set before PrepararFormulario, which reads modoCierre. CargarResumen runs
    ''' last because binding needs the grid columns that layout adds.
    ''' </summary>
    Public Sub New(dtResumen As DataTable, detallesEmpleado As Dictionary(Of Integer, DataTable), periodo As String, sucursal As String, Optional cerrar As Boolean = False)
        resumen = dtResumen
        detalles = detallesEmpleado
        periodoTexto = periodo
        sucursalTexto = sucursal
        modoCierre = cerrar
        PrepararFormulario()
        CargarResumen()
    End Sub

    ''' <summary>
    ''' Absolute layout sized for a 1380 by 760 client area, with every control placed by fixed
    ''' coordinates. The three lower grids sit side by side under their own labels.
    ''' </summary>
    Private Sub PrepararFormulario()
        Me.Text = "Vista previa de nomina"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(1380, 760)
        Me.MinimumSize = New Size(1200, 700)

        lblResumen.Location = New Point(18, 16)
        lblResumen.Size = New Size(1340, 28)
        lblResumen.Font = New Font(lblResumen.Font, FontStyle.Bold)

        dgvEmpleados.Location = New Point(18, 55)
        dgvEmpleados.Size = New Size(1340, 310)
        dgvEmpleados.AllowUserToAddRows = False
        dgvEmpleados.AllowUserToDeleteRows = False
        dgvEmpleados.ReadOnly = True
        dgvEmpleados.MultiSelect = False
        dgvEmpleados.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvEmpleados.RowHeadersVisible = False
        dgvEmpleados.AutoGenerateColumns = False
        dgvEmpleados.EnableHeadersVisualStyles = False
        ' AutoGenerateColumns is off, so only the columns added here are shown. They must exist
        ' before CargarResumen sets the DataSource.
        PrepararGridEmpleados()

        ' These labels are local and reach the form only through the AddRange call at the end.
        Dim lblPer As New Label() With {.Text = "Percepciones", .Location = New Point(18, 380), .AutoSize = True, .Font = New Font(Me.Font, FontStyle.Bold)}
        dgvPercepciones.Location = New Point(18, 405)
        dgvPercepciones.Size = New Size(430, 250)
        PrepararGridConceptos(dgvPercepciones)

        Dim lblDed As New Label() With {.Text = "Deducciones", .Location = New Point(470, 380), .AutoSize = True, .Font = New Font(Me.Font, FontStyle.Bold)}
        dgvDeducciones.Location = New Point(470, 405)
        dgvDeducciones.Size = New Size(430, 250)
        PrepararGridConceptos(dgvDeducciones)

        Dim lblAsist As New Label() With {.Text = "Asistencia", .Location = New Point(922, 380), .AutoSize = True, .Font = New Font(Me.Font, FontStyle.Bold)}
        dgvAsistencia.Location = New Point(922, 405)
        dgvAsistencia.Size = New Size(436, 250)
        PrepararGridAsistencia()

        btnVistaImpresion.Text = "Vista impresion"
        btnVistaImpresion.Location = New Point(815, 680)
        btnVistaImpresion.Size = New Size(125, 34)

        btnImprimirResumen.Text = "Imprimir resumen"
        btnImprimirResumen.Location = New Point(955, 680)
        btnImprimirResumen.Size = New Size(125, 34)

        btnConfirmar.Text = If(modoCierre, "Confirmar cierre", "Cerrar vista")
        btnConfirmar.Location = New Point(1095, 680)
        btnConfirmar.Size = New Size(125, 34)
        ' In close mode this button confirms, otherwise it only closes, and either way a modally
        ' shown form returns OK.
        btnConfirmar.DialogResult = DialogResult.OK

        btnCancelar.Text = "Regresar"
        btnCancelar.Location = New Point(1235, 680)
        btnCancelar.Size = New Size(125, 34)
        btnCancelar.DialogResult = DialogResult.Cancel
        ' In close mode the form offers both confirm and go back; otherwise only the single close
        ' button is visible.
        btnCancelar.Visible = modoCierre

        Me.AcceptButton = btnConfirmar
        Me.CancelButton = btnCancelar

        Me.Controls.AddRange(New Control() {lblResumen, dgvEmpleados, lblPer, dgvPercepciones, lblDed, dgvDeducciones, lblAsist, dgvAsistencia, btnVistaImpresion, btnImprimirResumen, btnConfirmar, btnCancelar})
    End Sub

    ''' <summary>
    ''' The view table also holds bonos, otras_deducciones, prestamos and saldo_prestamos, but they
    ''' get no column here and so do not show on screen. id_empleado is kept as a hidden column
    ''' because CargarDetalleSeleccionado reads that cell by name.
    ''' </summary>
    Private Sub PrepararGridEmpleados()
        AgregarColumna(dgvEmpleados, "id_empleado", "ID", 50)
        AgregarColumna(dgvEmpleados, "numero", "Numero", 70)
        AgregarColumna(dgvEmpleados, "empleado", "Empleado", 230)
        AgregarColumna(dgvEmpleados, "sucursal", "Sucursal", 120)
        AgregarColumna(dgvEmpleados, "tipo_pago", "Tipo pago", 80)
        AgregarColumna(dgvEmpleados, "dias_trabajados", "Dias", 55)
        AgregarColumna(dgvEmpleados, "faltas", "Faltas", 55)
        AgregarColumna(dgvEmpleados, "justificadas", "Justif.", 60)
        AgregarColumna(dgvEmpleados, "retardos", "Retardos", 70)
        AgregarColumna(dgvEmpleados, "sueldo_base", "Sueldo base", 90, "C2")
        AgregarColumna(dgvEmpleados, "percepciones", "Percepciones", 100, "C2")
        AgregarColumna(dgvEmpleados, "deduccion_total", "Deducciones", 100, "C2")
        AgregarColumna(dgvEmpleados, "neto", "Neto", 100, "C2")
        dgvEmpleados.Columns("id_empleado").Visible = False
    End Sub

    ''' <summary>
    ''' Shared by the earnings and deductions grids, so both bind to tables from
    ''' CrearTablaConceptos, and observacion stretches to fill the leftover width.
    ''' </summary>
    Private Sub PrepararGridConceptos(grid As DataGridView)
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.ReadOnly = True
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.RowHeadersVisible = False
        grid.AutoGenerateColumns = False
        AgregarColumna(grid, "concepto", "Concepto", 170)
        AgregarColumna(grid, "importe", "Importe", 90, "C2")
        AgregarColumna(grid, "observacion", "Observacion", 160)
        grid.Columns("observacion").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    Private Sub PrepararGridAsistencia()
        dgvAsistencia.AllowUserToAddRows = False
        dgvAsistencia.AllowUserToDeleteRows = False
        dgvAsistencia.ReadOnly = True
        dgvAsistencia.MultiSelect = False
        dgvAsistencia.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvAsistencia.RowHeadersVisible = False
        dgvAsistencia.AutoGenerateColumns = False
        AgregarColumna(dgvAsistencia, "concepto", "Concepto", 170)
        AgregarColumna(dgvAsistencia, "valor", "Valor", 70)
        AgregarColumna(dgvAsistencia, "importe", "Importe", 90, "C2")
        AgregarColumna(dgvAsistencia, "observacion", "Observacion", 150)
        dgvAsistencia.Columns("observacion").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    ''' <summary>
    ''' Name and DataPropertyName are the same, so each column binds to the table column with that
    ''' name and can be looked up by it. A format such as "C2" shows currency with two decimals in
    ''' the current culture and right-aligns the cell; an empty format keeps the default text style.
    ''' </summary>
    Private Sub AgregarColumna(grid As DataGridView, nombre As String, titulo As String, ancho As Integer, Optional formato As String = "")
        Dim col As New DataGridViewTextBoxColumn()
        col.Name = nombre
        col.DataPropertyName = nombre
        col.HeaderText = titulo
        col.Width = ancho
        If formato <> "" Then
            col.DefaultCellStyle.Format = formato
            col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        grid.Columns.Add(col)
    End Sub

    ''' <summary>
    ''' The header totals come from the view table, so Percepciones is sueldo_base plus bonos summed
    ''' over all employees. The detail loader is called directly so the lower grids fill if a
    ''' current row already exists; if none exists yet, it returns and SelectionChanged fills them
    ''' later.
    ''' </summary>
    Private Sub CargarResumen()
        Dim vistaEmpleados As DataTable = CrearVistaEmpleadosDesdeResumen()
        dgvEmpleados.DataSource = vistaEmpleados
        lblResumen.Text = "Periodo: " & periodoTexto & "    Sucursal: " & sucursalTexto & "    Empleados: " & vistaEmpleados.Rows.Count & "    Percepciones: " & Sumar(vistaEmpleados, "percepciones").ToString("C2") & "    Deducciones: " & Sumar(vistaEmpleados, "deduccion_total").ToString("C2") & "    Neto: " & Sumar(vistaEmpleados, "neto").ToString("C2")
        CargarDetalleSeleccionado()
    End Sub

    ''' <summary>
    ''' Worked example: sueldo_base 3000 and bonos 500 give percepciones 3500. Descuento_faltas 200,
    ''' deducciones 100 and adelantos 300 give otras_deducciones 600, and prestamos 400 brings
    ''' deduccion_total to 1000. neto is copied from the summary as is and is not recomputed from
    ''' these sums.
    ''' </summary>
    Private Function CrearVistaEmpleadosDesdeResumen() As DataTable
        Dim dt As DataTable = CrearTablaVistaEmpleados()
        ' The loan balances are queried on every call, both on load and on every print
        ' preparation.
        Dim saldos As Dictionary(Of Integer, Decimal) = SaldosPrestamos()
        For Each row As DataRow In resumen.Rows
            Dim percepciones As Decimal = ValorDecimal(row("sueldo_base")) + ValorDecimal(row("bonos"))
            Dim otrasDeducciones As Decimal = ValorDecimal(row("descuento_faltas")) + ValorDecimal(row("deducciones")) + ValorDecimal(row("adelantos"))
            Dim deducciones As Decimal = otrasDeducciones + ValorDecimal(row("prestamos"))
            Dim idEmpleado As Integer = ValorEntero(row("id_empleado"))
            Dim saldoPendiente As Decimal
            saldoPendiente = 0D
            ' When the employee has no active loan, TryGetValue leaves saldoPendiente at 0.
            saldos.TryGetValue(idEmpleado, saldoPendiente)
            ' Values are added by position and must follow the column order of
            ' CrearTablaVistaEmpleados exactly, with empleado before numero.
            dt.Rows.Add(New Object() {
                idEmpleado,
                row("empleado").ToString(),
                row("numero").ToString(),
                row("sucursal").ToString(),
                row("tipo_pago").ToString(),
                ValorEntero(row("dias_trabajados")),
                ValorEntero(row("faltas")),
                ValorEntero(row("justificadas")),
                ValorEntero(row("retardos")),
                ValorDecimal(row("sueldo_base")),
                percepciones,
                deducciones,
                ValorDecimal(row("neto")),
                ValorDecimal(row("bonos")),
                otrasDeducciones,
                ValorDecimal(row("prestamos")),
                saldoPendiente
            })
        Next
        Return dt
    End Function

    ''' <summary>
    ''' The column order here is the positional contract that both the Rows.Add call and the print
    ''' code's column names depend on.
    ''' </summary>
    Private Function CrearTablaVistaEmpleados() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id_empleado", GetType(Integer))
        dt.Columns.Add("empleado", GetType(String))
        dt.Columns.Add("numero", GetType(String))
        dt.Columns.Add("sucursal", GetType(String))
        dt.Columns.Add("tipo_pago", GetType(String))
        dt.Columns.Add("dias_trabajados", GetType(Integer))
        dt.Columns.Add("faltas", GetType(Integer))
        dt.Columns.Add("justificadas", GetType(Integer))
        dt.Columns.Add("retardos", GetType(Integer))
        dt.Columns.Add("sueldo_base", GetType(Decimal))
        dt.Columns.Add("percepciones", GetType(Decimal))
        dt.Columns.Add("deduccion_total", GetType(Decimal))
        dt.Columns.Add("neto", GetType(Decimal))
        dt.Columns.Add("bonos", GetType(Decimal))
        dt.Columns.Add("otras_deducciones", GetType(Decimal))
        dt.Columns.Add("prestamos", GetType(Decimal))
        dt.Columns.Add("saldo_prestamos", GetType(Decimal))
        Return dt
    End Function

    ''' <summary>
    ''' Returns the sum of saldo_pendiente per id_empleado_real for ACTIVO loans with a positive
    ''' balance, one entry per employee because of the GROUP BY. Any exception is swallowed and
    ''' whatever was read before it is returned, possibly an empty dictionary, so balances then show
    ''' as 0.
    ''' </summary>
    Private Function SaldosPrestamos() As Dictionary(Of Integer, Decimal)
        Dim saldos As New Dictionary(Of Integer, Decimal)
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                Using cmd As New MySqlCommand("SELECT id_empleado_real, SUM(saldo_pendiente) FROM prestamos_empleados WHERE estado='ACTIVO' AND saldo_pendiente > 0 GROUP BY id_empleado_real", cn)
                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            saldos(ValorEntero(dr(0))) = ValorDecimal(dr(1))
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return saldos
    End Function

    ''' <summary>
    ''' Runs on every selection change and builds all three tables from scratch, replacing the
    ''' previous data sources rather than updating them.
    ''' </summary>
    Private Sub CargarDetalleSeleccionado() Handles dgvEmpleados.SelectionChanged
        ' Covers an empty grid, a form whose binding has not produced a current row yet, and a
        ' null id cell.
        If dgvEmpleados.CurrentRow Is Nothing OrElse dgvEmpleados.CurrentRow.Cells("id_empleado").Value Is Nothing Then Exit Sub
        Dim idEmpleado As Integer = ValorEntero(dgvEmpleados.CurrentRow.Cells("id_empleado").Value)

        Dim dtPerc As DataTable = CrearTablaConceptos()
        Dim dtDed As DataTable = CrearTablaConceptos()
        Dim dtAsist As DataTable = CrearTablaAsistencia()

        ' Base salary is always the first earnings row and comes from the bound grid cell, not
        ' from the detail table.
        dtPerc.Rows.Add("Sueldo base", ValorDecimal(dgvEmpleados.CurrentRow.Cells("sueldo_base").Value), "")

        If detalles.ContainsKey(idEmpleado) Then
            For Each row As DataRow In detalles(idEmpleado).Rows
                Dim tipo As String = row("tipo").ToString()
                Dim origen As String = row("origen").ToString()
                Dim concepto As String = row("concepto").ToString()
                Dim importe As Decimal = ValorDecimal(row("importe"))
                Dim observacion As String = row("observacion").ToString()
                ' Concepts with origin ASISTENCIA, PRESTAMO or ADELANTO are left out of these grids.
                ' The attendance grid and the absence, loan and advance deductions are built from
                ' the summary columns instead.
                If origen.Equals("ASISTENCIA", StringComparison.OrdinalIgnoreCase) OrElse
                   origen.Equals("PRESTAMO", StringComparison.OrdinalIgnoreCase) OrElse
                   origen.Equals("ADELANTO", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                ' Rows whose tipo neither EsPercepcion nor EsDeduccion accepts are dropped without
                ' a message.
                If modConceptoNomina.EsPercepcion(tipo) Then
                    dtPerc.Rows.Add(concepto, importe, observacion)
                ElseIf modConceptoNomina.EsDeduccion(tipo) Then
                    dtDed.Rows.Add(concepto, importe, observacion)
                End If
            Next
        End If

        ' The summary amounts only become deduction rows when they are greater than zero, so zero
        ' or negative values stay hidden. Each lookup scans the summary again.
        Dim descuentoFaltas As Decimal = BuscarResumenEmpleado(idEmpleado, "descuento_faltas")
        If descuentoFaltas > 0 Then dtDed.Rows.Add("Descuento por faltas", descuentoFaltas, "")
        Dim prestamos As Decimal = BuscarResumenEmpleado(idEmpleado, "prestamos")
        If prestamos > 0 Then dtDed.Rows.Add("Prestamos", prestamos, "")
        Dim adelantos As Decimal = BuscarResumenEmpleado(idEmpleado, "adelantos")
        If adelantos > 0 Then dtDed.Rows.Add("Adelantos", adelantos, "")

        ' Counts come from the selected grid row, and only Faltas carries an amount, equal to the
        ' absence discount shown among the deductions.
        dtAsist.Rows.Add("Dias trabajados", ValorEntero(dgvEmpleados.CurrentRow.Cells("dias_trabajados").Value), 0D, "")
        dtAsist.Rows.Add("Faltas", ValorEntero(dgvEmpleados.CurrentRow.Cells("faltas").Value), descuentoFaltas, "")
        dtAsist.Rows.Add("Justificadas", ValorEntero(dgvEmpleados.CurrentRow.Cells("justificadas").Value), 0D, "")
        dtAsist.Rows.Add("Retardos", ValorEntero(dgvEmpleados.CurrentRow.Cells("retardos").Value), 0D, "")

        dgvPercepciones.DataSource = dtPerc
        dgvDeducciones.DataSource = dtDed
        dgvAsistencia.DataSource = dtAsist
    End Sub

    Private Function CrearTablaConceptos() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("concepto", GetType(String))
        dt.Columns.Add("importe", GetType(Decimal))
        dt.Columns.Add("observacion", GetType(String))
        Return dt
    End Function

    Private Function CrearTablaAsistencia() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("concepto", GetType(String))
        dt.Columns.Add("valor", GetType(Integer))
        dt.Columns.Add("importe", GetType(Decimal))
        dt.Columns.Add("observacion", GetType(String))
        Return dt
    End Function

    ''' <summary>
    ''' Linear scan that returns the first row whose id matches; an id not found in the summary
    ''' yields 0.
    ''' </summary>
    Private Function BuscarResumenEmpleado(idEmpleado As Integer, columna As String) As Decimal
        For Each row As DataRow In resumen.Rows
            If ValorEntero(row("id_empleado")) = idEmpleado Then Return ValorDecimal(row(columna))
        Next
        Return 0D
    End Function

    ''' <summary>
    ''' Each value passes through ValorDecimal, so DBNull or unparsable cells count as 0 instead of
    ''' throwing.
    ''' </summary>
    Private Function Sumar(dt As DataTable, columna As String) As Decimal
        Dim total As Decimal = 0D
        For Each row As DataRow In dt.Rows
            total += ValorDecimal(row(columna))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Both preview and print call this first, so the printout reflects the current summary and a
    ''' fresh loan query. PaperSize is in hundredths of an inch, so 850 by 1100 is 8.5 by 11 inches,
    ''' and margins of 45 are 0.45 inch.
    ''' </summary>
    Private Sub PrepararDocumentoImpresion()
        printRows = CrearVistaEmpleadosDesdeResumen()
        printRowIndex = 0
        printDoc.DefaultPageSettings.Landscape = True
        printDoc.DefaultPageSettings.PaperSize = New Drawing.Printing.PaperSize("Carta", 850, 1100)
        printDoc.DefaultPageSettings.Margins = New Drawing.Printing.Margins(45, 45, 45, 45)
        printDoc.DocumentName = "Resumen prenomina " & sucursalTexto & " " & periodoTexto
    End Sub

    ''' <summary>
    ''' The cursor must go back to 0 at the start of every print run. Rendering the preview and then
    ''' printing from it runs the document twice, and without this reset the second run would start
    ''' after the last row.
    ''' </summary>
    Private Sub printDoc_BeginPrint(sender As Object, e As Drawing.Printing.PrintEventArgs) Handles printDoc.BeginPrint
        printRowIndex = 0
        printDoc.DefaultPageSettings.Landscape = True
    End Sub

    ''' <summary>
    ''' Applied for every page, so each page stays landscape Carta with these margins even if a
    ''' dialog changed the default page settings.
    ''' </summary>
    Private Sub printDoc_QueryPageSettings(sender As Object, e As Drawing.Printing.QueryPageSettingsEventArgs) Handles printDoc.QueryPageSettings
        e.PageSettings.Landscape = True
        e.PageSettings.PaperSize = New Drawing.Printing.PaperSize("Carta", 850, 1100)
        e.PageSettings.Margins = New Drawing.Printing.Margins(45, 45, 45, 45)
    End Sub

    Private Sub btnVistaImpresion_Click(sender As Object, e As EventArgs) Handles btnVistaImpresion.Click
        MostrarVistaImpresion(Me)
    End Sub

    ''' <summary>
    ''' Public so the preview can also be opened with another owner window. Any failure while
    ''' preparing or showing it is reported in a message box instead of propagating.
    ''' </summary>
    Public Sub MostrarVistaImpresion(owner As IWin32Window)
        Try
            PrepararDocumentoImpresion()
            Using preview As New PrintPreviewDialog()
                preview.Document = printDoc
                preview.Text = "Vista previa de resumen"
                preview.Width = 1100
                preview.Height = 800
                preview.ShowDialog(owner)
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo mostrar la vista previa: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Print runs only when the user confirms the print dialog; its errors are shown in a message
    ''' box.
    ''' </summary>
    Private Sub btnImprimirResumen_Click(sender As Object, e As EventArgs) Handles btnImprimirResumen.Click
        Try
            PrepararDocumentoImpresion()
            Using dlg As New PrintDialog()
                dlg.Document = printDoc
                dlg.UseEXDialog = True
                If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    printDoc.Print()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo imprimir el resumen: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Every page redraws the report header, the two summary lines and the column headers, then
    ''' draws rows from printRowIndex until the next 18-unit row would pass the bottom margin. The
    ''' totals line is drawn only on the page where the last row fits.
    ''' </summary>
    Private Sub printDoc_PrintPage(sender As Object, e As Drawing.Printing.PrintPageEventArgs) Handles printDoc.PrintPage
        Dim g As Drawing.Graphics = e.Graphics
        Dim bounds As Drawing.Rectangle = e.MarginBounds
        Dim y As Integer = bounds.Top
        Using fuenteTitulo As New Drawing.Font("Arial", 8, Drawing.FontStyle.Bold)
            Using fuenteCabecera As New Drawing.Font("Arial", 7, Drawing.FontStyle.Regular)
                Using fuenteFila As New Drawing.Font("Arial", 7, Drawing.FontStyle.Bold)
                    Using brushCabecera As New Drawing.SolidBrush(Drawing.Color.FromArgb(226, 238, 247))
                        Using brushTexto As New Drawing.SolidBrush(Drawing.Color.Black)
                            Using pen As New Drawing.Pen(Drawing.Color.Black)
                                ' The value DibujarEncabezado returns is used as the starting y
                                ' for the text below the header.
                                y = CInt(ReporteEncabezado.DibujarEncabezado(g, bounds, "RESUMEN DE PRENOMINA"))
                                g.DrawString("Sucursal: " & sucursalTexto & "    Periodo: " & periodoTexto, fuenteTitulo, brushTexto, bounds.Left, y)
                                y += 16
                                g.DrawString("Empleados: " & printRows.Rows.Count & "    Percepciones: " & Sumar(printRows, "percepciones").ToString("C2") & "    Deducciones: " & Sumar(printRows, "deduccion_total").ToString("C2") & "    Neto: " & Sumar(printRows, "neto").ToString("C2"), fuenteTitulo, brushTexto, bounds.Left, y)
                                y += 24
                                Dim anchos As Integer() = CalcularAnchosResumen(bounds.Width - 4)
                                ' These 15 headers pair one-to-one with the 15 widths and with the
                                ' 15 values of each row. Indices 8 and up are the money columns
                                ' that DibujarFilaResumen right-aligns.
                                Dim cabeceras As String() = New String() {"Numero", "Empleado", "Sucursal", "Tipo", "Dias", "Falt", "Just", "Ret", "Sueldo", "Bonos", "Perc.", "Deduc.", "Prest.", "Saldo", "Neto"}
                                DibujarFilaResumen(g, bounds.Left, y, anchos, cabeceras, fuenteFila, brushCabecera, pen)
                                y += 18
                                While printRowIndex < printRows.Rows.Count
                                    ' Example in landscape with 45 margins: the bottom margin sits
                                    ' at 805, so a row starting at y 790 ends at 808 and goes to
                                    ' the next page. HasMorePages then asks for another PrintPage
                                    ' call, which resumes at the same printRowIndex.
                                    If y + 18 > bounds.Bottom Then
                                        e.HasMorePages = True
                                        Exit Sub
                                    End If
                                    Dim row As DataRow = printRows.Rows(printRowIndex)
                                    ' The Deduc. column prints otras_deducciones (absences,
                                    ' deductions and advances), and loans get their own Prest.
                                    ' column; deduccion_total is never printed per row.
                                    Dim valores As String() = New String() {
                                        row("numero").ToString(),
                                        row("empleado").ToString(),
                                        row("sucursal").ToString(),
                                        TipoCorto(row("tipo_pago").ToString()),
                                        row("dias_trabajados").ToString(),
                                        row("faltas").ToString(),
                                        row("justificadas").ToString(),
                                        row("retardos").ToString(),
                                        ValorDecimal(row("sueldo_base")).ToString("C2"),
                                        ValorDecimal(row("bonos")).ToString("C2"),
                                        ValorDecimal(row("percepciones")).ToString("C2"),
                                        ValorDecimal(row("otras_deducciones")).ToString("C2"),
                                        ValorDecimal(row("prestamos")).ToString("C2"),
                                        ValorDecimal(row("saldo_prestamos")).ToString("C2"),
                                        ValorDecimal(row("neto")).ToString("C2")
                                    }
                                    ' Data rows use the regular font on white, while the header
                                    ' row above uses the bold font on the tinted brush.
                                    DibujarFilaResumen(g, bounds.Left, y, anchos, valores, fuenteCabecera, Drawing.Brushes.White, pen)
                                    y += 18
                                    printRowIndex += 1
                                End While

                                ' All totals share one y and go under their matching column
                                ' indices, right-aligned within that column's width minus 3.
                                y += 12
                                g.DrawString("Totales", fuenteFila, brushTexto, bounds.Left, y)
                                DibujarTotalResumen(g, bounds.Left, y, anchos, 8, Sumar(printRows, "sueldo_base").ToString("C2"), fuenteFila)
                                DibujarTotalResumen(g, bounds.Left, y, anchos, 9, Sumar(printRows, "bonos").ToString("C2"), fuenteFila)
                                DibujarTotalResumen(g, bounds.Left, y, anchos, 10, Sumar(printRows, "percepciones").ToString("C2"), fuenteFila)
                                DibujarTotalResumen(g, bounds.Left, y, anchos, 11, Sumar(printRows, "otras_deducciones").ToString("C2"), fuenteFila)
                                DibujarTotalResumen(g, bounds.Left, y, anchos, 12, Sumar(printRows, "prestamos").ToString("C2"), fuenteFila)
                                DibujarTotalResumen(g, bounds.Left, y, anchos, 13, Sumar(printRows, "saldo_prestamos").ToString("C2"), fuenteFila)
                                DibujarTotalResumen(g, bounds.Left, y, anchos, 14, Sumar(printRows, "neto").ToString("C2"), fuenteFila)
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
        ' Reached only after every row has been drawn, which ends the document.
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Keeps the first three characters, so "MENSUAL" prints as "MEN"; shorter strings are returned
    ''' unchanged.
    ''' </summary>
    Private Function TipoCorto(tipo As String) As String
        If tipo.Length <= 3 Then Return tipo
        Return tipo.Substring(0, 3)
    End Function

    ''' <summary>
    ''' The base widths sum to 902. On landscape Carta with 45 margins the space is 1010 minus 4, so
    ''' the widths are used as they are. When space is short, each column but the last is scaled
    ''' down by the same factor, floored, and held at least 32; for example, 800 available gives a
    ''' factor of about 0.887, so 170 becomes 150 and 34 becomes 30, then 32. The last column takes
    ''' what is left, but at least 55, so the minimums can make the total exceed the space.
    ''' </summary>
    Private Function CalcularAnchosResumen(anchoDisponible As Integer) As Integer()
        Dim anchos As Integer() = New Integer() {50, 170, 58, 34, 34, 34, 34, 34, 66, 62, 68, 62, 62, 66, 68}
        Dim total As Integer = 0
        For Each item As Integer In anchos
            total += item
        Next
        If total <= anchoDisponible Then Return anchos
        Dim factor As Decimal = CDec(anchoDisponible) / CDec(total)
        Dim ajustados As Integer() = New Integer(anchos.Length - 1) {}
        Dim acumulado As Integer = 0
        For i As Integer = 0 To anchos.Length - 2
            ajustados(i) = Math.Max(32, CInt(Math.Floor(CDec(anchos(i)) * factor)))
            acumulado += ajustados(i)
        Next
        ajustados(anchos.Length - 1) = Math.Max(55, anchoDisponible - acumulado)
        Return ajustados
    End Function

    ''' <summary>
    ''' The column's x is the sum of the widths before it, so it matches where DibujarFilaResumen
    ''' placed that cell.
    ''' </summary>
    Private Sub DibujarTotalResumen(g As Drawing.Graphics, x As Integer, y As Integer, anchos As Integer(), indiceColumna As Integer, texto As String, fuente As Drawing.Font)
        Dim xDestino As Integer = x
        For i As Integer = 0 To indiceColumna - 1
            xDestino += anchos(i)
        Next
        Dim rect As New Drawing.RectangleF(xDestino, y, anchos(indiceColumna) - 3, 14)
        Using sf As New Drawing.StringFormat()
            sf.Alignment = Drawing.StringAlignment.Far
            g.DrawString(texto, fuente, Drawing.Brushes.Black, rect, sf)
        End Using
    End Sub

    ''' <summary>
    ''' Each cell is an 18-unit-high rectangle filled and outlined, and the text is kept on one line
    ''' with an ellipsis when it does not fit.
    ''' </summary>
    Private Sub DibujarFilaResumen(g As Drawing.Graphics, x As Integer, y As Integer, anchos As Integer(), valores As String(), fuente As Drawing.Font, fondo As Drawing.Brush, pluma As Drawing.Pen)
        Dim xPos As Integer = x
        For i As Integer = 0 To valores.Length - 1
            Dim rect As New Drawing.Rectangle(xPos, y, anchos(i), 18)
            g.FillRectangle(fondo, rect)
            g.DrawRectangle(pluma, rect)
            Dim texto As String = valores(i)
            Dim sf As New Drawing.StringFormat() With {
                .LineAlignment = Drawing.StringAlignment.Center,
                .Trimming = Drawing.StringTrimming.EllipsisCharacter,
                .FormatFlags = Drawing.StringFormatFlags.NoWrap
            }
            If i >= 8 Then
                sf.Alignment = Drawing.StringAlignment.Far
            Else
                sf.Alignment = Drawing.StringAlignment.Near
            End If
            g.DrawString(texto, fuente, Drawing.Brushes.Black, rect, sf)
            xPos += anchos(i)
        Next
    End Sub

    ''' <summary>
    ''' The value is turned into text and parsed with NumberStyles.Any, which accepts currency
    ''' symbols, group separators and parentheses. The current culture is tried first, then the
    ''' invariant culture, and anything else, null or DBNull gives 0.
    ''' </summary>
    Private Function ValorDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim resultado As Decimal
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, resultado) Then Return resultado
        If Decimal.TryParse(valor.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, resultado) Then Return resultado
        Return 0D
    End Function

    ''' <summary>
    ''' Uses Integer.TryParse's default style, so text with a decimal part such as "3.5" fails and
    ''' yields 0, as do null and DBNull.
    ''' </summary>
    Private Function ValorEntero(valor As Object) As Integer
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Dim resultado As Integer
        If Integer.TryParse(valor.ToString(), resultado) Then Return resultado
        Return 0
    End Function
End Class
