Imports MySql.Data.MySqlClient

''' <summary>
''' Elegibilidad del empleado para recibir un préstamo o bono. Los conceptos
''' exigidos (Puntualidad, Asistencia) solo se pagan completos estando sin
''' faltar y llegando a tiempo: si en las nóminas cerradas dentro de la
''' ventana no los ganó, el empleado no cumple.
'''
''' La ventana se configura en empresa_configuracion.dias_elegibilidad_prestamo.
''' Con 0 días queda desactivado y el préstamo se concede como siempre. Con días
''' configurados, quien cumple sigue igual; quien no, requiere autorizar la
''' excepción con un motivo que se devuelve para la bitácora.
''' </summary>
Module modElegibilidadPrestamo

    ''' <summary>
    ''' These names are spliced into the SQL as quoted literals and joined into the message, so each
    ''' must match conceptos_nomina.nombre exactly and contain no single quote.
    ''' </summary>
    Private ReadOnly ConceptosExigidos() As String = {"Puntualidad", "Asistencia"}

    Public Structure Elegibilidad
        Public Cumple As Boolean
        Public Evaluada As Boolean      ' hubo días configurados y datos que revisar
        Public DiasVentana As Integer
        Public SemanasRevisadas As Integer
        Public Motivo As String         ' explicación para el mensaje de excepción
    End Structure

    ''' <summary>
    ''' Reads the row with the lowest id. A missing value, a negative number or any error gives 0,
    ''' which turns the check off.
    ''' </summary>
    Function DiasConfigurados(cn As MySqlConnection) As Integer
        Try
            AsegurarTabla(cn, "empresa_configuracion")
            Using cmd As New MySqlCommand(
                "SELECT IFNULL(dias_elegibilidad_prestamo,0) FROM empresa_configuracion ORDER BY id LIMIT 1", cn)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Return 0
                Return Math.Max(0, Convert.ToInt32(v))
            End Using
        Catch
            Return 0
        End Try
    End Function

    Sub GuardarDias(cn As MySqlConnection, dias As Integer)
        AsegurarTabla(cn, "empresa_configuracion")
        Using cmd As New MySqlCommand("UPDATE empresa_configuracion SET dias_elegibilidad_prestamo=@d WHERE id=1", cn)
            ' A negative number is saved as 0, which turns the check off.
            cmd.Parameters.Add("@d", MySqlDbType.Int32).Value = Math.Max(0, dias)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Function Evaluar(cn As MySqlConnection, idEmpleado As Integer) As Elegibilidad
        ' Starts as passing, so every early return and every error lets the operation go ahead.
        Dim res As New Elegibilidad With {.Cumple = True, .Evaluada = False, .Motivo = ""}
        Dim dias = DiasConfigurados(cn)
        res.DiasVentana = dias
        ' With no window configured, or no valid employee, nothing is checked and the employee
        ' passes.
        If dias <= 0 OrElse idEmpleado <= 0 Then Return res
        Try
            ' Returns one row per closed payroll that ended within the window and has at least one
            ' required concept for the employee. For example, with 14 days, fecha_fin must be on
            ' or after today minus 14. ganados counts the required concepts with a positive
            ' amount, and exigidos counts the required concept rows found. A zero-amount row
            ' marked "Dado de baja" is left out unless an active, cancelled capture exists for the
            ' same employee, concept and period, in which case it still counts as not earned.
            Dim sql = "SELECT n.id, DATE_FORMAT(n.fecha_inicio,'%d/%m/%Y') AS del, DATE_FORMAT(n.fecha_fin,'%d/%m/%Y') AS al, " &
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
"GROUP BY n.id, n.fecha_inicio, n.fecha_fin " &
"ORDER BY n.fecha_fin"
            Dim semanas As Integer = 0
            Dim incumplidas As New List(Of String)
            Using cmd As New MySqlCommand(sql, cn)
                cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmpleado
                cmd.Parameters.Add("@dias", MySqlDbType.Int32).Value = dias
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        semanas += 1
                        ' The comparison is against the rows that were found, not against the two
                        ' names. For example, ganados 1 of exigidos 2 marks the payroll as missed.
                        If Convert.ToInt32(rd("ganados")) < Convert.ToInt32(rd("exigidos")) Then
                            incumplidas.Add(rd("del").ToString() & " - " & rd("al").ToString())
                        End If
                    End While
                End Using
            End Using
            res.Evaluada = True
            res.SemanasRevisadas = semanas
            ' Having no closed payroll in the window is a failure, not a pass.
            If semanas = 0 Then
                res.Cumple = False
                res.Motivo = "No tiene ninguna nómina cerrada en los últimos " & dias & " días, así que todavía no hay con qué comprobar que viene ganando sus bonos."
            ElseIf incumplidas.Count > 0 Then
                res.Cumple = False
                res.Motivo = "No ganó " & String.Join(" y ", ConceptosExigidos) & " en " & incumplidas.Count &
                    (If(incumplidas.Count = 1, " nómina", " nóminas")) & " de las " & semanas & " cerradas en los últimos " & dias & " días:" &
                    Environment.NewLine & "   · " & String.Join(Environment.NewLine & "   · ", incumplidas)
            Else
                res.Cumple = True
            End If
        Catch ex As Exception
            ' Ante la duda el sistema nunca estorba.
            res.Evaluada = False
            ' An error lets the operation proceed. PermitirConAviso returns before showing Motivo,
            ' so this text only reaches callers that read Evaluar directly.
            res.Cumple = True
            res.Motivo = "No se pudo comprobar la elegibilidad: " & ex.Message
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Decide si se procede. Si el empleado cumple, avanza en silencio.
    ''' Si no, pide la excepción: primero autorizar o no, y luego un motivo
    ''' obligatorio. La nota se devuelve para ir a la bitácora.
    ''' </summary>
    Function PermitirConAviso(cn As MySqlConnection, idEmpleado As Integer,
                              empleado As String, operacion As String,
                              ByRef notaAutorizacion As String) As Boolean
        ' Cleared first, so a caller can tell that an exception was authorised by a non-empty
        ' note.
        notaAutorizacion = ""
        Dim e = Evaluar(cn, idEmpleado)
        If e.Cumple Then Return True
        ' The default button is No, so pressing Enter does not authorise the exception.
        If MessageBox.Show(empleado & " no cumple el requisito para recibir " & operacion & "." &
            Environment.NewLine & Environment.NewLine & e.Motivo &
            Environment.NewLine & Environment.NewLine & "¿Autorizas la excepción de todas formas?" &
            Environment.NewLine & "Queda registrada en la bitácora con tu nombre y el motivo que escribas.",
            "Requisito de " & operacion, MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return False
        ' Cancelling the InputBox returns an empty string, so it is refused the same way as a
        ' blank reason.
        Dim razon = InputBox("Motivo de la excepción (obligatorio):", "Autorizar " & operacion, "").Trim()
        If String.IsNullOrWhiteSpace(razon) Then
            MessageBox.Show("Sin motivo no se autoriza: es lo que explica esta excepción cuando alguien la revise después.", "Autorizar " & operacion, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        notaAutorizacion = razon
        Return True
    End Function

End Module
