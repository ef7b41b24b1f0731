Partial Class timbrarPrenomina
    Inherits System.Windows.Forms.Form

    Private WithEvents cboPrenomina As New System.Windows.Forms.ComboBox() With {.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList}
    Private WithEvents dgvEmpleados As New System.Windows.Forms.DataGridView()
    Private WithEvents btnTimbrarSeleccionados As New System.Windows.Forms.Button() With {.Text = "Timbrar seleccionados"}
    Private WithEvents btnRevisar As New System.Windows.Forms.Button() With {.Text = "Revisar antes de timbrar"}
    Private WithEvents btnMarcarTodos As New System.Windows.Forms.Button() With {.Text = "Marcar todos"}
    Private ReadOnly lblResumen As New System.Windows.Forms.Label() With {.AutoSize = True}

End Class
