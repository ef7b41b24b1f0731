' Generates monthly charges. For the 4th of the current month, it first checks whether pagos
' already holds charges for that date. If not, it loads active clients into the shared data set,
' sets any zero amount to 300 and inserts one charge per client, reporting each outcome in a
' message box. Ad hoc queries go through funcionConsulta instead, which reuses the shared
' connection, command and adapter objects and fills consulta.
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

Module modelo
    Private numClientes As Integer
    Private cuota As Double
    Private cliente As Integer
    Private periodo As Integer
    Private fecha As Date

    Public Sub GenerarCuentas()
        Try
            ' Calcular la fecha del 4 del mes actual
            Dim hoy As DateTime = DateTime.Today
            ' Whatever the day, the charge date is the 4th of this month, so every run within one
            ' month uses the same key for the duplicate check and for the inserts.
            Dim fecha5 As New DateTime(hoy.Year, hoy.Month, 4)
            Dim fecha5Str As String = fecha5.ToString("yyyy-MM-dd")

            ' Reset drops any earlier tables so that Tables(0) below is the result of the client
            ' query.
            data.Reset()

            ' Verificar si ya se generaron los pagos del 4 del mes
            Dim queryVerificar As String = "SELECT 1 FROM pagos WHERE fecha_cargo = @fecha LIMIT 1"

            Using conn7 As MySqlConnection = ObtenerConexion()
                conn7.Open()

                Using cmdVerificar As New MySqlCommand(queryVerificar, conn7)
                    cmdVerificar.Parameters.AddWithValue("@fecha", fecha5Str)

                    Using reader As MySqlDataReader = cmdVerificar.ExecuteReader()
                        ' Any row with this date means the month was already generated, so the
                        ' method stops before loading clients and nothing is inserted twice.
                        If reader.HasRows Then
                            ' Ya existen pagos para esta fecha
                            Dim siguienteMes As DateTime = fecha5.AddMonths(1)
                            MessageBox.Show($"Ya se han generado los pagos correspondientes al mes: {siguienteMes.ToString("MMMM yyyy")}",
                                      "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Exit Sub
                        End If
                    End Using
                End Using
            End Using

            ' Obtener clientes activos
            Dim consultaClientes As String = "SELECT id, cantidad FROM cliente WHERE estatus = 1"

            Using conn8 As MySqlConnection = ObtenerConexion()
                conn8.Open()
                Using comando8 As New MySqlCommand(consultaClientes, conn8)
                    Using adapter9 As New MySqlDataAdapter(comando8)
                        adapter9.Fill(data)
                    End Using
                End Using
            End Using

            If data.Tables(0).Rows.Count = 0 Then
                MessageBox.Show("No hay clientes activos para generar.", "Información",
                              MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' PASO 1: Actualizar cantidad a 300 donde sea 0
            Dim clientesActualizados As Integer = 0

            Using conn9 As MySqlConnection = ObtenerConexion()
                conn9.Open()

                For Each fila As DataRow In data.Tables(0).Rows
                    ' A null cantidad makes Convert throw, which lands in the outer Catch and ends
                    ' the run before any charge is inserted.
                    If Convert.ToDecimal(fila("cantidad")) = 0 Then
                        Dim clienteId As Integer = Convert.ToInt32(fila("id"))
                        Dim updateQuery As String = "UPDATE cliente SET cantidad = 300 WHERE id = @id"

                        Using cmdUpdate As New MySqlCommand(updateQuery, conn9)
                            cmdUpdate.Parameters.AddWithValue("@id", clienteId)
                            cmdUpdate.ExecuteNonQuery()
                        End Using

                        ' Patching the in-memory row makes step 2 charge the new value without
                        ' re-querying, so a client stored with 0 gets a charge of 300.
                        fila("cantidad") = 300
                        clientesActualizados += 1
                    End If
                Next
            End Using

            ' PASO 2: Generar pagos para todos los clientes activos
            Dim pagosCreados As Integer = 0

            Using conn10 As MySqlConnection = ObtenerConexion()
                conn10.Open()

                ' Each active client gets one insert, so on success pagosCreados equals the row
                ' count. If an insert fails midway, the earlier inserts stay and a later run stops
                ' at the duplicate check.
                For Each fila As DataRow In data.Tables(0).Rows
                    Dim clienteId As Integer = Convert.ToInt32(fila("id"))
                    Dim cantidadCuenta As Decimal = Convert.ToDecimal(fila("cantidad"))

                    Dim insertQuery As String = "INSERT INTO pagos (cliente_id, fecha_cargo, cantidad) " & "VALUES (@clienteId, @fecha, @cuota)"

                    Using cmdInsert As New MySqlCommand(insertQuery, conn10)
                        cmdInsert.Parameters.AddWithValue("@clienteId", clienteId)
                        cmdInsert.Parameters.AddWithValue("@fecha", fecha5Str)
                        cmdInsert.Parameters.AddWithValue("@cuota", cantidadCuenta)
                        cmdInsert.ExecuteNonQuery()
                    End Using

                    pagosCreados += 1
                Next
            End Using

            MessageBox.Show($"Cuentas generadas exitosamente para la fecha {fecha5Str}.{vbCrLf}" &
                      $"Pagos creados: {pagosCreados}{vbCrLf}" &
                      $"Clientes actualizados con cantidad = 300: {clientesActualizados}",
                      "Éxito", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' Any exception from connecting, querying or converting ends here, and the user sees
            ' only ex.Message.
            MessageBox.Show($"Error en el proceso: {ex.Message}", "Error",
                      MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs sql on the shared conexion, comando and adapter, so calls must not overlap. conexion
    ''' must be closed on entry because it is opened here.
    ''' </summary>
    Public Sub funcionConsulta(sql As String)
            conexion.Open()
            Try
                comando.Connection = conexion
                adapter.SelectCommand = comando
                comando.CommandText = sql
                ' A timeout of 0 lets the query run without a time limit.
                comando.CommandTimeout = 0
                adapter.Fill(consulta)
            Finally
                ' Closing in Finally leaves conexion closed even when Fill throws, which the next
                ' call's Open requires.
                conexion.Close()
            End Try
        End Sub
End Module
