' Servicio de vacaciones integradas con el esquema LEY (LFT Mexico).
' Implementa el calculo de dias por antiguedad, usando la tabla oficial.
Module modRhVacacionesLey

    ' --- Tabla oficial LFT (Ley Federal del Trabajo) ---
    ' Anio 1=12, 2=14, 3=16, 4=18, 5=20, luego 2 dias por cada 5 anios.
    Public Const MesesParaPrescribir As Integer = 18
    Public Const EsquemaLeyClave As String = "LEY"

    ' Crea el esquema LEY con su tabla si todavia no existen (idempotente).
    Public Sub SembrarEsquemaLey(ByVal cn As MySql.Data.MySqlClient.MySqlConnection)
        ' INSERT IGNORE skips a row that collides with an existing key, so running this again does
        ' not fail or duplicate it.
        Using ins As New MySql.Data.MySqlClient.MySqlCommand(
            "INSERT IGNORE INTO rh_prestacion_esquemas (clave, nombre, dias_aguinaldo, prima_vacacional_pct, activo) " &
            "VALUES (@c, 'Prestaciones de ley', 15, 25.00, 1)", cn)
            ins.Parameters.AddWithValue("@c", EsquemaLeyClave)
            ins.ExecuteNonQuery()
        End Using
        Dim idEsq As Integer = IdEsquemaLey(cn)
        ' If the scheme row is still missing, the table rows would have no owner, so nothing more
        ' is written.
        If idEsq = 0 Then Exit Sub
        ' Filas de la tabla LFT (anios 1-5 y tramos de 5 anios hasta el anio 30).
        Dim filas As New List(Of (Desde As Integer, Hasta As Integer?, Dias As Integer)) From {
            (1, Nothing, 12), (2, Nothing, 14), (3, Nothing, 16), (4, Nothing, 18), (5, Nothing, 20),
            (6, 10, 22), (11, 15, 24), (16, 20, 26), (21, 25, 28), (26, 30, 30)}
        For Each f In filas
            Using ins As New MySql.Data.MySqlClient.MySqlCommand(
                "INSERT IGNORE INTO rh_vacacion_tabla (id_prestacion_esquema, anio_servicio, anio_servicio_hasta, dias) " &
                "VALUES (@e, @a, @h, @d)", cn)
                ins.Parameters.AddWithValue("@e", idEsq)
                ins.Parameters.AddWithValue("@a", f.Desde)
                ' A NULL upper bound marks a single-year row; DiasDeAnio matches those rows only
                ' on the exact year.
                ins.Parameters.AddWithValue("@h", If(f.Hasta.HasValue, CType(f.Hasta.Value, Object), DBNull.Value))
                ins.Parameters.AddWithValue("@d", f.Dias)
                ins.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' Dias de vacaciones de la LFT para un anio de servicio. Anio 1=12, por cada
    ' 5 anios se suman 2 (6-10=22, 11-15=24...). Se calcula, sin depender de la
    ' tabla, para que siempre este vigente.
    Public Function DiasDeLey(ByVal anioServicio As Integer) As Integer
        ' Zero or negative years of service give 0 days.
        If anioServicio <= 0 Then Return 0
        Select Case anioServicio
            Case 1 : Return 12
            Case 2 : Return 14
            Case 3 : Return 16
            Case 4 : Return 18
            Case 5 : Return 20
            Case Else
                ' Each started five-year block past year 5 adds 2 days. Year 6: 20 + 2*ceil(1/5) =
                ' 22. Year 10: 20 + 2*1 = 22. Year 11: 20 + 2*2 = 24. Year 31 gives 32 here, while
                ' the seeded table stops at year 30.
                Return 20 + 2 * CInt(Math.Ceiling((anioServicio - 5) / 5.0))
        End Select
    End Function

    ' Id del esquema LEY (0 si no existe).
    Public Function IdEsquemaLey(ByVal cn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT id FROM rh_prestacion_esquemas WHERE clave=@c LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@c", EsquemaLeyClave)
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse Convert.IsDBNull(r) Then Return 0
            Return Convert.ToInt32(r)
        End Using
    End Function

    ' Dias que le corresponden por un anio de servicio, segun la tabla del esquema.
    Public Function DiasDeAnio(ByVal cn As MySql.Data.MySqlClient.MySqlConnection, ByVal idEsquema As Integer, ByVal anioServicio As Integer) As Integer
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT dias FROM rh_vacacion_tabla " &
            "WHERE id_prestacion_esquema=@e " &
            "  AND anio_servicio <= @a " &
            "  AND ((anio_servicio_hasta IS NULL AND anio_servicio = @a) " &
            "       OR (anio_servicio_hasta IS NOT NULL AND anio_servicio_hasta >= @a)) " &
            "ORDER BY anio_servicio DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", idEsquema)
            cmd.Parameters.AddWithValue("@a", anioServicio)
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse Convert.IsDBNull(r) Then Return 0
            Return Convert.ToInt32(r)
        End Using
    End Function

    ' Genera los periodos anuales de derecho vacacional faltantes para los empleados activos
    ' con fecha_ingreso. Cada periodo = un aniversario. Devuelve cuantos periodos creo.
    Public Function GenerarPeriodos(ByVal cn As MySql.Data.MySqlClient.MySqlConnection, ByVal idSucursal As Integer, ByVal corte As Date) As Integer
        Dim idEsq As Integer = IdEsquemaLey(cn)
        If idEsq = 0 Then Return 0
        Dim creados As Integer = 0
        Dim empleados As New List(Of (Id As Integer, Ingreso As Date))
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT id, fecha_ingreso FROM empleadosreal " &
            "WHERE activo=1 AND fecha_ingreso IS NOT NULL AND (@suc = 0 OR id_sucursal=@suc)", cn)
            cmd.Parameters.AddWithValue("@suc", idSucursal)
            ' The employees are read into a list first because the connection cannot run the
            ' inserts while this reader is open.
            Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                Do While rd.Read()
                    empleados.Add((Convert.ToInt32(rd("id")), Convert.ToDateTime(rd("fecha_ingreso"))))
                Loop
            End Using
        End Using
        For Each e In empleados
            Dim anio As Integer = 1
            Do
                ' Service year N ends on the Nth anniversary of hire and starts on the (N-1)th
                ' (see @ini).
                Dim fIni As Date = e.Ingreso.AddYears(anio)
                ' Only completed service years up to the cut-off date get a period.
                If fIni > corte Then Exit Do
                Dim fFin As Date = fIni
                Dim dias As Integer = DiasDeAnio(cn, idEsq, anio)
                ' Years with no table row (0 days) are skipped and no period is written for them.
                If dias > 0 Then
                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT IGNORE INTO rh_vacacion_periodos (id_empleado_real, anio_servicio, fecha_inicio, fecha_fin, fecha_prescripcion, dias_derecho) " &
                        "VALUES (@e, @a, @ini, @fin, @pres, @dias)", cn)
                        cmd.Parameters.AddWithValue("@e", e.Id)
                        cmd.Parameters.AddWithValue("@a", anio)
                        cmd.Parameters.AddWithValue("@ini", e.Ingreso.AddYears(anio - 1))
                        cmd.Parameters.AddWithValue("@fin", fFin)
                        ' Unused days expire 18 months after the period's end date.
                        cmd.Parameters.AddWithValue("@pres", fFin.AddMonths(MesesParaPrescribir))
                        cmd.Parameters.AddWithValue("@dias", dias)
                        ' An ignored duplicate affects 0 rows, so on reruns only genuinely new
                        ' periods are counted.
                        creados += cmd.ExecuteNonQuery()
                    End Using
                End If
                anio += 1
            Loop While anio <= 60
        Next
        Return creados
    End Function

    ' Consume dias de un empleado: gozados dentro del plazo de prescripcion o pagados.
    ' Aplica FIFO sobre los periodos con saldo.
    ' Devuelve los dias que no se pudieron consumir por falta de saldo.
    Public Function ConsumirDias(ByVal cn As MySql.Data.MySqlClient.MySqlConnection, ByVal idEmpleado As Integer, ByVal dias As Decimal,
                                 ByVal fecha As Date, ByVal tipo As String, ByVal observaciones As String, Optional ByVal idVacacionEmpleado As Integer = 0) As Decimal
        ' A zero or negative request writes nothing and reports no shortfall.
        If dias <= 0D Then Return 0D
        ' Periodos vigentes (no prescritos) con saldo, del mas antiguo al mas reciente.
        Dim periodos As New List(Of (Id As Integer, Saldo As Decimal))
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT id, dias_saldo FROM rh_vacacion_periodos " &
            "WHERE id_empleado_real=@e AND cerrado=0 AND dias_saldo > 0 " &
            "AND fecha_prescripcion >= @f " &
            "ORDER BY anio_servicio", cn)
            cmd.Parameters.AddWithValue("@e", idEmpleado)
            cmd.Parameters.AddWithValue("@f", fecha)
            ' The periods are buffered before updating because the connection cannot run commands
            ' while this reader is open.
            Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                Do While rd.Read()
                    periodos.Add((Convert.ToInt32(rd("id")), Convert.ToDecimal(rd("dias_saldo"))))
                Loop
            End Using
        End Using
        Dim restante As Decimal = dias
        For Each p In periodos
            If restante <= 0D Then Exit For
            ' Example: 10 days requested against balances 4 and 12 takes 4, then 6, and returns 0.
            ' Against a single balance of 7 it takes 7 and returns 3.
            Dim tomar As Decimal = Math.Min(restante, p.Saldo)
            ' Only the exact string "PAGO" counts as paid. Any other tipo, including a different
            ' case, counts as enjoyed.
            Dim campo As String = If(tipo = "PAGO", "dias_pagados", "dias_gozados")
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                $"UPDATE rh_vacacion_periodos SET {campo} = {campo} + @d WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@d", tomar)
                cmd.Parameters.AddWithValue("@id", p.Id)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "INSERT INTO rh_vacacion_movimientos (id_vacacion_periodo, id_vacacion_empleado, tipo, dias, fecha, observaciones, usuario) " &
                "VALUES (@p, @v, @t, @d, @f, @o, @u)", cn)
                cmd.Parameters.AddWithValue("@p", p.Id)
                ' A link id of 0 or less is stored as NULL.
                cmd.Parameters.AddWithValue("@v", If(idVacacionEmpleado > 0, CType(idVacacionEmpleado, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@t", tipo)
                cmd.Parameters.AddWithValue("@d", tomar)
                cmd.Parameters.AddWithValue("@f", fecha)
                ' Blank or whitespace-only observations are stored as NULL.
                cmd.Parameters.AddWithValue("@o", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones, Object)))
                cmd.Parameters.AddWithValue("@u", If(Sesion.NombreUsuarioActual, ""))
                cmd.ExecuteNonQuery()
            End Using
            restante -= tomar
        Next
        ' The caller must handle a positive remainder: those days were not recorded anywhere.
        Return restante
    End Function

    ' Aplica prescripcion de vacaciones: los periodos abiertos cuya fecha_prescripcion ya paso
    ' y tienen saldo positivo se dan por gozados a la fecha de corte y se cierran. Idempotente.
    Public Function AplicarPrescripciones(ByVal cn As MySql.Data.MySqlClient.MySqlConnection, ByVal corte As Date) As Integer
        ' Periodos cuya fecha_prescripcion ya paso y tienen saldo.
        Dim pendientes As New List(Of (Id As Integer, Saldo As Decimal))
        ' The full list is read before writing, since the same connection cannot run commands
        ' while this reader is open.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
            "SELECT id, dias_saldo FROM rh_vacacion_periodos " &
            "WHERE cerrado=0 AND fecha_prescripcion < @f AND dias_saldo > 0", cn)
            cmd.Parameters.AddWithValue("@f", corte)
            Using rd As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                Do While rd.Read()
                    pendientes.Add((Convert.ToInt32(rd("id")), Convert.ToDecimal(rd("dias_saldo"))))
                Loop
            End Using
        End Using
        ' The movement records the balance read above, and the same amount is moved to
        ' dias_gozados.
        For Each p In pendientes
            ' El saldo prescrito se da por gozado (se pasa a dias_gozados y se cierra).
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "INSERT INTO rh_vacacion_movimientos (id_vacacion_periodo, tipo, dias, fecha, observaciones, usuario) " &
                "VALUES (@p, 'PRESCRIPCION', @d, @f, @o, @u)", cn)
                cmd.Parameters.AddWithValue("@p", p.Id)
                cmd.Parameters.AddWithValue("@d", p.Saldo)
                cmd.Parameters.AddWithValue("@f", corte)
                cmd.Parameters.AddWithValue("@o", "Prescripción automática a los " & MesesParaPrescribir & " meses")
                cmd.Parameters.AddWithValue("@u", If(Sesion.NombreUsuarioActual, ""))
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "UPDATE rh_vacacion_periodos SET dias_gozados = dias_gozados + @d, cerrado=1 WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@d", p.Saldo)
                cmd.Parameters.AddWithValue("@id", p.Id)
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' This is the number of periods closed, not the number of days.
        Return pendientes.Count
    End Function

End Module
