''' <summary>
''' Recomputes, for each branch and day, the opening time and the employee who opened, and stores
''' them in sucursales_aperturas_diarias. RecalcularTodo opens its own connection, asks
''' ObtenerRangoChecadas for the first and last dates in checadas, and hands that span to
''' RecalcularAperturas; callers that already hold an open connection can call RecalcularAperturas
''' directly for any date range. RecalcularAperturas keeps a fixed order: it ensures the table and
''' its unique key, optionally clears the range, purges late openings, and then upserts. The
''' upsert's ON DUPLICATE KEY branch depends on the (id_sucursal, fecha) key that
''' AsegurarTablaAperturas adds.
''' </summary>
Public Module AperturasSucursalService

    ' Condición SQL (parametrizada) que garantiza que solo se persisten aperturas
    ' de checadas DENTRO de la ventana de llegada (hora_entrada + retardo + tolerancia).
    ' Recibe dos placeholders: {0}=alias de la checada, {1}=alias de la sucursal.
    Private Const CondicionHoraValida As String = "TIME({0}.fecha_hora) <= " &
        "ADDTIME(IFNULL({1}.hora_entrada,'07:30:00'), " &
        "SEC_TO_TIME((IFNULL({1}.tiempo_retardo,10) + IFNULL({1}.entrada_valida_min,30)) * 60)) "

    ''' <summary>
    ''' Needs an open connection. Both dates are bound as MySQL DATE values, so the range is whole
    ''' days and includes both ends. Example with hora_entrada 08:00, retardo 10 and
    ''' entrada_valida_min 30: only checks up to 08:40 count. A first check at 08:05 is the opening.
    ''' A first check at 08:25 is replaced by the designated responsible's first valid check, even
    ''' one at 08:35, and is kept only when that person has none.
    ''' </summary>
    Public Sub RecalcularAperturas(ByVal cn As MySql.Data.MySqlClient.MySqlConnection,
                                   ByVal inicio As Date,
                                   ByVal fin As Date,
                                   Optional ByVal limpiarRango As Boolean = False)
        AsegurarTablaAperturas(cn)

        Dim sql As String

        ' Without this delete, a day that no longer has any valid check keeps its old row, because
        ' the upsert only touches days it produces.
        If limpiarRango Then
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
              "DELETE FROM sucursales_aperturas_diarias WHERE fecha BETWEEN @inicio AND @fin", cn)
                cmd.Parameters.Add("@inicio", MySql.Data.MySqlClient.MySqlDbType.Date).Value = inicio
                cmd.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fin
                cmd.ExecuteNonQuery()
            End Using
        End If

        ' Purgar aperturas persistidas FUERA de la ventana de llegada válida.
        ' Son marcas de tarde (no representan la llegada real); al re-calcular
        ' quedarían obsoletas y el re-cálculo no las sobreescribe porque ya no
        ' son la primera del día. Se eliminan para no arrastrarlas más allá.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
          "DELETE sad FROM sucursales_aperturas_diarias sad " &
          "INNER JOIN sucursales s ON s.id = sad.id_sucursal " &
          "WHERE sad.fecha BETWEEN @inicio AND @fin " &
          "  AND sad.hora_apertura > " &
          "ADDTIME(IFNULL(s.hora_entrada,'07:30:00'), " &
          "        SEC_TO_TIME((IFNULL(s.tiempo_retardo,10) + IFNULL(s.entrada_valida_min,30)) * 60))", cn)
            cmd.Parameters.Add("@inicio", MySql.Data.MySqlClient.MySqlDbType.Date).Value = inicio
            cmd.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fin
            ' The window is computed from the branch's current settings, so changing hora_entrada
            ' or the tolerances changes which stored rows this purge removes.
            cmd.ExecuteNonQuery()
        End Using

        ' La primera checada válida del día por sucursal se considera apertura.
        ' La sucursal del empleado es su sucursal asignada (empleadosreal.id_sucursal).
        ' Si esa primera checada llega después de hora_entrada + retardo, se toma
        ' la primera checada válida del responsable designado
        ' (sucursales_encargados_apertura), si la hay.
        ' Los domingos solo cuentan en sucursales que abren en domingo.

        sql = "INSERT INTO sucursales_aperturas_diarias(id_sucursal, fecha, hora_apertura, id_empleado_real) " &
              "SELECT p.id_sucursal, p.fecha, " &
              "       CASE WHEN p.hora_checada < ADDTIME(IFNULL(s.hora_entrada,'07:30:00'), SEC_TO_TIME(IFNULL(s.tiempo_retardo,10) * 60)) " &
              "            THEN p.hora_checada ELSE IFNULL(pe.hora_checada, p.hora_checada) END AS hora_apertura, " &
              "       CASE WHEN p.hora_checada < ADDTIME(IFNULL(s.hora_entrada,'07:30:00'), SEC_TO_TIME(IFNULL(s.tiempo_retardo,10) * 60)) " &
              "            THEN p.id_empleado_real ELSE IFNULL(pe.id_empleado_real, p.id_empleado_real) END AS id_empleado_real " &
              "FROM ( " &
              "  SELECT e.id_sucursal, DATE(c.fecha_hora) AS fecha, TIME(c.fecha_hora) AS hora_checada, e.id AS id_empleado_real, " &
              "         ROW_NUMBER() OVER (PARTITION BY e.id_sucursal, DATE(c.fecha_hora) ORDER BY TIME(c.fecha_hora), e.id) AS rn " &
              "  FROM empleadosreal e " &
              "  INNER JOIN sucursales sp ON sp.id = e.id_sucursal " &
              "  INNER JOIN checadas c ON DATE(c.fecha_hora) BETWEEN @inicio AND @fin " &
              "     AND (c.id_empleado = e.id OR TRIM(CAST(c.numero_checada AS CHAR)) = TRIM(e.numero_empleado)) " &
              "  WHERE e.activo = 1 AND e.id_sucursal IS NOT NULL " &
              "    AND " & String.Format(CondicionHoraValida, "c", "sp") &
              ") p " &
              "INNER JOIN sucursales s ON s.id = p.id_sucursal " &
              "LEFT JOIN ( " &
              "  SELECT sea.id_sucursal, DATE(c.fecha_hora) AS fecha, TIME(c.fecha_hora) AS hora_checada, e.id AS id_empleado_real, " &
              "         ROW_NUMBER() OVER (PARTITION BY sea.id_sucursal, DATE(c.fecha_hora) ORDER BY TIME(c.fecha_hora), e.id) AS rn " &
              "  FROM sucursales_encargados_apertura sea " &
              "  INNER JOIN empleadosreal e ON e.id = sea.id_empleado_real " &
              "  INNER JOIN sucursales se ON se.id = sea.id_sucursal " &
              "  INNER JOIN checadas c ON DATE(c.fecha_hora) BETWEEN @inicio AND @fin " &
              "     AND (c.id_empleado = e.id OR TRIM(CAST(c.numero_checada AS CHAR)) = TRIM(e.numero_empleado)) " &
              "  WHERE sea.activo = 1 AND e.activo = 1 " &
              "    AND " & String.Format(CondicionHoraValida, "c", "se") &
              ") pe ON pe.id_sucursal = p.id_sucursal AND pe.fecha = p.fecha AND pe.rn = 1 " &
              "WHERE p.rn = 1 " &
              "  AND (DAYOFWEEK(p.fecha) <> 1 OR IFNULL(s.abre_domingo,0) = 1) " &
              "ON DUPLICATE KEY UPDATE hora_apertura = VALUES(hora_apertura), id_empleado_real = VALUES(id_empleado_real), updated_at = NOW()"

        ' Ties at the same second go to the lowest employee id (ROW_NUMBER ordering). A check
        ' belongs to an employee either by id_empleado or by the trimmed text of numero_checada
        ' matching numero_empleado.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, cn)
            cmd.Parameters.Add("@inicio", MySql.Data.MySqlClient.MySqlDbType.Date).Value = inicio
            cmd.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fin
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Adds the unique key only when INFORMATION_SCHEMA shows no index by that name and no
    ''' (id_sucursal, fecha) pair repeats. If duplicates exist, the table is left as is and the
    ''' check runs again on every recalculation.
    ''' </summary>
    Private Sub AsegurarTablaAperturas(ByVal cn As MySql.Data.MySqlClient.MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "sucursales_aperturas_diarias")

        ' Una sola fila por sucursal y día: se agrega la constraint única
        ' (id_sucursal, fecha) si aún no existe.
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
          "SELECT COUNT(*) FROM INFORMATION_SCHEMA.STATISTICS " &
          "WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='sucursales_aperturas_diarias' " &
          "AND INDEX_NAME='uq_apertura_sucursal_fecha'", cn)
            If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                ' Solo si no hay duplicados existentes que romperían la constraint
                Using limpCmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT COUNT(*) FROM (SELECT id_sucursal, fecha FROM sucursales_aperturas_diarias GROUP BY id_sucursal, fecha HAVING COUNT(*) > 1) t", cn)
                    If Convert.ToInt32(limpCmd.ExecuteScalar()) = 0 Then
                        ' Sin duplicados: agregar constraint
                        Using alterCmd As New MySql.Data.MySqlClient.MySqlCommand(
                          "ALTER TABLE sucursales_aperturas_diarias " &
                          "ADD UNIQUE KEY uq_apertura_sucursal_fecha (id_sucursal, fecha)", cn)
                            alterCmd.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' With limpiarTabla the whole table is emptied first, and False is then passed down because
    ''' the range delete would be redundant.
    ''' </summary>
    Public Sub RecalcularTodo(Optional ByVal limpiarTabla As Boolean = False)
        Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
            cn.Open()

            If limpiarTabla Then
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("DELETE FROM sucursales_aperturas_diarias", cn)
                    cmd.ExecuteNonQuery()
                End Using
            End If

            Dim rango = ObtenerRangoChecadas(cn)
            ' An empty checadas table yields NULL MIN/MAX, so nothing is recalculated. If
            ' limpiarTabla was set, the table stays empty.
            If rango Is Nothing Then
                Exit Sub
            End If

            RecalcularAperturas(cn, rango.Value.Inicio, rango.Value.Fin, False)
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row is read or either bound is NULL. Only the date part of
    ''' fecha_hora is used, so Fin is the last day that has any check.
    ''' </summary>
    Public Function ObtenerRangoChecadas(ByVal cn As MySql.Data.MySqlClient.MySqlConnection) As RangoFechas?
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
          "SELECT MIN(DATE(fecha_hora)) AS inicio, MAX(DATE(fecha_hora)) AS fin FROM checadas", cn)
            Using dr As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                If dr.Read() AndAlso Not IsDBNull(dr("inicio")) AndAlso Not IsDBNull(dr("fin")) Then
                    Return New RangoFechas() With {
                        .Inicio = CDate(dr("inicio")),
                        .Fin = CDate(dr("fin"))
                    }
                End If
            End Using
        End Using

        Return Nothing
    End Function

    Public Structure RangoFechas
        Public Inicio As Date
        Public Fin As Date
    End Structure

End Module
