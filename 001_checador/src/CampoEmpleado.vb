Imports MySql.Data.MySqlClient

''' <summary>
''' Campo de identificación <em>búsqueda-primero</em> para todo el
''' sistema: en vez de pedir un Id numérico (lo que obliga a teclearlo a
''' ciegas), el usuario escribe <b>el número de empleado o el nombre</b>
''' directamente en la caja de texto.
'''
''' Tres momentos, todos manejados por esta clase:
'''  1. Al escribir se descarta el empleado que estaba confirmado.
'''  2. Al presionar Enter o salir del campo, si quedó un único
'''     empleado se confirma solo (sin abrir nada).
'''  3. Si no hay ninguno o hay varios, se abre el buscador precargado
'''     con el texto tecleado para que el usuario elija.
''' </summary>
Public Class CampoEmpleado

    Private ReadOnly form As Form
    Private ReadOnly caja As TextBox
    Private ReadOnly obtenerSucursal As Func(Of Integer)
    Private ReadOnly alCambiar As Action
    Private ReadOnly seguirASucursal As Action(Of Integer)

    ''' <summary>
    ''' Stops the TextChanged handler while Establecer writes the label. Without it, writing the
    ''' text would reset the Id it has just set back to 0.
    ''' </summary>
    Private estableciendo As Boolean = False
    ''' <summary>
    ''' Blocks a nested Resolver while one is still querying or showing the dialog.
    ''' </summary>
    Private resolviendo As Boolean = False

    ''' <summary>
    ''' Id del empleado confirmado. 0 significa que el campo está vacío
    ''' o que el usuario todavía no confirmó uno.
    ''' </summary>
    Public Property Id As Integer = 0

    ''' <param name="obtenerSucursal">
    ''' Sucursal en la que se está trabajando (para que el buscador no
    ''' muestre personas de otra sucursal). Pase Nothing para no filtrar.
    ''' </param>
    ''' <param name="alCambiar">
    ''' Se ejecuta cuando el Id confirmado cambia: al escribir sobre un
    ''' empleado ya confirmado y en cada llamada a <see cref="Establecer"/>
    ''' (también al elegir de la lista), para recargar un combo de
    ''' periodos, limpiar el grid, etc.
    ''' </param>
    ''' <param name="seguirASucursal">
    ''' Opcional. Si se da, la elección del buscador lo invoca con el Id
    ''' del empleado elegido para mantener sincronizado un selector de
    ''' sucursal.
    ''' </param>
    Public Sub New(form As Form, caja As TextBox, obtenerSucursal As Func(Of Integer),
                   Optional alCambiar As Action = Nothing, Optional seguirASucursal As Action(Of Integer) = Nothing)
        Me.form = form
        Me.caja = caja
        Me.obtenerSucursal = obtenerSucursal
        Me.alCambiar = alCambiar
        Me.seguirASucursal = seguirASucursal

        caja.ReadOnly = False
        modBusquedaRapida.AgregarBotonBusqueda(form, caja, "Buscar empleado (F9)",
                                               Function() New BuscarEmpleadoForm(caja.Text.Trim(), Sucursal()),
                                               Sub(idEmpleado)
                                                   ' Seguir runs first, so the branch selector already
                                                   ' matches by the time alCambiar fires inside
                                                   ' Establecer.
                                                   Seguir(idEmpleado)
                                                   Establecer(idEmpleado)
                                               End Sub,
                                               Nothing)

        AddHandler caja.TextChanged, Sub()
                                         If estableciendo Then Return
                                         ' Only an employee that was confirmed is dropped and
                                         ' reported. Typing over free text never raises alCambiar.
                                         If Id <> 0 Then
                                             Id = 0
                                             alCambiar?.Invoke()
                                         End If
                                     End Sub
        AddHandler caja.Leave, Sub() Resolver()
        AddHandler caja.KeyDown, Sub(sender, e)
                                     If e.KeyCode = Keys.Enter Then
                                         ' Keeps Enter from being passed on as a keypress once it
                                         ' has been used to resolve.
                                         e.SuppressKeyPress = True
                                         Resolver()
                                     End If
                                 End Sub
    End Sub

    Private Function Sucursal() As Integer
        ' With no provider the search gets 0, which means no branch filter.
        Return If(obtenerSucursal Is Nothing, 0, obtenerSucursal.Invoke())
    End Function

    Private Sub Seguir(idEmpleado As Integer)
        ' Ids of 0 or less are never forwarded to the branch selector.
        If seguirASucursal IsNot Nothing AndAlso idEmpleado > 0 Then
            seguirASucursal.Invoke(idEmpleado)
        End If
    End Sub

    ''' <summary>Precarga el campo con un empleado ya conocido (Id, y
    ''' número-nombre si hay conexión) y dispara <c>alCambiar</c>.</summary>
    Public Sub Establecer(idEmpleado As Integer)
        Id = idEmpleado
        estableciendo = True
        Try
            ' If the lookup fails the text is blank but Id keeps its value, so a confirmed field
            ' can show no label.
            caja.Text = If(idEmpleado > 0, Etiqueta(idEmpleado), "")
        Finally
            estableciendo = False
        End Try
        ' Fires on every call, even when the Id did not change (for example Limpiar on an empty
        ' field).
        alCambiar?.Invoke()
    End Sub

    Public Sub Limpiar()
        Establecer(0)
    End Sub

    Private Sub Resolver()
        ' A confirmed field or an empty box has nothing to resolve, so leaving a confirmed field
        ' never reopens the search.
        If resolviendo OrElse Id <> 0 Then Return
        Dim texto As String = caja.Text.Trim()
        If texto = "" Then Return

        resolviendo = True
        Try
            Dim coinciden As DataTable = BuscarEmpleadoForm.Consultar(texto, Sucursal(), False)
            ' Only exactly one row confirms silently. Nothing, zero rows or several rows all lead
            ' to the dialog.
            If coinciden IsNot Nothing AndAlso coinciden.Rows.Count = 1 Then
                ' Coincidencia única: se confirma solo.
                Establecer(Convert.ToInt32(coinciden.Rows(0)("id")))
                Return
            End If
            ' Ninguna o varias: se le entrega el buscador con lo ya
            ' tecleado, a elegir con calma.
            Using dialogo As New BuscarEmpleadoForm(texto, Sucursal())
                ' An OK with no employee selected is treated the same as a cancel.
                If dialogo.ShowDialog(form) = DialogResult.OK AndAlso dialogo.SelectedEmpleadoId > 0 Then
                    Seguir(dialogo.SelectedEmpleadoId)
                    Establecer(dialogo.SelectedEmpleadoId)
                Else
                    ' Se canceló: se descarta el texto sin confirmar.
                    Establecer(0)
                End If
            End Using
        Catch
            ' Sin conexión: la caja queda como texto libre, sin confirmar.
        Finally
            resolviendo = False
        End Try
    End Sub

    ''' <summary>Etiqueta "numero - Nombre Apellido" del empleado, o ""
    ''' si no existe o no hay conexión.</summary>
    Private Function Etiqueta(idEmpleado As Integer) As String
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' CONCAT returns NULL if any part is NULL, so each part is wrapped in IFNULL. TRIM
                ' drops the space when one name part is empty, e.g. no surname gives "12 - Name".
                Using cmd As New MySqlCommand("SELECT CONCAT(IFNULL(numero_empleado,''), ' - ', " &
                                              "TRIM(CONCAT(IFNULL(nombre,''), ' ', IFNULL(apellido,'')))) " &
                                              "FROM empleadosreal WHERE id=@id LIMIT 1", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleado
                    Dim obj = cmd.ExecuteScalar()
                    If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then Return obj.ToString()
                End Using
            End Using
        Catch
            ' Sin conexión: la etiqueta queda vacía.
        End Try
        Return ""
    End Function

End Class
