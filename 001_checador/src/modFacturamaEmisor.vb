' Reads and updates the payroll fiscal issuer settings in MySQL through a connection passed in;
' none of these methods opens or closes it. ObtenerEmisorParaPrenomina finds the prenomina's
' branch, tries the active issuer mapped to that branch, then the default issuer, and otherwise
' returns Nothing with a reason in motivo. Every reader selects the shared CAMPOS list and builds
' the result in LeerUno, which reads columns by position. MarcarComoDefault and AsignarSucursal
' write the default flag and the branch mapping that this lookup reads.
Imports MySql.Data.MySqlClient

''' <summary>
''' Acceso a datos de nomina_fiscal_config (emisores) y
''' nomina_fiscal_emisor_sucursal (mapeo sucursal -> emisor).
''' </summary>
Module modFacturamaEmisor

    Public Class DatosEmisor
        Public Property Id As Integer
        Public Property Rfc As String
        Public Property Nombre As String
        Public Property RegimenFiscal As String
        Public Property CodigoPostalExpedicion As String
        Public Property RegistroPatronal As String
        Public Property Serie As String
        Public Property CurpEmisor As String
        Public Property FacturamaUsuario As String
        Public Property FacturamaPassword As String
        Public Property Sandbox As Boolean
        Public Property EsDefault As Boolean
        Public Property CsdCargadoFecha As Date?
    End Class

    ''' <summary>
    ''' The column order must match the ordinals used in LeerUno. The text columns are wrapped in
    ''' IFNULL so GetString never sees NULL; csd_cargado_fecha is left nullable and checked there.
    ''' </summary>
    Private Const CAMPOS As String =
        "id, IFNULL(rfc_emisor,''), IFNULL(nombre_emisor,''), IFNULL(regimen_fiscal_emisor,''), " &
        "IFNULL(codigo_postal_expedicion,''), IFNULL(registro_patronal,''), IFNULL(serie,''), " &
        "IFNULL(curp_emisor,''), IFNULL(facturama_usuario,''), IFNULL(facturama_password,''), " &
        "facturama_sandbox, es_default, csd_cargado_fecha"

    ''' <summary>
    ''' Resuelve el emisor a usar para timbrar el recibo de una prenomina,
    ''' siguiendo la jerarquia: sucursal asignada -> emisor default.
    ''' Si no puede decidir (ningun emisor asignado ni default), devuelve
    ''' Nothing y deja en 'motivo' un mensaje accionable, en lugar de elegir uno al
    ''' azar: timbrar a nombre del RFC equivocado es un problema fiscal real.
    ''' </summary>
    Public Function ObtenerEmisorParaPrenomina(cn As MySqlConnection, idPrenomina As Integer,
                                               ByRef motivo As String) As DatosEmisor
        Dim idSucursal As Integer = 0
        ' A missing prenomina makes ExecuteScalar return Nothing and a NULL branch returns 0;
        ' either way idSucursal stays 0 and the branch lookup is skipped.
        Using cmd As New MySqlCommand("SELECT IFNULL(id_sucursal,0) FROM prenominas WHERE id=@id", cn)
            cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idPrenomina
            Dim v = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso v IsNot DBNull.Value Then idSucursal = Convert.ToInt32(v)
        End Using

        If idSucursal > 0 Then
            ' An issuer mapped to the branch but inactive is not returned, so the lookup falls
            ' through to the default instead of failing.
            Dim porSucursal = LeerUno(cn,
                "SELECT " & CAMPOS & " FROM nomina_fiscal_config c " &
                "INNER JOIN nomina_fiscal_emisor_sucursal es ON es.id_config = c.id " &
                "WHERE es.id_sucursal = @s AND c.activo = 1 LIMIT 1",
                Sub(cmd) cmd.Parameters.Add("@s", MySqlDbType.Int32).Value = idSucursal)
            If porSucursal IsNot Nothing Then Return porSucursal
        End If

        Dim defecto = ObtenerEmisorDefault(cn)
        If defecto IsNot Nothing Then Return defecto

        ' Sin default explicito: no se adivina, se explica por que.
        Dim cantidad = ContarEmisoresActivos(cn)
        ' The count picks the message: 0 means nothing is configured; for example, 3 means issuers
        ' exist but none can be chosen.
        If cantidad = 0 Then
            motivo = "No hay ningún emisor fiscal configurado y activo. Captúralo en el Módulo Fiscal antes de timbrar."
        Else
            motivo = $"Hay {cantidad} emisor(es) configurados pero ninguno está marcado como predeterminado, y la sucursal de esta prenómina no tiene emisor asignado. Asigna la sucursal a su emisor o marca uno como predeterminado en el Módulo Fiscal — no se elige uno al azar porque timbraría a nombre del RFC equivocado."
        End If
        Return Nothing
    End Function

    Public Function ObtenerEmisorDefault(cn As MySqlConnection) As DatosEmisor
        ' An inactive issuer is never returned as default, even if its es_default flag is set.
        Return LeerUno(cn,
            "SELECT " & CAMPOS & " FROM nomina_fiscal_config WHERE activo=1 AND es_default=1 LIMIT 1", Nothing)
    End Function

    Public Function ObtenerEmisorPorId(cn As MySqlConnection, idConfig As Integer) As DatosEmisor
        ' Unlike the other lookups, this one does not filter on activo, so inactive issuers are
        ' returned too.
        Return LeerUno(cn,
            "SELECT " & CAMPOS & " FROM nomina_fiscal_config WHERE id=@id LIMIT 1",
            Sub(cmd) cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idConfig)
    End Function

    Public Function ContarEmisoresActivos(cn As MySqlConnection) As Integer
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM nomina_fiscal_config WHERE activo=1", cn)
            ' COUNT(*) always returns one row, so the conversion gets a number even when the table
            ' is empty.
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Marca el emisor como default desactivando el default que pudiera
    ''' existir. Corre en transaccion.</summary>
    Public Sub MarcarComoDefault(cn As MySqlConnection, idConfig As Integer)
        ' Clearing every flag and setting the new one share a transaction, so readers never see
        ' the two steps half done. If idConfig matches no row, the commit still runs and leaves no
        ' default.
        Using tx = cn.BeginTransaction()
            Try
                Using cmd As New MySqlCommand("UPDATE nomina_fiscal_config SET es_default=0 WHERE es_default<>0", cn, tx)
                    cmd.ExecuteNonQuery()
                End Using
                Using cmd As New MySqlCommand("UPDATE nomina_fiscal_config SET es_default=1 WHERE id=@id", cn, tx)
                    cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = idConfig
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            Catch
                ' Rolling back restores the previous default before the error is rethrown to the
                ' caller.
                tx.Rollback()
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>Asigna una sucursal al emisor; si ya estaba asignada,
    ''' transferirla a este emisor.</summary>
    Public Sub AsignarSucursal(cn As MySqlConnection, idSucursal As Integer, idConfig As Integer)
        ' On a duplicate key the existing row gets the new id_config and timestamp instead of a
        ' second row being added, which moves the branch to this issuer.
        Using cmd As New MySqlCommand(
            "INSERT INTO nomina_fiscal_emisor_sucursal (id_sucursal, id_config, updated_at) " &
            "VALUES (@s, @c, NOW()) ON DUPLICATE KEY UPDATE id_config=VALUES(id_config), " &
            "updated_at=NOW()", cn)
            cmd.Parameters.Add("@s", MySqlDbType.Int32).Value = idSucursal
            cmd.Parameters.Add("@c", MySqlDbType.Int32).Value = idConfig
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function LeerUno(cn As MySqlConnection, sql As String,
                             prepararParametros As Action(Of MySqlCommand)) As DatosEmisor
        Using cmd As New MySqlCommand(sql, cn)
            ' Queries without parameters pass Nothing here.
            If prepararParametros IsNot Nothing Then prepararParametros(cmd)
            Using dr = cmd.ExecuteReader()
                ' No row gives Nothing, which the callers treat as "not found".
                If Not dr.Read() Then Return Nothing
                Dim e As New DatosEmisor With {
                    .Id = dr.GetInt32(0), .Rfc = dr.GetString(1), .Nombre = dr.GetString(2),
                    .RegimenFiscal = dr.GetString(3), .CodigoPostalExpedicion = dr.GetString(4),
                    .RegistroPatronal = dr.GetString(5), .Serie = dr.GetString(6),
                    .CurpEmisor = dr.GetString(7), .FacturamaUsuario = dr.GetString(8),
                    .FacturamaPassword = dr.GetString(9), .Sandbox = dr.GetInt32(10) <> 0,
                    .EsDefault = dr.GetInt32(11) <> 0
                }
                ' The CType gives the If a Date? type; a bare Nothing would become an empty Date
                ' instead of null.
                e.CsdCargadoFecha = If(dr.IsDBNull(12), CType(Nothing, Date?), dr.GetDateTime(12))
                Return e
            End Using
        End Using
    End Function
End Module
