Module modTopeDeudas

    ''' <summary>
    ''' Un salario no alcanza para todos los abonos a la vez, asi que se jala en
    ''' orden: primero las deducciones, luego los adelantos, y al final el
    ''' prestamo con abonos, todo sin rebasar lo disponible. Lo que no cabe queda
    ''' registrado como no cobrado o pospuesto. Nunca baja de cero.
    ''' </summary>
    Friend Function RepartirDescuentos(disponible As Decimal,
                                       deduccionesSugeridas As Decimal,
                                       adelantosPendientes As IEnumerable(Of Decimal),
                                       prestamoSugerido As Decimal) As RepartoDeudas

        Dim r As New RepartoDeudas()

        ' Negative inputs are clamped to zero, so no field of the result can be negative.
        If disponible < 0D Then disponible = 0D
        If deduccionesSugeridas < 0D Then deduccionesSugeridas = 0D
        If prestamoSugerido < 0D Then prestamoSugerido = 0D

        ' Las deducciones nunca rebasan lo disponible.
        r.Deducciones = Math.Min(deduccionesSugeridas, disponible)
        ' For example, with 1000 available and 1200 in deductions, 1000 is charged, 200 is not
        ' charged, and nothing is left for advances or the loan.
        r.DeduccionesNoCobradas = deduccionesSugeridas - r.Deducciones
        disponible -= r.Deducciones

        ' Adelantos pendientes en orden de llegada: el que cabe se cobra completo y
        ' el que no cabe se pospone entero.
        If adelantosPendientes IsNot Nothing Then
            For Each adelanto In adelantosPendientes
                If adelanto <= 0D Then Continue For
                ' Advances are never split. A later smaller advance can still fit after a larger
                ' one is postponed. For example, with 500 left, advances of 800 and 300 give 300
                ' charged and 800 postponed.
                If adelanto <= disponible Then
                    r.Adelantos += adelanto
                    disponible -= adelanto
                Else
                    r.AdelantosPospuestos += adelanto
                End If
            Next
        End If

        ' El prestamo con abonos se ajusta a lo que sobro.
        r.Prestamos = Math.Min(prestamoSugerido, disponible)
        ' Unlike advances, the loan can be charged partially, with the rest postponed.
        r.PrestamosPospuestos = prestamoSugerido - r.Prestamos
        disponible -= r.Prestamos

        r.Sobrante = disponible
        Return r
    End Function

    ''' <summary>
    ''' Reparte un tope entre varias deudas en el orden en que llegan. Devuelve el
    ''' monto a descontar de cada deuda, en el mismo orden de la entrada, sin
    ''' pasarse del tope. Los importes cero o negativos se devuelven tal cual.
    ''' </summary>
    Friend Function RepartirEnOrden(importes As IList(Of Decimal), tope As Decimal) As List(Of Decimal)

        Dim salida As New List(Of Decimal)
        If importes Is Nothing Then Return salida

        Dim restante As Decimal = If(tope < 0D, 0D, tope)

        For Each importe In importes

            ' Zero and negative amounts pass through and do not use up the cap.
            If importe <= 0D Then

                salida.Add(importe)

            Else

                ' Debts are split at the cap. For example, a cap of 500 over 300, 400 and 100
                ' gives 300, 200 and 0.
                Dim aCobrar As Decimal = Math.Min(importe, restante)
                salida.Add(aCobrar)
                restante -= aCobrar

            End If

        Next

        Return salida

    End Function

    ''' <summary>Reparto de los descuentos de un renglon.</summary>
    Friend Structure RepartoDeudas
        Public Deducciones As Decimal
        Public DeduccionesNoCobradas As Decimal
        Public Adelantos As Decimal
        Public AdelantosPospuestos As Decimal
        Public Prestamos As Decimal
        Public PrestamosPospuestos As Decimal
        Public Sobrante As Decimal

        Public ReadOnly Property HuboTope As Boolean
            Get
                ' Sobrante plays no part here. Only amounts that were not charged count as hitting
                ' the cap.
                Return DeduccionesNoCobradas > 0D OrElse
                       AdelantosPospuestos > 0D OrElse
                       PrestamosPospuestos > 0D
            End Get
        End Property
    End Structure

End Module
