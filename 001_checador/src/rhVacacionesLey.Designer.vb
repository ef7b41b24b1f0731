Partial Class rhVacacionesLey
    Inherits System.Windows.Forms.Form

    Private WithEvents cboSucursal As ComboBox = New ComboBox()
    Private WithEvents btnGenerar As Button = New Button()
    Private WithEvents btnPrescribir As Button = New Button()
    Private WithEvents btnRefrescar As Button = New Button()
    Private WithEvents chkSoloConSaldo As CheckBox = New CheckBox()
    Private WithEvents chkBajas As CheckBox = New CheckBox()
    Private lblResumen As Label = New Label()
    Private dgv As DataGridView = New DataGridView()
    Private lblNota As Label = New Label()
End Class
