Partial Class frmBonoCajeros
    Inherits System.Windows.Forms.Form

    Private WithEvents dtpNomina As New DateTimePicker
    Private ReadOnly lblNominaFin As New Label
    Private ReadOnly lblBono As New Label
    Private ReadOnly cboSucursal As New ComboBox
    Private WithEvents btnConsultar As New Button
    Private WithEvents btnExcel As New Button
    Private WithEvents btnVinculos As New Button
    Private WithEvents btnConexion As New Button
    Private ReadOnly lblConexion As New Label
    Private ReadOnly lblConteo As New Label
    Private WithEvents gridResumen As New DataGridView
    Private ReadOnly lblDetalle As New Label
    Private WithEvents gridDetalle As New DataGridView
    Private ReadOnly lblResultado As New Label
    Private WithEvents btnAplicar As New Button

End Class
