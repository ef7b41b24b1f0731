Imports MySql.Data.MySqlClient

Module modCapacidadDescuento

    ' Descuentos por periodo (prestamos y adelantos): debe ser evidente cuando un
    ' descuento se lleva el salario ENTERO de una persona, o mas de la mitad.
    '
    ' Para medirlo se necesita un importe DISPONIBLE por periodo. La fuente principal
    ' es la nomina que ya se le pago al empleado: el disponible es el promedio de lo
    ' que gano en sus ultimas prenominas cerradas. Solo si no hay historial de nomina
    ' se recurre al catalogo.

    ' Nominas cerradas que se promedian para estimar el disponible por periodo.
    ' Promediar suaviza las faltas ocasionales.
    Private Const NominasQuePromedia As Integer = 3

    ''' <summary>
    ''' Lo que el empleado gana normalmente en un periodo, y de donde salio ese numero.
    ''' </summary>
    Friend Structure Capacidad
        Public Importe As Decimal
        Public Origen As String
        Public Comprobable As Boolean
    End Structure


    ''' <summary>
    ''' Returns Importe 0 with Comprobable False when the id is not positive, no source gives a
    ''' positive amount, or any step throws. Both warning functions then return an empty string, so
    ''' nothing blocks saving.
    ''' </summary>
    Friend Function DelPeriodo(cn As MySqlConnection, idEmpleado As Integer) As Capacidad
        Dim sinDato As New Capacidad With {.Importe = 0D, .Origen = "", .Comprobable = False}
        If idEmpleado <= 0 Then Return sinDato

        Try
            ' Lo que el empleado gano por periodo: sueldo base mas bonos menos
            ' el descuento por faltas.
            Dim suma As Decimal = 0D
            ' Counts only positive periods, so a payroll eaten up by absences does not drag the
            ' average down. For example, 3000, 0 and 3600 average 3300 over 2 payrolls.
            Dim cuantas As Integer = 0

            ' Ordering by fecha_fin and then id takes the most recent closed payrolls, with id
            ' breaking ties. LIMIT is appended from the constant, and the employee id goes in as a
            ' parameter.
            Dim q As String =
                "SELECT (IFNULL(d.sueldo_base,0) + IFNULL(d.bonos,0) - IFNULL(d.descuento_faltas,0)) AS disponible " &
                "FROM prenomina_detalle d " &
                "INNER JOIN prenominas n ON n.id = d.id_prenomina " &
                "WHERE d.id_empleado_real = @emp AND n.estado = 'CERRADA' " &
                "ORDER BY n.fecha_fin DESC, n.id DESC LIMIT " & NominasQuePromedia.ToString()

            Using cmd As New MySqlCommand(q, cn)
                cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmpleado
                Using r As MySqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        Dim d As Decimal = If(IsDBNull(r("disponible")), 0D, Convert.ToDecimal(r("disponible")))
                        If d > 0D Then
                            suma += d
                            cuantas += 1
                        End If
                    End While
                End Using
            End Using

            ' If every recent payroll was zero or negative, this falls through to the catalogue
            ' even though payroll history exists.
            If cuantas > 0 Then
                Return New Capacidad With {
                    .Importe = Math.Round(suma / cuantas, 2),
                    .Origen = If(cuantas = 1, "su ultima nomina cerrada", "sus ultimas " & cuantas & " nominas cerradas"),
                    .Comprobable = True}
            End If

            ' Sin historial de nomina: como ultimo recurso el catalogo. Para diario el
            ' sueldo es por dia, y el periodo tiene tantos dias como marque su periodo.
            Using cmd As New MySqlCommand(
                "SELECT IFNULL(e.sueldo,0) AS sueldo, IFNULL(e.tipo_pago,'') AS tipo_pago, " &
                "       IFNULL(p.dias,7) AS dias " &
                "FROM empleadosreal e LEFT JOIN periodos p ON p.id = e.id_periodo " &
                "WHERE e.id = @emp", cn)
                cmd.Parameters.Add("@emp", MySqlDbType.Int32).Value = idEmpleado
                Using r As MySqlDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then Return sinDato
                    Dim sueldo As Decimal = Convert.ToDecimal(r("sueldo"))
                    If sueldo <= 0D Then Return sinDato
                    Dim tipoPago As String = r("tipo_pago").ToString()
                    Dim dias As Integer = Convert.ToInt32(r("dias"))
                    ' For daily pay the salary is multiplied by the period's days. For example,
                    ' 300 over a 7-day period gives 2100. A missing period counts as 7 days, and
                    ' fewer than 1 counts as 1. Any other pay type is taken as already per period.
                    Dim total As Decimal = If(
                        tipoPago.Equals("Diario", StringComparison.OrdinalIgnoreCase),
                        sueldo * Math.Max(1, dias),
                        sueldo)
                    Return New Capacidad With {
                        .Importe = total,
                        .Origen = "su sueldo del catalogo (todavia no tiene nominas cerradas)",
                        .Comprobable = True}
                End Using
            End Using

        Catch
            ' Connection and conversion errors are swallowed here, so a failed estimate means no
            ' warning rather than a failed save.
            Return sinDato
        End Try

        Return sinDato
    End Function

    ''' <summary>
    ''' Mensaje cuando un PRESTAMO por cuotas tiene un abono por periodo que se lleva
    ''' el ingreso entero (o mas de la mitad). Cadena vacia si no hay por que avisar.
    ''' </summary>
    Friend Function AvisoPrestamo(cap As Capacidad, descuentoPorPeriodo As Decimal, montoTotal As Decimal) As String
        If Not cap.Comprobable OrElse cap.Importe <= 0D OrElse descuentoPorPeriodo <= 0D Then Return ""

        ' Cuantos periodos iba a tardar en pagarse.
        Dim periodos As Integer = 0
        If descuentoPorPeriodo > 0D AndAlso montoTotal > 0D Then
            ' Ceiling counts a partial last payment as a period. For example, 1000 at 300 per
            ' period takes 4 periods. The line is only added when more than one period is needed.
            periodos = Convert.ToInt32(Math.Ceiling(montoTotal / descuentoPorPeriodo))
        End If
        Dim cuantos As String = If(periodos > 1,
            Environment.NewLine & "A ese ritmo tarda " & periodos & " periodos en pagarse.",
            "")

        ' This check must run before the half check, because any amount at or above the income
        ' also exceeds half of it.
        If descuentoPorPeriodo >= cap.Importe Then
            Return "El abono de " & descuentoPorPeriodo.ToString("C2") & " por periodo se lleva TODO lo que gana." & Environment.NewLine &
                   "Segun " & cap.Origen & " dispone de " & cap.Importe.ToString("C2") & " por periodo." & Environment.NewLine &
                   "Su nomina va a salir en CERO hasta que lo termine de pagar." & cuantos
        End If

        ' The comparison is strictly more than half, so exactly half (for example, 1500 of 3000)
        ' gives no warning.
        If descuentoPorPeriodo > (cap.Importe / 2D) Then
            Return "El abono de " & descuentoPorPeriodo.ToString("C2") & " se lleva mas de la mitad de lo que gana." & Environment.NewLine &
                   "Segun " & cap.Origen & " dispone de " & cap.Importe.ToString("C2") & " por periodo." & cuantos
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Mensaje cuando un ADELANTO pesa mucho en relacion con el ingreso. Los
    ''' adelantos no se abonan: se aplican completos en una sola nomina, asi que
    ''' uno mayor al ingreso propio no se va a poder descontar.
    ''' </summary>
    Friend Function AvisoAdelanto(cap As Capacidad, cantidad As Decimal) As String
        If Not cap.Comprobable OrElse cap.Importe <= 0D OrElse cantidad <= 0D Then Return ""

        ' As with loans, the whole-income case goes first so it is not reported as only more than
        ' half.
        If cantidad > cap.Importe Then
            Return "Este adelanto de " & cantidad.ToString("C2") & " es MAYOR que todo lo que gana en un periodo." & Environment.NewLine &
                   "Segun " & cap.Origen & " dispone de " & cap.Importe.ToString("C2") & "." & Environment.NewLine &
                   Environment.NewLine &
                   "Un adelanto se descuenta COMPLETO en una sola nomina, asi que este no se va a poder cobrar: " &
                   "se quedaria pendiente periodo tras periodo." & Environment.NewLine &
                   "Si de verdad se le va a entregar esa cantidad, registralo como PRESTAMO y ponle un abono por periodo."
        End If

        If cantidad > (cap.Importe / 2D) Then
            Return "Este adelanto de " & cantidad.ToString("C2") & " se lleva mas de la mitad de lo que gana en el periodo." & Environment.NewLine &
                   "Segun " & cap.Origen & " dispone de " & cap.Importe.ToString("C2") & "." & Environment.NewLine &
                   "Se descuenta COMPLETO en una sola nomina."
        End If

        Return ""

    End Function

    ''' <summary>
    ''' False cuando el usuario decide no guardar. Sin aviso se guarda sin preguntar.
    ''' </summary>
    Friend Function ConfirmarAviso(aviso As String, titulo As String) As Boolean
        If String.IsNullOrWhiteSpace(aviso) Then Return True
        ' The default button is No, so pressing Enter does not save past the warning.
        Return MessageBox.Show(aviso & Environment.NewLine & Environment.NewLine & "¿Guardar de todas formas?",
                               titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

End Module
