Partial Class modulosSistema
    Inherits System.Windows.Forms.Form

    Private lblIntro As New System.Windows.Forms.Label()
    Private lblEdicion As New System.Windows.Forms.Label()
    Private grpModulos As New System.Windows.Forms.GroupBox()
    Private WithEvents btnGuardar As New System.Windows.Forms.Button()
    Private WithEvents btnCerrar As New System.Windows.Forms.Button()
End Class
