Partial Class rhDocumentosPorVencer
    Inherits System.Windows.Forms.Form

    Private lblSucursal As New Label()
    Private WithEvents cboSucursal As New ComboBox()
    Private lblQue As New Label()
    Private WithEvents cboQue As New ComboBox()
    Private WithEvents btnRefrescar As New Button()
    Private lblResumen As New Label()
    Private dgv As New DataGridView()
End Class
