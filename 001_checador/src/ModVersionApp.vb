Partial Module ModVersionApp

    ''' <summary>
    ''' Versión activa del programa WinForms.
    ''' </summary>
    Public Const VersionApp As String = "3.698"

    ''' <summary>Versión del esquema de bases de datos esperada por el código.</summary>
    Public Const EsquemaRequerido As Integer = 21

End Module
