' Manages the concept detail of the pre-payroll form: it loads the selected concept into the
' capture controls and buttons, authorizes or removes it, and adds a one-time bonus or deduction
' for the selected employee over the period dates. The detail handlers work on form fields filled
' by CargarCapturaDesdeDetalle. Each one changes those fields, refreshes the buttons and then
' calls GuardarCaptura. The one-time path runs PedirConceptoUnico to build a choice, then
' GuardarConceptoUnico to store it with a log entry in one transaction, then CalcularPrenomina.
' The rest colors grid rows from their warning and type text and converts loose grid or database
' values to decimals, integers, booleans, times and pay amounts.
Imports System.Globalization
Imports MySql.Data.MySqlClient

Partial Public Class preNomina
    Inherits System.Windows.Forms.Form

    ' Estado del concepto seleccionado en el detalle: se carga al seleccionarlo y
    ' lo usan los botones "Autorizar concepto" y "Dar de baja".

    ' Motivo de la baja y de la autorizacion manual del concepto seleccionado, y banderas
    ' que indican si hay que actualizarlas al guardar la captura.

    Private Sub CargarCapturaDesdeDetalle()
        ' With no current detail row, or a row with no concept id, the capture is cleared through
        ' LimpiarCaptura so no values from a previous row stay on screen.
        If dgvDetalle.CurrentRow Is Nothing OrElse dgvDetalle.CurrentRow.Cells("id_concepto").Value Is Nothing Then
            LimpiarCaptura()
            Exit Sub
        End If

        ' An id that does not parse becomes 0, and 0 or a negative id is handled the same as a
        ' missing row.
        Dim idConcepto As Integer = ValorEntero(dgvDetalle.CurrentRow.Cells("id_concepto").Value, 0)
        If idConcepto <= 0 Then
            LimpiarCaptura()
            Exit Sub
        End If

        ' Solo los conceptos editables en prenomina habilitan la captura de valor y factor
        Dim esEditable As Boolean = dgvDetalle.CurrentRow.Cells("editable_prenomina").Value.ToString.Equals("Si", StringComparison.OrdinalIgnoreCase)

        ' The modified flag is False both before and after the controls are filled from the row,
        ' so a freshly loaded concept starts out unmodified.
        _capturaModificada = False

        ' Values are clamped into the box range because NumericUpDown rejects values outside
        ' Minimum..Maximum. A stored value above Maximum shows as Maximum, and an empty or
        ' non-numeric cell reads as 0 and is then raised to Minimum if needed.
        numCapturaValor.Value = Math.Min(numCapturaValor.Maximum, Math.Max(numCapturaValor.Minimum, ValorDecimal(dgvDetalle.CurrentRow.Cells("captura_valor").Value)))
        numCapturaFactor.Value = Math.Min(numCapturaFactor.Maximum, Math.Max(numCapturaFactor.Minimum, ValorDecimal(dgvDetalle.CurrentRow.Cells("captura_factor").Value)))

        ' Non-editable concepts still show their stored value and factor, but the boxes are
        ' locked.
        numCapturaValor.Enabled = esEditable
        numCapturaFactor.Enabled = esEditable

        ' Estado y removibilidad del concepto para los botones de autorizar / dar de baja.
        _conceptoAutorizadoActual = dgvDetalle.CurrentRow.Cells("aprobado").Value.ToString.Equals("Si", StringComparison.OrdinalIgnoreCase)
        ' The aprobado and removible cells, like editable_prenomina, are read with ToString
        ' directly, so a DBNull gives an empty string and counts as "No".
        _conceptoRemovibleActual = dgvDetalle.CurrentRow.Cells("removible").Value.ToString.Equals("Si", StringComparison.OrdinalIgnoreCase)
        ' A concept counts as removed only when its observacion text starts with "Dado de baja".
        ' The If guards against a Nothing cell value.
        _conceptoCanceladoActual = If(dgvDetalle.CurrentRow.Cells("observacion").Value, "").ToString.StartsWith("Dado de baja", StringComparison.OrdinalIgnoreCase)

        ' Pending notes and update flags are reset so that an unsaved authorization or removal on
        ' the previously selected concept is not carried over to this one.
        _notaAutorizacion = ""
        _notaBaja = ""
        _actualizarAutorizacion = False
        _actualizarBaja = False

        Call ActualizarBtnAutorizarConcepto()
        ' Se restablece _capturaModificada despues de actualizar los botones
        _capturaModificada = False

    End Sub

    ''' <summary>
    ''' Worked cases: authorized and not removed gives Authorize off and Remove on, where Remove
    ''' withdraws the authorization. Not authorized, removable and not removed gives both buttons
    ''' on. Not authorized and not removable gives only Authorize. Removed and not authorized gives
    ''' Authorize on, which restores it, and Remove off.
    ''' </summary>
    Private Sub ActualizarBtnAutorizarConcepto()
        Dim mostrarBaja As Boolean = _conceptoAutorizadoActual OrElse (_conceptoRemovibleActual AndAlso Not _conceptoCanceladoActual)
        btnAutorizarConcepto.Enabled = (Not _conceptoAutorizadoActual) OrElse _conceptoCanceladoActual
        btnDarDeBajaConcepto.Enabled = mostrarBaja

        If mostrarBaja Then
            ' A light red background marks Remove as available; otherwise the button returns to
            ' the system colors.
            btnDarDeBajaConcepto.BackColor = Color.FromArgb(250, 210, 210)
            btnDarDeBajaConcepto.ForeColor = Color.Maroon
        Else
            btnDarDeBajaConcepto.BackColor = SystemColors.Control
            btnDarDeBajaConcepto.ForeColor = SystemColors.ControlText
        End If
    End Sub

    Private Sub BtnAutorizarConcepto_Click(sender As Object, e As EventArgs)
        ' Autorización manual del concepto seleccionado; si estaba dado de baja, se restaura.
        If Not ValidarConceptoSeleccionado() Then Exit Sub

        ' InputBox returns an empty string when cancelled, so cancelling and leaving the reason
        ' blank both end at the required-reason message with nothing changed.
        Dim nota As String = InputBox("Motivo de la autorización:", "Autorizar concepto", "").Trim
        If String.IsNullOrWhiteSpace(nota) Then
            MessageBox.Show("El motivo es obligatorio.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Aplicar estado
        _conceptoAutorizadoActual = True
        ' The reason is kept in the form field so GuardarCaptura can write it together with the
        ' authorization.
        _notaAutorizacion = nota

        ' Authorizing a removed concept also restores it: the removed state is cleared, its reason
        ' is emptied and the removal is flagged for update.
        If _conceptoCanceladoActual Then
            _conceptoCanceladoActual = False
            _actualizarBaja = True
            _notaBaja = ""
        End If

        ' The order is fixed: state and flags first, then the button refresh so it reflects the
        ' new state, then the save.
        _actualizarAutorizacion = True
        Call ActualizarBtnAutorizarConcepto()
        Call GuardarCaptura()


    End Sub

    Private Sub BtnDarDeBajaConcepto_Click(sender As Object, e As EventArgs)
        ' Baja manual del concepto seleccionado, o retiro de su autorización si ya estaba autorizado.
        If Not ValidarConceptoSeleccionado() Then Exit Sub

        ' Si el concepto está autorizado, basta con confirmar para quitarle la autorizacion,
        ' sin escribir un motivo.
        If _conceptoAutorizadoActual Then
            ' Any answer other than No withdraws the authorization. The note is emptied and the
            ' flag is set so the save records the change, with no reason asked for.
            If MessageBox.Show("¿Quitar la autorización de este concepto?", "Prenomina", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.No Then
                _conceptoAutorizadoActual = False
                _notaAutorizacion = ""
                _actualizarAutorizacion = True
                Call ActualizarBtnAutorizarConcepto()
                Call GuardarCaptura()
            End If
        Else
            ' Solo los conceptos marcados como removibles en el catalogo se pueden dar de baja
            If Not _conceptoRemovibleActual Then
                ' A non-removable concept that is not authorized only gets this explanation; no
                ' state changes and nothing is saved.
                MessageBox.Show("Este concepto no está marcado como removible en su catálogo, así que no se puede quitar a mano." & Environment.NewLine & Environment.NewLine & "Si debería poder quitarse, márcalo como 'Removible' en Conceptos de nómina.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' Para dar de baja el concepto se pide un motivo obligatorio
                Dim notaBaja As String = InputBox("Motivo para quitar este concepto al empleado:", "Dar de baja concepto", "").Trim
                ' A blank or cancelled reason stops the removal and leaves every field as it was.
                If String.IsNullOrWhiteSpace(notaBaja) Then
                    MessageBox.Show("El motivo es obligatorio.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    ' Baja concepto
                    _conceptoCanceladoActual = True
                    _notaBaja = notaBaja
                    _actualizarBaja = True
                    Call ActualizarBtnAutorizarConcepto()
                    Call GuardarCaptura()
                End If
            End If
        End If
    End Sub

    Private Sub BtnConceptoUnico_Click(sender As Object, e As EventArgs)
        ' Agrega un bono o deduccion de una sola vez al empleado seleccionado, para las
        ' fechas del periodo de nomina actual.

        If dgvPrenomina.CurrentRow Is Nothing OrElse dgvPrenomina.CurrentRow.Cells("id_empleado").Value Is Nothing Then
            ' The one-time concept always needs an employee row from the main grid, not the detail
            ' grid.
            MessageBox.Show("Selecciona primero un empleado de la prenomina.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' An employee id that does not parse becomes 0, and the exit below then ends the handler
        ' without a message.
        Dim idEmpleado As Integer = ValorEntero(dgvPrenomina.CurrentRow.Cells("id_empleado").Value, 0)
        Dim empleado As String = dgvPrenomina.CurrentRow.Cells("empleado").Value.ToString

        If idEmpleado <= 0 Then Exit Sub

        ' If the period combo has no usable value, 0 is passed, and the query then matches only
        ' concepts whose id_periodo is 0 or NULL.
        Dim idPeriodo As Integer = ValorEntero(cboPeriodo.SelectedValue, 0)

        Dim elegido As ConceptoUnicoElegido = PedirConceptoUnico(idPeriodo, idEmpleado, empleado)
        ' An IdConcepto of 0 means the user cancelled or validation failed; the dialog has already
        ' shown any message.
        If elegido.IdConcepto <= 0 Then Exit Sub

        GuardarConceptoUnico(idEmpleado, empleado, elegido)
    End Sub

    ''' <summary>
    ''' Returns a choice whose IdConcepto stays 0 when loading fails, no concept is available, the
    ''' dialog is cancelled or the reason is blank, so callers only need to test that one value.
    ''' </summary>
    Private Function PedirConceptoUnico(idPeriodo As Integer, idEmpleado As Integer, empleado As String) As ConceptoUnicoElegido
        ' IdConcepto starts at 0, and the early returns below rely on it to signal that nothing
        ' was chosen.
        Dim elegido As New ConceptoUnicoElegido With {.IdConcepto = 0}

        Dim conceptos As New DataTable
        Try
            Using connection As MySqlConnection = variables.ObtenerConexion()
                connection.Open()
                ' AsegurarTablaCapturas is called on the open connection before the concept query
                ' runs.
                Call AsegurarTablaCapturas(connection)

                ' Conceptos activos del periodo, excepto los de tipo prestamo y los que el empleado
                ' ya tiene asignados dentro de las fechas del periodo.

                Dim sqlConceptos As String = "SELECT c.id, CONCAT(c.nombre, ' (', c.tipo, ')') AS descripcion, " & _
                   "c.tipo, c.valor, c.tipo_valor, IFNULL(c.editable_prenomina, 0) AS editable_prenomina " & _
                   "FROM conceptos_nomina c " & _
                   "WHERE c.activo = 1 " & _
                   "AND (c.id_periodo = @idPeriodo OR c.id_periodo IS NULL) " & _
                   "AND UPPER(IFNULL(c.tipo_aplicacion, '')) <> 'PRESTAMO' " & _
                   "AND NOT EXISTS (SELECT 1 FROM empleadosreal_conceptos_nomina a" & _
                   "                 WHERE a.id_empleado_real = @idEmpleado AND a.id_concepto_nomina = c.id AND a.activo = 1" & _
                   "                   AND (a.fecha_inicio IS NULL OR a.fecha_inicio <= @fin)" & _
                   "                   AND (a.fecha_fin IS NULL OR a.fecha_fin >= @inicio)) " & _
                   "ORDER BY c.tipo, c.nombre"

                ' The NOT EXISTS uses an overlap test in which a NULL start or end counts as
                ' open-ended. For a period from 01/03 to 15/03, an active assignment starting
                ' 10/03 with no end overlaps and hides the concept, while one that ended 28/02
                ' does not hide it.
                Using command As New MySqlCommand(sqlConceptos, connection)
                    command.Parameters.Add("@idPeriodo", MySqlDbType.Int32).Value = idPeriodo
                    command.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
                    ' Only the date part of the pickers is sent, so the time of day on the pickers
                    ' never narrows the overlap test.
                    command.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                    command.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date

                    Using adapter As New MySqlDataAdapter(command)
                        adapter.Fill(conceptos)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' On any database error the user sees the message and gets back the unchosen result,
            ' so the caller stops.
            MessageBox.Show("No se pudieron cargar los conceptos: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return elegido
        End Try

        ' An empty list ends the flow here with an explanation instead of opening an empty dialog.
        If conceptos.Rows.Count = 0 Then
            MessageBox.Show("No hay conceptos disponibles para agregarle a " & empleado & " en este periodo." &
                Environment.NewLine & Environment.NewLine &
                "Los que ya tiene asignados de forma permanente no se ofrecen aqui: esos se ajustan en el cuadro ""Valor/importe"" del detalle. Para uno nuevo, se da de alta en Conceptos de nomina.",
                "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return elegido
        End If

        ' Formulario para elegir el concepto, el importe y el motivo

        Dim dialogo As New Form With {.Text = "Bono/deduccion de una sola vez", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MaximizeBox = False, .MinimizeBox = False, .ClientSize = New Size(470, 250)}
        Dim lblEmpleado As New Label With {.Text = empleado & "   |   " & dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy"), .Location = New Point(15, 15), .AutoSize = True, .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)}
        Dim lblConcepto As New Label With {.Text = "Concepto", .Location = New Point(15, 50), .AutoSize = True}
        ' DropDownList blocks free text, so the selection is always one of the bound rows or
        ' nothing.
        Dim cboConcepto As New ComboBox With {.Location = New Point(15, 70), .Size = New Size(440, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        cboConcepto.DisplayMember = "descripcion"
        cboConcepto.ValueMember = "id"
        ' Binding the DataTable makes every combo item a DataRowView, which is why the code below
        ' reads the columns with TryCast.
        cboConcepto.DataSource = conceptos
        Dim lblImporte As New Label With {.Text = "Importe", .Location = New Point(15, 105), .AutoSize = True}
        ' The importe box keeps the default Minimum of 0 and allows values from 0 to 1,000,000
        ' with two decimals, so the importe cannot be negative.
        Dim numImporte As New NumericUpDown With {.Location = New Point(15, 125), .Size = New Size(140, 24), .DecimalPlaces = 2, .Maximum = 1000000D}
        Dim lblImporteInfo As New Label With {.Location = New Point(165, 128), .Size = New Size(290, 34), .ForeColor = Color.DimGray}
        Dim lblMotivo As New Label With {.Text = "Motivo", .Location = New Point(15, 160), .AutoSize = True}
        Dim txtMotivo As New TextBox With {.Location = New Point(15, 180), .Size = New Size(440, 24)}
        Dim btnAceptar As New Button With {.Text = "Agregar", .Location = New Point(275, 212), .Size = New Size(85, 28), .DialogResult = DialogResult.OK}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(370, 212), .Size = New Size(85, 28), .DialogResult = DialogResult.Cancel}

        ' Muestra el valor del catalogo del concepto elegido y habilita el importe solo si es editable
        Dim actualizarImporte As Action = Sub()
                                              ' Runs on every change of selection. Editable
                                              ' concepts get an enabled box prefilled with the
                                              ' catalog value; other concepts get a locked box and
                                              ' an explanation that depends on tipo_valor.
                                              Dim fila As DataRowView = TryCast(cboConcepto.SelectedItem, DataRowView)
                                              If fila Is Nothing Then Exit Sub
                                              Dim fijoValor As String = fila("tipo_valor").ToString
                                              Dim editable As Boolean = ValorBooleano(fila("editable_prenomina"))
                                              numImporte.Enabled = editable
                                              If editable Then
                                                  ' The catalog value is clamped into the box range.
                                                  ' For example, a catalog value of 1,500,000 is shown
                                                  ' as 1,000,000, and a negative one is shown as 0.
                                                  numImporte.Value = Math.Min(numImporte.Maximum, Math.Max(numImporte.Minimum, ValorDecimal(fila("valor"))))
                                                  lblImporteInfo.Text = "Fijo del catalogo: " & ValorDecimal(fila("valor")).ToString("N2") & " " & fijoValor & ". Puedes cambiarlo para este bono o esta deduccion."
                                              ElseIf fijoValor.Equals("%", StringComparison.OrdinalIgnoreCase) Then
                                                  ' Non-editable concepts leave the box at its last
                                                  ' value, but that value is not used: the catalog
                                                  ' value is stored in the choice instead.
                                                  lblImporteInfo.Text = "El valor de este concepto es un porcentaje del sueldo, no un importe fijo editable."
                                              ElseIf fijoValor.Equals("Por cantidad", StringComparison.OrdinalIgnoreCase) Then
                                                  lblImporteInfo.Text = "El valor de este concepto depende de la cantidad o referencia que se capture en la prenomina."
                                              Else
                                                  lblImporteInfo.Text = "El valor de este concepto lo calcula el sistema segun la regla asignada al empleado."
                                              End If
                                          End Sub
        ' The handler is attached after DataSource is set, so the first selection does not raise
        ' it and the explicit call below fills the info for the first row.
        AddHandler cboConcepto.SelectedIndexChanged, Sub(senderCombo, eCombo) actualizarImporte.Invoke()
        actualizarImporte.Invoke()

        dialogo.Controls.AddRange(New Control() {lblEmpleado, lblConcepto, cboConcepto, lblImporte, numImporte, lblImporteInfo, lblMotivo, txtMotivo, btnAceptar, btnCancelar})
        ' Enter acts as Agregar and Escape as Cancelar; both buttons close the dialog through
        ' their DialogResult.
        dialogo.AcceptButton = btnAceptar
        dialogo.CancelButton = btnCancelar

        ' The Using disposes the dialog and its controls, so every value is read from them inside
        ' this block.
        Using dialogo
            ' Any close other than Agregar returns the unchosen result.
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then Return elegido

            Dim filaElegida As DataRowView = TryCast(cboConcepto.SelectedItem, DataRowView)
            If filaElegida Is Nothing Then Return elegido

            Dim motivo As String = txtMotivo.Text.Trim
            ' A blank reason closes the flow and nothing is saved; the user has to open the dialog
            ' again.
            If String.IsNullOrWhiteSpace(motivo) Then
                MessageBox.Show("El motivo es obligatorio: es lo que explica este pago cuando se revise la nomina despues.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return elegido
            End If

            ' Fields are filled only after every check passes, so a partly filled choice is never
            ' returned.
            elegido.IdConcepto = ValorEntero(filaElegida("id"), 0)
            elegido.Nombre = filaElegida("descripcion").ToString
            elegido.Editable = ValorBooleano(filaElegida("editable_prenomina"))
            ' Only editable concepts take the typed importe; the others use the catalog value,
            ' which is used in the log text.
            elegido.Importe = If(elegido.Editable, numImporte.Value, ValorDecimal(filaElegida("valor")))
            elegido.Motivo = motivo
        End Using

        Return elegido

    End Function

    ''' <summary>
    ''' Stores the choice as an approved capture of the employee for the picker dates and writes a
    ''' log entry in the same transaction. After the commit it recalculates that employee and
    ''' concept.
    ''' </summary>
    Private Sub GuardarConceptoUnico(idEmpleado As Integer, empleado As String, elegido As ConceptoUnicoElegido)
        Try
            Using connection As MySqlConnection = variables.ObtenerConexion()
                connection.Open()
                ' Both helper calls run on the open connection before the transaction starts.
                Call AsegurarTablaCapturas(connection)
                Call AsegurarTablaBitacora(connection)

                ' El bono o deduccion se guarda como captura aprobada del empleado para las fechas
                ' del periodo, con el importe y el motivo capturados, y se registra en la bitacora.

                Dim sqlInsert As String = "INSERT INTO prenomina_capturas(id_empleado_real, id_concepto_nomina, fecha_inicio, fecha_fin, valor, factor, " & _
                       "aprobado_regla, autorizo_nota, autorizo_usuario, cancelado, cancelado_nota, cancelado_usuario, activo) " & _
                       "VALUES(@idEmpleado, @idConcepto, @inicio, @fin, @valor, NULL, " & _
                       "1, @nota, @usuario, 0, NULL, NULL, 1) " & _
                       "ON DUPLICATE KEY UPDATE valor=@valor, aprobado_regla=1, autorizo_nota=@nota, autorizo_usuario=@usuario, cancelado=0, activo=1, updated_at=NOW()"

                ' The insert, the id lookup and the log entry commit together. If any of them
                ' throws before Commit, disposing the uncommitted transaction rolls the work back.
                Using transaccion As MySqlTransaction = connection.BeginTransaction()
                    Using command As New MySqlCommand(sqlInsert, connection, transaccion)
                        command.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
                        command.Parameters.Add("@idConcepto", MySqlDbType.Int32).Value = elegido.IdConcepto
                        command.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                        command.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                        ' For non-editable concepts the stored valor is NULL even though the log
                        ' shows the catalog importe.
                        command.Parameters.Add("@valor", MySqlDbType.Decimal).Value = If(elegido.Editable, CType(elegido.Importe, Object), DBNull.Value)
                        command.Parameters.Add("@nota", MySqlDbType.VarChar).Value = elegido.Motivo
                        command.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = Sesion.NombreUsuarioActual
                        command.ExecuteNonQuery()
                    End Using

                    Dim idCapturaUnica As Integer = 0
                    ' The id is looked up by employee, concept and dates, so the same query finds
                    ' the row whether the statement inserted it or updated an existing one.
                    Using commandPrenomina As New MySqlCommand("SELECT id FROM prenomina_capturas " & _
                             "WHERE id_empleado_real=@idEmpleado AND id_concepto_nomina=@idConcepto " & _
                             "AND fecha_inicio=@inicio AND fecha_fin=@fin LIMIT 1", connection, transaccion)
                        commandPrenomina.Parameters.Add("@idEmpleado", MySqlDbType.Int32).Value = idEmpleado
                        commandPrenomina.Parameters.Add("@idConcepto", MySqlDbType.Int32).Value = elegido.IdConcepto
                        commandPrenomina.Parameters.Add("@inicio", MySqlDbType.Date).Value = dtpInicio.Value.Date
                        commandPrenomina.Parameters.Add("@fin", MySqlDbType.Date).Value = dtpFin.Value.Date
                        ' If no row is found, 0 is logged as the record id.
                        idCapturaUnica = ValorEntero(commandPrenomina.ExecuteScalar(), 0)
                    End Using

                    ' The log call gets the same transaction, so the entry exists only if the
                    ' capture is committed.
                    Call RegistrarBitacora(connection, "CONCEPTO_UNICO_PRENOMINA", "prenomina_capturas", idCapturaUnica, "Bono/deduccion de una sola vez. Empleado: " & empleado & ", concepto: " & elegido.Nombre & ", periodo: " & dtpInicio.Value.Date.ToString("dd/MM/yyyy") & " - " & dtpFin.Value.Date.ToString("dd/MM/yyyy") & ", importe: " & elegido.Importe.ToString("N2") & ", motivo: " & elegido.Motivo, transaccion)
                    transaccion.Commit()
                End Using
            End Using

            ' Recalculation runs only after the commit. If it throws, the same error message
            ' appears even though the capture is already saved.
            Call CalcularPrenomina(idEmpleado, elegido.IdConcepto)
        Catch ex As Exception
            MessageBox.Show("No se pudo agregar el concepto: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without a message when either grid has no current row, and with a message when
    ''' the detail row has no valid concept id.
    ''' </summary>
    Private Function ValidarConceptoSeleccionado() As Boolean
        If dgvPrenomina.CurrentRow Is Nothing OrElse dgvDetalle.CurrentRow Is Nothing Then Return False
        If ValorEntero(dgvDetalle.CurrentRow.Cells("id_concepto").Value, 0) <= 0 Then
            MessageBox.Show("Selecciona un concepto del detalle.", "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

    ' Resalta los empleados cuya prenomina fue topada: se pinta la fila en rojo y cada celda
    ' muestra el aviso del tope.
    Private Sub ResaltarTopados()
        ' Grids without a tope column are left unchanged.
        If Not dgvPrenomina.Columns.Contains("tope") Then Exit Sub

        ' La columna solo se muestra cuando hay algun empleado topado.
        Dim hayTopados As Boolean = False
        ' The first pass only decides whether the tope column is shown; it stops at the first row
        ' with a non-empty warning.
        For Each fila As DataGridViewRow In dgvPrenomina.Rows
            If fila.IsNewRow Then Continue For
            If If(fila.Cells("tope").Value, "").ToString() <> "" Then
                hayTopados = True
                Exit For
            End If
        Next
        ' When no employee was capped, the column is hidden and no row is restyled.
        dgvPrenomina.Columns("tope").Visible = hayTopados

        If Not hayTopados Then Exit Sub

        ' The second pass styles only capped rows, using the same red tones as the uncovered-debt
        ' rows in the detail.
        For Each fila As DataGridViewRow In dgvPrenomina.Rows
            If fila.IsNewRow Then Continue For
            Dim aviso As String = If(fila.Cells("tope").Value, "").ToString()
            If aviso = "" Then Continue For

            fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 214, 214)
            fila.DefaultCellStyle.ForeColor = Color.FromArgb(150, 0, 0)
            fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(240, 170, 170)
            fila.DefaultCellStyle.SelectionForeColor = Color.FromArgb(150, 0, 0)

            For Each celda As DataGridViewCell In fila.Cells
                ' Each cell of the row gets the warning text followed by the explanation that the
                ' net pay cannot be negative.
                celda.ToolTipText = aviso & ". El neto no puede salir negativo: se cobro lo que alcanzo."
            Next
        Next
    End Sub


    ''' <summary>
    ''' The checks run in a fixed order and the first match wins. A row whose observacion contains
    ''' "No aplica" stays pink even if its tipo is INFO, and a perception of 100 whose observacion
    ''' starts with "Autorizado" turns yellow, not green.
    ''' </summary>
    Private Sub ResaltarDetalle()
        For Each fila As DataGridViewRow In dgvDetalle.Rows
            If fila.IsNewRow Then Continue For

            Dim tipo As String = If(fila.Cells("tipo").Value, "").ToString()
            Dim observacion As String = If(fila.Cells("observacion").Value, "").ToString()
            Dim importeFila As Decimal = ValorDecimal(fila.Cells("importe").Value)

            ' The debt text is matched anywhere in observacion without regard to case, so "...no
            ' alcanza..." in the middle of a note also triggers the red style.
            If observacion.IndexOf("no alcanza", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
               observacion.IndexOf("NO SE COBRO COMPLETO", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Deuda que el recibo no pudo cubrir completa: se marca igual que un empleado topado.
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 214, 214)
                ' The red row colors here match the ones ResaltarTopados uses.
                fila.DefaultCellStyle.ForeColor = Color.FromArgb(150, 0, 0)
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(240, 170, 170)
                fila.DefaultCellStyle.SelectionForeColor = Color.FromArgb(150, 0, 0)
            ElseIf observacion.IndexOf("No aplica", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' El concepto no aplica al empleado.
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 230, 230)
                ' Checked after the debt case, so a row that is both uncovered and not applicable
                ' keeps the stronger red.
                fila.DefaultCellStyle.ForeColor = Color.Maroon
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(245, 190, 190)
                fila.DefaultCellStyle.SelectionForeColor = Color.Maroon
            ElseIf tipo.Equals("INFO", StringComparison.OrdinalIgnoreCase) Then
                ' Conceptos informativos: van marcados distinto para que no se confundan con un
                ' importe de nomina.
                fila.DefaultCellStyle.BackColor = Color.FromArgb(225, 235, 255)
                ' INFO rows are tested before the perception and deduction checks, so an
                ' informative row never takes the green or orange colors.
                fila.DefaultCellStyle.ForeColor = Color.FromArgb(40, 70, 160)
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(195, 210, 245)
                fila.DefaultCellStyle.SelectionForeColor = Color.FromArgb(40, 70, 160)
            ElseIf modConceptoNomina.EsPercepcion(tipo) AndAlso importeFila > 0D AndAlso observacion.StartsWith("Autorizado", StringComparison.OrdinalIgnoreCase) Then
                ' Percepciones pagadas por autorizacion manual.
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 210)
                ' Manually authorized perceptions are caught here before the general green case,
                ' and only when their importe is above zero.
                fila.DefaultCellStyle.ForeColor = Color.FromArgb(140, 90, 0)
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(245, 225, 160)
                fila.DefaultCellStyle.SelectionForeColor = Color.FromArgb(140, 90, 0)
            ElseIf modConceptoNomina.EsPercepcion(tipo) AndAlso importeFila > 0D Then
                ' Percepciones con importe
                fila.DefaultCellStyle.BackColor = Color.FromArgb(226, 245, 226)
                ' A perception with an importe of 0 or less matches none of the branches and keeps
                ' the grid colors.
                fila.DefaultCellStyle.ForeColor = Color.DarkGreen
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(190, 230, 190)
                fila.DefaultCellStyle.SelectionForeColor = Color.DarkGreen
            ElseIf modConceptoNomina.EsDeduccion(tipo) AndAlso importeFila > 0D Then
                ' Deducciones con importe
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 238, 220)
                ' Which tipo values count as perception or deduction is decided by
                ' modConceptoNomina.
                fila.DefaultCellStyle.ForeColor = Color.FromArgb(140, 70, 0)
                fila.DefaultCellStyle.SelectionBackColor = Color.FromArgb(255, 215, 170)
                fila.DefaultCellStyle.SelectionForeColor = Color.FromArgb(140, 70, 0)
            End If
            ' El resto (deducciones o percepciones sin importe) queda con el color normal de la tabla.
        Next
    End Sub

    ''' <summary>
    ''' Returns horaDefault for Nothing, DBNull or text that TimeSpan cannot parse. For example,
    ''' "abc" gives the default.
    ''' </summary>
    Private Function ObtenerHora(valor As Object, horaDefault As TimeSpan) As TimeSpan
        Dim hora As TimeSpan = horaDefault

        If valor Is Nothing OrElse IsDBNull(valor) Then Return hora

        ' TryParse sets its output to zero when it fails, so the default has to be assigned again
        ' instead of relying on its earlier value.
        If Not TimeSpan.TryParse(valor.ToString(), hora) Then hora = horaDefault
        Return hora
    End Function

    ''' <summary>
    ''' Each half day subtracts half a day's pay, using the daily wage from CalcularSueldoDiario.
    ''' For example, a daily wage of 400 and 3 half days gives 400 × 0.5 × 3 = 600; zero or negative
    ''' half days give 0.
    ''' </summary>
    Private Function CalcularDescuentoMediosDias(sueldo As Decimal, tipoPago As String, empleado As DataRow, asistencia As AsistenciaPeriodo) As Decimal
        If asistencia.MediosDias <= 0 Then Return 0D

        Return CalcularSueldoDiario(sueldo, tipoPago, empleado, asistencia) * 0.5D * asistencia.MediosDias
    End Function

    ''' <summary>
    ''' Overtime is paid at twice the hourly rate, with the hourly rate taken from the daily wage
    ''' over a fixed 8-hour day. For example, a daily wage of 480 gives 60 per hour, and 3 extra
    ''' hours give 3 × 60 × 2 = 360.
    ''' </summary>
    Private Function CalcularPagoHorasExtras(sueldo As Decimal, tipoPago As String, empleado As DataRow, asistencia As AsistenciaPeriodo) As Decimal
        If asistencia.HorasExtras <= 0D Then Return 0D

        Dim horasJornada As Decimal = 8D
        Dim sueldoHora As Decimal = CalcularSueldoDiario(sueldo, tipoPago, empleado, asistencia) / horasJornada

        Return asistencia.HorasExtras * sueldoHora * 2D
    End Function

    ''' <summary>
    ''' Nothing, DBNull, empty or unreadable values all become 0. NumberStyles.Any also accepts
    ''' signs, currency symbols and group separators.
    ''' </summary>
    Private Function ValorDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D

        Dim resultado As Decimal
        ' The current culture is tried first, so a Decimal cell turned into text with that culture
        ' reads back the same value; invariant parsing is only the fallback.
        If Decimal.TryParse(valor.ToString(), NumberStyles.Any, CultureInfo.CurrentCulture, resultado) Then Return resultado
        If Decimal.TryParse(valor.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, resultado) Then Return resultado
        Return 0D
    End Function

    ''' <summary>
    ''' Uses the default integer style, so text with a decimal point fails. For example, "5.00" from
    ''' a decimal cell returns defaultValue, not 5.
    ''' </summary>
    Private Function ValorEntero(valor As Object, Optional defaultValue As Integer = 0) As Integer
        If valor Is Nothing OrElse IsDBNull(valor) Then Return defaultValue

        Dim resultado As Integer
        If Integer.TryParse(valor.ToString(), resultado) Then Return resultado
        Return defaultValue
    End Function

    Private Function ValorBooleano(valor As Object) As Boolean
        If valor Is Nothing OrElse IsDBNull(valor) Then Return False
        ' Real Boolean values pass through unchanged.
        If TypeOf valor Is Boolean Then Return CBool(valor)
        Dim resultado As Integer
        ' Numeric text counts as true when it is non-zero, so "1" and "-1" are true and "0" is
        ' false.
        If Integer.TryParse(valor.ToString(), resultado) Then Return resultado <> 0
        Dim texto = valor.ToString().Trim()
        ' Only SI, TRUE and VERDADERO count as true, without regard to case. Any other text,
        ' including the accented "Sí", is false.
        Return texto.Equals("SI", StringComparison.OrdinalIgnoreCase) OrElse texto.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse texto.Equals("VERDADERO", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
