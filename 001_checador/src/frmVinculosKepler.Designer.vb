Partial Class frmVinculosKepler
    Inherits System.Windows.Forms.Form

    ' ===== Controles (se arman en código) =====
    Private ReadOnly lblCajeros As New Label
    Private WithEvents gridCajeros As New DataGridView
    Private ReadOnly lblConteo As New Label
    Private WithEvents btnSugeridos As New Button
    Private WithEvents btnQuitarCajero As New Button
    Private ReadOnly lblConceptos As New Label
    Private WithEvents gridConceptos As New DataGridView
    Private WithEvents btnQuitarConcepto As New Button

End Class
