Partial Class rolesMoviles
    Inherits System.Windows.Forms.Form
End Class
