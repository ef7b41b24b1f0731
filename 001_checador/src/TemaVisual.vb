''' <summary>Un juego de colores del sistema (predefinido o guardado en temas_visuales).</summary>
Public Class TemaConfig
    Public Property Id As Integer
    Public Property Nombre As String = ""
    Public Property EsSistema As Boolean
    ''' <summary>
    ''' The initializers give every new TemaConfig the default palette, so Verde and Grafito keep
    ''' the default TextoPrincipal, Borde, Peligro and Alerta.
    ''' </summary>
    Public Property Primario As Color = ColorTranslator.FromHtml("#172A4A")
    Public Property Secundario As Color = ColorTranslator.FromHtml("#2C7BE5")
    Public Property Acento As Color = ColorTranslator.FromHtml("#00B98C")
    Public Property FondoClaro As Color = ColorTranslator.FromHtml("#EEF4FB")
    Public Property TextoPrincipal As Color = ColorTranslator.FromHtml("#1F2937")
    Public Property Borde As Color = ColorTranslator.FromHtml("#CBD5E1")
    Public Property FilaAlterna As Color = ColorTranslator.FromHtml("#F1F5FE")
    Public Property Peligro As Color = ColorTranslator.FromHtml("#B91C1C")
    Public Property Alerta As Color = ColorTranslator.FromHtml("#D97706")
    Public Property FondoMdi As Color = ColorTranslator.FromHtml("#DCE6F1")
End Class

''' <summary>
''' Tema activo de la aplicacion: colores y fuentes que las pantallas toman al cargar
''' (AplicarTema). El tema activo se guarda en empresa_configuracion.tema_*.
''' </summary>
Public Module TemaVisual
    ''' <summary>
    ''' The active palette, read directly by every styling method and changed only by CargarTema.
    ''' Controls already styled keep their old colours until styled again. TextoSuave is derived and
    ''' has no TemaConfig property.
    ''' </summary>
    Public Primario, Secundario, Acento, FondoClaro, FondoMdi, TextoPrincipal, TextoSuave,
           Borde, FilaAlterna, Peligro, Alerta As Color
    Public FuenteBase As New Font("Segoe UI", 9.0F)
    Public FuenteNegrita As New Font("Segoe UI", 9.0F, FontStyle.Bold)

    ''' <summary>
    ''' The module's shared constructor loads the defaults on first access, so the colours are never
    ''' Color.Empty.
    ''' </summary>
    Sub New()
        CargarTema(New TemaConfig())
    End Sub

    ''' <summary>
    ''' Returns new instances on every call, so callers such as CargarTemaActivo can change one
    ''' without affecting later lists.
    ''' </summary>
    Public Function TemasPredet() As List(Of TemaConfig)
        Return New List(Of TemaConfig) From {
            New TemaConfig With {.Nombre = "Predeterminado", .EsSistema = True},
            New TemaConfig With {.Nombre = "Verde", .EsSistema = True,
                .Primario = HexAColor("#14532D"), .Secundario = HexAColor("#16A34A"), .Acento = HexAColor("#0EA5E9"),
                .FondoClaro = HexAColor("#F0FDF4"), .FilaAlterna = HexAColor("#ECFDF5"), .FondoMdi = HexAColor("#DCFCE7")},
            New TemaConfig With {.Nombre = "Grafito", .EsSistema = True,
                .Primario = HexAColor("#1F2937"), .Secundario = HexAColor("#4B5563"), .Acento = HexAColor("#F59E0B"),
                .FondoClaro = HexAColor("#F3F4F6"), .FilaAlterna = HexAColor("#F9FAFB"), .FondoMdi = HexAColor("#E5E7EB")}}
    End Function

    ''' <summary>"#RRGGBB" (o "RRGGBB") a Color; lanza FormatException si no es valido.</summary>
    Public Function HexAColor(hex As String) As Color
        ' Nothing becomes "". Whitespace and any leading "#" characters are removed, and the
        ' three-digit form is rejected.
        Dim h = If(hex, "").Trim().TrimStart("#"c)
        If h.Length <> 6 OrElse Not h.All(Function(c) Uri.IsHexDigit(c)) Then
            Throw New FormatException("Color no valido: " & hex)
        End If
        ' Alpha is forced to 255: "#2C7BE5" gives &H2C7BE5 Or &HFF000000, an opaque colour.
        Return Color.FromArgb(Convert.ToInt32(h, 16) Or &HFF000000)
    End Function

    Public Function ColorAHex(c As Color) As String
        ' Alpha is dropped and digits are uppercase, so opaque colours round-trip through
        ' HexAColor.
        Return "#" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
    End Function

    Public Sub CargarTema(t As TemaConfig)
        Primario = t.Primario : Secundario = t.Secundario : Acento = t.Acento
        FondoClaro = t.FondoClaro : FondoMdi = t.FondoMdi : TextoPrincipal = t.TextoPrincipal
        Borde = t.Borde : FilaAlterna = t.FilaAlterna : Peligro = t.Peligro : Alerta = t.Alerta
        ' Each channel is (c + 510) \ 3 - 40, so the result always stays within 130 to 215. The
        ' default #1F2937 gives (541\3-40, 551\3-40, 565\3-40) = (140, 143, 148).
        TextoSuave = Color.FromArgb((t.TextoPrincipal.R + 2 * 255) \ 3 - 40, (t.TextoPrincipal.G + 2 * 255) \ 3 - 40, (t.TextoPrincipal.B + 2 * 255) \ 3 - 40)
    End Sub

    ''' <summary>
    ''' AplicarTema never calls this, so each button must be styled explicitly; it also uses
    ''' FuenteNegrita, which is not changed by CargarTema.
    ''' </summary>
    Public Sub EstilarBoton(b As Button)
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderSize = 0
        b.BackColor = Secundario
        b.ForeColor = Color.White
        b.Font = FuenteNegrita
        b.Cursor = Cursors.Hand
    End Sub

    Public Sub EstilarGrid(g As DataGridView)
        g.BackgroundColor = Color.White
        g.BorderStyle = BorderStyle.None
        g.GridColor = Borde
        g.EnableHeadersVisualStyles = False
        g.ColumnHeadersDefaultCellStyle.BackColor = Primario
        g.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        g.ColumnHeadersDefaultCellStyle.Font = FuenteNegrita
        g.DefaultCellStyle.ForeColor = TextoPrincipal
        g.DefaultCellStyle.SelectionBackColor = Secundario
        g.AlternatingRowsDefaultCellStyle.BackColor = FilaAlterna
    End Sub

    Public Sub EstilarColumnaCheck(col As DataGridViewCheckBoxColumn)
        col.FlatStyle = FlatStyle.Flat
        col.DefaultCellStyle.SelectionBackColor = Secundario
        col.DefaultCellStyle.BackColor = FondoClaro
    End Sub

    ''' <summary>
    ''' Only top-level items are coloured; drop-down items keep their own colours.
    ''' </summary>
    Public Sub AplicarMenuStrip(m As MenuStrip)
        If m Is Nothing Then Return
        m.BackColor = Primario
        m.ForeColor = Color.White
        m.Font = FuenteBase
        For Each it As ToolStripItem In m.Items
            it.BackColor = Primario
            it.ForeColor = Color.White
        Next
    End Sub

    Public Sub AplicarFondoMdi(f As Form)
        For Each c As Control In f.Controls
            ' MdiClient is the control Windows Forms adds to a form whose IsMdiContainer is True.
            If TypeOf c Is MdiClient Then c.BackColor = FondoMdi
        Next
    End Sub

    ''' <summary>Colores del tema en un formulario y todos sus controles.</summary>
    Public Sub AplicarTema(raiz As Control)
        ' Recurses into every child. Only a Form gets the background colour, and other controls
        ' keep their backgrounds. Buttons only get a border colour when already Flat.
        If raiz Is Nothing Then Return
        If TypeOf raiz Is Form Then raiz.BackColor = FondoClaro : raiz.ForeColor = TextoPrincipal
        For Each c As Control In raiz.Controls
            If TypeOf c Is DataGridView Then
                EstilarGrid(DirectCast(c, DataGridView))
            ElseIf TypeOf c Is Button Then
                Dim b = DirectCast(c, Button)
                If b.FlatStyle = FlatStyle.Flat Then b.FlatAppearance.BorderColor = Borde
            ElseIf TypeOf c Is MenuStrip Then
                AplicarMenuStrip(DirectCast(c, MenuStrip))
            ElseIf TypeOf c Is Label OrElse TypeOf c Is CheckBox OrElse TypeOf c Is RadioButton OrElse TypeOf c Is GroupBox Then
                c.ForeColor = TextoPrincipal
            End If
            AplicarTema(c)
        Next
    End Sub

    ''' <summary>El MDI principal, su menu y sus formularios hijos.</summary>
    Public Sub AplicarATodos(f As Form)
        ' MainMenuStrip may be Nothing, which AplicarMenuStrip ignores. Each MDI child is then
        ' themed separately.
        AplicarTema(f)
        AplicarMenuStrip(f.MainMenuStrip)
        AplicarFondoMdi(f)
        For Each hijo In f.MdiChildren
            AplicarTema(hijo)
        Next
    End Sub
End Module
