Imports MySql.Data.MySqlClient

''' <summary>
''' Alta y edicion de un empleado (empleadosreal). Al guardar se enlazan los usuarios de reloj
''' con su mismo numero y, con el modulo movil, se envia al VPS.
''' </summary>
Public Class catEmpleadosReal
    Inherits FormCatalogo

    ''' <summary>
    ''' Id passed to the constructor. It is only loaded in OnLoad, after the base form has set
    ''' itself up; Nothing leaves the form blank.
    ''' </summary>
    Private ReadOnly idInicial As Integer?
    ''' <summary>
    ''' Bytes of the photo currently shown. It is kept outside Campos and written separately in
    ''' DespuesDeGuardar. Nothing means no photo is in memory.
    ''' </summary>
    Private foto As Byte()
    Private ReadOnly picFoto As New PictureBox() With {.Size = New Size(96, 96), .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly btnFoto As New Button() With {.Text = "Foto...", .Width = 110}
    Private ReadOnly btnBaja As New Button() With {.Text = "Asignar baja", .Width = 110}

    ''' <summary>Nothing abre la ficha en blanco para un empleado nuevo.</summary>
    Public Sub New(idEmpleado As Integer?)
        idInicial = idEmpleado
        Text = "Empleado" : Tabla = "empleadosreal" : OrdenLista = "nombre, apellido"
        Campo("nombre", "Nombre")
        Campo("apellido", "Apellidos")
        ' DespuesDeGuardar reads this field by position as Campos(2). Adding or reordering fields
        ' before it changes which value is passed as the employee number.
        Campo("numero_empleado", "Numero (el del checador)")
        Campo("fecha_ingreso", "Fecha de ingreso", "FECHA")
        Campo("RFC", "RFC")
        Campo("CURP", "CURP")
        Campo("NSS", "NSS (IMSS)")
        Campo("id_sucursal", "Sucursal", "COMBO", Nothing, Nothing, "SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 ORDER BY nombre")
        Campo("id_puesto", "Puesto", "COMBO", Nothing, Nothing, "SELECT id, descripcion FROM puestos_empleado WHERE IFNULL(activo,1)=1 ORDER BY descripcion")
        Campo("sueldo", "Sueldo", "DECIMAL", 0)
        Campo("tipo_pago", "Tipo de pago", "LISTA", "SEMANAL", {"SEMANAL", "CATORCENAL", "QUINCENAL", "MENSUAL", "DIARIO"})
        Campo("id_periodo", "Periodo de pago", "COMBO", Nothing, Nothing, "SELECT id, descripcion FROM periodos WHERE IFNULL(estatus,1)=1 ORDER BY descripcion")
        Campo("hora_entrada", "Hora de entrada", "HORA", "07:30:00")
        Campo("hora_salida", "Hora de salida", "HORA", "17:00:00")
        Campo("tolerancia_min", "Tolerancia (min)", "ENTERO", 10)
        Campo("dia_descanso", "Dia de descanso (0=domingo ... 6=sabado)", "ENTERO", 0)
        Campo("solo_dias_trabajados", "Paga solo dias trabajados", "SINO", 0)
        Campo("dias_trabajados_periodo", "Dias trabajados por periodo", "ENTERO", 6)
        Campo("id_jefe", "Jefe", "COMBO", Nothing, Nothing, "SELECT j.id, CONCAT(e.nombre,' ',IFNULL(e.apellido,'')) FROM jefes j JOIN empleadosreal e ON e.id=j.id_empleado WHERE IFNULL(j.activo,1)=1 ORDER BY 2")
        Campo("checa", "Checa en reloj", "SINO", 1)
        Campo("checa_movil", "Checa con el celular", "SINO", 0)
        Campo("calcula_horas_extras", "Calcula horas extra", "SINO", 0)
        Campo("tipo_contrato", "Tipo de contrato")
        ' A DBNull.Value default starts these dates empty for a new employee.
        Campo("fecha_nacimiento", "Fecha de nacimiento", "FECHA", DBNull.Value)
        Campo("genero", "Genero (M/F)", "LISTA", Nothing, {"M", "F"})
        Campo("telefono", "Telefono")
        Campo("telefono_emergencia", "Telefono de emergencia")
        Campo("email", "Correo")
        Campo("direccion", "Direccion")
        Campo("banco", "Banco")
        Campo("cuenta_bancaria", "Cuenta bancaria o CLABE")
        Campo("fecha_reingreso", "Fecha de reingreso", "FECHA", DBNull.Value)
        Campo("activo", "Activo", "SINO", 1)
        pnlBotones.Controls.AddRange({btnFoto, btnBaja, picFoto})
        AddHandler btnFoto.Click, AddressOf ElegirFoto
        AddHandler btnBaja.Click, AddressOf AsignarBaja
    End Sub

    ''' <summary>
    ''' MyBase.OnLoad runs first so the inherited setup is done before Mostrar fills the fields for
    ''' the starting id.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If idInicial.HasValue Then Mostrar(idInicial.Value)
    End Sub

    ''' <summary>
    ''' Dropping the photo here matters. If it were kept, DespuesDeGuardar would store the previous
    ''' employee's picture on the next record saved.
    ''' </summary>
    Protected Overrides Sub Limpiar()
        MyBase.Limpiar()
        foto = Nothing : picFoto.Image = Nothing
    End Sub

    ''' <summary>
    ''' The base fills the regular fields. The photo is then fetched in its own query, and a NULL
    ''' column, which is not a Byte(), leaves foto as Nothing.
    ''' </summary>
    Protected Friend Overrides Sub Mostrar(id As Integer)
        MyBase.Mostrar(id)
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("SELECT foto FROM empleadosreal WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim v = cmd.ExecuteScalar()
                foto = If(TypeOf v Is Byte(), DirectCast(v, Byte()), Nothing)
            End Using
        End Using
        ' The MemoryStream is not disposed because Image.FromStream requires the stream to stay
        ' open for the image's lifetime.
        picFoto.Image = If(foto Is Nothing, Nothing, Image.FromStream(New IO.MemoryStream(foto)))
    End Sub

    Private Sub ElegirFoto(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog() With {.Filter = "Imagenes|*.jpg;*.jpeg;*.png;*.bmp"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The whole file is read into memory now. It reaches the database only when the record
            ' is saved.
            foto = IO.File.ReadAllBytes(dlg.FileName)
            picFoto.Image = Image.FromStream(New IO.MemoryStream(foto))
        End Using
    End Sub

    ''' <summary>
    ''' Runs on the connection passed in by the base after the row with this id has been saved. The
    ''' extra columns and links are then updated on that same connection.
    ''' </summary>
    Protected Overrides Sub DespuesDeGuardar(cn As MySqlConnection, id As Integer)
        ' The puesto text becomes an empty string when no puestos_empleado row matches @p.
        ' IFNULL(@f, foto) keeps the stored photo when none is in memory, so saving never clears
        ' an existing photo.
        Using cmd As New MySqlCommand("UPDATE empleadosreal SET puesto=IFNULL((SELECT descripcion FROM puestos_empleado WHERE id=@p),''), foto=IFNULL(@f, foto) WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@p", Leer(Campos(4)))
            ' The type is set explicitly so the byte array is sent as a blob. DBNull is sent when
            ' there is no photo, so the stored one is kept.
            cmd.Parameters.Add("@f", MySqlDbType.LongBlob).Value = If(foto Is Nothing, CObj(DBNull.Value), foto)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
        ' Enlaza los usuarios de reloj con este numero y les devuelve sus checadas.
        VpsSyncService.HomologarEmpleadosChPorNumero(cn)
        ' The employee number is passed as text taken from the form, not from the saved row.
        VpsSyncService.AdoptarChecadasPorNumero(cn, id, Leer(Campos(2)).ToString())
        If EmpresaConfiguracion.MovilHabilitado() Then
            ' The push runs on a background task so the form does not wait on the network. Every
            ' exception is swallowed, so a failed push shows nothing and the local save still
            ' stands.
            Task.Run(Sub()
                         Try
                             VpsSyncService.PushEmpleadoVps(id, Nothing)
                         Catch
                         End Try
                     End Sub)
        End If
    End Sub

    Private Sub AsignarBaja(sender As Object, e As EventArgs)
        ' An idActual of 0 means no saved employee is shown, so there is nothing to terminate.
        If idActual = 0 Then Return
        ' Inside an MDI window the termination form opens as a child through
        ' Sesion.AbrirFormularioConPermiso under the name rhBajaFiniquito. Standalone, it opens as
        ' a modal dialog owned by this form.
        If MdiParent IsNot Nothing Then
            Sesion.AbrirFormularioConPermiso("rhBajaFiniquito", New rhBajaFiniquito(idActual), MdiParent, True)
        Else
            Using f As New rhBajaFiniquito(idActual)
                f.ShowDialog(Me)
            End Using
        End If
    End Sub
End Class
