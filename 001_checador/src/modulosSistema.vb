' Lets the user switch licensed system modules on or off and saves the choice. The layout is built
' in code, then CargarEstado reads each module's licensed and switched-on state from MySQL and
' draws one row per module. It fills two dictionaries keyed by module key. The save handler reads
' both dictionaries, confirms with a list of the modules being switched off, stores the switches,
' writes an audit row, and reloads the screen.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

''' <summary>
''' Pantalla "Módulos del sistema": el dueño del negocio apaga o prende los
''' bloques del sistema. La licencia define qué INCLUYE (gateo existente); aquí
''' se decide cuáles están EN USO. Apagar oculta los menús y retira permisos;
''' volver a prenderlo los devuelve tal cual estaban (modModulosSistema).
''' </summary>
Public Partial Class modulosSistema
    Inherits Form

    ''' <summary>
    ''' Checkbox per module key, filled only by CargarEstado. The comparer ignores case, so keys
    ''' that differ only in case share one entry.
    ''' </summary>
    Private ReadOnly _casillas As New Dictionary(Of String, CheckBox)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Whether the license includes each module key. It is filled in the same loop as _casillas, so
    ''' both hold the same keys. btnGuardar_Click indexes this dictionary directly with each
    ''' _casillas key.
    ''' </summary>
    Private ReadOnly _licenciados As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Layout runs first so grpModulos and the labels are placed before CargarEstado fills them.
    ''' The theme is applied last, after the module rows exist.
    ''' </summary>
    Private Sub modulosSistema_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PrepararFormulario()
        CargarEstado()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Fixed pixel layout inside a 620x400 client area. The group box ends at y 340 (80+260),
    ''' leaving room for the buttons at y 352.
    ''' </summary>
    Private Sub PrepararFormulario()
        Me.Text = "Módulos del sistema"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(620, 400)

        lblIntro.Text = "Tu licencia define qué módulos INCLUYE el sistema. Aquí decides cuáles están EN USO." & vbCrLf &
                        "Apagar un módulo esconde su menú y retira sus permisos; volver a prenderlo los devuelve tal como estaban."
        lblIntro.AutoSize = False
        lblIntro.Size = New Size(580, 34)
        lblIntro.Location = New Point(20, 15)
        Me.Controls.Add(lblIntro)

        lblEdicion.AutoSize = True
        lblEdicion.ForeColor = SystemColors.GrayText
        lblEdicion.Location = New Point(20, 55)
        Me.Controls.Add(lblEdicion)

        grpModulos.Text = "Módulos"
        grpModulos.Location = New Point(20, 80)
        grpModulos.Size = New Size(580, 260)
        Me.Controls.Add(grpModulos)

        btnGuardar.Text = "Guardar"
        btnGuardar.Size = New Size(100, 30)
        btnGuardar.Location = New Point(390, 352)
        Me.Controls.Add(btnGuardar)

        btnCerrar.Text = "Cerrar"
        btnCerrar.Size = New Size(100, 30)
        btnCerrar.Location = New Point(500, 352)
        Me.Controls.Add(btnCerrar)
    End Sub

    Private Sub CargarEstado()
        Dim fuentesPrevias As New List(Of Font)()
        For Each chkPrevio As CheckBox In _casillas.Values
            fuentesPrevias.Add(chkPrevio.Font)
        Next
        ' Disposes from the last index down because disposing a child control removes it from its
        ' parent's collection. Counting upward would shift the indices and skip controls.
        For i As Integer = grpModulos.Controls.Count - 1 To 0 Step -1
            grpModulos.Controls(i).Dispose()
        Next
        grpModulos.Controls.Clear()
        For Each fuentePrevia As Font In fuentesPrevias
            fuentePrevia.Dispose()
        Next
        _casillas.Clear()
        _licenciados.Clear()

        ' Shown when reading the edition throws; any exception is swallowed so the label always
        ' has text.
        Dim edicion As String = "ESCRITORIO"
        Try
            edicion = EmpresaConfiguracion.ObtenerEdicion()
        Catch
        End Try
        lblEdicion.Text = "Edición de la licencia: " & edicion

        ' Top of the current row inside the group. Each module uses 62 pixels, so rows start at
        ' 28, 90, 152 and so on.
        Dim y As Integer = 28
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                EmpresaConfiguracion.AsegurarEstructura(conn)

                For Each def As modModulosSistema.DefinicionModulo In modModulosSistema.Modulos()
                    Dim licenciado As Boolean = modModulosSistema.Licenciado(conn, def.Clave)
                    Dim encendido As Boolean = modModulosSistema.Encendido(conn, def.Clave)
                    _licenciados(def.Clave) = licenciado

                    Dim chk As New CheckBox()
                    chk.Text = def.Nombre
                    chk.AutoSize = True
                    chk.Location = New Point(18, y)
                    ' An unlicensed module always shows unchecked, even if its stored switch is
                    ' on. For example, licenciado False and encendido True gives an unchecked,
                    ' disabled box.
                    chk.Checked = If(licenciado, encendido, False)
                    chk.Enabled = licenciado
                    chk.Tag = def.Clave
                    ' Built from the checkbox's current font; this is the font disposed on the
                    ' next reload.
                    chk.Font = New Font(chk.Font, FontStyle.Bold)
                    grpModulos.Controls.Add(chk)
                    _casillas(def.Clave) = chk

                    Dim status As New Label()
                    status.AutoSize = True
                    status.Location = New Point(220, y + 1)
                    status.Text = If(licenciado, "Incluido en su licencia", "No incluido en su licencia")
                    status.ForeColor = If(licenciado, Color.SeaGreen, Color.Firebrick)
                    grpModulos.Controls.Add(status)

                    Dim des As New Label()
                    des.AutoSize = False
                    des.Size = New Size(520, 30)
                    des.Location = New Point(38, y + 20)
                    des.Text = def.Descripcion
                    des.ForeColor = SystemColors.GrayText
                    grpModulos.Controls.Add(des)

                    y += 62
                Next
            End Using
        Catch ex As Exception
            ' On a read failure, saving stays disabled and the early return skips the no-license
            ' notice. Rows drawn before the error stay visible, and _licenciados may hold only
            ' those modules.
            MessageBox.Show("No fue posible leer el estado de los módulos: " & ex.Message,
                            "Módulos del sistema", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            btnGuardar.Enabled = False
            Return
        End Try

        ' Also true when Modulos() yields nothing, because Any on an empty collection is False. In
        ' that case saving is disabled and the notice appears.
        If Not _licenciados.Values.Any(Function(v) v) Then
            btnGuardar.Enabled = False
            Dim aviso As New Label()
            aviso.AutoSize = False
            aviso.Size = New Size(540, 34)
            aviso.Location = New Point(18, y + 6)
            aviso.Text = "Tu licencia no incluye ninguno de estos módulos. Se contratan con el proveedor; " &
                         "en cuanto lleguen en tu licencia aparecen aquí para prenderlos."
            aviso.ForeColor = SystemColors.GrayText
            grpModulos.Controls.Add(aviso)
        End If
    End Sub

    ''' <summary>
    ''' Only licensed modules go into estados, so the switch of an unlicensed module is never sent.
    ''' apagando holds the display names of licensed boxes left unchecked. If nothing is licensed,
    ''' the handler returns without asking.
    ''' </summary>
    Private Sub btnGuardar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGuardar.Click
        Dim estados As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Dim apagando As New List(Of String)()
        For Each par As KeyValuePair(Of String, CheckBox) In _casillas
            If _licenciados(par.Key) Then
                estados(par.Key) = par.Value.Checked
                If Not par.Value.Checked Then apagando.Add(par.Value.Text)
            End If
        Next
        If estados.Count = 0 Then Return

        Dim pregunta As String = "¿Guardar los módulos en uso?"
        If apagando.Count > 0 Then
            pregunta &= vbCrLf & vbCrLf & "Van a quedar APAGADOS: " & String.Join(", ", apagando) & "." & vbCrLf &
                        "Sus menús dejan de aparecer y sus permisos se retiran a todos los usuarios." & vbCrLf &
                        "No se borra nada: los datos que ya capturaron siguen ahí, y volver a prender el módulo devuelve los permisos."
        End If
        ' Any answer other than Yes cancels without saving.
        If MessageBox.Show(pregunta, "Módulos del sistema", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Try
            ' The audit row is written only after GuardarInterruptores returns. Errors inside
            ' RegistrarEnBitacora are swallowed there, so this Catch reports only failures while
            ' saving.
            modModulosSistema.GuardarInterruptores(estados, Sesion.NombreUsuarioActual)
            RegistrarEnBitacora(estados)
        Catch ex As Exception
            MessageBox.Show("No fue posible guardar: " & ex.Message,
                            "Módulos del sistema", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        MessageBox.Show("Módulos guardados." & vbCrLf & vbCrLf &
                        "Cierra el sistema y vuelve a entrar para que el menú y los permisos se acomoden.",
                        "Módulos del sistema", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Redraws from the database, so the boxes show what was actually stored.
        CargarEstado()
    End Sub

    ''' <summary>
    ''' Writes one audit row into bitacora for table empresa_configuracion, with registro_id fixed
    ''' at 1. The description lists every saved key, for example "Módulos en uso: A=ENCENDIDO,
    ''' B=APAGADO". Any failure, including connecting, is swallowed so logging never blocks the
    ''' save.
    ''' </summary>
    Private Sub RegistrarEnBitacora(ByVal estados As Dictionary(Of String, Boolean))
        Try
            Using conn As MySqlConnection = variables.ObtenerConexion()
                conn.Open()
                Dim resumen As String = String.Join(", ",
                    estados.Select(Function(p) p.Key & "=" & If(p.Value, "ENCENDIDO", "APAGADO")))
                Using cmd As New MySqlCommand(
                    "INSERT INTO bitacora(usuario_id, usuario, accion, tabla, registro_id, descripcion) " &
                    "VALUES(@usuario_id, @usuario, 'MODULOS', 'empresa_configuracion', 1, @descripcion)", conn)
                    ' An id of zero or below is stored as NULL. The Object cast gives both
                    ' branches of If a common type.
                    cmd.Parameters.Add("@usuario_id", MySqlDbType.Int32).Value = If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value)
                    ' A null or blank user name is stored as an empty string.
                    cmd.Parameters.Add("@usuario", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(Sesion.NombreUsuarioActual), "", Sesion.NombreUsuarioActual)
                    cmd.Parameters.Add("@descripcion", MySqlDbType.Text).Value = "Módulos en uso: " & resumen
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    Private Sub btnCerrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCerrar.Click
        Me.Close()
    End Sub

End Class
