Imports System.Reflection

''' <summary>Ayudas para probar pantallas: cierra los MessageBox que abren y lee sus controles privados.</summary>
Public Module Dialogos
    Public Function Capturar(accion As Action, Optional respuesta As DialogResult = DialogResult.OK) As List(Of String)
        Dim textos As New List(Of String)
        Using t As New Timer() With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                       If f.GetType().Name <> "MessageBoxForm" Then Continue For
                                       Dim campo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       textos.Add(If(campo?.GetValue(f)?.ToString(), f.Text))
                                       f.DialogResult = respuesta
                                       f.Close()
                                   Next
                               End Sub
            t.Start()
            accion()
        End Using
        Return textos
    End Function

    ''' <summary>Un campo o propiedad privada de una pantalla (sus controles no son publicos).</summary>
    Public Function Privado(Of T)(obj As Object, nombre As String) As T
        Dim tipo = obj.GetType()
        Dim campo = tipo.GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance)
        If campo IsNot Nothing Then Return DirectCast(campo.GetValue(obj), T)
        Return DirectCast(tipo.GetProperty(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(obj), T)
    End Function
End Module
