Imports System.Reflection

''' <summary>Ayudas para probar pantallas: cierra los MessageBox que abren y lee sus controles privados.</summary>
Public Module Dialogos
    Public Function Capturar(accion As Action, Optional respuesta As DialogResult = DialogResult.OK, Optional dialogo As Action(Of Form) = Nothing) As List(Of String)
        Dim textos As New List(Of String)
        Dim atendidos As New HashSet(Of Form)
        Using t As New Timer() With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                       If f.GetType().Name <> "MessageBoxForm" Then
                                           ' Otro dialogo modal (captura de la pantalla): lo llena la prueba.
                                           If dialogo IsNot Nothing AndAlso f.Modal AndAlso f.Visible AndAlso atendidos.Add(f) Then dialogo(f)
                                           Continue For
                                       End If
                                       ' Una sola respuesta por aviso: cerrarlo dos veces deja sin mostrar el siguiente bajo Mono.
                                       If Not atendidos.Add(f) Then Continue For
                                       Dim campo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       textos.Add(If(campo?.GetValue(f)?.ToString(), f.Text))
                                       f.DialogResult = respuesta
                                   Next
                               End Sub
            t.Start()
            accion()
        End Using
        Return textos
    End Function

    ''' <summary>Responde un dialogo de abrir o guardar archivo con la ruta dada (se escribe en su nombre de archivo).</summary>
    Public Function Archivo(ruta As String) As Action(Of Form)
        Return Sub(d)
                   Dim todos As Func(Of Control, IEnumerable(Of Control)) = Nothing
                   todos = Function(c) {c}.Concat(c.Controls.Cast(Of Control)().SelectMany(todos))
                   todos(d).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = ruta
                   DirectCast(d.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    ''' <summary>Las filas de una rejilla, cada una con las columnas dadas unidas por "|".</summary>
    Public Function Filas(grid As DataGridView, ParamArray columnas() As String) As String()
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|", columnas.Select(Function(c) Convert.ToString(r.Cells(c).Value)))).ToArray()
    End Function

    ''' <summary>Un campo o propiedad privada de una pantalla (sus controles no son publicos).</summary>
    Public Function Privado(Of T)(obj As Object, nombre As String) As T
        Dim tipo = obj.GetType()
        Dim campo = tipo.GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance)
        If campo IsNot Nothing Then Return DirectCast(campo.GetValue(obj), T)
        Return DirectCast(tipo.GetProperty(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(obj), T)
    End Function

    ''' <summary>Llama un metodo privado de una pantalla (PerformClick no llega a algunos botones bajo Mono).</summary>
    Public Function Llamar(obj As Object, nombre As String, ParamArray args() As Object) As Object
        Dim m = obj.GetType().GetMethods(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).
            First(Function(x) x.Name = nombre AndAlso x.GetParameters().Length = args.Length)
        Return m.Invoke(obj, args)
    End Function

    ''' <summary>Pulsa un boton por su manejador.</summary>
    Public Sub Pulsar(obj As Object, boton As String)
        Llamar(obj, boton & "_Click", Nothing, EventArgs.Empty)
    End Sub
End Module

''' <summary>Vista previa de impresion: cuantas hojas da el documento que la pantalla mostro.</summary>
Public Module Impresion
    Public Function Hojas(doc As Drawing.Printing.PrintDocument) As Integer
        Dim pc As New Drawing.Printing.PreviewPrintController()
        doc.PrintController = pc
        doc.Print()
        Return pc.GetPreviewPageInfo().Length
    End Function

    ''' <summary>Responde a la vista previa (PrintPreviewDialog) que abre la accion: cuenta sus hojas y la cierra.</summary>
    Public Function HojasDeLaVistaPrevia(accion As Action, ByRef nombre As String) As Integer
        Dim hojasVistas = -1, nombreVisto = ""
        Dim msgs = Dialogos.Capturar(accion, dialogo:=Sub(d)
                                                          Dim vp = TryCast(d, PrintPreviewDialog)
                                                          If vp Is Nothing Then Return
                                                          nombreVisto = vp.Document.DocumentName
                                                          hojasVistas = Hojas(vp.Document)
                                                          vp.Close()
                                                      End Sub)
        Assert.True(msgs.Count = 0, String.Join("|", msgs))
        nombre = nombreVisto
        Return hojasVistas
    End Function
End Module
