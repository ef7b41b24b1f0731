Partial Class crudVariablesNomina
    Inherits System.Windows.Forms.Form

    Private lblNombre As New Label()
    Private txtNombre As New TextBox()

    Private lblDescripcion As New Label()
    Private txtDescripcion As New TextBox()

    Private lblTipoDato As New Label()
    Private cboTipoDato As New ComboBox()

    Private lblOrigen As New Label()
    Private cboOrigen As New ComboBox()

    Private chkActivo As New CheckBox()

    Private WithEvents dgvVariables As New DataGridView()
    Private WithEvents btnNuevo As New Button()
    Private WithEvents btnGuardar As New Button()
    Private WithEvents btnActualizar As New Button()
    Private WithEvents btnDesactivar As New Button()
    Private WithEvents btnActivar As New Button()
End Class
