Partial Class reciboNominaEmpleado
    Inherits System.Windows.Forms.Form

    Private lblTitulo As New Label()
    Private lblTotales As New Label()
    Private dgvPercepciones As New DataGridView()
    Private dgvDeducciones As New DataGridView()
    Private WithEvents dgvChecadas As New DataGridView()
    Private WithEvents chkQuienAutorizo As New CheckBox()
    Private WithEvents btnVistaPrevia As New Button()
    Private WithEvents btnImprimir As New Button()
    Private btnCerrar As New Button()
End Class
