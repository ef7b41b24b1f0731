' Lets the user pick, edit, save and apply the application's color theme. The constructor builds
' the controls, then loads the built-in themes plus any stored in the temas_visuales table.
' Choosing a theme in the list copies its colors into a grid of swatch panels and hex text boxes.
' Editing a swatch by color dialog or by typing hex changes only the panel's BackColor, which the
' preview and LeerSwatches treat as the working value. Aplicar copies those colors back into the
' selected TemaConfig, writes them to empresa_configuracion, restyles the open MDI parent and
' closes the window.
Imports MySql.Data.MySqlClient

Public Class temaVisualConfig
    Inherits Form

    ' Swatches: clave → (panel de color, textbox hex)
    Private swatches As New Dictionary(Of String, (Panel, TextBox))

    ' Definición estática de filas (clave, etiqueta)
    Private ReadOnly filas() As (clave As String, etiqueta As String) = {
        ("primario",       "Barra de menú"),
        ("secundario",     "Hover / Botón general"),
        ("acento",         "Guardar / Acción positiva"),
        ("fondo_claro",    "Fondo formularios"),
        ("fondo_mdi",      "Fondo área MDI"),
        ("texto_principal","Texto principal"),
        ("borde",          "Bordes y separadores"),
        ("fila_alterna",   "Filas alternas"),
        ("peligro",        "Eliminar / Error"),
        ("alerta",         "Aviso / Pendiente")
    }

    ''' <summary>
    ''' Holds the themes in the same order as the items in lstTemas, so a list SelectedIndex can
    ''' index this list directly; the swatches dictionary maps each row key from filas to its (color
    ''' panel, hex box) pair.
    ''' </summary>
    Private temas As New List(Of TemaConfig)
    ''' <summary>
    ''' Points at an element of temas, not a copy (TemaConfig is compared with Is Nothing, so it is
    ''' a reference type), so LeerSwatches writes the edited colors into that list entry.
    ''' </summary>
    Private temaActual As TemaConfig

    Public Sub New()
        Me.Text = "Apariencia del sistema"
        Me.Size = New Size(840, 580)
        ' Setting MinimumSize and MaximumSize to the same value keeps the window at a fixed
        ' 840x580.
        Me.MinimumSize = Me.Size
        Me.MaximumSize = Me.Size
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Font = FuenteBase
        Me.BackColor = FondoClaro
        ' ConstruirUI must run before CargarTemas: setting SelectedIndex there raises
        ' LstTemas_Changed, which looks up entries in swatches and would throw if the dictionary
        ' were still empty.
        ConstruirUI()
        CargarTemas()
    End Sub

    Private Sub ConstruirUI()
        ' ── Panel izquierdo: lista de temas ──────────────────────────────
        Dim pnlIzq As New Panel() With {
            .Dock      = DockStyle.Left,
            .Width     = 210,
            .BackColor = Primario,
            .Padding   = New Padding(0)
        }

        Dim lblTemas As New Label() With {
            .Text      = "TEMAS DISPONIBLES",
            .Dock      = DockStyle.Top,
            .Height    = 36,
            .ForeColor = Color.White,
            .BackColor = Color.FromArgb(15, 28, 55),
            .Font      = New Font("Segoe UI", 8.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        lstTemas.Dock       = DockStyle.Fill
        lstTemas.BackColor  = Color.FromArgb(28, 50, 90)
        lstTemas.ForeColor  = Color.White
        lstTemas.BorderStyle= BorderStyle.None
        lstTemas.Font       = New Font("Segoe UI", 9.5F)
        lstTemas.ItemHeight = 30

        ' Botones debajo de la lista
        Dim pnlBtnsTema As New Panel() With {
            .Dock      = DockStyle.Bottom,
            .Height    = 84,
            .BackColor = Color.FromArgb(15, 28, 55),
            .Padding   = New Padding(8, 6, 8, 6)
        }
        ' The button panel is 84 high with 6 of padding above and below, leaving 72; two 34-high
        ' buttons docked Top and Bottom use 68, so a 4-pixel gap remains between them.
        btnNuevo.Text = "Guardar como nuevo tema"
        btnNuevo.Dock = DockStyle.Top
        btnNuevo.Height = 34
        btnNuevo.Margin = New Padding(0, 0, 0, 4)
        EstilarBoton(btnNuevo)
        btnNuevo.BackColor = Acento

        btnEliminar.Text = "Eliminar tema"
        btnEliminar.Dock = DockStyle.Bottom
        btnEliminar.Height = 34
        EstilarBoton(btnEliminar)
        btnEliminar.BackColor = Color.FromArgb(100, 116, 139)

        pnlBtnsTema.Controls.Add(btnEliminar)
        ' Docking is resolved from the last control added to the first, so btnNuevo claims the top
        ' edge and btnEliminar the bottom.
        pnlBtnsTema.Controls.Add(btnNuevo)

        ' lstTemas is added first so it is docked last and fills whatever the Top label and the
        ' Bottom button panel leave.
        pnlIzq.Controls.Add(lstTemas)
        pnlIzq.Controls.Add(pnlBtnsTema)   ' va Bottom relativo
        pnlIzq.Controls.Add(lblTemas)       ' va Top

        ' ── Panel inferior: Aplicar / Restaurar / Cancelar ───────────────
        Dim pnlBtns As New Panel() With {
            .Dock      = DockStyle.Bottom,
            .Height    = 56,
            .BackColor = FondoClaro,
            .Padding   = New Padding(16, 10, 16, 10)
        }
        btnRestaurar.Text = "Predeterminado"
        btnRestaurar.Size = New Size(140, 36)
        btnRestaurar.Location = New Point(16, 10)
        EstilarBoton(btnRestaurar)
        btnRestaurar.BackColor = Color.FromArgb(100, 116, 139)

        btnAplicar.Text = "Aplicar"
        btnAplicar.Size = New Size(110, 36)
        btnAplicar.Location = New Point(460, 10)
        EstilarBoton(btnAplicar)
        btnAplicar.BackColor = Acento

        btnCancelar.Text = "Cancelar"
        btnCancelar.Size = New Size(100, 36)
        btnCancelar.Location = New Point(578, 10)
        EstilarBoton(btnCancelar)
        btnCancelar.BackColor = Color.FromArgb(100, 116, 139)

        ' These buttons use fixed Locations, not docking, so their x positions only suit the fixed
        ' form width.
        pnlBtns.Controls.AddRange({btnRestaurar, btnAplicar, btnCancelar})

        ' ── Panel central: preview + swatches ────────────────────────────
        Dim pnlCentro As New Panel() With {
            .Dock      = DockStyle.Fill,
            .BackColor = FondoClaro,
            .Padding   = New Padding(16, 12, 16, 8)
        }

        Dim lblPrev As New Label() With {
            .Text      = "VISTA PREVIA",
            .Location  = New Point(16, 12),
            .AutoSize  = True,
            .ForeColor = TextoSuave,
            .Font      = New Font("Segoe UI", 7.5F, FontStyle.Bold)
        }

        picPreview.Location = New Point(16, 30)
        picPreview.Size     = New Size(592, 58)
        picPreview.BackColor= Color.White
        picPreview.BorderStyle = BorderStyle.FixedSingle

        Dim lblColores As New Label() With {
            .Text      = "COLORES DEL TEMA",
            .Location  = New Point(16, 98),
            .AutoSize  = True,
            .ForeColor = TextoSuave,
            .Font      = New Font("Segoe UI", 7.5F, FontStyle.Bold)
        }

        ' Tabla de filas de color
        Dim tlp As New TableLayoutPanel() With {
            .Location         = New Point(16, 116),
            .Size             = New Size(594, 350),
            .ColumnCount      = 3,
            .RowCount         = filas.Length,
            .CellBorderStyle  = TableLayoutPanelCellBorderStyle.None,
            .BackColor        = FondoClaro
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 200))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' Builds one row per entry in filas, so row order and the dictionary keys both come from
        ' that array; the keys must match the literal keys used in ActualizarSwatches,
        ' LeerSwatches and PicPreview_Paint, or the dictionary lookups throw.
        For i = 0 To filas.Length - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))

            Dim lbl As New Label() With {
                .Text       = filas(i).Item2,
                .Dock       = DockStyle.Fill,
                .ForeColor  = TextoPrincipal,
                .TextAlign  = ContentAlignment.MiddleLeft
            }
            ' The key stored in Tag lets the shared Click handler find this row's hex box.
            Dim pnlSw As New Panel() With {
                .Margin     = New Padding(4, 5, 4, 5),
                .Cursor     = Cursors.Hand,
                .Tag        = filas(i).Item1
            }
            Dim tbxHex As New TextBox() With {
                .Font       = New Font("Consolas", 9.0F),
                .BackColor  = Color.White,
                .ForeColor  = TextoPrincipal,
                .BorderStyle= BorderStyle.FixedSingle,
                .Tag        = filas(i).Item1,
                .Margin     = New Padding(0, 6, 0, 6),
                .Width      = 88
            }
            ' Assigning by key, rather than Add, overwrites an entry if a key were repeated in
            ' filas.
            swatches(filas(i).Item1) = (pnlSw, tbxHex)

            AddHandler pnlSw.Click, AddressOf Swatch_Click
            AddHandler pnlSw.Paint, AddressOf Swatch_Paint
            ' Typed hex is only applied when the box loses focus, not on each keystroke.
            AddHandler tbxHex.Leave, AddressOf Hex_Leave

            tlp.Controls.Add(lbl, 0, i)
            tlp.Controls.Add(pnlSw, 1, i)
            tlp.Controls.Add(tbxHex, 2, i)
        Next

        pnlCentro.Controls.Add(tlp)
        pnlCentro.Controls.Add(lblColores)
        pnlCentro.Controls.Add(picPreview)
        pnlCentro.Controls.Add(lblPrev)

        ' ── Agregar al form ───────────────────────────────────────────────
        Me.Controls.Add(pnlCentro)      ' Fill
        Me.Controls.Add(pnlBtns)        ' Bottom
        ' Added last so it is docked first and takes the full height on the left; pnlBtns then
        ' spans only the remaining width at the bottom, and pnlCentro fills the rest.
        Me.Controls.Add(pnlIzq)         ' Left

        AddHandler lstTemas.SelectedIndexChanged, AddressOf LstTemas_Changed
        AddHandler btnAplicar.Click,   AddressOf BtnAplicar_Click
        AddHandler btnRestaurar.Click, AddressOf BtnRestaurar_Click
        ' Cancelar closes without reading the swatches, so edits made since the last Aplicar are
        ' discarded.
        AddHandler btnCancelar.Click,  Sub(s, ev) Me.Close()
        AddHandler btnNuevo.Click,     AddressOf BtnNuevo_Click
        AddHandler btnEliminar.Click,  AddressOf BtnEliminar_Click
        AddHandler picPreview.Paint,   AddressOf PicPreview_Paint
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  CARGA DE TEMAS
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub CargarTemas()
        ' Rebuilt from scratch on every call, because saving and deleting both reload the whole
        ' list.
        temas.Clear()
        ' Primero los predefinidos
        temas.AddRange(TemasPredet())

        ' Luego los de temas_visuales
        Try
            ' Any database error is swallowed by the empty Catch, so the list silently falls back
            ' to the built-in themes plus any rows read before the failure.
            Using cn = ObtenerConexion()
                cn.Open()
                AsegurarTablaTemasVisuales(cn)
                Using cmd As New MySqlCommand(
                    "SELECT id,nombre,primario,secundario,acento,fondo_claro,texto_principal,borde,fila_alterna,peligro,alerta,fondo_mdi FROM temas_visuales ORDER BY nombre", cn)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            ' Stored themes always get EsSistema False and their database Id,
                            ' which is what lets BtnEliminar delete them.
                            temas.Add(New TemaConfig With {
                                .Id            = Convert.ToInt32(rd("id")),
                                .Nombre        = rd("nombre").ToString(),
                                .EsSistema     = False,
                                .Primario      = HexAColor(rd("primario").ToString()),
                                .Secundario    = HexAColor(rd("secundario").ToString()),
                                .Acento        = HexAColor(rd("acento").ToString()),
                                .FondoClaro    = HexAColor(rd("fondo_claro").ToString()),
                                .TextoPrincipal= HexAColor(rd("texto_principal").ToString()),
                                .Borde         = HexAColor(rd("borde").ToString()),
                                .FilaAlterna   = HexAColor(rd("fila_alterna").ToString()),
                                .Peligro       = HexAColor(rd("peligro").ToString()),
                                .Alerta        = HexAColor(rd("alerta").ToString()),
                                .FondoMdi      = HexAColor(rd("fondo_mdi").ToString())
                            })
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try

        ' Clearing the items sets SelectedIndex to -1 and raises SelectedIndexChanged;
        ' LstTemas_Changed ignores that because of its range check.
        lstTemas.Items.Clear()
        For Each t In temas
            ' User themes are indented by two spaces; BtnNuevo_Click relies on this prefix to find
            ' a newly saved theme.
            lstTemas.Items.Add(If(t.EsSistema, t.Nombre, "  " & t.Nombre))
        Next

        ' Seleccionar el tema actual
        Dim idx = temas.FindIndex(Function(t) ColorAHex(t.Primario) = ColorAHex(Primario))
        lstTemas.SelectedIndex = If(idx >= 0, idx, 0)
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  SELECCIÓN DE TEMA
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub LstTemas_Changed(sender As Object, e As EventArgs)
        ' Guards against -1 from Items.Clear and against any index without a matching entry in
        ' temas.
        Dim idx = lstTemas.SelectedIndex
        If idx < 0 OrElse idx >= temas.Count Then Exit Sub
        temaActual = temas(idx)
        ActualizarSwatches()
        picPreview.Invalidate()
        ' Built-in themes cannot be deleted, so the button is disabled while one is selected.
        btnEliminar.Enabled = Not temaActual.EsSistema
    End Sub

    ''' <summary>
    ''' Overwrites every swatch with the theme's stored colors, so unapplied edits in the grid are
    ''' lost when another theme is selected.
    ''' </summary>
    Private Sub ActualizarSwatches()
        If temaActual Is Nothing Then Exit Sub
        PonSwatch("primario",       temaActual.Primario)
        PonSwatch("secundario",     temaActual.Secundario)
        PonSwatch("acento",         temaActual.Acento)
        PonSwatch("fondo_claro",    temaActual.FondoClaro)
        PonSwatch("fondo_mdi",      temaActual.FondoMdi)
        PonSwatch("texto_principal",temaActual.TextoPrincipal)
        PonSwatch("borde",          temaActual.Borde)
        PonSwatch("fila_alterna",   temaActual.FilaAlterna)
        PonSwatch("peligro",        temaActual.Peligro)
        PonSwatch("alerta",         temaActual.Alerta)
    End Sub

    Private Sub PonSwatch(clave As String, c As Color)
        swatches(clave).Item1.BackColor = c
        ' Invalidate is needed because Swatch_Paint draws the color itself, so the new BackColor
        ' only shows after a repaint.
        swatches(clave).Item1.Invalidate()
        swatches(clave).Item2.Text = ColorAHex(c)
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  SWATCH: dibuja color y abre ColorDialog al hacer clic
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub Swatch_Paint(sender As Object, e As PaintEventArgs)
        ' Fills with the panel's BackColor and then draws a translucent black outline (alpha 160),
        ' so light colors stay visible against the form background.
        Dim pnl = CType(sender, Panel)
        Using br As New SolidBrush(pnl.BackColor)
            e.Graphics.FillRectangle(br, pnl.ClientRectangle)
        End Using
        ' Borde sutil
        Using pn As New Pen(Color.FromArgb(160, 0, 0, 0))
            ' Width - 1 and Height - 1 keep the outline inside the client area, since
            ' DrawRectangle covers one pixel beyond the given size.
            e.Graphics.DrawRectangle(pn, 0, 0, pnl.Width - 1, pnl.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Opens the color dialog seeded with the swatch's current color; on OK the panel, its hex box
    ''' (found by the key in Tag) and the preview are all updated, and on Cancel nothing changes.
    ''' </summary>
    Private Sub Swatch_Click(sender As Object, e As EventArgs)
        Dim pnl = CType(sender, Panel)
        Using cd As New ColorDialog() With {.Color = pnl.BackColor, .FullOpen = True}
            If cd.ShowDialog(Me) = DialogResult.OK Then
                pnl.BackColor = cd.Color
                pnl.Invalidate()
                swatches(pnl.Tag.ToString()).Item2.Text = ColorAHex(cd.Color)
                picPreview.Invalidate()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Parses the typed hex when the box loses focus; if HexAColor throws, the Catch restores the
    ''' text from the panel's color, so the box and the swatch stay in agreement.
    ''' </summary>
    Private Sub Hex_Leave(sender As Object, e As EventArgs)
        Dim tbx = CType(sender, TextBox)
        Try
            Dim c = HexAColor(tbx.Text.Trim())
            swatches(tbx.Tag.ToString()).Item1.BackColor = c
            swatches(tbx.Tag.ToString()).Item1.Invalidate()
            picPreview.Invalidate()
        Catch
            tbx.Text = ColorAHex(swatches(tbx.Tag.ToString()).Item1.BackColor)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the ten swatch colors into temaActual, which is the selected entry of temas, and
    ''' creates a new TemaConfig only when nothing is selected.
    ''' </summary>
    Private Sub LeerSwatches()
        If temaActual Is Nothing Then temaActual = New TemaConfig()
        temaActual.Primario       = swatches("primario").Item1.BackColor
        temaActual.Secundario     = swatches("secundario").Item1.BackColor
        temaActual.Acento         = swatches("acento").Item1.BackColor
        temaActual.FondoClaro     = swatches("fondo_claro").Item1.BackColor
        temaActual.FondoMdi       = swatches("fondo_mdi").Item1.BackColor
        temaActual.TextoPrincipal = swatches("texto_principal").Item1.BackColor
        temaActual.Borde          = swatches("borde").Item1.BackColor
        temaActual.FilaAlterna    = swatches("fila_alterna").Item1.BackColor
        temaActual.Peligro        = swatches("peligro").Item1.BackColor
        temaActual.Alerta         = swatches("alerta").Item1.BackColor
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  VISTA PREVIA DIBUJADA
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub PicPreview_Paint(sender As Object, e As PaintEventArgs)
        ' Painting can occur before the swatch grid exists; without this check the lookups below
        ' would throw.
        If swatches.Count = 0 Then Exit Sub
        With e.Graphics
            ' Subtracting 2 accounts for the FixedSingle border: with the 592x58 box, w is 590 and
            ' h is 56.
            Dim w = picPreview.Width - 2
            Dim h = picPreview.Height - 2

            ' Colores actuales de los swatches (siempre actualizados)
            Dim pPrim = swatches("primario").Item1.BackColor
            Dim pSecu = swatches("secundario").Item1.BackColor
            Dim pAcen = swatches("acento").Item1.BackColor
            Dim pFond = swatches("fondo_claro").Item1.BackColor
            Dim pMdi = swatches("fondo_mdi").Item1.BackColor
            Dim pFila = swatches("fila_alterna").Item1.BackColor
            Dim pPelig = swatches("peligro").Item1.BackColor
            Dim pBord = swatches("borde").Item1.BackColor

            ' Fondo MDI
            Rellenar(e.Graphics, pMdi, 0, 0, w, h)

            ' Barra de menú
            Rellenar(e.Graphics, pPrim, 0, 0, w, 14)

            ' Menú items
            Rellenar(e.Graphics, pSecu, 4, 2, 50, 10)
            Rellenar(e.Graphics, pSecu, 62, 2, 38, 10)

            ' Formulario MDI
            Dim fx = 14 : Dim fy As Integer = 16
            ' With w = 590 and h = 56, the inner form spans x 14 to 576 (fw = 562) and y 16 to 54
            ' (fh = 38), leaving the 14-pixel menu bar above it.
            Dim fw = w - 28 : Dim fh As Integer = h - 18
            Rellenar(e.Graphics, pFond, fx, fy, fw, fh)
            Using pn As New Pen(pBord)
                .DrawRectangle(pn, fx, fy, fw - 1, fh - 1)
            End Using

            ' Título del formulario interno
            Rellenar(e.Graphics, pPrim, fx + 4, fy + 4, fw - 8, 11)

            ' Filas: primera blanca, segunda alterna
            .FillRectangle(Brushes.White, fx + 4, fy + 16, fw - 8, 8)
            ' The three sample rows start at y 32, 41 and 50, each 8 high, so the alternate-row
            ' color sits between two white rows.
            Rellenar(e.Graphics, pFila, fx + 4, fy + 25, fw - 8, 8)
            .FillRectangle(Brushes.White, fx + 4, fy + 34, fw - 8, 8)

            ' Botones preview
            Rellenar(e.Graphics, pAcen, fx + 4, h - 12, 44, 9)
            ' The buttons are drawn after the rows, at y = h - 12 = 44, so they paint over the
            ' lower rows.
            Rellenar(e.Graphics, pPelig, fx + 52, h - 12, 30, 9)
            ' This third sample button uses a fixed gray that no swatch controls.
            Rellenar(e.Graphics, Color.FromArgb(71, 85, 105), fx + 86, h - 12, 34, 9)
        End With
    End Sub

    ''' <summary>
    ''' Creates and disposes a brush on each call, so callers only pass a color and a rectangle.
    ''' </summary>
    Private Shared Sub Rellenar(g As Graphics, c As Color, x As Integer, y As Integer, ancho As Integer, alto As Integer)
        Using br As New SolidBrush(c)
            g.FillRectangle(br, x, y, ancho, alto)
        End Using
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  BOTONES
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub BtnAplicar_Click(sender As Object, e As EventArgs)
        ' The swatches must be read into temaActual before anything else here, because CargarTema
        ' and GuardarTemaEnDB both use temaActual.
        LeerSwatches()
        ' If saving fails, GuardarTemaEnDB shows an error but the method continues, so the theme
        ' is still applied to the open windows and the form still closes.
        CargarTema(temaActual)

        ' 1. Guardar en empresa_configuracion (para próximos inicios de sesión)
        GuardarTemaEnDB()

        ' 2. Aplicar a TODOS los controles del MDIParent1
        For Each frm As Form In Application.OpenForms
            ' Only the first open MDIParent1 is restyled; if none is open, the colors are saved
            ' and loaded but no window is repainted.
            If TypeOf frm Is MDIParent1 Then
                AplicarATodos(frm)
                Exit For
            End If
        Next

        ' 3. Cerrar la ventana de temas
        Me.Close()
    End Sub

    ''' <summary>
    ''' Resets the grid to the first built-in theme; it neither saves nor applies anything.
    ''' </summary>
    Private Sub BtnRestaurar_Click(sender As Object, e As EventArgs)
        lstTemas.SelectedIndex = 0
        ' Called directly because setting SelectedIndex to 0 when it is already 0 raises no
        ' SelectedIndexChanged, and the swatches would keep their edited colors.
        LstTemas_Changed(lstTemas, EventArgs.Empty)
    End Sub

    Private Sub BtnNuevo_Click(sender As Object, e As EventArgs)
        Dim nombre = InputBox("Nombre para el nuevo tema:", "Guardar tema", "Mi tema")
        ' InputBox returns an empty string on Cancel, so both cancelling and a blank name abort
        ' without saving.
        If String.IsNullOrWhiteSpace(nombre) Then Exit Sub
        ' LeerSwatches also writes the grid colors into the currently selected entry of temas, not
        ' just into the new row.
        LeerSwatches()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                AsegurarTablaTemasVisuales(cn)
                Using cmd As New MySqlCommand(
                    "INSERT INTO temas_visuales (nombre,primario,secundario,acento,fondo_claro,texto_principal,borde,fila_alterna,peligro,alerta,fondo_mdi) VALUES (@n,@p,@s,@a,@fc,@tp,@b,@fa,@pg,@al,@fm)", cn)
                    cmd.Parameters.AddWithValue("@n",  nombre)
                    cmd.Parameters.AddWithValue("@p",  ColorAHex(temaActual.Primario))
                    cmd.Parameters.AddWithValue("@s",  ColorAHex(temaActual.Secundario))
                    cmd.Parameters.AddWithValue("@a",  ColorAHex(temaActual.Acento))
                    cmd.Parameters.AddWithValue("@fc", ColorAHex(temaActual.FondoClaro))
                    cmd.Parameters.AddWithValue("@tp", ColorAHex(temaActual.TextoPrincipal))
                    cmd.Parameters.AddWithValue("@b",  ColorAHex(temaActual.Borde))
                    cmd.Parameters.AddWithValue("@fa", ColorAHex(temaActual.FilaAlterna))
                    cmd.Parameters.AddWithValue("@pg", ColorAHex(temaActual.Peligro))
                    cmd.Parameters.AddWithValue("@al", ColorAHex(temaActual.Alerta))
                    cmd.Parameters.AddWithValue("@fm", ColorAHex(temaActual.FondoMdi))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarTemas()
            ' FindString does a prefix match and returns the first hit, so with duplicate names
            ' the first row sorted by nombre is selected; if nothing is found, the selection stays
            ' where CargarTemas put it.
            Dim idx = lstTemas.FindString("  " & nombre)
            If idx >= 0 Then lstTemas.SelectedIndex = idx
        Catch ex As Exception
            MessageBox.Show("Error al guardar: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnEliminar_Click(sender As Object, e As EventArgs)
        ' A theme with Id 0 has no database row to delete, so it is refused with the same message
        ' as a built-in theme.
        If temaActual Is Nothing OrElse temaActual.EsSistema OrElse temaActual.Id = 0 Then
            MessageBox.Show("Los temas predeterminados no se pueden eliminar.", "Aviso",
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If MessageBox.Show($"¿Eliminar el tema '{temaActual.Nombre}'?",
                   "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) _
                = DialogResult.Yes Then
            Try
                Using cn = ObtenerConexion()
                    cn.Open()
                    Using cmd As New MySqlCommand("DELETE FROM temas_visuales WHERE id=@id", cn)
                        cmd.Parameters.AddWithValue("@id", temaActual.Id)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                ' After the reload, the selection goes to the theme whose primary color matches
                ' the application's, or else to index 0, because the deleted entry is gone.
                CargarTemas()
            Catch ex As Exception
                MessageBox.Show("Error al eliminar: " & ex.Message, "Error",
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Updates only the empresa_configuracion row with id 1; if that row does not exist, the UPDATE
    ''' changes nothing and raises no error.
    ''' </summary>
    Private Sub GuardarTemaEnDB()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Using cmd As New MySqlCommand(
                    "UPDATE empresa_configuracion SET tema_primario=@p,tema_secundario=@s,tema_acento=@a,tema_fondo_claro=@fc,tema_texto_principal=@tp,tema_borde=@b,tema_fila_alterna=@fa,tema_peligro=@pg,tema_alerta=@al,tema_fondo_mdi=@fm WHERE id=1", cn)
                    cmd.Parameters.AddWithValue("@p",  ColorAHex(temaActual.Primario))
                    cmd.Parameters.AddWithValue("@s",  ColorAHex(temaActual.Secundario))
                    cmd.Parameters.AddWithValue("@a",  ColorAHex(temaActual.Acento))
                    cmd.Parameters.AddWithValue("@fc", ColorAHex(temaActual.FondoClaro))
                    cmd.Parameters.AddWithValue("@tp", ColorAHex(temaActual.TextoPrincipal))
                    cmd.Parameters.AddWithValue("@b",  ColorAHex(temaActual.Borde))
                    cmd.Parameters.AddWithValue("@fa", ColorAHex(temaActual.FilaAlterna))
                    cmd.Parameters.AddWithValue("@pg", ColorAHex(temaActual.Peligro))
                    cmd.Parameters.AddWithValue("@al", ColorAHex(temaActual.Alerta))
                    cmd.Parameters.AddWithValue("@fm", ColorAHex(temaActual.FondoMdi))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al guardar el tema: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so the table can be ensured without opening this form; unlike the form's own
    ''' database calls, connection errors here are not caught and reach the caller.
    ''' </summary>
    Public Shared Sub AsegurarTablaLocal()
        Using cn = ObtenerConexion()
            cn.Open()
            AsegurarTablaTemasVisuales(cn)
        End Using
    End Sub

    ''' <summary>
    ''' Passes the connection the caller already opened, so CargarTemas and BtnNuevo_Click ensure
    ''' the table and then query it over the same connection.
    ''' </summary>
    Private Shared Sub AsegurarTablaTemasVisuales(cn As MySqlConnection)
        AsegurarTabla(cn, "temas_visuales")
    End Sub

End Class
