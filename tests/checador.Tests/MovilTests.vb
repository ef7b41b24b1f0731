''' <summary>Checadas moviles que llegaron del VPS: revision del dia y auditoria contra las checadas.</summary>
<Collection("bd")>
Public Class MovilTests
    <Fact>
    Public Sub RevisionYAuditoriaDeChecadasMoviles()
        Dim periodo As Integer
        ' Creates a test employee through the loan tests' helper; the period comes back through
        ' the ByRef argument and is not used here.
        Dim emp = PrestamosTests.Empleado("MOV-1", periodo)
        Dim suc = BaseDePrueba.Ejecutar("SELECT id_sucursal FROM empleadosreal WHERE id=@p0", emp)
        Dim foto As Byte()
        ' An 8×8 PNG is enough to give each row real image bytes for the picture boxes.
        Using bmp As New Bitmap(8, 8), ms As New IO.MemoryStream()
            bmp.Save(ms, Imaging.ImageFormat.Png)
            foto = ms.ToArray()
        End Using
        ' Dos con selfie (una biometrica automatica y otra revisada) y una sin foto, que no se revisa.
        For Each m In {("a1", "2026-07-08 14:00", "COINCIDENCIA_ALTA", CObj(0.97), CObj(DBNull.Value), True), ("a2", "2026-07-08 15:00", "REVISION", CObj(0.61), CObj("ana"), True), ("a3", "2026-07-08 16:00", "SIN_FOTO", CObj(DBNull.Value), CObj(DBNull.Value), False)}
            BaseDePrueba.Ejecutar("INSERT INTO checadas (numero_checada, id_empleado, fecha_hora, id_sucursal_reloj, origen_registro, foto_evidencia_movil) VALUES (0, @p0, @p1, @p2, 'MOVIL', @p3)", emp, m.Item2, suc, foto)
            ' Each mobile row is linked to the punch inserted just before it through MAX(id), so
            ' the two inserts must stay in this order.
            BaseDePrueba.Ejecutar("INSERT INTO checadas_moviles (id_cliente, usuario_supervisor_id, id_sucursal, id_empleado_real, fecha_hora_utc, latitud, longitud, precision_metros, foto_evidencia, estado_validacion, puntaje_biometrico, validado_usuario, fecha_recepcion, id_checada) " &
                                  "VALUES (@p0, 1, @p1, @p2, @p3, 19.4326, -99.1332, 8, @p4, @p5, @p6, @p7, NOW(), (SELECT MAX(id) FROM checadas))", m.Item1, suc, emp, m.Item2, If(m.Item6, foto, Nothing), m.Item3, m.Item4, m.Item5)
        Next
        Dim r As New revisionChecadasMoviles()
        r.Show()
        ' Filtering by the employee's branch keeps rows from other tests out of the grid.
        Privado(Of ComboBox)(r, "cboFiltroSucursal").SelectedValue = suc
        Dim grid = Privado(Of DataGridView)(r, "grid")
        ' Only the two rows that have a selfie appear for review.
        Assert.Equal(2, grid.Rows.Count)
        ' Selecting a visible cell of row a1 is what loads the detail label, the map link and the
        ' photo.
        grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(f) CStr(DirectCast(f.DataBoundItem, DataRowView)("id_cliente")) = "a1").Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        Assert.Contains("Estado: COINCIDENCIA_ALTA", Privado(Of Label)(r, "lblDetalle").Text)
        Assert.True(Privado(Of LinkLabel)(r, "lnkUbicacion").Enabled)
        Assert.NotNull(Privado(Of PictureBox)(r, "fotoEvidencia").Image)
        r.Close()

        Dim a As New auditoriaChecadasMoviles()
        a.Show()
        Privado(Of DateTimePicker)(a, "dtpDesde").Value = New Date(2026, 7, 8) : Privado(Of DateTimePicker)(a, "dtpHasta").Value = New Date(2026, 7, 8)
        Pulsar(a, "btnBuscar")
        Dim auditoria = Privado(Of DataGridView)(a, "grid")
        ' The audit lists all three punches, latest first, each labelled with how it was
        ' validated.
        Assert.Equal({"○ Validado", "◐ Biométrico + revisión", "● Biométrico automático"}, Filas(auditoria, "metodo"))
        auditoria.CurrentCell = auditoria.Rows(1).Cells("metodo")
        ' Row 1 is a2: its score of 0.61 is shown as a percentage with one decimal, next to the
        ' reviewing user.
        Assert.Equal("61.0%|ana", Privado(Of Label)(a, "lblPuntajeVal").Text & "|" & Privado(Of Label)(a, "lblUsuarioVal").Text)
        Assert.NotNull(Privado(Of PictureBox)(a, "fotoPanel").Image)
        a.Close()
    End Sub

    <Fact>
    Public Sub RolMovilConLaPrimeraSucursalYSuEmpleado()
        ' The test expects this new branch to be the one selected when the form opens.
        BaseDePrueba.Ejecutar("INSERT INTO sucursales (nombre) VALUES ('0 Roles')")
        Dim suc = Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT MAX(id) FROM sucursales"))
        BaseDePrueba.Ejecutar("INSERT INTO empleadosreal (nombre, numero_empleado, id_sucursal, activo) VALUES ('Rol', '881', @p0, 1)", suc)
        Dim f As New rolesMoviles()
        f.Show()
        ' La primera sucursal queda elegida al abrir y ya trae sus empleados.
        Assert.Equal(suc, Privado(Of ComboBox)(f, "cmbSucursal").SelectedValue)
        ' Employees are listed as number, dash, name.
        Assert.Equal("881 - Rol", Privado(Of ComboBox)(f, "cmbEmpleado").Text)
        Privado(Of ComboBox)(f, "cmbUsuario").SelectedIndex = 0
        Privado(Of CheckBox)(f, "chkSupervisor").Checked = True
        Assert.Equal({"Rol móvil actualizado."}, Dialogos.Capturar(Sub() Pulsar(f, "btnGuardar")))
        ' Saving the role records the employee as a mobile supervisor of the selected branch.
        Assert.Equal(suc, Convert.ToInt32(BaseDePrueba.Ejecutar("SELECT ms.id_sucursal FROM movil_supervisores ms JOIN empleadosreal e ON e.id=ms.id_empleado_real WHERE e.numero_empleado='881'")))
        f.Close()
    End Sub
End Class
