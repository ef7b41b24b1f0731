Partial Class repUsuariosAccesos
    Inherits System.Windows.Forms.Form

    Private grpBuscar As New System.Windows.Forms.GroupBox()
    Private lblBuscar As New System.Windows.Forms.Label()
    Private txtBuscar As New System.Windows.Forms.TextBox()
    Private WithEvents btnBuscar As New System.Windows.Forms.Button()
    Private WithEvents btnRefrescar As New System.Windows.Forms.Button()
    Private WithEvents dgvUsuarios As New System.Windows.Forms.DataGridView()
    Private lblHistorial As New System.Windows.Forms.Label()
    Private WithEvents dgvHistorial As New System.Windows.Forms.DataGridView()
End Class
