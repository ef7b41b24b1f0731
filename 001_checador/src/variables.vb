Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

''' <summary>
''' Holds process-wide database settings, the shared MySQL connection and data objects, and helpers
''' used across the forms. Connection values start as defaults and are replaced once from the active
''' saved connection the first time a connection string is built. That already happens while this
''' module initializes, because the shared conexion field builds one. AplicarConexion can later swap
''' in other values and rebuild that field. Per-operation helpers take their own connection from
''' ObtenerConexion and dispose it. Other helpers spell numbers in Spanish words, compute charge and
''' week-start dates, create users with a SHA-256 hash and describe the local machine.
''' </summary>
Module variables

    Public Const rutaConexion = "C:\ruta\cadena.var" ' <- modificala por tu ruta
    Public cerrar As Integer

    ' --- Valores por defecto (se sobreescriben desde modConexionesGuardadas) ---
    Public server As String = "127.0.0.1"
    Public user As String = "root"
    Public pass As String = "CHANGE_ME"
    Public bd As String = "checador"
    Public puerto As String = "3306"

    ''' <summary>
    ''' One-shot guard for the saved-settings load. AplicarConexion also sets it, so a later load
    ''' cannot overwrite values the user just picked.
    ''' </summary>
    Private configuracionConexionCargada As Boolean = False

    ''' <summary>Carga host/puerto/usuario/clave/BD desde la conexion activa guardada.
    ''' Se hace una sola vez.</summary>
    Public Sub CargarConfiguracionConexion()
        If configuracionConexionCargada Then Exit Sub
        ' The flag is set before the attempt, so a failed load is not retried and the defaults
        ' stay in force for the rest of the run.
        configuracionConexionCargada = True
        Try
            ' If there is no active saved connection, or anything throws, the current values are
            ' kept unchanged.
            Dim d = modConexionesGuardadas.Cargar().ObtenerActiva()
            If d IsNot Nothing Then TomarValores(d)
        Catch
            ' con valores por defecto
        End Try
    End Sub

    ''' <summary>Aplica una conexion recien elegida (e.g. en el login) y
    ''' reconstruye el objeto <c>conexion</c> global.</summary>
    Public Sub AplicarConexion(d As modConexionesGuardadas.DatosConexion)
        If d Is Nothing Then Exit Sub
        TomarValores(d)
        ' This must be set before ObtenerCadenaConexion runs below. Otherwise its first-time load
        ' would replace the chosen values with the stored active connection.
        configuracionConexionCargada = True
        Try
            ' Errors while closing the old shared connection are ignored so the replacement still
            ' happens.
            If conexion IsNot Nothing AndAlso conexion.State <> ConnectionState.Closed Then conexion.Close()
        Catch
        End Try
        conexion = New MySql.Data.MySqlClient.MySqlConnection(ObtenerCadenaConexion())
    End Sub

    Private Sub TomarValores(d As modConexionesGuardadas.DatosConexion)
        server = d.Servidor
        puerto = d.Puerto
        user = d.Usuario
        pass = d.Clave
        bd = d.BaseDatos
    End Sub

    Public Function ObtenerCadenaConexion() As String
        CargarConfiguracionConexion()
        ' Pooling is keyed on this exact string. The new connections from ObtenerConexion
        ' therefore reuse up to 10 pooled physical connections while the settings stay unchanged.
        Return $"Server={server};Port={puerto};Database={bd};Uid={user};Pwd={pass};SslMode=Preferred;AllowPublicKeyRetrieval=true;Pooling=true;MinimumPoolSize=1;MaximumPoolSize=10;UseCompression=true;DefaultCommandTimeout=60;"
    End Function

    Public Function ObtenerConexion() As MySql.Data.MySqlClient.MySqlConnection
        ' Each call returns a new, unopened connection that the caller owns and must dispose, as
        ' the Using blocks below do.
        Return New MySql.Data.MySqlClient.MySqlConnection(ObtenerCadenaConexion())
    End Function

    ''' <summary>
    ''' Module fields initialize in textual order, so the defaults above are assigned before this
    ''' initializer triggers the saved-settings load. Moving this field above them would let the
    ''' defaults overwrite the loaded values.
    ''' </summary>
    Public conexion As New MySql.Data.MySqlClient.MySqlConnection(ObtenerCadenaConexion())
    Public idUserOnline As String = ""
    Public userOnline As String = ""
    Public comando As New MySql.Data.MySqlClient.MySqlCommand
    Public adapter As New MySql.Data.MySqlClient.MySqlDataAdapter
    ''' <summary>
    ''' These shared DataSets live for the whole process, and whatever a caller fills into them
    ''' stays until someone clears it.
    ''' </summary>
    Public data As New DataSet
    Public data1 As New DataSet
    Public data2 As New DataSet
    Public data3 As New DataSet
    Public comunidades As New DataSet
    Public tipos_orden As New DataSet
    Public insumos As New DataSet

    Public flujos As New DataSet

    Public herramientas As New DataSet
    Public inventario As New DataSet

    Public tiposcliente As New DataSet
    Public consulta As New DataSet
    Public temporal As New DataSet
    Public temporal1 As New DataSet
    Public formapago As New DataSet
    Public dsequipos As New DataSet

    Public idcliente As String
    Public idclienten As String
    Public id_inventarios As String

    Public idquejas As String
    Public idquejasn As String

    Public conceptospagos As New DataSet


    Public ingresoegreso As New DataSet

    Public provedores As New DataSet
    Public familias As New DataSet

    Public empleados As New DataSet

    Public tiposmovimientos As New DataSet

    ''' <summary>
    ''' Walks the control tree recursively. Handlers are added on every call, so calling it twice on
    ''' the same container attaches each handler twice.
    ''' </summary>
    Public Sub ActivarSeleccionTextoAlEntrar(contenedor As Control)
        For Each control As Control In contenedor.Controls
            If TypeOf control Is TextBoxBase Then
                AddHandler control.Enter, AddressOf SeleccionarTextoAlEntrar
                AddHandler control.MouseUp, AddressOf SeleccionarTextoConMouse
            End If
            If control.HasChildren Then
                ActivarSeleccionTextoAlEntrar(control)
            End If
        Next
    End Sub

    Private Sub SeleccionarTextoAlEntrar(sender As Object, e As EventArgs)
        Dim txt = TryCast(sender, TextBoxBase)
        If txt IsNot Nothing Then txt.SelectAll()
    End Sub

    Private Sub SeleccionarTextoConMouse(sender As Object, e As MouseEventArgs)
        Dim txt = TryCast(sender, TextBoxBase)
        ' Selects all only when the click left no selection, so a drag-selection made with the
        ' mouse is kept.
        If txt IsNot Nothing AndAlso txt.SelectionLength <= 0 Then
            txt.SelectAll()
        End If
    End Sub


    ''' <summary>
    ''' Expects a whole number of zero or more. Select Case tests cases in order, so exact irregular
    ''' words win before each "Is &lt;" range, and each range recurses on a smaller part.
    ''' </summary>
    Function Num2Text(value As Double) As String
        Select Case value
            ' Zero-valued remainders never reach this case, because the exact cases and the Mod
            ' checks below skip them, so this word only appears for an input of 0.
            Case 0 : Num2Text = "zero"
            Case 1 : Num2Text = "UN"
            Case 2 : Num2Text = "DOS"
            Case 3 : Num2Text = "TRES"
            Case 4 : Num2Text = "CUATRO"
            Case 5 : Num2Text = "CINCO"
            Case 6 : Num2Text = "SEIS"
            Case 7 : Num2Text = "SIETE"
            Case 8 : Num2Text = "OCHO"
            Case 9 : Num2Text = "NUEVE"
            Case 10 : Num2Text = "DIEZ"
            Case 11 : Num2Text = "ONCE"
            Case 12 : Num2Text = "DOCE"
            Case 13 : Num2Text = "TRECE"
            Case 14 : Num2Text = "CATORCE"
            Case 15 : Num2Text = "QUINCE"
            ' For example, 16 gives DIECI plus SEIS, which is DIECISEIS.
            Case Is < 20 : Num2Text = "DIECI" & Num2Text(value - 10)
            Case 20 : Num2Text = "VEINTE"
            Case Is < 30 : Num2Text = "VEINTI" & Num2Text(value - 20)
            Case 30 : Num2Text = "TREINTA"
            Case 40 : Num2Text = "CUARENTA"
            Case 50 : Num2Text = "CINCUENTA"
            Case 60 : Num2Text = "SESENTA"
            Case 70 : Num2Text = "SETENTA"
            Case 80 : Num2Text = "OCHENTA"
            Case 90 : Num2Text = "NOVENTA"
            ' For example, 45 gives CUARENTA, then Y, then CINCO. Exact tens were already matched
            ' above, so the remainder here is never 0.
            Case Is < 100 : Num2Text = Num2Text(Int(value \ 10) * 10) & " Y " & Num2Text(value Mod 10)
            Case 100 : Num2Text = "CIEN"
            Case Is < 200 : Num2Text = "CIENTO " & Num2Text(value - 100)
            ' Regular hundreds join the digit word to CIENTOS, for example 300 gives TRESCIENTOS.
            ' The irregular 500, 700 and 900 follow.
            Case 200, 300, 400, 600, 800 : Num2Text = Num2Text(Int(value \ 100)) & "CIENTOS"
            Case 500 : Num2Text = "QUINIENTOS"
            Case 700 : Num2Text = "SETECIENTOS"
            Case 900 : Num2Text = "NOVECIENTOS"
            ' For example, 345 gives TRESCIENTOS and then CUARENTA Y CINCO.
            Case Is < 1000 : Num2Text = Num2Text(Int(value \ 100) * 100) & " " & Num2Text(value Mod 100)
            Case 1000 : Num2Text = "MIL"
            Case Is < 2000 : Num2Text = "MIL " & Num2Text(value Mod 1000)
            Case Is < 1000000
                ' For example, 21000 gives VEINTIUN MIL, because 1 maps to UN. The remainder is
                ' appended only when it is nonzero.
                Num2Text = Num2Text(Int(value \ 1000)) & " MIL"
                If value Mod 1000 <> 0 Then Num2Text = Num2Text & " " & Num2Text(value Mod 1000)
            Case 1000000 : Num2Text = "UN MILLON"
            Case Is < 2000000 : Num2Text = "UN MILLON " & Num2Text(value Mod 1000000)
            Case Is < 1000000000000.0# ' 10 ^ 12
                ' Uses floating division with Int here. For example, 2500000 gives DOS MILLONES
                ' followed by QUINIENTOS MIL.
                Num2Text = Num2Text(Int(value / 1000000)) & " MILLONES "
                If (value - Int(value / 1000000) * 1000000) <> 0 Then Num2Text = Num2Text & " " & Num2Text(value - Int(value / 1000000) * 1000000)
            Case 1000000000000.0#
                Num2Text = "UN BILLON" '/*** Cadena con el numero de 1 billón ***/
            Case Is < 2000000000000.0# ' 2 * 10 ^ 12
                ' Billones here are units of 10^12, so 1500000000000 gives UN BILLON followed by
                ' QUINIENTOS MIL MILLONES.
                Num2Text = "UN BILLON " & Num2Text(value - Int(value / 1000000000000.0#) * 1000000000000.0#)
            Case Else
                Num2Text = Num2Text(Int(value / 1000000000000.0#)) & " BILLONES"
                If (value - Int(value / 1000000000000.0#) * 1000000000000.0#) <> 0 Then Num2Text = Num2Text & " " & Num2Text(value - Int(value / 1000000000000.0#) * 1000000000000.0#)
        End Select
    End Function

    ''' <summary>
    ''' Devuelve la fecha de dia 4 del mes previo al indicado.
    ''' Ejemplo: pasar 7/2025 retorna 4/6/2025
    ''' </summary>
    Public Function ObtenerFechaCargo(mes As Integer, año As Integer) As Date
        ' January wraps to the previous year, for example month 1 of 2025 gives 4 December 2024. A
        ' month outside 1 to 12 other than 13 makes the Date constructor throw.
        If mes = 1 Then
            Return New Date(año - 1, 12, 4)
        Else
            Return New Date(año, mes - 1, 4)
        End If
    End Function

    Public Function CrearUsuarioConClavePersonalizada(nombre As String, usuario As String, contraseña As String) As Boolean
        ' The inputs are checked before any connection is opened. Each exit path of this function
        ' shows exactly one message box.
        If String.IsNullOrWhiteSpace(nombre) OrElse String.IsNullOrWhiteSpace(usuario) OrElse String.IsNullOrWhiteSpace(contraseña) Then
            MessageBox.Show("Todos los campos son obligatorios.")
            Return False
        End If

        Try
            Using conn As MySqlConnection = ObtenerConexion()
                conn.Open()

                ' Validar límite de usuarios
                Dim msgLimite As String = ""
                ' The limit check comes before the duplicate check and uses the same open
                ' connection. Whatever it puts in msgLimite is what the user sees.
                If Not EmpresaConfiguracion.PuedeAgregarUsuario(conn, msgLimite) Then
                    MessageBox.Show(msgLimite, "Limite de usuarios", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If

                ' Verificar si el usuario ya existe
                Using cmdCheck As New MySqlCommand("SELECT COUNT(*) FROM usuarios WHERE usuario = @usuario", conn)
                    cmdCheck.Parameters.AddWithValue("@usuario", usuario)
                    ' Any existing row with the same usuario rejects the new user.
                    Dim existe As Integer = Convert.ToInt32(cmdCheck.ExecuteScalar())
                    If existe > 0 Then
                        MessageBox.Show("El nombre de usuario ya está registrado.")
                        Return False
                    End If
                End Using

                ' Cifrar contraseña manualmente
                Dim hash As String = CifrarSHA256(contraseña)

                ' Insertar nuevo usuario
                Using cmdInsert As New MySqlCommand("INSERT INTO usuarios (nombre, usuario, password_hash) VALUES (@nombre, @usuario, @password)", conn)
                    cmdInsert.Parameters.AddWithValue("@nombre", nombre)
                    cmdInsert.Parameters.AddWithValue("@usuario", usuario)
                    cmdInsert.Parameters.AddWithValue("@password", hash)
                    cmdInsert.ExecuteNonQuery()
                End Using
            End Using

            MessageBox.Show("Usuario creado exitosamente.")
            Return True
        Catch ex As Exception
            MessageBox.Show("Error al crear usuario: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function CifrarSHA256(texto As String) As String
        Using hasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            ' UTF-8 bytes are hashed to 32 bytes, and "x2" turns each byte into two lowercase hex
            ' digits. A Nothing input makes GetBytes throw.
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(texto)
            Dim hash As Byte() = hasher.ComputeHash(bytes)

            Dim builder As New System.Text.StringBuilder()
            For Each b In hash
                builder.Append(b.ToString("x2"))
            Next

            Return builder.ToString()
        End Using
    End Function

    Public Function ObtenerIP() As String
        Try
            Dim direcciones = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList
            For Each ip In direcciones
                If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    Return ip.ToString()
                End If
            Next
            Return "127.0.0.1"
        Catch ex As Exception
            Return "0.0.0.0"
        End Try
    End Function

    Public Function ObtenerUserAgent() As String
        Try
            Dim sistema = My.Computer.Info.OSFullName
            Dim version = My.Computer.Info.OSVersion
            Dim arquitectura = If(Environment.Is64BitOperatingSystem, "x64", "x86")
            Dim nombrePC = Environment.MachineName
            Dim usuario = Environment.UserName

            ' The pieces are joined into one line separated by pipes. Any failure while reading
            ' them returns the fixed fallback text instead.
            Return $"SO: {sistema} ({arquitectura}) | Versión: {version} | PC: {nombrePC} | Usuario: {usuario}"
        Catch ex As Exception
            Return "Información de dispositivo no disponible"
        End Try
    End Function

    ''' <summary>
    ''' Calcula el inicio de la semana donde se ubica una fecha, ajustado al
    ''' dia en que inicia la semana de la sucursal. diaInicio: 0=domingo ... 6=sabado.
    ''' </summary>
    Public Function InicioDeSemanaPara(fecha As Date, diaInicio As Integer) As Date
        ' Adding 7 keeps the value non-negative, because VB Mod takes the sign of the dividend.
        ' With diaInicio 1, a Wednesday (3) gives 2 and a Sunday (0) gives 6, both back to Monday.
        ' AddDays keeps the time of day.
        Dim offset As Integer = ((CInt(fecha.DayOfWeek) - diaInicio) + 7) Mod 7
        Return fecha.AddDays(-offset)
    End Function

    ''' <summary>
    ''' Obtiene desde la BD el dia de inicio de semana de una sucursal.
    ''' Si no se encuentra, regresa 1 (lunes) por compatibilidad.
    ''' </summary>
    Public Function ObtenerDiaInicioSemana(idSucursal As Integer) As Integer
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()
                ' IFNULL covers a null column. A missing row makes ExecuteScalar return Nothing,
                ' and that case and any exception fall through to 1. The returned value is not
                ' range-checked.
                Using cmd As New MySqlCommand("SELECT IFNULL(dia_inicio_semana, 1) FROM sucursales WHERE id = @id", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idSucursal
                    Dim resultado = cmd.ExecuteScalar()
                    If resultado IsNot Nothing AndAlso Not IsDBNull(resultado) Then
                        Return CInt(resultado)
                    End If
                End Using
            End Using
        Catch
        End Try
        Return 1
    End Function

    Public Class Comunidad
        Public Property Id As Integer
        Public Property Descripcion As String

        ''' <summary>
        ''' List controls with no DisplayMember show ToString, so the description is displayed while
        ''' Id stays with the item.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Descripcion
        End Function
    End Class

End Module
