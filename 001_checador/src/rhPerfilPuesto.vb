Imports MySql.Data.MySqlClient

''' <summary>
''' Perfil de un puesto (rh_puesto_perfil, uno por puesto) con sus habilidades, preguntas de
''' entrevista y documentos que se le piden al candidato.
''' </summary>
Public Class rhPerfilPuesto
    Inherits FormCatalogo

    ''' <summary>
    ''' Stays 0 when the parameterless constructor is used; OnLoad only preselects a puesto when
    ''' this is above 0.
    ''' </summary>
    Private ReadOnly idPuestoInicial As Integer
    ' tabla de enlace, columna, catalogo (id, texto)
    Private ReadOnly listas As New List(Of (Tabla As String, Columna As String, Lista As CheckedListBox, Sql As String)) From {
        ("rh_puesto_skill", "id_skill", New CheckedListBox(), "SELECT id, nombre FROM rh_skills WHERE activo=1 ORDER BY nombre"),
        ("rh_puesto_pregunta", "id_pregunta", New CheckedListBox(), "SELECT id, texto FROM rh_preguntas WHERE activo=1 ORDER BY orden, id"),
        ("rh_puesto_documento_requisito", "id_documento_tipo", New CheckedListBox(), "SELECT id, nombre FROM rh_documento_tipos WHERE activo=1 ORDER BY nombre")}

    ''' <summary>
    ''' Campo is first called for id_puesto, so Campos(0) is the puesto combo that OnLoad,
    ''' MostrarPuesto, Validar and DespuesDeGuardar all read by index.
    ''' </summary>
    Public Sub New()
        Text = "Perfil del puesto" : Tabla = "rh_puesto_perfil"
        Campo("id_puesto", "Puesto", "COMBO", Nothing, Nothing, "SELECT id, descripcion FROM puestos_empleado WHERE IFNULL(activo,1)=1 ORDER BY descripcion")
        Campo("mision", "Mision")
        Campo("funciones", "Funciones")
        Campo("escolaridad_min", "Escolaridad minima", "LISTA", "", modRhReclutamiento.Escolaridades)
        Campo("experiencia_meses", "Experiencia (meses)", "ENTERO", 0)
        Campo("edad_minima", "Edad minima", "ENTERO", 18)
        ' A 0 typed here is turned into NULL in DespuesDeGuardar, after the base save, so the
        ' stored "no limit" value is NULL rather than 0.
        Campo("edad_maxima", "Edad maxima (0 = sin limite)", "ENTERO", 0)
        Campo("riesgo", "Riesgo", "LISTA", "OFICINA", modRhReclutamiento.Riesgos)
        btnDesactivar.Visible = False
    End Sub

    ''' <summary>
    ''' Chains to New() first so the fields exist before the puesto to open is recorded.
    ''' </summary>
    Public Sub New(idPuesto As Integer)
        Me.New()
        idPuestoInicial = idPuesto
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' The three columns follow the order of listas, and the title array at the GroupBox is
        ' indexed by the same i; adding a list means changing the loop bound, ColumnCount and the
        ' titles together.
        Dim pnl As New TableLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 180, .ColumnCount = 3}
        For i = 0 To 2
            pnl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3F))
            Dim l = listas(i).Lista
            l.Dock = DockStyle.Fill : l.CheckOnClick = True
            Using cn = ObtenerConexion()
                cn.Open()
                ' AsegurarTabla is given each link table here, on every load, before MostrarPuesto
                ' reads it or DespuesDeGuardar writes it.
                modEstructuraTablas.AsegurarTabla(cn, listas(i).Tabla)
                Using da As New MySqlDataAdapter(listas(i).Sql, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    ' The display column is taken by position because the catalogs name it
                    ' differently (nombre or texto); every catalog query must return id first and
                    ' the text second.
                    l.DisplayMember = dt.Columns(1).ColumnName : l.ValueMember = "id" : l.DataSource = dt
                End Using
            End Using
            Dim g As New GroupBox() With {.Text = {"Habilidades", "Preguntas de entrevista", "Documentos requeridos"}(i), .Dock = DockStyle.Fill}
            g.Controls.Add(l)
            pnl.Controls.Add(g)
        Next
        Controls.Add(pnl)
        ' The lists are filled before the base load and before MostrarPuesto, which marks items by
        ' position and needs them present.
        MyBase.OnLoad(e)
        ' SelectionChangeCommitted fires only on a user choice, so Poner setting the combo inside
        ' MostrarPuesto does not call MostrarPuesto again.
        AddHandler DirectCast(Campos(0).Control, ComboBox).SelectionChangeCommitted, Sub() MostrarPuesto(CInt(DirectCast(Campos(0).Control, ComboBox).SelectedValue))
        If idPuestoInicial > 0 Then MostrarPuesto(idPuestoInicial)
    End Sub

    ''' <summary>Carga el perfil del puesto, o uno en blanco para ese puesto si no tiene.</summary>
    Friend Sub MostrarPuesto(idPuesto As Integer)
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("SELECT id FROM rh_puesto_perfil WHERE id_puesto=@p", cn)
                cmd.Parameters.AddWithValue("@p", idPuesto)
                Dim id = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when the puesto has no profile; the form is then
                ' cleared so saving creates a new row.
                If id Is Nothing Then Limpiar() Else Mostrar(Convert.ToInt32(id))
            End Using
            ' Runs after Limpiar or Mostrar so the puesto stays selected even when the form was
            ' just cleared.
            Poner(Campos(0), idPuesto)
            For Each enlace In listas
                Dim marcados As New HashSet(Of Integer)
                ' Table and column names come from the fixed listas entries; only the puesto id is
                ' a parameter.
                Using cmd As New MySqlCommand("SELECT " & enlace.Columna & " FROM " & enlace.Tabla & " WHERE id_puesto=@p", cn)
                    cmd.Parameters.AddWithValue("@p", idPuesto)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read() : marcados.Add(rd.GetInt32(0)) : End While
                    End Using
                End Using
                ' Every item is set, not only the marked ones, so checks left from the previous
                ' puesto are cleared; with stored ids {3, 7} only the items whose id is 3 or 7 end
                ' up checked.
                For i = 0 To enlace.Lista.Items.Count - 1
                    enlace.Lista.SetItemChecked(i, marcados.Contains(CInt(DirectCast(enlace.Lista.Items(i), DataRowView)("id"))))
                Next
            Next
        End Using
    End Sub

    Protected Overrides Function Validar() As String
        ' An empty string lets the save go on; any other text is the message shown instead.
        Return If(IsDBNull(Leer(Campos(0))), "Elige el puesto.", "")
    End Function

    Protected Overrides Sub DespuesDeGuardar(cn As MySqlConnection, id As Integer)
        ' The links are keyed by the puesto in the combo, not by the saved profile id.
        Dim idPuesto = Leer(Campos(0))
        ' NULLIF maps 0 to NULL and leaves other ages as they are, e.g. 45 stays 45.
        Using cmd As New MySqlCommand("UPDATE rh_puesto_perfil SET edad_maxima=NULLIF(edad_maxima,0), updated_at=NOW() WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
        For Each enlace In listas
            ' Each link set is replaced whole: delete, then insert the checked items; with nothing
            ' checked the puesto ends with no rows in that table.
            Using cmd As New MySqlCommand("DELETE FROM " & enlace.Tabla & " WHERE id_puesto=@p", cn)
                cmd.Parameters.AddWithValue("@p", idPuesto)
                cmd.ExecuteNonQuery()
            End Using
            ' Items are DataRowView because each list is bound to a DataTable.
            For Each item As DataRowView In enlace.Lista.CheckedItems
                Using cmd As New MySqlCommand("INSERT INTO " & enlace.Tabla & " (id_puesto, " & enlace.Columna & ") VALUES (@p, @v)", cn)
                    cmd.Parameters.AddWithValue("@p", idPuesto)
                    cmd.Parameters.AddWithValue("@v", item("id"))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Next
    End Sub
End Class
