Partial Class repPrestamosEmpleados
    Inherits Form

    Private WithEvents cboSucursal As New ComboBox()
    Private WithEvents cboEmpleado As New ComboBox()
    Private WithEvents cboEstado As New ComboBox()

    Private WithEvents dtpInicio As New DateTimePicker()
    Private WithEvents dtpFin As New DateTimePicker()
    Private WithEvents btnConsultar As New Button()
    Private lblResumen As New Label()

    Private WithEvents dgvPrestamos As New DataGridView()
    Private WithEvents dgvMovimientos As New DataGridView()
    Private WithEvents btnImprimir As New Button()
End Class
