''' <summary>
''' Lists customer reports joined with their customer's details in a grid, filtered by the status
''' picked in ComboBox1, and hands a double-clicked report on to modReportesn. Load and the combo's
''' change handler run the same join through the data, conexion, comando and adapter objects. Each
''' run resets data first, so Tables(0) holds the latest result. A double-click stores the report id
''' in idquejasn before opening modReportesn and closing this form.
''' </summary>
Public Class RepQuejasn

    Private Sub ReporteQuejasn_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' MdiParent is set by whoever shows the list, before Show: set here, Mono runs Load twice
        ' and paints a disposed form.
        ' Setting the index raises SelectedIndexChanged, which already loads the "Activos" list
        ' before the query below runs.
        ComboBox1.SelectedIndex = 1
        With DataGridView1
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
        End With

        ' Reset drops the tables from the previous query, so the grid shows only this query's rows
        ' and not rows merged with the earlier list.
        data.Reset()
        Try
            conexion.Open()
            comando.Connection = conexion
            adapter.SelectCommand = comando
            ' The filter is the combo index minus one, so index 1 matches status '0' and index 2
            ' matches status '1'.
            comando.CommandText = "SELECT reportesn.status, clientesn.nombre,reportesn.fecha_alta,clientesn.telefono,reportesn.detalle,clientesn.celular,clientesn.ciudad, reportesn.idreporte,reportesn.fecha_termino FROM clientesn,reportesn where  reportesn.idcliente = clientesn.idcliente and status ='" & ComboBox1.SelectedIndex - 1 & "'order by fecha_alta asc"
            comando.ExecuteNonQuery()
            comando.CommandTimeout = 0
            adapter.Fill(data)
            conexion.Close()
            DataGridView1.DataSource = data.Tables(0)

        Catch ex As Exception
            MsgBox("Ups, un error")
        Finally
            conexion.Close()
        End Try

    End Sub

    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick
    End Sub

    Private Sub DataGridView1_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellDoubleClick
        cerrar = 0
        ' Column 7 is reportesn.idreporte, the eighth field of the SELECT counting from 0, so
        ' reordering the query's columns changes which value is read.
        idquejasn = DataGridView1.Item(7, DataGridView1.CurrentRow.Index).Value()

        modReportesn.MdiParent = MDIParent1
        modReportesn.Show()
        Me.Close()
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged

        data.Reset()
        Try
            conexion.Open()
            comando.Connection = conexion
            adapter.SelectCommand = comando
            ' Index 0 drops the status filter and lists every report; any other index filters on
            ' status = index - 1.
            If ComboBox1.SelectedIndex = 0 Then
                comando.CommandText = "SELECT reportesn.status, clientesn.nombre,reportesn.fecha_alta,clientesn.telefono,reportesn.detalle,clientesn.celular,clientesn.ciudad, reportesn.idreporte,reportesn.fecha_termino FROM clientesn,reportesn where  reportesn.idcliente = clientesn.idcliente order by fecha_alta asc"

            Else
                comando.CommandText = "SELECT reportesn.status, clientesn.nombre,reportesn.fecha_alta,clientesn.telefono,reportesn.detalle,clientesn.celular,clientesn.ciudad, reportesn.idreporte,reportesn.fecha_termino FROM clientesn,reportesn where  reportesn.idcliente = clientesn.idcliente and status ='" & ComboBox1.SelectedIndex - 1 & "'order by fecha_alta asc"
            End If

            comando.ExecuteNonQuery()
            comando.CommandTimeout = 0
            adapter.Fill(data)
            conexion.Close()
            DataGridView1.DataSource = data.Tables(0)

        Catch ex As Exception
            MsgBox("Ups, un error")
        Finally
            ' Closing again covers an exception raised before the close inside Try.
            conexion.Close()
        End Try

    End Sub
End Class
