' Shows a read-only reference window on the payroll tax treatment of each perception: a tree on
' the left lists sections, and selecting one fills a title label, a note box and, when the section
' has a table, a grid. The sections are built once per form instance by a shared builder and kept
' in a list whose order matches the tree nodes, so a node's index is the only key back into that
' list. One section is flagged as dynamic: on each selection its rows come from a MySQL query, and
' the row count is compared with a compiled constant to add a warning or a confirmation to the
' note. The copy button turns whatever table the grid shows into tab-separated text on the
' clipboard. Load must run the layout builder before selecting the first node, because selection
' is what fills the right-hand side.
Imports MySql.Data.MySqlClient
Imports System.Text

Partial Public Class anexoFiscalNomina

    ''' <summary>
    ''' Filled by a field initializer, so the list already exists when Load runs; its order is the
    ''' contract with the tree, where node i always shows secciones(i).
    ''' </summary>
    Private ReadOnly secciones As List(Of SeccionAnexo) = ConstruirContenido()

    ''' <summary>
    ''' Number of active exemption rules the compiled text was written against. It is only compared
    ''' with the count read from the database and never limits rows: with 47 rows loaded the note
    ''' confirms agreement, with 45 or with 0 it shows a warning instead.
    ''' </summary>
    Private Const ReglasCompiladas As Integer = 47

    ''' <summary>
    ''' Sizing comes first so the fixed bounds in Construir fit the 1200x800 window; the order after
    ''' that matters because selecting a node is what populates the panels.
    ''' </summary>
    Private Sub anexoFiscalNomina_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Anexo fiscal de nómina: gravado, exento y claves del SAT"
        Me.Width = 1200
        Me.Height = 800
        Me.StartPosition = FormStartPosition.CenterParent

        ' Creates the layout, adds one tree node per section and hooks AfterSelect; this has to
        ' happen before the selection below or the handler would not run.
        Construir()

        ' The theme is applied after every control has been added so it can reach all of them; any
        ' failure while theming is swallowed and the form simply opens with default colors.
        Try
            TemaVisual.AplicarTema(Me)
        Catch
        End Try

        ' Setting SelectedNode raises AfterSelect, which fills the title, note and grid; without
        ' it the window would open with empty panels. The count check avoids an index error if the
        ' section list were ever empty.
        If arbol.Nodes.Count > 0 Then
            arbol.SelectedNode = arbol.Nodes(0)
        End If
    End Sub

    ''' <summary>
    ''' Places the controls with fixed pixel bounds. The anchors make the tree stretch vertically,
    ''' the note stretch horizontally, the grid stretch both ways and the copy button stay at the
    ''' top right when the form is resized.
    ''' </summary>
    Private Sub Construir()
        arbol.SetBounds(12, 12, 320, 720)
        arbol.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        ' Keeps the current section highlighted while focus is in the grid or the note, so the
        ' user still sees which section is open.
        arbol.HideSelection = False
        arbol.ItemHeight = 26

        ' Nodes carry no tag and are added in list order, which is why SeccionSeleccionada maps by
        ' index; sorting the tree or inserting nodes out of order would show the wrong section.
        For Each sec In secciones
            arbol.Nodes.Add(sec.Titulo)
        Next
        ' Hooked once here; calling Construir a second time would add duplicate nodes and a second
        ' handler.
        AddHandler arbol.AfterSelect, AddressOf SeccionSeleccionada
        Me.Controls.Add(arbol)

        lblTitulo.SetBounds(345, 12, 700, 28)
        lblTitulo.Font = New Font("Segoe UI Semibold", 12.0F, FontStyle.Bold)
        lblTitulo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(lblTitulo)

        ' Positioned at the right end of the title row, after the 700-pixel title label that
        ' starts at x 345.
        btnCopiar.SetBounds(1055, 8, 110, 28)
        btnCopiar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnCopiar.Click, AddressOf CopiarTabla
        Me.Controls.Add(btnCopiar)

        ' The note takes the band between the title row and the grid; its 250-pixel height is
        ' restored on every selection that has a table.
        txtNota.SetBounds(345, 46, 820, 250)
        txtNota.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtNota.ReadOnly = True
        txtNota.BorderStyle = BorderStyle.FixedSingle
        ' Set explicitly because a read-only TextBox otherwise paints with the grey control color.
        txtNota.BackColor = Color.White
        txtNota.Font = New Font("Segoe UI", 10.0F)
        Me.Controls.Add(txtNota)

        ' Grid top 306 equals note top 46 plus height 250 plus a 10-pixel gap. SeccionSeleccionada
        ' uses this grid's Bottom (306 + 426 = 732 at the starting size) to stretch the note when
        ' the grid is hidden.
        grid.SetBounds(345, 306, 820, 426)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        ' Removes the placeholder new row, so Rows.Count counts only data rows, which CopiarTabla
        ' relies on.
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Fill columns plus wrapped cells and AllCells row sizing let long legal texts show in
        ' full without horizontal scrolling.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        Me.Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' Runs on every node selection and redraws the right-hand side from the section at the node's
    ''' index.
    ''' </summary>
    Private Sub SeccionSeleccionada(sender As Object, e As TreeViewEventArgs)
        Dim idx = arbol.Nodes.IndexOf(e.Node)
        ' Ignores any node whose index has no matching section.
        If idx < 0 OrElse idx >= secciones.Count Then Return

        Dim sec = secciones(idx)
        lblTitulo.Text = sec.Titulo
        txtNota.Text = sec.Texto

        ' Copied into locals so the dynamic branch can swap in database rows without changing the
        ' stored section; the dynamic section's own Filas stays an empty list.
        Dim columnas() As String = sec.Columnas
        Dim filas As List(Of String()) = sec.Filas

        If sec.EsDinamica Then
            Dim nota As String = ""
            ' Queried on every selection, so selecting the section again shows changes made in the
            ' database meanwhile. nota is always assigned, since every path in LeerReglasVigentes
            ' sets it, including the failure path.
            filas = LeerReglasVigentes(nota)
            ' The check result is appended after a blank line, under the section's fixed
            ' explanation.
            txtNota.Text = sec.Texto & Environment.NewLine & Environment.NewLine & nota
        End If

        ' Text-only case: a section with no Columnas, or the dynamic section when the query
        ' returned no rows or failed before the first row. The grid is hidden and copying is
        ' disabled.
        If columnas Is Nothing OrElse filas Is Nothing OrElse filas.Count = 0 Then
            grid.DataSource = Nothing
            grid.Visible = False
            btnCopiar.Enabled = False
            ' Stretches the note over the grid's area; at the starting size that is 732 minus 46,
            ' so 686 pixels. It is taken from grid.Bottom, so it follows the grid's anchoring
            ' after a resize.
            txtNota.Height = grid.Bottom - txtNota.Top
            Return
        End If

        ' Restores the normal height, since a previous text-only selection may have stretched the
        ' note.
        txtNota.Height = 250

        ' A new table is built on every selection; columns added by name only are typed String,
        ' and binding it through DataSource lets the grid generate its columns.
        Dim dt As New DataTable()
        For Each col In columnas
            dt.Columns.Add(col)
        Next
        For Each f In filas
            ' A String() can be passed as Object() through array covariance. Rows.Add places
            ' values by position and throws if a row has more values than the table has columns;
            ' every static row here matches its headers, and the query builds eight values for
            ' eight headers.
            dt.Rows.Add(DirectCast(f, Object()))
        Next

        grid.DataSource = dt
        grid.Visible = True
        btnCopiar.Enabled = True
    End Sub

    ''' <summary>
    ''' Copies the table currently bound to the grid as text: one header line of column names, then
    ''' one line per row, with tab-separated values.
    ''' </summary>
    Private Sub CopiarTabla(sender As Object, e As EventArgs)
        ' Nothing to copy while a text-only section is shown or the table is empty.
        If grid.Visible = False OrElse grid.Rows.Count = 0 Then Return
        ' Reads the bound DataTable rather than the grid cells, so the copy holds the full
        ' unwrapped values no matter how the grid shows them.
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing Then Return

        Dim sb As New StringBuilder()
        ' Header line built from the column names in table order, joined by tabs.
        sb.AppendLine(String.Join(vbTab, dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
        For Each f As DataRow In dt.Rows
            ' Tabs and CRLF pairs inside a value are replaced by spaces so each record stays on
            ' one line and a paste splits it into the right cells; a value "a<TAB>b" is copied as
            ' "a b".
            sb.AppendLine(String.Join(vbTab, f.ItemArray.Select(Function(v) Convert.ToString(v).Replace(vbTab, " ").Replace(vbCrLf, " "))))
        Next

        ' Setting the clipboard can throw, for example when another process holds it; the error is
        ' shown as a warning and the window stays open.
        Try
            Clipboard.SetText(sb.ToString())
            MessageBox.Show("Tabla copiada. Se puede pegar en Excel o Word para revisarla con el contador.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo copiar: " & ex.Message,
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the active exemption rules as rows for the dynamic section, ordered by clave_sat,
    ''' and reports through nota whether their count matches ReglasCompiladas. If reading fails
    ''' partway, the rows read so far are still returned and shown.
    ''' </summary>
    Private Function LeerReglasVigentes(ByRef nota As String) As List(Of String())
        Dim filas As New List(Of String())
        Try
            ' The connection from variables.ObtenerConexion is opened here; the Using blocks close
            ' the reader, command and connection even when a read throws.
            Using con = variables.ObtenerConexion()
                con.Open()
                ' Only rows with activo=1 are read. IFNULL on the percentage, UMA multiple and
                ' period columns keeps GetDecimal and GetString from failing on NULL. The other
                ' columns are read without a guard, so a NULL in any of them throws and ends in
                ' the Catch. The ordinals 0 to 8 used below follow this select list, so reordering
                ' it changes what each column shows.
                Dim sql = "SELECT clave_sat, descripcion, tipo_regla, " &
                          "IFNULL(porcentaje_exento,0), IFNULL(veces_uma_diaria,0), " &
                          "IFNULL(periodo_tope,''), requiere_forma_general, " &
                          "fundamento, vigente_desde " &
                          "FROM nomina_fiscal_exenciones " &
                          "WHERE activo=1 ORDER BY clave_sat"
                Using cmd As New MySqlCommand(sql, con)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            Dim resumen As String = ""
                            ' Turns tipo_regla into a short exemption summary. The "0.##" format
                            ' drops trailing zeros: a TOPE_UMA row with 30.00 gives "30 UMA", and
                            ' a PORCENTAJE_TOPE_UMA row with 50.00 and 5.00 gives "50% / tope 5
                            ' UMA". Matching is exact, so any other spelling or new type falls to
                            ' "condicionado".
                            Select Case rd.GetString(2)
                                Case "TOPE_UMA"
                                    resumen = rd.GetDecimal(4).ToString("0.##") & " UMA"
                                Case "PORCENTAJE_TOPE_UMA"
                                    resumen = rd.GetDecimal(3).ToString("0.##") & "% / tope " & rd.GetDecimal(4).ToString("0.##") & " UMA"
                                Case "EXENTO_TOTAL"
                                    resumen = "sin tope"
                                Case "SIN_EXENCION"
                                    resumen = "—"
                                Case Else
                                    resumen = "condicionado"
                            End Select
                            ' Eight values in the order of section 9's headers: key, description,
                            ' raw rule type, summary, period, general-form flag (any nonzero value
                            ' shows as Sí), legal basis, and start date formatted year-month-day.
                            filas.Add({rd.GetString(0), rd.GetString(1), rd.GetString(2), resumen,
                                       rd.GetString(5),
                                       If(rd.GetInt32(6) <> 0, "Sí", "No"),
                                       rd.GetString(7), rd.GetDateTime(8).ToString("yyyy-MM-dd")})
                        End While
                    End Using
                End Using
            End Using

            ' Evaluated only after the reader has closed and the whole query succeeded. Zero rows,
            ' a different count, and an exact match each produce their own note.
            If filas.Count = 0 Then
                nota = "AVISO: no hay ninguna regla de exención cargada en la base de datos. " &
                       "El módulo no podrá timbrar ninguna percepción hasta que se apliquen las migraciones del Módulo Fiscal."
            ElseIf filas.Count <> ReglasCompiladas Then
                ' The count is only a heuristic: the same number of rows with different content
                ' would still read as matching.
                nota = "AVISO: este anexo se escribió con " & ReglasCompiladas & " reglas y la base tiene " & filas.Count &
                       ". Lo que manda es la base (es lo que el motor aplica); revisa si el art. 93 cambió y este texto se quedó atrás."
            Else
                nota = "Coincide con lo que trae este anexo (" & ReglasCompiladas & " reglas): el documento y el motor están al día."
            End If
        Catch ex As Exception
            ' Covers failures to connect, to run the query or to convert a row. The message says
            ' the rest of the window does not depend on the database, since every other section is
            ' compiled in.
            nota = "No se pudo leer la base de datos, así que esta sección no se pudo verificar: " & ex.Message &
                   Environment.NewLine & "El resto del anexo sigue siendo válido — no depende de la conexión."
        End Try
        Return filas
    End Function

    ''' <summary>
    ''' Returns the ParamArray array as it is, so table rows can be written as plain argument lists;
    ''' each call gets its own new array, so no two rows share storage.
    ''' </summary>
    Private Shared Function Fila(ParamArray valores() As String) As String()
        Return valores
    End Function

    ''' <summary>
    ''' Holds one section's content. A Nothing Columnas means text only. When EsDinamica is set, the
    ''' stored Filas is ignored and rows are read from the database on selection.
    ''' </summary>
    Private Class SeccionAnexo
        Public Property Titulo As String
        Public Property Texto As String
        Public Property Columnas As String()
        Public Property Filas As List(Of String())
        Public Property EsDinamica As Boolean
    End Class

    ''' <summary>
    ''' Shared and free of instance state, so the field initializer can call it before the form is
    ''' built. The order of the Add calls sets the tree order and must match the numbers in the
    ''' titles, which the texts use to refer to each other; the dynamic section is the one the first
    ''' section's text points to. Every row given here has as many values as its section has
    ''' headers.
    ''' </summary>
    Private Shared Function ConstruirContenido() As List(Of SeccionAnexo)
        Dim s As New List(Of SeccionAnexo)

        ' ============================================================
        ' 1. INTRODUCCIÓN
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "1. Cómo usar este anexo",
            .Texto = "Este anexo reúne, en un solo lugar, las reglas con las que el sistema decide qué parte de cada percepción de nómina va GRAVADA y cuál va EXENTA, y de dónde sale cada una." &
                     vbCrLf & vbCrLf &
                     "Cómo leerlo: cada sección de la izquierda trae una nota corta y, casi siempre, una tabla. La tabla se puede copiar con el botón de arriba a la derecha para revisarla con el contador." &
                     vbCrLf & vbCrLf &
                     "IMPORTANTE — alcance: es una guía OPERATIVA interna, no asesoría fiscal. Los artículos citados son la referencia con la que se construyeron las reglas; antes de timbrar en producción deben confirmarse con el contador contra el texto vigente. Lo que este anexo sí garantiza es que las reglas aquí escritas son las que el sistema aplica — la sección 9 lo verifica contra la base de datos." &
                     vbCrLf & vbCrLf &
                     "Fuente del corte gravado/exento: LISR art. 93, texto vigente leído del PDF oficial de la Cámara de Diputados (Última Reforma DOF 01-04-2024)."
        })

        ' ============================================================
        ' 2. EL PROBLEMA DE FONDO: CLAVE SAT vs. TRATAMIENTO FISCAL
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "2. El problema de fondo",
            .Texto = "El catálogo del SAT da la CLAVE, no el TRATAMIENTO." & vbCrLf & vbCrLf &
                     "El catálogo de percepciones (c_TipoPercepcion) dice que la clave 002 es 'Gratificación Anual (Aguinaldo)', pero NO dice que esté exenta hasta 30 días de UMA. Eso está en la ley, y no existe ningún archivo descargable del SAT que lo diga." & vbCrLf & vbCrLf &
                     "Por eso el sistema separa dos capas de naturaleza distinta:",
            .Columnas = {"Capa", "Quién lo decide", "Dónde vive", "¿Cambia por empresa?"},
            .Filas = New List(Of String())({
                Fila("Concepto interno → clave SAT",
                     "El usuario y su contador",
                     "Mapeo de conceptos (se captura por instalación)",
                     "SÍ — el catálogo de conceptos es distinto en cada empresa"),
                Fila("Clave SAT → regla de exención",
                     "La ley (LISR art. 93)",
                     "Sembrada en el sistema, con su fundamento",
                     "NO — es idéntica para todos"),
                Fila("¿Se otorga en forma general?",
                     "Cómo paga cada empresa",
                     "Casilla en el mapeo de conceptos",
                     "SÍ — es un hecho de la empresa, no de la ley")
            })
        })

        ' ============================================================
        ' 3. EL CONCEPTO DEL CFDI
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "3. El concepto del CFDI de nómina",
            .Texto = "A diferencia de una factura de venta, el CFDI de nómina lleva UN SOLO concepto y sus valores son fijos. No hay nada que elegir aquí." & vbCrLf & vbCrLf &
                     "El detalle que más confusión causa es el Descuento: en nómina SÍ se usa (son las deducciones), al revés que en un CFDI de ingreso donde va vacío. Y no rompe la regla 'Importe = Cantidad × ValorUnitario' porque el importe se calcula sobre el BRUTO y el descuento resta después, en el Total." & vbCrLf & vbCrLf &
                     "Verificado contra un XML certificado real (sandbox): ValorUnitario 3123.34, Importe 3123.34, Descuento 365.90, Total 2757.44.",
            .Columnas = {"Campo del XML", "Valor", "De dónde sale"},
            .Filas = New List(Of String())({
                Fila("ClaveProdServ", "84111505", "Fijo — 'Servicios de nómina'"),
                Fila("ClaveUnidad", "ACT", "Fijo — 'Actividad'"),
                Fila("Cantidad", "1", "Fijo"),
                Fila("ObjetoImp", "01", "Fijo — 'No objeto de impuesto': la nómina no lleva IVA"),
                Fila("ValorUnitario", "Percepciones + Otros pagos", "Total BRUTO, antes de deducciones"),
                Fila("Importe", "Cantidad × ValorUnitario", "El PAC valida esta igualdad"),
                Fila("Descuento", "Total de deducciones", "ISR, IMSS, préstamos, adelantos..."),
                Fila("Total", "Importe − Descuento", "Lo que recibe el trabajador")
            })
        })

        ' ============================================================
        ' 4. LAS EXENCIONES POR TOPE DE UMA
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "4. Percepciones con exención calculable",
            .Texto = "Estas son las percepciones donde la ley da un tope objetivo y el sistema puede aplicarlo solo. Todo lo demás va gravado al 100% o se detiene para revisión (secciones 6 y 7)." & vbCrLf & vbCrLf &
                     "OJO CON LOS PERIODOS: no son todos iguales. Aguinaldo, prima vacacional y PTU tienen tope ANUAL — no se pueden evaluar mirando solo el periodo que se timbra. Horas extra es SEMANAL. Prima dominical es por cada domingo laborado." & vbCrLf & vbCrLf &
                     "Días de descanso laborados (054 y 055) llevan el mismo tratamiento que las horas extra, y no por analogía: la fracción I exenta en los mismos términos 'la prestación de servicios que se realice en los días de descanso sin disfrutar de otros en sustitución'.",
            .Columnas = {"Clave", "Percepción", "Exención", "Periodo del tope", "¿Exige forma general?", "Fundamento"},
            .Filas = New List(Of String())({
                Fila("002", "Gratificación Anual (Aguinaldo)", "Hasta 30 días de UMA", "Año calendario", "Sí", "LISR art. 93 fracc. XIV"),
                Fila("021", "Prima vacacional", "Hasta 15 días de UMA", "Año calendario", "Sí", "LISR art. 93 fracc. XIV"),
                Fila("003", "PTU (reparto de utilidades)", "Hasta 15 días de UMA", "Año calendario", "No", "LISR art. 93 fracc. XIV"),
                Fila("020", "Prima dominical", "1 UMA por domingo laborado", "Por evento", "No", "LISR art. 93 fracc. XIV"),
                Fila("019", "Horas extra", "50% del monto, sin exceder 5 UMA", "Por semana", "No", "LISR art. 93 fracc. I"),
                Fila("054", "Días de descanso laborados", "50% del monto, sin exceder 5 UMA", "Por semana", "No", "LISR art. 93 fracc. I"),
                Fila("055", "Días de descanso obligatorios laborados", "50% del monto, sin exceder 5 UMA", "Por semana", "No", "LISR art. 93 fracc. I"),
                Fila("027", "Cuotas de seguridad social pagadas por el patrón", "Exento total, sin tope", "—", "No", "LISR art. 93 fracc. XII"),
                Fila("El excedente", "De cualquiera de las anteriores", "Se grava", "—", "—", "LISR art. 93 fracc. XV")
            })
        })

        ' ============================================================
        ' 5. LA UMA — LA TRAMPA
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "5. La trampa de la UMA",
            .Texto = "ESTA ES LA PARTE QUE MÁS FÁCIL SE ROMPE, y conviene leerla antes de 'corregir' cualquier tope." & vbCrLf & vbCrLf &
                     "El art. 93 dice literalmente 'salario mínimo general del área geográfica del trabajador'. Pero desde la reforma constitucional de desindexación (DOF 27-ene-2016), esas referencias como unidad de cuenta se leen en UMA. El texto literal de la ley NO es implementable tal cual." & vbCrLf & vbCrLf &
                     "Si alguien compara esta tabla contra el texto del art. 93 y 'corrige' UMA por salario mínimo, rompe el cálculo de todas las exenciones. Es el mismo tipo de trampa que ya existe en la Ley del Seguro Social, donde el cuerpo del Art. 106-II dice 2% pero lo vigente es 0.4% por un transitorio." & vbCrLf & vbCrLf &
                     "POR QUÉ LOS TOPES SE GUARDAN EN UMA Y NO EN PESOS: porque así el cambio anual es gratis. Cada 1 de febrero INEGI publica la UMA nueva, se agrega una fila con su vigencia, y TODAS las exenciones se recalculan solas — sin tocar las reglas ni recompilar el sistema.",
            .Columnas = {"Qué cambia", "Cuándo", "Qué hay que hacer"},
            .Filas = New List(Of String())({
                Fila("UMA (INEGI)", "1 de febrero de cada año", "Cargar el valor nuevo. Las exenciones se actualizan solas"),
                Fila("Tablas de ISR (Anexo 8 RMF)", "Diciembre / enero", "Cargar las tablas del año nuevo"),
                Fila("Subsidio para el empleo (decreto DOF)", "Diciembre / enero", "Revisar si cambió la fórmula"),
                Fila("Cuotas del IMSS (LSS)", "Rara vez", "Confirmar que siguen igual"),
                Fila("Art. 93 (las exenciones de esta tabla)", "Casi nunca", "Solo si hay una reforma real. Confirmar cada ejercicio")
            })
        })

        ' ============================================================
        ' 6. PERCEPCIONES 100% GRAVADAS
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "6. Percepciones gravadas al 100%",
            .Texto = "Estas percepciones NO aparecen en la lista de exenciones del art. 93, así que se gravan completas. Es el caso de casi todos los conceptos tipo bono que suele traer un catálogo de nómina." & vbCrLf & vbCrLf &
                     "Que un concepto se llame 'premio', 'bono' o 'incentivo' no lo exenta de nada. Un premio de puntualidad es ingreso por un servicio personal subordinado y se grava, por más que el IMSS lo excluya del salario base de cotización hasta cierto tope — son dos cosas distintas y no hay que confundirlas.",
            .Columnas = {"Clave", "Percepción", "Nota"},
            .Filas = New List(Of String())({
                Fila("001", "Sueldos, Salarios, Rayas y Jornales", "El ingreso ordinario"),
                Fila("010", "Premios por puntualidad", "Que el IMSS lo excluya del SBC (LSS art. 27-VII) no lo exenta de ISR"),
                Fila("049", "Premios por asistencia", "Misma nota que puntualidad"),
                Fila("028", "Comisiones", ""),
                Fila("038", "Otros ingresos por salarios", "Clave de cajón para ingresos gravados sin clave propia"),
                Fila("046", "Ingresos asimilados a salarios", "Los asimilados no gozan de las exenciones del art. 93"),
                Fila("009", "Contribuciones a cargo del trabajador pagadas por el patrón", "No confundir con la clave 027, que sí está exenta")
            })
        })

        ' ============================================================
        ' 7. PERCEPCIONES CONDICIONADAS
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "7. Las que requieren revisión",
            .Texto = "Aquí está la mayoría de las claves (28 de 47), y es la sección más importante para hablar con el contador." & vbCrLf & vbCrLf &
                     "La ley SÍ las exenta, pero sujetas a condiciones que el sistema no puede verificar por su cuenta: si la prestación cumple los requisitos de deducibilidad, si la suma anual del ingreso del trabajador rebasa el límite de previsión social, los años de servicio de un finiquito. Ante cualquiera de ellas el sistema SE DETIENE con un error explícito en vez de adivinar." & vbCrLf & vbCrLf &
                     "ES DELIBERADO que vales y ayudas no salgan exentos por default. 'Vales de despensa', 'Ayuda para renta' o 'Fondo de ahorro' son exactamente los casos donde clasificar por el nombre del concepto produce un CFDI mal timbrado: su exención depende del límite anual, no de cómo se llame el concepto.",
            .Columnas = {"Claves", "Grupo", "De qué depende", "Fundamento"},
            .Filas = New List(Of String())({
                Fila("029 a 037, 047, 048",
                     "Vales y ayudas (despensa, restaurante, gasolina, ropa, renta, transporte, útiles, anteojos, funeral, alimentación, habitación)",
                     "Previsión social: debe concederse de manera general Y el límite del último párrafo del art. 93 (la exención se limita cuando el ingreso anual más la exención excede 7 UMA elevadas al año)",
                     "LISR art. 93 fracc. VIII y último párrafo"),
                Fila("011, 012, 013, 014, 015",
                     "Seguros, cuotas sindicales, subsidios por incapacidad, becas",
                     "Mismo límite de previsión social",
                     "LISR art. 93 fracc. VIII"),
                Fila("005, 006",
                     "Fondo de ahorro y caja de ahorro",
                     "Que el fondo reúna los requisitos de deducibilidad del Título II (art. 27 fracc. XI y XXI)",
                     "LISR art. 93 fracc. XI"),
                Fila("004, 026",
                     "Reembolso de gastos médicos y de funeral",
                     "Que se concedan de manera general. Excluidos del límite de 7 UMA",
                     "LISR art. 93 fracc. VI"),
                Fila("022, 023, 025",
                     "Prima de antigüedad, pagos por separación, indemnizaciones",
                     "Años de servicio y último sueldo mensual ordinario; separación entre ingreso acumulable y no acumulable",
                     "LISR art. 93 fracc. XIII"),
                Fila("039, 044, 051, 052, 053",
                     "Jubilaciones y pagos a extrabajadores",
                     "Reglas propias según sea pago único o en parcialidades",
                     "LISR art. 93 fracc. IV"),
                Fila("050",
                     "Viáticos",
                     "Que sean efectivamente erogados en servicio del patrón y comprobados con documentación fiscal",
                     "LISR art. 93 fracc. XVII"),
                Fila("056",
                     "Previsión social (clave genérica)",
                     "El límite de 7 UMA anuales",
                     "LISR art. 93 fracc. VIII y IX"),
                Fila("024, 045",
                     "Seguro de retiro, ingresos en acciones",
                     "Origen del recurso / momento de ejercicio",
                     "LISR art. 93 y 94")
            })
        })

        ' ============================================================
        ' 8. EL ACUMULADO ANUAL
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "8. Topes anuales y su acumulado",
            .Texto = "Un tope ANUAL no se puede evaluar mirando solo el periodo que se está timbrando. Si el aguinaldo se paga en dos exhibiciones, la segunda solo puede exentar lo que le sobró a la primera." & vbCrLf & vbCrLf &
                     "Por eso el sistema lleva un acumulado por empleado, ejercicio y clave. Dos detalles de cómo funciona, que importan si algo sale raro:" & vbCrLf & vbCrLf &
                     "1. El tope se consume al TIMBRAR, no al calcular. Un cálculo de prueba o un rechazo del PAC no gastan exención." & vbCrLf &
                     "2. El acumulado se lee cruzando contra el estado real del timbre, así que CANCELAR un CFDI libera su tope automáticamente, sin corregir nada a mano.",
            .Columnas = {"Clave", "Percepción", "Tope anual", "Qué pasa si se rebasa"},
            .Filas = New List(Of String())({
                Fila("002", "Aguinaldo", "30 días de UMA por año calendario", "El excedente se grava (fracc. XV)"),
                Fila("021", "Prima vacacional", "15 días de UMA por año calendario", "El excedente se grava"),
                Fila("003", "PTU", "15 días de UMA por año calendario", "El excedente se grava")
            })
        })

        ' ============================================================
        ' 9. LA VERIFICACIÓN CONTRA LA BD
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "9. Lo que el sistema tiene cargado hoy",
            .Texto = "Esta es la ÚNICA sección que lee la base de datos, y existe por una razón concreta: el resto de este anexo está compilado dentro del programa, así que podría quedarse atrás de lo que el motor aplica de verdad si mañana se carga una vigencia nueva." & vbCrLf & vbCrLf &
                     "Aquí se muestran las reglas realmente vigentes y se avisa si no cuadran con lo que este anexo describe. Si hay discrepancia, LO QUE MANDA ES LA BASE: es lo que el sistema usa para calcular.",
            .Columnas = {"Clave", "Percepción", "Tipo de regla", "Exención", "Periodo", "Forma general", "Fundamento", "Vigente desde"},
            .Filas = New List(Of String())(),
            .EsDinamica = True
        })

        ' ============================================================
        ' 10. SEMILLA VS. SAT
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "10. Catálogos: semilla y actualización",
            .Texto = "Los catálogos de claves del SAT (percepciones, deducciones, bancos, tipos de contrato...) tienen dos orígenes posibles, y la diferencia importa:" & vbCrLf & vbCrLf &
                     "SEMILLA — la copia que trae el instalador. Sirve para que una instalación nueva o recién reinicializada funcione sin conexión desde el primer día." & vbCrLf & vbCrLf &
                     "SAT — la que el usuario descarga del portal desde el Módulo Fiscal. Siempre gana sobre la semilla, y volver a sembrar NUNCA la pisa." & vbCrLf & vbCrLf &
                     "UN DETALLE QUE CONVIENE SABER: quien valida al timbrar es el PAC, contra su propia copia del catálogo. Puede haber deriva en las dos direcciones — de hecho, el archivo catNomina.xls que publica el SAT está fechado en 2022 y va por detrás de lo que el PAC acepta (le faltan las claves de percepción 054-056 y las de deducción 108-113). Por eso la descarga del SAT no borra lo que ya había: solo actualiza y agrega.",
            .Columnas = {"Situación", "Qué hace el sistema"},
            .Filas = New List(Of String())({
                Fila("Instalación nueva", "Carga la semilla compilada. Ya se puede trabajar sin conexión"),
                Fila("Se reinicializa el sistema", "Los catálogos y las tablas de ley NO se borran: no son datos de la empresa, son del SAT"),
                Fila("El usuario descarga del SAT", "Las claves bajadas quedan marcadas 'SAT' y mandan sobre la semilla"),
                Fila("Se vuelve a sembrar después", "Solo se reescriben las filas 'SEMILLA'. Lo bajado del SAT queda intacto"),
                Fila("El SAT ya no publica una clave que el PAC sí acepta", "Se conserva: borrar dejaría sin poder mapear percepciones válidas")
            })
        })

        ' ============================================================
        ' 11. FUENTES
        ' ============================================================
        s.Add(New SeccionAnexo With {
            .Titulo = "11. Fuentes oficiales",
            .Texto = "Documentos que se consultaron para armar este anexo, todos leídos directamente de la fuente — no de blogs ni de calculadoras de terceros." & vbCrLf & vbCrLf &
                     "Recordatorio: el tratamiento gravado/exento de cada percepción NO está en ningún catálogo descargable del SAT. El catálogo da la clave; la exención sale de la ley.",
            .Columnas = {"Documento", "Qué resuelve", "Referencia"},
            .Filas = New List(Of String())({
                Fila("Ley del ISR, art. 93", "Qué parte de cada percepción va exenta y con qué tope", "Texto vigente, Cámara de Diputados (Última Reforma DOF 01-04-2024)"),
                Fila("Ley del ISR, art. 96", "Tarifa de retención de ISR", "Anexo 8 de la RMF, publicado en el DOF cada diciembre"),
                Fila("Decreto de desindexación", "Que los topes en 'salario mínimo' se leen en UMA", "DOF 27-ene-2016"),
                Fila("Decreto del Subsidio para el Empleo", "La fórmula del subsidio (ya no es tabla de rangos)", "DOF 31-dic-2025"),
                Fila("Ley del Seguro Social", "Cuotas obreras que se retienen al trabajador", "Texto vigente, última reforma DOF 15-01-2026"),
                Fila("Valor de la UMA", "La unidad con la que se calculan todos los topes", "INEGI, publicado cada 1 de febrero"),
                Fila("Catálogos del complemento de Nómina", "Claves válidas de percepción, deducción, otros pagos, etc.", "catNomina.xls, portal del SAT"),
                Fila("Guía de llenado del complemento de Nómina 1.2", "Estructura del XML", "Portal del SAT")
            })
        })

        ' Returned as a new list for each form instance; nothing else changes it after
        ' construction.
        Return s
    End Function

End Class
