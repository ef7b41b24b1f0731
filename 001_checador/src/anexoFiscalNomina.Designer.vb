Partial Public Class anexoFiscalNomina
    Inherits Form

    Private ReadOnly arbol As New TreeView()
    Private ReadOnly lblTitulo As New Label()
    Private ReadOnly txtNota As New RichTextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly btnCopiar As New Button() With {.Text = "Copiar tabla"}

End Class
