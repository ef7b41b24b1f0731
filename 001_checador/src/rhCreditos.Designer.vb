Partial Class rhCreditos
    Inherits System.Windows.Forms.Form

    Private WithEvents cboSucursal As New ComboBox()
    Private txtEmpleado As New TextBox()
    Private WithEvents txtBuscar As New TextBox()
    Private lblResumen As New Label()

    Private WithEvents cboTipo As New ComboBox()
    Private txtNumero As New TextBox()
    Private WithEvents cboTipoDescuento As New ComboBox()
    Private nudValor As New NumericUpDown()
    Private lblAyudaValor As New Label()
    Private nudSaldoInicial As New NumericUpDown()
    Private nudSaldoActual As New NumericUpDown()
    Private dtpInicio As New DateTimePicker()
    Private chkActivo As New CheckBox()
    Private txtObservaciones As New TextBox()
    Private WithEvents dgv As New DataGridView()
    Private WithEvents btnNuevo As New Button()
    Private WithEvents btnGuardar As New Button()
    Private WithEvents btnActualizar As New Button()
End Class
