''' <summary>
''' Supplies the statutory holiday calendar and reads holidays from the dias_festivos table.
''' FechasDeLey computes each year's fixed and movable dates. AsegurarFestivosDeLey inserts them for
''' the current and next year when that year has no rows, or has exactly the SiembraVieja set.
''' Cargar returns a date-to-description map for a range, Etiqueta formats one description, and
''' FestivosPagables caps how many rested holidays are paid.
''' </summary>
Module modDiasFestivos

    ''' <summary>
    ''' Pay factor for a worked holiday; 2 means double.
    ''' </summary>
    Public Const FactorFestivoTrabajado As Decimal = 2D

    ''' <summary>
    ''' Fixed set of seven dates that EsSiembraVieja compares a year's stored rows against.
    ''' </summary>
    Private ReadOnly SiembraVieja As Date() = New Date() {
        New Date(2027, 1, 1),
        New Date(2027, 2, 1),
        New Date(2027, 3, 15),
        New Date(2027, 5, 1),
        New Date(2027, 9, 16),
        New Date(2027, 11, 15),
        New Date(2027, 12, 25)}

    ''' <summary>
    ''' Entries come out in calendar order, and the list has seven, eight or nine items. Any year
    ''' with anio Mod 6 = 2 also has anio Mod 3 = 2, so it gets both conditional dates.
    ''' </summary>
    Public Function FechasDeLey(ByVal anio As Integer) As List(Of (Fecha As Date, Descripcion As String))
        Dim resultado As New List(Of (Fecha As Date, Descripcion As String)) From {
            (New Date(anio, 1, 1), "Año Nuevo"),
            (EnesimoDia(anio, 2, DayOfWeek.Monday, 1), "Día de la Constitución"),
            (EnesimoDia(anio, 3, DayOfWeek.Monday, 3), "Natalicio de Benito Juárez"),
            (New Date(anio, 5, 1), "Día del Trabajo")
        }
        If anio Mod 3 = 2 Then resultado.Add((EnesimoDia(anio, 6, DayOfWeek.Sunday, 1), "Jornada electoral federal"))
        resultado.Add((New Date(anio, 9, 16), "Día de la Independencia"))
        If anio Mod 6 = 2 Then resultado.Add((New Date(anio, 10, 1), "Transmisión del Poder Ejecutivo Federal"))
        resultado.Add((EnesimoDia(anio, 11, DayOfWeek.Monday, 3), "Revolución Mexicana"))
        resultado.Add((New Date(anio, 12, 25), "Navidad"))
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the n-th occurrence of a weekday in a month, where dif is the number of days from
    ''' the 1st to the first such weekday. Example: if the 1st is a Wednesday (3) and Monday (1) is
    ''' wanted, dif = (1 - 3 + 7) Mod 7 = 5. The first Monday is then the 6th, and for n = 3 the
    ''' result is the 20th.
    ''' </summary>
    Private Function EnesimoDia(ByVal anio As Integer, ByVal mes As Integer, ByVal dia As DayOfWeek, ByVal n As Integer) As Date
        Dim primero As New Date(anio, mes, 1)
        Dim dif As Integer = (CInt(dia) - CInt(primero.DayOfWeek) + 7) Mod 7
        Return primero.AddDays(dif + 7 * (n - 1))
    End Function

    Public Function EsSiembraVieja(ByVal fechas As IEnumerable(Of Date)) As Boolean
        ' Times are stripped and one fixed date is excluded, so that extra row alone does not
        ' block a match. Duplicates are removed, so the year must hold exactly the same seven
        ' distinct dates, no more and no fewer.
        Dim lista As List(Of Date) = (From f In fechas Select d = f.Date Where d <> New Date(2027, 11, 2)).Distinct().ToList()
        Return lista.Count = SiembraVieja.Length AndAlso SiembraVieja.All(Function(f) lista.Contains(f))
    End Function

    ''' <summary>
    ''' Expects an open connection. The fixed DELETE runs on every call, before any year is checked.
    ''' </summary>
    Public Sub AsegurarFestivosDeLey(ByVal cn As MySql.Data.MySqlClient.MySqlConnection, ByVal hoy As Date)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "DELETE FROM dias_festivos WHERE fecha='2027-11-02' AND descripcion='Día de Muertos'", cn)
            cmd.ExecuteNonQuery()
        End Using

        ' Only the current and the following year are handled; other years are never filled.
        For anio As Integer = hoy.Year To hoy.Year + 1
            Dim existentes As New List(Of Date)
            Using cmdCargar As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT fecha FROM dias_festivos WHERE fecha BETWEEN @ini AND @fin", cn)
                cmdCargar.Parameters.Add("@ini", MySql.Data.MySqlClient.MySqlDbType.Date).Value = New Date(anio, 1, 1)
                cmdCargar.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = New Date(anio, 12, 31)
                Using dr As MySql.Data.MySqlClient.MySqlDataReader = cmdCargar.ExecuteReader()
                    While dr.Read()
                        existentes.Add(CDate(dr("fecha")).Date)
                    End While
                End Using
            End Using

            ' A year with its own rows is left alone unless those rows are exactly the
            ' SiembraVieja set. An empty year, or one holding just that set, is filled from
            ' FechasDeLey.
            If existentes.Count > 0 AndAlso Not EsSiembraVieja(existentes) Then Continue For

            For Each festivo In FechasDeLey(anio)
                Using cmdIns As New MySql.Data.MySqlClient.MySqlCommand(
                        "INSERT IGNORE INTO dias_festivos (fecha, descripcion) VALUES (@f, @d)", cn)
                    cmdIns.Parameters.Add("@f", MySql.Data.MySqlClient.MySqlDbType.Date).Value = festivo.Fecha
                    cmdIns.Parameters.AddWithValue("@d", festivo.Descripcion)
                    cmdIns.ExecuteNonQuery()
                End Using
            Next
        Next
    End Sub

    ''' <summary>
    ''' A later row with the same date overwrites an earlier one, so each day maps to one
    ''' description. A null description becomes an empty string.
    ''' </summary>
    Public Function Cargar(ByVal cn As MySql.Data.MySqlClient.MySqlConnection,
                           ByVal inicio As Date, ByVal fin As Date) As Dictionary(Of Date, String)
        Dim resultado As New Dictionary(Of Date, String)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                "SELECT fecha, IFNULL(descripcion,'') AS descripcion FROM dias_festivos WHERE fecha BETWEEN @ini AND @fin", cn)
            cmd.Parameters.Add("@ini", MySql.Data.MySqlClient.MySqlDbType.Date).Value = inicio.Date
            cmd.Parameters.Add("@fin", MySql.Data.MySqlClient.MySqlDbType.Date).Value = fin.Date
            Using dr As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    resultado(CDate(dr("fecha")).Date) = dr("descripcion").ToString()
                End While
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Opens its own connection. Any connection or query error returns an empty map, which looks
    ''' the same as a range with no holidays.
    ''' </summary>
    Public Function Cargar(ByVal inicio As Date, ByVal fin As Date) As Dictionary(Of Date, String)
        Try
            Using cn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Return Cargar(cn, inicio, fin)
            End Using
        Catch
            Return New Dictionary(Of Date, String)
        End Try
    End Function

    ''' <summary>
    ''' A blank or null description gives plain "Festivo"; otherwise the trimmed text goes in
    ''' parentheses.
    ''' </summary>
    Public Function Etiqueta(ByVal descripcion As String) As String
        If String.IsNullOrWhiteSpace(descripcion) Then Return "Festivo"
        Return "Festivo (" & descripcion.Trim() & ")"
    End Function

    ''' <summary>
    ''' A count of zero or below gives 0. Without the worked-days rule, all rested holidays are
    ''' paid; with it, at most diasEsperados - 1 are paid. Example: 3 rested and 2 expected gives
    ''' Min(3, 1) = 1, while 1 or 0 expected days pays none.
    ''' </summary>
    Public Function FestivosPagables(ByVal festivosDescansados As Integer, ByVal soloDiasTrabajados As Boolean,
                                     ByVal diasEsperados As Integer) As Integer
        If festivosDescansados <= 0 Then Return 0
        If Not soloDiasTrabajados Then Return festivosDescansados
        Return Math.Min(festivosDescansados, Math.Max(0, diasEsperados - 1))
    End Function

End Module
