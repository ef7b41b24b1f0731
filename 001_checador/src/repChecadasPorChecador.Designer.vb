Partial Class repChecadasPorChecador
    Inherits System.Windows.Forms.Form

    Private WithEvents cboChecador As New System.Windows.Forms.ComboBox()
    Private WithEvents dtpInicio As New System.Windows.Forms.DateTimePicker()
    Private WithEvents dtpFin As New System.Windows.Forms.DateTimePicker()
    Private WithEvents btnConsultar As New System.Windows.Forms.Button()
    Private lblResumen As New System.Windows.Forms.Label()
    Private WithEvents dgvChecadas As New System.Windows.Forms.DataGridView()
End Class
