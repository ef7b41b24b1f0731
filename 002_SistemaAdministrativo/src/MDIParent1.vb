''' <summary>
''' Ventana principal del sistema administrativo: contenedor MDI de la lista de quejas. Al abrir
''' asegura las tablas de clientes y reportes en la base de la conexion compartida.
''' </summary>
Public Class MDIParent1
    Inherits Form

    Public Sub New()
        Text = "Sistema administrativo"
        IsMdiContainer = True
        ClientSize = New Size(1200, 720)
        WindowState = FormWindowState.Maximized
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        AsegurarTablas()
        RepQuejasn.MdiParent = Me
        RepQuejasn.Show()
    End Sub

    Friend Shared Sub AsegurarTablas()
        Using cn = ObtenerConexion()
            cn.Open()
            For Each sql As String In {
                "CREATE TABLE IF NOT EXISTS clientesn (idcliente INT AUTO_INCREMENT PRIMARY KEY, nombre VARCHAR(150) NOT NULL, telefono VARCHAR(30) NULL, celular VARCHAR(30) NULL, ciudad VARCHAR(80) NULL) DEFAULT CHARSET=utf8mb4",
                "CREATE TABLE IF NOT EXISTS reportesn (idreporte INT AUTO_INCREMENT PRIMARY KEY, idcliente INT NOT NULL, status INT NOT NULL DEFAULT 0, fecha_alta DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP, detalle TEXT NULL, fecha_termino DATETIME NULL, KEY ix_reportesn_cliente (idcliente)) DEFAULT CHARSET=utf8mb4"}
                Using cmd As New MySqlCommand(sql, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Class
