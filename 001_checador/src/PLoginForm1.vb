Imports System.Text
Imports MySql.Data.MySqlClient

Public Class PLoginForm1
    Dim conexion As MySqlConnection
    Dim comando As MySqlCommand
    Dim adapter As MySqlDataAdapter
    Private WithEvents BotonInicializarSistema As New Button
    Private LabelInicializar As New Label
    Private WithEvents cboConexion As New ComboBox
    Private LabelConexion As New Label
    Private WithEvents BotonConexiones As New Button
    Private cargandoConexiones As Boolean = False

    Private Sub UsernameTextBox_LostFocus(sender As Object, e As EventArgs)
        If Len(Trim(usuario.Text)) = 0 Then
            usuario.Focus()
        Else
            contraseña.Focus()
        End If
    End Sub
    Private Sub PasswordTextBox_LostFocus(sender As Object, e As EventArgs)
        If Len(Trim(contraseña.Text)) = 0 Then
            usuario.Focus()
        Else
            contraseña.Focus()
            OK.Enabled = True
        End If

    End Sub
    Private Sub OK_Click(sender As Object, e As EventArgs) Handles OK.Click
        validarUsuario1()

    End Sub
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()

    End Sub

    Private Sub validarUsuario1()
        Dim user As String = usuario.Text.Trim
        Dim pass2 As String = CifrarSHA256(contraseña.Text.Trim)

        Using conexion As MySqlConnection = ObtenerConexion()
            Dim query1 As String = "SELECT id,nombre FROM usuarios WHERE usuario = @username AND password_hash = @pass2 LIMIT 1"
            Dim comando As New MySqlCommand(query1, conexion)
            comando.Parameters.AddWithValue("@username", user)
            comando.Parameters.AddWithValue("@pass2", pass2)

            Try
                conexion.Open()
                ' Se asegura que existan el grupo Superadmin y la cuenta 'superadmin'
                ' antes del login, porque solo se crean al inicializar el sistema.
                AsegurarUsuarioSuperadmin(conexion)
                ' Se asegura que exista un Administrador "admin" de entrada (sembrado
                ' en la creacion de la BD, pero por si no existe se crea al instante).
                AsegurarUsuarioAdmin(conexion)
                Dim reader As MySqlDataReader
                If String.Equals(user, "superadmin", StringComparison.OrdinalIgnoreCase) Then
                    Dim validoSA = ValidarSuperadminContraPortal(pass2)
                    If validoSA Is Nothing Then
                        ' No alcanza a confirmarse → se cae al login local (offline).
                    ElseIf Not validoSA.Value Then
                        MessageBox.Show("Usuario o contraseña incorrectos")
                        Exit Sub
                    Else
                        ' Valido y alcanzable: lo deja cacheado.
                        CachearHashSuperadmin(conexion, pass2)
                    End If
                End If
                reader = comando.ExecuteReader()
                If reader.Read Then
                    Dim usuarioID = Convert.ToInt32(reader("id"))
                    Dim nombreUsuario As String = reader("nombre").ToString
                    userOnline = user
                    Sesion.UsuarioActualID = usuarioID
                    Sesion.NombreUsuarioActual = If(String.IsNullOrWhiteSpace(nombreUsuario), user, nombreUsuario.Trim())
                    reader.Close()
                    ' Se aseguran/actualizan todas las estructuras de tablas (incluye
                    ' los módulos nuevos) para que instalaciones viejas crezcan solas.
                    AsegurarTodasLasTablas(conexion)
                    ' Se cargan los perfiles y los permisos
                    Sesion.cargarPerfiles(conexion)
                    ' Aviso de licencia
                    If Not EmpresaConfiguracion.LicenciaVigente() Then
                        Dim motivo = EmpresaConfiguracion.MotivoUltimoRechazo
                        Dim fallaTecnica = EmpresaConfiguracion.UltimoRechazoFueFallaTecnica()
                        Dim aviso As String
                        If fallaTecnica Then
                            aviso = "No fue posible comprobar la licencia en este momento." & Environment.NewLine &
                                    "No es que haya vencido: no se pudo leer o verificar." & Environment.NewLine & Environment.NewLine &
                                    "Vuelve a intentar. Si sigue igual, revisa la conexion con el servidor."
                        ElseIf EmpresaConfiguracion.LicenciaRevocada() Then
                            aviso = "Tu licencia fue revocada por el administrador."
                        ElseIf motivo = "FIRMA_NO_COINCIDE" OrElse motivo = "SIN_FIRMA" Then
                            aviso = "Los datos de la licencia no coinciden con su firma digital."
                        ElseIf motivo.StartsWith("LICENCIA_ACTIVA_VENCIDA") Then
                            aviso = "Tu licencia anual ha vencido."
                        Else
                            aviso = "El periodo de evaluacion del sistema ha vencido."
                        End If
                        log(False, "LICENCIA: " & If(motivo, "(sin motivo)"))
                        If fallaTecnica Then
                            ' Si la licencia está bien y el fallo es solo técnico,
                            ' no se lanza el wizard de renovación para no confundir.
                            MessageBox.Show(aviso, "Licencia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End If
                        MessageBox.Show(aviso & Environment.NewLine & Environment.NewLine &
                                        "Se abrira la configuracion del sistema para que puedas aplicar tu nuevo archivo de licencia (.lic)." & Environment.NewLine &
                                        "Una vez aplicada la licencia podras acceder normalmente.",
                                        "Licencia vencida",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation)
                        ' En vez de bloquear el login, abrimos el form de configuracion
                        ' del sistema (licencia y datos de la empresa) para facilitar
                        ' la regularizacion. El usuario aplica el archivo .lic ahi mismo.
                        Using configForm As New configuracionEmpresa()
                            configForm.ShowDialog(Me)
                        End Using
                        ' Despues de que se cierre el form, revalidamos para ver si
                        ' el usuario aplico un .lic valido (o uno nuevo).
                        ' Si todavia no hay licencia vigente, no dejamos pasar.
                        If Not EmpresaConfiguracion.LicenciaVigente() Then
                            log(False, "LICENCIA (tras configurar): " & EmpresaConfiguracion.MotivoUltimoRechazo)
                            MessageBox.Show("No se detecto una licencia valida. Contacta a tu proveedor para obtener el archivo de activacion.",
                                            "Sin licencia activa",
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.Error)
                            Exit Sub
                        End If
                    End If
                    ' Avisos de proximidad al vencimiento. El texto del aviso
                    ' depende del tipo (evaluacion vs licencia anual) para no
                    ' confundirle al usuario al pasar de uno a otro.
                    Dim diasRest As Integer = EmpresaConfiguracion.DiasRestantesEvaluacion()
                    Dim esLicActiva As Boolean = EmpresaConfiguracion.EsLicenciaActiva()
                    If esLicActiva AndAlso diasRest >= 0 AndAlso diasRest <= 30 Then
                        ' Licencia anual: avisar con 30 dias o menos.
                        MessageBox.Show("Aviso: tu licencia vence en " & diasRest.ToString() & " dia(s). Contacta a tu proveedor para renovarla.",
                                        "Aviso de vencimiento",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    ElseIf Not esLicActiva AndAlso diasRest >= 0 AndAlso diasRest <= 7 Then
                        ' Evaluacion: avisar solo en los ultimos 7 dias de la ventana inicial.
                        MessageBox.Show("Aviso: tu periodo de evaluacion vence en " & diasRest.ToString() & " dia(s). Ponte en contacto con tu proveedor para activar tu licencia.",
                                        "Aviso de licencia",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    End If
                    ' Avisar si hay cambios del nuevo programa que esta BD
                    ' no tiene aún; ofrece actualizarla.
                    AvisarSiHayMigracionesPendientes(conexion)
                    MDIParent1.Show()
                    Me.Hide()
                    log(True, "")
                    MessageBox.Show("¡Bienvenido " & nombreUsuario & "!")
                Else
                    log(False, "CREDENCIALES: usuario o contraseña incorrectos")
                    MessageBox.Show("Usuario o contraseña incorrectos")
                End If
            Catch ex As MySqlException When {1049, 1146}.Contains(If(TryCast(ex.InnerException, MySqlException)?.Number, ex.Number))
                'No existe la base al tratar de abrirla (1049) o le falta alguna
                'tabla (1146): parece una instalacion nueva, se ofrece crearla.
                MostrarBotonInicializar()
                MessageBox.Show($"No se encontró la base de datos '{bd}' (o le faltan tablas)." &
                                System.Environment.NewLine & System.Environment.NewLine &
                                "Parece una instalación nueva. Usa el botón 'Inicializar sistema' que apareció abajo para crearla con todo lo necesario.",
                                "Base de datos no encontrada",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
            Catch ex As Exception
                MessageBox.Show("Error al conectar con la base de datos: " & ex.Message)
            End Try

        End Using

    End Sub

    Private Sub log(exito As Boolean, motivo As String)
        'tratar de insertar
        Dim conexion As MySqlConnection = ObtenerConexion()
        Try
            conexion.Open()
            ' Se asegura que la tabla de auditoria exista (instalaciones viejas)
            AsegurarTabla(conexion, "log_login")
            Dim query As String = "INSERT INTO log_login (usuario_nombre, ip_origen, dispositivo, exito, motivo_fallo, version_app, version_bd, esquema_bd, esquema_requerido) VALUES (@uname, @ip, @disp, @ok, @motivo, @version, @versionBd, @esquemaBd, @esquemaReq)"
            Dim comando As MySqlCommand = New MySqlCommand(query, conexion)
            comando.Parameters.AddWithValue("@uname", usuario.Text.Trim())
            comando.Parameters.AddWithValue("@ip", ObtenerIP())
            comando.Parameters.AddWithValue("@disp", ObtenerUserAgent())
            comando.Parameters.AddWithValue("@ok", exito)
            ' el motivo se recorta para no pasarse del limite de la columna
            Dim motivoSeguro As String = If(motivo, "")
            If motivoSeguro.Length > 200 Then motivoSeguro = motivoSeguro.Substring(0, 197) & "..."
            comando.Parameters.AddWithValue("@motivo", motivoSeguro)
            ' Se registra la version del programa y el esquema que requiere
            comando.Parameters.AddWithValue("@version", "3.698")
            comando.Parameters.AddWithValue("@esquemaReq", 21)

            ' Versión/esquema de la BD aplicados. Si no se pueden leer (por
            ' ejemplo, una BD previa sin estas columnas) se registran vacíos.
            Dim versionBd As Object = DBNull.Value
            Dim esquemaBd As Object = DBNull.Value
            Try
                Using cmdVer As New MySqlCommand("SELECT IFNULL(version_estructura_bd,''), IFNULL(esquema_bd,0) FROM empresa_configuracion WHERE id=1", conexion)
                    Using rdVer As MySqlDataReader = cmdVer.ExecuteReader()
                        If rdVer.Read() Then
                            versionBd = rdVer.GetString(0)
                            esquemaBd = Convert.ToInt32(rdVer(1))
                        End If
                    End Using
                End Using
            Catch
            End Try
            comando.Parameters.AddWithValue("@versionBd", versionBd)
            comando.Parameters.AddWithValue("@esquemaBd", esquemaBd)

            comando.ExecuteNonQuery()
        Catch exc As Exception
            MsgBox("Error al insertar: " & exc.Message)
        Finally
            If conexion.State = ConnectionState.Open Then conexion.Close()
        End Try
    End Sub
    Private Sub LoginForm1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Se releen los datos de conexion para que un instalador pueda
        ' dejarlos precargados en una instalacion nueva.
        CargarConfiguracionConexion()
        TemaVisual.AplicarTema(Me)
        ' Selector de conexiones arriba del formulario
        PrepararControlesConexion()
        PrepararControlesInicializar()
        CargarComboConexiones()
        ' Revisa si la conexion activa apunta a una base inexistente o sin
        ' tablas (instalacion nueva) y ofrece crearla desde cero.
        RevisarConexionActiva()
    End Sub

    ''' <summary>
    ''' Acomoda el selector de conexiones debajo de los botones Aceptar/Cancelar.
    ''' </summary>
    Private Sub PrepararControlesConexion()
        Dim margen As Integer = PictureBox1.Left
        Dim anchoTotal As Integer = contraseña.Right - margen
        Dim yLabel As Integer = Math.Max(OK.Bottom, Cancel.Bottom) + 16

        LabelConexion.Text = "Conexión"
        LabelConexion.AutoSize = True
        LabelConexion.Location = New Point(margen, yLabel)
        LabelConexion.Name = "LabelConexion"
        If Not Me.Controls.Contains(LabelConexion) Then Me.Controls.Add(LabelConexion)

        cboConexion.DropDownStyle = ComboBoxStyle.DropDownList
        cboConexion.Location = New Point(margen, LabelConexion.Bottom + 2)
        cboConexion.Size = New Size(anchoTotal - 32, 22)
        cboConexion.Name = "cboConexion"
        If Not Me.Controls.Contains(cboConexion) Then Me.Controls.Add(cboConexion)

        BotonConexiones.Text = "…"
        BotonConexiones.Location = New Point(cboConexion.Right + 4, cboConexion.Top - 1)
        BotonConexiones.Size = New Size(28, cboConexion.Height + 2)
        BotonConexiones.Name = "BotonConexiones"
        If Not Me.Controls.Contains(BotonConexiones) Then Me.Controls.Add(BotonConexiones)

        Dim tip As New ToolTip()
        tip.SetToolTip(BotonConexiones, "Administrar conexiones guardadas")
        tip.SetToolTip(cboConexion, "Base de datos a la que vas a entrar")
    End Sub

    Private Sub CargarComboConexiones()
        cargandoConexiones = True
        Try
            Dim config = modConexionesGuardadas.Cargar()
            cboConexion.Items.Clear()
            Dim activa = config.ObtenerActiva()
            For Each conn In config.Conexiones
                Dim idx = cboConexion.Items.Add(conn)
                If activa IsNot Nothing AndAlso
                   String.Equals(conn.Nombre, activa.Nombre, StringComparison.OrdinalIgnoreCase) Then
                    cboConexion.SelectedIndex = idx
                End If
            Next
            If activa IsNot Nothing Then
                variables.AplicarConexion(activa)
            End If
        Catch
            ' silencioso
        Finally
            cargandoConexiones = False
        End Try
    End Sub

    Private Sub cboConexion_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboConexion.SelectedIndexChanged
        If cargandoConexiones Then Return
        Dim sel = TryCast(cboConexion.SelectedItem, DatosConexion)
        If sel Is Nothing Then Return
        Me.Cursor = Cursors.WaitCursor
        Try
            modConexionesGuardadas.Activar(sel.Nombre)
            LabelInicializar.Visible = False
            BotonInicializarSistema.Visible = False
            RevisarConexionActiva()
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub BotonConexiones_Click(sender As Object, e As EventArgs) Handles BotonConexiones.Click
        Using form As New frmConexiones()
            form.ShowDialog(Me)
        End Using
        CargarComboConexiones()
        RevisarConexionActiva()
    End Sub


    ''' <summary>
    ''' Acomoda el aviso ("no se encontró la base") y el botón
    ''' "Inicializar sistema" debajo del formulario de login.
    ''' </summary>
    Private Sub PrepararControlesInicializar()
        Dim yInicio As Integer = cboConexion.Bottom + 16
        ' Ancho "necesario": desde el borde izquierdo donde inician los
        ' controles del formulario hasta el borde derecho de la última
        ' caja de texto, o sea el mismo espacio que ya usan los inputs.
        Dim anchoTotal As Integer = contraseña.Right - usuario.Left

        LabelInicializar.Text = "No se encontró la base de datos. Puedes crearla desde cero:"
        LabelInicializar.AutoSize = False
        LabelInicializar.TextAlign = ContentAlignment.MiddleLeft
        LabelInicializar.Location = New Point(usuario.Left, yInicio)
        LabelInicializar.Size = New Size(anchoTotal, 34)
        LabelInicializar.Visible = False
        LabelInicializar.Name = "LabelInicializar"
        If Not Me.Controls.Contains(LabelInicializar) Then Me.Controls.Add(LabelInicializar)

        BotonInicializarSistema.Text = "Inicializar sistema (nueva instalación)..."
        BotonInicializarSistema.Location = New Point(usuario.Left, LabelInicializar.Bottom + 4)
        BotonInicializarSistema.Size = New Size(anchoTotal, 30)
        BotonInicializarSistema.Visible = False
        BotonInicializarSistema.Name = "BotonInicializarSistema"
        If Not Me.Controls.Contains(BotonInicializarSistema) Then Me.Controls.Add(BotonInicializarSistema)

        ' El formulario se encoge para que no quede espacio vacío cuando
        ' el botón está oculto.
        Me.ClientSize = New Size(Me.ClientSize.Width, cboConexion.Bottom + 16)
    End Sub

    ''' <summary>
    ''' Prueba la conexión activa: si la base no existe o le faltan tablas
    ''' muestra el botón para inicializarla; si responde, sella el éxito.
    ''' </summary>
    Private Sub RevisarConexionActiva()
        Dim conectada As Boolean = False
        Try
            Using conn As New MySqlConnection(ObtenerCadenaConexion() & "Connection Timeout=5;")
                conn.Open()
                Using cmd As New MySqlCommand("SELECT 1 FROM usuarios LIMIT 1", conn)
                    cmd.ExecuteScalar()
                End Using
                conectada = True
            End Using
        Catch ex As MySqlException When {1049, 1146}.Contains(If(TryCast(ex.InnerException, MySqlException)?.Number, ex.Number))
            ' 1146: el servidor respondió aunque falten tablas.
            conectada = (ex.Number = 1146)
            MostrarBotonInicializar()
        Catch
        End Try
        If conectada Then
            SellarExitoDeLaActiva()
        End If
    End Sub

    ''' <summary>
    ''' Sella una conexión recién verificada: anota el último éxito
    ''' y actualiza la fila del combo sin recargar toda la lista.
    ''' </summary>
    Private Sub SellarExitoDeLaActiva()
        Try
            Dim sel = TryCast(cboConexion.SelectedItem, DatosConexion)
            If sel Is Nothing Then Return
            Dim ultimoExitoDt As DateTime
            If sel.Verificada AndAlso DateTime.TryParse(sel.UltimoExito, ultimoExitoDt) AndAlso ultimoExitoDt.Date = DateTime.Today Then
                Return
            End If
            modConexionesGuardadas.MarcarExito(sel.Nombre)
            cargandoConexiones = True
            Try
                sel.UltimoExito = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                Dim idx = cboConexion.SelectedIndex
                If idx >= 0 Then cboConexion.Items(idx) = sel
                cboConexion.SelectedIndex = idx
            Finally
                cargandoConexiones = False
            End Try
        Catch
        End Try
    End Sub

    Private Sub MostrarBotonInicializar()
        LabelInicializar.Visible = True
        BotonInicializarSistema.Visible = True
        Me.ClientSize = New Size(Me.ClientSize.Width, BotonInicializarSistema.Bottom + 20)
    End Sub

    Private Sub BotonInicializarSistema_Click(sender As Object, e As EventArgs) Handles BotonInicializarSistema.Click
        Dim config = MostrarDialogoConfiguracionInicial()
        If config Is Nothing Then Return

        BotonInicializarSistema.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Try
            If modAdminSistema.EjecutarInicializarPrimeraInstalacion(
                    config.Edicion, config.LimiteEmpleados, config.LimiteUsuarios,
                    config.PermiteMovil, config.PermiteFiscal, config.PermiteRh) Then
                LabelInicializar.Visible = False
                BotonInicializarSistema.Visible = False
                usuario.Text = "admin"
                contraseña.Text = "admin123"
                OK.Enabled = True
                validarUsuario1()
            End If
        Finally
            Me.Cursor = Cursors.Default
            BotonInicializarSistema.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Deriva los flags de módulo a partir de la edición elegida:
    ''' "EMPRESARIAL" incluye todos los módulos.
    ''' </summary>
    Private Function ModulosDeEdicion(edicion As String) As (Movil As Boolean, Fiscal As Boolean, Rh As Boolean)
        Select Case edicion
            Case "MOVIL" : Return (True, False, False)
            Case "FISCAL" : Return (False, True, False)
            Case "RH" : Return (False, False, True)
            Case "EMPRESARIAL" : Return (True, True, True)
            Case Else : Return (False, False, False)
        End Select
    End Function

    ''' <summary>
    ''' Muestra un diálogo sencillo para elegir la edición a inicializar y
    ''' capturar los límites de empleados y usuarios ANTES de crear la BD.
    ''' Devuelve Nothing si el usuario cancela.
    ''' </summary>
    Private Function MostrarDialogoConfiguracionInicial() As ConfiguracionInicializacion
        Dim resultado As ConfiguracionInicializacion = Nothing

        Using f As New Form()
            f.Text = "Inicializar sistema"
            f.StartPosition = FormStartPosition.CenterParent
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.MaximizeBox = False
            f.MinimizeBox = False
            f.ClientSize = New Size(380, 260)

            Dim lblInfo As New Label With {
                .Text = $"Se creará la base de datos '{bd}' con la estructura completa y las cuentas de sistema ({"admin"} / {"admin123"}, más la cuenta de soporte del proveedor).",
                .Location = New Point(15, 15),
                .Size = New Size(350, 45)
            }
            Dim lblEdicion As New Label With {
                .Text = "Edición:",
                .Location = New Point(15, 70),
                .AutoSize = True
            }
            Dim cboEdicion As New ComboBox With {
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Location = New Point(150, 67),
                .Size = New Size(200, 24)
            }
            cboEdicion.Items.AddRange({"ESCRITORIO", "MOVIL", "FISCAL", "RH", "EMPRESARIAL"})
            cboEdicion.SelectedItem = "EMPRESARIAL"

            Dim lblNotaEmpresarial As New Label With {
                .Text = "Empresarial incluye móvil + fiscal.",
                .ForeColor = Color.DimGray,
                .Location = New Point(150, 100),
                .AutoSize = True
            }

            Dim lblEmp As New Label With {
                .Text = "Límite de empleados:",
                .Location = New Point(15, 135),
                .AutoSize = True
            }
            Dim nudEmpleados As New NumericUpDown With {
                .Minimum = 1,
                .Maximum = 100000,
                .Value = 200,
                .ThousandsSeparator = True,
                .Location = New Point(150, 132),
                .Size = New Size(120, 24)
            }

            Dim lblUsr As New Label With {
                .Text = "Límite de usuarios:",
                .Location = New Point(15, 168),
                .AutoSize = True
            }
            Dim nudUsuarios As New NumericUpDown With {
                .Minimum = 1,
                .Maximum = 1000,
                .Value = 5,
                .Location = New Point(150, 165),
                .Size = New Size(120, 24)
            }

            Dim lblLicencia As New Label With {
                .Text = "Licencia: EVALUACIÓN, 30 días (fijo).",
                .ForeColor = Color.DimGray,
                .Location = New Point(15, 198),
                .AutoSize = True
            }

            Dim btnOk As New Button With {
                .Text = "Inicializar",
                .DialogResult = DialogResult.OK,
                .Location = New Point(190, 225),
                .Size = New Size(80, 28)
            }
            Dim btnCancelar As New Button With {
                .Text = "Cancelar",
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(275, 225),
                .Size = New Size(90, 28)
            }

            f.Controls.AddRange({lblInfo, lblEdicion, cboEdicion, lblNotaEmpresarial,
                                 lblEmp, nudEmpleados, lblUsr, nudUsuarios, lblLicencia, btnOk, btnCancelar})
            f.AcceptButton = btnOk
            f.CancelButton = btnCancelar

            If f.ShowDialog(Me) = DialogResult.OK Then
                Dim edicion As String = cboEdicion.SelectedItem.ToString()
                Dim flags = ModulosDeEdicion(edicion)
                resultado = New ConfiguracionInicializacion() With {
                    .Edicion = edicion,
                    .LimiteEmpleados = CInt(nudEmpleados.Value),
                    .LimiteUsuarios = CInt(nudUsuarios.Value),
                    .PermiteMovil = flags.Movil,
                    .PermiteFiscal = flags.Fiscal,
                    .PermiteRh = flags.Rh
                }
            End If
        End Using

        Return resultado
    End Function

    ''' <summary>
    ''' Avisa si a la base de datos le faltan migraciones que trae esta
    ''' version del programa: sin este aviso el usuario solo descubre el
    ''' faltante cuando una pantalla nueva falla con "Unknown column".
    ''' Ofrece correr Estado de la BD ahi mismo.
    ''' </summary>
    Private Sub AvisarSiHayMigracionesPendientes(conn As MySqlConnection)
        Try
            Dim pendientes As List(Of DefinicionMigracion) = ObtenerMigracionesPendientesRelevantes(conn)
            If pendientes.Count = 0 Then Return

            Dim sb As New StringBuilder()
            sb.AppendLine("A esta base de datos le faltan " & CStr(pendientes.Count) & " cambio(s) que trae la versión 3.698 del programa:")
            sb.AppendLine()
            For Each migPend In pendientes
                Dim descCorta As String = migPend.Descripcion
                ' Se recorta la descripción a la primera oración para que el
                ' aviso no sea un muro de texto (el detalle completo se ve
                ' en Estado de la BD).
                Dim puntoFinal As Integer = descCorta.IndexOf(". ", StringComparison.Ordinal)
                If puntoFinal > 0 AndAlso puntoFinal < 300 Then
                    descCorta = descCorta.Substring(0, puntoFinal + 1)
                End If
                If descCorta.Length > 300 Then descCorta = descCorta.Substring(0, 300) & "..."
                sb.AppendLine("· [" & migPend.VersionApp & "] " & descCorta)
            Next
            sb.AppendLine()
            sb.AppendLine("Mientras no se apliquen, las pantallas que ya usan esos cambios pueden salir vacías o dar errores tipo 'Unknown column'.")
            sb.AppendLine()
            sb.AppendLine("¿Deseas revisar y aplicar estos cambios ahora (con respaldo primero)?")

            If MessageBox.Show(sb.ToString(), "Base de datos desactualizada", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                modAdminSistema.EjecutarEstadoBD()
            End If
        Catch
            ' El aviso nunca debe bloquear el acceso al sistema.
        End Try
    End Sub

    Private Sub usuario_GotFocus(sender As Object, e As EventArgs) Handles usuario.GotFocus
        usuario.SelectAll()
    End Sub
    Private Sub contraseña_GotFocus(sender As Object, e As EventArgs) Handles contraseña.GotFocus
        contraseña.SelectAll()
    End Sub


    Private Class ConfiguracionInicializacion
        Public Property Edicion As String
        Public Property LimiteEmpleados As Integer
        Public Property LimiteUsuarios As Integer
        Public Property PermiteMovil As Boolean
        Public Property PermiteFiscal As Boolean
        Public Property PermiteRh As Boolean
    End Class
End Class
