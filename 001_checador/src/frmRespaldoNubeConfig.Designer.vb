Partial Class frmRespaldoNubeConfig
    Inherits System.Windows.Forms.Form

    Private WithEvents chkHabilitado As New CheckBox()
    Private lblClave As New Label()
    Private WithEvents txtClave As New TextBox()
    Private lblAyudaClave As New Label()
    Private lblApiUrl As New Label()
    Private WithEvents txtApiUrl As New TextBox()
    Private lblUltimoRespaldo As New Label()
    Private grpEstado As New GroupBox()
    Private lblEstado As New Label()
    Private grpDisponibles As New GroupBox()
    Private WithEvents lstRespaldos As New ListView()
    Private WithEvents btnDescargar As New Button()
    Private WithEvents btnRestaurar As New Button()
    Private lblRetencion As New Label()
    Private WithEvents btnProbar As New Button()
    Private WithEvents btnRespaldarAhora As New Button()
    Private WithEvents btnGuardar As New Button()
    Private WithEvents btnCerrar As New Button()

End Class
