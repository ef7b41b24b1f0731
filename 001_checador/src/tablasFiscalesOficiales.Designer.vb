Partial Public Class tablasFiscalesOficiales
    Inherits Form

    Private WithEvents cboTabla As ComboBox
    Private WithEvents btnActualizar As Button
    Private WithEvents btnImprimir As Button
    Private WithEvents btnExcel As Button
    Private ReadOnly lblConteo As Label
    Private ReadOnly lblEstado As Label
    Private ReadOnly dgv As DataGridView

End Class
