Partial Class configuracionEmpresa
    Inherits System.Windows.Forms.Form

    Private WithEvents txtNombre As New TextBox
    Private WithEvents txtDireccion As New TextBox
    Private WithEvents txtTelefono As New TextBox
    Private WithEvents txtRfc As New TextBox
    Private WithEvents cboVersion As New ComboBox
    Private WithEvents txtVersionSistema As New TextBox
    Private WithEvents cboEstadoLicencia As New ComboBox
    Private WithEvents txtSerie As New TextBox
    Private WithEvents nudLimite As New NumericUpDown
    Private WithEvents nudDiasElegibilidad As New NumericUpDown
    Private ReadOnly lblElegibilidadAyuda As New Label
    Private WithEvents chkMovil As New CheckBox
    Private WithEvents chkFiscal As New CheckBox
    Private WithEvents chkRh As New CheckBox
    Private WithEvents btnLogo As New Button
    Private WithEvents btnQuitarLogo As New Button
    Private WithEvents btnGenerarSerie As New Button
    Private WithEvents btnImportarLicencia As New Button
    Private WithEvents btnRevocarLicencia As New Button
    Private WithEvents btnGuardar As New Button
    Private WithEvents txtVpsUrl As New TextBox
    Private WithEvents txtVpsKey As New TextBox
    Private WithEvents btnProbarVps As New Button
    Private ReadOnly grpFiscal As New GroupBox
    Private WithEvents txtRegimenFiscalEmisor As New TextBox
    Private WithEvents txtCurpEmisor As New TextBox
    Private WithEvents txtRegistroPatronal As New TextBox
    Private WithEvents txtCpExpedicion As New TextBox
    Private WithEvents txtSerieCfdi As New TextBox
    Private WithEvents btnSelloCer As New Button
    Private WithEvents btnSelloKey As New Button
    Private WithEvents txtSelloPassword As New TextBox
    Private WithEvents btnCargarSello As New Button
    Private ReadOnly lblSelloEstatus As New Label
End Class
