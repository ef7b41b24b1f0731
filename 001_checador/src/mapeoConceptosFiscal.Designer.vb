Partial Class mapeoConceptosFiscal
    Inherits System.Windows.Forms.Form

    Private WithEvents dgvMapeos As New DataGridView()
    Private WithEvents rbCatalogo As New RadioButton() With {.Text = "Concepto del catálogo", .Checked = True}
    Private WithEvents rbEspecial As New RadioButton() With {.Text = "Concepto especial (avanzado)"}
    Private WithEvents cboConcepto As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtOrigenEspecial As New TextBox()
    Private ReadOnly txtConceptoEspecial As New TextBox()
    Private WithEvents cboTratamiento As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents cboCatalogoSat As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents cboCodigoSat As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkFormaGeneral As New CheckBox() With {.Text = "Se otorga en forma general", .Checked = True}
    Private ReadOnly lblRegla As New Label() With {.AutoSize = False}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True}
    Private WithEvents btnNuevo As New Button() With {.Text = "Nuevo"}
    Private WithEvents btnGuardar As New Button() With {.Text = "Guardar"}
End Class
