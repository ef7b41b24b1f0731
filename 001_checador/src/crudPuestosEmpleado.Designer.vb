Partial Class crudPuestosEmpleado
    Inherits System.Windows.Forms.Form

    Private lblBuscar As New Label()
    Private txtBuscar As New TextBox()
    Private lblDescripcion As New Label()
    Private txtDescripcion As New TextBox()
    Private chkActivo As New CheckBox()
    Private WithEvents dgvPuestos As New DataGridView()
    Private WithEvents btnNuevo As New Button()
    Private WithEvents btnGuardar As New Button()
    Private WithEvents btnActualizar As New Button()
    Private WithEvents btnDesactivar As New Button()
    Private WithEvents btnActivar As New Button()
    Private WithEvents btnBuscar As New Button()
    Private WithEvents btnRefrescar As New Button()
    Private WithEvents btnPerfil As New Button()
End Class
