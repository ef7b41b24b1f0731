Partial Class revisionChecadasMoviles
    Inherits System.Windows.Forms.Form

    Private WithEvents grid As New DataGridView()
    Private lblUbicacion As New Label()
    Private WithEvents lnkUbicacion As New LinkLabel()  'abre el mapa con un clic
    Private WithEvents cboFiltroSucursal As New ComboBox()
    Private WithEvents chkFiltroFecha As New CheckBox()
    Private WithEvents dtpDesde As New DateTimePicker()
    Private WithEvents dtpHasta As New DateTimePicker()
    Private fotoEvidencia As New PictureBox()
    Private lblDetalle As New Label()
End Class
