Imports ExcelDataReader
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports System.Reflection.Emit


Partial Public Class MDIParent1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Makes sure the repAperturasSucursal screen is registered and that user 1 may open it. Both
    ''' inserts are guarded by NOT EXISTS, so this can run on every start without adding duplicate
    ''' rows.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioAperturasSucursal()
        ' The Try covers opening the connection, every command and the first session grant. The
        ' first exception skips whatever steps remain and goes straight to the Catch. For example,
        ' a failed formularios insert means the update and the grant insert never run.
        Try
            ' The three commands below share this one connection and run one after another. Using
            ' disposes the connection when the block ends, whether it ends normally or through an
            ' exception.
            Using conexion As MySqlConnection = ObtenerConexion()
                ' No transaction is started, so each statement stands on its own. If the grant
                ' insert fails after the form row was added, that row stays, and the next run adds
                ' only the missing grant because both inserts are guarded.
                conexion.Open()
                ' Adds the row only when no row with this nombre_formulario exists. The name is
                ' the key that the permission grant and Sesion.Permisos look up, so all three must
                ' be spelled the same.
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'repAperturasSucursal', 'Reporte de apertura de sucursal' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'repAperturasSucursal')"
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    ' The affected-row count is discarded. On a database without the row it is 1.
                    ' On every later run the NOT EXISTS filters the SELECT down to no rows, so it
                    ' is 0, which raises no error.
                    comandoFormulario.ExecuteNonQuery()
                End Using

                ' Changes only rows that still carry the older description. A description edited
                ' to anything else is left as it is, and a second run changes nothing.
                Using comandoFormularioUpdate As New MySqlCommand("UPDATE formularios SET descripcion = 'Reporte de apertura de sucursal' WHERE nombre_formulario = 'repAperturasSucursal' AND descripcion = 'Reporte de aperturas de bodega'", conexion)
                    ' Worked cases: a database that holds the row with the old description gets 0
                    ' rows from the insert and 1 from this update. A fresh database gets the new
                    ' description from the insert and 0 rows here.
                    comandoFormularioUpdate.ExecuteNonQuery()
                End Using

                ' Finds the form id by name, so this must run after the insert above. The NOT
                ' EXISTS on (formulario_id, usuario_id) adds at most one grant per user, and it
                ' never updates an existing row, so a stored puede_abrir of 0 for user 1 stays 0.
                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'repAperturasSucursal' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                ' The grant is written for usuario_id 1 whoever is logged in; the current user
                ' only decides the in-memory flag below. The form id comes from matching on the
                ' name, so this works whether the row was just inserted or was already there.
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    ' On a second run the NOT EXISTS finds the grant from the first run, so the
                    ' SELECT yields no rows and nothing is inserted.
                    comandoPermiso.ExecuteNonQuery()
                End Using
            End Using

            ' Sets the in-memory permission for the current session, so user 1 can open the screen
            ' now without reloading permissions from the tables.
            If Sesion.UsuarioActualID = 1 Then
                ' Any other user id leaves Sesion.Permisos untouched in this method, so this
                ' screen's entry for that user is not changed here.
                Sesion.Permisos("repAperturasSucursal") = True
            End If
        Catch
            ' Any error is swallowed without a message. User 1 still gets the screen for this
            ' session even if the tables could not be written.
            If Sesion.UsuarioActualID = 1 Then
                ' This mirrors the assignment in the Try, so user 1 ends with the same session
                ' flag on every path. The only difference is whether the rows were stored.
                Sesion.Permisos("repAperturasSucursal") = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for repChecadasEmpleadoSucursal. There is no description update step here, so
    ''' an existing row keeps whatever description it has.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioChecadasEmpleadoSucursal()
        ' Unlike the aperturas method, there are only two statements here, so one run adds at most
        ' one formularios row and at most one permisos row.
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                ' 'repChecadasEmpleadoSucursal' appears in both SQL strings and as the session
                ' key. Renaming the screen means changing all three together; otherwise the grant
                ' will match a different formularios row or none at all.
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'repChecadasEmpleadoSucursal', 'Reporte de checadas por empleado y sucursal' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'repChecadasEmpleadoSucursal')"
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    comandoFormulario.ExecuteNonQuery()
                End Using

                ' INSERT ... SELECT takes its values from the query rather than from a VALUES
                ' list. This lets the NOT EXISTS filter drop the row entirely when a grant already
                ' exists.
                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'repChecadasEmpleadoSucursal' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    ' If no formularios row has this name, the SELECT returns nothing and this
                    ' call inserts zero rows without an error. The method still goes on to the
                    ' session grant.
                    comandoPermiso.ExecuteNonQuery()
                End Using
            End Using

            ' The Sesion.Permisos key must match nombre_formulario exactly.
            If Sesion.UsuarioActualID = 1 Then
                ' This runs after End Using, so the connection is already disposed when the flag
                ' is set.
                Sesion.Permisos("repChecadasEmpleadoSucursal") = True
            End If
        Catch
            ' An exception from opening the connection also lands here, for example when the
            ' server cannot be reached, and user 1 still receives the flag.
            If Sesion.UsuarioActualID = 1 Then
                Sesion.Permisos("repChecadasEmpleadoSucursal") = True
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern for crudSucursales: register the form once, grant it once to user 1, and open
    ''' it for user 1 in this session even on failure.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioSucursales()
        ' Control follows the same sequence as the methods above: form insert, grant insert, then
        ' the session flag. The Catch is the only other way out.
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                ' The description 'CRUD de sucursales' is written only when this insert adds the
                ' row. Later edits to it in the table are kept, because no statement here updates
                ' descripcion.
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'crudSucursales', 'CRUD de sucursales' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'crudSucursales')"
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    comandoFormulario.ExecuteNonQuery()
                End Using

                ' Both usuario_id and puede_abrir are the literal 1 in the SELECT list. Only
                ' formulario_id varies; it is taken from the matched formularios row.
                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'crudSucursales' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    ' Worked run: on the first start against an empty table pair, the two calls
                    ' add 1 row each. On the second start both add 0, and the method only sets the
                    ' session flag.
                    comandoPermiso.ExecuteNonQuery()
                End Using


            End Using
            ' Runs only after both commands succeed. On an exception the Catch below grants the
            ' same permission.
            If Sesion.UsuarioActualID = 1 Then
                ' By this point the connection has been disposed, and no database access happens
                ' after it.
                Sesion.Permisos("crudSucursales") = True
            End If
        Catch
            If Sesion.UsuarioActualID = 1 Then
                ' Nothing from the exception is logged or rethrown, so the caller cannot tell
                ' whether the tables were written.
                Sesion.Permisos("crudSucursales") = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for crudConceptosNomina. If a row with this name already exists, its
    ''' description is not touched.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioConceptosNomina()
        ' The key crudConceptosNomina differs from its stored description, 'CRUD de bonos y
        ' deducciones'. The grant and the session flag match only on the key, so the description
        ' plays no part in access here.
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'crudConceptosNomina', 'CRUD de bonos y deducciones' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'crudConceptosNomina')"
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    ' The NOT EXISTS check and the insert form a single statement, so no separate
                    ' read of formularios is needed before writing.
                    comandoFormulario.ExecuteNonQuery()
                End Using

                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'crudConceptosNomina' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                ' The stored grant refers to the formularios row by id, not by name. The name is
                ' used only here to find that id.
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    comandoPermiso.ExecuteNonQuery()
                End Using


            End Using
            If Sesion.UsuarioActualID = 1 Then
                ' The same key string as in both SQL statements; a mismatch would leave the stored
                ' grant and the session flag pointing at different screens.
                Sesion.Permisos("crudConceptosNomina") = True
            End If
        Catch
            If Sesion.UsuarioActualID = 1 Then
                ' Reached on any exception, including one from the command constructors or
                ' ExecuteNonQuery calls above.
                Sesion.Permisos("crudConceptosNomina") = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for prestamosEmpleados. The grant step needs the formularios row, so the order
    ''' of the two inserts matters.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioPrestamosEmpleados()
        ' The method writes the form row and the grant for prestamosEmpleados, then sets user 1's
        ' session flag.
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'prestamosEmpleados', 'Prestamos de empleados' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'prestamosEmpleados')"
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    ' This must complete before the grant insert below. If it throws, execution
                    ' moves to the Catch and no grant is attempted in this run.
                    comandoFormulario.ExecuteNonQuery()
                End Using

                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'prestamosEmpleados' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    ' A stored grant for user 1 with puede_abrir 0 makes NOT EXISTS false. This
                    ' call then adds nothing, and that 0 stays in the table even though the flag
                    ' below is set to True.
                    comandoPermiso.ExecuteNonQuery()
                End Using


            End Using
            If Sesion.UsuarioActualID = 1 Then
                ' The in-memory flag can therefore disagree with the stored grant for user 1
                ' during this session.
                Sesion.Permisos("prestamosEmpleados") = True
            End If
        Catch
            If Sesion.UsuarioActualID = 1 Then
                ' On failure, this gives user 1 the same session result as a successful run.
                Sesion.Permisos("prestamosEmpleados") = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for adelantosEmpleados. Only user 1 receives a grant; other users get nothing
    ''' here.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioAdelantosEmpleados()
        ' The steps and their order are the same as in the methods above; only the key and the
        ' description text differ.
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                ' No step here reads the description 'Adelantos de empleados'. The key
                ' adelantosEmpleados is what both the grant and the session flag match.
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'adelantosEmpleados', 'Adelantos de empleados' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'adelantosEmpleados')"
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    comandoFormulario.ExecuteNonQuery()
                End Using

                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'adelantosEmpleados' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    ' Zero affected rows here means user 1 already has a row for this form. Its
                    ' puede_abrir value is left untouched.
                    comandoPermiso.ExecuteNonQuery()
                End Using


            End Using
            If Sesion.UsuarioActualID = 1 Then
                ' A user other than 1 reaches End Sub without any change to Sesion.Permisos for
                ' this key.
                Sesion.Permisos("adelantosEmpleados") = True
            End If
        Catch
            If Sesion.UsuarioActualID = 1 Then
                Sesion.Permisos("adelantosEmpleados") = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for crudPuestosEmpleado. Rerunning it leaves both tables unchanged once the
    ''' rows exist.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioPuestosEmpleado()
        ' The method guarantees a formularios row and a user 1 grant for crudPuestosEmpleado, then
        ' opens the screen for user 1 in the session.
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'crudPuestosEmpleado', 'CRUD de puestos de empleado' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'crudPuestosEmpleado')"
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    ' Each statement uses its own MySqlCommand inside its own Using, so each
                    ' command is disposed before the next one is created on the same open
                    ' connection.
                    comandoFormulario.ExecuteNonQuery()
                End Using

                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'crudPuestosEmpleado' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    ' Runs only after the form insert above has returned, so the row it looks up
                    ' by name is present unless that insert was filtered out by an existing row.
                    comandoPermiso.ExecuteNonQuery()
                End Using


            End Using
            If Sesion.UsuarioActualID = 1 Then
                ' Setting the key to True does not read any earlier value. A flag already True
                ' stays True.
                Sesion.Permisos("crudPuestosEmpleado") = True
            End If
        Catch
            If Sesion.UsuarioActualID = 1 Then
                Sesion.Permisos("crudPuestosEmpleado") = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for crudReglasNomina. An existing grant row for user 1 is kept as it is,
    ''' whatever its puede_abrir value.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioReglasNomina()
        ' The method writes crudReglasNomina with the same two guarded inserts and the same
        ' session handling for user 1.
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'crudReglasNomina', 'CRUD de reglas de nomina' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'crudReglasNomina')"
                ' The statement runs as plain SQL with no parameters; the name and description are
                ' fixed text inside the string.
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    comandoFormulario.ExecuteNonQuery()
                End Using

                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'crudReglasNomina' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    ' On a database where the grant already exists, both inserts return 0 and the
                    ' stored rows are left exactly as they were.
                    comandoPermiso.ExecuteNonQuery()
                End Using


            End Using
            If Sesion.UsuarioActualID = 1 Then
                ' Placed after the Using block, so it runs only when every statement above
                ' completed without an exception.
                Sesion.Permisos("crudReglasNomina") = True
            End If
        Catch
            If Sesion.UsuarioActualID = 1 Then
                ' The Catch does not look at the exception, so every kind of failure ends the same
                ' way.
                Sesion.Permisos("crudReglasNomina") = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for crudVariablesNomina. Failures are silent apart from the session grant for
    ''' user 1.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioVariablesNomina()
        ' The method writes crudVariablesNomina using the same register-then-grant order as the
        ' other methods.
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'crudVariablesNomina', 'CRUD de variables de nomina' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'crudVariablesNomina')"
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    ' A run that adds the row here also lets the grant insert below find it in the
                    ' same run, because both commands use this one connection in order.
                    comandoFormulario.ExecuteNonQuery()
                End Using

                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'crudVariablesNomina' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    ' The NOT EXISTS checks only usuario_id 1 for this form. Grants for other
                    ' users are neither read nor written.
                    comandoPermiso.ExecuteNonQuery()
                End Using


            End Using
            If Sesion.UsuarioActualID = 1 Then
                ' This is the only effect that depends on who is logged in; the SQL above is the
                ' same for every user.
                Sesion.Permisos("crudVariablesNomina") = True
            End If
        Catch
            If Sesion.UsuarioActualID = 1 Then
                ' User 1 reaches this flag on both the success path and the failure path.
                Sesion.Permisos("crudVariablesNomina") = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for preNomina. The key is case-sensitive as written: 'preNomina'.
    ''' </summary>
    Private Sub AsegurarPermisoFormularioPreNomina()
        ' The method registers preNomina and grants it to user 1, then sets the session flag.
        Try
            Using conexion As MySqlConnection = ObtenerConexion()
                conexion.Open()
                ' The description 'Prenomina' differs from the key 'preNomina' only in letter
                ' case. The grant lookup and the session flag use the key, not the description.
                Dim consultaFormularioInsert As String = "INSERT INTO formularios(nombre_formulario, descripcion) " &
                                                      "SELECT 'preNomina', 'Prenomina' " &
                                                      "WHERE NOT EXISTS (SELECT 1 FROM formularios WHERE nombre_formulario = 'preNomina')"
                Using comandoFormulario As New MySqlCommand(consultaFormularioInsert, conexion)
                    comandoFormulario.ExecuteNonQuery()
                End Using

                Dim consultaPermisoInsert As String = "INSERT INTO permisos(formulario_id, usuario_id, puede_abrir) " &
                                                      "SELECT f.id, 1, 1 FROM formularios f " &
                                                      "WHERE f.nombre_formulario = 'preNomina' " &
                                                      "AND NOT EXISTS ( " &
                                                      " SELECT 1 FROM permisos p  " &
                                                      " WHERE p.formulario_id = f.id AND p.usuario_id = 1)"
                Using comandoPermiso As New MySqlCommand(consultaPermisoInsert, conexion)
                    ' The grant is found through the key written by the insert above, so both
                    ' strings must be spelled the same way, including case.
                    comandoPermiso.ExecuteNonQuery()
                End Using


            End Using
            If Sesion.UsuarioActualID = 1 Then
                ' Uses the same mixed-case spelling as both SQL statements.
                Sesion.Permisos("preNomina") = True
            End If
        Catch
            If Sesion.UsuarioActualID = 1 Then
                ' Ends the failure path for this form with the same session state for user 1 as a
                ' successful run.
                Sesion.Permisos("preNomina") = True
            End If
        End Try
    End Sub

End Class
