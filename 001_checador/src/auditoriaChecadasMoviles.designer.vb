Partial Class auditoriaChecadasMoviles
    Inherits System.Windows.Forms.Form

    Private WithEvents grid           As New DataGridView
    Private WithEvents btnBuscar      As New Button
    Private dtpDesde                  As New DateTimePicker
    Private dtpHasta                  As New DateTimePicker
    Private fotoPanel                 As New PictureBox
    Private fotoArchivo               As New PictureBox
    Private lblMetodoVal              As New Label
    Private lblPuntajeVal             As New Label
    Private lblResultadoVal           As New Label
    Private lblUsuarioVal             As New Label
    Private lblFechaVal               As New Label
    Private lblTotalVal               As New Label

End Class
