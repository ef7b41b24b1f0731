Imports System.IO
Imports System.IO.Compression
Imports MySql.Data.MySqlClient

''' <summary>
''' Administracion de la base de datos: primera instalacion, estado y migraciones, respaldo,
''' restauracion, creacion e inicializacion; ademas, los catalogos base que se siembran.
''' </summary>
Public Module modAdminSistema

    ''' <summary>Conexion al servidor sin base de datos elegida (para crearla).</summary>
    Private Function ConexionServidor() As MySqlConnection
        ' The configured connection string is copied and its Database is blanked. Opening then
        ' works even when the configured database does not exist yet.
        Dim cs As New MySqlConnectionStringBuilder(variables.ObtenerCadenaConexion()) With {.Database = ""}
        Return New MySqlConnection(cs.ConnectionString)
    End Function

    ''' <summary>
    ''' Runs one statement on an already open connection, with no parameters. Callers use it only
    ''' for fixed SQL or for names they have already quoted.
    ''' </summary>
    Private Sub Ejecutar(cn As MySqlConnection, sql As String)
        Using cmd As New MySqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Only the database itself is created here. Tables come afterwards from each caller, through
    ''' AsegurarTodasLasTablas or a restored script.
    ''' </summary>
    Private Sub CrearBaseYTablas(nombreBd As String)
        Using cn = ConexionServidor()
            cn.Open()
            ' Backticks are stripped so the name cannot close the quoted identifier. IF NOT EXISTS
            ' makes the call a no-op on an existing database.
            Ejecutar(cn, "CREATE DATABASE IF NOT EXISTS `" & nombreBd.Replace("`", "") & "` CHARACTER SET utf8mb4")
        End Using
    End Sub

    ''' <summary>
    ''' Nueva instalacion: crea la base `bd`, todas sus tablas, registra las migraciones como
    ''' aplicadas, siembra los catalogos, crea las cuentas admin y superadmin, y deja la empresa
    ''' en EVALUACION con la edicion, limites y modulos elegidos.
    ''' </summary>
    Public Function EjecutarInicializarPrimeraInstalacion(edicion As String, limiteEmpleados As Integer, limiteUsuarios As Integer,
                                                          movil As Boolean, fiscal As Boolean, rh As Boolean) As Boolean
        ' No transaction wraps these steps. An exception at any point shows the message and
        ' returns False, and what was already created stays in place.
        Try
            ' Configuration is loaded first so variables.bd and the connection string reflect the
            ' installation being set up.
            variables.CargarConfiguracionConexion()
            CrearBaseYTablas(variables.bd)
            Using cn = variables.ObtenerConexion()
                cn.Open()
                modEstructuraTablas.AsegurarTodasLasTablas(cn)
                ' La estructura ya esta completa: las migraciones que la crean quedan registradas
                ' como aplicadas y las de datos (tablas fiscales, catalogos) se corren aqui.
                For Each mig In modMigraciones.ObtenerMigracionesPendientes(cn)
                    ' The text AplicarMigracion returns is ignored here, so a failing migration
                    ' does not stop the installation.
                    modMigraciones.AplicarMigracion(cn, mig)
                Next
                ' InsertarDatosMinimos uses INSERT IGNORE and can run again. The nomina seed uses
                ' plain INSERTs for rules and concepts, so it runs only when conceptos_nomina is
                ' empty, which avoids duplicates on a reinstall.
                InsertarDatosMinimos(cn)
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM conceptos_nomina", cn)
                    If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then InsertarConceptosYReglasNominaBase(cn)
                End Using
                ' Accounts are created before the license update, so a reinstall that skips the
                ' update still ensures both accounts.
                CrearCuentasIniciales(cn)
                ' Solo una empresa recien creada (evaluacion sin empezar y sin firma) toma los datos:
                ' reinstalar no reinicia una evaluacion ni toca una licencia.
                Using cmd As New MySqlCommand(
                    "UPDATE empresa_configuracion SET version_licencia=@e, limite_empleados=@le, limite_usuarios=@lu, " &
                    "permite_movil=@m, permite_fiscal=@f, permite_rh=@r, estado_licencia='EVALUACION', " &
                    "fecha_inicio_licencia=CURDATE(), duracion_dias_licencia=30, updated_at=NOW(), updated_by='instalacion' " &
                    "WHERE id=1 AND fecha_inicio_licencia IS NULL AND licencia_firma IS NULL AND estado_licencia='EVALUACION'", cn)
                    ' Evaluation starts today and lasts 30 days. If the WHERE matches no row,
                    ' nothing changes and the function still returns True. Booleans are stored as
                    ' 1 or 0.
                    cmd.Parameters.AddWithValue("@e", edicion)
                    cmd.Parameters.AddWithValue("@le", limiteEmpleados)
                    cmd.Parameters.AddWithValue("@lu", limiteUsuarios)
                    cmd.Parameters.AddWithValue("@m", If(movil, 1, 0))
                    cmd.Parameters.AddWithValue("@f", If(fiscal, 1, 0))
                    cmd.Parameters.AddWithValue("@r", If(rh, 1, 0))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As Exception
            MessageBox.Show("No se pudo inicializar el sistema: " & ex.Message, "Inicializar sistema", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>Muestra las migraciones pendientes y, si se acepta, las aplica despues de un respaldo.</summary>
    Public Sub EjecutarEstadoBD()
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Dim pendientes = modMigraciones.ObtenerMigracionesPendientes(cn)
                ' With no pending migrations, the current schema version is reported and nothing
                ' else runs.
                If pendientes.Count = 0 Then
                    MessageBox.Show("La base de datos esta al dia (esquema " & modMigraciones.EsquemaActual(cn) & ").", "Estado de la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                ' Each pending migration is shown as its app version in brackets followed by its
                ' id.
                Dim lista = String.Join(Environment.NewLine, pendientes.Select(Function(m) "· [" & m.VersionApp & "] " & m.Id))
                If MessageBox.Show("Cambios pendientes: " & pendientes.Count & Environment.NewLine & lista & Environment.NewLine & Environment.NewLine &
                                   "¿Aplicarlos ahora? Antes se hace un respaldo.", "Estado de la base de datos",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                Dim mensaje As String = ""
                ' IntentarRespaldoAutomatico returns the backup path, or "" on failure with the
                ' reason in mensaje. A failed backup stops here unless the user answers Yes to
                ' continuing without one.
                If modMigraciones.IntentarRespaldoAutomatico(mensaje) = "" AndAlso
                   MessageBox.Show(mensaje & Environment.NewLine & Environment.NewLine & "¿Aplicar los cambios sin respaldo?", "Respaldo",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
                Dim errores As New List(Of String)
                ' Every pending migration is attempted even after one fails. A non-empty return
                ' counts as a failure and is collected as "id: message".
                For Each mig In pendientes
                    Dim err = modMigraciones.AplicarMigracion(cn, mig)
                    If err <> "" Then errores.Add(mig.Id & ": " & err)
                Next
                MessageBox.Show(If(errores.Count = 0, "Cambios aplicados: " & pendientes.Count & ".",
                                   "Algunos cambios fallaron:" & Environment.NewLine & String.Join(Environment.NewLine, errores)),
                                "Estado de la base de datos", MessageBoxButtons.OK,
                                If(errores.Count = 0, MessageBoxIcon.Information, MessageBoxIcon.Warning))
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al revisar la base de datos: " & ex.Message, "Estado de la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Respaldo con mysqldump; el archivo se puede guardar donde el usuario elija.</summary>
    Public Sub EjecutarRespaldoBD()
        Dim mensaje As String = ""
        ' On success the backup already exists at ruta, and the dialog only copies it elsewhere.
        ' If the dialog is cancelled, the message from the backup step is shown as information.
        Dim ruta = modMigraciones.IntentarRespaldoAutomatico(mensaje)
        If ruta = "" Then
            MessageBox.Show(mensaje, "Respaldo", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        Using dlg As New SaveFileDialog() With {.Filter = "Respaldo SQL (*.sql)|*.sql", .FileName = Path.GetFileName(ruta)}
            If dlg.ShowDialog() = DialogResult.OK Then
                ' The copy overwrites a file of the same name that the user picked.
                File.Copy(ruta, dlg.FileName, True)
                mensaje = "Respaldo guardado en: " & dlg.FileName
            End If
        End Using
        MessageBox.Show(mensaje, "Respaldo", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Public Sub EjecutarRestaurarBD()
        Using dlg As New OpenFileDialog() With {.Filter = "Respaldo (*.sql;*.zip)|*.sql;*.zip"}
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            ' The backup of the current state happens inside EjecutarRestaurarDesdeArchivo. If it
            ' fails, that method throws, so the catch below reports the error and nothing is
            ' restored.
            If MessageBox.Show("Se reemplazaran los datos de la base '" & variables.bd & "' con el respaldo elegido. Antes se respalda el estado actual. ¿Continuar?",
                               "Restaurar", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
            Try
                EjecutarRestaurarDesdeArchivo(dlg.FileName, True)
                MessageBox.Show("Respaldo restaurado.", "Restaurar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("No se pudo restaurar: " & ex.Message, "Restaurar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Carga un respaldo (.sql de mysqldump, o un .zip que lo contiene) en la base `bd`. Con
    ''' respaldarAntes, primero respalda el estado actual y no sigue si no pudo. Lanza si falla.
    ''' </summary>
    Public Sub EjecutarRestaurarDesdeArchivo(ruta As String, respaldarAntes As Boolean)
        ' A failed backup throws with its message before the file is even read, so the database is
        ' never touched.
        If respaldarAntes Then
            Dim mensaje As String = ""
            If modMigraciones.IntentarRespaldoAutomatico(mensaje) = "" Then Throw New InvalidOperationException(mensaje)
        End If
        Dim sql As String
        ' The extension is compared case-insensitively. From a zip, only the first entry whose
        ' name ends in .sql is used, and the whole script is held in memory as one string.
        If Path.GetExtension(ruta).Equals(".zip", StringComparison.OrdinalIgnoreCase) Then
            Using zip = ZipFile.OpenRead(ruta)
                Dim entrada = zip.Entries.FirstOrDefault(Function(z) z.Name.EndsWith(".sql", StringComparison.OrdinalIgnoreCase))
                If entrada Is Nothing Then Throw New InvalidDataException("El archivo no contiene un respaldo .sql.")
                Using lector As New StreamReader(entrada.Open())
                    sql = lector.ReadToEnd()
                End Using
            End Using
        Else
            sql = File.ReadAllText(ruta)
        End If
        ' The database is created if missing, for example on a new server, before connecting and
        ' running the script.
        CrearBaseYTablas(variables.bd)
        Using cn = variables.ObtenerConexion()
            cn.Open()
            ' MySqlScript splits the text into statements and runs them in order. Any error
            ' propagates to the caller; statements already run stay applied.
            Dim script As New MySqlScript(cn, sql)
            script.Execute()
        End Using
    End Sub

    Public Sub EjecutarCrearBaseDatos()
        ' InputBox returns an empty string on cancel, so cancelling and entering only spaces both
        ' stop here.
        Dim nombre = InputBox("Nombre de la base de datos a crear:", "Crear base de datos", variables.bd).Trim()
        If nombre = "" Then Return
        Try
            CrearBaseYTablas(nombre)
            ' The connection targets the new name, not variables.bd, so tables and the migration
            ' record are set up in the database just created.
            Dim cs As New MySqlConnectionStringBuilder(variables.ObtenerCadenaConexion()) With {.Database = nombre}
            Using cn As New MySqlConnection(cs.ConnectionString)
                cn.Open()
                modEstructuraTablas.AsegurarTodasLasTablas(cn)
                modMigraciones.ReconciliarMigraciones(cn)
            End Using
            MessageBox.Show("Base de datos '" & nombre & "' lista.", "Crear base de datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo crear la base de datos: " & ex.Message, "Crear base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Borra todos los datos de operacion y deja los catalogos base y las cuentas iniciales. Los
    ''' datos de la empresa y su licencia, y el registro de migraciones, se conservan.
    ''' </summary>
    Public Sub EjecutarInicializarSistema()
        If MessageBox.Show("Se BORRARAN todos los datos (empleados, checadas, nominas, usuarios...). Se conservan los datos de la empresa y su licencia. ¿Continuar?",
                           "Inicializar sistema", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        ' A second confirmation requires typing the word exactly. Anything else, including cancel,
        ' returns without changes.
        If InputBox("Escribe INICIALIZAR para confirmar:", "Inicializar sistema") <> "INICIALIZAR" Then Return
        Dim mensaje As String = ""
        ' Here the backup is mandatory. Unlike EjecutarEstadoBD, there is no option to continue
        ' without one.
        If modMigraciones.IntentarRespaldoAutomatico(mensaje) = "" Then
            MessageBox.Show(mensaje, "Inicializar sistema", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Dim tablas As New List(Of String)
                ' Only base tables are listed, so views are skipped. The license, migration record
                ' and form registry tables are excluded and keep their rows.
                Using cmd As New MySqlCommand("SELECT table_name FROM information_schema.tables WHERE table_schema=DATABASE() AND table_type='BASE TABLE' AND table_name NOT IN ('empresa_configuracion','sistema_migraciones','formularios')", cn)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read() : tablas.Add(rd.GetString(0)) : End While
                    End Using
                End Using
                ' Foreign key checks are turned off so each TRUNCATE succeeds regardless of
                ' references between tables or the order of the list.
                Ejecutar(cn, "SET FOREIGN_KEY_CHECKS=0")
                For Each t In tablas
                    ' The names come from information_schema and are quoted with backticks.
                    Ejecutar(cn, "TRUNCATE TABLE `" & t & "`")
                Next
                Ejecutar(cn, "SET FOREIGN_KEY_CHECKS=1")
                ' After emptying, structure is re-ensured and the seeds run. The nomina seed runs
                ' unconditionally because its tables were just truncated and cannot hold
                ' duplicates.
                modEstructuraTablas.AsegurarTodasLasTablas(cn)
                InsertarDatosMinimos(cn)
                InsertarConceptosYReglasNominaBase(cn)
                CrearCuentasIniciales(cn)
            End Using
            ' The message adds the backup result and the initial credentials. The application then
            ' exits so the user signs in again.
            MessageBox.Show("Sistema inicializado. " & mensaje & Environment.NewLine & "Vuelve a entrar con " & modSuperadmin.TextoCredencialesIniciales(),
                            "Inicializar sistema", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Application.Exit()
        Catch ex As Exception
            MessageBox.Show("Error al inicializar: " & ex.Message, "Inicializar sistema", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>La cuenta de soporte (superadmin, id 1) y la del administrador del cliente.</summary>
    Private Sub CrearCuentasIniciales(cn As MySqlConnection)
        ' The superadmin row uses the fixed id 1. INSERT IGNORE leaves an existing row with that
        ' key unchanged, and the Asegurar calls that follow handle the rest.
        Using cmd As New MySqlCommand("INSERT IGNORE INTO usuarios (id, nombre, usuario, password_hash, status) VALUES (1, 'Soporte', @u, @h, 1)", cn)
            cmd.Parameters.AddWithValue("@u", modSuperadmin.UsuarioSuperadmin)
            cmd.Parameters.AddWithValue("@h", modSuperadmin.HashSuperadminSinCache)
            cmd.ExecuteNonQuery()
        End Using
        modSuperadmin.AsegurarUsuarioSuperadmin(cn)
        modSuperadmin.AsegurarUsuarioAdmin(cn)
    End Sub

    ''' <summary>
    ''' Catalogos base: las pantallas que la ventana principal no registra por si misma (el resto
    ''' lo registra MDIParent1 al cargar), los tipos de incidencia y los tipos de documento.
    ''' </summary>
    Private Sub InsertarDatosMinimos(cn As MySqlConnection)
        ' Each tuple is (nombre_formulario, descripcion). INSERT IGNORE skips only rows that a
        ' unique key rejects.
        For Each f In {("altaChecadores", "Catálogo de checadores"), ("sincronizarRelojes", "Sincronizar checadas"),
                       ("repAsistencia", "Reporte de asistencia"), ("repChecadasPorChecador", "Checadas por checador"),
                       ("crudJefes", "Jefes"), ("permisos", "Gestión de permisos"), ("repUsuariosAccesos", "Usuarios y últimos accesos"),
                       ("syncEmpleadosChecador", "Empleados del checador"), ("homologarEmpleados", "Homologación de empleados"),
                       ("repHomologacionEmpleados", "Reporte de homologación de empleados"),
                       ("altaFormularios", "Alta de formularios"), ("modFormularios", "Modificación de formularios")}
            ' InsertarDevolviendoId is used here only to bind @p0 and @p1; the returned id is
            ' discarded.
            InsertarDevolviendoId(cn, "INSERT IGNORE INTO formularios (nombre_formulario, descripcion) VALUES (@p0,@p1)", f.Item1, f.Item2)
        Next
        SembrarTiposIncidenciaBase(cn)
        SembrarDocumentoTiposBase(cn)
    End Sub

    ''' <summary>Descripcion registrada del formulario, o su nombre si no la tiene.</summary>
    Public Function TituloFormulario(nombre As String) As String
        ' Any error, such as no connection or a missing table, falls through to returning the
        ' name. So do a missing row or a blank description, since Convert.ToString gives "" for
        ' both Nothing and DBNull.
        Try
            Using cn = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT descripcion FROM formularios WHERE nombre_formulario=@n LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@n", nombre)
                    Dim v = Convert.ToString(cmd.ExecuteScalar())
                    If Not String.IsNullOrWhiteSpace(v) Then Return v
                End Using
            End Using
        Catch
        End Try
        Return nombre
    End Function

    Public Sub SembrarTiposIncidenciaBase(cn As MySqlConnection)
        ' The table is ensured first so seeding also works on a database created before it
        ' existed.
        modEstructuraTablas.AsegurarTabla(cn, "rh_incidencia_tipos")
        ' clave, nombre, afecta_asistencia, con_goce, cuenta_como_laborado, descuenta_septimo, requiere_autorizacion, requiere_documento, afecta_imss
        Dim base() As (String, String, Integer, Integer, Integer, Integer, Integer, Integer, Integer) = {
            ("RETARDO_JUSTIFICADO", "Retardo justificado", 0, 1, 1, 0, 1, 0, 0),
            ("CUMPLEANOS", "Día de cumpleaños", 1, 1, 1, 0, 1, 0, 0),
            ("FALTA_CON_GOCE", "Falta con goce de sueldo", 1, 1, 1, 0, 1, 0, 0),
            ("FALTA_SIN_GOCE", "Falta sin goce de sueldo", 1, 0, 0, 1, 1, 0, 1),
            ("INCAPACIDAD_CON_GOCE", "Incapacidad con goce de sueldo", 1, 1, 1, 0, 1, 1, 1),
            ("INCAPACIDAD_SIN_GOCE", "Incapacidad sin goce de sueldo", 1, 0, 0, 0, 1, 1, 1)}
        ' Flags are 0 or 1 in the order of the comment above. For example, FALTA_SIN_GOCE inserts
        ' afecta_asistencia 1, con_goce 0, cuenta_como_laborado 0, descuenta_septimo 1,
        ' requiere_autorizacion 1, requiere_documento 0, afecta_imss 1. Rows a unique key rejects
        ' keep their current values.
        For Each t In base
            Using cmd As New MySqlCommand("INSERT IGNORE INTO rh_incidencia_tipos (clave, nombre, afecta_asistencia, con_goce_sueldo, cuenta_como_dia_laborado, descuenta_septimo_dia, requiere_autorizacion, requiere_documento, afecta_imss) VALUES (@c,@n,@a,@g,@l,@s,@au,@d,@i)", cn)
                cmd.Parameters.AddWithValue("@c", t.Item1) : cmd.Parameters.AddWithValue("@n", t.Item2)
                cmd.Parameters.AddWithValue("@a", t.Item3) : cmd.Parameters.AddWithValue("@g", t.Item4)
                cmd.Parameters.AddWithValue("@l", t.Item5) : cmd.Parameters.AddWithValue("@s", t.Item6)
                cmd.Parameters.AddWithValue("@au", t.Item7) : cmd.Parameters.AddWithValue("@d", t.Item8)
                cmd.Parameters.AddWithValue("@i", t.Item9)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Public Sub SembrarDocumentoTiposBase(cn As MySqlConnection)
        modEstructuraTablas.AsegurarTabla(cn, "rh_documento_tipos")
        ' clave, nombre, obligatorio, vence
        Dim base() As (String, String, Integer, Integer) = {
            ("INE", "Identificación oficial (INE)", 1, 1),
            ("CURP", "CURP", 1, 0),
            ("RFC", "Constancia de situación fiscal (RFC)", 1, 0),
            ("NSS", "Número de seguridad social (IMSS)", 1, 0),
            ("ACTA_NAC", "Acta de nacimiento", 1, 0),
            ("COMP_DOM", "Comprobante de domicilio", 1, 1),
            ("CONTRATO", "Contrato individual de trabajo", 1, 1)}
        ' Every type gets dias_alerta 30 and activo 1. For example, INE is inserted as obligatorio
        ' 1 and vence 1, and CURP as obligatorio 1 and vence 0.
        For Each t In base
            Using cmd As New MySqlCommand("INSERT IGNORE INTO rh_documento_tipos (clave, nombre, obligatorio, vence, dias_alerta, activo) VALUES (@c,@n,@o,@v,30,1)", cn)
                cmd.Parameters.AddWithValue("@c", t.Item1) : cmd.Parameters.AddWithValue("@n", t.Item2)
                cmd.Parameters.AddWithValue("@o", t.Item3) : cmd.Parameters.AddWithValue("@v", t.Item4)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Function InsertarDevolviendoId(cn As MySqlConnection, sql As String, ParamArray valores() As Object) As Long
        Using cmd As New MySqlCommand(sql, cn)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            cmd.ExecuteNonQuery()
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Variables, reglas y conceptos de nomina base para que Bonos y Deducciones no arranque vacio.
    ''' Las reglas quitan el bono cuando su condicion no se cumple (accion NO_PAGAR_CONCEPTO).
    ''' </summary>
    Public Sub InsertarConceptosYReglasNominaBase(cn As MySqlConnection)
        ' All five tables are ensured before any insert, because rules, conditions, actions and
        ' concepts reference each other by id.
        For Each t In {"variables_nomina", "reglas_nomina", "reglas_nomina_condiciones", "reglas_nomina_acciones", "conceptos_nomina"}
            modEstructuraTablas.AsegurarTabla(cn, t)
        Next
        For Each v In {("faltas", "Faltas del periodo"), ("retardos", "Retardos del periodo"), ("asistencias", "Dias asistidos"),
                       ("dias_trabajados", "Dias trabajados"), ("justificadas", "Faltas justificadas"), ("prestamo_activo", "Tiene prestamo activo"),
                       ("horas_extras", "Horas extra"), ("medios_dias", "Medios dias"), ("cantidad_capturada", "Cantidad capturada")}
            ' Each variable is stored as type NUMERO with origin SISTEMA. INSERT IGNORE skips rows
            ' that a unique key rejects.
            InsertarDevolviendoId(cn, "INSERT IGNORE INTO variables_nomina (nombre, descripcion, tipo_dato, origen) VALUES (@p0,@p1,'NUMERO','SISTEMA')", v.Item1, v.Item2)
        Next
        ' nombre, tipo, tipo_calculo, tipo_aplicacion, valor, (campo, operador, valor) de la regla
        Dim base() As (String, String, String, String, Decimal, String, String, String) = {
            ("Puntualidad", "BONO", "MONTO_FIJO", "AUTOMATICA", 0D, "retardos", ">", "0"),
            ("Desempeño", "BONO", "MONTO_CAPTURABLE", "CAPTURA_NOMINA", 0D, "", "", ""),
            ("Prestamo", "DEDUCCION", "PRESTAMO", "PRESTAMO", 0D, "prestamo_activo", "=", "0"),
            ("Eficacia", "BONO", "MONTO_CAPTURABLE", "CAPTURA_NOMINA", 0D, "", "", ""),
            ("Asistencia", "BONO", "MONTO_FIJO", "AUTOMATICA", 0D, "faltas", ">", "0"),
            ("Faltantes", "DEDUCCION", "MONTO_CAPTURABLE", "CAPTURA_NOMINA", 0D, "", "", ""),
            ("Devoluciones", "DEDUCCION", "MONTO_CAPTURABLE", "CAPTURA_NOMINA", 0D, "", "", ""),
            ("Partidas", "BONO", "MONTO_CAPTURABLE", "CAPTURA_NOMINA", 0D, "", "", ""),
            ("Faltante caja", "DEDUCCION", "MONTO_CAPTURABLE", "CAPTURA_NOMINA", 0D, "", "", ""),
            ("Uso celular", "DEDUCCION", "MONTO_CAPTURABLE", "CAPTURA_NOMINA", 0D, "", "", ""),
            ("Mercancia", "DEDUCCION", "MONTO_CAPTURABLE", "CAPTURA_NOMINA", 0D, "", "", ""),
            ("INFONAVIT", "DEDUCCION", "MONTO_CAPTURABLE", "CAPTURA_NOMINA", 0D, "", "", "")}
        ' A rule is built only when a condition field is given. For Puntualidad this creates
        ' "Regla Puntualidad" described as "Sin pago si retardos > 0", one condition row and a
        ' NO_PAGAR_CONCEPTO action. Rows with an empty field keep idRegla as DBNull, so their
        ' concept has no rule.
        For Each c In base
            Dim idRegla As Object = DBNull.Value
            If c.Item6 <> "" Then
                ' These are plain INSERTs, so each call adds new rules and concepts. That is why
                ' the first installation runs this only when conceptos_nomina is empty.
                idRegla = InsertarDevolviendoId(cn, "INSERT INTO reglas_nomina (nombre, descripcion) VALUES (@p0,@p1)",
                                                "Regla " & c.Item1, "Sin pago si " & c.Item6 & " " & c.Item7 & " " & c.Item8)
                InsertarDevolviendoId(cn, "INSERT INTO reglas_nomina_condiciones (id_regla, campo, operador, valor) VALUES (@p0,@p1,@p2,@p3)", idRegla, c.Item6, c.Item7, c.Item8)
                InsertarDevolviendoId(cn, "INSERT INTO reglas_nomina_acciones (id_regla, accion, valor) VALUES (@p0,'NO_PAGAR_CONCEPTO','')", idRegla)
            End If
            ' Every concept starts with value 0 and periodicidad 'Periodo'. It is linked to the
            ' rule just created, or to NULL.
            InsertarDevolviendoId(cn, "INSERT INTO conceptos_nomina (nombre, tipo, tipo_calculo, tipo_aplicacion, valor, id_regla_nomina, periodicidad) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,'Periodo')",
                                  c.Item1, c.Item2, c.Item3, c.Item4, c.Item5, idRegla)
        Next
    End Sub
End Module
