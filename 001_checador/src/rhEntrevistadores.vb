''' <summary>Catalogo de las personas que entrevistan candidatos.</summary>
Public Class rhEntrevistadores
    Inherits FormCatalogo

    Public Sub New()
        Text = "Entrevistadores" : Tabla = "rh_entrevistadores" : OrdenLista = "nombre"
        Campo("nombre", "Nombre")
        Campo("cargo", "Cargo")
        Campo("activo", "Activo", "SINO", 1)
    End Sub
End Class
