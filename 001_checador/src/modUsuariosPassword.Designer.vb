Partial Class modUsuariosPassword
    Inherits System.Windows.Forms.Form
End Class
