Partial Class frmActualizacionDisponible
    Inherits Form

    ' Controles (construidos por codigo).
    Private ReadOnly lblTitulo As New Label()
    Private ReadOnly lblResumen As New Label()
    Private ReadOnly txtNotas As New TextBox()
    Private ReadOnly lblPeso As New Label()
    Private ReadOnly btnActualizar As New Button()
    Private ReadOnly barra As New ProgressBar()
    Private ReadOnly lblEstado As New Label()

End Class
