Partial Class estadoTimbresFiscal
    Inherits System.Windows.Forms.Form

    Private WithEvents cboEstado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents txtBuscar As New TextBox()
    Private WithEvents btnBuscar As New Button With {.Text = "Buscar"}
    Private WithEvents dgvTimbres As New DataGridView()
    Private WithEvents btnVerXml As New Button With {.Text = "Ver XML"}
    Private WithEvents btnVerPdf As New Button With {.Text = "Ver PDF"}
    Private WithEvents btnVerError As New Button With {.Text = "Ver error"}
    Private WithEvents btnReintentar As New Button With {.Text = "Reintentar"}

End Class
