Imports MySql.Data.MySqlClient

Partial Class repAsistenciaSucursal
    Inherits System.Windows.Forms.Form

    Private WithEvents ComboBoxSucursales As New System.Windows.Forms.ComboBox()
    Private WithEvents ComboBoxEstado As New System.Windows.Forms.ComboBox()
    Private WithEvents DateTimePickerFecha As New System.Windows.Forms.DateTimePicker()
    Private WithEvents DataGridViewEmpleados As New System.Windows.Forms.DataGridView()
    Private WithEvents btnImprimir As New System.Windows.Forms.Button()
End Class
