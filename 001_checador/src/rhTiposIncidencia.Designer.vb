Partial Class rhTiposIncidencia
    Inherits System.Windows.Forms.Form

    Private lblBuscar As New System.Windows.Forms.Label()
    Private txtBuscar As New System.Windows.Forms.TextBox()
    Private WithEvents btnBuscar As New System.Windows.Forms.Button()
    Private WithEvents btnRefrescar As New System.Windows.Forms.Button()

    Private lblClave As New System.Windows.Forms.Label()
    Private txtClave As New System.Windows.Forms.TextBox()
    Private lblNombre As New System.Windows.Forms.Label()
    Private txtNombre As New System.Windows.Forms.TextBox()
    Private lblConcepto As New System.Windows.Forms.Label()
    Private cboConcepto As New System.Windows.Forms.ComboBox()
    Private grpComportamiento As New System.Windows.Forms.GroupBox()
    Private chkAfectaAsistencia As New System.Windows.Forms.CheckBox()
    Private chkConGoce As New System.Windows.Forms.CheckBox()
    Private chkCuentaDiaLaborado As New System.Windows.Forms.CheckBox()
    Private chkDescuentaSeptimo As New System.Windows.Forms.CheckBox()
    Private chkRequiereAutorizacion As New System.Windows.Forms.CheckBox()
    Private chkRequiereDocumento As New System.Windows.Forms.CheckBox()
    Private chkAfectaImss As New System.Windows.Forms.CheckBox()
    Private chkActivo As New System.Windows.Forms.CheckBox()

    Private WithEvents dgvTipos As New System.Windows.Forms.DataGridView()
    Private WithEvents btnNuevo As New System.Windows.Forms.Button()
    Private WithEvents btnGuardar As New System.Windows.Forms.Button()
    Private WithEvents btnActualizar As New System.Windows.Forms.Button()
    Private WithEvents btnDesactivar As New System.Windows.Forms.Button()
    Private WithEvents btnActivar As New System.Windows.Forms.Button()
End Class
