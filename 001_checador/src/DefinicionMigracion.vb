Imports MySql.Data.MySqlClient

''' <summary>
''' Describes one migration: either a list of SQL statements, or a conditional action keyed on a
''' table and column.
''' </summary>
Public Class DefinicionMigracion

    Public Property Id As String
    Public Property VersionApp As String
    Public Property NumeroEsquema As Integer

    Public Property Descripcion As String

    ' Modo general: lista de sentencias SQL a ejecutar.
    Public Property Sqls As String() = New String() {}

    ' Modo condicional previo (compatibilidad con tablas legacy).
    Public Property TablaClave As String = ""
    Public Property ColumnaClave As String = ""
    Public Property AccionCondicional As Action(Of MySqlConnection) = Nothing

End Class
