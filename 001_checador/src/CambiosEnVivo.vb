Imports System.Runtime.CompilerServices

''' <summary>
''' Marca global e incremental de "algo cambió en el sistema".
''' ──────────────────────────────────────────────────────────────────────
''' Anotar sube la marca; Marca la lee. Cualquier cambio anotado en el
''' sistema la sube, INDEPENDIENTE de la pantalla en la que estés.
'''
''' Cada formulario puede "suscribirse" a avisos y a su propia actualización:
'''   - hayCapturaViva (opcional): mientras regresa True la captura de ESE
'''     formulario no se pisa (en lugar de recargar el listado pinta el
'''     aviso "hay cambios nuevos" en el título y espera F5).
'''   - Con o sin ella el listado nunca se reconstruye a la mitad de una
'''     captura que la pantalla declare.
'''
''' F5 en la pantalla recarga conservando la selección (Vincular lo activa solo).
''' </summary>
Public Module CambiosEnVivo
    Private _marca As Long = 0

    ''' <summary>Sube la marca global de cambios.</summary>
    Public Sub Anotar()
        ' Interlocked lets Anotar run from any thread.
        Threading.Interlocked.Increment(_marca)
    End Sub

    Public ReadOnly Property Marca As Long
        Get
            ' Interlocked.Read gives an atomic 64-bit read even in a 32-bit process.
            Return Threading.Interlocked.Read(_marca)
        End Get
    End Property

    '=====================================================================
    ' F5 MANUAL
    '=====================================================================

    ''' <summary>
    ''' Engancha SOLO el refresco manual en ESTA pantalla: F5 recarga
    ''' conservando la selección y ya. No se refresca sola al reactivarse;
    ''' según la pantalla se elige si además se refresca sola (Vincular)
    ''' o solo con un F5 discreto como este.
    ''' </summary>
    Public Sub SoloF5(formulario As Form, recargar As Action)
        If formulario Is Nothing OrElse recargar Is Nothing Then Return
        ' A second call on the same form returns here, so no second handler reloads twice per F5.
        If TieneF5(formulario) Then Return
        MarcarQueYaTieneF5(formulario)
        ' KeyPreview lets the form see F5 before the focused child control does.
        formulario.KeyPreview = True
        AddHandler formulario.KeyDown,
            Sub(remitente, e)
                If e.KeyCode = Keys.F5 Then
                    ' Marking the key handled keeps F5 from also reaching the focused control.
                    e.Handled = True
                    Try
                        RecargarConservandoSeleccion(formulario, recargar)
                    Catch
                    End Try
                End If
            End Sub
    End Sub

    '=====================================================================
    ' VINCULAR: F5 + refresco al reactivar
    '=====================================================================

    ''' <summary>
    ''' Llámala una vez por pantalla, al cargarla. Suscribe:
    '''   - F5: recarga conservando la selección.
    '''   - Reactivación: si la marca cambió desde la última carga, la
    '''     pantalla se refresca sin soltar la selección de donde ibas.
    ''' hayCapturaViva (puede omitirse en pantallas sin asistente de
    ''' captura): mientras regrese True, en lugar de recargar, anota
    ''' "hay cambios nuevos" en el título y espera F5.
    ''' Al cerrar la pantalla el título vuelve al original.
    ''' </summary>
    Public Sub Vincular(formulario As Form, recargar As Action, Optional hayCapturaViva As Func(Of Boolean) = Nothing)
        If formulario Is Nothing OrElse recargar Is Nothing Then Return
        MarcarQueYaTieneF5(formulario)
        MarcarQueSeRefrescaSola(formulario)
        ' The title is captured once here. Every reload and the close handler write it back, so
        ' later title changes made by the form are overwritten.
        Dim tituloOriginal As String = formulario.Text
        Dim marcaCapturada As Long = CambiosEnVivo.Marca

        Dim recargarYSincronizar As Action = Sub()
                                                 Dim marcaAntes As Long = CambiosEnVivo.Marca
                                                 Try
                                                     RecargarConservandoSeleccion(formulario, recargar)
                                                 Catch
                                                 Finally
                                                     ' The Finally block syncs the mark even when the
                                                     ' reload throws. A failed reload is therefore not
                                                     ' retried on every later activation, and the title
                                                     ' loses any notice.
                                                     marcaCapturada = marcaAntes
                                                     formulario.Text = tituloOriginal
                                                 End Try
                                             End Sub

        AddHandler formulario.Activated, Sub(a0, a1)
                                             ' This compares against the mark from the last load
                                             ' through this binding. If nothing was noted since
                                             ' then, activating the form does nothing.
                                             If CambiosEnVivo.Marca = marcaCapturada Then Return
                                             ' While a capture is live, only the title changes and
                                             ' marcaCapturada is left as is. Each activation
                                             ' repeats the notice until F5 or a reload after the
                                             ' capture ends.
                                             If Not hayCapturaViva Is Nothing AndAlso hayCapturaViva.Invoke() Then
                                                 formulario.Text = tituloOriginal &
                                                     "   •   hay cambios nuevos — F5 para actualizar"
                                                 Return
                                             End If
                                             recargarYSincronizar.Invoke()
                                         End Sub

        formulario.KeyPreview = True
        AddHandler formulario.KeyDown,
            Sub(remitente, e)
                If e.KeyCode = Keys.F5 Then
                    e.Handled = True
                    recargarYSincronizar.Invoke()
                End If
            End Sub

        ' Closing removes any "hay cambios nuevos" notice from the title.
        AddHandler formulario.FormClosed, Sub(a0, a1) formulario.Text = tituloOriginal
    End Sub

    ' Ledger explícito por formulario (NO una propiedad sobre Form).
    Private ReadOnly seRefrescanSolas As New ConditionalWeakTable(Of Form, Object)

    ''' <summary>Anota que este formulario YA se refresca solo.</summary>
    Private Sub MarcarQueSeRefrescaSola(frm As Form)
        Dim marcador As Object = Nothing
        If seRefrescanSolas.TryGetValue(frm, marcador) Then Return
        ' ConditionalWeakTable.Add throws on a duplicate key; the TryGetValue check avoids that.
        seRefrescanSolas.Add(frm, New Object)
    End Sub

    ''' <summary>True si este formulario se refresca solo al
    ''' reactivarse (vinculado con Vincular).</summary>
    Public Function SeRefrescaSola(frm As Form) As Boolean
        If frm Is Nothing Then Return False
        Dim dummy As Object = Nothing
        Return seRefrescanSolas.TryGetValue(frm, dummy)
    End Function

    '=====================================================================
    ' Control de cobertura: ningún formulario visible sin F5
    '=====================================================================

    ' Ledger explícito por formulario (NO una propiedad sobre Form).
    Private ReadOnly conF5 As New ConditionalWeakTable(Of Form, Object)

    ''' <summary>Anota que este formulario YA tiene su F5 con
    ''' recarga conservando selección.</summary>
    Private Sub MarcarQueYaTieneF5(frm As Form)
        Dim marcador As Object = Nothing
        If conF5.TryGetValue(frm, marcador) Then Return
        conF5.Add(frm, New Object)
    End Sub

    ''' <summary>True si el formulario ya tiene su F5 con
    ''' recarga conservando selección (manual o auto).</summary>
    Public Function TieneF5(frm As Form) As Boolean
        If frm Is Nothing Then Return False
        Dim dummy As Object = Nothing
        Return conF5.TryGetValue(frm, dummy)
    End Function

    ' Ledger explícito por formulario (NO una propiedad sobre Form).
    Private ReadOnly exentas As New ConditionalWeakTable(Of Form, Object)

    ''' <summary>
    ''' Marca declaradamente al formulario para que NO entre al escaneo
    ''' ni al F5 automático. ES LA PUERTA NATURAL para ventanas que no se
    ''' refrescan con F5.
    ''' </summary>
    Public Sub NoAplica(frm As Form)
        If frm Is Nothing Then Return
        Dim marcador As Object = Nothing
        If Not exentas.TryGetValue(frm, marcador) Then
            exentas.Add(frm, New Object)
        End If
        ' Exempt forms also count as having F5, so AplicarF5Automatico skips them and
        ' DeberiaTenerF5 is False.
        MarcarQueYaTieneF5(frm)
    End Sub

    ''' <summary>True si el formulario está exento del escaneo/F5 auto.</summary>
    Public Function EstaExenta(frm As Form) As Boolean
        If frm Is Nothing Then Return False
        Dim dummy As Object = Nothing
        Return exentas.TryGetValue(frm, dummy)
    End Function

    ''' <summary>True si la pantalla es de listado (tiene grid grande) y
    ''' NO está exenta: debe contar con F5.</summary>
    Public Function DeberiaTenerF5(frm As Form) As Boolean
        Return frm IsNot Nothing AndAlso Not EstaExenta(frm) AndAlso EsPantallaDeListado(frm)
    End Function

    ''' <summary>
    ''' Pone el F5 (con recarga conservando selección) a una pantalla sin
    ''' F5: busca por reflexión un método de carga conocido sin parámetros;
    ''' si no lo encuentra, en pantallas de listado usa un botón visible de
    ''' relectura (actualizar, refrescar, consultar, buscar, filtrar). Si no
    ''' hay ninguno, la pantalla queda sin F5.
    ''' </summary>
    Public Sub AplicarF5Automatico(frm As Form)
        If frm Is Nothing OrElse TieneF5(frm) Then Return
        Dim recargar = ComoSeRecarga(frm)
        If recargar Is Nothing Then Return
        MarcarQueYaTieneF5(frm)
        frm.KeyPreview = True
        AddHandler frm.KeyDown,
            Sub(remitente, e)
                If e.KeyCode = Keys.F5 Then
                    e.Handled = True
                    Try
                        RecargarConservandoSeleccion(frm, recargar)
                    Catch
                    End Try
                End If
            End Sub
    End Sub

    ' ── ¿Cómo se recarga? ─────────────────────────────────────────────
    Private ReadOnly NombresDeCarga() As String = {
        "Cargar", "CargarDatos", "CargarTodo", "CargarLista", "CargarRegistros",
        "Recargar", "RecargarDatos", "Refrescar", "CargarCatalogos", "CargarCombos"}
    Private ReadOnly PalabrasDeRelectura() As String = {
        "actualizar", "refrescar", "consultar", "buscar", "filtrar"}

    Private Function ComoSeRecarga(frm As Form) As Action
        For Each nombre In NombresDeCarga
            Dim metodo = frm.GetType().GetMethod(
                nombre,
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or
                Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.FlattenHierarchy,
                Nothing, Type.EmptyTypes, Nothing)
            ' Only parameterless Subs match; a Function with the same name is skipped. The order
            ' of NombresDeCarga is the priority, so Cargar wins over Recargar.
            If Not metodo Is Nothing AndAlso metodo.ReturnType Is GetType(Void) Then
                Return Sub() metodo.Invoke(frm, Nothing)
            End If
        Next
        Dim boton = BotonDeRelectura(frm)
        If boton Is Nothing Then Return Nothing
        Return Sub()
                   ' This is checked again at press time, because the button may be disabled or
                   ' hidden after it was found.
                   If boton.Enabled AndAlso boton.Visible Then boton.PerformClick()
               End Sub
    End Function

    Private Function BotonDeRelectura(frm As Form) As Button
        If Not EsPantallaDeListado(frm) Then Return Nothing
        Dim botones = TodosLosControles(frm).OfType(Of Button)().
            Where(Function(b) b.Visible AndAlso b.Enabled AndAlso Not String.IsNullOrEmpty(b.Text)).
            ToList()
        For Each palabra In PalabrasDeRelectura
            Dim encontrado = botones.FirstOrDefault(
                Function(b) b.Text.ToLowerInvariant().Contains(palabra) AndAlso
                            Not b.Text.ToLowerInvariant().Contains("aplicar"))
            If Not encontrado Is Nothing Then Return encontrado
        Next
        Return Nothing
    End Function

    Private Function EsPantallaDeListado(frm As Form) As Boolean
        Return TodosLosControles(frm).OfType(Of DataGridView)().
            Any(Function(g) g.Width >= 300 AndAlso g.Height >= 120)
    End Function

    Private Iterator Function TodosLosControles(raiz As Control) As IEnumerable(Of Control)
        For Each ctl As Control In raiz.Controls
            Yield ctl
            If ctl.HasChildren Then
                ' The walk is depth-first, with a parent before its children.
                For Each hijo In TodosLosControles(ctl)
                    Yield hijo
                Next
            End If
        Next
    End Function

    Private Sub RecargarConservandoSeleccion(contenedor As Control, recargar As Action)
        Dim combos = TodosLosCombos(contenedor).ToList()
        ' Selections are read before recargar runs, because rebinding the data resets them. The
        ' dictionaries are keyed by control instance.
        Dim seleccionesDeCombo = combos.ToDictionary(Function(c) c, Function(c) c.SelectedValue)
        Dim grids = TodasLasRejillas(contenedor).ToList()
        Dim filasDeGrid = grids.ToDictionary(Function(g) g, New Func(Of DataGridView, Object)(AddressOf LlaveDeFilaActual))
        recargar()
        For Each combo In combos
            Dim anterior = seleccionesDeCombo(combo)
            If anterior Is Nothing Then Continue For
            ' Only data-bound combos are restored. An empty previous value or an unchanged one is
            ' skipped.
            If combo.DataSource Is Nothing Then Continue For
            If Object.Equals(combo.SelectedValue, anterior) Then Continue For
            Try
                ' A value that is no longer in the list can throw. Ignoring it lets the other
                ' combos and the grids still be restored.
                combo.SelectedValue = anterior
            Catch ex As Exception
            End Try
        Next
        For Each grid In grids
            DevolverFilaActual(grid, filasDeGrid(grid))
        Next
    End Sub

    Private Function LlaveDeFilaActual(grid As DataGridView) As Object
        Try
            If grid.CurrentRow Is Nothing OrElse grid.Columns.Count = 0 Then Return Nothing
            ' The row key is the value in the first column, visible or not. For example, if column
            ' 0 holds an id of 42, the row with 42 is selected again after the reload.
            Return grid.CurrentRow.Cells(0).Value
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub DevolverFilaActual(grid As DataGridView, llave As Object)
        ' A null or DBNull key means there was no current row or no key to find.
        If llave Is Nothing OrElse llave Is DBNull.Value Then Return
        Try
            If Object.Equals(LlaveDeFilaActual(grid), llave) Then Return
            For Each fila As DataGridViewRow In grid.Rows
                If fila.IsNewRow Then Continue For
                If Object.Equals(fila.Cells(0).Value, llave) Then
                    ' CurrentCell has to be a visible cell, so the first visible column is used.
                    ' With no visible column, the row is not selected.
                    Dim columnaVisible = grid.Columns.Cast(Of DataGridViewColumn)().
                        FirstOrDefault(Function(c) c.Visible)
                    If columnaVisible Is Nothing Then Return
                    grid.CurrentCell = fila.Cells(columnaVisible.Index)
                    Return
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Iterator Function TodasLasRejillas(contenedor As Control) As IEnumerable(Of DataGridView)
        For Each ctl As Control In contenedor.Controls
            If TypeOf ctl Is DataGridView Then
                Yield DirectCast(ctl, DataGridView)
            End If
            If ctl.HasChildren Then
                For Each g In TodasLasRejillas(ctl)
                    Yield g
                Next
            End If
        Next
    End Function

    Private Iterator Function TodosLosCombos(contenedor As Control) As IEnumerable(Of ComboBox)
        For Each ctl As Control In contenedor.Controls
            If TypeOf ctl Is ComboBox Then
                Yield DirectCast(ctl, ComboBox)
            End If
            If ctl.HasChildren Then
                For Each c In TodosLosCombos(ctl)
                    Yield c
                Next
            End If
        Next
    End Function
End Module
