''' <summary>
''' Datos del trabajador para usar como sustitución en plantillas de impresión.
''' </summary>
Public Class DatosTrabajadorImpresion
    Public Property Id As Integer = 0
    Public Property Nombre As String = ""
    Public Property Numero As String = ""
    Public Property Puesto As String = ""
    Public Property Sucursal As String = ""
    ''' <summary>
    ''' Nullable because the database column can be NULL; each derived text and count below returns
    ''' an empty string or zero when it has no value.
    ''' </summary>
    Public Property FechaIngreso As Date? = Nothing
    Public Property Rfc As String = ""
    Public Property Nss As String = ""
    Public Property Curp As String = ""

    Public ReadOnly Property IngresoTexto As String
        Get
            If Not FechaIngreso.HasValue Then Return ""
            ' Fixed day/month/year pattern, so the printed date does not depend on the default
            ' Date formatting.
            Return FechaIngreso.Value.ToString("dd/MM/yyyy")
        End Get
    End Property

    Public ReadOnly Property AntiguedadTexto As String
        Get
            ' Recomputed on every read against today's date, so the text changes as time passes.
            Return AntiguedadAl(Date.Today)
        End Get
    End Property

    ''' <summary>Antigüedad al corte (ingreso → corte) en años y meses (calendario).</summary>
    Public Function AntiguedadAl(corte As Date) As String
        If Not FechaIngreso.HasValue Then Return ""
        Dim f = FechaIngreso.Value.Date
        If corte < f Then Return "0 años"
        ' Start from the difference in calendar years, then step back one if this year's
        ' anniversary still lies after the cut date.
        Dim a As Integer = corte.Year - f.Year
        If f.AddYears(a) > corte Then a -= 1
        Dim aniv = f.AddYears(a)
        ' Whole months between the last anniversary and the cut date; e.g. entry on day 15 of
        ' month 3 and a cut on day 10 of month 2 four years later gives a = 3, m = 12 + (2 − 3) =
        ' 11, then 10 because day 10 precedes day 15, so "3 años 10 meses".
        Dim m As Integer = (corte.Year - aniv.Year) * 12 + (corte.Month - aniv.Month)
        If corte.Day < aniv.Day Then m -= 1
        If m < 0 Then m = 0
        Dim s As String = a.ToString() & If(a = 1, " año", " años")
        ' Months are appended only when nonzero, so an exact anniversary yields just the years.
        If m > 0 Then s &= " " & m.ToString() & If(m = 1, " mes", " meses")
        Return s
    End Function

    ''' <summary>Años cumplidos al corte (entero).</summary>
    Public Function AniosCumplidosAl(corte As Date) As Integer
        If Not FechaIngreso.HasValue Then Return 0
        Dim f = FechaIngreso.Value.Date
        If corte < f Then Return 0
        Dim a As Integer = corte.Year - f.Year
        ' Same anniversary rule as AntiguedadAl, without the month part.
        If f.AddYears(a) > corte Then a -= 1
        Return Math.Max(0, a)
    End Function

    ''' <summary>Carga los datos del trabajador desde empleadosreal/sucursales/puestos_empleado.</summary>
    Public Shared Function Obtener(idEmpleado As Integer) As DatosTrabajadorImpresion
        Dim d As New DatosTrabajadorImpresion With {.Id = idEmpleado}
        ' Ids of zero or less skip the query and return an object holding only that id.
        If idEmpleado <= 0 Then Return d
        Try
            Using conn As MySql.Data.MySqlClient.MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                ' LEFT JOINs keep the employee row when branch or position is missing; the
                ' position falls back from the catalog description to the employee's own puesto
                ' column.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(
                    "SELECT TRIM(CONCAT(IFNULL(e.nombre,''),' ',IFNULL(e.apellido,''))) AS nombre, " &
                    "IFNULL(e.numero_empleado,'') AS numero, " &
                    "IFNULL(pu.descripcion, IFNULL(e.puesto,'')) AS puesto, " &
                    "IFNULL(s.nombre,'') AS sucursal, e.fecha_ingreso, " &
                    "IFNULL(e.RFC,'') AS rfc, IFNULL(e.NSS,'') AS nss, IFNULL(e.CURP,'') AS curp " &
                    "FROM empleadosreal e " &
                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                    "LEFT JOIN puestos_empleado pu ON pu.id = e.id_puesto " &
                    "WHERE e.id = @id", conn)
                    cmd.Parameters.AddWithValue("@id", idEmpleado)
                    Using r = cmd.ExecuteReader()
                        If r.Read() Then
                            d.Nombre = Convert.ToString(r("nombre"))
                            d.Numero = Convert.ToString(r("numero"))
                            d.Puesto = Convert.ToString(r("puesto"))
                            d.Sucursal = Convert.ToString(r("sucursal"))
                            ' A NULL entry date leaves FechaIngreso as Nothing.
                            If Not IsDBNull(r("fecha_ingreso")) Then d.FechaIngreso = Convert.ToDateTime(r("fecha_ingreso"))
                            d.Rfc = Convert.ToString(r("rfc"))
                            d.Nss = Convert.ToString(r("nss"))
                            d.Curp = Convert.ToString(r("curp"))
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
        ' Also reached when no row matches or the query throws, leaving the defaults of empty
        ' strings and no date.
        Return d
    End Function
End Class
