Imports MySql.Data.MySqlClient

''' <summary>
''' Jornada calculada por empleado y dia (rh_jornadas): entrada, salida, minutos trabajados, de
''' retardo y extra, a partir de las checadas, del turno en vigor (o del horario de la ficha) y
''' de las reglas de marcas del dia (modMarcasDelDia).
''' </summary>
Public Class rhJornadas
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
    ''' <summary>
    ''' The default range, six days back through dtpHasta's default of the current date, covers
    ''' seven days inclusive.
    ''' </summary>
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110, .Value = Date.Today.AddDays(-6)}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Private ReadOnly btnConsultar As New Button() With {.Text = "Consultar", .Width = 100}
    Private ReadOnly btnRecalcular As New Button() With {.Text = "Recalcular", .Width = 100}
    Private ReadOnly dgv As New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}

    Protected Overrides Sub OnLoad(e As EventArgs)
        Text = "Jornadas" : ClientSize = New Size(1000, 600)
        Dim barra As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(8)}
        barra.Controls.AddRange({New Label() With {.Text = "Sucursal", .AutoSize = True}, cboSucursal, New Label() With {.Text = "Del", .AutoSize = True}, dtpDesde,
                                 New Label() With {.Text = "al", .AutoSize = True}, dtpHasta, btnConsultar, btnRecalcular})
        Controls.Add(dgv) : Controls.Add(barra)
        Using cn = ObtenerConexion()
            cn.Open()
            ' The table is created if needed before the window queries it.
            modEstructuraTablas.AsegurarTabla(cn, "rh_jornadas")
            Using da As New MySqlDataAdapter("SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 ORDER BY nombre", cn)
                Dim dt As New DataTable()
                da.Fill(dt)
                cboSucursal.DisplayMember = "nombre" : cboSucursal.ValueMember = "id" : cboSucursal.DataSource = dt
            End Using
        End Using
        AddHandler btnConsultar.Click, Sub() Consultar()
        ' Recalcular runs for every active employee of the branch on every day from Del to al
        ' inclusive, all on one connection. For example, 5 employees over 7 days make 35 calls.
        AddHandler btnRecalcular.Click, Sub()
                                            Cursor = Cursors.WaitCursor
                                            Using cn = ObtenerConexion()
                                                cn.Open()
                                                For Each idEmp In EmpleadosDeSucursal(cn)
                                                    Dim f = dtpDesde.Value.Date
                                                    While f <= dtpHasta.Value.Date
                                                        Recalcular(cn, idEmp, f)
                                                        f = f.AddDays(1)
                                                    End While
                                                Next
                                            End Using
                                            Cursor = Cursors.Default
                                            Consultar()
                                        End Sub
        TemaVisual.AplicarTema(Me)
        MyBase.OnLoad(e)
    End Sub

    Private Function EmpleadosDeSucursal(cn As MySqlConnection) As List(Of Integer)
        Dim ids As New List(Of Integer)
        Using cmd As New MySqlCommand("SELECT id FROM empleadosreal WHERE id_sucursal=@s AND IFNULL(activo,1)=1", cn)
            ' When no branch is selected, the branch filter becomes 0.
            cmd.Parameters.AddWithValue("@s", If(cboSucursal.SelectedValue, 0))
            Using rd = cmd.ExecuteReader()
                While rd.Read() : ids.Add(rd.GetInt32(0)) : End While
            End Using
        End Using
        Return ids
    End Function

    Private Sub Consultar()
        Using cn = ObtenerConexion()
            cn.Open()
            Using da As New MySqlDataAdapter("SELECT j.fecha AS Fecha, TRIM(CONCAT(e.nombre,' ',IFNULL(e.apellido,''))) AS Empleado, IFNULL(t.nombre,'(horario de la ficha)') AS Turno, " &
                                             "TIME(j.entrada_real) AS Entrada, TIME(j.salida_real) AS Salida, j.minutos_trabajados AS Trabajados, j.minutos_retardo AS Retardo, " &
                                             "j.minutos_extra AS Extra, j.estado AS Estado, IF(j.cerrada=1,'Si','') AS Cerrada " &
                                             "FROM rh_jornadas j JOIN empleadosreal e ON e.id=j.id_empleado_real LEFT JOIN rh_turnos t ON t.id=j.id_turno " &
                                             "WHERE e.id_sucursal=@s AND j.fecha BETWEEN @d AND @h ORDER BY j.fecha, Empleado", cn)
                da.SelectCommand.Parameters.AddWithValue("@s", If(cboSucursal.SelectedValue, 0))
                da.SelectCommand.Parameters.AddWithValue("@d", dtpDesde.Value.Date)
                ' BETWEEN includes both ends and compares whole dates here, so dtpHasta is passed
                ' unchanged. The checadas queries instead use the next day with <.
                da.SelectCommand.Parameters.AddWithValue("@h", dtpHasta.Value.Date)
                Dim dt As New DataTable()
                da.Fill(dt)
                dgv.DataSource = dt
            End Using
        End Using
    End Sub

    ''' <summary>Calcula y guarda la jornada de un empleado en una fecha (una jornada cerrada no se toca).</summary>
    Friend Shared Sub Recalcular(cn As MySqlConnection, idEmpleado As Integer, fecha As Date)
        ' Recalcular is Shared and can be called from outside this form, so it checks the table
        ' itself.
        modEstructuraTablas.AsegurarTabla(cn, "rh_jornadas")
        ' Horario: el del turno en vigor ese dia de la semana, o el de la ficha del empleado.
        Dim entrada, salida As TimeSpan, tolerancia, comidaTurno As Integer, descanso As Boolean
        ' The default of 30 is replaced once the employee row is read. A shift id above 0 means a
        ' shift applies on that date and overrides the schedule on the employee's record.
        Dim entradaValida As Integer = 30, idTurno = rhTurnos.TurnoVigente(cn, idEmpleado, fecha)
        Using cmd As New MySqlCommand("SELECT e.hora_entrada, e.hora_salida, IFNULL(e.tolerancia_min,10), IFNULL(e.dia_descanso,0), IFNULL(s.entrada_valida_min,30) FROM empleadosreal e LEFT JOIN sucursales s ON s.id=e.id_sucursal WHERE e.id=@e", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            Using rd = cmd.ExecuteReader()
                ' For an unknown employee, nothing is calculated and no row is written.
                If Not rd.Read() Then Return
                ' Missing times fall back to 7:30 and 17:00, and tolerance falls back to 10
                ' minutes. The rest day is a DayOfWeek number, so the default of 0 makes Sunday
                ' the rest day.
                entrada = If(rd.IsDBNull(0), New TimeSpan(7, 30, 0), rd.GetTimeSpan(0))
                salida = If(rd.IsDBNull(1), New TimeSpan(17, 0, 0), rd.GetTimeSpan(1))
                tolerancia = rd.GetInt32(2) : descanso = rd.GetInt32(3) = CInt(fecha.DayOfWeek) : entradaValida = rd.GetInt32(4)
            End Using
        End Using
        If idTurno > 0 Then
            ' The LEFT JOIN still returns the shift when it has no detail row for this weekday. In
            ' that case es_descanso is NULL, which means no rest day, and the employee record's
            ' times remain. The meal minutes count only when descuenta_comida=1.
            Using cmd As New MySqlCommand("SELECT t.tolerancia_retardo_min, d.es_descanso, d.hora_entrada, d.hora_salida, IF(t.descuenta_comida=1, d.minutos_comida, 0) FROM rh_turnos t LEFT JOIN rh_turno_detalle d ON d.id_turno=t.id AND d.dia_semana=@d WHERE t.id=@t", cn)
                cmd.Parameters.AddWithValue("@t", idTurno) : cmd.Parameters.AddWithValue("@d", CInt(fecha.DayOfWeek))
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        tolerancia = rd.GetInt32(0)
                        ' When a shift applies, its own rest-day rule replaces the employee
                        ' record's rest day completely.
                        descanso = Not rd.IsDBNull(1) AndAlso rd.GetInt32(1) = 1
                        If Not rd.IsDBNull(2) Then entrada = rd.GetTimeSpan(2)
                        If Not rd.IsDBNull(3) Then salida = rd.GetTimeSpan(3)
                        comidaTurno = If(rd.IsDBNull(4), 0, Convert.ToInt32(rd(4)))
                    End If
                End Using
            End Using
        End If
        Dim marcas As New List(Of TimeSpan)
        ' The day is taken as a half-open range from midnight to the next midnight, and only the
        ' time of day of each mark is kept.
        Using cmd As New MySqlCommand("SELECT fecha_hora FROM checadas WHERE id_empleado=@e AND fecha_hora>=@f AND fecha_hora<@f2", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado) : cmd.Parameters.AddWithValue("@f", fecha.Date) : cmd.Parameters.AddWithValue("@f2", fecha.Date.AddDays(1))
            Using rd = cmd.ExecuteReader()
                While rd.Read() : marcas.Add(rd.GetDateTime(0).TimeOfDay) : End While
            End Using
        End Using
        ' Un permiso activo del empleado que cubre el dia: la jornada queda ligada a el.
        Dim idPermiso As Object
        ' When several active permissions cover the date, the one with the highest id is used. No
        ' match gives DBNull, which is both the sentinel for the estado check and the value stored
        ' in id_permiso_empleado.
        Using cmd As New MySqlCommand("SELECT id FROM permisos_empleados WHERE id_empleado_real=@e AND estado='ACTIVO' AND @f BETWEEN fecha_inicio AND fecha_fin ORDER BY id DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado) : cmd.Parameters.AddWithValue("@f", fecha.Date)
            idPermiso = If(cmd.ExecuteScalar(), DBNull.Value)
        End Using
        ' The arrival limit is the entry time plus the tolerance. For example, 7:30 with 10
        ' minutes gives 7:40.
        Dim dia = modMarcasDelDia.ClasificarDia(marcas, New modMarcasDelDia.ConfigJornada With {
            .LimiteLlegada = entrada.Add(TimeSpan.FromMinutes(tolerancia)), .EntradaValidaMin = entradaValida,
            .HoraSalida = salida, .ValidaComida = True})
        Dim m = dia.Marcas
        Dim trabajados = 0, retardo = 0, extra = 0, estado As String
        ' Lateness is counted from the scheduled entry, not from the limit. With 7:30 and 10
        ' minutes of tolerance, arriving at 7:45 gives 15 minutes, while arriving at exactly 7:40
        ' gives 0 because the comparison is strict.
        If m.TieneEntrada AndAlso m.Entrada > entrada.Add(TimeSpan.FromMinutes(tolerancia)) Then retardo = CInt(Math.Floor((m.Entrada - entrada).TotalMinutes))
        If m.JornadaMedible Then
            ' The meal measured from the marks wins over the shift's meal minutes. For example,
            ' 7:30 to 17:00 is 570 minutes, and subtracting a 60-minute meal gives 510. Overtime
            ' is counted from the scheduled exit, so leaving at 17:20 gives 20 minutes and an
            ' early exit gives 0.
            trabajados = CInt(Math.Floor((m.Salida - m.Entrada).TotalMinutes)) - If(dia.TieneComida, dia.ComidaMinutos, comidaTurno)
            extra = Math.Max(0, CInt(Math.Floor((m.Salida - salida).TotalMinutes)))
        End If
        ' A rest day outranks a permission, and FALTA applies only when there are no marks and
        ' neither a rest day nor a permission. A rest day that has marks is still rated COMPLETA
        ' or RETARDO.
        If marcas.Count = 0 Then
            estado = If(descanso, "DESCANSO", If(IsDBNull(idPermiso), "FALTA", "PERMISO"))
        ElseIf Not m.JornadaMedible Then
            estado = "INCOMPLETA"
        Else
            estado = If(retardo > 0, "RETARDO", "COMPLETA")
        End If
        ' When the insert hits an existing row through a unique key, every column, including
        ' recalculada_at, keeps its old value if cerrada=1. That is what freezes a closed day
        ' against later recalculations.
        Using cmd As New MySqlCommand("INSERT INTO rh_jornadas (id_empleado_real, fecha, id_turno, entrada_real, salida_real, minutos_trabajados, minutos_retardo, minutos_extra, estado, id_permiso_empleado, recalculada_at) " &
                                      "VALUES (@e,@f,@t,@en,@sa,@tr,@re,@ex,@es,@p,NOW()) ON DUPLICATE KEY UPDATE id_turno=IF(cerrada=1,id_turno,@t), entrada_real=IF(cerrada=1,entrada_real,@en), " &
                                      "salida_real=IF(cerrada=1,salida_real,@sa), minutos_trabajados=IF(cerrada=1,minutos_trabajados,@tr), minutos_retardo=IF(cerrada=1,minutos_retardo,@re), " &
                                      "minutos_extra=IF(cerrada=1,minutos_extra,@ex), estado=IF(cerrada=1,estado,@es), id_permiso_empleado=IF(cerrada=1,id_permiso_empleado,@p), recalculada_at=IF(cerrada=1,recalculada_at,NOW())", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado) : cmd.Parameters.AddWithValue("@f", fecha.Date)
            cmd.Parameters.AddWithValue("@t", If(idTurno > 0, CObj(idTurno), DBNull.Value))
            ' Stored entry and exit times are full datetimes rebuilt from the date plus the time
            ' of day. A missing mark is stored as NULL.
            cmd.Parameters.AddWithValue("@en", If(m.TieneEntrada, CObj(fecha.Date.Add(m.Entrada)), DBNull.Value))
            cmd.Parameters.AddWithValue("@sa", If(m.TieneSalida, CObj(fecha.Date.Add(m.Salida)), DBNull.Value))
            ' A negative worked total, such as a meal longer than the span between marks, is
            ' stored as 0.
            cmd.Parameters.AddWithValue("@tr", Math.Max(0, trabajados)) : cmd.Parameters.AddWithValue("@re", retardo)
            cmd.Parameters.AddWithValue("@ex", extra) : cmd.Parameters.AddWithValue("@es", estado) : cmd.Parameters.AddWithValue("@p", idPermiso)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
