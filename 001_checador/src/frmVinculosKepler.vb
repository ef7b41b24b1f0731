' Shows a two-grid window for linking Kepler cashiers to checador employees and report results to
' payroll concepts. Cargar reads the saved links and employees from MySQL, asks Kepler for its
' cashiers, and merges in cashiers that are saved but not returned by Kepler. Employee and concept
' choices happen in search dialogs opened by double-click or F9. Every change goes through
' Guardar, which writes over a fresh connection and then calls Cargar again to redraw both grids.
' Cashier name proposals stay in memory until the button accepts them, but concept proposals are
' saved while loading.
Imports System.ComponentModel

Public Class frmVinculosKepler

    ''' <summary>
    ''' Every employee, active or not, as id, nombre_completo and activo; filled by Cargar and read
    ''' by NombreEmpleado, so linked inactive employees can still be shown by name.
    ''' </summary>
    Private empleados As DataTable
    ' Cajero → id de empleado propuesto por su nombre
    Private ReadOnly propuestas As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The layout is built in code here. KeyPreview lets the form's KeyDown handler see F9 before
    ''' the focused grid does, and Cargar runs last so it fills controls that are already placed and
    ''' themed.
    ''' </summary>
    Private Sub frmVinculosKepler_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Vínculos con Kepler"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(760, 620)
        MinimumSize = New Size(640, 520)
        KeyPreview = True

        ' --- cajeros ↔ empleados ---
        lblCajeros.Text = "Cajeros de Kepler → empleado del checador   (doble clic o F9 para elegir)"
        lblCajeros.Location = New Point(12, 12)
        lblCajeros.AutoSize = True
        ArmarGrid(gridCajeros, New Point(12, 36), New Size(736, 300), AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right)
        gridCajeros.Columns.Add("cajero", "Cajero")
        gridCajeros.Columns.Add("nombre", "Nombre en Kepler")
        gridCajeros.Columns.Add("empleado", "Empleado")
        gridCajeros.Columns("cajero").FillWeight = 50
        gridCajeros.Columns("empleado").FillWeight = 140

        lblConteo.Location = New Point(12, 344)
        lblConteo.AutoSize = True
        btnSugeridos.Location = New Point(420, 340)
        btnSugeridos.Size = New Size(190, 28)
        btnSugeridos.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnQuitarCajero.Text = "Quitar vínculo"
        btnQuitarCajero.Location = New Point(618, 340)
        btnQuitarCajero.Size = New Size(130, 28)
        btnQuitarCajero.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        ' --- resultados del informe ↔ conceptos ---
        lblConceptos.Text = "Resultados del informe → concepto de nómina   (doble clic o F9 para elegir)"
        lblConceptos.Location = New Point(12, 384)
        lblConceptos.AutoSize = True
        ArmarGrid(gridConceptos, New Point(12, 408), New Size(736, 164), AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right)
        gridConceptos.Columns.Add("resultado", "Resultado del informe")
        gridConceptos.Columns.Add("concepto", "Concepto de nómina")
        btnQuitarConcepto.Text = "Quitar vínculo"
        btnQuitarConcepto.Location = New Point(618, 580)
        btnQuitarConcepto.Size = New Size(130, 28)
        btnQuitarConcepto.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right

        Me.Controls.AddRange({lblCajeros, gridCajeros, lblConteo, btnSugeridos, btnQuitarCajero,
                              lblConceptos, gridConceptos, btnQuitarConcepto})
        TemaVisual.AplicarTema(Me)
        Cargar()
    End Sub

    ''' <summary>
    ''' Makes the grid read-only with one whole row selected at a time, so links change only through
    ''' the dialogs and buttons, never by typing in cells.
    ''' </summary>
    Private Sub ArmarGrid(g As DataGridView, p As Point, s As Size, ancla As AnchorStyles)
        g.Location = p
        g.Size = s
        g.Anchor = ancla
        g.ReadOnly = True
        g.AllowUserToAddRows = False
        g.AllowUserToDeleteRows = False
        g.MultiSelect = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    End Sub

    ''' <summary>Los cajeros que Kepler trae más los que ya están guardados en kepler_cajeros,
    ''' se hayan visto o no en Kepler — así un vínculo puesto a mano no desaparece.</summary>
    Private Sub Cargar()
        ' The database is read first over a single connection, and Kepler is called only after
        ' that connection is closed.
        Dim vCajeros As Dictionary(Of String, Integer)
        Dim vConceptos As Dictionary(Of String, Integer)
        Dim nombresYa As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Using cn = variables.ObtenerConexion()
            cn.Open()
            ' Runs before any query on the link tables in this block.
            modKepler.AsegurarTablas(cn)
            vCajeros = modKepler.VinculosCajeros(cn)
            vConceptos = modKepler.VinculosConceptos(cn)
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT k_cajero, IFNULL(nombre_kepler,'') FROM kepler_cajeros", cn)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' Keys are case-insensitive, so a repeated cashier code keeps the last
                        ' name read.
                        nombresYa(r.GetString(0)) = r.GetString(1)
                    End While
                End Using
            End Using
            empleados = New DataTable
            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter(
                    "SELECT id, TRIM(CONCAT(IFNULL(nombre,''),' ',IFNULL(apellido,''))) AS nombre_completo," &
                    " IFNULL(activo,1) AS activo FROM empleadosreal ORDER BY nombre_completo", cn)
                da.Fill(empleados)
            End Using
            CargarConceptos(cn, vConceptos)
        End Using

        Dim cajeros As New List(Of (cajero As String, nombre As String))
        Dim avisoKepler As String = ""
        ' The module's loader, not this form's Cargar. If Kepler is unconfigured or throws, the
        ' list keeps only the saved cashiers and the reason is added to the count label.
        Dim k = modKepler.Cargar()
        If k.Configurada Then
            Try
                For Each f As DataRow In modKepler.ListarCajeros(k).Rows
                    cajeros.Add((f("cajero").ToString(), f("nombre").ToString()))
                Next
            Catch ex As Exception
                avisoKepler = " · Kepler no respondió: " & modKepler.DescribirError(ex)
            End Try
        Else
            avisoKepler = " · Kepler sin configurar: sólo se ven los ya ligados"
        End If
        ' Adds saved cashiers that Kepler did not return, comparing codes without case, so "c01"
        ' from Kepler and "C01" in the table make one row.
        For Each par In nombresYa
            If Not cajeros.Any(Function(x) String.Equals(x.cajero, par.Key, StringComparison.OrdinalIgnoreCase)) Then
                cajeros.Add((par.Key, par.Value))
            End If
        Next

        ' Proposals are drawn only from active employees; if none are active the helper returns an
        ' empty copy of the structure instead of throwing.
        Dim activos = modDataRowsKepler.CopyToDataTableSeguro(empleados.Select("activo = 1"), empleados)
        propuestas.Clear()
        gridCajeros.Rows.Clear()
        Dim ligados = 0
        For Each c In cajeros.OrderBy(Function(x) x.cajero)
            Dim idEmp As Integer
            ' A linked cashier shows the employee's current name. The row's Tag keeps the Kepler
            ' name so later saves can send it without reading the cell.
            If vCajeros.TryGetValue(c.cajero, idEmp) Then
                ligados += 1
                Dim nombreHoy As String = NombreEmpleado(idEmp)
                Dim f = gridCajeros.Rows.Add(c.cajero, c.nombre, nombreHoy)
                gridCajeros.Rows(f).Tag = c.nombre
                Continue For
            End If
            ' Only a positive id counts as a proposal; it is shown in italics with a "(sugerido)"
            ' suffix and is saved only through btnSugeridos.
            Dim prop As Integer = modKepler.ProponerEmpleado(c.nombre, activos, "id", "nombre_completo")
            If prop > 0 Then propuestas(c.cajero) = prop
            Dim nombre As String = If(prop > 0, NombreEmpleado(prop) & "   (sugerido)", "")
            Dim r = gridCajeros.Rows.Add(c.cajero, c.nombre, nombre)
            gridCajeros.Rows(r).Tag = c.nombre
            gridCajeros.Rows(r).Cells("empleado").Style.ForeColor = TemaVisual.TextoSuave
            If prop > 0 Then gridCajeros.Rows(r).Cells("empleado").Style.Font =
                New Font(TemaVisual.FuenteBase, FontStyle.Italic)
        Next
        ' For example, 12 rows with 9 linked and Kepler unconfigured reads "Mostrando: 12 cajeros
        ' · 9 ligados · Kepler sin configurar: …".
        lblConteo.Text = $"Mostrando: {gridCajeros.Rows.Count} cajeros · {ligados} ligados{avisoKepler}"
        btnSugeridos.Text = $"Aceptar sugeridos ({propuestas.Count})"
        btnSugeridos.Enabled = propuestas.Count > 0
    End Sub

    ''' <summary>
    ''' Adds one row per entry in modKepler.Resultados and stores the entry in the row's Tag for
    ''' ElegirConcepto and the remove button.
    ''' </summary>
    Private Sub CargarConceptos(cn As MySql.Data.MySqlClient.MySqlConnection, vConceptos As Dictionary(Of String, Integer))
        gridConceptos.Rows.Clear()
        For Each r In modKepler.Resultados
            Dim idConc As Integer
            Dim nombre As String = "(no se envía a la nómina)"
            Dim sugerido As Boolean = False
            If vConceptos.TryGetValue(r.Clave, idConc) Then
                nombre = NombreConcepto(cn, idConc)
            Else
                ' No hay vínculo: ver si el concepto se llama como el resultado.
                idConc = modKepler.ProponerConcepto(r, modKepler.ConceptosElegibles(cn, r.TipoConcepto))
                ' A name match is written to the database right away, so it is no longer a
                ' suggestion on the next load.
                If idConc > 0 Then
                    modKepler.GuardarVinculoConcepto(cn, r.Clave, idConc)
                    nombre = NombreConcepto(cn, idConc) & "   (propuesto por su nombre)"
                    sugerido = True
                End If
            End If
            Dim f = gridConceptos.Rows.Add(r.Titulo, nombre)
            gridConceptos.Rows(f).Tag = r
            ' Grey text only when the id is 0, meaning no link and no proposal.
            If idConc = 0 Then gridConceptos.Rows(f).Cells("concepto").Style.ForeColor = TemaVisual.TextoSuave
            If sugerido Then gridConceptos.Rows(f).Cells("concepto").Style.Font =
                New Font(TemaVisual.FuenteBase, FontStyle.Italic)
        Next
    End Sub

    Private Function NombreEmpleado(idEmp As Integer) As String
        ' Searches the full table, so a link to an inactive employee is still found and gets the
        ' "(dado de baja)" suffix.
        Dim f = empleados.Select("id = " & idEmp)
        If f.Length = 0 Then Return $"(empleado {idEmp} ya no existe)"
        ' activo is already turned from NULL to 1 by the query, so only an explicit non-1 value
        ' counts as inactive.
        Return f(0)("nombre_completo").ToString() &
            If(Convert.ToInt32(f(0)("activo")) = 1, "", "   (dado de baja)")
    End Function

    Private Function NombreConcepto(cn As MySql.Data.MySqlClient.MySqlConnection, idC As Integer) As String
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "SELECT CONCAT(nombre, ' (', tipo, ')') FROM conceptos_nomina WHERE id=@id", cn)
            cmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int32).Value = idC
            Dim r = cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no row has that id, so a link to a deleted concept
            ' still shows a placeholder.
            Return If(r Is Nothing, $"(concepto {idC} ya no existe)", r.ToString())
        End Using
    End Function

    Private Sub ElegirEmpleado()
        If gridCajeros.CurrentRow Is Nothing Then Exit Sub
        Dim cajero As String = gridCajeros.CurrentRow.Cells("cajero").Value.ToString()
        ' Kepler name saved in the row's Tag by Cargar; a missing Tag becomes an empty string.
        Dim nombre As String = If(gridCajeros.CurrentRow.Tag, "").ToString()
        ' se busca por la primera palabra del nombre de Kepler
        Using frm As New BuscarEmpleadoForm(If(modKepler.Palabras(nombre).FirstOrDefault(), ""), 0)
            ' Cancelling, or a non-positive id, leaves the link unchanged.
            If frm.ShowDialog(Me) <> DialogResult.OK OrElse frm.SelectedId <= 0 Then Exit Sub
            Guardar(Sub(cn) modKepler.GuardarVinculoCajero(cn, cajero, nombre, frm.SelectedId))
        End Using
    End Sub

    Private Sub ElegirConcepto()
        If gridConceptos.CurrentRow Is Nothing Then Exit Sub
        Dim res = TryCast(gridConceptos.CurrentRow.Tag, modKepler.ResultadoBono)
        If res Is Nothing Then Exit Sub
        Dim conceptos As DataTable
        Using cn = variables.ObtenerConexion()
            cn.Open()
            conceptos = modKepler.ConceptosElegibles(cn, res.TipoConcepto)
        End Using
        ' When the query finds no eligible concepts, a message is shown and the picker does not
        ' open.
        If conceptos.Rows.Count = 0 Then
            MessageBox.Show(
                $"No hay conceptos de tipo {res.TipoConcepto} activos y editables en prenómina.",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Only these three columns are passed to the picker, with id as the returned value and
        ' nombre as the searched text.
        Dim lista As DataTable = conceptos.DefaultView.ToTable(False, "id", "nombre", "tipo_calculo")
        Using frm As New BuscarEnListaForm($"Concepto para: {res.Titulo}", lista, "id", "nombre")
            If frm.ShowDialog(Me) <> DialogResult.OK OrElse frm.SelectedId <= 0 Then Exit Sub
            Guardar(Sub(cn) modKepler.GuardarVinculoConcepto(cn, res.Clave, frm.SelectedId))
        End Using
    End Sub

    Private Sub Guardar(accion As Action(Of MySql.Data.MySqlClient.MySqlConnection))
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                accion(cn)
            End Using
            ' Cargar clears the grid, so the cashier row index is kept first and reselected if it
            ' still exists; a saved index 7 with only 5 rows after reloading leaves the default
            ' selection.
            Dim fila As Integer = If(gridCajeros.CurrentRow Is Nothing, 0, gridCajeros.CurrentRow.Index)
            Cargar()
            If fila < gridCajeros.Rows.Count Then gridCajeros.CurrentCell = gridCajeros.Rows(fila).Cells(0)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el vínculo: " & ex.Message,
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub gridCajeros_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles gridCajeros.CellDoubleClick
        If e.RowIndex >= 0 Then ElegirEmpleado()
    End Sub

    Private Sub gridConceptos_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles gridConceptos.CellDoubleClick
        If e.RowIndex >= 0 Then ElegirConcepto()
    End Sub

    Private Sub frmVinculosKepler_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.F9 Then
            e.SuppressKeyPress = True
            ' Only a focused concept grid opens the concept picker; any other focus, the buttons
            ' included, opens the employee picker.
            If gridConceptos.Focused Then ElegirConcepto() Else ElegirEmpleado()
        End If
    End Sub

    Private Sub btnSugeridos_Click(sender As Object, e As EventArgs) Handles btnSugeridos.Click
        ' Maps each cashier code in the grid to its Kepler name from the row Tag, without case, so
        ' proposals are saved with the same name shown on screen.
        Dim nombres As Dictionary(Of String, String) =
            gridCajeros.Rows.Cast(Of DataGridViewRow)().ToDictionary(
                Function(r) r.Cells("cajero").Value.ToString(),
                Function(r) If(r.Tag, "").ToString(),
                StringComparer.OrdinalIgnoreCase)
        Guardar(Sub(cn)
                    ' All proposals are written over one connection; a throw partway through
                    ' leaves the earlier ones written and skips the reload.
                    For Each par In propuestas
                        modKepler.GuardarVinculoCajero(cn, par.Key,
                            If(nombres.ContainsKey(par.Key), nombres(par.Key), ""), par.Value)
                    Next
                End Sub)
    End Sub

    Private Sub btnQuitarCajero_Click(sender As Object, e As EventArgs) Handles btnQuitarCajero.Click
        If gridCajeros.CurrentRow Is Nothing Then Exit Sub
        Dim cajero As String = gridCajeros.CurrentRow.Cells("cajero").Value.ToString()
        ' An empty name and employee id 0 are what this form sends to remove the link; Cargar then
        ' shows the cashier unlinked or with a fresh proposal.
        Guardar(Sub(cn) modKepler.GuardarVinculoCajero(cn, cajero, "", 0))
    End Sub

    Private Sub btnQuitarConcepto_Click(sender As Object, e As EventArgs) Handles btnQuitarConcepto.Click
        ' The null-conditional gives Nothing when no row is current, which ends the handler in the
        ' next check.
        Dim res = TryCast(gridConceptos.CurrentRow?.Tag, modKepler.ResultadoBono)
        If res Is Nothing Then Exit Sub
        Guardar(Sub(cn) modKepler.GuardarVinculoConcepto(cn, res.Clave, 0))
    End Sub

End Class
