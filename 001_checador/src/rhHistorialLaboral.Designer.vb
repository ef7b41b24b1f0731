Partial Class rhHistorialLaboral
    Inherits System.Windows.Forms.Form

    Private WithEvents cboSucursal As New ComboBox()
    Private txtEmpleado As New TextBox()
    Private WithEvents btnElegirEmpleado As New Button()
    Private pestanas As New TabControl()

    ' Pestaña salario
    Private WithEvents nudSalarioDiario As New NumericUpDown()
    Private WithEvents nudDiasAguinaldo As New NumericUpDown()
    Private WithEvents nudPrimaVac As New NumericUpDown()
    Private WithEvents nudDiasVac As New NumericUpDown()
    Private lblCalculo As New Label()
    Private dtpDesdeSalario As New DateTimePicker()
    Private cboMotivo As New ComboBox()
    Private WithEvents btnGuardarSalario As New Button()
    Private dgvSalarios As New DataGridView()

    ' Pestaña adscripción
    Private WithEvents cboPuesto As New ComboBox()
    Private WithEvents cboJefe As New ComboBox()
    Private dtpDesdeAdsc As New DateTimePicker()
    Private txtMotivoAdsc As New TextBox()
    Private WithEvents btnGuardarAdsc As New Button()
    Private dgvAdscripciones As New DataGridView()

    ' Pestaña IMSS
    Private dgvImss As New DataGridView()
    Private WithEvents btnGenerarImss As New Button()
End Class
