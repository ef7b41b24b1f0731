' Scans one or more networks for time clocks that answer and matches them against the network
' clocks in the relojes table. A search click expands the typed networks into addresses, loads the
' registered clocks and builds the port list. It then runs the asynchronous port scan, reads each
' responder's serial one at a time, classifies the results and paints them in the grid. The grid's
' link column either writes a registered clock's new IP to the database or closes the form with
' OK, leaving the found address in the Nuevo properties for the caller. The cancellation source
' and the buscando flag are shared by the button, the closing handler and the search, so the same
' button also stops a search in progress.
Imports System.Threading
Imports MySql.Data.MySqlClient

''' <summary>
''' Pantalla para encontrar los checadores que estan prendidos y andan en alguna red.
'''
''' Revisa en cada direccion de las redes indicadas el puerto de fabrica y los
''' puertos de los checadores ya registrados, le pregunta su serie a lo que
''' contesta y lo compara con los checadores dados de alta.
'''
''' Marca los que ya son conocidos, los que cambiaron de IP (se les puede
''' actualizar) y los que no estan dados de alta, que se pueden agregar o
''' asignar a uno de los registrados que no contestan.
''' </summary>
Public Partial Class buscarChecadoresRed
    Inherits Form

    ''' <summary>
    ''' A new source is created for each search. The Detener click and form closing cancel it, and
    ''' the search checks it between steps.
    ''' </summary>
    Private cts As CancellationTokenSource
    ''' <summary>
    ''' True only while btnBuscar_Click is running a search. It turns the next click of the same
    ''' button into a cancel request instead of a second search.
    ''' </summary>
    Private buscando As Boolean = False

    ' Lo ultimo que se encontro y clasifico.
    Private hallazgos As New List(Of modBuscarChecadoresRed.Hallazgo)()

    ' HuboCambios sale True si se actualizo la IP de algun checador; los datos
    ' Nuevo* son los del checador que se eligio agregar.
    Public Property HuboCambios As Boolean
    ''' <summary>
    ''' These are read by the caller only after the form closes with DialogResult.OK through
    ''' AgregarNuevo; otherwise they keep these defaults.
    ''' </summary>
    Public Property NuevoIp As String = ""
    ''' <summary>
    ''' Defaults to the same factory port that every scan always tries first.
    ''' </summary>
    Public Property NuevoPuerto As Integer = 4370
    Public Property NuevoSerial As String = ""

    Public Sub New()
        Me.Text = "Buscar checadores en la red"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(760, 440)
        Me.MinimumSize = New Size(640, 360)
        Me.ShowInTaskbar = False

        Dim lblRed As New Label() With {.Text = "Redes a revisar", .AutoSize = True, .Location = New Point(12, 17)}
        txtRedes.Location = New Point(110, 13)
        txtRedes.Size = New Size(520, 21)
        txtRedes.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        btnBuscar.Text = "Buscar"
        btnBuscar.Location = New Point(640, 11)
        btnBuscar.Size = New Size(108, 26)
        btnBuscar.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        barra.Location = New Point(12, 46)
        barra.Size = New Size(736, 8)
        barra.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        lblEstado.AutoSize = False
        lblEstado.Location = New Point(12, 58)
        lblEstado.Size = New Size(736, 18)
        lblEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblEstado.Text = "Revisa el puerto " & 4370.ToString() & " de cada direccion de la red y le pregunta su serie a lo que contesta."

        grid.Location = New Point(12, 82)
        grid.Size = New Size(736, 346)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.ReadOnly = True
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.BackgroundColor = SystemColors.Window
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ip", .HeaderText = "IP", .FillWeight = 22})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "serial", .HeaderText = "Serial", .FillWeight = 26})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "estado", .HeaderText = "Que es", .FillWeight = 62})
        ' An empty value in this column means the row has no action; the click handler depends on
        ' that to ignore the row.
        grid.Columns.Add(New DataGridViewLinkColumn() With {.Name = "accion", .HeaderText = "", .FillWeight = 26})
        ' Set once the column is in the grid: Mono's setter walks the grid's rows.
        DirectCast(grid.Columns("accion"), DataGridViewLinkColumn).TrackVisitedState = False

        Me.Controls.AddRange(New Control() {lblRed, txtRedes, btnBuscar, barra, lblEstado, grid})

        AddHandler btnBuscar.Click, AddressOf btnBuscar_Click
        AddHandler grid.CellContentClick, AddressOf grid_CellContentClick
        AddHandler Me.Load, AddressOf Me_Load
        AddHandler Me.FormClosing, AddressOf Me_FormClosing
        ' Enter runs the same handler, so while a search is going on it stops it rather than
        ' starting another.
        Me.AcceptButton = btnBuscar
    End Sub

    Private Sub Me_Load(sender As Object, e As EventArgs)
        ' Prefills the networks box with the local networks. The joined text goes to ExpandirRedes
        ' unchanged when the user searches.
        txtRedes.Text = String.Join(", ", modBuscarChecadoresRed.RedesLocales())
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' Si el usuario cierra el formulario mientras busca, se detiene.
        If cts IsNot Nothing Then cts.Cancel()
    End Sub

    Private Async Sub btnBuscar_Click(sender As Object, e As EventArgs)
        ' The first search is still awaiting inside this same Async Sub. This click only cancels
        ' it; that run then shows the partial results and resets the button in its Finally.
        If buscando Then
            If cts IsNot Nothing Then cts.Cancel()
            Return
        End If

        Dim problema As String = ""
        Dim direcciones As List(Of String) = modBuscarChecadoresRed.ExpandirRedes(txtRedes.Text, problema)
        ' A Nothing result means the text could not be expanded, and problema holds the reason to
        ' show. No search state has been touched yet.
        If direcciones Is Nothing Then
            lblEstado.Text = problema
            lblEstado.ForeColor = Color.Firebrick
            Return
        End If

        ' Los puertos donde se va a tocar: el de fabrica y los que ya tienen
        ' registrados los dados de alta.
        Dim ticketRegistrados As List(Of modBuscarChecadoresRed.RelojRegistrado)
        Try
            ' Loaded before the scan because both the port list and the later classification need
            ' it. A database error stops here with the message in red.
            ticketRegistrados = CargarRegistrados()
        Catch ex As Exception
            lblEstado.Text = "No se pudo leer los checadores registrados: " & ex.Message
            lblEstado.ForeColor = Color.Firebrick
            Return
        End Try

        ' Example: if clocks are registered on ports 4370, 5005 and 0, the list is {4370, 5005}. A
        ' port of 0 comes from a NULL puerto in CargarRegistrados and is skipped, and repeats are
        ' added only once.
        Dim puertos As New List(Of Integer) From {4370}
        For Each token In ticketRegistrados
            If token.Puerto > 0 AndAlso Not puertos.Contains(token.Puerto) Then puertos.Add(token.Puerto)
        Next

        buscando = True
        btnBuscar.Text = "Detener"
        cts = New CancellationTokenSource()

        grid.Rows.Clear()
        lblEstado.ForeColor = SystemColors.ControlText
        barra.Value = 0
        ' One progress step per address and port pair. For example, 254 addresses with 2 ports
        ' gives 508 steps.
        barra.Maximum = direcciones.Count * puertos.Count

        Try
            lblEstado.Text = "Revisando " & direcciones.Count.ToString() & " direcciones..."
            Dim avance As New Progress(Of Integer)(
                Sub(n)
                    ' The guard keeps a report above Maximum from being assigned, since
                    ' ProgressBar.Value rejects values out of range. The Progress instance is
                    ' created on the UI thread, so this runs there.
                    If n <= barra.Maximum Then barra.Value = n
                End Sub)
            Dim abiertos = Await modBuscarChecadoresRed.BuscarPuertosAbiertos(
                direcciones, puertos, avance, cts.Token)

            ' Con las direcciones que contestaron, se pregunta su serie.
            Dim encontrados = New List(Of modBuscarChecadoresRed.Hallazgo)()
            Dim contador As Integer = 0
            ' Each item pairs an IP (Key) with the port that answered (Value). Serials are read
            ' synchronously on the UI thread, one address at a time.
            For Each hallazgo In abiertos
                If cts.IsCancellationRequested Then Exit For
                contador += 1
                lblEstado.Text = "Identificando " & hallazgo.Key & " (" & contador.ToString() & " de " & abiertos.Count.ToString() & ")..."
                ' Lets the status text repaint and lets a Detener click be handled during the
                ' blocking reads. The cancel it sets is checked at the top of the next pass.
                Application.DoEvents()
                encontrados.Add(New modBuscarChecadoresRed.Hallazgo() With {
                    .Ip = hallazgo.Key,
                    .Puerto = hallazgo.Value,
                    .Serial = modBuscarChecadoresRed.LeerSerial(hallazgo.Key, hallazgo.Value, 1)
                })
            Next

            ' Classification also runs after a cancel, so whatever was identified before the stop
            ' is still shown.
            hallazgos = modBuscarChecadoresRed.ClasificarHallazgos(encontrados, ticketRegistrados)
            Pintar()

            If cts.IsCancellationRequested Then
                lblEstado.Text = "Detenido. Se muestra lo encontrado hasta ahi: " & hallazgos.Count.ToString() & "."
            ElseIf hallazgos.Count = 0 Then
                lblEstado.Text = "Ningun checador contesto en " & direcciones.Count.ToString() & " direcciones. Revisa que el reloj este encendido y que la red escrita sea la suya."
                lblEstado.ForeColor = Color.DarkOrange
            Else
                lblEstado.Text = "Encontrados: " & hallazgos.Count.ToString() & " en " & direcciones.Count.ToString() & " direcciones revisadas."
            End If
        Catch ex As Exception
            lblEstado.Text = "Error al buscar: " & ex.Message
            lblEstado.ForeColor = Color.Firebrick
        Finally
            ' Runs after success, cancel or error alike, so the button always goes back to
            ' starting a new search.
            buscando = False
            btnBuscar.Text = "Buscar"
            barra.Value = 0
        End Try
    End Sub

    ''' <summary>
    ''' Each row's Tag holds its Hallazgo so the click handler can act on it. YaRegistrado and
    ''' IpDeOtroEquipo rows get no action text and so cannot be clicked.
    ''' </summary>
    Private Sub Pintar()
        grid.Rows.Clear()

        For Each hallazgo In hallazgos
            Dim estado As String = ""
            Dim accion As String = ""

            Select Case hallazgo.Estado
                Case modBuscarChecadoresRed.EstadoHallazgo.YaRegistrado
                    estado = "Ya registrado: " & hallazgo.Registrado.Nombre
                Case modBuscarChecadoresRed.EstadoHallazgo.CambioDeIp
                    estado = "Es " & hallazgo.Registrado.Nombre & ", que estaba en " & hallazgo.Registrado.Ip
                    accion = "Actualizar IP"
                Case modBuscarChecadoresRed.EstadoHallazgo.IpDeOtroEquipo
                    estado = "Esa IP es de " & hallazgo.Registrado.Nombre & ", pero con otro serial"
                Case modBuscarChecadoresRed.EstadoHallazgo.Nuevo
                    estado = If(hallazgo.Candidatos.Count > 0,
                                "No registrado: puede ser uno de los que no contestan",
                                "No registrado")
                    ' Candidates are registered clocks that did not answer, so a new address can
                    ' be given to one of them instead of adding a new clock.
                    accion = If(hallazgo.Candidatos.Count > 0, "Asignar...", "Agregar")
            End Select

            Dim fila As Integer = grid.Rows.Add(hallazgo.Ip, If(String.IsNullOrWhiteSpace(hallazgo.Serial), "(no se pudo leer)", hallazgo.Serial), estado, accion)
            grid.Rows(fila).Tag = hallazgo
        Next
    End Sub

    Private Sub grid_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A row index of -1 is the header row; clicks outside the action column are ignored.
        If e.RowIndex < 0 OrElse grid.Columns(e.ColumnIndex).Name <> "accion" Then Return

        Dim hallazgo = TryCast(grid.Rows(e.RowIndex).Tag, modBuscarChecadoresRed.Hallazgo)
        ' Also skips rows that AplicarIp already finished, since it clears both the action text
        ' and the Tag.
        If hallazgo Is Nothing OrElse String.IsNullOrEmpty(Convert.ToString(grid.Rows(e.RowIndex).Cells("accion").Value)) Then Return

        Select Case hallazgo.Estado
            Case modBuscarChecadoresRed.EstadoHallazgo.CambioDeIp
                AplicarIp(hallazgo, hallazgo.Registrado, e.RowIndex)
            Case modBuscarChecadoresRed.EstadoHallazgo.Nuevo
                ' The menu is rebuilt on each click, so its items and their handlers belong only
                ' to the row clicked last.
                menuCandidatos.Items.Clear()
                AddHandler menuCandidatos.Items.Add("Agregar como checador nuevo").Click, Sub() AgregarNuevo(hallazgo)
                If hallazgo.Candidatos.Count > 0 Then
                    menuCandidatos.Items.Add(New ToolStripSeparator())
                    For Each token In hallazgo.Candidatos
                        ' Copied into its own local so each menu item's lambda keeps its own
                        ' candidate. The row index is captured as well, for AplicarIp to update
                        ' that row.
                        Dim candidato = token
                        AddHandler menuCandidatos.Items.Add("Es " & candidato.Nombre & " (estaba en " & candidato.Ip & ")").Click, Sub() AplicarIp(hallazgo, candidato, e.RowIndex)
                    Next
                End If
                ' Opens the menu just below the clicked cell, in grid coordinates.
                Dim rect = grid.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False)
                menuCandidatos.Show(grid, New Point(rect.Left, rect.Bottom))
        End Select
    End Sub

    Private Sub AgregarNuevo(h As modBuscarChecadoresRed.Hallazgo)
        NuevoIp = h.Ip
        NuevoPuerto = h.Puerto
        ' A serial that could not be read is passed on as an empty string rather than Nothing.
        NuevoSerial = If(h.Serial, "")
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>Cambia la IP de un checador ya registrado por la nueva que le toco.</summary>
    Private Sub AplicarIp(h As modBuscarChecadoresRed.Hallazgo, r As modBuscarChecadoresRed.RelojRegistrado, fila As Integer)
        Try
            ' Works for both the IP-change case and a candidate assignment. In both, r is the
            ' registered clock whose row is rewritten with the found address.
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                ' Antes de moverlo, revisa que esa IP no este registrada en
                ' otro checador.
                Using dup As New MySqlCommand("SELECT nombre FROM relojes WHERE ip=@ip AND id<>@id LIMIT 1", cn)
                    dup.Parameters.AddWithValue("@ip", h.Ip)
                    dup.Parameters.AddWithValue("@id", r.Id)
                    Dim otro = dup.ExecuteScalar()
                    If otro IsNot Nothing AndAlso otro IsNot DBNull.Value Then
                        MessageBox.Show("La IP " & h.Ip & " ya esta registrada en otro checador (" & Convert.ToString(otro) & ")." &
                                        Environment.NewLine & "Corrigelo primero en Alta de Checadores para no dejar dos con la misma IP.",
                                        "Buscar en la red", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                End Using
                ' An empty serial keeps the stored one through the CASE, so a failed serial read
                ' never blanks the column.
                Using cmd As New MySqlCommand("UPDATE relojes SET ip=@ip, puerto=@p, serial=CASE WHEN @s='' THEN serial ELSE @s END WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@ip", h.Ip)
                    cmd.Parameters.AddWithValue("@p", h.Puerto)
                    cmd.Parameters.AddWithValue("@s", If(h.Serial, ""))
                    cmd.Parameters.AddWithValue("@id", r.Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Set only after the update succeeds. On an error the message box is shown and the
            ' grid row stays clickable for another try.
            HuboCambios = True
            grid.Rows(fila).Cells("estado").Value = "Listo: " & r.Nombre & " ahora esta en " & h.Ip
            grid.Rows(fila).Cells("accion").Value = ""
            grid.Rows(fila).Tag = Nothing
        Catch ex As Exception
            MessageBox.Show("No se pudo actualizar la IP: " & ex.Message, "Buscar en la red", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Los relojes red que ya estan dados de alta, para identificar lo que contesta.</summary>
    Private Function CargarRegistrados() As List(Of modBuscarChecadoresRed.RelojRegistrado)
        Dim lista As New List(Of modBuscarChecadoresRed.RelojRegistrado)()
        Using cn As MySqlConnection = variables.ObtenerConexion()
            cn.Open()
            ' Only network clocks that do not use ADMS are loaded. A NULL usa_adms counts as 0 and
            ' a NULL tipo_checador counts as RED.
            Using cmd As New MySqlCommand("SELECT id, nombre, ip, puerto, serial FROM relojes WHERE IFNULL(usa_adms,0)=0 AND IFNULL(tipo_checador,'RED')='RED' ORDER BY nombre", cn)
                Using dr As MySqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New modBuscarChecadoresRed.RelojRegistrado() With {
                            .Id = Convert.ToInt32(dr("id")),
                            .Nombre = Convert.ToString(dr("nombre")),
                            .Ip = Convert.ToString(dr("ip")),
                            .Puerto = If(IsDBNull(dr("puerto")), 0, Convert.ToInt32(dr("puerto"))),
                            .Serial = If(IsDBNull(dr("serial")), "", Convert.ToString(dr("serial")))})
                    End While
                End Using
            End Using
        End Using
        ' Exceptions are not caught here; btnBuscar_Click reports them in the status label.
        Return lista
    End Function
End Class
