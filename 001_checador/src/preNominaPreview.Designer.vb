Partial Public Class preNominaPreview
    Inherits Form

    Private lblResumen As New Label
    Private WithEvents dgvEmpleados As New DataGridView
    Private dgvPercepciones As New DataGridView
    Private dgvDeducciones As New DataGridView
    Private dgvAsistencia As New DataGridView
    Private WithEvents btnVistaImpresion As New Button
    Private WithEvents btnImprimirResumen As New Button
    Private btnConfirmar As New Button
    Private btnCancelar As New Button
    Private WithEvents printDoc As New Drawing.Printing.PrintDocument
End Class
