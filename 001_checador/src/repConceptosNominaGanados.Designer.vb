Partial Class repConceptosNominaGanados
Inherits System.Windows.Forms.Form

    Private WithEvents cboSucursal As New ComboBox()
    Private WithEvents cboTipo As New ComboBox()
    Private WithEvents cboResultado As New ComboBox()
    Private WithEvents dtpInicio As New DateTimePicker()
    Private WithEvents dtpFin As New DateTimePicker()
    Private WithEvents btnAgrupado As New Button()
    Private lblResumen As New Label()
    Private WithEvents dgvConceptos As New DataGridView()
    Private WithEvents btnImprimir As New Button()

End Class
