Partial Class frmUsuarios
    Inherits System.Windows.Forms.Form

    Private WithEvents cmbUsuarios As New ComboBox()
    Private WithEvents btnNuevo As New Button()
    Private WithEvents txtNombre As New TextBox()
    Private WithEvents txtPaterno As New TextBox()
    Private WithEvents txtMaterno As New TextBox()
    Private WithEvents txtUsuario As New TextBox()
    Private WithEvents clbSucursales As New CheckedListBox()
    Private WithEvents chkTodasSucursales As New CheckBox()
    Private WithEvents chkActivo As New CheckBox()
    Private WithEvents txtPwd As New TextBox()
    Private WithEvents txtPwdConfirm As New TextBox()
    Private WithEvents chkVerPwd As New CheckBox()
    Private WithEvents btnGuardar As New Button()
    Private WithEvents btnEliminar As New Button()
    Private WithEvents btnToggle As New Button()
End Class
