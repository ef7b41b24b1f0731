Imports MySql.Data.MySqlClient

Module Sesion
    ' ID del usuario autenticado
    Public UsuarioActualID As Integer = 0

    ' Nombre del usuario autenticado (Para mostrar en un label)
    Public NombreUsuarioActual As String = ""

    ' Diccionario global de permisos
    Public Permisos As New Dictionary(Of String, Boolean)

    ' -------------------------------------------------------------
    ' Alcance de sucursales del usuario (tablas usuario_sucursales
    ' y usuarios.acceso_todas_sucursales / usuarios.sucursal_id).
    ' Si acceso_todas_sucursales = 1, significa "ve todas".
    ' Se carga una sola vez en cargarPerfiles().
    ' -------------------------------------------------------------
    Public AccesoTodasSucursales As Boolean = False
    Public SucursalesPermitidas As New List(Of Integer)
    Public SucursalPrincipalID As Integer = 0

    ' Verificar si el usuario tiene permiso para un formulario
    Public Function TienePermiso(nombreFormulario As String) As Boolean
        ' A form that has no row in permisos is denied, the same as one with puede_abrir = 0.
        Return Permisos.ContainsKey(nombreFormulario) AndAlso Permisos(nombreFormulario)
    End Function

    ' Abrir un formulario verificando si el usuario tiene permiso para hacerlo
    Public Sub AbrirFormularioConPermiso(nombreFormulario As String, formulario As Form, mdiParent As Form, Optional cerrarOtros As Boolean = True)
        If TienePermiso(nombreFormulario) Then
            ' Antes de abrir este, cerramos TODOS los demás hijos MDI que ya estén
            ' abiertos (checador, reportes, calendarios...), para que no se queden
            ' varios formularios encimados en el área de trabajo. Así la navegación
            ' por las categorías es estable y predecible.
            '
            ' Excepción: los formularios que se refrescan solos se quedan abiertos.
            '
            ' Se recorre la copia de MdiChildren para evitar problemas
            ' de iteración mientras los hijos se van cerrando.
            If cerrarOtros AndAlso mdiParent IsNot Nothing Then
                For Each ventana As Form In mdiParent.MdiChildren
                    If CambiosEnVivo.SeRefrescaSola(ventana) Then Continue For
                    Try
                        ventana.Close()
                    Catch
                        ' No fatal, seguimos con el resto
                    End Try
                Next
            End If

            ' The parent and the maximized state are set before Show so the form opens inside the
            ' MDI area at full size.
            formulario.MdiParent = mdiParent

            ' Activar selección de texto al hacer clic en TextBox / DataGridView
            variables.ActivarSeleccionTextoAlEntrar(formulario)
            formulario.WindowState = FormWindowState.Maximized
            formulario.Show()
        Else
            Dim titulo As String = modAdminSistema.TituloFormulario(nombreFormulario)
            MessageBox.Show("No tienes permiso para abrir " & titulo & " (" & nombreFormulario & ")." & Environment.NewLine &
                            Environment.NewLine &
                            "Pídeselo a quien administre el sistema.",
                            "Acceso denegado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ' Función para cargar los permisos de un usuario desde MySQL
    Public Sub cargarPerfiles(conn As MySqlConnection)
        Try
            ' With no signed-in user this returns before clearing, so Permisos and the branch
            ' scope keep their previous contents.
            If UsuarioActualID = 0 Then
                MessageBox.Show("El ID del usuario no está definido.")
                Return
            End If

            ' Consulta para obtener los permisos del usuario
            Dim sql As String = "
            SELECT f.nombre_formulario, p.puede_abrir 
            FROM permisos p 
            JOIN formularios f ON f.id = p.formulario_id 
            WHERE p.usuario_id = @id AND IFNULL(f.activo, 1) = 1"

            Dim cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@id", UsuarioActualID)
            ' This reader must be closed before CargarAlcanceSucursales runs, because a MySQL
            ' connection allows only one open reader at a time.
            Dim reader As MySqlDataReader = cmd.ExecuteReader()

            ' Asegurarse de que el diccionario esté limpio
            If Permisos Is Nothing Then
                Permisos = New Dictionary(Of String, Boolean)()
            End If
            ' Clearing prevents permissions from a previous user from carrying over to this one.
            Permisos.Clear()

            ' Almacenar permisos en el diccionario
            While reader.Read()
                Dim nombreFormulario As String = reader("nombre_formulario").ToString()
                Dim puedeAbrir As Boolean = Convert.ToBoolean(reader("puede_abrir"))
                ' If a form name appears more than once, the last row read wins.
                Permisos(nombreFormulario) = puedeAbrir
            End While

            reader.Close()

            ' Alcance de sucursales (un solo query extra barato).
            CargarAlcanceSucursales(conn)
        Catch ex As Exception
            MessageBox.Show("Error al cargar permisos: " & ex.Message)
        End Try
    End Sub

    ' ------------------------ Sucursales del usuario ------------------------
    ' Carga, en una sola pasada, si el usuario ve todas las sucursales o una
    ' lista concreta (usuario_sucursales + su sucursal principal).
    Private Sub CargarAlcanceSucursales(conn As MySqlConnection)
        ' The scope is reset first, so if a query fails partway the user is left with less access,
        ' not the previous user's access.
        AccesoTodasSucursales = False
        SucursalPrincipalID = 0
        If SucursalesPermitidas Is Nothing Then SucursalesPermitidas = New List(Of Integer)()
        SucursalesPermitidas.Clear()

        Using cmd As New MySqlCommand("SELECT IFNULL(sucursal_id,0) AS sucursal_id, IFNULL(acceso_todas_sucursales,0) AS acceso_todas_sucursales FROM usuarios WHERE id = @id", conn)
            cmd.Parameters.AddWithValue("@id", UsuarioActualID)
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                ' If there is no user row, this keeps no full access and principal 0, and only
                ' usuario_sucursales counts.
                If rd.Read() Then
                    SucursalPrincipalID = Convert.ToInt32(rd("sucursal_id"))
                    AccesoTodasSucursales = Convert.ToBoolean(rd("acceso_todas_sucursales"))
                End If
            End Using
        End Using

        Using cmd As New MySqlCommand("SELECT sucursal_id FROM usuario_sucursales WHERE usuario_id = @id ORDER BY sucursal_id", conn)
            cmd.Parameters.AddWithValue("@id", UsuarioActualID)
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    SucursalesPermitidas.Add(Convert.ToInt32(rd("sucursal_id")))
                End While
            End Using
        End Using

        ' La sucursal principal siempre se considera visible para el usuario.
        If SucursalPrincipalID > 0 AndAlso Not SucursalesPermitidas.Contains(SucursalPrincipalID) Then
            SucursalesPermitidas.Add(SucursalPrincipalID)
        End If
    End Sub

    ' Indica si el usuario ve la sucursal dada (por su Id). Si acceso total, siempre True.
    Public Function PuedeVerSucursal(idSucursal As Object) As Boolean
        ' Full access is checked first, so even NULL or non-numeric ids return True for such
        ' users.
        If AccesoTodasSucursales Then Return True
        If idSucursal Is Nothing OrElse IsDBNull(idSucursal) Then Return False
        Dim id As Integer
        ' Takes Object so a DataRow cell can be passed directly. Example: "5" and 5 both give 5.
        If Not Integer.TryParse(idSucursal.ToString(), id) Then Return False
        Return (SucursalesPermitidas IsNot Nothing AndAlso SucursalesPermitidas.Contains(id))
    End Function

    ' Sucursal por defecto para precargar combos "No aplica": en orden, su sucursal
    ' principal, o entre las que tiene la de mayor importancia (orden_importancia más
    ' bajo); si la lista (ya filtrada por permisos) solo tiene una sucursal, esa; y si
    ' no hay mejor pista, el "No aplica" (Id 0).
    Public Function SucursalDefault(dt As DataTable) As Integer
        ' The principal branch wins even when it is missing from dt.
        If SucursalPrincipalID > 0 Then Return SucursalPrincipalID
        Return ObtenerSucursalMayorImportancia(dt)
    End Function

    ' De entre las sucursales presentes en un DataTable (cargado mediante el filtro),
    ' devuelve la de mayor importancia, es decir la que tenga el orden_importancia más
    ' bajo. Si varias tienen el mismo valor gana la primera que aparezca; si ninguna
    ' tiene orden y hay una sola sucursal visible, esa; y como último recurso
    ' devuelve 0 ("No aplica").
    Public Function ObtenerSucursalMayorImportancia(dt As DataTable) As Integer
        ' dt must have "id" and "orden_importancia" columns. Id 0 is the "No aplica" row and is
        ' never chosen. An orden of 0 or less counts as unranked.
        Dim idMejor As Integer = 0
        Dim ordenMejor As Integer = Integer.MaxValue
        ' Recorremos todas las sucursales (no solo las que tienen orden) para que, si
        ' el usuario solo ve una, se elija esa aunque no tenga orden_importancia.
        Dim idVisibles As New List(Of Integer)()
        For Each row As DataRow In dt.Rows
            Dim id As Integer = Convert.ToInt32(row("id"))
            If id = 0 Then Continue For
            idVisibles.Add(id)
            If Not IsDBNull(row("orden_importancia")) Then
                Dim orden As Integer = Convert.ToInt32(row("orden_importancia"))
                ' The strict < keeps the first row on ties. Example: rows (3, orden 2), (7, orden
                ' 1), (9, orden 1) give 7.
                If orden > 0 AndAlso orden < ordenMejor Then
                    ordenMejor = orden
                    idMejor = id
                End If
            End If
        Next
        ' Sin ninguna marcada de importancia, pero una sola sucursal visible: esa.
        If idMejor = 0 AndAlso idVisibles.Count = 1 Then Return idVisibles(0)
        Return idMejor
    End Function

    ' Cláusula WHERE/AND a añadir a consultas para que el usuario solo vea las
    ' filas de sucursales que tiene asignadas. Empieza por espacio (" AND ..."),
    ' o devuelve cadena vacía si ve todas (acceso total).
    ' campoSucursal: nombre calificado de la columna, p.ej. "s.sucursal_id".
    Public Function FiltroSucursalSql(campoSucursal As String) As String
        If AccesoTodasSucursales Then Return ""
        If SucursalesPermitidas Is Nothing OrElse SucursalesPermitidas.Count = 0 Then
            ' Sin permisos de sucursal: no ve nada.
            Return " AND 1 = 0 "
        End If
        ' The caller's query must already have a WHERE. Example: list {2,5} with "s.sucursal_id"
        ' gives " AND s.sucursal_id IN (2,5) ".
        Return " AND " & campoSucursal & " IN (" & String.Join(",", SucursalesPermitidas) & ") "
    End Function

End Module
