Imports MySql.Data.MySqlClient

''' <summary>
''' Elegibilidad por historial exigida para pedir préstamos: en las
''' nóminas cerradas de los últimos N días debió ganar los bonos de
''' puntualidad y asistencia. Si no cumple, se puede autorizar una
''' excepción con doble aviso y un motivo obligatorio.
''' </summary>
Module modElegibilidadPrestamo

    ''' <summary>Conceptos que miden el historial que se exige.</summary>
    Private ReadOnly ConceptosExigidos() As String = {"Puntualidad", "Asistencia"}

    ''' <summary>Días de historial exigidos (0 = sin requisito); vive en
    ''' empresa_configuracion.</summary>
    Public Function DiasConfigurados(cn As MySqlConnection) As Integer
        Try
            ' Any failure here reads as 0 days. Evaluar treats 0 as no requirement, so the check
            ' is switched off.
            modEstructuraTablas.AsegurarTabla(cn, "empresa_configuracion")
            Using cmd As New MySqlCommand("SELECT IFNULL(dias_elegibilidad_prestamo,0) FROM empresa_configuracion ORDER BY id LIMIT 1", cn)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing OrElse IsDBNull(r) Then Return 0
                ' Negative stored values count as 0.
                Return Math.Max(0, Convert.ToInt32(r))
            End Using
        Catch
            Return 0
        End Try
    End Function

    Sub GuardarDias(cn As MySqlConnection, dias As Integer)
        modEstructuraTablas.AsegurarTabla(cn, "empresa_configuracion")
        ' Only the row with id 1 is written. If that row is missing, nothing is updated and no
        ' error is raised.
        Using cmd As New MySqlCommand("UPDATE empresa_configuracion SET dias_elegibilidad_prestamo=@d WHERE id=1", cn)
            ' A negative input is saved as 0.
            cmd.Parameters.Add("@d", MySqlDbType.Int32).Value = Math.Max(0, dias)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Resultado de evaluar el historial.</summary>
    Public Structure Elegibilidad
        Public Cumple As Boolean      ' True sin requisito, sin poder comprobar o que sí cumplió
        Public Evaluada As Boolean    ' Se pudo consultar el historial
        Public DiasVentana As Integer
        Public SemanasRevisadas As Integer
        Public Motivo As String       ' Explicación humana (vacío si cumple)
    End Structure

    ''' <summary>
    ''' Revisa: de las nóminas CERRADAS de los últimos N días, ¿en todas
    ''' ganó Puntualidad y Asistencia? "Ganó" = importe > 0. No cuentan
    ''' los conceptos en $0 por baja, salvo que exista una captura
    ''' cancelada del mismo periodo. Sin nóminas revisadas no hay nada
    ''' que lo pruebe.
    ''' </summary>
    Public Function Evaluar(cn As MySqlConnection, idEmpleado As Integer) As Elegibilidad
        ' The starting values are the answer when no requirement applies: meets, not evaluated.
        Dim res As New Elegibilidad With {.Cumple = True, .Evaluada = False, .Motivo = ""}
        Dim dias As Integer = DiasConfigurados(cn)
        res.DiasVentana = dias
        ' Returns before querying, so a 0-day window or an invalid id counts as meeting the rule.
        If dias <= 0 OrElse idEmpleado <= 0 Then Return res

        Try
            ' One row per closed payroll that ends inside the window and has required-concept rows
            ' for this employee. Payrolls without those rows are not counted at all. A zero "Dado
            ' de baja" row is left out unless an active, cancelled capture exists for the same
            ' concept and dates. The concept names are pasted into the SQL text, so they must not
            ' contain quotes.
            Dim sql As String =
                "SELECT n.id, DATE_FORMAT(n.fecha_inicio,'%d/%m/%Y') AS del, DATE_FORMAT(n.fecha_fin,'%d/%m/%Y') AS al, " &
                "  SUM(CASE WHEN d.importe > 0 THEN 1 ELSE 0 END) AS ganados, " &
                "  COUNT(*) AS exigidos " &
                "FROM prenominas n " &
                "INNER JOIN prenomina_detalle_conceptos d ON d.id_prenomina = n.id AND d.id_empleado_real = @emp " &
                "INNER JOIN conceptos_nomina c ON c.id = d.id_concepto_nomina " &
                "WHERE n.estado = 'CERRADA' " &
                "  AND n.fecha_fin >= DATE_SUB(CURDATE(), INTERVAL @dias DAY) " &
                "  AND c.nombre IN ('" & String.Join("','", ConceptosExigidos) & "') " &
                "  AND NOT (d.importe = 0 AND d.observacion LIKE 'Dado de baja%' " &
                "           AND NOT EXISTS (SELECT 1 FROM prenomina_capturas pc " &
                "                           WHERE pc.id_empleado_real = d.id_empleado_real " &
                "                             AND pc.id_concepto_nomina = d.id_concepto_nomina " &
                "                             AND pc.fecha_inicio = n.fecha_inicio AND pc.fecha_fin = n.fecha_fin " &
                "                             AND pc.activo = 1 AND pc.cancelado = 1)) " &
                "GROUP BY n.id, n.fecha_inicio, n.fecha_fin ORDER BY n.fecha_fin"

            Dim revisadas As Integer = 0
            Dim faltas As New List(Of String)
            Using cmd As New MySqlCommand(sql, cn)
                cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmpleado
                cmd.Parameters.Add("@dias", MySqlDbType.Int32).Value = dias
                Using r As MySqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        revisadas += 1
                        ' A payroll fails when any of its concept rows has an amount of 0 or less,
                        ' e.g. ganados 1 of exigidos 2. exigidos counts the rows found, so a
                        ' payroll with only one concept recorded passes if that one is positive.
                        If Convert.ToInt32(r("ganados")) < Convert.ToInt32(r("exigidos")) _
                            Then faltas.Add(r("del").ToString() & " - " & r("al").ToString())
                    End While
                End Using
            End Using

            res.Evaluada = True
            res.SemanasRevisadas = revisadas
            ' No history blocks the loan: having nothing to check is not treated as meeting the
            ' rule.
            If revisadas = 0 Then
                res.Cumple = False
                res.Motivo = "No tiene ninguna nómina cerrada en los últimos " & dias & " días, así que todavía no hay con qué comprobar que viene ganando sus bonos."
                Return res
            End If
            If faltas.Count > 0 Then
                res.Cumple = False
                res.Motivo = "No ganó " & String.Join(" y ", ConceptosExigidos) & " en " & faltas.Count &
                             If(faltas.Count = 1, " nómina", " nóminas") & " de las " & revisadas &
                             " cerradas en los últimos " & dias & " días:" & Environment.NewLine &
                             "   · " & String.Join(Environment.NewLine & "   · ", faltas)
                Return res
            End If
            res.Cumple = True
            Return res
        Catch ex As Exception
            ' A failed query lets the operation through. Motivo is filled even though Cumple is
            ' True, and PermitirConAviso does not show it.
            res.Evaluada = False
            res.Cumple = True
            res.Motivo = "No se pudo comprobar la elegibilidad: " & ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Si no cumple, muestra el doble aviso: el primer MessageBox explica
    ''' qué le falta y pregunta si se autoriza la excepción; el segundo
    ''' pide el motivo por el que se autoriza.
    ''' </summary>
    ''' <returns>True si puede seguir; el motivo sale en notaAutorizacion.</returns>
    Public Function PermitirConAviso(cn As MySqlConnection, idEmpleado As Integer,
                                     empleado As String, operacion As String,
                                     ByRef notaAutorizacion As String) As Boolean
        ' Cleared first, so the caller never sees a stale note, whatever the outcome.
        notaAutorizacion = ""
        Dim e = Evaluar(cn, idEmpleado)
        ' Also True when the check could not run, so no warning is shown in that case.
        If e.Cumple Then Return True

        Dim pregunta = empleado & " no cumple el requisito para recibir " & operacion & "." &
            Environment.NewLine & Environment.NewLine & e.Motivo &
            Environment.NewLine & Environment.NewLine &
            "¿Autorizas la excepción de todas formas?" & Environment.NewLine &
            "Queda registrada en la bitácora con tu nombre y el motivo que escribas."
        ' The default button is No, so pressing Enter does not authorize the exception.
        If MessageBox.Show(pregunta, "Requisito de " & operacion,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return False
        End If

        ' InputBox returns an empty string on Cancel, so cancelling counts as a missing reason.
        Dim motivo = InputBox("Motivo de la excepción (obligatorio):", "Autorizar " & operacion).Trim()
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Sin motivo no se autoriza: es lo que explica esta excepción cuando alguien la revise después.",
                            "Autorizar " & operacion, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        notaAutorizacion = motivo
        Return True
    End Function

End Module
