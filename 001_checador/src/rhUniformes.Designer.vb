Partial Class rhUniformes
    Inherits System.Windows.Forms.Form

    Private tabs As New TabControl

    Private WithEvents cboSucursal As New ComboBox
    Private txtEmpleado As New TextBox

    Private WithEvents cboPrenda As New ComboBox
    Private cboTalla As New ComboBox
    Private nudCantidad As New NumericUpDown
    Private dtpFecha As New DateTimePicker
    Private txtObs As New TextBox

    Private WithEvents txtBuscar As New TextBox
    Private WithEvents chkPendientes As New CheckBox
    Private lblResumen As New Label
    Private WithEvents btnEntregar As New Button
    Private WithEvents btnDevolver As New Button
    Private WithEvents btnPerdido As New Button
    Private WithEvents btnComprobante As New Button
    Private WithEvents dgv As New DataGridView

    Private txtNombre As New TextBox
    Private txtTallas As New TextBox
    Private nudCosto As New NumericUpDown
    Private chkActivo As New CheckBox
    Private WithEvents btnPrendaNueva As New Button
    Private WithEvents btnPrendaGuardar As New Button
    Private WithEvents dgvPrendas As New DataGridView
End Class
