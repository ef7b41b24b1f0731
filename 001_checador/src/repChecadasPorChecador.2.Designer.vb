Partial Class repChecadasPorChecador
    Inherits System.Windows.Forms.Form

End Class
