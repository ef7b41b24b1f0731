' Lists legal vacation periods, one row per employee and year of service, with days earned, taken,
' paid, balance and prescription date, and lets the user generate new periods or apply
' prescription. On load, the schema is seeded, the controls are built in code, the theme is
' applied, branches are loaded and then Cargar runs. Every filter change and both action buttons
' end in Cargar, which queries, binds the grid, colours rows in Pintar and totals them in Resumir.
' Each database operation opens its own connection from variables.ObtenerConexion and disposes it
' on exit.
Imports System.Data
Imports MySql.Data.MySqlClient

Public Class rhVacacionesLey

    Private Sub rhVacacionesLey_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Seeding runs before anything is queried so the periods table exists by the time Cargar
        ' runs.
        AsegurarEsquema()
        Preparar()
        TemaVisual.AplicarTema(Me)
        CargarSucursales()
        Cargar()
    End Sub

    Private Sub Preparar()
        Text = "Vacaciones de ley (saldos por aniversario)"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1100, 600)
        MinimumSize = New Size(1100, 600)

        ' This label is not kept in a field; it is added to Controls straight away, while the
        ' other controls are added together at the end.
        Controls.Add(New Label() With {.Text = "Sucursal", .Left = 24, .Top = 22, .AutoSize = True})

        cboSucursal.SetBounds(100, 19, 240, 22)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        chkSoloConSaldo.Text = "Solo con saldo"
        chkSoloConSaldo.SetBounds(360, 21, 130, 22)
        ' Setting Checked here can raise CheckedChanged and run Cargar before the branch list is
        ' bound; SucursalElegida then yields 0, so that first load covers all branches.
        chkSoloConSaldo.Checked = True

        btnGenerar.Text = "Generar periodos"
        btnGenerar.SetBounds(500, 17, 150, 27)

        btnPrescribir.Text = "Aplicar prescripción"
        btnPrescribir.SetBounds(660, 17, 160, 27)

        btnRefrescar.Text = "Refrescar"
        btnRefrescar.SetBounds(830, 17, 110, 27)

        chkBajas.Text = "Ver también los dados de baja"
        chkBajas.SetBounds(24, 48, 220, 22)

        lblResumen.SetBounds(24, 76, 1050, 20)
        lblResumen.Font = New Font("Segoe UI", 9!, FontStyle.Bold)

        dgv.SetBounds(24, 102, 1050, 408)
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
        ' With auto-generation off, only the columns declared below appear, and each one binds by
        ' DataPropertyName to an alias in Cargar's SELECT.
        dgv.AutoGenerateColumns = False

        ' Each tuple's Name is used both as the column name and as the data property, so it must
        ' match the query alias exactly; Titulo is the header text and Ancho is the width in
        ' pixels.
        For Each c In New (Name As String, Titulo As String, Ancho As Integer)() {
            ("empleado", "Empleado", 250),
            ("anio_servicio", "Año", 50),
            ("dias_derecho", "Derecho", 70),
            ("dias_gozados", "Gozados", 70),
            ("dias_pagados", "Pagados", 70),
            ("dias_saldo", "SALDO", 70),
            ("fecha_fin", "Cumplió", 90),
            ("fecha_prescripcion", "Prescribe", 90),
            ("situacion", "Situación", 130)}
            dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = c.Name, .HeaderText = c.Titulo, .Width = c.Ancho, .DataPropertyName = c.Name})
        Next

        lblNota.SetBounds(24, 520, 1050, 50)
        lblNota.ForeColor = Color.DimGray
        lblNota.Text = "El derecho nace al CUMPLIR el año, no antes: a un empleado con ocho meses no se le " &
            "acreditan días — su parte proporcional se paga en el finiquito. 'Generar periodos' se puede " &
            "correr cuantas veces se quiera."

        Controls.AddRange(New Control() {cboSucursal, chkSoloConSaldo, chkBajas,
                                         btnGenerar, btnPrescribir, btnRefrescar,
                                         lblResumen, dgv, lblNota})
    End Sub

    ''' <summary>
    ''' Any exception is swallowed here; if the schema is still missing, the next Cargar reports the
    ''' failure in its own message box.
    ''' </summary>
    Private Sub AsegurarEsquema()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                modRhVacacionesLey.SembrarEsquemaLey(cn)
            End Using
        Catch
        End Try
    End Sub

    Private Sub CargarSucursales()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using da = New MySqlDataAdapter("SELECT id, nombre, orden_importancia FROM sucursales WHERE activo=1 ORDER BY orden_importancia, nombre", cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' A placeholder row with id 0 goes at the top as "(todas)", because the query
                    ' treats @suc = 0 as no branch filter.
                    Dim r = dt.NewRow()
                    r("id") = 0
                    r("nombre") = "(todas)"
                    dt.Rows.InsertAt(r, 0)
                    ' ValueMember is set before DataSource so that SelectedValue returns the id
                    ' and not the DataRowView. Binding can also raise SelectedIndexChanged, which
                    ' triggers Cargar.
                    cboSucursal.DisplayMember = "nombre"
                    cboSucursal.ValueMember = "id"
                    cboSucursal.DataSource = dt
                    cboSucursal.SelectedIndex = 0
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las sucursales: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function SucursalElegida() As Integer
        ' While the binding settles, SelectedValue can be Nothing or a whole DataRowView; both
        ' fall back to 0, which means all branches.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return 0
        Return CInt(cboSucursal.SelectedValue)
    End Function

    Private Sub Cargar()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' The CASE branches are tried in order. Closed wins first, then a balance at or
                ' below zero, then a prescription date already past, then one within 60 days. For
                ' example, a balance of 4 that prescribes in 30 days shows "Por prescribir", but
                ' the same row with a balance of 0 shows "Sin saldo" whatever its date. In the
                ' WHERE clause, @conSaldo = 0 and @bajas = 1 switch their filters off, and a null
                ' activo counts as active.
                Using da = New MySqlDataAdapter(
                    "SELECT CONCAT(e.nombre,' ',IFNULL(e.apellido,'')) AS empleado, " &
                    "p.anio_servicio, p.dias_derecho, p.dias_gozados, p.dias_pagados, p.dias_saldo, " &
                    "p.fecha_fin, p.fecha_prescripcion, " &
                    "CASE WHEN p.cerrado=1 THEN 'Cerrado' " &
                    "     WHEN p.dias_saldo <= 0 THEN 'Sin saldo' " &
                    "     WHEN p.fecha_prescripcion < CURDATE() THEN 'PRESCRITO' " &
                    "     WHEN p.fecha_prescripcion <= DATE_ADD(CURDATE(), INTERVAL 60 DAY) THEN 'Por prescribir' " &
                    "     ELSE 'Vigente' END AS situacion " &
                    "FROM rh_vacacion_periodos p " &
                    "JOIN empleadosreal e ON e.id = p.id_empleado_real " &
                    "WHERE (@suc = 0 OR e.id_sucursal = @suc) " &
                    "AND (@conSaldo = 0 OR p.dias_saldo > 0) " &
                    "  AND (@bajas = 1 OR IFNULL(e.activo,1) = 1) " &
                    "ORDER BY e.nombre, p.anio_servicio", cn)
                    da.SelectCommand.Parameters.AddWithValue("@suc", SucursalElegida())
                    da.SelectCommand.Parameters.AddWithValue("@conSaldo", If(chkSoloConSaldo.Checked, 1, 0))
                    da.SelectCommand.Parameters.AddWithValue("@bajas", If(chkBajas.Checked, 1, 0))

                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' Pintar reads the grid's rows, so it has to run after the DataSource is
                    ' assigned.
                    dgv.DataSource = dt
                    Pintar()
                    Resumir(dt)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Row colours depend on the exact situation strings produced by the CASE in Cargar; any other
    ''' value keeps the default style.
    ''' </summary>
    Private Sub Pintar()
        For Each row As DataGridViewRow In dgv.Rows
            Dim sit As String = (If(row.Cells("situacion").Value, "")).ToString()
            Select Case sit
                Case "PRESCRITO"
                    row.DefaultCellStyle.BackColor = Color.FromArgb(255, 220, 220)
                    row.DefaultCellStyle.ForeColor = Color.FromArgb(150, 30, 20)
                Case "Por prescribir"
                    row.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 205)
                Case "Cerrado", "Sin saldo"
                    row.DefaultCellStyle.ForeColor = Color.Gray
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Totals cover exactly the rows shown, so they follow the current filters. For example,
    ''' balances of 6, 0 and 2 give "Saldo total 8". The label turns red as soon as at least one
    ''' period is prescribed.
    ''' </summary>
    Private Sub Resumir(dt As DataTable)
        Dim saldo As Decimal = 0, prescritos As Integer = 0, porPrescribir As Integer = 0
        For Each r As DataRow In dt.Rows
            saldo += Convert.ToDecimal(r("dias_saldo"))
            Dim sit As String = r("situacion").ToString()
            If sit = "PRESCRITO" Then prescritos += 1
            If sit = "Por prescribir" Then porPrescribir += 1
        Next
        lblResumen.Text = dt.Rows.Count & " periodo(s)   |   Saldo total " & saldo & " día(s)   |   " &
                          "Prescritos " & prescritos & "   |   Por prescribir " & porPrescribir
        lblResumen.ForeColor = If(prescritos > 0, Color.FromArgb(160, 40, 20), Color.Black)
    End Sub

    Private Sub btnGenerar_Click(sender As Object, e As EventArgs) Handles btnGenerar.Click
        ' The wait cursor is put back in Finally, so it is restored even when generation throws.
        Cursor = Cursors.WaitCursor
        Try
            Dim n As Integer
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' The schema is seeded again here so generation still works if the silent seeding
                ' at load time failed. Generation is limited to the selected branch (0 for all)
                ' and to anniversaries reached by today, and it returns the number of new periods.
                modRhVacacionesLey.SembrarEsquemaLey(cn)
                n = modRhVacacionesLey.GenerarPeriodos(cn, SucursalElegida(), Date.Today)
            End Using
            ' The grid is reloaded before the message box, so the new periods are already visible
            ' behind it.
            Cargar()
            MessageBox.Show(n & " periodo(s) nuevos generados." & Environment.NewLine & Environment.NewLine &
                            "Correrlo otra vez no duplica: solo agrega los aniversarios que se hayan cumplido desde entonces.",
                            "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al generar: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnPrescribir_Click(sender As Object, e As EventArgs) Handles btnPrescribir.Click
        Dim r As DialogResult = MessageBox.Show(
            "Se van a dar por prescritos los saldos cuya fecha ya pasó." & Environment.NewLine & Environment.NewLine &
            "Esto EXTINGUE días ya ganados. Queda registrado con fecha y usuario, pero no se deshace solo." & Environment.NewLine & Environment.NewLine &
            "¿Continuar?",
            "Vacaciones", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        ' Any answer other than Yes returns before a connection is opened, so nothing changes.
        If r <> DialogResult.Yes Then Return

        Try
            Dim n As Integer
            Using cn = variables.ObtenerConexion()
                cn.Open()
                ' Only today's date is passed and no branch, so the selected branch does not
                ' narrow what gets prescribed.
                n = modRhVacacionesLey.AplicarPrescripciones(cn, Date.Today)
            End Using
            Cargar()
            MessageBox.Show(n & " periodo(s) prescritos.", "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al prescribir: " & ex.Message, "Vacaciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnRefrescar_Click(sender As Object, e As EventArgs) Handles btnRefrescar.Click
        Cargar()
    End Sub

    ''' <summary>
    ''' Changing the branch reloads the grid at once, with no need to press Refrescar.
    ''' </summary>
    Private Sub cboSucursal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSucursal.SelectedIndexChanged
        Cargar()
    End Sub

    Private Sub chkSoloConSaldo_CheckedChanged(sender As Object, e As EventArgs) Handles chkSoloConSaldo.CheckedChanged
        Cargar()
    End Sub

    Private Sub chkBajas_CheckedChanged(sender As Object, e As EventArgs) Handles chkBajas.CheckedChanged
        Cargar()
    End Sub

End Class
