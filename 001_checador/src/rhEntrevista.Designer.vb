Partial Class rhEntrevista
    Inherits System.Windows.Forms.Form

    Private lblDesde As New System.Windows.Forms.Label
    Private dtpDesde As New System.Windows.Forms.DateTimePicker
    Private lblHasta As New System.Windows.Forms.Label
    Private dtpHasta As New System.Windows.Forms.DateTimePicker
    Private WithEvents cboVacanteFiltro As New System.Windows.Forms.ComboBox
    Private WithEvents chkPendientes As New System.Windows.Forms.CheckBox
    Private lblConteo As New System.Windows.Forms.Label
    Private WithEvents dgv As New System.Windows.Forms.DataGridView

    Private grpFicha As New System.Windows.Forms.GroupBox
    Private WithEvents cboVacante As New System.Windows.Forms.ComboBox
    Private btnNuevaVacante As System.Windows.Forms.Button
    Private txtCandidato As New System.Windows.Forms.TextBox
    Private txtTelefono As New System.Windows.Forms.TextBox
    Private txtResidencia As New System.Windows.Forms.TextBox
    Private cboEscolaridad As New System.Windows.Forms.ComboBox
    Private txtExpectativa As New System.Windows.Forms.TextBox
    Private dtpFecha As New System.Windows.Forms.DateTimePicker
    Private WithEvents cboEntrevistador As New System.Windows.Forms.ComboBox
    Private btnNuevoEntrevistador As System.Windows.Forms.Button
    Private lblCentroTrabajo As New System.Windows.Forms.Label
    Private lblSinVacantes As New System.Windows.Forms.Label
    Private WithEvents btnAbrirVacante As New System.Windows.Forms.Button
    Private cboEstado As New System.Windows.Forms.ComboBox
    Private cboRecomendacion As New System.Windows.Forms.ComboBox
    Private txtObservaciones As New System.Windows.Forms.TextBox
    Private lblEscaneo As New System.Windows.Forms.Label

    Private WithEvents btnNueva As New System.Windows.Forms.Button
    Private WithEvents btnGuardar As New System.Windows.Forms.Button
    Private WithEvents btnImprimir As New System.Windows.Forms.Button
    Private WithEvents btnDigitalizar As New System.Windows.Forms.Button
    Private WithEvents btnVerEscaneo As New System.Windows.Forms.Button
    Private WithEvents btnCerrar As New System.Windows.Forms.Button
End Class
