Imports System.Reflection

''' <summary>Cierra los MessageBox que abre el codigo del programa y devuelve sus textos.</summary>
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
End Module
