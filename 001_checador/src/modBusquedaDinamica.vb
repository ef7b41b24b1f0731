Imports System.Windows.Forms

Public Module modBusquedaDinamica

    'Hace que un grid "busque al teclear": cada vez que cambia el texto de la caja
    'dispara la búsqueda, y además las flechas saltan entre la caja y el grid.
    'buscar es la rutina del llamador que vuelve a correr la consulta con el texto
    'de la caja.
    Public Sub Vincular(caja As TextBox, grid As DataGridView, buscar As Action)
        ' Every change, including a Clear by the caller, runs a full query; there is no delay
        ' between keystrokes.
        AddHandler caja.TextChanged, Sub() buscar()

        'Flecha abajo en la caja -> al grid
        AddHandler caja.KeyDown, Sub(sender, e)
                                     If e.KeyCode = Keys.Down Then
                                         ' Suppressing the key keeps the arrow from also acting
                                         ' inside the box.
                                         e.SuppressKeyPress = True
                                         IrAlGrid(grid)
                                     End If
                                 End Sub

        'Flecha arriba estando ya en la primera fila del grid -> regresa a la caja
        AddHandler grid.KeyDown, Sub(sender, e)
                                     ' Up only leaves the grid from row 0; elsewhere it moves rows
                                     ' normally.
                                     If e.KeyCode = Keys.Up AndAlso EstaEnPrimeraFila(grid) Then
                                         e.SuppressKeyPress = True
                                         caja.Focus()
                                         caja.SelectAll()
                                     End If
                                 End Sub
    End Sub

    Private Function EstaEnPrimeraFila(grid As DataGridView) As Boolean
        Return grid.CurrentCell IsNot Nothing AndAlso grid.CurrentCell.RowIndex = 0
    End Function

    Private Sub IrAlGrid(grid As DataGridView)
        ' With no rows, focus stays in the box.
        If grid.Rows.Count = 0 Then Return

        grid.Focus()
        'Sin celda activa (típico recién cargado) tomamos la primera
        If grid.CurrentCell Is Nothing Then grid.CurrentCell = grid.Rows(0).Cells(0)

        ' Selecting the row as well makes the highlight visible after the jump.
        grid.Rows(grid.CurrentCell.RowIndex).Selected = True
    End Sub

End Module
