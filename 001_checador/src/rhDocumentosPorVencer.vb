' Shows HR staff which required employee documents are missing, expired or close to expiring,
' optionally for a single branch. On load the grid and filter boxes are built, the theme is
' applied, the branch list is filled and the report is queried. Cargar is the single path for
' data: it runs one SQL query, narrows the rows by the "Mostrar" choice, binds them, colours the
' rows and fills the summary label. Every change of branch or display mode, and the Refresh
' button, reruns Cargar.
Imports MySql.Data.MySqlClient

Public Class rhDocumentosPorVencer

    Private Sub rhDocumentosPorVencer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Controls are created and added to the form before the theme is applied and before any
        ' data is bound.
        PrepararFormulario()
        TemaVisual.AplicarTema(Me)
        CargarSucursales()
        Cargar()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Documentos por vencer"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1080, 560)
        Me.MinimumSize = New Size(1080, 560)

        lblSucursal.Text = "Sucursal"
        lblSucursal.AutoSize = True
        lblSucursal.Location = New Point(24, 22)

        cboSucursal.Location = New Point(100, 19)
        cboSucursal.Size = New Size(240, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        lblQue.Text = "Mostrar"
        lblQue.AutoSize = True
        lblQue.Location = New Point(370, 22)

        cboQue.Location = New Point(440, 19)
        cboQue.Size = New Size(240, 22)
        cboQue.DropDownStyle = ComboBoxStyle.DropDownList
        cboQue.Items.AddRange(New Object() {
                              "Todo lo que requiere atención",
                              "Solo vencidos",
                              "Solo por vencer",
                              "Solo faltantes"})
        ' Setting the index raises cboQue_SelectedIndexChanged, so Cargar can run here before the
        ' branch list exists; in that case it finds no selected value and queries all branches.
        cboQue.SelectedIndex = 0

        btnRefrescar.Text = "Refrescar"
        btnRefrescar.Location = New Point(700, 17)
        btnRefrescar.Size = New Size(110, 27)

        lblResumen.Location = New Point(830, 22)
        lblResumen.AutoSize = True
        lblResumen.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)

        dgv.Location = New Point(24, 56)
        dgv.Size = New Size(1030, 470)
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
        ' Columns are declared by hand, and each column's name doubles as its DataPropertyName, so
        ' every name must match a column alias in Cargar's SQL.
        dgv.AutoGenerateColumns = False
        dgv.Columns.Clear()
        dgv.Columns.Add("numero_empleado", "Número")
        dgv.Columns.Add("empleado", "Empleado")
        dgv.Columns.Add("sucursal", "Sucursal")
        dgv.Columns.Add("documento", "Documento")
        dgv.Columns.Add("situacion", "Situación")
        dgv.Columns.Add("fecha_vencimiento", "Vence")
        dgv.Columns.Add("dias_texto", "Días")
        For Each col As DataGridViewColumn In dgv.Columns
            col.DataPropertyName = col.Name
        Next
        dgv.Columns("numero_empleado").Width = 80
        dgv.Columns("empleado").Width = 260
        dgv.Columns("sucursal").Width = 150
        dgv.Columns("documento").Width = 250
        dgv.Columns("situacion").Width = 110
        dgv.Columns("fecha_vencimiento").Width = 90
        dgv.Columns("dias_texto").Width = 80

        Me.Controls.AddRange(New Control() {lblSucursal, cboSucursal, lblQue, cboQue, btnRefrescar, lblResumen, dgv})
    End Sub

    Private Sub CargarSucursales()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using da As New MySqlDataAdapter("SELECT id, nombre, orden_importancia FROM sucursales WHERE activo=1 ORDER BY orden_importancia, nombre", cn)
                    Dim tbl As New DataTable()
                    da.Fill(tbl)
                    ' The added "(todas)" row has id 0, which the report query reads as "no branch
                    ' filter"; its orden_importancia is left empty. Inserting it at index 0 makes
                    ' it the default selection.
                    Dim todas As DataRow = tbl.NewRow()
                    todas("id") = 0
                    todas("nombre") = "(todas)"
                    tbl.Rows.InsertAt(todas, 0)
                    cboSucursal.DisplayMember = "nombre"
                    cboSucursal.ValueMember = "id"
                    cboSucursal.DataSource = tbl
                    cboSucursal.SelectedIndex = 0
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las sucursales: " & ex.Message, "Documentos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Carga el reporte desde la base.
    Private Sub Cargar()
        Try
            Dim sucursal As Integer = 0
            ' SelectedValue can be Nothing before the list is bound, or a DataRowView while
            ' binding is under way; both cases fall back to 0, meaning all branches.
            If cboSucursal.SelectedValue IsNot Nothing AndAlso Not TypeOf cboSucursal.SelectedValue Is DataRowView Then
                sucursal = CInt(cboSucursal.SelectedValue)
            End If

            ' Every active employee is paired with every active document type. A missing document
            ' is listed only if the type is mandatory or the employee's position requires it. An
            ' existing one is listed only if the type expires, has a date, and that date falls
            ' within the type's dias_alerta days from today. For example, with dias_alerta 15, a
            ' document due in 5 days shows "Por vencer" with Días "5", and one due yesterday shows
            ' "VENCIDO" with "-1". Each matching requirement or document row yields its own result
            ' row.
            Dim sql As String =
                "SELECT e.numero_empleado, CONCAT(e.nombre,' ',IFNULL(e.apellido,'')) AS empleado, " &
                "IFNULL(s.nombre,'') AS sucursal, t.nombre AS documento, " &
                "CASE " &
                "  WHEN d.id IS NULL THEN 'FALTA' " &
                "  WHEN d.fecha_vencimiento < CURDATE() THEN 'VENCIDO' " &
                "  ELSE 'Por vencer' END AS situacion, " &
                "d.fecha_vencimiento, " &
                "CASE WHEN d.id IS NULL THEN ''      " &
                "ELSE CAST(DATEDIFF(d.fecha_vencimiento, CURDATE()) AS CHAR) END AS dias_texto " &
                "FROM empleadosreal e " &
                "JOIN rh_documento_tipos t ON t.activo = 1 " &
                "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                "LEFT JOIN rh_empleado_documentos d ON d.id_empleado_real = e.id AND d.id_documento_tipo = t.id " &
                "LEFT JOIN rh_puesto_documento_requisito rp ON rp.id_documento_tipo = t.id AND rp.id_puesto = e.id_puesto " &
                "WHERE e.activo = 1 " &
                "  AND (@suc = 0 OR e.id_sucursal = @suc) " &
                "  AND (         " &
                "(d.id IS NULL AND (t.obligatorio = 1 OR rp.id IS NOT NULL))   " &
                "   OR (d.id IS NOT NULL AND t.vence = 1 AND d.fecha_vencimiento IS NOT NULL " &
                "         AND d.fecha_vencimiento <= DATE_ADD(CURDATE(), INTERVAL t.dias_alerta DAY))       " &
                ") " &
                "ORDER BY (d.id IS NOT NULL AND d.fecha_vencimiento < CURDATE()) DESC, d.fecha_vencimiento, e.nombre"

            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using da As New MySqlDataAdapter(sql, cn)
                    da.SelectCommand.Parameters.AddWithValue("@suc", sucursal)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' Only the grid receives the filtered table. The summary is built from the
                    ' full result, so its counts ignore the "Mostrar" choice.
                    dgv.DataSource = FiltrarPorSeleccion(dt)
                    ' Binding recreates the grid rows, so the colours must be applied again after
                    ' every load.
                    Pintar()
                    ActualizarResumen(dt)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar el reporte: " & ex.Message, "Documentos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function FiltrarPorSeleccion(dt As DataTable) As DataTable
        ' The mode is read from the visible item text, so renaming an item in PrepararFormulario
        ' changes which rows are kept. "Solo vencidos" matches "vencidos" and "Solo por vencer"
        ' matches "por vencer"; any other text falls through to FALTA.
        Dim modo As String = cboQue.Text
        If modo.StartsWith("Todo") Then
            Return dt
        End If
        Dim buscado As String
        If modo.Contains("vencidos") Then
            buscado = "VENCIDO"
        ElseIf modo.Contains("por vencer") Then
            buscado = "Por vencer"
        Else
            buscado = "FALTA"
        End If
        ' Clone copies only the schema, so the result starts empty and receives copies of the
        ' matching rows.
        Dim resultado As DataTable = dt.Clone()
        For Each r As DataRow In dt.Rows
            If r("situacion").ToString() = buscado Then resultado.ImportRow(r)
        Next
        Return resultado
    End Function

    ' Pinta los renglones según la situación.
    Private Sub Pintar()
        For Each row As DataGridViewRow In dgv.Rows
            Dim situacion As String = (If(row.Cells("situacion").Value, "")).ToString()
            ' Missing and expired documents share the red style. Upcoming ones only get a yellow
            ' background and keep the default text colour.
            If situacion = "FALTA" OrElse situacion = "VENCIDO" Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 220, 220)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(150, 30, 20)
            ElseIf situacion = "Por vencer" Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 205)
            End If
        Next
    End Sub

    ' Cuenta lo que requiere atención para mostrar un resumen claro.
    Private Sub ActualizarResumen(dt As DataTable)
        Dim faltan As Integer = 0
        Dim vencidos As Integer = 0
        Dim porVencer As Integer = 0
        For Each r As DataRow In dt.Rows
            Dim situacion As String = r("situacion").ToString()
            If situacion = "FALTA" Then
                faltan += 1
            ElseIf situacion = "VENCIDO" Then
                vencidos += 1
            Else
                porVencer += 1
            End If
        Next
        ' An empty result means nothing needs attention, so the label shows a green message
        ' instead of zero counts.
        If dt.Rows.Count = 0 Then
            lblResumen.Text = "Nada que atender"
            lblResumen.ForeColor = Color.FromArgb(30, 120, 30)
        Else
            lblResumen.Text = "Faltan " & faltan & "   |   Vencidos " & vencidos & "   |   Por vencer " & porVencer
            lblResumen.ForeColor = Color.FromArgb(160, 40, 20)
        End If
    End Sub

    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        Cargar()
    End Sub

    Private Sub cboQue_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboQue.SelectedIndexChanged
        Cargar()
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        Cargar()
    End Sub

End Class
