Partial Class repEmpleadosGeneral
    Inherits System.Windows.Forms.Form

    Private lblBuscar As New Label()
    Private WithEvents txtBuscar As New TextBox()
    Private lblSucursal As New Label()
    Private WithEvents cboSucursal As New ComboBox()
    Private WithEvents chkBajas As New CheckBox()
    Private WithEvents chkPorConcepto As New CheckBox()
    Private WithEvents btnImprimir As New Button()
    Private WithEvents btnImprimirBonos As New Button()
    Private lblConteo As New Label()
    Private dgvEmpleados As New DataGridView()
    Private lblQueImprimir As New Label()
    Private WithEvents lstCampos As New CheckedListBox()
    Private WithEvents btnTodo As New Button()
    Private WithEvents btnNada As New Button()
End Class
