Partial Class catalogoEmpleados
    Inherits System.Windows.Forms.Form

    Private lblBuscar As New System.Windows.Forms.Label
    Private WithEvents txtBuscar As New System.Windows.Forms.TextBox
    Private lblSucursal As New System.Windows.Forms.Label
    Private WithEvents cboSucursal As New System.Windows.Forms.ComboBox
    Private WithEvents btnRefrescar As New System.Windows.Forms.Button
    Private WithEvents btnNuevo As New System.Windows.Forms.Button
    Private WithEvents chkBajas As New System.Windows.Forms.CheckBox
    Private lblConteo As New System.Windows.Forms.Label
    Private WithEvents dgvEmpleados As New System.Windows.Forms.DataGridView
    Private lblFoto As New System.Windows.Forms.Label
    Private PictureBoxFoto As New System.Windows.Forms.PictureBox

End Class
