Partial Class rhDocumentoTipos
    Inherits System.Windows.Forms.Form

    Private lblClave As New System.Windows.Forms.Label()
    Private txtClave As New System.Windows.Forms.TextBox()
    Private lblNombre As New System.Windows.Forms.Label()
    Private txtNombre As New System.Windows.Forms.TextBox()
    Private chkObligatorio As New System.Windows.Forms.CheckBox()
    Private WithEvents chkVence As New System.Windows.Forms.CheckBox()
    Private lblDiasAlerta As New System.Windows.Forms.Label()
    Private nudDiasAlerta As New System.Windows.Forms.NumericUpDown()
    Private chkActivo As New System.Windows.Forms.CheckBox()
    Private WithEvents dgv As New System.Windows.Forms.DataGridView()
    Private WithEvents btnNuevo As New System.Windows.Forms.Button()
    Private WithEvents btnGuardar As New System.Windows.Forms.Button()
    Private WithEvents btnActualizar As New System.Windows.Forms.Button()
    Private WithEvents btnDesactivar As New System.Windows.Forms.Button()
    Private WithEvents btnActivar As New System.Windows.Forms.Button()
End Class
