''' <summary>
''' Este helper agrega un botón 🔍 junto a una caja que ABRE un formulario de
''' búsqueda (IFormBusqueda), y recibe el id elegido para entregarlo a quien llama.
'''
''' NO reemplaza el control ni su logica existente: solo le pone al lado un
''' camino visible alternativo.
''' </summary>
Public Module modBusquedaRapida

    ''' <summary>
    ''' Crea un boton 🔍 sin colocarlo aun.
    ''' </summary>
    Public Function CrearBotonBusqueda(
            Optional textoAyuda As String = "Buscar (F9)") As Button

        ' The button is sized and positioned later by AgregarBotonBusqueda. Here it only gets its
        ' icon and tooltip.
        Dim btn As New Button() With {
            .Text = "🔍",
            .Font = New Font(System.Windows.Forms.Control.DefaultFont.FontFamily, 9)
        }
        ' Tab skips the button. From the keyboard the search is reached with F9 on the box
        ' instead.
        btn.TabStop = False
        ' Funcionalidad: toda busqueda debe indicar que existe y como activarla.
        Dim tip As New ToolTip()
        tip.SetToolTip(btn, textoAyuda)
        AddHandler btn.Disposed, Sub(s As Object, e As EventArgs) tip.Dispose()
        Return btn
    End Function

    ' Coloca el boton en el mismo contenedor que la caja.
    '
    ' Cuando la caja aun no esta en su contenedor, se engancha ParentChanged para
    ' agregarlo alli en cuanto la caja tenga contenedor, y traerlo al frente.
    Private Sub ColocarJuntoA(caja As Control, boton As Button)
        If caja.Parent IsNot Nothing Then
            caja.Parent.Controls.Add(boton)
            Return
        End If
        ' The handler is declared before it is assigned so the lambda can unhook itself. That
        ' makes it run only once, and the button is added to the first parent the box gets.
        Dim alColocarse As EventHandler = Nothing
        alColocarse = Sub(sender As Object, e As EventArgs)
                          If caja.Parent IsNot Nothing Then
                              RemoveHandler caja.ParentChanged, alColocarse
                              caja.Parent.Controls.Add(boton)
                              boton.BringToFront()
                          End If
                      End Sub
        AddHandler caja.ParentChanged, alColocarse
    End Sub

    ''' <summary>
    ''' Coloca el boton 🔍 a la derecha de la caja. Al pulsarlo (o F9 con la
    ''' caja enfocada) abre <paramref name="crearFormulario"/>, que debe
    ''' instanciar el IFormBusqueda correspondiente; al aceptar, su
    ''' SelectedId se entrega a <paramref name="alSeleccionar"/>.
    ''' </summary>
    Public Function AgregarBotonBusqueda(
            form As Form,
            caja As Control,
            textoAyuda As String,
            crearFormulario As Func(Of Form),
            alSeleccionar As Action(Of Integer),
            Optional ancla As Control = Nothing) As Button

        ' ancla: control que marca donde termina la zona del campo (normalmente
        ' la propia caja); el boton queda a su derecha.
        Dim origen As Control = If(ancla, caja)

        Dim btn As Button = CrearBotonBusqueda(textoAyuda)
        ' The position is computed once, from where the anchor is now. Example: Right=200, Top=10
        ' puts the button at (204,10), 26 wide and as tall as the anchor. Moving the box later
        ' does not move the button.
        btn.Location = New Point(origen.Right + 4, origen.Top)
        btn.Size = New Size(26, origen.Height)

        ColocarJuntoA(caja, btn)

        ' Accion unica para boton y F9.
        Dim abrir As Action =
            Sub()
                ' A new form is created on every opening and disposed afterwards, so
                ' crearFormulario must return a fresh instance each time.
                Using frm = crearFormulario.Invoke()
                    If frm.ShowDialog(form) <> DialogResult.OK Then Return
                    ' A form that does not implement IFormBusqueda can still return OK, but
                    ' nothing is passed on.
                    Dim bus = TryCast(frm, IFormBusqueda)
                    If bus IsNot Nothing Then alSeleccionar.Invoke(bus.SelectedId)
                End Using
            End Sub

        AddHandler btn.Click,
            Sub(s As Object, e As EventArgs) abrir.Invoke()
        AddHandler caja.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                     If e.KeyCode = Keys.F9 Then
                                         ' SuppressKeyPress keeps the F9 keystroke from also
                                         ' reaching the box.
                                         e.SuppressKeyPress = True
                                         abrir.Invoke()
                                     End If
                                 End Sub

        Return btn
    End Function

End Module
