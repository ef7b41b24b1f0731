Partial Class repAperturasSucursal
    Inherits System.Windows.Forms.Form

    Private WithEvents cboSucursal As New ComboBox()
    Private WithEvents cboEstado As New ComboBox()
    Private WithEvents dtpInicio As New DateTimePicker()
    Private WithEvents dtpFin As New DateTimePicker()
    Private WithEvents btnConsultar As New Button()
    Private WithEvents btnActualizarHistorico As New Button()
    Private lblResumen As New Label()
    Private WithEvents dgvAperturas As New DataGridView()
    Private WithEvents btnImprimir As New Button()

End Class
