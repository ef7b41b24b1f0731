Partial Class rhAutorizaciones
    Inherits System.Windows.Forms.Form

    Private WithEvents cboEstado As New System.Windows.Forms.ComboBox
    Private WithEvents btnRefrescar As New System.Windows.Forms.Button
    Private WithEvents btnAprobar As New System.Windows.Forms.Button
    Private WithEvents btnRechazar As New System.Windows.Forms.Button
    Private WithEvents btnSolicitarPendientes As New System.Windows.Forms.Button
    Private lblResumen As New System.Windows.Forms.Label
    Private dgv As New System.Windows.Forms.DataGridView
End Class
