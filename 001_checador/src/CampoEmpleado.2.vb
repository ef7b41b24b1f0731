' Binds a text box to an employee id. On Enter or when focus leaves the box, the typed text is
' resolved to one employee: it is taken directly when the search returns exactly one row, and
' otherwise the user picks from a BuscarEmpleadoForm dialog, which the added search button also
' opens. Id holds the chosen employee and goes back to 0 when the user edits the text. Establecer
' writes the label under the estableciendo flag, so its own write does not trigger that reset. The
' button and dialog paths call Seguir before Establecer, but the single-match path does not.
Imports MySql.Data.MySqlClient

Public Class CampoEmpleado

    Private ReadOnly form As Form
    Private ReadOnly caja As TextBox
    Private ReadOnly obtenerSucursal As Func(Of Integer)
    Private ReadOnly alCambiar As Action
    Private ReadOnly seguirASucursal As Action(Of Integer)
    ''' <summary>
    ''' True only while Establecer writes the label, so the TextChanged handler can tell its own
    ''' write from a user edit.
    ''' </summary>
    Private estableciendo As Boolean = False
    ''' <summary>
    ''' Blocks Resolver from re-entering while its query or dialog is still running.
    ''' </summary>
    Private resolviendo As Boolean = False

    ''' <summary>
    ''' Selected employee id; 0 means none is chosen, and only positive values get a label.
    ''' </summary>
    Public Property Id As Integer = 0

    Public Sub New(ByVal form As Form, ByVal caja As TextBox, ByVal obtenerSucursal As Func(Of Integer),
                   Optional ByVal alCambiar As Action = Nothing, Optional ByVal seguirASucursal As Action(Of Integer) = Nothing)
        Me.form = form
        Me.caja = caja
        Me.obtenerSucursal = obtenerSucursal
        Me.alCambiar = alCambiar
        Me.seguirASucursal = seguirASucursal

        caja.ReadOnly = False

        ' The dialog factory seeds the search with the current text and branch. A picked id goes
        ' to Seguir first, so the callback runs before the label and Id are set.
        modBusquedaRapida.AgregarBotonBusqueda(form, caja, "Buscar empleado (F9)",
            Function() New BuscarEmpleadoForm(caja.Text.Trim(), Me.Sucursal()),
            Sub(idEmpleado As Integer)
                Seguir(idEmpleado)
                Establecer(idEmpleado)
            End Sub,
            Nothing)

        ' A user edit invalidates a resolved id. The callback fires only when a set id drops to 0,
        ' not on every keystroke.
        AddHandler caja.TextChanged, Sub()
            If Not estableciendo AndAlso Id <> 0 Then
                Id = 0
                If alCambiar IsNot Nothing Then alCambiar.Invoke()
            End If
        End Sub

        AddHandler caja.Leave, Sub() Resolver()
        AddHandler caja.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                     If e.KeyCode = Keys.Enter Then
                                         e.SuppressKeyPress = True
                                         Resolver()
                                     End If
                                 End Sub
    End Sub

    Private Function Sucursal() As Integer
        ' With no provider, 0 is passed as the branch.
        If obtenerSucursal Is Nothing Then Return 0
        Return obtenerSucursal.Invoke()
    End Function
    Private Sub Seguir(ByVal idEmpleado As Integer)
        ' Ids of 0 or below are ignored, so clearing never triggers the callback.
        If seguirASucursal IsNot Nothing AndAlso idEmpleado > 0 Then seguirASucursal.Invoke(idEmpleado)
    End Sub

    ''' <summary>
    ''' A positive id is shown with its database label, which is empty if no row is found; 0 or less
    ''' clears the box. alCambiar fires even when the id is unchanged.
    ''' </summary>
    Public Sub Establecer(ByVal idEmpleado As Integer)
        Me.Id = idEmpleado
        estableciendo = True
        Try
            caja.Text = If(idEmpleado > 0, Etiqueta(idEmpleado), "")
        Finally
            estableciendo = False
        End Try
        If alCambiar IsNot Nothing Then alCambiar.Invoke()
    End Sub

    Public Sub Limpiar()
        Establecer(0)
    End Sub

    Private Sub Resolver()
        ' Nothing to do when an id is already set (the text is unedited since then) or when the
        ' box is empty.
        If resolviendo OrElse Id <> 0 Then Exit Sub
        Dim texto As String = caja.Text.Trim()
        If texto = "" Then Exit Sub
        resolviendo = True
        Try
            ' Exactly one match is accepted silently. Zero or several matches fall through to the
            ' dialog, seeded with the typed text.
            Dim dt = BuscarEmpleadoForm.Consultar(texto, Sucursal(), False)
            If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then
                Establecer(Convert.ToInt32(dt.Rows(0)("id")))
                Exit Sub
            End If

            Using f As New BuscarEmpleadoForm(texto, Sucursal())
                If f.ShowDialog(form) = DialogResult.OK AndAlso f.SelectedEmpleadoId > 0 Then
                    Seguir(f.SelectedEmpleadoId)
                    Establecer(f.SelectedEmpleadoId)
                Else
                    ' Cancelling or choosing nothing clears both the box and Id, so unresolved
                    ' text is not left behind.
                    Establecer(0)
                End If
            End Using
        Catch
        Finally
            ' Any exception from the query or dialog is discarded, and the flag is still reset so
            ' the next Enter or Leave can try again.
            resolviendo = False
        End Try
    End Sub

    ''' <summary>
    ''' The label is "number - name surname", with null parts treated as empty. A missing row or any
    ''' database error yields an empty string.
    ''' </summary>
    Private Function Etiqueta(ByVal idEmpleado As Integer) As String
        Try
            Using cn As MySqlConnection = variables.ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand("SELECT CONCAT(IFNULL(numero_empleado,''), ' - ', TRIM(CONCAT(IFNULL(nombre,''), ' ', IFNULL(apellido,'')))) FROM empleadosreal WHERE id=@id LIMIT 1", cn)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idEmpleado
                    Dim val = cmd.ExecuteScalar()
                    If val IsNot Nothing AndAlso Not IsDBNull(val) Then Return val.ToString()
                End Using
            End Using
        Catch
        End Try
        Return ""
    End Function

End Class
