Imports MySql.Data.MySqlClient

''' <summary>
''' Turnos: horario por dia de la semana (rh_turno_detalle, dia 0=domingo ... 6=sabado) y su
''' asignacion a empleados con vigencia (rh_empleado_turnos).
''' </summary>
Public Class rhTurnos
    Inherits FormCatalogo

    ''' <summary>
    ''' Adding rows is disabled so the grid keeps exactly seven rows, one per dia_semana, which
    ''' CargarDias and DespuesDeGuardar index by position.
    ''' </summary>
    Private ReadOnly dgvDias As New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly cboEmpleado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Private ReadOnly btnAsignar As New Button() With {.Text = "Asignar turno", .Width = 120}
    ''' <summary>
    ''' Indexed by dia_semana, so 0 is Sunday and 6 is Saturday.
    ''' </summary>
    Private Shared ReadOnly NombresDia As String() = {"Domingo", "Lunes", "Martes", "Miercoles", "Jueves", "Viernes", "Sabado"}

    Public Sub New()
        Text = "Turnos y horarios" : Tabla = "rh_turnos" : OrdenLista = "nombre"
        Campo("clave", "Clave")
        Campo("nombre", "Nombre")
        ' Defaults of 10 and 30 minutes are what a new turno shows before anything is typed.
        Campo("tolerancia_retardo_min", "Tolerancia de retardo (min)", "ENTERO", 10)
        Campo("minutos_falta", "Minutos tarde que cuentan como falta", "ENTERO", 30)
        Campo("descuenta_comida", "Descuenta la comida", "SINO", 0)
        Campo("activo", "Activo", "SINO", 1)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        Dim abajo As New Panel() With {.Dock = DockStyle.Bottom, .Height = 260}
        Dim asignar As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .AutoSize = True, .Padding = New Padding(8)}
        asignar.Controls.AddRange({New Label() With {.Text = "Empleado", .AutoSize = True}, cboEmpleado,
                                   New Label() With {.Text = "Vigente desde", .AutoSize = True}, dtpDesde, btnAsignar})
        abajo.Controls.Add(dgvDias) : abajo.Controls.Add(asignar)
        Controls.Add(abajo)
        Using cn = ObtenerConexion()
            cn.Open()
            For Each t In {"rh_turno_detalle", "rh_empleado_turnos"}
                modEstructuraTablas.AsegurarTabla(cn, t)
            Next
            ' IFNULL keeps a missing apellido from making the whole name NULL, and TRIM drops the
            ' trailing space, so "Ana" plus NULL shows as "Ana".
            Using da As New MySqlDataAdapter("SELECT id, TRIM(CONCAT(nombre,' ',IFNULL(apellido,''))) AS nombre FROM empleadosreal WHERE IFNULL(activo,1)=1 ORDER BY nombre", cn)
                Dim dt As New DataTable()
                da.Fill(dt)
                cboEmpleado.DisplayMember = "nombre" : cboEmpleado.ValueMember = "id" : cboEmpleado.DataSource = dt
            End Using
        End Using
        ' Nothing happens while idActual is 0 or no employee is chosen, so the turno must be saved
        ' and shown before it can be assigned.
        AddHandler btnAsignar.Click, Sub()
                                         If idActual = 0 OrElse cboEmpleado.SelectedValue Is Nothing Then Return
                                         Using cn = ObtenerConexion()
                                             cn.Open()
                                             ' Only the date part is passed, so the hour of the
                                             ' picker never reaches vigencia_desde.
                                             AsignarTurno(cn, CInt(cboEmpleado.SelectedValue), idActual, dtpDesde.Value.Date)
                                         End Using
                                         MessageBox.Show("Turno asignado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                     End Sub
        ' Runs after the extra controls and employee list are in place.
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' A cleared form gets the default week, so a new turno always has seven day rows to save.
    ''' </summary>
    Protected Overrides Sub Limpiar()
        MyBase.Limpiar()
        CargarDias(0)
    End Sub

    Protected Friend Overrides Sub Mostrar(id As Integer)
        MyBase.Mostrar(id)
        CargarDias(id)
    End Sub

    ''' <summary>
    ''' Builds the default week first and then overwrites only the days stored for the turno;
    ''' missing days keep their defaults.
    ''' </summary>
    Private Sub CargarDias(idTurno As Integer)
        Dim dt As New DataTable()
        ' Column order matters: the reader and DespuesDeGuardar address the cells by index 0 to 6.
        dt.Columns.Add("dia_semana", GetType(Integer)) : dt.Columns.Add("Dia") : dt.Columns.Add("Descanso", GetType(Boolean))
        dt.Columns.Add("Entrada") : dt.Columns.Add("Salida") : dt.Columns.Add("Cruza medianoche", GetType(Boolean)) : dt.Columns.Add("Minutos de comida", GetType(Integer))
        For d = 0 To 6
            ' d = 0 makes Sunday the only default rest day; the others start 08:00 to 17:00, no
            ' midnight crossing and 0 meal minutes.
            dt.Rows.Add(d, NombresDia(d), d = 0, "08:00", "17:00", False, 0)
        Next
        If idTurno > 0 Then
            Using cn = ObtenerConexion()
                cn.Open()
                ' TIME_FORMAT returns HH:mm text so stored times look like the defaults and are
                ' sent back in the same form.
                Using cmd As New MySqlCommand("SELECT dia_semana, es_descanso, TIME_FORMAT(hora_entrada,'%H:%i'), TIME_FORMAT(hora_salida,'%H:%i'), cruza_medianoche, minutos_comida FROM rh_turno_detalle WHERE id_turno=@t", cn)
                    cmd.Parameters.AddWithValue("@t", idTurno)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            ' Relies on dia_semana being 0 to 6, since it is used as the row
                            ' index.
                            Dim r = dt.Rows(rd.GetInt32(0))
                            ' A stored flag of 1 becomes True, any other value False; a NULL time
                            ' becomes an empty cell.
                            r(2) = rd.GetInt32(1) = 1 : r(3) = If(rd.IsDBNull(2), "", rd.GetString(2)) : r(4) = If(rd.IsDBNull(3), "", rd.GetString(3))
                            r(5) = rd.GetInt32(4) = 1 : r(6) = rd.GetInt32(5)
                        End While
                    End Using
                End Using
            End Using
        End If
        dgvDias.DataSource = dt
        ' The hidden first column keeps dia_semana for saving; the day name is read-only so the
        ' row-to-day link cannot be edited.
        If dgvDias.Columns.Count > 0 Then dgvDias.Columns(0).Visible = False : dgvDias.Columns(1).ReadOnly = True
    End Sub

    ''' <summary>
    ''' The upsert only updates when a unique key covers id_turno and dia_semana; saving a day again
    ''' rewrites its row.
    ''' </summary>
    Protected Overrides Sub DespuesDeGuardar(cn As MySqlConnection, id As Integer)
        For Each r As DataRow In DirectCast(dgvDias.DataSource, DataTable).Rows
            Using cmd As New MySqlCommand("INSERT INTO rh_turno_detalle (id_turno, dia_semana, es_descanso, hora_entrada, hora_salida, cruza_medianoche, minutos_comida) VALUES (@t,@d,@x,@e,@s,@c,@m) " &
                                          "ON DUPLICATE KEY UPDATE es_descanso=@x, hora_entrada=@e, hora_salida=@s, cruza_medianoche=@c, minutos_comida=@m", cn)
                cmd.Parameters.AddWithValue("@t", id) : cmd.Parameters.AddWithValue("@d", r(0))
                cmd.Parameters.AddWithValue("@x", If(CBool(r(2)), 1, 0))
                ' A rest day or a blank cell saves NULL, e.g. Sunday marked Descanso with 08:00
                ' still typed stores no entrada.
                cmd.Parameters.AddWithValue("@e", If(CBool(r(2)) OrElse r(3).ToString() = "", DBNull.Value, CObj(r(3).ToString())))
                cmd.Parameters.AddWithValue("@s", If(CBool(r(2)) OrElse r(4).ToString() = "", DBNull.Value, CObj(r(4).ToString())))
                cmd.Parameters.AddWithValue("@c", If(CBool(r(5)), 1, 0)) : cmd.Parameters.AddWithValue("@m", r(6))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>Cierra la asignacion abierta del empleado el dia anterior y abre la nueva.</summary>
    Friend Shared Sub AsignarTurno(cn As MySqlConnection, idEmpleado As Integer, idTurno As Integer, desde As Date)
        ' Must run before the INSERT: the new row also has a NULL vigencia_hasta and would be
        ' closed too. Choosing desde as the 10th ends the open assignment on the 9th, so the two
        ' do not overlap.
        Using cmd As New MySqlCommand("UPDATE rh_empleado_turnos SET vigencia_hasta=@h WHERE id_empleado_real=@e AND vigencia_hasta IS NULL", cn)
            cmd.Parameters.AddWithValue("@h", desde.AddDays(-1)) : cmd.Parameters.AddWithValue("@e", idEmpleado)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New MySqlCommand("INSERT INTO rh_empleado_turnos (id_empleado_real, id_turno, vigencia_desde) VALUES (@e,@t,@d)", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado) : cmd.Parameters.AddWithValue("@t", idTurno) : cmd.Parameters.AddWithValue("@d", desde)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Turno del empleado en vigor en esa fecha (0 si no tiene).</summary>
    Friend Shared Function TurnoVigente(cn As MySqlConnection, idEmpleado As Integer, fecha As Date) As Integer
        ' With overlapping ranges the latest vigencia_desde wins; for 15 March a row starting 1
        ' March beats one starting 1 January when both are open.
        Using cmd As New MySqlCommand("SELECT id_turno FROM rh_empleado_turnos WHERE id_empleado_real=@e AND vigencia_desde<=@f AND (vigencia_hasta IS NULL OR vigencia_hasta>=@f) ORDER BY vigencia_desde DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado) : cmd.Parameters.AddWithValue("@f", fecha.Date)
            ' No matching row gives Nothing from ExecuteScalar, which becomes 0.
            Return Convert.ToInt32(If(cmd.ExecuteScalar(), 0))
        End Using
    End Function
End Class
