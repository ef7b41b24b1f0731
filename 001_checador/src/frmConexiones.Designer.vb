Partial Class frmConexiones
    Inherits System.Windows.Forms.Form

    Private WithEvents grid As New DataGridView
    Private grpDatos As New GroupBox
    Private txtNombre, txtServidor, txtPuerto, txtUsuario, txtClave, txtBd As New TextBox
    Private WithEvents btnNueva, btnGuardar, btnEliminar, btnCerrar As New Button
    Private lblEstado As New Label

End Class
