Imports Adm = SistemaAdministrativo

''' <summary>002_SistemaAdministrativo: lista de quejas por estado y cambio de un reporte.</summary>
<Collection("bd")>
Public Class QuejasTests
    <Fact>
    Public Sub ListaPorEstadoYReporteGuardado()
        Dim mdi = Adm.My.MyProject.Forms.MDIParent1
        Dim mm = Dialogos.Capturar(Sub() mdi.Show())
        Assert.True(mm.Count = 0, String.Join("|", mm))      ' asegura clientesn/reportesn y abre la lista
        Dim idCliente = BaseDePrueba.Ejecutar("INSERT INTO clientesn (nombre, telefono, ciudad) VALUES ('Ana Ruiz','555','Leon'); SELECT LAST_INSERT_ID()")
        For Each st In {0, 1, 1, 2}
            BaseDePrueba.Ejecutar("INSERT INTO reportesn (idcliente, status, detalle) VALUES (@p0, @p1, 'Falla')", idCliente, st)
        Next
        Dim lista = Adm.My.MyProject.Forms.RepQuejasn
        Dim m = Dialogos.Capturar(Sub() lista.ComboBox1.SelectedIndex = 2)       ' En proceso
        Assert.True(m.Count = 0, String.Join("|", m))
        Dim filas = lista.DataGridView1.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToList()
        Assert.Equal(2, filas.Count)
        Assert.All(filas, Sub(r) Assert.Equal("1", r.Cells(0).Value.ToString()))

        ' Doble clic en la queja: se abre con su cliente (una sola carga) dentro de la ventana principal.
        Dim elegida = filas(0).Cells(7).Value.ToString()
        Llamar(lista, "DataGridView1_CellDoubleClick", lista.DataGridView1, New DataGridViewCellEventArgs(1, filas(0).Index))
        Application.DoEvents()
        Assert.Equal(elegida, variables.idquejasn.ToString())
        Dim rep = Adm.My.MyProject.Forms.modReportesn
        Assert.Same(mdi, rep.MdiParent)
        Assert.StartsWith("Ana Ruiz   Tel. 555", rep.lblCliente.Text)
        Assert.Equal({"Activo", "En proceso", "Terminado"}, rep.cboStatus.Items.Cast(Of String)().ToArray())
        Assert.Equal(1, rep.cboStatus.SelectedIndex)
        rep.cboStatus.SelectedIndex = 2
        rep.txtDetalle.Text = "Resuelto en sitio"
        rep.Guardar()
        Application.DoEvents()
        Assert.Equal("2|Resuelto en sitio|1", BaseDePrueba.Ejecutar("SELECT CONCAT(status,'|',detalle,'|',fecha_termino IS NOT NULL) FROM reportesn WHERE idreporte=@p0", variables.idquejasn))
        ' De vuelta en la lista, con su filtro.
        Assert.Same(mdi, Adm.My.MyProject.Forms.RepQuejasn.MdiParent)
        mdi.Close()
    End Sub
End Class
