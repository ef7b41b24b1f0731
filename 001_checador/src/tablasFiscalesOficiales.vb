' Windows form that lists the stored tax tables, one row per table and start date. A dropdown
' filters by table, one button pulls new tables from the portal, and others print the grid or
' export it to CSV. Recargar loads rows from modTablasFiscalesPortal.Vigencias into todas and
' rebuilds the dropdown, and Filtrar copies the matching rows into a fresh grid source. The
' constructor only creates the controls; Load positions them, adds them to the form and then loads
' the data.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Partial Public Class tablasFiscalesOficiales
    Inherits Form

    ''' <summary>
    ''' Unfiltered result of the last Vigencias call; Filtrar reads it, and only Recargar replaces
    ''' it.
    ''' </summary>
    Private todas As DataTable

    Public Sub New()
        cboTabla = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        btnActualizar = New Button() With {.Text = "Actualizar tablas"}
        btnImprimir = New Button() With {.Text = "Imprimir"}
        btnExcel = New Button() With {.Text = "Excel"}
        lblConteo = New Label() With {.AutoSize = True}
        lblEstado = New Label()
        dgv = New DataGridView()
    End Sub

    Private Sub tablasFiscalesOficiales_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Tablas fiscales oficiales"
        Me.ClientSize = New Size(900, 560)
        Me.MinimumSize = New Size(640, 400)
        Me.StartPosition = FormStartPosition.CenterScreen

        Me.Controls.Add(New Label() With {.Text = "Tabla:", .Left = 20, .Top = 20, .AutoSize = True})
        cboTabla.SetBounds(70, 17, 200, 24)
        btnActualizar.SetBounds(290, 14, 150, 30)
        btnImprimir.SetBounds(450, 14, 90, 30)
        btnExcel.SetBounds(550, 14, 90, 30)
        lblEstado.SetBounds(20, 52, 850, 20)
        lblConteo.Location = New Point(20, 76)
        Me.Controls.AddRange(New Control() {cboTabla, btnActualizar, btnImprimir, btnExcel, lblEstado, lblConteo})

        dgv.SetBounds(20, 100, 860, 450)
        ' Anchoring on all four sides lets the grid grow with the window while the row of controls
        ' above stays fixed.
        dgv.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgv.ReadOnly = True
        dgv.AllowUserToAddRows = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(dgv)
        TemaVisual.EstilarGrid(dgv)

        Recargar()
    End Sub

    ' ---------- consulta ----------
    Private Sub Recargar()
        todas = modTablasFiscalesPortal.Vigencias()
        ' Keeps the current choice so it survives the rebuild; on first load nothing is selected
        ' yet, so Todas is used.
        Dim tablaElegida = If(cboTabla.SelectedItem Is Nothing, "Todas", cboTabla.SelectedItem.ToString())
        ' Detaching the handler stops the clearing and reselecting below from running Filtrar
        ' several times. It is reattached afterwards and Filtrar is called once explicitly.
        RemoveHandler cboTabla.SelectedIndexChanged, AddressOf Filtrar
        cboTabla.Items.Clear()
        cboTabla.Items.Add("Todas")
        Dim nombres As New List(Of String)
        ' Collects the distinct table names, then sorts them alphabetically; Todas always stays
        ' first.
        For Each fila As DataRow In todas.Rows
            Dim t = Convert.ToString(fila("tabla"))
            If Not nombres.Contains(t) Then nombres.Add(t)
        Next
        nombres.Sort()
        For Each n In nombres
            cboTabla.Items.Add(n)
        Next
        ' Falls back to Todas when the previously chosen table no longer appears.
        cboTabla.SelectedItem = If(cboTabla.Items.Contains(tablaElegida), tablaElegida, "Todas")
        AddHandler cboTabla.SelectedIndexChanged, AddressOf Filtrar
        Filtrar(Nothing, EventArgs.Empty)
    End Sub

    Private Sub Filtrar(sender As Object, e As EventArgs)
        Dim vista As New DataTable()
        vista.Columns.Add("Tabla")
        vista.Columns.Add("Vigente desde")
        vista.Columns.Add("Detalle")
        Dim elegida = If(cboTabla.SelectedItem Is Nothing, "Todas", cboTabla.SelectedItem.ToString())
        Dim mostradas As Integer = 0
        For Each fila As DataRow In todas.Rows
            If elegida = "Todas" OrElse Convert.ToString(fila("tabla")) = elegida Then
                ' The date is stored in the view as day/month/year text, so the grid shows the
                ' same format on any regional setting.
                vista.Rows.Add(fila("tabla"), Convert.ToDateTime(fila("vigente_desde")).ToString("dd/MM/yyyy"), fila("detalle"))
                mostradas += 1
            End If
        Next
        dgv.DataSource = vista
        ' Reads, for example, "Mostrando: 3 de un total de: 12" when filtered, and "Mostrando: 12"
        ' for Todas.
        lblConteo.Text = "Mostrando: " & mostradas & If(elegida <> "Todas", " de un total de: " & todas.Rows.Count, "")
    End Sub

    ' ---------- actualizar ----------
    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        Me.Cursor = Cursors.WaitCursor
        ' The button stays disabled while the download runs on the UI thread, and Finally
        ' re-enables it even if Actualizar throws.
        btnActualizar.Enabled = False
        Try
            Dim r = modTablasFiscalesPortal.Actualizar()
            lblEstado.Text = r.Mensaje
            ' Only no_comprobado shows in red; al_dia and nueva show in green.
            lblEstado.ForeColor = If(r.Estado = "no_comprobado", Color.Firebrick, Color.DarkGreen)
            ' The grid is reloaded only when rows were actually added.
            If r.Estado = "nueva" Then Recargar()
        Finally
            btnActualizar.Enabled = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Function Subtitulo() As String
        Return "Tabla: " & If(cboTabla.SelectedItem Is Nothing, "Todas", cboTabla.SelectedItem.ToString())
    End Function

    Private Sub btnImprimir_Click(sender As Object, e As EventArgs) Handles btnImprimir.Click
        ReporteEncabezado.ImprimirDataGridView(dgv, "Tablas fiscales oficiales", False, Subtitulo())
    End Sub

    Private Sub btnExcel_Click(sender As Object, e As EventArgs) Handles btnExcel.Click
        Using sfd As New SaveFileDialog()
            sfd.Filter = "Excel (CSV)|*.csv"
            sfd.FileName = "tablas_fiscales.csv"
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim sb As New StringBuilder()
            ' The first line of the file names the active filter, above the header row.
            sb.AppendLine(Subtitulo())
            Dim cabeceras As New List(Of String)
            For Each col As DataGridViewColumn In dgv.Columns
                cabeceras.Add(""""c & col.HeaderText & """"c)
            Next
            sb.AppendLine(String.Join(",", cabeceras))
            ' Exports the grid's rows, so the file holds only what the current filter shows.
            For Each row As DataGridViewRow In dgv.Rows
                Dim celdas As New List(Of String)
                For Each cell As DataGridViewCell In row.Cells
                    ' Each cell is quoted and any inner quote doubled, so a"b becomes "a""b" and
                    ' commas inside values survive; a null cell becomes an empty string.
                    celdas.Add(""""c & Convert.ToString(cell.Value).Replace("""", """""") & """"c)
                Next
                sb.AppendLine(String.Join(",", celdas))
            Next
            ' UTF8Encoding(True) writes a byte-order mark so spreadsheet programs read accented
            ' characters as UTF-8.
            File.WriteAllText(sfd.FileName, sb.ToString(), New UTF8Encoding(True))
        End Using
    End Sub

End Class
