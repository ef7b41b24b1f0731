' Administration screen for approval requests on employee permits. Preparar builds the filter,
' buttons and read-only grid, then Cargar loads the requests that match the status filter and
' Pintar colors each row by status. The "create missing requests" button inserts a PENDIENTE row
' for each active permit whose type requires authorization. Approve and Reject both go through
' Resolver, which only changes a request that is still PENDIENTE and then reloads the grid.
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

Partial Public Class rhAutorizaciones

    Private Sub rhAutorizaciones_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Preparar runs first so that the controls are built and added to the form before the
        ' theme is applied and the data is loaded.
        Preparar()
        TemaVisual.AplicarTema(Me)
        Cargar()
    End Sub

    Private Sub Preparar()
        Text = "Autorizaciones"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1080, 580)
        MinimumSize = New Size(1080, 580)

        Me.Controls.Add(New Label With {.Text = "Estado", .Left = 24, .Top = 22, .AutoSize = True})
        cboEstado.SetBounds(90, 19, 180, 22)
        cboEstado.DropDownStyle = ComboBoxStyle.DropDownList
        ' The item text is sent unchanged as the @est filter in Cargar, so "(todas)" must stay
        ' identical to the literal in that query's WHERE clause.
        cboEstado.Items.AddRange({"PENDIENTE", "APROBADO", "RECHAZADO", "(todas)"})
        cboEstado.SelectedIndex = 0

        btnSolicitarPendientes.Text = "Crear solicitudes faltantes"
        btnSolicitarPendientes.SetBounds(290, 17, 200, 27)
        btnAprobar.Text = "Aprobar"
        btnAprobar.SetBounds(510, 17, 110, 27)
        btnRechazar.Text = "Rechazar"
        btnRechazar.SetBounds(630, 17, 110, 27)
        btnRefrescar.Text = "Refrescar"
        btnRefrescar.SetBounds(750, 17, 110, 27)
        lblResumen.SetBounds(880, 22, 190, 20)
        lblResumen.Font = New Font("Segoe UI", 9, FontStyle.Bold)

        dgv.SetBounds(24, 56, 1030, 450)
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
        dgv.AutoGenerateColumns = False
        ' The column Names match the SQL aliases so the columns bind by DataPropertyName, and
        ' Resolver and Pintar read cells by them. id gets the minimum width (5) and is hidden, but it still
        ' carries the key.
        For Each c In {("id", "id", 0), ("entidad", "Tipo", 110), ("empleado", "Empleado", 220), ("detalle", "Detalle", 330),
                       ("estado", "Estado", 100), ("usuario", "Resolvió", 110), ("resuelto_at", "Cuándo", 120)}
            ' Math.Max keeps the width at 5 or more, so id, declared with width 0, gets width 5.
            dgv.Columns.Add(New DataGridViewTextBoxColumn With {
                .Name = c.Item1, .HeaderText = c.Item2, .Width = Math.Max(c.Item3, 5), .DataPropertyName = c.Item1})
        Next
        dgv.Columns("id").Visible = False
        Me.Controls.Add(dgv)

        Me.Controls.Add(New Label With {.Text = "Autorizar aquí registra QUIÉN aprobó qué. Todavía no bloquea el cálculo de nómina: que una incidencia sin autorizar deje de contar cambia resultados y va con su propia verificación.",
                                        .Left = 24, .Top = 516, .Width = 1030, .Height = 34, .ForeColor = Color.DimGray})

        Me.Controls.AddRange({cboEstado, btnSolicitarPendientes, btnAprobar, btnRechazar, btnRefrescar, lblResumen})
    End Sub

    ' Necesario para que una incidencia que requiere autorización tenga algo que aprobar:
    ' crea una solicitud pendiente por cada incidencia del catálogo que lo pida y que todavía no
    ' tenga una (anterior a este cambio, o cargada por importación). Es idempotente: no duplica.
    Private Sub btnSolicitarPendientes_Click(sender As Object, e As EventArgs) Handles btnSolicitarPendientes.Click
        Try
            Dim nuevas As Integer
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' INSERT IGNORE skips any row that would break a unique key instead of failing the
                ' whole statement, and only rows with an ACTIVO permit and a catalog type flagged
                ' requiere_autorizacion = 1 are selected.
                Using cmd As New MySqlCommand("INSERT IGNORE INTO rh_autorizaciones (entidad, entidad_id, nivel, estado) " &
                    "SELECT 'permisos_empleados', p.id, 1, 'PENDIENTE' FROM permisos_empleados p " &
                    "JOIN rh_incidencia_tipos t ON t.clave = p.tipo WHERE p.estado='ACTIVO' AND t.requiere_autorizacion = 1", cn)
                    ' With IGNORE, skipped rows don't count toward the affected total, so the
                    ' message reports only requests that were actually inserted.
                    nuevas = cmd.ExecuteNonQuery()
                End Using
            End Using
            ' The grid is reloaded before the message box, so the new requests are already visible
            ' behind it.
            Cargar()
            MessageBox.Show(nuevas & " solicitud(es) creadas.", "Autorizaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al crear solicitudes: " & ex.Message, "Autorizaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Cargar()
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' The LEFT JOINs keep every authorization row even if its permit, employee or type
                ' is missing. In that case MySQL's CONCAT returns NULL and detalle shows empty.
                ' When the type has no catalog name, its clave is shown, for example "VAC:
                ' dd/mm/yyyy al dd/mm/yyyy (3 día(s))". An employee with no surname ends with a
                ' trailing space.
                Dim sql As String =
                    "SELECT a.id, a.entidad, CONCAT(e.nombre,' ',IFNULL(e.apellido,'')) AS empleado, " &
                    "CONCAT(IFNULL(t.nombre, p.tipo), ': ', DATE_FORMAT(p.fecha_inicio,'%d/%m/%Y'), ' al ', " &
                    "       DATE_FORMAT(p.fecha_fin,'%d/%m/%Y'), ' (', p.dias, ' día(s))', " &
                    "       IF(IFNULL(p.observaciones,'')='', '', CONCAT(' - ', p.observaciones))) AS detalle, " &
                    "a.estado, IFNULL(a.usuario,'') AS usuario, a.resuelto_at " &
                    "FROM rh_autorizaciones a " &
                    "LEFT JOIN permisos_empleados p ON a.entidad='permisos_empleados' AND p.id = a.entidad_id " &
                    "LEFT JOIN empleadosreal e ON e.id = p.id_empleado_real " &
                    "LEFT JOIN rh_incidencia_tipos t ON t.clave = p.tipo " &
                    "WHERE (@est = '(todas)' OR a.estado = @est) " &
                    "ORDER BY a.estado='PENDIENTE' DESC, a.created_at DESC"
                Using da As New MySqlDataAdapter(sql, cn)
                    da.SelectCommand.Parameters.AddWithValue("@est", cboEstado.Text)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    dgv.DataSource = dt
                    ' Setting DataSource rebuilds the grid rows, so the colors must be reapplied
                    ' after each bind.
                    Pintar()
                    lblResumen.Text = dt.Rows.Count & " solicitud(es)"
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar: " & ex.Message, "Autorizaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Pintar()
        For Each r As DataGridViewRow In dgv.Rows
            ' A null status becomes an empty string, and any status not listed keeps the default
            ' background.
            Select Case (If(r.Cells("estado").Value, "")).ToString()
                Case "PENDIENTE"
                    r.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 205)
                Case "RECHAZADO"
                    r.DefaultCellStyle.BackColor = Color.FromArgb(255, 220, 220)
                Case "APROBADO"
                    r.DefaultCellStyle.BackColor = Color.FromArgb(225, 250, 225)
            End Select
        Next
    End Sub

    Private Sub Resolver(estado As String)
        ' A missing row or a null id both stop here with the same message.
        If dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.Cells("id").Value Is Nothing Then
            MessageBox.Show("Selecciona una solicitud.", "Autorizaciones", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If
        Dim id As Integer
        ' If the id can't be read as an integer, the method returns without any message.
        If Not Integer.TryParse(dgv.CurrentRow.Cells("id").Value.ToString(), id) Then Return
        ' This check uses the status currently in the grid. The UPDATE below checks the status
        ' again in the database.
        If (If(dgv.CurrentRow.Cells("estado").Value, "")).ToString() <> "PENDIENTE" Then
            MessageBox.Show("Esa solicitud ya se resolvió. Una autorización no se cambia: si hay que corregirla, se cancela la incidencia y se captura de nuevo — así queda el rastro de las dos decisiones.", "Autorizaciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim comentario As String = ""
        If estado = "RECHAZADO" Then
            ' InputBox returns an empty string when cancelled, so cancelling counts as a missing
            ' reason.
            comentario = InputBox("¿Por qué se rechaza? (queda registrado)", "Rechazar autorización").Trim()
            If comentario = "" Then
                MessageBox.Show("El motivo del rechazo es obligatorio: es lo que le explica al empleado por qué se le negó.", "Autorizaciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End If

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' Because of the estado='PENDIENTE' condition, a request resolved elsewhere after
                ' the grid loaded is left unchanged. The affected count is not checked, but the
                ' reload shows the real status.
                Using cmd As New MySqlCommand("UPDATE rh_autorizaciones SET estado=@e, comentario=@c, resuelto_at=NOW(), " &
                    "usuario_id=@uid, usuario=@u WHERE id=@id AND estado='PENDIENTE'", cn)
                    cmd.Parameters.AddWithValue("@e", estado)
                    ' The CType to Object gives both branches of If a common type, so an approval
                    ' stores NULL as the comment.
                    cmd.Parameters.AddWithValue("@c", If(comentario <> "", comentario, CType(DBNull.Value, Object)))
                    ' A user ID of zero or less is stored as NULL, while usuario still records the
                    ' session name, or an empty string if that name is Nothing.
                    cmd.Parameters.AddWithValue("@uid", If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@u", If(Sesion.NombreUsuarioActual, ""))
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Cargar()
        Catch ex As Exception
            MessageBox.Show("Error al resolver: " & ex.Message, "Autorizaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnAprobar_Click(sender As Object, e As EventArgs) Handles btnAprobar.Click
        Resolver("APROBADO")
    End Sub

    Private Sub btnRechazar_Click(sender As Object, e As EventArgs) Handles btnRechazar.Click
        Resolver("RECHAZADO")
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        ' Reloads with the current filter, which picks up changes made from other sessions.
        Cargar()
    End Sub

    Private Sub cboEstado_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboEstado.SelectedIndexChanged
        ' Each filter change queries the database again, not the rows already loaded.
        Cargar()
    End Sub
End Class
