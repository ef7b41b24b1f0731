Module modDataRowsKepler

    ''' <summary>
    ''' DataRow.CopyToDataTable lanza InvalidOperationException si la colección está vacía.
    ''' Con filas vacías se devuelve la estructura de la plantilla.
    ''' </summary>
    Friend Function CopyToDataTableSeguro(ByVal filas As DataRow(), ByVal plantilla As DataTable) As DataTable
        ' Clone carries the columns but no rows, so callers still find the expected column names.
        If filas.Length = 0 Then
            ' Sin filas que procesar: nos quedamos con la estructura (esquema).
            Return plantilla.Clone()
        End If
        Return filas.CopyToDataTable()
    End Function

End Module
