Partial Class temaVisualConfig
    Inherits System.Windows.Forms.Form

    Private lstTemas As New ListBox()
    Private btnNuevo As New Button()
    Private btnEliminar As New Button()
    Private picPreview As New PictureBox()
    Private btnAplicar As New Button()
    Private btnRestaurar As New Button()
    Private btnCancelar As New Button()

End Class
