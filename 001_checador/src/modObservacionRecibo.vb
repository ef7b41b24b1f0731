'***************************************************************
'* Que se imprime en el recibo de nomina para cada observacion
'* de una percepcion (viaje o bono).
'*
'* ParaRecibo deja fuera las observaciones internas (las que
'* empiezan con un prefijo fijo). SinQuienAutorizo quita de las
'* observaciones "Autorizado ..." el " — usuario" que va al final.
'***************************************************************
Public Module modObservacionRecibo

    ' Separador con el que se pega a quien autoriza.
    Private Const SEPARADOR_USUARIO As String = " — "

    ' Prefijos de observaciones internas que el recibo nunca muestra
    ' (coincidencia sin importar mayusculas).
    Private ReadOnly PrefijosInternos() As String = {"Dado de baja", "Autorizado", "No aplica"}

    '''<summary>
    ''' Devuelve la observacion tal como debe salir en el recibo, o "" si es
    ''' algo de captura interna que no le interesa al trabajador.
    '''</summary>
    Public Function ParaRecibo(observacion As String) As String
        If String.IsNullOrWhiteSpace(observacion) Then Return ""

        ' Las notas internas se quedan fuera del recibo.
        Dim o As String = observacion.TrimStart
        ' Matching is done after TrimStart and ignores case. An "Autorizado ..." note is dropped
        ' whole here, while SinQuienAutorizo keeps it and only strips the user.
        For Each p As String In PrefijosInternos
            If o.StartsWith(p, StringComparison.OrdinalIgnoreCase) Then Return ""
        Next

        ' The original text is returned, leading spaces included.
        Return observacion
    End Function

    '''<summary>
    ''' Que observacion se imprime para una percepcion (viaje o bono).
    ''' Por default NO se muestra quien la autoriza; pasando
    ''' mostrarQuienAutorizo = True se imprime la observacion completa,
    ''' tal cual se guardo, con el nombre incluido.
    ''' </summary>
    Public Function ParaReciboPercepcion(observacion As String, Optional mostrarQuienAutorizo As Boolean = False) As String
        If String.IsNullOrWhiteSpace(observacion) Then Return ""
        Dim o As String = observacion.Trim

        ' Even the full version comes back trimmed.
        If mostrarQuienAutorizo Then Return o

        Return SinQuienAutorizo(o)
    End Function

    '''<summary>
    ''' En las observaciones que empiezan con "Autorizado", quita lo que va
    ''' despues del ultimo " — " (quien autorizo) y deja el resto. Las demas
    ''' observaciones salen completas.
    '''</summary>
    Public Function SinQuienAutorizo(observacion As String) As String
        If String.IsNullOrWhiteSpace(observacion) Then Return ""
        Dim o As String = observacion.Trim

        If Not o.StartsWith("Autorizado", StringComparison.OrdinalIgnoreCase) Then
            Return o
        End If

        ' Se separa por el ULTIMO " — ": el texto anterior pudiera llevar el separador.
        Dim pos As Integer = o.LastIndexOf(SEPARADOR_USUARIO, StringComparison.Ordinal)
        If pos < 0 Then Return o

        ' "Autorizado — ruta extra — usuario" becomes "Autorizado — ruta extra".
        Return o.Substring(0, pos).TrimEnd
    End Function

End Module
