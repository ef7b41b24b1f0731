Partial Class buscarChecadoresRed
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtRedes As New TextBox()
    Private ReadOnly btnBuscar As New Button()
    Private ReadOnly barra As New ProgressBar()
    Private ReadOnly lblEstado As New Label()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly menuCandidatos As New ContextMenuStrip()
End Class
