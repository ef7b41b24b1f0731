Partial Class crudJefes
    Inherits System.Windows.Forms.Form

    ' ── Buscar ─────────────────────────────────────────────────────────────────
    Private grpBuscar As New GroupBox()
    Private lblEmpleado As New Label()
    Private cmbEmpleado As New ComboBox()
    Private WithEvents btnBuscar As New Button()
    Private WithEvents btnRefrescar As New Button()

    ' ── Datos del jefe ────────────────────────────────────────────────────────
    Private grpDatos As New GroupBox()
    Private lblSucursal As New Label()
    Private cmbSucursal As New ComboBox()
    Private WithEvents btnNuevaSucursal As New Button()
    Private chkActivo As New CheckBox()
    Private WithEvents btnGuardar As New Button()

    ' ── Tabla ─────────────────────────────────────────────────────────────────
    Private WithEvents dgvJefes As New DataGridView()
End Class
