''' <summary>Acerca de: nombre, version, empresa y descripcion del programa (del ensamblado).</summary>
Public Class AboutBox1
    Inherits Form

    ''' <summary>
    ''' The dialog is built entirely here at load: a top-down flow panel holding one label per
    ''' assembly attribute, then the OK button. The base OnLoad runs last, so Load handlers see the
    ''' finished controls.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        Dim info = My.Application.Info
        Text = "Acerca de " & info.Title
        FormBorderStyle = FormBorderStyle.FixedDialog : MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent : ClientSize = New Size(420, 220)
        Dim lista As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(16)}
        For Each t In {info.ProductName, "Versión " & info.Version.ToString(), info.Copyright, info.CompanyName, info.Description}
            ' A MaximumSize of 380 wide with height 0 makes the AutoSize labels wrap long text,
            ' such as the description, instead of growing past the 420-pixel client width.
            lista.Controls.Add(New Label() With {.Text = t, .AutoSize = True, .MaximumSize = New Size(380, 0), .Margin = New Padding(0, 0, 0, 8)})
        Next
        Dim ok As New Button() With {.Text = "Aceptar", .DialogResult = DialogResult.OK}
        ' DialogResult OK alone only closes the form when it is shown with ShowDialog; the
        ' explicit Close also closes it when it is shown modeless.
        AddHandler ok.Click, Sub() Close()
        lista.Controls.Add(ok)
        AcceptButton = ok
        Controls.Add(lista)
        MyBase.OnLoad(e)
    End Sub
End Class
