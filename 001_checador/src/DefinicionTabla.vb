Imports MySql.Data.MySqlClient

' Definicion de una tabla: su CREATE, columnas, indices y acciones posteriores.
Public Class DefinicionTabla
    Public Property Nombre As String
    Public Property CreateSql As String
    Public Property Columnas As New Dictionary(Of String, String)
    Public Property Indices As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps an index name to its columns in order, as AsegurarIndiceUnicoSiFalta expects.
    ''' </summary>
    Public Property IndicesUnicos As New Dictionary(Of String, String())
    ''' <summary>
    ''' Nothing means there are no follow-up actions, so callers must check for it.
    ''' </summary>
    Public Property PostAlterAcciones As Action(Of MySqlConnection) = Nothing
End Class
