''' <summary>Catalogo de checadores (relojes): direccion, puerto, serie, sucursal y tipo.</summary>
Public Class altaChecadores
    Inherits FormCatalogo

    ''' <summary>
    ''' These two buttons are added to the inherited pnlBotones in the constructor and wired to
    ''' BuscarEnRed and LeerSerie.
    ''' </summary>
    Private ReadOnly btnBuscarRed As New Button() With {.Text = "Buscar en la red...", .Width = 150}
    Private ReadOnly btnLeerSerial As New Button() With {.Text = "Leer serie", .Width = 110}

    Public Sub New()
        Text = "Catalogo de checadores" : Tabla = "relojes" : OrdenLista = "nombre"
        Campo("nombre", "Nombre")
        Campo("ip", "Direccion IP")
        ' For ENTERO fields the fourth argument is the starting value, so a new checador begins
        ' with port 4370 and machine number 1.
        Campo("puerto", "Puerto", "ENTERO", 4370)
        Campo("machine_number", "Numero de maquina", "ENTERO", 1)
        Campo("serial", "Serie")
        Campo("id_sucursal", "Sucursal", "COMBO", Nothing, Nothing, "SELECT id, nombre FROM sucursales WHERE IFNULL(activo,1)=1 ORDER BY nombre")
        Campo("tipo_checador", "Tipo", "LISTA", "RED", {"RED", "ADMS", "CELULAR"})
        Campo("usa_adms", "Envia por ADMS (nube)", "SINO", 0)
        Campo("activo", "Activo", "SINO", 1)
        pnlBotones.Controls.AddRange({btnBuscarRed, btnLeerSerial})
        AddHandler btnBuscarRed.Click, AddressOf BuscarEnRed
        AddHandler btnLeerSerial.Click, AddressOf LeerSerie
    End Sub

    ''' <summary>
    ''' Finds a field by its column name. First throws if no Campo call registered that column, so
    ''' every string passed here must match a constructor column exactly.
    ''' </summary>
    Private Function C(columna As String) As CampoCatalogo
        Return Campos.First(Function(x) x.Columna = columna)
    End Function

    Private Sub BuscarEnRed(sender As Object, e As EventArgs)
        Using f As New buscarChecadoresRed()
            ' Address fields are written only when the dialog returns OK with a non-empty IP. Port
            ' and serial are then copied exactly as the dialog returned them.
            If f.ShowDialog(Me) = DialogResult.OK AndAlso f.NuevoIp <> "" Then
                Poner(C("ip"), f.NuevoIp)
                Poner(C("puerto"), f.NuevoPuerto)
                Poner(C("serial"), f.NuevoSerial)
            End If
            ' HuboCambios is checked outside the OK branch, so the list also reloads after a
            ' cancelled search that reported changes.
            If f.HuboCambios Then CargarLista()
        End Using
    End Sub

    Private Sub LeerSerie(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor
        Dim serie = modBuscarChecadoresRed.LeerSerial(Leer(C("ip")).ToString(), CInt(Leer(C("puerto"))), CInt(Leer(C("machine_number"))))
        Cursor = Cursors.Default
        ' An empty string from LeerSerial counts as no answer and leaves the serial field as it
        ' was.
        If serie = "" Then
            MessageBox.Show("El checador no contesto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            Poner(C("serial"), serie)
        End If
    End Sub
End Class
