' Handles the adjustment and justification actions of the prenomina form for the employee selected
' in dgvPrenomina over the period set by dtpInicio and dtpFin. GuardarCaptura writes a per-concept
' adjustment and its log entry in one MySQL transaction. JustificarIncidencias combines absence
' dates computed from clock records with late arrivals cached in retardosPorEmpleado. It queues
' the user's picks in the _pendingJustificaciones and _pendingRetardos dictionaries, not in the
' database. Several steps call CalcularPrenomina afterwards, and ObtenerFechasRetardoEmpleado
' depends on that call to fill the late-arrival cache.
Imports MySql.Data.MySqlClient

Partial Public Class preNomina
    Inherits Form

    ''' <summary>
    ''' Upserts the adjustment for the selected employee and the detail row's concept, reads back
    ''' that row's id, and logs the change, all on one connection and transaction. The
    ''' _actualizarAutorizacion and _actualizarBaja flags and _capturaModificada are cleared only
    ''' after the commit succeeds, so after an error they keep their values and a retry sends the
    ''' same notes.
    ''' </summary>
    Private Sub GuardarCaptura()
        ' Both grids need a current row; without one the method returns without any message.
        If dgvPrenomina.CurrentRow Is Nothing OrElse dgvDetalle.CurrentRow Is Nothing Then Exit Sub

        Dim idEmpleado As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_empleado").Value, 0)
        Dim idConcepto As Integer = ValorEntero(dgvDetalle.CurrentRow.Cells("id_concepto").Value, 0)
        Dim nombreEmpleado As String = dgvPrenomina.CurrentRow.Cells("empleado").Value.ToString()
        Dim nombreConcepto As String = dgvDetalle.CurrentRow.Cells("concepto").Value.ToString()
        ' A zero or negative id from either grid stops the save before any connection is opened.
        If idEmpleado <= 0 OrElse idConcepto <= 0 Then
            MessageBox.Show("Selecciona un concepto editable del detalle.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Both table calls run on the open connection before the transaction begins, so
                ' they are outside it.
                AsegurarTablaCapturas(cn)
                AsegurarTablaBitacora(cn)

                ' The insert path stores a new row with activo=1. The duplicate-key path
                ' overwrites valor, factor, aprobado_regla and cancelado. The note and user
                ' columns use COALESCE, so a NULL parameter keeps the stored value. Any non-NULL
                ' value replaces it, and that includes an empty string. For example, when
                ' authorization is being updated for a concept that is not authorized, the note is
                ' NULL and is kept, but the user is "" and clears the stored name.
                Dim sql As String =
                    "INSERT INTO prenomina_capturas(id_empleado_real, id_concepto_nomina, fecha_inicio, fecha_fin, valor, factor, aprobado_regla, autorizo_nota, autorizo_usuario, cancelado, cancelado_nota, cancelado_usuario, activo) " &
                    "VALUES(@idEmpleado, @idConcepto, @inicio, @fin, @valor, @factor, @aprobado, @autorizo_nota, @autorizo_usuario, @cancelado, @cancelado_nota, @cancelado_usuario, 1) " &
                    "ON DUPLICATE KEY UPDATE valor=@valor, factor=@factor, aprobado_regla=@aprobado, " &
                    "autorizo_nota=COALESCE(@autorizo_nota, autorizo_nota), " &
                    "autorizo_usuario=COALESCE(@autorizo_usuario, autorizo_usuario), " &
                    "cancelado=@cancelado, " &
                    "cancelado_nota=COALESCE(@cancelado_nota, cancelado_nota), " &
                    "cancelado_usuario=COALESCE(@cancelado_usuario, cancelado_usuario), " &
                    "activo=1, updated_at=NOW()"

                ' The upsert, the id lookup and the log entry share this transaction. If anything
                ' throws before Commit, leaving the Using block disposes the transaction
                ' uncommitted, so none of the three persist.
                Using tx As MySqlTransaction = cn.BeginTransaction()
                    Using cmd As New MySqlCommand(sql, cn, tx)
                        cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
                        cmd.Parameters.Add("@idConcepto", MySqlDbType.Int32).Value = idConcepto
                        cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                        cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                        ' The detail cell is compared with "Si" ignoring case. For a non-editable
                        ' concept valor and factor are sent as NULL. Because the update path has
                        ' no COALESCE for them, they overwrite stored amounts with NULL, while the
                        ' log below still prints the numeric controls.
                        Dim esEditable As Boolean = dgvDetalle.CurrentRow.Cells("editable_prenomina").Value.ToString().Equals("Si", StringComparison.OrdinalIgnoreCase)
                        cmd.Parameters.Add("@valor", MySqlDbType.Decimal).Value = If(esEditable, CObj(numCapturaValor.Value), DBNull.Value)
                        cmd.Parameters.Add("@factor", MySqlDbType.Decimal).Value = If(esEditable, CObj(numCapturaFactor.Value), DBNull.Value)
                        ' The approval and cancellation flags are written on every save, whatever
                        ' the state of the _actualizar flags.
                        cmd.Parameters.Add("@aprobado", MySqlDbType.Int16).Value = If(_conceptoAutorizadoActual, 1, 0)
                        ' When authorization was touched, the note is sent only if the concept is
                        ' authorized and the note is not blank. The user is the session user when
                        ' authorized and "" otherwise. When authorization was not touched, both
                        ' are NULL, so the stored values survive.
                        If _actualizarAutorizacion Then
                            cmd.Parameters.Add("@autorizo_nota", MySqlDbType.VarChar).Value =
                                If(_conceptoAutorizadoActual AndAlso Not String.IsNullOrWhiteSpace(_notaAutorizacion),
                                   CObj(_notaAutorizacion),
                                   CObj(DBNull.Value))
                            cmd.Parameters.Add("@autorizo_usuario", MySqlDbType.VarChar).Value =
                                If(_conceptoAutorizadoActual, Sesion.NombreUsuarioActual, "")
                        Else
                            cmd.Parameters.Add("@autorizo_nota", MySqlDbType.VarChar).Value = DBNull.Value
                            cmd.Parameters.Add("@autorizo_usuario", MySqlDbType.VarChar).Value = DBNull.Value
                        End If
                        cmd.Parameters.Add("@cancelado", MySqlDbType.Int16).Value = If(_conceptoCanceladoActual, 1, 0)
                        ' This mirrors the authorization block for the cancellation note and user,
                        ' driven by _actualizarBaja and _conceptoCanceladoActual.
                        If _actualizarBaja Then
                            cmd.Parameters.Add("@cancelado_nota", MySqlDbType.VarChar).Value =
                                If(_conceptoCanceladoActual AndAlso Not String.IsNullOrWhiteSpace(_notaBaja),
                                   CObj(_notaBaja),
                                   CObj(DBNull.Value))
                            cmd.Parameters.Add("@cancelado_usuario", MySqlDbType.VarChar).Value =
                                If(_conceptoCanceladoActual, Sesion.NombreUsuarioActual, "")
                        Else
                            cmd.Parameters.Add("@cancelado_nota", MySqlDbType.VarChar).Value = DBNull.Value
                            cmd.Parameters.Add("@cancelado_usuario", MySqlDbType.VarChar).Value = DBNull.Value
                        End If
                        cmd.ExecuteNonQuery()
                    End Using

                    ' The id is looked up by employee, concept and the two dates, so it is found
                    ' whether the upsert inserted or updated. ValorEntero is given 0 as the
                    ' fallback for an empty result.
                    Dim idCaptura As Integer = 0
                    Using sel As New MySqlCommand(
                        "SELECT id FROM prenomina_capturas WHERE id_empleado_real=@idEmpleado AND id_concepto_nomina=@idConcepto AND fecha_inicio=@inicio AND fecha_fin=@fin LIMIT 1",
                        cn, tx)
                        sel.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
                        sel.Parameters.Add("@idConcepto", MySqlDbType.Int32).Value = idConcepto
                        sel.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                        sel.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                        idCaptura = ValorEntero(sel.ExecuteScalar(), 0)
                    End Using

                    ' Dates use dd/MM/yyyy and amounts use N2 in the current culture, so 1234.5
                    ' becomes "1,234.50" under an English culture. The authorization note is
                    ' appended only when authorization was updated, is on, and has text. A
                    ' cancellation update adds either ", DADO DE BAJA: " plus the note or ", baja
                    ' revertida".
                    Dim bitacora As String =
                        "Ajuste de prenomina. Empleado: " & nombreEmpleado &
                        ", concepto: " & nombreConcepto &
                        ", periodo: " & dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy") &
                        ", valor: " & numCapturaValor.Value.ToString("N2") &
                        ", factor: " & numCapturaFactor.Value.ToString("N2") &
                        ", aprobado regla: " & If(_conceptoAutorizadoActual, "Si", "No") &
                        If(_actualizarAutorizacion AndAlso _conceptoAutorizadoActual AndAlso Not String.IsNullOrWhiteSpace(_notaAutorizacion), " (" & _notaAutorizacion & ")", "") &
                        If(_actualizarBaja AndAlso _conceptoCanceladoActual, ", DADO DE BAJA: " & _notaBaja, "") &
                        If(_actualizarBaja AndAlso Not _conceptoCanceladoActual, ", baja revertida", "")
                    ' The transaction is passed in so the log entry commits or rolls back together
                    ' with the adjustment.
                    RegistrarBitacora(cn, "AJUSTE_PRENOMINA", "prenomina_capturas", idCaptura, bitacora, tx)

                    tx.Commit()
                End Using
            End Using

            _capturaModificada = False
            _actualizarAutorizacion = False
            _actualizarBaja = False
            ' Recalculation runs only after a successful commit, with the ids of the row just
            ' saved.
            CalcularPrenomina(idEmpleado, idConcepto)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el ajuste: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a modal dialog listing the employee's late arrivals and absences, all pre-checked.
    ''' After OK it checks that every checked date lies in the period and queues each one in memory:
    ''' late arrivals through GuardarRetardoJustificado and absences through GuardarJustificacion.
    ''' Nothing is written to the database here, and the final message tells the user to save the
    ''' prenomina.
    ''' </summary>
    Private Sub JustificarIncidencias()
        If dgvPrenomina.CurrentRow Is Nothing OrElse dgvPrenomina.CurrentRow.Cells("id_empleado").Value Is Nothing Then
            MessageBox.Show("Selecciona un empleado para justificar sus faltas o retardos.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim idEmpleado As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_empleado").Value, 0)
        Dim nombreEmpleado As String = dgvPrenomina.CurrentRow.Cells("empleado").Value.ToString()
        ' The branch id is passed on only for late arrivals; absences do not use it.
        Dim idSucursal As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_sucursal").Value, 0)

        If idEmpleado <= 0 Then Exit Sub

        ' Obtener faltas del empleado en el periodo actual
        Dim faltasEmp As List(Of Date)
        ' The connection is used only to load absence dates and is closed before the dialog opens.
        ' A load failure shows the error and ends the method.
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                AsegurarTablaJustificaciones(cn)
                AsegurarTablaVacaciones(cn)
                faltasEmp = CargarFechasFaltaEmpleado(cn, idEmpleado)
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las fechas con falta: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' Late arrivals come from the in-memory cache and may trigger a recalculation when the
        ' employee is not cached yet.
        Dim retardosEmp As List(Of (Fecha As Date, Tiempo As TimeSpan)) = ObtenerFechasRetardoEmpleado(idEmpleado)

        If faltasEmp.Count = 0 AndAlso retardosEmp.Count = 0 Then
            MessageBox.Show("El empleado seleccionado no tiene faltas ni retardos pendientes de justificar en este periodo.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Construir formulario de seleccion manual con checkboxes
        Using frm As New Form()
            ' Without absences the type selector is hidden, and the observation box and buttons
            ' move up 38 pixels (253 to 215, 320 to 282). The client height, btnY + 45, becomes
            ' 327 instead of 365.
            Dim tieneFaltas As Boolean = faltasEmp.Count > 0
            Dim lblTipoY As Integer = 215
            Dim lblObsY As Integer = If(tieneFaltas, 253, 215)
            Dim btnY As Integer = If(tieneFaltas, 320, 282)

            Dim lblEmp As New Label() With {.Text = "Empleado", .Location = New Point(18, 18), .AutoSize = True}
            Dim txtEmp As New TextBox() With {.Text = nombreEmpleado, .Location = New Point(110, 15), .Size = New Size(330, 22), .ReadOnly = True}
            Dim lblFechas As New Label() With {.Text = EtiquetaListaIncidencias(faltasEmp.Count, retardosEmp.Count), .Location = New Point(18, 52), .AutoSize = True}
            Dim lstIncidencias As New CheckedListBox() With {.Location = New Point(18, 72), .Size = New Size(422, 130), .CheckOnClick = True}
            Dim lblTipo As New Label() With {.Text = "Tipo (faltas)", .Location = New Point(18, lblTipoY + 4), .AutoSize = True, .Visible = tieneFaltas}
            Dim cboTipo As New ComboBox() With {.Location = New Point(110, lblTipoY), .Size = New Size(210, 24), .DropDownStyle = ComboBoxStyle.DropDownList, .Visible = tieneFaltas}
            Dim lblObs As New Label() With {.Text = "Observacion", .Location = New Point(18, lblObsY + 4), .AutoSize = True}
            Dim txtObs As New TextBox() With {.Location = New Point(110, lblObsY), .Size = New Size(330, 60), .Multiline = True, .MaxLength = 255}
            Dim btnGuardar As New Button() With {.Text = "Guardar", .Location = New Point(235, btnY), .Size = New Size(95, 30), .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Location = New Point(345, btnY), .Size = New Size(95, 30), .DialogResult = DialogResult.Cancel}

            ' The first type is preselected, and its text is applied to every checked absence;
            ' late arrivals ignore it.
            cboTipo.Items.AddRange(New Object() {"Trabajo sin checar", "Permiso autorizado", "Otro"})
            cboTipo.SelectedIndex = 0

            ' Late arrivals are listed before absences and every item starts checked, so the user
            ' unchecks what should not be justified.
            For Each ret In retardosEmp
                lstIncidencias.Items.Add(New IncidenciaJustificableItem(ret.Fecha, True, ret.Tiempo), True)
            Next
            For Each f In faltasEmp
                lstIncidencias.Items.Add(New IncidenciaJustificableItem(f, False, TimeSpan.Zero), True)
            Next

            frm.Text = "Justificar faltas y retardos"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.ClientSize = New Size(465, btnY + 45)
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.MaximizeBox = False
            frm.MinimizeBox = False
            frm.AcceptButton = btnGuardar
            frm.CancelButton = btnCancelar
            frm.Controls.AddRange(New Control() {lblEmp, txtEmp, lblFechas, lstIncidencias, lblTipo, cboTipo, lblObs, txtObs, btnGuardar, btnCancelar})

            ' Any result other than OK, including closing the window, ends the method and the
            ' Using block disposes the dialog.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            ' Recolectar fechas marcadas (faltas y retardos justificables)
            Dim seleccionados As New List(Of IncidenciaJustificableItem)
            For i As Integer = 0 To lstIncidencias.Items.Count - 1
                If lstIncidencias.GetItemChecked(i) Then
                    seleccionados.Add(CType(lstIncidencias.Items(i), IncidenciaJustificableItem))
                End If
            Next
            If seleccionados.Count = 0 Then
                MessageBox.Show("No seleccionaste ninguna fecha para justificar.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Validar que estén dentro del periodo
            For Each item In seleccionados
                ' One checked date outside dtpInicio to dtpFin aborts the whole operation before
                ' anything is queued.
                If item.Fecha < dtpInicio.Value.Date OrElse item.Fecha > dtpFin.Value.Date Then
                    MessageBox.Show("La fecha " & item.Fecha.ToString("dd/MM/yyyy") & " debe estar dentro del periodo de la prenomina.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Next

            Dim retardosJustificados As Integer = 0
            Dim faltasJustificadas As Integer = 0
            ' All checked items share the same trimmed observation text.
            For Each item In seleccionados
                If item.EsRetardo Then
                    GuardarRetardoJustificado(idEmpleado, item.Fecha, idSucursal, txtObs.Text.Trim())
                    retardosJustificados += 1
                Else
                    GuardarJustificacion(idEmpleado, item.Fecha, cboTipo.Text, txtObs.Text.Trim())
                    faltasJustificadas += 1
                End If
            Next

            CalcularPrenomina(idEmpleado, 0)
            Dim partes As New List(Of String)
            If faltasJustificadas > 0 Then partes.Add(faltasJustificadas.ToString() & " falta(s)")
            If retardosJustificados > 0 Then partes.Add(retardosJustificados.ToString() & " retardo(s)")
            ' The summary lists absences before late arrivals; for example, two absences and one
            ' late arrival give "2 falta(s) y 1 retardo(s) marcado(s)...".
            MessageBox.Show(String.Join(" y ", partes) & " marcado(s) como pendiente de justificar. Guarda la prenomina para confirmar.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the cached list for the employee. When none is cached it runs CalcularPrenomina once
    ''' for that employee and looks again. If the cache still has no entry, it returns a new empty
    ''' list. A cached hit returns the list object held in the dictionary itself.
    ''' </summary>
    Private Function ObtenerFechasRetardoEmpleado(idEmpleado As Integer) As List(Of (Fecha As Date, Tiempo As TimeSpan))
        If Not retardosPorEmpleado.ContainsKey(idEmpleado) Then
            CalcularPrenomina(idEmpleado, 0)
        End If
        If retardosPorEmpleado.ContainsKey(idEmpleado) Then
            Return retardosPorEmpleado(idEmpleado)
        End If
        Return New List(Of (Fecha As Date, Tiempo As TimeSpan))
    End Function

    ''' <summary>
    ''' The order here is late arrivals first. For example, 0 absences and 3 late arrivals give "3
    ''' retardo(s) en el periodo (desmarca lo que NO se deba justificar)".
    ''' </summary>
    Private Function EtiquetaListaIncidencias(faltas As Integer, retardos As Integer) As String
        Dim partes As New List(Of String)
        If retardos > 0 Then partes.Add(retardos.ToString() & " retardo(s)")
        If faltas > 0 Then partes.Add(faltas.ToString() & " falta(s)")
        Return String.Join(" y ", partes) & " en el periodo (desmarca lo que NO se deba justificar)"
    End Function

    ''' <summary>
    ''' Keeps at most one pending entry per calendar date for each employee, and a later call for
    ''' the same date replaces the earlier tuple. Every call also overwrites the deferred period
    ''' bounds with the current picker dates.
    ''' </summary>
    Private Sub GuardarRetardoJustificado(idEmpleado As Integer, fecha As Date, idSucursal As Integer, observaciones As String)
        Try
            If Not _pendingRetardos.ContainsKey(idEmpleado) Then
                _pendingRetardos(idEmpleado) = New List(Of (Fecha As Date, IdSucursal As Integer, Observaciones As String))
            End If
            Dim lista = _pendingRetardos(idEmpleado)
            Dim idx = lista.FindIndex(Function(r) r.Fecha.Date = fecha.Date)
            If idx >= 0 Then
                lista(idx) = (fecha, idSucursal, observaciones)
            Else
                lista.Add((fecha, idSucursal, observaciones))
            End If
            _deferralPeriodoInicio = dtpInicio.Value.Date
            _deferralPeriodoFin = dtpFin.Value.Date
        Catch ex As Exception
            MessageBox.Show("No se pudo marcar el retardo como justificado: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the days in the period with no clock record, skipping the employee's rest day,
    ''' justified dates and holidays. It returns an empty list when the employee row is missing or
    ''' the employee does not clock in.
    ''' </summary>
    Private Function CargarFechasFaltaEmpleado(cn As MySqlConnection, idEmpleado As Integer) As List(Of Date)
        Dim fechas As New List(Of Date)
        Dim numeroEmpleado As String = ""
        Dim diaDescanso As Integer = 0
        Dim checa As Boolean = True
        Using cmdEmp As New MySqlCommand("SELECT IFNULL(numero_empleado,'') AS numero_empleado, IFNULL(checa,1) AS checa, IFNULL(id_tipo_empleado_checada,2) AS id_tipo_empleado_checada, IFNULL(dia_descanso,0) AS dia_descanso FROM empleadosreal WHERE id=@id", cn)
            cmdEmp.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleado
            Using drEmp = cmdEmp.ExecuteReader()
                If Not drEmp.Read() Then Return fechas
                numeroEmpleado = drEmp("numero_empleado").ToString().Trim()
                diaDescanso = ValorEntero(drEmp("dia_descanso"), 0)
                ' The employee counts as clocking in only when checa is 1 and
                ' id_tipo_empleado_checada is 2. NULL columns default to 1 and 2, so an employee
                ' with neither set is treated as clocking in.
                checa = (ValorEntero(drEmp("checa"), 0) = 1 AndAlso ValorEntero(drEmp("id_tipo_empleado_checada"), 0) = 2)
            End Using
        End Using
        If Not checa Then Return fechas

        Dim checadasPorFecha As New HashSet(Of Date)
        ' A clock record counts if it matches the employee id or if its trimmed numero_checada
        ' equals the employee number. GROUP BY yields one row per day with at least one record.
        Dim sqlChec As String =
            "SELECT DATE(fecha_hora) AS fecha FROM checadas WHERE DATE(fecha_hora) BETWEEN @inicio AND @fin AND (id_empleado=@idEmpleado OR TRIM(CAST(numero_checada AS CHAR))=@numeroEmpleado) GROUP BY DATE(fecha_hora)"
        Using cmd As New MySqlCommand(sqlChec, cn)
            cmd.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
            cmd.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
            cmd.Parameters.Add("@numeroEmpleado", MySqlDbType.VarChar).Value = numeroEmpleado
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    checadasPorFecha.Add(CDate(dr("fecha")))
                End While
            End Using
        End Using

        Dim justificaciones = CargarJustificacionesEmpleado(cn, idEmpleado)
        Dim festivos = modDiasFestivos.Cargar(cn, dtpInicio.Value.Date, dtpFin.Value.Date)
        Dim fecha = dtpInicio.Value.Date
        ' The walk stops at today so future days in the period are not reported as absences. For a
        ' period from the 1st to the 15th with today on the 10th, only days 1 through 10 are
        ' examined.
        Dim fechaFin = If(dtpFin.Value.Date > Date.Today, Date.Today, dtpFin.Value.Date)
        While fecha <= fechaFin
            ' dia_descanso is cast to DayOfWeek, where 0 is Sunday and 6 is Saturday. A NULL value
            ' becomes 0, so Sundays are skipped, and any value outside 0 to 6 matches no day, so
            ' no weekday is excluded.
            If fecha.DayOfWeek <> CType(diaDescanso, DayOfWeek) AndAlso
               Not checadasPorFecha.Contains(fecha) AndAlso
               Not justificaciones.ContainsKey(fecha) AndAlso
               Not festivos.ContainsKey(fecha) Then
                fechas.Add(fecha)
            End If
            fecha = fecha.AddDays(1)
        End While

        Return fechas
    End Function

    ''' <summary>
    ''' This is the absence counterpart of GuardarRetardoJustificado. It keeps one pending tuple per
    ''' date with the chosen type, lets the last call win, and refreshes the deferred period bounds.
    ''' </summary>
    Private Sub GuardarJustificacion(idEmpleado As Integer, fecha As Date, tipo As String, observaciones As String)
        Try
            If Not _pendingJustificaciones.ContainsKey(idEmpleado) Then
                _pendingJustificaciones(idEmpleado) = New List(Of (Fecha As Date, Tipo As String, Observaciones As String))
            End If
            Dim lista = _pendingJustificaciones(idEmpleado)
            Dim idx = lista.FindIndex(Function(x) x.Fecha.Date = fecha.Date)
            If idx >= 0 Then
                lista(idx) = (fecha, tipo, observaciones)
            Else
                lista.Add((fecha, tipo, observaciones))
            End If
            _deferralPeriodoInicio = dtpInicio.Value.Date
            _deferralPeriodoFin = dtpFin.Value.Date
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar la justificacion: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the clock-record report non-modally, pre-filtered to the selected employee's branch,
    ''' id and current period. It is attached to this form's MDI parent only when one exists.
    ''' </summary>
    Private Sub VerChecadasEmpleado()
        If dgvPrenomina.CurrentRow Is Nothing OrElse dgvPrenomina.CurrentRow.Cells("id_empleado").Value Is Nothing Then
            MessageBox.Show("Selecciona un empleado para ver sus checadas.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim idEmpleado As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_empleado").Value, 0)
        Dim idSucursal As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_sucursal").Value, 0)
        If idEmpleado <= 0 Then Exit Sub

        Dim frm As New repChecadasEmpleadoSucursal()
        frm.PrecargarFiltros(idSucursal, idEmpleado, dtpInicio.Value.Date, dtpFin.Value.Date)
        If MdiParent IsNot Nothing Then
            frm.MdiParent = MdiParent
        End If
        frm.Show()
    End Sub
End Class
