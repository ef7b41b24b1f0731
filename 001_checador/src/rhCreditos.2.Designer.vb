Partial Class rhCreditos
    Inherits System.Windows.Forms.Form

    Private WithEvents cboSucursal As New System.Windows.Forms.ComboBox
    Private txtEmpleado As New System.Windows.Forms.TextBox
    Private WithEvents txtBuscar As New System.Windows.Forms.TextBox
    Private lblResumen As New System.Windows.Forms.Label
    Private WithEvents cboTipo As New System.Windows.Forms.ComboBox
    Private txtNumero As New System.Windows.Forms.TextBox
    Private WithEvents cboTipoDescuento As New System.Windows.Forms.ComboBox
    Private nudValor As New System.Windows.Forms.NumericUpDown
    Private lblAyudaValor As New System.Windows.Forms.Label
    Private nudSaldoInicial As New System.Windows.Forms.NumericUpDown
    Private nudSaldoActual As New System.Windows.Forms.NumericUpDown
    Private dtpInicio As New System.Windows.Forms.DateTimePicker
    Private chkActivo As New System.Windows.Forms.CheckBox
    Private txtObservaciones As New System.Windows.Forms.TextBox
    Private WithEvents dgv As New System.Windows.Forms.DataGridView
    Private WithEvents btnNuevo As New System.Windows.Forms.Button
    Private WithEvents btnGuardar As New System.Windows.Forms.Button
    Private WithEvents btnActualizar As New System.Windows.Forms.Button
End Class
