' Links time-clock employee records (empleadosch) to real employee records (empleadosreal), either
' one at a time or in bulk. On load the grid is set up, the real-employee combo is filled, and all
' active clock employees are listed. Selecting a row copies its cells into the detail labels and
' preselects the linked real employee in the combo. The field idEmpleadoChSeleccionado carries the
' chosen clock id from selection to the manual link button. Both manual and automatic linking call
' modHomologacionAutomatica on one open connection, then reload the grid and combo so colors and
' choices show the new links.
Imports MySql.Data.MySqlClient

Public Class homologarEmpleados
    ''' <summary>
    ''' Clock employee id shown in the detail area; 0 means nothing is selected, and Button4 refuses
    ''' to link in that case.
    ''' </summary>
    Private idEmpleadoChSeleccionado As Integer = 0

    Private Sub homologarEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            AsignarNombresControles()
            ConfigurarGrid()
            CargarEmpleadosReal()
            CargarGrid(False)
            ' LimpiarDetalle runs last so the form opens with an empty detail area, even if
            ' filling the grid selected a row.
            LimpiarDetalle()
        Catch ex As Exception
            MessageBox.Show("Error al iniciar: " & ex.Message)
        End Try
    End Sub

    Private Sub ConfigurarGrid()
        Try
            DataGridView1.AutoGenerateColumns = False
            DataGridView1.AllowUserToAddRows = False
            DataGridView1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            DataGridView1.MultiSelect = False
            DataGridView1.ReadOnly = True

            ' Columns are added only once, so a repeated call never duplicates them. Other methods
            ' read cells by position (0 = id_ch ... 6 = id_real), so this order must stay.
            If DataGridView1.Columns.Count = 0 Then
                DataGridView1.Columns.Add("id_ch", "ID CH")
                DataGridView1.Columns.Add("numero_checada", "Número")
                DataGridView1.Columns.Add("nombre_ch", "Nombre reloj")
                DataGridView1.Columns.Add("sucursal", "Sucursal")
                DataGridView1.Columns.Add("reloj", "Reloj")
                DataGridView1.Columns.Add("nombre_real", "Empleado real")
                DataGridView1.Columns.Add("id_real", "ID Real")
            End If

            ' id_real is hidden but still read as Cells(6) by selection, painting and the
            ' automatic pass.
            DataGridView1.Columns("id_real").Visible = False
        Catch
        End Try
    End Sub

    Private Sub CargarGrid(soloPendientes As Boolean, Optional busqueda As String = "")
        ' The grid is cleared before the Try, so a failed query leaves it empty rather than
        ' showing stale rows.
        DataGridView1.Rows.Clear()

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()

                ' Unlinked rows get 0 in id_real and orden_homologado, so sorting by
                ' orden_homologado puts pending rows first and linked ones after, grouped by real
                ' id. With no matching er row, CONCAT yields NULL and the outer IFNULL turns
                ' nombre_real into ''. Later fragments start with AND and end with a space, so
                ' they can be appended in any combination.
                Dim sql As String =
                    "SELECT e.id, e.numero_checada, e.nombre, " &
                    "IFNULL(s.nombre,'') AS sucursal, " &
                    "IFNULL(r.nombre,'') AS reloj, " &
                    "IFNULL(e.id_empleado_real,0) AS id_real, " &
                    "IFNULL(TRIM(CONCAT(er.nombre,' ',IFNULL(er.apellido,''))), '') AS nombre_real, " &
                    "IFNULL(e.id_empleado_real,0) AS orden_homologado " &
                    "FROM empleadosch e " &
                    "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                    "LEFT JOIN relojes r ON r.id = e.id_reloj_origen " &
                    "LEFT JOIN empleadosreal er ON er.id = e.id_empleado_real " &
                    "WHERE e.activo = 1 " & Sesion.FiltroSucursalSql("e.id_sucursal")

                If soloPendientes Then
                    sql &= "AND IFNULL(e.id_empleado_real,0) = 0 "
                End If

                If Not String.IsNullOrWhiteSpace(busqueda) Then
                    ' numero_checada is cast to text so partial numbers match: a search for 12
                    ' finds 1203. The single @txt parameter serves both LIKE tests.
                    sql &= "AND (e.nombre LIKE @txt OR CAST(e.numero_checada AS CHAR) LIKE @txt) "
                End If

                sql &= "ORDER BY orden_homologado, e.nombre, e.numero_checada"

                Using cmd As New MySqlCommand(sql, cn)
                    If Not String.IsNullOrWhiteSpace(busqueda) Then
                        ' Wrapping in % makes a substring match: "ana" becomes "%ana%".
                        cmd.Parameters.AddWithValue("@txt", "%" & busqueda.Trim() & "%")
                    End If

                    Using dr As MySqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            DataGridView1.Rows.Add(
                                dr("id"),
                                dr("numero_checada"),
                                dr("nombre"),
                                dr("sucursal"),
                                dr("reloj"),
                                dr("nombre_real"),
                                dr("id_real")
                            )
                        End While
                    End Using
                End Using
            End Using

            ' Colors are applied only after every row is loaded, because PintarGrid walks the
            ' whole grid.
            PintarGrid()
        Catch ex As Exception
            MessageBox.Show("Error al cargar empleados del checador: " & ex.Message)
        End Try
    End Sub

    Private Sub CargarEmpleadosReal()
        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()

                Dim dt As New DataTable
                ' Display text is name, surname and, when numero_empleado is not empty, " | No:
                ' 17"-style suffix; TRIM removes the trailing space left when apellido is NULL and
                ' no number follows.
                Dim sql As String =
                    "SELECT id, " &
                    "TRIM(CONCAT(nombre, ' ', IFNULL(apellido, ''), " &
                    "CASE WHEN IFNULL(numero_empleado,'') <> '' THEN CONCAT(' | No: ', numero_empleado) ELSE '' END)) AS n " &
                    "FROM empleadosreal " &
                    "WHERE activo = 1 " &
                    "ORDER BY nombre, apellido"

                Dim da As New MySqlDataAdapter(sql, cn)
                da.Fill(dt)

                ComboBox1.DataSource = dt
                ComboBox1.DisplayMember = "n"
                ComboBox1.ValueMember = "id"
                ' Binding the DataSource selects the first item, so the index is reset to show no
                ' real employee chosen.
                ComboBox1.SelectedIndex = -1
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al cargar empleados reales: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' CellClick is still needed beside SelectionChanged: clicking the row that is already selected
    ''' raises no selection change, for example after LimpiarDetalle reset the id while the row
    ''' stayed highlighted.
    ''' </summary>
    Private Sub DataGridView1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellClick
        If e.RowIndex >= 0 Then
            CargarFilaSeleccionada(e.RowIndex)
        End If
    End Sub

    Private Sub DataGridView1_SelectionChanged(sender As Object, e As EventArgs) Handles DataGridView1.SelectionChanged
        If DataGridView1.SelectedRows.Count > 0 Then
            CargarFilaSeleccionada(DataGridView1.SelectedRows(0).Index)
        End If
    End Sub

    Private Sub CargarFilaSeleccionada(indice As Integer)
        Try
            ' Out-of-range indexes are ignored; any other failure is silently swallowed by the
            ' empty Catch.
            If indice < 0 OrElse indice >= DataGridView1.Rows.Count Then Exit Sub

            Dim row As DataGridViewRow = DataGridView1.Rows(indice)

            idEmpleadoChSeleccionado = Convert.ToInt32(row.Cells(0).Value)

            Label2.Text = (If(row.Cells(1).Value, "")).ToString() ' número
            Label3.Text = (If(row.Cells(2).Value, "")).ToString() ' nombre reloj
            Label4.Text = (If(row.Cells(3).Value, "")).ToString() ' sucursal
            Label5.Text = (If(row.Cells(4).Value, "")).ToString() ' reloj

            Dim idReal As Integer = 0
            ' The hidden id_real cell is parsed with TryParse, so an empty or non-numeric value
            ' leaves idReal at 0 and the row is treated as unlinked.
            Integer.TryParse((If(row.Cells(6).Value, "0")).ToString(), idReal)

            If idReal > 0 Then
                ' Matched against the combo's ValueMember (empleadosreal.id).
                ComboBox1.SelectedValue = idReal
            Else
                ComboBox1.SelectedIndex = -1
            End If

        Catch
        End Try
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        If idEmpleadoChSeleccionado <= 0 Then
            MessageBox.Show("Selecciona un empleado del grid.")
            Exit Sub
        End If

        ' Both checks are needed: a bound combo can have an index with no value, and -1 means the
        ' user picked nothing.
        If ComboBox1.SelectedIndex < 0 OrElse ComboBox1.SelectedValue Is Nothing Then
            MessageBox.Show("Selecciona un empleado real para homologar.")
            Exit Sub
        End If

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()

                Dim idReal As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
                modHomologacionAutomatica.Homologar(idEmpleadoChSeleccionado, idReal, cn)
            End Using

            MessageBox.Show("Empleado homologado correctamente.")
            ' The grid is reloaded without the search text, so any active filter is dropped after
            ' linking.
            CargarGrid(False)
            CargarEmpleadosReal()
            LimpiarDetalle()

        Catch ex As Exception
            MessageBox.Show("Error al homologar manualmente: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Automatic linking works only on the rows currently in the grid, so a search or the
    ''' Pendientes filter limits which records are processed.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If DataGridView1.Rows.Count = 0 Then
            MessageBox.Show("No hay registros para analizar.")
            Exit Sub
        End If

        Dim total As Integer = 0
        Dim nuevosReales As Integer = 0
        Dim vinculados As Integer = 0

        Try
            Using cn As MySqlConnection = ObtenerConexion()
                cn.Open()

                For Each row As DataGridViewRow In DataGridView1.Rows
                    If row.IsNewRow Then Continue For

                    Dim idRealActual As String = (If(row.Cells(6).Value, "0")).ToString()

                    ' Only unlinked rows are counted in total and processed; rows that already
                    ' have a real id are skipped.
                    If idRealActual = "0" OrElse idRealActual = "" Then
                        total += 1

                        Dim idCh As Integer = Convert.ToInt32(row.Cells(0).Value)
                        Dim numeroChecada As String = (If(row.Cells(1).Value, "")).ToString().Trim()
                        Dim nombreCh As String = (If(row.Cells(2).Value, "")).ToString().Trim()

                        Dim creado As Boolean = False
                        ' creado is reset to False for each row and read after the call as the
                        ' flag that a new real employee was created; a return value above 0 counts
                        ' as a successful link.
                        Dim idRealHomologado As Integer = modHomologacionAutomatica.EjecutarAuto(idCh, nombreCh, numeroChecada, cn, creado)

                        If idRealHomologado > 0 Then
                            vinculados += 1
                        End If

                        If creado Then
                            nuevosReales += 1
                        End If
                    End If
                Next
            End Using

            ' Analizados can exceed Vinculados when EjecutarAuto returns 0 for some rows.
            MessageBox.Show("Proceso terminado." & vbCrLf &
                            "Analizados: " & total & vbCrLf &
                            "Vinculados: " & vinculados & vbCrLf &
                            "Nuevos en empleadosreal: " & nuevosReales)

            CargarGrid(False)
            CargarEmpleadosReal()
            LimpiarDetalle()

        Catch ex As Exception
            MessageBox.Show("Error en homologación automática: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Linked rows are painted light blue and pending rows misty rose, using the same "0"/"" test
    ''' as the automatic pass.
    ''' </summary>
    Private Sub PintarGrid()
        For Each row As DataGridViewRow In DataGridView1.Rows
            If row.IsNewRow Then Continue For

            Dim idReal As String = (If(row.Cells(6).Value, "0")).ToString()

            If idReal <> "0" AndAlso idReal <> "" Then
                row.DefaultCellStyle.BackColor = Color.LightBlue
            Else
                row.DefaultCellStyle.BackColor = Color.MistyRose
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resetting the id to 0 makes Button4 refuse to link until a new row is selected.
    ''' </summary>
    Private Sub LimpiarDetalle()
        idEmpleadoChSeleccionado = 0
        Label2.Text = ""
        Label3.Text = ""
        Label4.Text = ""
        Label5.Text = ""
        ComboBox1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Captions are set in code at load time, overriding any designer text.
    ''' </summary>
    Private Sub AsignarNombresControles()
        Me.Text = "Homologación de empleados"
        Label1.Text = "Buscar"
        Label2.Text = ""
        Label3.Text = ""
        Label4.Text = ""
        Label5.Text = ""
        Label6.Text = "Empleado real"
        Button1.Text = "Buscar"
        Button2.Text = "Pendientes"
        Button3.Text = "Auto"
        Button4.Text = "Homologar"
    End Sub

    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Stops Enter from reaching the text box once the search has been handled here.
            e.SuppressKeyPress = True

            ' A blank search reloads every active record instead of filtering by an empty pattern.
            If String.IsNullOrWhiteSpace(TextBox1.Text) Then
                CargarGrid(False)
            Else
                CargarGrid(False, TextBox1.Text.Trim())
            End If
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If String.IsNullOrWhiteSpace(TextBox1.Text) Then
            CargarGrid(False)
        Else
            CargarGrid(False, TextBox1.Text.Trim())
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Pendientes ignores the search box and shows only unlinked records.
        CargarGrid(True)
    End Sub

End Class
