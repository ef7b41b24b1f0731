''' <summary>
''' Classifies payroll concept type codes by comparing them trimmed and ignoring case, and turns
''' them into user labels, a literal SQL IN list and the list of types that can be captured.
''' TiposPercepcion feeds both EsPercepcion and TiposPercepcionSql, so adding a type to it changes
''' what counts toward gross pay in code and in queries at once.
''' </summary>
Public Module modConceptoNomina

    Public Const TipoBono As String = "BONO"
    Public Const TipoViaje As String = "VIAJE"
    Public Const TipoDeduccion As String = "DEDUCCION"
    Public Const TipoInfo As String = "INFO"

    ' Tipos que SUMAN al bruto del trabajador.
    Private ReadOnly TiposPercepcion() As String = {TipoBono, TipoViaje}

    ''' <summary>
    ''' Null, empty or blank input gives False; " viaje " matches because the input is trimmed and
    ''' compared ignoring case.
    ''' </summary>
    Public Function EsPercepcion(tipo As String) As Boolean
        If String.IsNullOrWhiteSpace(tipo) Then Return False
        For Each t In TiposPercepcion
            If tipo.Trim.Equals(t, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function EsDeduccion(tipo As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(tipo) AndAlso tipo.Trim.Equals(TipoDeduccion, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsViaje(tipo As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(tipo) AndAlso tipo.Trim.Equals(TipoViaje, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsBono(tipo As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(tipo) AndAlso tipo.Trim.Equals(TipoBono, StringComparison.OrdinalIgnoreCase)
    End Function

    ' Cadena SQL "'BONO','VIAJE'" usada para filtros IN directos, sin parametros.
    Public Function TiposPercepcionSql() As String
        ' Joins {"BONO","VIAJE"} into 'BONO','VIAJE', ready to drop inside IN (...).
        Return "'" & String.Join("','", TiposPercepcion) & "'"
    End Function

    ' Etiqueta legible para el usuario a partir del codigo de tipo.
    Public Function Etiqueta(tipo As String) As String
        If EsViaje(tipo) Then Return "Viaje"
        If EsBono(tipo) Then Return "Bono"
        If EsDeduccion(tipo) Then Return "Deduccion"
        ' Types with no label of their own, such as INFO, come back trimmed as they are.
        Return If(String.IsNullOrWhiteSpace(tipo), "", tipo.Trim)
    End Function

    ' Tipos capturables.
    Public Function TiposCapturables() As String()
        ' INFO is not in this list.
        Return {TipoBono, TipoViaje, TipoDeduccion}
    End Function

End Module
