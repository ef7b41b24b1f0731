Partial Class rhBajaFiniquito
    Inherits System.Windows.Forms.Form

    Private WithEvents cboSucursal As New ComboBox
    Private txtEmpleado As New TextBox
    Private cboTipo As New ComboBox
    Private dtpBaja As New DateTimePicker
    Private dtpCarta As New DateTimePicker
    Private nudDiasPendientes As New NumericUpDown
    Private nudSalarioMinimo As New NumericUpDown
    Private chkUniformes As New CheckBox
    Private nudOtrosPagos As New NumericUpDown
    Private txtOtrosPagos As New TextBox
    Private nudOtrasDed As New NumericUpDown
    Private txtOtrasDed As New TextBox
    Private txtMotivo As New TextBox
    Private lblEstado As New Label
    Private lblTotales As New Label
    Private lblAvisos As New Label

    Private lblResumen As New Label
    Private WithEvents txtBuscar As New TextBox
    Private WithEvents btnNueva As New Button
    Private WithEvents btnCalcular As New Button
    Private WithEvents btnBorrador As New Button
    Private WithEvents btnConfirmar As New Button
    Private WithEvents btnPagada As New Button
    Private WithEvents btnDescartar As New Button
    Private WithEvents btnImprimirFiniquito As New Button
    Private WithEvents btnImprimirCarta As New Button
    Private WithEvents dgvConceptos As New DataGridView
    Private WithEvents dgv As New DataGridView
End Class
