Partial Class rhBancoPreguntas
    Inherits System.Windows.Forms.Form

    Private WithEvents txtBuscar As New TextBox
    Private WithEvents cboCategoria As New ComboBox
    Private WithEvents chkSoloGenerales As New CheckBox
    Private WithEvents chkVerInactivas As New CheckBox
    Private lblBuscar As New Label
    Private lblConteo As New Label

    Private WithEvents dgv As New DataGridView

    Private grpFicha As New GroupBox
    Private txtTexto As New TextBox
    Private cboTipo As New ComboBox
    Private cboCategoriaFicha As New ComboBox
    Private WithEvents chkGeneral As New CheckBox
    Private numRenglones As New NumericUpDown
    Private chkActiva As New CheckBox
    Private lblPuestos As New Label
    Private WithEvents clbPuestos As New CheckedListBox

    Private WithEvents btnNueva As New Button
    Private WithEvents btnGuardar As New Button
    Private WithEvents btnCerrar As New Button
End Class
