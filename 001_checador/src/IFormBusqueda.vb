''' <summary>
''' Read-only contract exposing an Integer SelectedId to whatever uses the implementing form.
''' </summary>
Public Interface IFormBusqueda
    ReadOnly Property SelectedId As Integer
End Interface
