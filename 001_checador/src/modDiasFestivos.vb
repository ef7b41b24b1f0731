Imports MySql.Data.MySqlClient

''' <summary>
''' Catálogo de días festivos y su pago.
''' Los festivos de ley se conocen por anticipado (fechas fijas o lunes
''' determinados), así que no se captura nada a mano: se generan solos aquí
''' y se siembran para el año en curso y el siguiente.
''' </summary>
Public Module modDiasFestivos

    ''' <summary>Factor sobre día oro cuando un festivo se trabaja:
    ''' se paga el día ordinario + 1 día oro.</summary>
    Public Const FactorFestivoTrabajado As Decimal = 2D

    ' Tabla vieja (siembra 2027).
    ' Se conserva solo para reconocer instalaciones antiguas y refrescarlas.
    Private ReadOnly SiembraVieja As Date() = {
        New Date(2027, 1, 1), New Date(2027, 2, 1), New Date(2027, 3, 15),
        New Date(2027, 5, 1), New Date(2027, 9, 16), New Date(2027, 11, 15), New Date(2027, 12, 25)}

    ''' <summary>
    ''' Festivos de ley de un año.
    ''' · Fechas fijas: Año Nuevo (1 ene), Día del Trabajo (1 may),
    '''   Independencia (16 sep), Navidad (25 dic).
    ''' · Lunes: Constitución (1er lunes de febrero), Juárez (3er lunes de marzo),
    '''   Revolución (3er lunes de noviembre).
    ''' · Jornada electoral federal: 1er domingo de junio en años ≡ 2 (mod 3).
    ''' · Transmisión del Poder Ejecutivo Federal (1 oct) en años ≡ 2 (mod 6).
    ''' </summary>
    Public Function FechasDeLey(ByVal anio As Integer) As List(Of (Fecha As Date, Descripcion As String))
        ' Entries are added in calendar order. The conditional dates are inserted in between to
        ' keep that order.
        Dim lista As New List(Of (Date, String)) From {
            (New Date(anio, 1, 1), "Año Nuevo"),
            (EnesimoDia(anio, 2, DayOfWeek.Monday, 1), "Día de la Constitución"),
            (EnesimoDia(anio, 3, DayOfWeek.Monday, 3), "Natalicio de Benito Juárez"),
            (New Date(anio, 5, 1), "Día del Trabajo")
        }

        ' Jornada electoral federal: primer domingo de junio de cada año ≡ 2 (mod 3)
        If anio Mod 3 = 2 Then
            ' A year that is 2 mod 6 is also 2 mod 3, so such a year gets both the electoral
            ' Sunday and October 1.
            lista.Add((EnesimoDia(anio, 6, DayOfWeek.Sunday, 1), "Jornada electoral federal"))
        End If

        lista.Add((New Date(anio, 9, 16), "Día de la Independencia"))

        ' Transmisión del Poder Ejecutivo Federal
        If anio Mod 6 = 2 Then
            lista.Add((New Date(anio, 10, 1), "Transmisión del Poder Ejecutivo Federal"))
        End If

        lista.Add((EnesimoDia(anio, 11, DayOfWeek.Monday, 3), "Revolución Mexicana"))
        lista.Add((New Date(anio, 12, 25), "Navidad"))

        Return lista
    End Function

    ''' <summary>n-ésimo día de la semana en un mes dado.</summary>
    Private Function EnesimoDia(ByVal anio As Integer, ByVal mes As Integer,
                                ByVal dia As DayOfWeek, ByVal n As Integer) As Date
        Dim primero As New Date(anio, mes, 1)
        ' If the 1st of the month is a Thursday (4) and Monday (1) is wanted, delta = (1 - 4 + 7)
        ' mod 7 = 3, giving day 4. For n = 3 that becomes day 18. Callers here use only n = 1 and
        ' 3, which always fall inside the month.
        Dim delta As Integer = (CInt(dia) - CInt(primero.DayOfWeek) + 7) Mod 7
        Return primero.AddDays(delta + 7 * (n - 1))
    End Function

    ''' <summary>
    ''' ¿La tabla conserva aún la siembra vieja sin tocar (sin contar el
    ''' Día de Muertos 2027)?
    ''' </summary>
    Public Function EsSiembraVieja(ByVal fechas As IEnumerable(Of Date)) As Boolean
        ' Compares as sets: times are dropped, repeats are collapsed and the excluded date is
        ' ignored. The result is true only when exactly the old dates remain, with nothing added
        ' and nothing missing.
        Dim actuales As List(Of Date) =
            fechas.Select(Function(f) f.Date).Where(Function(f) f <> New Date(2027, 11, 2)).Distinct().ToList()
        Return actuales.Count = SiembraVieja.Length AndAlso
               SiembraVieja.All(Function(f) actuales.Contains(f))
    End Function

    ''' <summary>
    ''' Siembra los festivos de ley del año en curso y del siguiente.
    ''' Solo siembra un año sin festivos o que conserva intacta la siembra vieja;
    ''' los años con festivos propios del usuario se respetan.
    ''' Idempotente (INSERT IGNORE).
    ''' </summary>
    Public Sub AsegurarFestivosDeLey(ByVal cn As MySqlConnection, ByVal hoy As Date)
        ' Limpia el Día de Muertos 2027 sembrado por versiones anteriores.
        Using fix As New MySqlCommand(
            "DELETE FROM dias_festivos WHERE fecha='2027-11-02' AND descripcion='Día de Muertos'", cn)
            fix.ExecuteNonQuery()
        End Using

        ' Each year is decided on its own. One year may be seeded while the other is left alone.
        For anio As Integer = hoy.Year To hoy.Year + 1
            Dim existentes As New List(Of Date)
            Using cmd As New MySqlCommand("SELECT fecha FROM dias_festivos WHERE fecha BETWEEN @ini AND @fin", cn)
                cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = New Date(anio, 1, 1)
                cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = New Date(anio, 12, 31)
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    While rd.Read() : existentes.Add(CDate(rd("fecha")).Date) : End While
                End Using
            End Using

            ' Sembrar sólo si el año está sin días o conserva la siembra vieja.
            If existentes.Count > 0 AndAlso Not EsSiembraVieja(existentes) Then Continue For

            ' In a year that still holds the old seed, the new dates are added. Old rows whose
            ' dates are not in the new list are not removed. INSERT IGNORE also turns other insert
            ' errors into warnings.
            For Each f In FechasDeLey(anio)
                Using ins As New MySqlCommand("INSERT IGNORE INTO dias_festivos (fecha, descripcion) VALUES (@f, @d)", cn)
                    ins.Parameters.Add("@f", MySqlDbType.Date).Value = f.Fecha
                    ins.Parameters.AddWithValue("@d", f.Descripcion)
                    ins.ExecuteNonQuery()
                End Using
            Next
        Next
    End Sub

    ''' <summary>Carga los festivos en un rango (ya con sesión abierta).</summary>
    Public Function Cargar(ByVal cn As MySqlConnection,
                           ByVal inicio As Date, ByVal fin As Date) As Dictionary(Of Date, String)
        Dim dict As New Dictionary(Of Date, String)
        Using cmd As New MySqlCommand(
            "SELECT fecha, IFNULL(descripcion,'') AS descripcion FROM dias_festivos WHERE fecha BETWEEN @ini AND @fin", cn)
            cmd.Parameters.Add("@ini", MySqlDbType.Date).Value = inicio.Date
            cmd.Parameters.Add("@fin", MySqlDbType.Date).Value = fin.Date
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    ' If a date appears twice, the last row read wins. Keys carry no time part.
                    dict(CDate(rd("fecha")).Date) = rd("descripcion").ToString()
                End While
            End Using
        End Using
        Return dict
    End Function

    ''' <summary>Carga abriendo su propia conexión. Nunca lanza: si no hay BD, diccionario vacío.</summary>
    Public Function Cargar(ByVal inicio As Date, ByVal fin As Date) As Dictionary(Of Date, String)
        ' Any failure, whether connecting or querying, yields an empty dictionary. Callers cannot
        ' tell "no holidays" apart from a database error.
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Return Cargar(cn, inicio, fin)
            End Using
        Catch
            Return New Dictionary(Of Date, String)
        End Try
    End Function

    ''' <summary>Etiqueta de incidencia para una fila marcada como festivo.</summary>
    Public Function Etiqueta(ByVal descripcion As String) As String
        ' Null, empty or whitespace-only descriptions give the plain label.
        If String.IsNullOrWhiteSpace(descripcion) Then Return "Festivo"
        Return "Festivo (" & descripcion.Trim() & ")"
    End Function

    ''' <summary>
    ''' Festivos pagables aplicando la regla "solo días trabajados": con la
    ''' opción activa se pagan como máximo tantos festivos descansados como
    ''' días esperados del periodo menos uno.
    ''' </summary>
    Public Function FestivosPagables(ByVal festivosDescansados As Integer,
                                     ByVal soloDiasTrabajados As Boolean,
                                     ByVal diasEsperados As Integer) As Integer
        ' Zero or negative rested holidays always pays 0. Example: 3 rested holidays with
        ' diasEsperados 2 pays min(3, 1) = 1. With diasEsperados 0 or 1 it pays 0.
        If festivosDescansados <= 0 Then Return 0
        If Not soloDiasTrabajados Then Return festivosDescansados
        Return Math.Min(festivosDescansados, Math.Max(0, diasEsperados - 1))
    End Function

End Module
