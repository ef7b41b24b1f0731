' Maintains the periodos table from one form: it lists the rows, inserts new ones and updates the
' one selected. On load, PrepararFormulario builds every control in code and CargarGrid fills the
' grid. Clicking a row copies it into the editors, stores its id in idSeleccionado and switches
' the buttons from insert to update. Nuevo switches them back. A successful insert stores the new
' key in idUltimoGuardado, which IdGuardado exposes to callers through IFormAltaRapida. Each
' database action opens its own connection from ObtenerConexion and reports the outcome through
' MostrarMensaje.
Imports System.Drawing
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

Public Class crudPeriodos
    Inherits Form
    Implements IFormAltaRapida

    ''' <summary>
    ''' Zero means no grid row is loaded into the editors, and btnActualizar_Click refuses to run
    ''' while it is zero.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Stays 0 until an insert succeeds. Each later insert overwrites it, and Nuevo does not clear
    ''' it.
    ''' </summary>
    Private idUltimoGuardado As Integer = 0

    Private txtDescripcion As New TextBox()
    Private numDias As New NumericUpDown()
    Private chkActivo As New CheckBox()

    Private WithEvents btnNuevo As New Button()
    Private WithEvents btnGuardar As New Button()
    Private WithEvents btnActualizar As New Button()
    Private WithEvents dgv As New DataGridView()
    Private lblMensaje As New Label()

    ' ====================================================================
    '  RETORNO PARA GUARDADO RÁPIDO (interfaz IFormAltaRapida)
    ' ====================================================================
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            ' Gives the key of the most recent successful insert on this form, or 0 if none has
            ' happened.
            Return idUltimoGuardado
        End Get
    End Property

    Private Sub crudPeriodos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The controls must be created and added before CargarGrid binds data to dgv and hides its
        ' id column.
        PrepararFormulario()
        CargarGrid()
    End Sub

    Private Sub PrepararFormulario()
        Me.Text = "Tipos de período de pago"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(640, 480)
        Me.MinimumSize = New Size(640, 480)
        Me.AutoScroll = True
        Me.AutoScrollMinSize = New Size(640, 480)

        Dim lblDesc As New Label() With {
            .Text = "Descripción",
            .AutoSize = True,
            .Location = New Point(24, 24)
        }
        txtDescripcion.Location = New Point(140, 21)
        txtDescripcion.Size = New Size(220, 23)

        Dim lblDias As New Label() With {
            .Text = "Días del período",
            .AutoSize = True,
            .Location = New Point(24, 60)
        }
        numDias.Location = New Point(140, 57)
        numDias.Size = New Size(80, 23)
        ' These limits also bind the selection handler, because assigning a Días value outside
        ' 1..365 to numDias raises an exception.
        numDias.Minimum = 1
        numDias.Maximum = 365
        numDias.Value = 7

        chkActivo.Text = "Activo"
        chkActivo.Location = New Point(140, 93)
        chkActivo.Checked = True

        btnNuevo.Text = "Nuevo"
        btnNuevo.Location = New Point(24, 130)
        btnNuevo.Size = New Size(90, 30)

        btnGuardar.Text = "Guardar"
        btnGuardar.Location = New Point(122, 130)
        btnGuardar.Size = New Size(90, 30)
        btnGuardar.BackColor = Color.FromArgb(10, 113, 85)
        btnGuardar.ForeColor = Color.White
        btnGuardar.FlatStyle = FlatStyle.Flat

        btnActualizar.Text = "Actualizar"
        btnActualizar.Location = New Point(220, 130)
        btnActualizar.Size = New Size(90, 30)
        btnActualizar.Enabled = False

        lblMensaje.AutoSize = True
        lblMensaje.Location = New Point(24, 170)
        lblMensaje.ForeColor = Color.FromArgb(10, 113, 85)

        dgv.Location = New Point(24, 195)
        dgv.Size = New Size(592, 250)
        ' Anchoring on all four sides lets the grid stretch as the form is resized, while the
        ' editors above keep fixed positions.
        dgv.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.AllowUserToAddRows = False
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        Me.Controls.AddRange(New Control() {
            lblDesc, txtDescripcion,
            lblDias, numDias,
            chkActivo,
            btnNuevo, btnGuardar, btnActualizar,
            lblMensaje,
            dgv
        })
    End Sub

    Private Sub CargarGrid()
        Try
            Using con = ObtenerConexion()
                con.Open()
                Using da As New MySqlDataAdapter(
                    "SELECT id, descripcion AS Descripción, dias AS Días, " &
                    "IF(IFNULL(estatus,1)=1,'Sí','No') AS Activo " &
                    "FROM periodos ORDER BY dias", con)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    dgv.DataSource = dt
                    ' The id column stays in the data so that a selected row can supply its key,
                    ' but it is hidden from the user.
                    If dgv.Columns.Contains("id") Then dgv.Columns("id").Visible = False
                End Using
            End Using
        Catch ex As Exception
            ' Load errors appear in the label instead of propagating, which leaves the grid with
            ' whatever it showed before.
            MostrarMensaje("Error al cargar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs) Handles btnNuevo.Click
        ' Puts the form back in insert mode with the defaults that PrepararFormulario sets.
        idSeleccionado = 0
        txtDescripcion.Clear()
        numDias.Value = 7
        chkActivo.Checked = True
        btnGuardar.Enabled = True
        btnActualizar.Enabled = False
        lblMensaje.Text = ""
        txtDescripcion.Focus()
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        ' Only a blank description is rejected here. The stored text is trimmed, so "  Semanal "
        ' is saved as "Semanal".
        If String.IsNullOrWhiteSpace(txtDescripcion.Text) Then
            MostrarMensaje("Escribe una descripción.", False)
            Return
        End If

        Try
            Using con = ObtenerConexion()
                con.Open()
                Using cmd As New MySqlCommand(
                    "INSERT INTO periodos(descripcion,dias,estatus) VALUES(@desc,@dias,@est)", con)
                    cmd.Parameters.AddWithValue("@desc", txtDescripcion.Text.Trim())
                    ' NumericUpDown.Value is a Decimal. The 1..365 range guarantees a whole number
                    ' that fits in Int32.
                    cmd.Parameters.AddWithValue("@dias", Convert.ToInt32(numDias.Value))
                    ' Stores 1 or 0, which matches the IFNULL(estatus,1)=1 test in the grid query.
                    cmd.Parameters.AddWithValue("@est", If(chkActivo.Checked, 1, 0))
                    cmd.ExecuteNonQuery()
                    ' LastInsertedId returns the key generated by this INSERT on this connection,
                    ' narrowed from Long to Integer.
                    idUltimoGuardado = CInt(cmd.LastInsertedId)   ' <- guardado rápido
                End Using
            End Using
            MostrarMensaje("Período guardado.", True)
            CargarGrid()
            ' The reset runs after the reload, so the form ends in insert mode even if rebinding
            ' the grid selected a row. The handler ignores its arguments, so passing Nothing is
            ' harmless.
            btnNuevo_Click(Nothing, Nothing)
        Catch ex As Exception
            MostrarMensaje("Error al guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        ' Returns without any message, unlike the insert path, when no row is selected or the
        ' description is blank.
        If idSeleccionado = 0 OrElse String.IsNullOrWhiteSpace(txtDescripcion.Text) Then Return
        Try
            Using con = ObtenerConexion()
                con.Open()
                Using cmd As New MySqlCommand(
                    "UPDATE periodos SET descripcion=@desc, dias=@dias, " &
                    "estatus=@est WHERE id=@id", con)
                    cmd.Parameters.AddWithValue("@desc", txtDescripcion.Text.Trim())
                    cmd.Parameters.AddWithValue("@dias", Convert.ToInt32(numDias.Value))
                    cmd.Parameters.AddWithValue("@est", If(chkActivo.Checked, 1, 0))
                    cmd.Parameters.AddWithValue("@id", idSeleccionado)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            MostrarMensaje("Período actualizado.", True)
            ' Reloading can change the selected row, which makes dgv_SelectionChanged refill the
            ' editors from that row.
            CargarGrid()
        Catch ex As Exception
            MostrarMensaje("Error al actualizar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        ' Skips the event when nothing is selected, which can happen while the grid is being
        ' rebound or is empty.
        If dgv.SelectedRows.Count = 0 Then Return
        Dim row = dgv.SelectedRows(0)
        idSeleccionado = Convert.ToInt32(row.Cells("id").Value)
        txtDescripcion.Text = If(row.Cells("Descripción").Value?.ToString(), "")
        numDias.Value = Convert.ToDecimal(row.Cells("Días").Value)
        ' The grid shows Activo as 'Sí' or 'No', so comparing with "Sí" recovers the checkbox
        ' state.
        chkActivo.Checked = (row.Cells("Activo").Value?.ToString() = "Sí")
        btnActualizar.Enabled = True
        btnGuardar.Enabled = False
        lblMensaje.Text = ""
    End Sub

    Private Sub MostrarMensaje(texto As String, exito As Boolean)
        lblMensaje.Text = texto
        ' Success uses the same green as the Guardar button, and errors use red.
        lblMensaje.ForeColor = If(exito,
            Color.FromArgb(10, 113, 85),
            Color.FromArgb(180, 40, 40))
    End Sub
End Class
