Imports MySql.Data.MySqlClient

''' <summary>Una columna editable de un catalogo (ver FormCatalogo).</summary>
Public Class CampoCatalogo
    ''' <summary>
    ''' The column name, wrapped in backticks in every generated statement and used by name to read
    ''' the reader field in Mostrar.
    ''' </summary>
    Public Columna As String
    Public Etiqueta As String
    ''' <summary>TEXTO, ENTERO, DECIMAL, SINO, FECHA, HORA, LISTA (Opciones) o COMBO (SqlCombo: id, nombre).</summary>
    Public Tipo As String = "TEXTO"
    ''' <summary>
    ''' Items for LISTA. For COMBO, SqlCombo's first column is the value and the second the display
    ''' text.
    ''' </summary>
    Public Opciones As String()
    Public SqlCombo As String
    ''' <summary>
    ''' The value Limpiar puts in the editor. With Nothing, FECHA gets today and other types get
    ''' their empty value.
    ''' </summary>
    Public PorOmision As Object
    ''' <summary>
    ''' Created by CrearEditor in OnLoad and Nothing before that, so Poner, Leer and Guardar need
    ''' the form loaded.
    ''' </summary>
    Public Control As Control
End Class

''' <summary>
''' Pantalla de catalogo armada en codigo: arriba los campos, abajo la lista de la tabla.
''' Nuevo / Guardar (INSERT o UPDATE con parametros) / Desactivar (activo = 0). Abierta como
''' alta rapida (ShowDialog), al guardar deja IdGuardado y se cierra con OK.
''' </summary>
Public Class FormCatalogo
    Inherits Form
    Implements IFormAltaRapida

    ''' <summary>
    ''' Set by a subclass before load. The table needs an id column, and an activo column for
    ''' Desactivar.
    ''' </summary>
    Protected Tabla As String
    Protected Friend ReadOnly Campos As New List(Of CampoCatalogo)
    ''' <summary>
    ''' OrdenLista and FiltroLista are pasted as raw SQL text into the list query.
    ''' </summary>
    Protected OrdenLista As String = "id DESC"
    Protected FiltroLista As String = "1=1"
    ''' <summary>
    ''' 0 means a new record: Guardar INSERTs when 0 and UPDATEs otherwise. Mostrar and a successful
    ''' insert set it.
    ''' </summary>
    Protected idActual As Integer
    ''' <summary>
    ''' Set only after a successful Guardar and stays 0 if nothing was saved, which is what
    ''' IdGuardado reports to the caller of a quick-add dialog.
    ''' </summary>
    Private idUltimoGuardado As Integer
    Protected ReadOnly dgvLista As New DataGridView()
    Protected ReadOnly pnlCampos As New TableLayoutPanel()
    Protected ReadOnly pnlBotones As New FlowLayoutPanel()
    Protected ReadOnly btnNuevo As New Button() With {.Text = "Nuevo", .Width = 110}
    Protected Friend ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 110}
    Protected ReadOnly btnDesactivar As New Button() With {.Text = "Desactivar", .Width = 110}

    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return idUltimoGuardado
        End Get
    End Property

    ''' <summary>
    ''' Declaration order sets grid column order and layout. With 4 panel columns, each field takes
    ''' a label and an editor, so two fields fit per row.
    ''' </summary>
    Protected Function Campo(columna As String, etiqueta As String, Optional tipo As String = "TEXTO",
                             Optional porOmision As Object = Nothing, Optional opciones As String() = Nothing,
                             Optional sqlCombo As String = Nothing) As CampoCatalogo
        Dim c As New CampoCatalogo With {.Columna = columna, .Etiqueta = etiqueta, .Tipo = tipo,
                                         .PorOmision = porOmision, .Opciones = opciones, .SqlCombo = sqlCombo}
        Campos.Add(c)
        Return c
    End Function

    ''' <summary>
    ''' Editors are created before CargarLista and Limpiar, which need them. The Fill grid is added
    ''' before the Top panels so it takes the space left below them, with pnlCampos (added last) on
    ''' top.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        Me.ClientSize = New Size(980, 640)
        Me.StartPosition = FormStartPosition.CenterScreen
        pnlCampos.Dock = DockStyle.Top : pnlCampos.AutoSize = True : pnlCampos.ColumnCount = 4
        pnlCampos.Padding = New Padding(10)
        For Each c In Campos
            c.Control = CrearEditor(c)
            pnlCampos.Controls.Add(New Label() With {.Text = c.Etiqueta, .AutoSize = True, .Anchor = AnchorStyles.Left})
            pnlCampos.Controls.Add(c.Control)
        Next
        pnlBotones.Dock = DockStyle.Top : pnlBotones.AutoSize = True : pnlBotones.Padding = New Padding(10, 0, 10, 6)
        pnlBotones.Controls.AddRange({btnNuevo, btnGuardar, btnDesactivar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() GuardarConAviso()
        AddHandler btnDesactivar.Click, Sub() Desactivar()
        dgvLista.Dock = DockStyle.Fill : dgvLista.ReadOnly = True : dgvLista.AllowUserToAddRows = False
        dgvLista.SelectionMode = DataGridViewSelectionMode.FullRowSelect : dgvLista.MultiSelect = False
        dgvLista.RowHeadersVisible = False
        ' A header click (RowIndex -1) is ignored. The "id" cell always exists because CargarLista
        ' selects id first.
        AddHandler dgvLista.CellClick, Sub(s, ev) If ev.RowIndex >= 0 Then Mostrar(Convert.ToInt32(dgvLista.Rows(ev.RowIndex).Cells("id").Value))
        Controls.Add(dgvLista) : Controls.Add(pnlBotones) : Controls.Add(pnlCampos)
        CargarLista()
        Limpiar()
        TemaVisual.AplicarTema(Me)
        ActivarSeleccionTextoAlEntrar(Me)
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Numbers span ±99,999,999 with 0 or 2 decimals. The FECHA checkbox allows an empty (NULL)
    ''' date. COMBO rows are loaded once here, with the adapter opening and closing its own
    ''' connection.
    ''' </summary>
    Private Function CrearEditor(c As CampoCatalogo) As Control
        Select Case c.Tipo
            Case "ENTERO", "DECIMAL"
                Return New NumericUpDown() With {.Maximum = 99999999, .Minimum = -99999999, .Width = 140,
                                                 .DecimalPlaces = If(c.Tipo = "DECIMAL", 2, 0)}
            Case "SINO"
                Return New CheckBox() With {.AutoSize = True}
            Case "FECHA"
                Return New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Width = 140}
            Case "HORA"
                Return New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm", .ShowUpDown = True, .Width = 90}
            Case "LISTA"
                Dim cbo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
                cbo.Items.AddRange(c.Opciones)
                Return cbo
            Case "COMBO"
                Dim cbo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
                Using cn = ObtenerConexion(), da As New MySqlDataAdapter(c.SqlCombo, cn)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    cbo.DisplayMember = dt.Columns(1).ColumnName : cbo.ValueMember = dt.Columns(0).ColumnName
                    cbo.DataSource = dt
                End Using
                Return cbo
            Case Else
                Return New TextBox() With {.Width = 260}
        End Select
    End Function

    Protected Friend Sub Poner(c As CampoCatalogo, v As Object)
        ' NULL or Nothing gives the empty state: 0, unchecked, unchecked date, 00:00, no selection
        ' or "". SINO is checked only for a value that converts to 1. HORA accepts a TimeSpan or
        ' parsable text and places it on today's date.
        Dim nulo = v Is Nothing OrElse IsDBNull(v)
        Select Case c.Tipo
            Case "ENTERO", "DECIMAL" : DirectCast(c.Control, NumericUpDown).Value = If(nulo, 0D, Convert.ToDecimal(v))
            Case "SINO" : DirectCast(c.Control, CheckBox).Checked = Not nulo AndAlso Convert.ToInt32(v) = 1
            Case "FECHA"
                Dim d = DirectCast(c.Control, DateTimePicker)
                d.Checked = Not nulo
                If Not nulo Then d.Value = Convert.ToDateTime(v)
            Case "HORA" : DirectCast(c.Control, DateTimePicker).Value = Date.Today.Add(If(nulo, TimeSpan.Zero, If(TypeOf v Is TimeSpan, DirectCast(v, TimeSpan), TimeSpan.Parse(v.ToString()))))
            Case "LISTA" : DirectCast(c.Control, ComboBox).SelectedItem = If(nulo, Nothing, v.ToString())
            Case "COMBO"
                Dim cbo = DirectCast(c.Control, ComboBox)
                If nulo Then cbo.SelectedIndex = -1 Else cbo.SelectedValue = v
            Case Else : c.Control.Text = If(nulo, "", v.ToString())
        End Select
    End Sub

    Protected Friend Function Leer(c As CampoCatalogo) As Object
        ' The inverse of Poner. An unchecked FECHA, or a LISTA or COMBO with no selection, gives
        ' DBNull. HORA is returned as "HH:mm:00" text, and free text is trimmed.
        Select Case c.Tipo
            Case "ENTERO" : Return CInt(DirectCast(c.Control, NumericUpDown).Value)
            Case "DECIMAL" : Return DirectCast(c.Control, NumericUpDown).Value
            Case "SINO" : Return If(DirectCast(c.Control, CheckBox).Checked, 1, 0)
            Case "FECHA"
                Dim d = DirectCast(c.Control, DateTimePicker)
                Return If(d.Checked, CObj(d.Value.Date), DBNull.Value)
            Case "HORA" : Return DirectCast(c.Control, DateTimePicker).Value.ToString("HH:mm:00")
            Case "LISTA" : Return If(DirectCast(c.Control, ComboBox).SelectedItem, CObj(DBNull.Value))
            Case "COMBO"
                Dim cbo = DirectCast(c.Control, ComboBox)
                Return If(cbo.SelectedIndex < 0 OrElse cbo.SelectedValue Is Nothing, DBNull.Value, cbo.SelectedValue)
            Case Else : Return c.Control.Text.Trim()
        End Select
    End Function

    Protected Sub CargarLista()
        Using cn = ObtenerConexion()
            cn.Open()
            modEstructuraTablas.AsegurarTabla(cn, Tabla)
            ' Builds SELECT id, `col1`, `col2`… FROM `tabla` WHERE filter ORDER BY order, after
            ' ensuring the table exists.
            Using da As New MySqlDataAdapter("SELECT id, " & String.Join(", ", Campos.Select(Function(c) "`" & c.Columna & "`")) & " FROM `" & Tabla & "` WHERE " & FiltroLista & " ORDER BY " & OrdenLista, cn)
                Dim dt As New DataTable()
                da.Fill(dt)
                dgvLista.DataSource = dt
            End Using
        End Using
    End Sub

    Protected Overridable Sub Limpiar()
        ' Resetting idActual makes the next Guardar an INSERT.
        idActual = 0
        For Each c In Campos
            Poner(c, If(c.PorOmision, If(c.Tipo = "FECHA", CObj(Date.Today), Nothing)))
        Next
    End Sub

    Protected Friend Overridable Sub Mostrar(id As Integer)
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("SELECT * FROM `" & Tabla & "` WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using rd = cmd.ExecuteReader()
                    ' An id that no longer exists returns early, leaving idActual and the editors
                    ' as they were.
                    If Not rd.Read() Then Return
                    idActual = id
                    For Each c In Campos
                        Poner(c, rd(c.Columna))
                    Next
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>Mensaje si los datos no se pueden guardar; "" si estan bien.</summary>
    Protected Overridable Function Validar() As String
        ' By default only the first TEXTO field is required. Subclasses override this to add
        ' rules.
        Dim primero = Campos.FirstOrDefault(Function(c) c.Tipo = "TEXTO")
        If primero IsNot Nothing AndAlso primero.Control.Text.Trim() = "" Then Return "Captura " & primero.Etiqueta & "."
        Return ""
    End Function

    ''' <summary>
    ''' Runs after the INSERT or UPDATE with the same open connection and the final id. An exception
    ''' here reaches the caller even though the row is already written.
    ''' </summary>
    Protected Overridable Sub DespuesDeGuardar(cn As MySqlConnection, id As Integer)
    End Sub

    ''' <summary>Guarda lo capturado (alta o cambio) y devuelve el id; lanza si no es valido.</summary>
    Friend Function Guardar() As Integer
        Dim err = Validar()
        If err <> "" Then Throw New InvalidOperationException(err)
        Using cn = ObtenerConexion()
            cn.Open()
            ' En un alta y en un cambio, lo que se deja vacio toma el valor por omision de la columna.
            Dim valores = Campos.Select(Function(c) (c.Columna, Valor:=Leer(c))).Where(Function(v) idActual > 0 OrElse Not IsDBNull(v.Valor)).ToList()
            Dim sql = If(idActual = 0,
                "INSERT INTO `" & Tabla & "` (" & String.Join(",", valores.Select(Function(v) "`" & v.Columna & "`")) & ") VALUES (" & String.Join(",", valores.Select(Function(v, i) "@p" & i)) & ")",
                "UPDATE `" & Tabla & "` SET " & String.Join(",", valores.Select(Function(v, i) "`" & v.Columna & "`=" & If(IsDBNull(v.Valor), "DEFAULT", "@p" & i))) & " WHERE id=@id")
            Using cmd As New MySqlCommand(sql, cn)
                For i = 0 To valores.Count - 1
                    ' Indexes come from the filtered list, so each @p name matches the placeholder
                    ' generated for it above.
                    cmd.Parameters.AddWithValue("@p" & i, valores(i).Valor)
                Next
                ' @id is also added for INSERT, where the statement does not use it.
                cmd.Parameters.AddWithValue("@id", idActual)
                cmd.ExecuteNonQuery()
                ' The new AUTO_INCREMENT id becomes the current record, so a second Guardar
                ' updates it instead of inserting again.
                If idActual = 0 Then idActual = CInt(cmd.LastInsertedId)
            End Using
            DespuesDeGuardar(cn, idActual)
        End Using
        idUltimoGuardado = idActual
        Return idActual
    End Function

    Private Sub GuardarConAviso()
        Try
            Guardar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' As a modal quick-add, setting DialogResult closes the form with OK and skips reloading
        ' the list.
        If Me.Modal Then
            DialogResult = DialogResult.OK
            Return
        End If
        CargarLista()
        MessageBox.Show("Guardado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Protected Overridable Sub Desactivar()
        ' This is a soft delete, and does nothing while no record is loaded. Whether the row stays
        ' in the reloaded list depends on FiltroLista.
        If idActual = 0 Then Return
        If MessageBox.Show("¿Desactivar el registro seleccionado?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New MySqlCommand("UPDATE `" & Tabla & "` SET activo=0 WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", idActual)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        CargarLista()
        Limpiar()
    End Sub
End Class
