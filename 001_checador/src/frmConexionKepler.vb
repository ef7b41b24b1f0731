' Dialog for editing and storing the company's read-only connection to Kepler. On load it lays out
' labeled text boxes, fills them from modKepler.Cargar and shows either the saved connection's
' label or a notice that none exists yet. On the button click it builds a new ConexionKepler from
' the boxes and refuses it when Configurada is false. It saves the connection with
' modKepler.Guardar and only then tests it with modKepler.Probar. Every outcome is reported in
' lblEstado, colored by TemaVisual.
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms
Imports checador.modKepler

Public Class frmConexionKepler
    Inherits Form

    Private ReadOnly txtServidor As New TextBox()
    Private ReadOnly txtPuerto As New TextBox()
    Private ReadOnly txtBd As New TextBox()
    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtClave As New TextBox() With {.PasswordChar = "*"c}

    Private ReadOnly lblAviso As New Label()
    Private ReadOnly lblEstado As New Label()
    ''' <summary>
    ''' WithEvents is required for the Handles btnGuardar.Click clause below to bind.
    ''' </summary>
    Private WithEvents btnGuardar As New Button()

    Private Sub frmConexionKepler_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "Conexión a Kepler"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(560, 300)

        ' La conexión es de la empresa: se configura una vez y la usan todos los
        ' equipos. Se guarda en la base del checador, con la contraseña cifrada.
        Campo("Servidor o IP", txtServidor, 16, 16, 300)
        ' Each call puts the caption at (x, y) and the box 20 pixels lower. For example, Puerto
        ' gets its label at (332, 16) and its 80-wide box at (332, 36).
        Campo("Puerto", txtPuerto, 332, 16, 80)
        Campo("Base de datos", txtBd, 16, 72, 200)
        Campo("Usuario", txtUsuario, 232, 72, 140)
        Campo("Contraseña", txtClave, 388, 72, 156)

        lblAviso.Location = New Point(16, 128)
        lblAviso.Size = New Size(528, 48)
        lblAviso.Text =
            "Sólo se lee: la sesión se abre en modo de sólo lectura y el checador no " &
            "tiene ninguna forma de escribir en Kepler. Las consultas leen el " &
            "esquema k95. La conexión es de la empresa: se guarda en la base del " &
            "checador, con la contraseña cifrada, y la usan todos los equipos."
        Controls.Add(lblAviso)

        lblEstado.Location = New Point(16, 184)
        lblEstado.Size = New Size(528, 64)
        Controls.Add(lblEstado)

        btnGuardar.Text = "Guardar y probar"
        btnGuardar.Location = New Point(404, 256)
        btnGuardar.Size = New Size(140, 30)
        Controls.Add(btnGuardar)
        ' Pressing Enter in any box runs the same save-and-test handler.
        AcceptButton = btnGuardar

        ' The boxes start with whatever connection is stored, so reopening the dialog edits the
        ' existing one.
        Dim actual As ConexionKepler = modKepler.Cargar()
        txtServidor.Text = actual.Servidor
        txtPuerto.Text = actual.Puerto
        txtBd.Text = actual.BaseDatos
        txtUsuario.Text = actual.Usuario
        txtClave.Text = actual.Clave
        lblEstado.Text = If(actual.Configurada, actual.Etiqueta,
            "Todavía no hay conexión a Kepler guardada en esta empresa.")

        TemaVisual.AplicarTema(Me)
        ' The color is set after AplicarTema so it is the one that remains on the status label.
        lblEstado.ForeColor = TemaVisual.TextoSuave
    End Sub

    Private Sub Campo(titulo As String, caja As TextBox, x As Integer, y As Integer, ancho As Integer)
        Controls.Add(New Label() With {.Text = titulo, .AutoSize = True, .Location = New Point(x, y)})
        caja.Location = New Point(x, y + 20)
        caja.Width = ancho
        Controls.Add(caja)
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        ' The password is taken exactly as typed, while the other fields are trimmed of
        ' surrounding spaces.
        Dim nueva As New ConexionKepler() With {
            .Servidor = txtServidor.Text.Trim(), .Puerto = txtPuerto.Text.Trim(),
            .BaseDatos = txtBd.Text.Trim(), .Usuario = txtUsuario.Text.Trim(), .Clave = txtClave.Text}
        ' Nothing is saved or tested when the connection is not configured.
        If Not nueva.Configurada Then
            lblEstado.ForeColor = TemaVisual.Peligro
            lblEstado.Text = "Falta el servidor o la base de datos."
            Return
        End If

        ' Primero se guarda en la base del checador, así todos los equipos de la
        ' empresa la verán aunque la prueba falle.
        Try
            modKepler.Guardar(nueva)
        Catch ex As Exception
            lblEstado.ForeColor = TemaVisual.Peligro
            lblEstado.Text = "No se pudo guardar en la base del checador: " & ex.Message
            Return
        End Try

        ' The wait cursor covers the blocking call to Probar on the UI thread.
        Cursor = Cursors.WaitCursor
        Dim mensaje As String = ""
        Dim ok As Boolean = modKepler.Probar(nueva, mensaje)
        Cursor = Cursors.Default
        lblEstado.ForeColor = If(ok, TemaVisual.Acento, TemaVisual.Peligro)
        ' Both messages begin with "Guardada" because Guardar already succeeded before the test
        ' ran.
        lblEstado.Text = If(ok, "Guardada. " & mensaje, "Guardada, pero no conectó: " & mensaje)
    End Sub
End Class
