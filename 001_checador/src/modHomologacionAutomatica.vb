Imports MySql.Data.MySqlClient

''' <summary>
''' Enlace de los usuarios de los relojes (empleadosch) con su ficha de empleado
''' (empleadosreal). Lo usan la pantalla de homologacion (boton Auto) y la sincronizacion de
''' checadas al terminar (Resolver).
''' </summary>
Public Module modHomologacionAutomatica
    Private Const NombreRellenoChecador As String = "Checador Online"

    ''' <summary>Lo que hizo Resolver, para el resumen de la sincronizacion.</summary>
    Public Class Resultado
        Public Property Enlazados As Integer
        Public Property Altas As Integer
        Public Property ChecadasRecuperadas As Integer
        Public Property ReferenciasSoltadas As Integer
        Public ReadOnly Property Decisiones As New List(Of String)
        Public ReadOnly Property SinResolver As New List(Of String)

        Public ReadOnly Property HuboAlgo As Boolean
            Get
                Return Enlazados > 0 OrElse Altas > 0 OrElse ChecadasRecuperadas > 0
            End Get
        End Property
    End Class

    ''' <summary>Jornada por omision de la sucursal, para el empleado que se da de alta solo.</summary>
    Public Function JornadaDeLaSucursal(cn As MySqlConnection, idSucursal As Integer) As (DiaDescanso As Integer, SoloDiasTrabajados As Integer, DiasEsperados As Integer)
        Using cmd As New MySqlCommand("SELECT IFNULL(dia_descanso,0), IFNULL(dias_trabajados_periodo,6), IFNULL(modo_dias_nomina,'DIAS_TRABAJADOS') FROM sucursales WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", idSucursal)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return (0, 0, 6)
                Return (Convert.ToInt32(rd(0)), If(rd.GetString(2) = "DIAS_TRABAJADOS", 1, 0), Convert.ToInt32(rd(1)))
            End Using
        End Using
    End Function

    Private Function Escalar(cn As MySqlConnection, sql As String) As Integer
        Using cmd As New MySqlCommand(sql, cn)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Suelta las referencias a fichas borradas y enlaza cada usuario de reloj sin ficha (por
    ''' numero, por nombre, o dandolo de alta), con los mismos pasos que el boton Auto.
    ''' </summary>
    Public Function Resolver(cn As MySqlConnection) As Resultado
        Dim r As New Resultado()
        Using cmd As New MySqlCommand("UPDATE empleadosch ech LEFT JOIN empleadosreal er ON er.id = ech.id_empleado_real SET ech.id_empleado_real = NULL WHERE ech.id_empleado_real IS NOT NULL AND er.id IS NULL", cn)
            r.ReferenciasSoltadas = cmd.ExecuteNonQuery()
        End Using
        Using cmd As New MySqlCommand("UPDATE checadas c LEFT JOIN empleadosreal er ON er.id = c.id_empleado SET c.id_empleado = NULL WHERE c.id_empleado IS NOT NULL AND er.id IS NULL", cn)
            r.ReferenciasSoltadas += cmd.ExecuteNonQuery()
        End Using
        Dim sinDueno = Escalar(cn, "SELECT COUNT(*) FROM checadas WHERE id_empleado IS NULL")

        Dim pendientes As New DataTable()
        Using da As New MySqlDataAdapter("SELECT ech.id, ech.numero_checada, IFNULL(ech.nombre,'') AS nombre, IFNULL(r.nombre,'(sin reloj)') AS reloj FROM empleadosch ech LEFT JOIN relojes r ON r.id = ech.id_reloj_origen WHERE ech.id_empleado_real IS NULL AND IFNULL(ech.activo,1)=1 ORDER BY ech.id", cn)
            da.Fill(pendientes)
        End Using
        For Each row As DataRow In pendientes.Rows
            Dim idCh = Convert.ToInt32(row("id"))
            Dim numero = row("numero_checada").ToString().Trim()
            Dim nombre = row("nombre").ToString().Trim()
            Try
                Dim creado As Boolean = False
                Dim idReal = EjecutarAuto(idCh, nombre, numero, cn, creado)
                If creado Then
                    r.Altas += 1
                Else
                    r.Enlazados += 1
                    Using cmd As New MySqlCommand("SELECT ech.nombre, IFNULL(rl.nombre,'(sin reloj)') FROM empleadosch ech LEFT JOIN relojes rl ON rl.id = ech.id_reloj_origen WHERE ech.id_empleado_real=@r AND ech.id<>@id AND UPPER(TRIM(ech.nombre))<>UPPER(TRIM(@n)) LIMIT 1", cn)
                        cmd.Parameters.AddWithValue("@r", idReal)
                        cmd.Parameters.AddWithValue("@id", idCh)
                        cmd.Parameters.AddWithValue("@n", nombre)
                        Using rd = cmd.ExecuteReader()
                            If rd.Read() Then r.Decisiones.Add("#" & numero & ": '" & nombre & "' (" & row("reloj").ToString() & ") = '" & rd.GetString(0) & "' (" & rd.GetString(1) & ")")
                        End Using
                    End Using
                End If
            Catch ex As Exception
                r.SinResolver.Add("#" & numero & " " & nombre & " (" & row("reloj").ToString() & "): " & ex.Message)
            End Try
        Next
        VpsSyncService.BackfillChecadasIdEmpleado(cn)
        r.ChecadasRecuperadas = Math.Max(0, sinDueno - Escalar(cn, "SELECT COUNT(*) FROM checadas WHERE id_empleado IS NULL"))
        Return r
    End Function

    ' ============================================================
    '  HOMOLOGACIÓN AUTOMÁTICA
    '  Calcula el empleadosreal al que se liga el registro de
    '  empleadosch, aplicando en orden:
    '   1. Coincidencia exacta del número de checada con empleadosreal.numero_empleado.
    '   2. Coincidencia por nombre (solo si el nombre del reloj no es un
    '      registro automático "Checador Online"), validando que dicho
    '      empleado real no esté ya homologado contra otro registro de
    '      empleadosch del MISMO reloj.
    '   3. Si no hubo coincidencia, se crea un empleadosreal con nombre
    '      "Checador Online <numerochecada>" cuando el nombre del reloj era
    '      un registro automático, o con el nombre original en caso contrario.
    ' Devuelve el id de empleadosreal al que quedó vinculado el registro.
    ' fueCreado indica si se creó el empleadosreal.
    ' ============================================================

    Private Function EsNombreDeRelleno(nombre As String) As Boolean
        ' Blank names count as filler, so they skip the name match and get a generated name in
        ' step 3.
        If String.IsNullOrWhiteSpace(nombre) Then Return True
        ' This is a prefix match that ignores case, so "checador online 7" counts as filler.
        Return nombre.Trim().StartsWith(NombreRellenoChecador, StringComparison.OrdinalIgnoreCase)
    End Function

    ' True si hay otro empleado de empleadosch con la misma homologación en el
    ' mismo reloj (o sin reloj) que el actual — es decir, que ocuparía el mismo
    ' espacio del checador si se homologara al mismo empleado real.
    Private Function EmpleadoYaTomadoEnEsteReloj(idCh As Integer, idReal As Integer, cn As MySqlConnection) As Boolean
        ' <=> is MySQL's null-safe equality, which is what makes two rows with a NULL clock count
        ' as the same clock. Inactive rows are counted too. An unknown idCh joins nothing and
        ' gives 0.
        Using cmd As New MySqlCommand(
            "SELECT COUNT(*) FROM empleadosch otro " &
            "INNER JOIN empleadosch actual ON actual.id = @idCh " &
            "WHERE otro.id <> actual.id " &
            "  AND otro.id_reloj_origen <=> actual.id_reloj_origen " &
            "  AND otro.id_empleado_real = @idReal",
            cn)
            cmd.Parameters.AddWithValue("@idCh", idCh)
            cmd.Parameters.AddWithValue("@idReal", idReal)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Public Function EjecutarAuto(idCh As Integer, nombreCh As String,
                                  numeroChecada As String, cn As MySqlConnection,
                                  ByRef fueCreado As Boolean) As Integer
        fueCreado = False

        ' 1) Coincidencia exacta por número de checada
        Dim idRealPorNumero As Integer = 0
        If Not String.IsNullOrWhiteSpace(numeroChecada) Then
            Using cmd As New MySqlCommand(
                "SELECT id FROM empleadosreal WHERE numero_empleado = @num LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@num", numeroChecada)
                Dim encontrado = cmd.ExecuteScalar()
                If encontrado IsNot Nothing Then idRealPorNumero = Convert.ToInt32(encontrado)
            End Using
        End If

        If idRealPorNumero > 0 Then
            Homologar(idCh, idRealPorNumero, cn)
            Return idRealPorNumero
        End If

        ' 2) Coincidencia por nombre (solo si el nombre del reloj no es
        '    un registro automático), validando que el empleado real no esté
        '    ya ocupado en otro registro de empleadosch del MISMO reloj.
        Dim idRealPorNombre As Integer = 0
        If Not EsNombreDeRelleno(nombreCh) Then
            Using cmd As New MySqlCommand(
                "SELECT id FROM empleadosreal " &
                "WHERE UPPER(TRIM(nombre)) = UPPER(TRIM(@nom)) LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@nom", nombreCh)
                Dim encontrado = cmd.ExecuteScalar()
                If encontrado IsNot Nothing Then idRealPorNombre = Convert.ToInt32(encontrado)
            End Using
        End If

        ' A name match that is already taken on this clock falls through to step 3, so a second
        ' record with the same name is created.
        If idRealPorNombre > 0 AndAlso Not EmpleadoYaTomadoEnEsteReloj(idCh, idRealPorNombre, cn) Then
            Homologar(idCh, idRealPorNombre, cn)
            Return idRealPorNombre
        End If

        ' 3) No hubo coincidencia (o el empleado real ya está tomado en este
        '    reloj) → crear empleadosreal. Si el reloj tenía un nombre
        '    automático, nombre = "Checador Online <numero>".
        Dim idSucursal As Integer = 1
        ' IFNULL covers a NULL branch, and a missing row returns Nothing. Both leave the default
        ' 1.
        Using cmd As New MySqlCommand("SELECT IFNULL(id_sucursal,1) FROM empleadosch WHERE id = @id", cn)
            cmd.Parameters.AddWithValue("@id", idCh)
            Dim s = cmd.ExecuteScalar()
            If s IsNot Nothing Then idSucursal = Convert.ToInt32(s)
        End Using

        ' Trim drops the trailing space when there is no number. Number 15 gives "Checador Online
        ' 15", and an empty number gives "Checador Online".
        Dim nombreNuevo As String = If(EsNombreDeRelleno(nombreCh),
                                       ("Checador Online " & numeroChecada).Trim(),
                                       nombreCh)

        ' El nuevo empleado toma la jornada por defecto de su sucursal.
        Dim jornada = JornadaDeLaSucursal(cn, idSucursal)
        Using cmd As New MySqlCommand(
            "INSERT INTO empleadosreal(nombre, apellido, numero_empleado, activo, " &
            "id_sucursal, tipo_pago, id_periodo, dia_descanso, " &
            "solo_dias_trabajados, dias_trabajados_periodo) " &
            "VALUES(@nombre, '', @numero, 1, @id_sucursal, 'SEMANAL', 1, " &
            "@descanso, @solo, @esperados)", cn)
            cmd.Parameters.AddWithValue("@nombre", nombreNuevo)
            ' The new record keeps the clock number as numero_empleado. A later run will link any
            ' other empleadosch row with the same number to it through step 1.
            cmd.Parameters.AddWithValue("@numero", numeroChecada)
            cmd.Parameters.AddWithValue("@id_sucursal", idSucursal)
            cmd.Parameters.AddWithValue("@descanso", jornada.DiaDescanso)
            cmd.Parameters.AddWithValue("@solo", jornada.SoloDiasTrabajados)
            cmd.Parameters.AddWithValue("@esperados", jornada.DiasEsperados)
            cmd.ExecuteNonQuery()

            ' LastInsertedId belongs to this INSERT on this connection, so it must be read here,
            ' before any other statement.
            Dim idRealCreado As Integer = CInt(cmd.LastInsertedId)
            Homologar(idCh, idRealCreado, cn)
            fueCreado = True
            Return idRealCreado
        End Using
    End Function

    ''' <summary>
    ''' Manual and automatic linking both go through here, so every link also runs the backfill,
    ''' after the UPDATE and on the same connection.
    ''' </summary>
    Public Sub Homologar(idCh As Integer, idReal As Integer, cn As MySqlConnection)
        Using cmd As New MySqlCommand(
            "UPDATE empleadosch SET id_empleado_real = @idReal WHERE id = @idCh", cn)
            cmd.Parameters.AddWithValue("@idReal", idReal)
            cmd.Parameters.AddWithValue("@idCh", idCh)
            cmd.ExecuteNonQuery()
        End Using

        VpsSyncService.BackfillChecadasIdEmpleado(cn, idCh)
    End Sub
End Module
