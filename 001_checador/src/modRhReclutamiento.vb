' Holds the recruitment catalogs, the MySQL queries that gather what a position asks of a
' candidate, the builder of the printed interview form, and the seeding of starter data.
' ConstruirFormatoEntrevista is the main consumer of the queries. It reads the position's
' description, documents, skills and questions through the connection it is given and lays them
' out as sections A to E. SembrarCatalogos runs the seeders in a fixed order, because skills look
' up document types by key and the position links look up skills and questions that must already
' exist. No function here opens or closes the MySqlConnection it receives. The vacancy list also
' reads the branch permissions held in Sesion.
Imports MySql.Data.MySqlClient

Public Module modRhReclutamiento

    ' Catálogos fijos de reclutamiento. Toda comparación (conteos en reportes, valores
    ' guardados) se hace contra estas cadenas. Si la app llegara a traducirse, hay
    ' que traducir etiquetas, NUNCA estas constantes.

    Public ReadOnly Niveles() As String = {
        "En capacitación", "Básico", "Trabaja solo", "Avanzado", "Puede enseñar"}

    ''' <summary>
    ''' The leading empty string means no minimum, the same "" that PuestoSembrado.Escolaridad
    ''' treats as indistinct. The seeded profiles store PRIMARIA, SECUNDARIA, PREPARATORIA or
    ''' TECNICA from this list into rh_puesto_perfil.escolaridad_min.
    ''' </summary>
    Public ReadOnly Escolaridades() As String = {
        "", "PRIMARIA", "SECUNDARIA", "PREPARATORIA", "TECNICA", "LICENCIATURA", "POSGRADO"}

    ''' <summary>
    ''' Risk codes for the position profile. Every seeded entry's Riesgo (CARGA, OFICINA, CAMPO,
    ''' CARRETERA, MAQUINARIA) is one of these, and PuestoSembrado defaults to OFICINA.
    ''' </summary>
    Public ReadOnly Riesgos() As String = {
        "OFICINA", "CAMPO", "CARGA", "MAQUINARIA", "ALTURA", "QUIMICOS", "CARRETERA"}

    ''' <summary>
    ''' The empty first entry means no recommendation yet. TextoRecomendacion maps it to "" and the
    ''' printed form shows it with no box marked.
    ''' </summary>
    Public ReadOnly Recomendaciones() As String = {
        "", "CONTRATAR", "SEGUNDA", "DESCARTAR"}

    ''' <summary>
    ''' Interview states are stored as these codes, with underscores, rather than as display text.
    ''' </summary>
    Public ReadOnly EstadosEntrevista() As String = {
        "PROGRAMADA", "REALIZADA", "NO_ASISTIO", "CANCELADA"}

    ''' <summary>
    ''' Every seeded question, general or per position, carries one of these five categories.
    ''' </summary>
    Public ReadOnly CategoriasPregunta() As String = {
        "GENERAL", "TECNICA", "ACTITUD", "SEGURIDAD", "EXPERIENCIA"}

    ''' <summary>
    ''' The literal 'ABIERTA' in the vacancy query must stay equal to the first entry here, since it
    ''' drives both the open-only filter and the label suffix.
    ''' </summary>
    Public ReadOnly EstadosVacante() As String = {"ABIERTA", "CERRADA", "CANCELADA"}

    ''' <summary>
    ''' Maps a 1-based level to its label: 1 gives "En capacitación", 3 gives "Trabaja solo" and 5
    ''' gives "Puede enseñar". Zero, negatives or anything above the array length return a dash
    ''' instead of throwing.
    ''' </summary>
    Public Function NombreNivel(ByVal n As Integer) As String
        If n < 1 OrElse n > Niveles.Length Then Return "—"
        ' The index is shifted by one because stored levels start at 1 while the array starts at
        ' 0.
        Return Niveles(n - 1)
    End Function

    ''' <summary>
    ''' Turns a stored recommendation code into display text. Because the key is trimmed and
    ''' upper-cased with invariant rules first, " segunda " yields "Segunda entrevista".
    ''' </summary>
    Public Function TextoRecomendacion(ByVal clave As String) As String
        ' Nothing becomes "" before Trim, so a null key cannot fail. Any unknown code, including
        ' the empty one, falls to Case Else and returns "".
        Select Case (If(clave, "")).Trim.ToUpperInvariant
            Case "CONTRATAR" : Return "Contratar"
            Case "SEGUNDA" : Return "Segunda entrevista"
            Case "DESCARTAR" : Return "Descartar"
            Case Else : Return ""
        End Select
    End Function

    ' ── Consultas que arman el guion, el progreso del candidato y la impresión ──

    ' Preguntas que se le hacen a un candidato de ESTE puesto: todas las generales
    ' (aplican a cualquier vacante) más las propias del puesto. El primer bloque son
    ' las generales; a partir de ahí, el formato las separa.
    Public Function ObtenerPreguntasDeEntrevista(ByVal cn As MySqlConnection, ByVal idPuesto As Integer) As DataTable
        ' The form builder reads es_general, texto and renglones. The IF forces es_general to 0 or
        ' 1, so a NULL general flag counts as position-specific.
        Dim dt As New DataTable
        ' The LEFT JOIN attaches a link row only for this position. The WHERE keeps general
        ' questions plus the ones linked here and drops inactive ones, with a NULL activo counting
        ' as active. general DESC puts generals first, and ConstruirFormatoEntrevista relies on
        ' that to open section C before D. Unlinked generals have IFNULL(pp.orden, 0) = 0, so
        ' their own p.orden decides their order; position questions follow the link's orden.
        Using da As New MySqlDataAdapter(
            "SELECT p.id, p.texto, p.tipo, p.categoria, p.renglones, " &
            "       IF(p.general = 1, 1, 0) AS es_general " &
            "FROM rh_preguntas p " &
            "LEFT JOIN rh_puesto_pregunta pp " &
            "ON pp.id_pregunta = p.id AND pp.id_puesto = @pue " &
            "WHERE IFNULL(p.activo,1) = 1 " &
            "AND (p.general = 1 OR pp.id IS NOT NULL) " &
            "ORDER BY p.general DESC, IFNULL(pp.orden, 0), p.orden, p.id", cn)
            da.SelectCommand.Parameters.AddWithValue("@pue", idPuesto)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ' Documentos que exige el puesto, para marcar "entregó / falta" y, si caduca,
    ' anotar la vigencia en la columna de observaciones.
    Public Function ObtenerDocumentosDePuesto(ByVal cn As MySqlConnection, ByVal idPuesto As Integer) As DataTable
        Dim dt As New DataTable
        ' Same shape as the question query. Types with obligatorio = 1 are required for every
        ' position (para_todos); the rest appear only when rh_puesto_documento_requisito links
        ' them to this position. Inactive types drop out, NULL activo counting as active.
        ' Required-for-all types sort first, then by name. The form reads vence to decide whether
        ' a line asks for the document's validity.
        Using da As New MySqlDataAdapter(
            "SELECT t.id, t.nombre, t.vence, IF(t.obligatorio = 1, 1, 0) AS para_todos " &
            "FROM rh_documento_tipos t " &
            "LEFT JOIN rh_puesto_documento_requisito rp " &
            "       ON rp.id_documento_tipo = t.id AND rp.id_puesto = @pue " &
            "WHERE IFNULL(t.activo,1) = 1 " &
            "AND (t.obligatorio = 1 OR rp.id IS NOT NULL) " &
            "ORDER BY t.obligatorio DESC, t.nombre", cn)
            da.SelectCommand.Parameters.AddWithValue("@pue", idPuesto)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ' Skills que pide el puesto, con el nivel requerido y si es indispensable.
    Public Function ObtenerSkillsDePuesto(ByVal cn As MySqlConnection, ByVal idPuesto As Integer) As DataTable
        Dim dt As New DataTable
        ' The inner join starts from the link table, so only skills attached to this position
        ' appear. A skill marked inactive disappears from the form while its link row stays.
        ' nivel_requerido and indispensable come from the link; the form only uses nombre and
        ' indispensable.
        Using da As New MySqlDataAdapter(
            "SELECT s.id, s.nombre, s.tipo, ps.nivel_requerido, ps.indispensable " &
            "FROM rh_puesto_skill ps " &
            "JOIN rh_skills s ON s.id = ps.id_skill " &
            "WHERE ps.id_puesto = @pue AND IFNULL(s.activo,1) = 1 " &
            "ORDER BY ps.orden, s.nombre", cn)
            da.SelectCommand.Parameters.AddWithValue("@pue", idPuesto)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ' Descripción del puesto, para los encabezados de impresión.
    Public Function DescripcionPuesto(ByVal cn As MySqlConnection, ByVal idPuesto As Integer) As String
        Using cmd As New MySqlCommand("SELECT descripcion FROM puestos_empleado WHERE id = @id", cn)
            cmd.Parameters.AddWithValue("@id", idPuesto)
            Dim r = cmd.ExecuteScalar()
            ' Returns "" when no row matches or the description is NULL, so callers can
            ' concatenate it directly. For an unknown position the form then shows an empty
            ' Vacante field and the title "D. Preguntas de ".
            If r Is Nothing OrElse IsDBNull(r) Then Return ""
            Return Convert.ToString(r)
        End Using
    End Function

    ' ── Vacantes ──────────────────────────────────────────────────────────────
    ' Toda entrevista pertenece a una vacante; la vacante fija el puesto (y, si la
    ' define, la sucursal). Cerrada una vacante se deja de ofrecer para entrevistas
    ' nuevas, pero las que ya existen conservan su liga.

    ' Etiqueta legible: "#4 · Auxiliar de despacho · Centro · CERRADA".
    ' incluirId deja en la lista una vacante ya cerrada cuando se está
    ' reabriendo una entrevista vieja para corregirla.
    Public Function ObtenerVacantesParaCombo(ByVal cn As MySqlConnection,
                                             ByVal soloAbiertas As Boolean,
                                             Optional ByVal incluirId As Integer = 0) As DataTable
        ' The label is built in SQL. CONCAT with a NULL branch name yields NULL, which IFNULL
        ' turns into "", so a branch-less vacancy reads "#7 · Cajera". A missing position reads
        ' "(sin puesto)". The state suffix is added only when the state is not ABIERTA.
        Dim sql As String =
            "SELECT v.id, CONCAT('#', v.id, ' · ', IFNULL(p.descripcion,'(sin puesto)'), " &
            "       IFNULL(CONCAT(' · ', s.nombre), ''), " &
            "       IF(v.estado = 'ABIERTA', '', CONCAT(' · ', v.estado))) AS etiqueta " &
            "FROM rh_vacantes v " &
            "LEFT JOIN puestos_empleado p ON p.id = v.id_puesto " &
            "LEFT JOIN sucursales s ON s.id = v.id_sucursal " &
            "WHERE IFNULL(v.activo,1) = 1 "
        ' With soloAbiertas, the vacancy whose id equals incluirId also passes, so a closed
        ' vacancy still tied to the interview being edited stays selectable. Without soloAbiertas,
        ' every active vacancy is listed whatever its state.
        If soloAbiertas Then sql &= "AND (v.estado = 'ABIERTA' OR v.id = @inc) "
        ' The branch restriction is appended as SQL text and starts with AND, so it depends on the
        ' WHERE clause already present above.
        sql &= FiltroSucursalVacante()
        ' Ordering by the state text puts ABIERTA before CANCELADA and CERRADA alphabetically.
        ' Open vacancies therefore head the list, newest opening date first, with id DESC breaking
        ' ties.
        sql &= "ORDER BY v.estado, v.fecha_apertura DESC, v.id DESC"
        Dim dt As New DataTable
        Using da As New MySqlDataAdapter(sql, cn)
            ' This must match the condition above: the parameter is added only when the query text
            ' contains @inc.
            If soloAbiertas Then da.SelectCommand.Parameters.AddWithValue("@inc", incluirId)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ' Una vacante sin sucursal ("(cualquiera)") la ve todo usuario; las demás, sólo
    ' quien tiene acceso a esa sucursal.
    Private Function FiltroSucursalVacante() As String
        ' Users with access to every branch get no extra condition at all.
        If Sesion.AccesoTodasSucursales Then Return ""
        ' With no permitted branches the list stays "-1", so IN (-1) matches no branch and only
        ' vacancies without a branch remain visible.
        Dim perm As String = "-1"
        If Sesion.SucursalesPermitidas IsNot Nothing AndAlso Sesion.SucursalesPermitidas.Count > 0 Then
            ' Ids are written into the SQL text itself. For example, permitted branches 2 and 5
            ' produce "IN (2,5)".
            perm = String.Join(",", Sesion.SucursalesPermitidas)
        End If
        ' "id_sucursal IS NULL" keeps branch-less vacancies visible to everyone. The trailing
        ' space lets the ORDER BY be appended directly.
        Return "AND (v.id_sucursal IS NULL OR v.id_sucursal IN (" & perm & ")) "
    End Function

    ' Puesto y sucursal de la vacante: con eso se llena la entrevista.
    Public Function DatosDeVacante(ByVal cn As MySqlConnection, ByVal idVacante As Integer) As (IdPuesto As Integer, IdSucursal As Integer)
        ' A non-positive id returns (0, 0) without querying. The same pair is returned when no row
        ' matches, so callers read 0 as "none" for both fields.
        If idVacante <= 0 Then Return (0, 0)
        Using cmd As New MySqlCommand(
            "SELECT id_puesto, IFNULL(id_sucursal,0) FROM rh_vacantes WHERE id = @id", cn)
            cmd.Parameters.AddWithValue("@id", idVacante)
            Using drd = cmd.ExecuteReader
                ' Returning from inside the Using blocks still disposes the reader and the
                ' command.
                If drd.Read Then Return (Convert.ToInt32(drd(0)), Convert.ToInt32(drd(1)))
            End Using
        End Using
        Return (0, 0)
    End Function

    ' ── Entrevistadores ───────────────────────────────────────────────────────

    ' Entrevistadores activos, por nombre, para el combo de la entrevista.
    Public Function ObtenerEntrevistadores(ByVal cn As MySqlConnection) As List(Of String)
        Dim lista As New List(Of String)
        ' Only active names are listed, alphabetically; inactive entries stay in the table but not
        ' in the combo. The result is an empty list when the table has no active rows, the case
        ' SembrarEntrevistadores tries to avoid.
        Using cmd As New MySqlCommand(
            "SELECT nombre FROM rh_entrevistadores WHERE IFNULL(activo,1) = 1 ORDER BY nombre", cn)
            Using drd = cmd.ExecuteReader
                While drd.Read : lista.Add(Convert.ToString(drd(0))) : End While
            End Using
        End Using
        Return lista
    End Function

    ' Siembra inicial sólo cuando la tabla está vacía; el día a día se administra con
    ' la pantalla. Primero se toman los usuarios activos con permiso de abrir alguna
    ' pantalla de RH, para no empezar con un combo vacío.
    Public Sub SembrarEntrevistadores(ByVal cn As MySqlConnection)
        ' Any error in these steps lands in the empty Catch and is discarded. The caller continues
        ' with whatever rows were inserted before the error.
        Try
            ' ¿Ya hay alguien, sembrado o capturado a mano?
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM rh_entrevistadores", cn)
                ' Any existing row, active or inactive, stops the seeding. A table emptied by hand
                ' is therefore refilled on the next run, but one holding a single inactive entry
                ' is not.
                If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Return
            End Using
            ' Names come from users who can open at least one form whose name starts with rh, with
            ' surnames joined and trimmed. DISTINCT collapses a user with several such permissions
            ' into one name. User id 1, the login admin, users whose status is not 1 (NULL counts
            ' as active) and blank names are left out. INSERT IGNORE skips rows that a unique key
            ' would reject instead of failing.
            Using cmd As New MySqlCommand(
                "INSERT IGNORE INTO rh_entrevistadores (nombre, cargo, activo) " &
                "SELECT DISTINCT TRIM(CONCAT(u.nombre, ' ', IFNULL(u.paterno,''), ' ', IFNULL(u.materno,''))), " &
                "       'Recursos Humanos', 1 " &
                "FROM usuarios u " &
                "JOIN permisos pe ON pe.usuario_id = u.id AND IFNULL(pe.puede_abrir,0) = 1 " &
                "JOIN formularios f ON f.id = pe.formulario_id AND f.nombre_formulario LIKE 'rh%' " &
                "WHERE IFNULL(u.status,1) = 1 AND u.id <> 1 AND u.usuario <> 'admin' " &
                "AND TRIM(CONCAT(u.nombre, ' ', IFNULL(u.paterno,''), ' ', IFNULL(u.materno,''))) <> ''", cn)
                cmd.ExecuteNonQuery()
            End Using
            ' Si no hay usuarios en pantallas de RH, se toman los nombres de
            ' entrevistador que ya se capturaron en entrevistas anteriores.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM rh_entrevistadores", cn)
                ' This second count makes the fallback run only when the first insert added
                ' nothing.
                If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Return
            End Using
            ' The fallback takes the distinct, trimmed interviewer names typed on earlier
            ' interviews. IFNULL around TRIM excludes both NULL and blank entries.
            Using cmd As New MySqlCommand(
                "INSERT IGNORE INTO rh_entrevistadores (nombre, cargo, activo) " &
                "SELECT DISTINCT TRIM(e.entrevistador), 'Recursos Humanos', 1 " &
                "FROM rh_entrevistas e WHERE IFNULL(TRIM(e.entrevistador),'') <> ''", cn)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ' ── Formato impreso de una entrevista ────────────────────────────────────
    ' El candidato y el entrevistador lo llenan a mano y lo firman. El guion va del
    ' bloque general al del puesto, en ese orden. La recomendación sale con las tres
    ' opciones y, si ya se capturó, la elegida marcada.
    Public Function ConstruirFormatoEntrevista(ByVal cn As MySqlConnection,
                                               ByVal idEntrevista As Integer,
                                               ByVal idPuesto As Integer,
                                               ByVal candidato As String,
                                               ByVal fecha As Date,
                                               ByVal entrevistador As String,
                                               ByVal residencia As String,
                                               ByVal telefono As String,
                                               ByVal escolaridad As String,
                                               ByVal expectativa As String,
                                               ByVal sucursal As String,
                                               ByVal observaciones As String,
                                               ByVal recomendacion As String) As FormatoImpreso

        ' Read once and reused for the Vacante field and the section D title; it is "" when the
        ' position is unknown.
        Dim puesto As String = DescripcionPuesto(cn, idPuesto)
        Dim f As New FormatoImpreso("Entrevista de selección")

        ' ── Encabezado: el nombre del candidato y los generales
        f.NombreDocumento = "Entrevista de selección"
        ' A blank candidate prints a placeholder as the identification, while the Candidato field
        ' below just gets "" for Nothing.
        f.Identificacion = If(String.IsNullOrWhiteSpace(candidato), "(candidato por anotar)", candidato.Trim)
        ' The folio is printed only for saved interviews and padded to five digits, so 42 gives
        ' "ENT-00042". A new interview with id 0 gets no folio.
        If idEntrevista > 0 Then f.Folio = "ENT-" & idEntrevista.ToString("00000")

        ' The order of this list is the order of the general data block. Nothing values become "",
        ' so every pair carries a string.
        Dim datos As New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Vacante", puesto),
            Tuple.Create("Fecha", fecha.ToString("dd/MM/yyyy")),
            Tuple.Create("Candidato", If(candidato, "")),
            Tuple.Create("Entrevistador", If(entrevistador, "")),
            Tuple.Create("Teléfono", If(telefono, "")),
            Tuple.Create("Ciudad o zona de residencia", If(residencia, "")),
            Tuple.Create("Nivel de estudios", If(escolaridad, "")),
            Tuple.Create("Expectativa salarial", If(expectativa, ""))}
        ' The branch line is optional and appears only when a non-blank branch name is passed.
        If Not String.IsNullOrWhiteSpace(sucursal) Then
            datos.Add(Tuple.Create("Centro de trabajo", sucursal))
        End If
        f.AgregarGenerales(datos)

        ' ── A. Documentos: entrega/falta; si caduca, la vigencia en el renglón
        Dim ddocs As DataTable = ObtenerDocumentosDePuesto(cn, idPuesto)
        ' Section A is omitted entirely when the position requires no documents. Section letters
        ' are fixed text, so a missing A or B does not reletter the later sections.
        If ddocs.Rows.Count > 0 Then
            f.AgregarSeccion(
               "A. Documentos que exige este puesto",
               "Se marca lo que el candidato trae. De los que caducan se anota la vigencia: " &
               "de ahí sale el aviso después, en Documentos por vencer.")
            For Each drd As DataRow In ddocs.Rows
                ' Each line starts with an empty box for marking the document as delivered or
                ' missing.
                Dim linea As String = "(  )  " & Convert.ToString(drd("nombre"))
                ' Expiring types (vence = 1) ask for class, folio and validity, the data later
                ' used for expiry alerts; the rest ask only for remarks. Either way, one writing
                ' line is reserved.
                If Convert.ToInt32(drd("vence")) = 1 Then
                    f.AgregarRenglonesParaEscribir(linea & "   —   tipo o clase, folio y VIGENCIA:", 1)
                Else
                    f.AgregarRenglonesParaEscribir(linea & "   —   observaciones:", 1)
                End If
            Next
        End If

        ' ── B. Habilidades: nivel que el entrevistador reconoce por evidencia
        Dim skills As DataTable = ObtenerSkillsDePuesto(cn, idPuesto)
        ' Section B appears only when at least one active skill is linked to the position.
        If skills.Rows.Count > 0 Then
            f.AgregarSeccion(
               "B. Habilidades que exige este puesto",
               "Se marca el nivel que el entrevistador le reconoce, no el que el candidato dice tener.")
            ' A single option string is shared by all skills, one box per level in Niveles order:
            ' "(  ) En capacitación   (  ) Básico   (  ) Trabaja solo ...", three spaces apart.
            Dim opts As String = String.Join("   ", Niveles.Select(Function(niv) "(  ) " & niv))
            For Each drd As DataRow In skills.Rows
                Dim nombre As String = Convert.ToString(drd("nombre"))
                ' The asterisk marks an indispensable skill and matches the note printed after the
                ' list.
                If Convert.ToInt32(drd("indispensable")) = 1 Then nombre &= "  *"
                f.AgregarCampo(nombre, opts)
            Next
            ' NombreNivel(3) gives "Trabaja solo", lower-cased in the note. 3 is also the
            ' nivel_requerido that SembrarRelacionesDePuesto stores for every seeded skill link.
            f.AgregarNota("Las habilidades marcadas con * son indispensables para el puesto; " &
                          "el nivel que pide el perfil es " & NombreNivel(3).ToLowerInvariant &
                          " salvo que se indique otro.")
        End If

        ' ── C y D. Preguntas: generales primero, las del puesto después.
        ' Un renglón por respuesta: el corte lo decide una persona leyendo, no una suma.
        Dim dpre As DataTable = ObtenerPreguntasDeEntrevista(cn, idPuesto)
        ' num keeps counting across both sections. With the sixteen seeded general questions, a
        ' position's first own question prints as 17.
        Dim num As Integer = 0
        Dim huboGenerales As Boolean = False
        Dim huboDelPuesto As Boolean = False
        For Each drd As DataRow In dpre.Rows
            Dim esGeneral As Boolean = Convert.ToInt32(drd("es_general")) = 1
            ' Each flag stops its header from repeating. If there are no generals, section D
            ' appears alone; with no questions at all, neither header is printed.
            If esGeneral AndAlso Not huboGenerales Then
                f.AgregarSeccion("C. Preguntas generales",
                                 "Las mismas para toda vacante: es lo que permite comparar a dos candidatos.")
                huboGenerales = True
            ElseIf Not esGeneral AndAlso Not huboDelPuesto Then
                f.AgregarSeccion("D. Preguntas de " & puesto,
                                 "Sólo de este puesto. Son las que separan a quien puede del que no.")
                huboDelPuesto = True
            End If
            num += 1
            Dim rs As Integer = 2
            ' The answer gets 2 lines when renglones is NULL. A stored value of 3 reserves three
            ' lines, 1 reserves one.
            If Not IsDBNull(drd("renglones")) Then rs = Convert.ToInt32(drd("renglones"))
            f.AgregarRenglonesParaEscribir(num.ToString & ". " & Convert.ToString(drd("texto")), rs)
        Next

        ' ── E. Cierre: observaciones y la recomendación CON sus tres opciones
        f.AgregarSeccion("E. Cierre",
                         "Lo que sigue lo llena el entrevistador.")
        ' Typed observations print as a filled field; when they are blank, five empty lines are
        ' left for handwriting.
        If String.IsNullOrWhiteSpace(observaciones) Then
            f.AgregarRenglonesParaEscribir("Observaciones de la entrevista:", 5)
        Else
            f.AgregarCampo("Observaciones de la entrevista", observaciones)
        End If
        ' The comparison ignores case but not spaces. "segunda" marks the second box, while "
        ' SEGUNDA" with a leading space marks none. Nothing is compared as "". At most one box
        ' gets the X, because the three codes differ.
        Dim mark = Function(clave As String) If(String.Equals(If(recomendacion, ""), clave, StringComparison.OrdinalIgnoreCase), "( X )", "(   )")
        ' All three options always print, so the interviewer can mark one by hand when nothing was
        ' captured.
        f.AgregarCampo("Recomendación del entrevistador",
                       mark("CONTRATAR") & " Contratar        " &
                       mark("SEGUNDA") & " Segunda entrevista        " &
                       mark("DESCARTAR") & " Descartar")
        ' Each pair holds a signature caption and a name. The name is "" for Nothing, so both
        ' signature entries are still added.
        f.AgregarFirmas(New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Firma del candidato", If(candidato, "")),
            Tuple.Create("Firma del entrevistador", If(entrevistador, ""))})
        ' The data-use notice is always appended last, after the signatures.
        f.AgregarNota("Los datos de este formato se recaban únicamente para el proceso de " &
                      "selección de esta vacante, se conservan mientras dure el proceso y no " &
                      "se comparten con terceros. El candidato puede solicitar su acceso, " &
                      "rectificación o cancelación con el área de Recursos Humanos.")
        Return f
    End Function

    ' ── Catálogos iniciales ───────────────────────────────────────────────────
    ' Datos de partida: entrevistadores, tipos de documento, habilidades, preguntas y
    ' sus relaciones con los puestos, para no empezar con el reclutamiento vacío.
    ' Se apoya en CLAVES ESTABLES (nunca en el id) y en INSERT IGNORE, así que se puede
    ' volver a correr sin duplicar ni pisar lo capturado.
    Public Sub SembrarCatalogos(ByVal cn As MySqlConnection)
        ' Order matters. Document types must exist before skills resolve their backing document by
        ' key, and skills and questions must exist before the position links look them up by key
        ' or text. Interviewer seeding swallows its own errors; the other steps have no Try, so an
        ' exception stops the sequence and reaches the caller.
        SembrarEntrevistadores(cn)
        SembrarTiposDocumentoDeReclutamiento(cn)
        SembrarHabilidades(cn)
        SembrarPreguntas(cn)
        SembrarRelacionesDePuesto(cn)
    End Sub

    Private Sub SembrarTiposDocumentoDeReclutamiento(ByVal cn As MySqlConnection)
        ' dias_alerta arranca en 30; obligatorio = 0: cada puesto decide si lo exige.
        Dim base() As (clave As String, nombre As String, vence As Integer) = {
            ("LIC_FEDERAL", "Licencia federal de conductor (SICT)", 1),
            ("TOXICOLOGICO", "Constancia toxicológica", 1),
            ("REFERENCIAS", "Referencias laborales por escrito", 0)}
        ' With INSERT IGNORE, a row that a unique key rejects is skipped without error. Re-running
        ' does not overwrite a type that is already stored.
        For Each it In base
            Using cmd As New MySqlCommand(
                "INSERT IGNORE INTO rh_documento_tipos (clave, nombre, obligatorio, vence, dias_alerta, activo) " &
                "VALUES (@c, @n, 0, @v, 30, 1)", cn)
                cmd.Parameters.AddWithValue("@c", it.clave)
                cmd.Parameters.AddWithValue("@n", it.nombre)
                cmd.Parameters.AddWithValue("@v", it.vence)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' Cada habilidad se liga, si aplica, al tipo de documento que la respalda (por clave).
    Private Sub SembrarHabilidades(ByVal cn As MySqlConnection)
        For Each it In HabilidadesBase()
            ' The backing document is resolved inside the insert by key. When no type has that
            ' key, the scalar subquery yields NULL and the skill is stored without a document.
            Using cmd As New MySqlCommand(
                "INSERT IGNORE INTO rh_skills (clave, nombre, tipo, id_documento_tipo, activo) " &
                "VALUES (@c, @n, @t, " &
                "(SELECT id FROM rh_documento_tipos WHERE clave = @d), 1)", cn)
                cmd.Parameters.AddWithValue("@c", it.clave)
                cmd.Parameters.AddWithValue("@n", it.nombre)
                cmd.Parameters.AddWithValue("@t", it.tipo)
                ' An empty doc key is sent as Nothing, so the subquery compares clave with NULL,
                ' matches no row and leaves id_documento_tipo NULL.
                cmd.Parameters.AddWithValue("@d", If(it.doc = "", CType(Nothing, String), it.doc))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' Las generales van primero, con orden de 10 en 10; las de cada puesto se
    ' numeran dentro del puesto.
    Private Sub SembrarPreguntas(ByVal cn As MySqlConnection)
        ' Sólo se siembra cuando la tabla está vacía, para no duplicar lo capturado.
        Dim orden As Integer
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM rh_preguntas", cn)
            ' Questions have no stable key and InsertarPregunta uses a plain INSERT, so this count
            ' is the only guard against duplicates. Any row at all, even one typed by hand, skips
            ' the whole step.
            If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Return
        End Using

        orden = 0
        For Each it In PreguntasGenerales()
            ' The sixteen generals get orden 10, 20, up to 160, leaving gaps for questions
            ' inserted between them later.
            orden += 10
            InsertarPregunta(cn, it.texto, it.tipo, it.categoria, True, it.renglones, orden)
        Next
        ' Questions are inserted for every seeded position, even one whose name later matches no
        ' real position. Such rows exist with general = 0 but have no link, so no form shows them.
        For Each p In PreguntasPorPuesto()
            ' orden2 restarts at 10 for each position, the same sequence SembrarRelacionesDePuesto
            ' gives the link rows.
            Dim orden2 As Integer = 0
            For Each it In p.Preguntas
                orden2 += 10
                InsertarPregunta(cn, it.texto, it.tipo, it.categoria, False, it.renglones, orden2)
            Next
        Next
    End Sub

    ''' <summary>
    ''' A plain INSERT with no IGNORE: calling it twice with the same text creates two rows.
    ''' SembrarPreguntas checks for an empty table first for this reason.
    ''' </summary>
    Private Sub InsertarPregunta(ByVal cn As MySqlConnection, ByVal texto As String,
                                 ByVal tipo As String, ByVal categoria As String,
                                 ByVal general As Boolean, ByVal renglones As Integer,
                                 ByVal orden As Integer)
        Using cmd As New MySqlCommand(
            "INSERT INTO rh_preguntas (texto, tipo, categoria, general, renglones, orden, activo) " &
            "VALUES (@t, @ti, @c, @g, @r, @o, 1)", cn)
            cmd.Parameters.AddWithValue("@t", texto)
            cmd.Parameters.AddWithValue("@ti", tipo)
            cmd.Parameters.AddWithValue("@c", categoria)
            ' general is stored as 1 or 0, the values the question query compares against.
            cmd.Parameters.AddWithValue("@g", If(general, 1, 0))
            cmd.Parameters.AddWithValue("@r", renglones)
            cmd.Parameters.AddWithValue("@o", orden)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Relaciona preguntas, habilidades, documentos y perfil con los puestos que ya
    ' existen, buscándolos por nombre. INSERT IGNORE no toca lo que ya está.
    Private Sub SembrarRelacionesDePuesto(ByVal cn As MySqlConnection)
        ' Unlike the question seeding, this runs on every call, not only on an empty database.
        ' Every insert is IGNORE, so existing links, levels and profiles keep their captured
        ' values.
        For Each p In PreguntasPorPuesto()
            Dim idPuesto As Integer = BuscarPuestoPorNombre(cn, p.Puesto)
            ' Seeded positions that do not exist in puestos_empleado are skipped without notice.
            If idPuesto = 0 Then Continue For

            Dim ordenP As Integer = 0
            For Each it In p.Preguntas
                ' ordenP follows the same 10-step sequence as the question's own orden, so the
                ' form keeps the order listed in PuestoSembrado.
                ordenP += 10
                ' The question is found by exact text among non-general rows. LIMIT 1 without
                ' ORDER BY takes whichever match the server returns first. Texts repeated across
                ' positions, like the accidents question, were inserted once per position, so
                ' several positions can link to the same row. When no text matches, INSERT ...
                ' SELECT inserts nothing.
                Using cmd As New MySqlCommand(
                    "INSERT IGNORE INTO rh_puesto_pregunta (id_puesto, id_pregunta, orden) " &
                    "SELECT @pue, id, @o FROM rh_preguntas WHERE texto = @t AND general = 0 LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@pue", idPuesto)
                    cmd.Parameters.AddWithValue("@o", ordenP)
                    cmd.Parameters.AddWithValue("@t", it.texto)
                    cmd.ExecuteNonQuery()
                End Using
            Next

            ' Habilidades con nivel requerido 3 e indispensables; luego los documentos
            ' que exige el puesto.
            Dim ordenS As Integer = 0
            ' Every seeded skill link gets nivel_requerido 3 and indispensable 1. As a result,
            ' every seeded skill prints with an asterisk, and the form's note names level 3.
            For Each clave In p.Habilidades
                ordenS += 10
                ' A skill key with no matching row makes the SELECT empty, so no link is inserted
                ' and nothing fails.
                Using cmd As New MySqlCommand(
                    "INSERT IGNORE INTO rh_puesto_skill (id_puesto, id_skill, nivel_requerido, indispensable, orden) " &
                    "SELECT @pue, id, 3, 1, @o FROM rh_skills WHERE clave = @c LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@pue", idPuesto)
                    cmd.Parameters.AddWithValue("@o", ordenS)
                    cmd.Parameters.AddWithValue("@c", clave)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            ' Document links carry no order, because ObtenerDocumentosDePuesto sorts by name. A
            ' key that matches no type inserts nothing.
            For Each clave In p.Documentos
                Using cmd As New MySqlCommand(
                    "INSERT IGNORE INTO rh_puesto_documento_requisito (id_puesto, id_documento_tipo) " &
                    "SELECT @pue, id FROM rh_documento_tipos WHERE clave = @c LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@pue", idPuesto)
                    cmd.Parameters.AddWithValue("@c", clave)
                    cmd.ExecuteNonQuery()
                End Using
            Next

            ' Perfil de reclutamiento del puesto. Si ya existe no se toca, para que
            ' los datos capturados a mano no se pierdan.
            Using cmd As New MySqlCommand(
                "INSERT IGNORE INTO rh_puesto_perfil (id_puesto, escolaridad_min, experiencia_meses, edad_minima, riesgo) " &
                "VALUES (@pue, @esc, @exp, 18, @rie)", cn)
                ' edad_minima is fixed at 18 for every seeded profile. Schooling, months of
                ' experience and risk come from the PuestoSembrado entry.
                cmd.Parameters.AddWithValue("@pue", idPuesto)
                cmd.Parameters.AddWithValue("@esc", p.Escolaridad)
                cmd.Parameters.AddWithValue("@exp", p.ExperienciaMeses)
                cmd.Parameters.AddWithValue("@rie", p.Riesgo)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Function BuscarPuestoPorNombre(ByVal cn As MySqlConnection, ByVal nombre As String) As Integer
        Using cmd As New MySqlCommand(
            "SELECT id FROM puestos_empleado WHERE LOWER(TRIM(descripcion)) = LOWER(TRIM(@n)) LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@n", nombre)
            Dim r = cmd.ExecuteScalar()
            ' Returns 0 for no match or a NULL id, which SembrarRelacionesDePuesto treats as
            ' "position not found".
            Return If(r Is Nothing OrElse IsDBNull(r), 0, Convert.ToInt32(r))
        End Using
    End Function

    ' Habilidades del negocio: (clave, nombre, tipo, clave del documento que la respalda)
    Private Function HabilidadesBase() As List(Of (clave As String, nombre As String, tipo As String, doc As String))
        ' Each tuple is a stable key, a display name, a kind and the key of the backing document
        ' type ("" for none). MANEJO_VEHICULO, MANEJO_TORTON and MANEJO_LIGERA point to LICENCIA,
        ' and MANEJO_TRACTO points to LIC_FEDERAL. The keys must match those listed in
        ' PuestoSembrado.Habilidades, because links are resolved by key.
        Return New List(Of (clave As String, nombre As String, tipo As String, doc As String)) From {
            ("CARGA_COSTAL", "Carga y estiba de costal", "HABILIDAD", ""),
            ("PATIN", "Patín hidráulico", "EQUIPO", ""),
            ("MONTACARGAS", "Montacargas", "EQUIPO", ""),
            ("CONTEO_BULTOS", "Conteo y control de bultos", "HABILIDAD", ""),
            ("EPP", "Uso de equipo de protección", "SEGURIDAD", ""),
            ("BASCULA", "Báscula camionera", "EQUIPO", ""),
            ("DOCS_EMBARQUE", "Documentos de embarque", "HABILIDAD", ""),
            ("INVENTARIOS", "Sistema de inventarios", "SISTEMA", ""),
            ("ALMACEN_PEPS", "Acomodo de almacén (primero lo viejo)", "HABILIDAD", ""),
            ("ARMADO_PEDIDO", "Armado de pedido", "HABILIDAD", ""),
            ("CORTE_CAJA", "Corte de caja", "HABILIDAD", ""),
            ("TERMINAL", "Terminal bancaria", "EQUIPO", ""),
            ("FACTURACION", "Facturación / CFDI", "SISTEMA", ""),
            ("ATENCION_CLIENTE", "Atención a cliente", "HABILIDAD", ""),
            ("BILLETE_FALSO", "Detección de billete falso", "HABILIDAD", ""),
            ("PROSPECCION", "Prospección de clientes", "HABILIDAD", ""),
            ("CREDITO_COBRANZA", "Venta a crédito y cobranza", "HABILIDAD", ""),
            ("COTIZACION", "Cotización por kilo y por bulto", "HABILIDAD", ""),
            ("CARTERA", "Manejo de cartera", "HABILIDAD", ""),
            ("MANEJO_VEHICULO", "Manejo de vehículo", "LICENCIA", "LICENCIA"),
            ("MANEJO_TRACTO", "Manejo de tracto con caja", "LICENCIA", "LIC_FEDERAL"),
            ("AMARRE_CARGA", "Amarre y lonado de carga", "HABILIDAD", ""),
            ("PREVIAJE", "Revisión pre-viaje", "HABILIDAD", ""),
            ("BITACORA_HORAS", "Bitácora de horas de servicio", "HABILIDAD", ""),
            ("MECANICA_CAMINO", "Mecánica básica de camino", "HABILIDAD", ""),
            ("MANEJO_TORTON", "Manejo de torton", "LICENCIA", "LICENCIA"),
            ("MANIOBRA_URBANA", "Maniobra urbana y entrega en tienda", "HABILIDAD", ""),
            ("COBRO_RUTA", "Cobro en ruta", "HABILIDAD", ""),
            ("MANEJO_LIGERA", "Manejo de unidad ligera", "LICENCIA", "LICENCIA"),
            ("REPARTO", "Reparto con varias paradas", "HABILIDAD", ""),
            ("ENTREGA_DOC", "Entrega documentada", "HABILIDAD", ""),
            ("RAMPA", "Uso de rampa", "EQUIPO", ""),
            ("MOTOR_DIESEL", "Motor diesel", "HABILIDAD", ""),
            ("FRENOS_AIRE", "Frenos de aire", "HABILIDAD", ""),
            ("ELECTRICO", "Sistema eléctrico", "HABILIDAD", ""),
            ("SOLDADURA", "Soldadura", "HABILIDAD", ""),
            ("ESCANER", "Diagnóstico con escáner", "EQUIPO", ""),
            ("EXCEL", "Excel", "SISTEMA", ""),
            ("ASPEL", "Aspel", "SISTEMA", ""),
            ("CONCILIACION", "Conciliación bancaria", "HABILIDAD", ""),
            ("CAPTURA_ARCHIVO", "Captura y archivo", "HABILIDAD", ""),
            ("GPS", "Plataforma GPS / rastreo", "SISTEMA", ""),
            ("BITACORA_NOVEDADES", "Bitácora de novedades", "HABILIDAD", ""),
            ("CAMARAS", "Monitoreo de cámaras", "EQUIPO", ""),
            ("COMUNICACION_OPER", "Comunicación con operadores", "HABILIDAD", ""),
            ("TURNO_NOCTURNO", "Turnos nocturnos", "HABILIDAD", "")}
    End Function

    ' Preguntas generales (van a TODO puesto), en orden de entrevista: conocer al candidato,
    ' experiencia, actitudes y seguridad
    Private Function PreguntasGenerales() As List(Of (texto As String, tipo As String, categoria As String, renglones As Integer))
        ' Each tuple is the text, the answer type (ABIERTA or SI_NO), a category from
        ' CategoriasPregunta and the lines reserved for the answer. Position in this list becomes
        ' orden 10, 20 and so on.
        Return New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
            ("Cuéntame brevemente de ti.", "ABIERTA", "GENERAL", 2),
            ("¿Cómo describirías tu experiencia laboral hasta ahora?", "ABIERTA", "EXPERIENCIA", 3),
            ("¿Qué te motivó a postularte en esta vacante? ¿Qué te llamó la atención de ella?", "ABIERTA", "GENERAL", 2),
            ("Cuéntame de tu último empleo: ¿cuáles eran tus principales responsabilidades?", "ABIERTA", "EXPERIENCIA", 3),
            ("¿Por qué deseas cambiar de empleo, o por qué saliste de tu último trabajo?", "ABIERTA", "EXPERIENCIA", 2),
            ("¿Hay alguna capacitación reciente que consideres relevante para este puesto?", "ABIERTA", "EXPERIENCIA", 2),
            ("¿Actualmente estudias o tienes planes de continuar preparándote?", "ABIERTA", "GENERAL", 2),
            ("¿Cuáles consideras que son tus principales fortalezas?", "ABIERTA", "ACTITUD", 2),
            ("¿Cómo manejas situaciones de presión?", "ABIERTA", "ACTITUD", 2),
            ("¿Cómo te describirías en el trabajo?", "ABIERTA", "ACTITUD", 2),
            ("¿Qué te gustaría aprender o desarrollar en este empleo?", "ABIERTA", "ACTITUD", 2),
            ("¿Qué te gustaría lograr profesionalmente en los próximos 3 a 5 años?", "ABIERTA", "ACTITUD", 2),
            ("¿Qué puedes aportar a la empresa?", "ABIERTA", "ACTITUD", 2),
            ("¿Qué esperas encontrar en la empresa y en este puesto?", "ABIERTA", "ACTITUD", 2),
            ("¿Existe alguna condición de salud o restricción física que debamos considerar para el desempeño seguro del puesto?", "SI_NO", "SEGURIDAD", 2),
            ("¿Podemos contactar referencias laborales? Anota nombre, empresa y teléfono.", "SI_NO", "GENERAL", 2)}
    End Function

    ' Un puesto sembrado:
    '   Documentos: claves de rh_documento_tipos que exige el puesto.
    '   Habilidades: claves de rh_skills que exige el puesto.
    '   Preguntas: las propias, en el orden en que salen tras las generales.
    Private Class PuestoSembrado
        ''' <summary>
        ''' Must equal an existing puestos_empleado description, compared trimmed and
        ''' case-insensitively; otherwise this entry's links and profile are skipped.
        ''' </summary>
        Public Property Puesto As String = ""
        Public Property Escolaridad As String = ""     ' mínima; "" = indistinta
        Public Property ExperienciaMeses As Integer = 0
        ''' <summary>
        ''' Must be one of the Riesgos codes. It is written as rh_puesto_perfil.riesgo.
        ''' </summary>
        Public Property Riesgo As String = "OFICINA"
        ''' <summary>
        ''' Document and skill keys are resolved against clave when seeding runs. A key with no
        ''' matching row simply adds no link.
        ''' </summary>
        Public Property Documentos As String() = {}
        Public Property Habilidades As String() = {}
        ''' <summary>
        ''' Question texts double as the lookup key for the link rows, so each text must stay
        ''' identical between the insert pass and the link pass.
        ''' </summary>
        Public Property Preguntas As New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer))
    End Class

    Private Function PreguntasPorPuesto() As List(Of PuestoSembrado)
        ' A fresh list is built on each call. A SembrarCatalogos run calls this up to twice, once
        ' to insert questions and once to link them, and both calls must yield the same texts in
        ' the same order.
        Dim lista As New List(Of PuestoSembrado)

        ' Documents may name keys that SembrarTiposDocumentoDeReclutamiento does not create, such
        ' as EXAMEN_MEDICO; they link only if a type with that key already exists.
        lista.Add(New PuestoSembrado With {
            .Puesto = "Auxiliar de carga", .Escolaridad = "PRIMARIA",
            .ExperienciaMeses = 0, .Riesgo = "CARGA",
            .Documentos = {"EXAMEN_MEDICO"},
            .Habilidades = {"CARGA_COSTAL", "PATIN", "MONTACARGAS", "CONTEO_BULTOS", "EPP"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿Has trabajado cargando costal o saco de 50 a 60 kg de forma continua? ¿Cuántas horas al día?", "ABIERTA", "EXPERIENCIA", 2),
                ("¿Sabes estibar tarima? ¿Por qué se amarra la carga?", "ABIERTA", "TECNICA", 2),
                ("¿Has usado patín hidráulico o montacargas? ¿Tienes constancia o DC-3?", "ABIERTA", "TECNICA", 2),
                ("¿Tienes alguna alergia o problema respiratorio con el polvo de grano o de chile seco?", "SI_NO", "SEGURIDAD", 1),
                ("¿Estás dispuesto a usar faja, botas y respirador durante todo el turno?", "SI_NO", "SEGURIDAD", 1),
                ("¿Has trabajado en cuadrilla? ¿Qué haces cuando un compañero no rinde?", "ABIERTA", "ACTITUD", 2),
                ("Cuando cargas, ¿cómo llevas la cuenta de los bultos?", "ABIERTA", "TECNICA", 2),
                ("Si al terminar la carga faltan bultos, ¿qué haces?", "ABIERTA", "ACTITUD", 2),
                ("¿Puedes quedarte a terminar una carga aunque pase tu hora de salida?", "SI_NO", "ACTITUD", 1),
                ("¿Has trabajado a destajo o por tonelada?", "ABIERTA", "EXPERIENCIA", 1)}})

        lista.Add(New PuestoSembrado With {
            .Puesto = "Auxiliar de despacho", .Escolaridad = "SECUNDARIA",
            .ExperienciaMeses = 6, .Riesgo = "CARGA",
            .Documentos = {"TITULO", "EXAMEN_MEDICO"},
            .Habilidades = {"BASCULA", "DOCS_EMBARQUE", "INVENTARIOS", "ALMACEN_PEPS", "ARMADO_PEDIDO"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿Qué documento acompaña una salida de mercancía y qué revisas antes de entregar?", "ABIERTA", "TECNICA", 2),
                ("¿Has operado báscula camionera? ¿Cómo se saca el peso neto?", "ABIERTA", "TECNICA", 2),
                ("Llega un camión sin remisión y el chofer tiene prisa. ¿Qué haces?", "ABIERTA", "ACTITUD", 2),
                ("¿Has manejado algún sistema de inventarios? ¿Cuál?", "ABIERTA", "TECNICA", 2),
                ("¿Qué haces con un faltante o un sobrante al cierre del día?", "ABIERTA", "ACTITUD", 2),
                ("¿Cómo acomodarías el almacén para que salga primero lo más viejo?", "ABIERTA", "TECNICA", 2),
                ("¿Sabes leer una orden de carga y armar el pedido sin equivocarte de calidad?", "ABIERTA", "TECNICA", 2)}})

        ' Cajera and Administrativo both list FACTURACION, so one skill row is linked to two
        ' positions.
        lista.Add(New PuestoSembrado With {
            .Puesto = "Cajera", .Escolaridad = "PREPARATORIA",
            .ExperienciaMeses = 12, .Riesgo = "OFICINA",
            .Documentos = {"TITULO", "REFERENCIAS"},
            .Habilidades = {"CORTE_CAJA", "TERMINAL", "FACTURACION", "ATENCION_CLIENTE", "BILLETE_FALSO"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿Has hecho corte de caja? ¿Cada cuándo y cómo lo cuadras?", "ABIERTA", "TECNICA", 2),
                ("¿Alguna vez te faltó dinero en un corte? ¿Qué pasó y cómo se resolvió?", "ABIERTA", "ACTITUD", 2),
                ("¿Has manejado terminal bancaria, transferencias y cheques?", "ABIERTA", "TECNICA", 2),
                ("¿Has emitido facturas o CFDI? ¿En qué sistema?", "ABIERTA", "TECNICA", 2),
                ("Un cliente reclama que le cobraste de más y hay fila. ¿Qué haces?", "ABIERTA", "ACTITUD", 2),
                ("¿Qué monto máximo de efectivo has tenido bajo tu resguardo?", "ABIERTA", "EXPERIENCIA", 1),
                ("¿Sabes cómo distinguir un billete falso?", "ABIERTA", "TECNICA", 1)}})

        lista.Add(New PuestoSembrado With {
            .Puesto = "Vendedor", .Escolaridad = "PREPARATORIA",
            .ExperienciaMeses = 12, .Riesgo = "CAMPO",
            .Documentos = {"LICENCIA", "TITULO"},
            .Habilidades = {"PROSPECCION", "CREDITO_COBRANZA", "COTIZACION", "CARTERA", "MANEJO_VEHICULO"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿Qué producto vendías y a qué tipo de cliente?", "ABIERTA", "EXPERIENCIA", 2),
                ("¿Manejabas cartera propia? ¿De cuántos clientes y cuánto vendías al mes?", "ABIERTA", "EXPERIENCIA", 2),
                ("¿Has vendido a crédito? ¿Quién hacía la cobranza?", "ABIERTA", "TECNICA", 2),
                ("Un cliente te debe y quiere más mercancía. ¿Qué haces?", "ABIERTA", "ACTITUD", 2),
                ("¿Qué zonas o rutas conoces?", "ABIERTA", "EXPERIENCIA", 2),
                ("¿Sabes cotizar por kilo y por bulto, y explicarle la diferencia al cliente?", "ABIERTA", "TECNICA", 2),
                ("¿Cómo consigues un cliente nuevo?", "ABIERTA", "TECNICA", 2),
                ("¿Tienes licencia y vehículo propio? ¿Puedes viajar o quedarte a dormir fuera?", "SI_NO", "GENERAL", 1),
                ("¿Has manejado precios de lista y descuentos autorizados?", "ABIERTA", "TECNICA", 1)}})

        ' This is the only entry requiring LIC_FEDERAL, and its MANEJO_TRACTO skill is the one
        ' backed by that document type.
        lista.Add(New PuestoSembrado With {
            .Puesto = "Operadores de Tracto", .Escolaridad = "SECUNDARIA",
            .ExperienciaMeses = 24, .Riesgo = "CARRETERA",
            .Documentos = {"LIC_FEDERAL", "EXAMEN_MEDICO", "TOXICOLOGICO"},
            .Habilidades = {"MANEJO_TRACTO", "AMARRE_CARGA", "PREVIAJE", "BITACORA_HORAS", "MECANICA_CAMINO"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿Cuántos años llevas manejando tracto y con qué tipo de caja?", "ABIERTA", "EXPERIENCIA", 2),
                ("¿Qué revisas antes de salir a carretera?", "ABIERTA", "SEGURIDAD", 2),
                ("¿Cómo amarras y lonas una carga de costalería?", "ABIERTA", "TECNICA", 2),
                ("¿Qué rutas conoces?", "ABIERTA", "EXPERIENCIA", 2),
                ("¿Has tenido accidentes o infracciones en los últimos 3 años? ¿Cuáles?", "ABIERTA", "SEGURIDAD", 2),
                ("Se te poncha o falla el tracto a media carretera de noche. ¿Qué haces y a quién avisas?", "ABIERTA", "SEGURIDAD", 2),
                ("¿Llevas bitácora de horas de servicio? ¿Cómo la registras?", "ABIERTA", "SEGURIDAD", 2),
                ("¿Puedes dormir fuera? ¿Cuántas noches seguidas?", "ABIERTA", "GENERAL", 1),
                ("¿Aceptas que la unidad lleva GPS y que se monitorea tu ruta?", "SI_NO", "SEGURIDAD", 1)}})

        ' Shares the accidents and GPS question texts with the tract operators' entry, so the text
        ' lookup while linking can resolve both entries to the same rows.
        lista.Add(New PuestoSembrado With {
            .Puesto = "Operadores de Torton", .Escolaridad = "SECUNDARIA",
            .ExperienciaMeses = 12, .Riesgo = "CARRETERA",
            .Documentos = {"LICENCIA", "EXAMEN_MEDICO", "TOXICOLOGICO"},
            .Habilidades = {"MANEJO_TORTON", "MANIOBRA_URBANA", "AMARRE_CARGA", "COBRO_RUTA", "PREVIAJE"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿Cuántos años llevas manejando torton?", "ABIERTA", "EXPERIENCIA", 1),
                ("¿Qué revisas antes de salir?", "ABIERTA", "SEGURIDAD", 2),
                ("¿Has hecho maniobras de entrega en calle estrecha o en tienda?", "ABIERTA", "TECNICA", 2),
                ("¿Sabes cuánto puedes cargar sin pasarte de peso? ¿Cómo lo compruebas?", "ABIERTA", "TECNICA", 2),
                ("¿Has cobrado en ruta? ¿Cómo entregabas el dinero?", "ABIERTA", "ACTITUD", 2),
                ("¿Has tenido accidentes o infracciones en los últimos 3 años? ¿Cuáles?", "ABIERTA", "SEGURIDAD", 2),
                ("Se te descompone la unidad con carga. ¿Qué haces y a quién avisas?", "ABIERTA", "SEGURIDAD", 2),
                ("¿Aceptas que la unidad lleva GPS y que se monitorea tu ruta?", "SI_NO", "SEGURIDAD", 1)}})

        ' The accidents question text appears here for a third time, with the same linking effect.
        lista.Add(New PuestoSembrado With {
            .Puesto = "Operadores Isuzu", .Escolaridad = "SECUNDARIA",
            .ExperienciaMeses = 6, .Riesgo = "CARRETERA",
            .Documentos = {"LICENCIA", "EXAMEN_MEDICO"},
            .Habilidades = {"MANEJO_LIGERA", "REPARTO", "ENTREGA_DOC", "COBRO_RUTA", "RAMPA"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿Has hecho reparto local con muchas paradas? ¿Cuántas al día?", "ABIERTA", "EXPERIENCIA", 2),
                ("¿Cómo compruebas que entregaste? (firma, sello, remisión)", "ABIERTA", "TECNICA", 2),
                ("¿Has cobrado al entregar? ¿Cómo entregabas el dinero?", "ABIERTA", "ACTITUD", 2),
                ("¿Sabes usar rampa o hacer la maniobra tú solo?", "SI_NO", "TECNICA", 1),
                ("¿Conoces la ciudad y la zona? ¿Qué colonias o municipios?", "ABIERTA", "EXPERIENCIA", 2),
                ("¿Has tenido accidentes o infracciones en los últimos 3 años? ¿Cuáles?", "ABIERTA", "SEGURIDAD", 2)}})

        lista.Add(New PuestoSembrado With {
            .Puesto = "Taller Mecanico", .Escolaridad = "TECNICA",
            .ExperienciaMeses = 24, .Riesgo = "MAQUINARIA",
            .Documentos = {"TITULO", "EXAMEN_MEDICO"},
            .Habilidades = {"MOTOR_DIESEL", "FRENOS_AIRE", "ELECTRICO", "SOLDADURA", "ESCANER"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿En qué motores diesel has trabajado?", "ABIERTA", "TECNICA", 2),
                ("Frenos de aire, suspensión, eléctrico, hidráulico: ¿cuáles dominas?", "ABIERTA", "TECNICA", 2),
                ("¿Tienes herramienta propia? ¿Cuál?", "ABIERTA", "GENERAL", 2),
                ("¿Sueldas? ¿Qué tipo de soldadura?", "ABIERTA", "TECNICA", 1),
                ("¿Has usado escáner de diagnóstico? ¿De qué marca?", "ABIERTA", "TECNICA", 1),
                ("¿Cómo documentas una reparación y las refacciones que usaste?", "ABIERTA", "TECNICA", 2),
                ("¿Qué se hace con la refacción vieja que se cambió?", "ABIERTA", "ACTITUD", 2),
                ("Un operador reporta falla y el tracto tiene que salir hoy. ¿Cómo decides si sale?", "ABIERTA", "SEGURIDAD", 2),
                ("¿Puedes salir a auxiliar una unidad varada en carretera?", "SI_NO", "GENERAL", 1)}})

        lista.Add(New PuestoSembrado With {
            .Puesto = "Administrativo", .Escolaridad = "PREPARATORIA",
            .ExperienciaMeses = 12, .Riesgo = "OFICINA",
            .Documentos = {"TITULO"},
            .Habilidades = {"EXCEL", "ASPEL", "FACTURACION", "CONCILIACION", "CAPTURA_ARCHIVO"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿Qué nivel de Excel manejas? Dame un ejemplo de algo que hayas hecho.", "ABIERTA", "TECNICA", 2),
                ("¿Has usado Aspel? ¿Qué módulo?", "ABIERTA", "TECNICA", 2),
                ("¿Has facturado o timbrado CFDI?", "ABIERTA", "TECNICA", 2),
                ("¿Has conciliado bancos o cuentas por cobrar?", "ABIERTA", "TECNICA", 2),
                ("¿Cuántos documentos capturabas al día? ¿Cómo evitabas errores?", "ABIERTA", "EXPERIENCIA", 2),
                ("Encuentras un error de otra persona en algo que ya se cerró. ¿Qué haces?", "ABIERTA", "ACTITUD", 2),
                ("¿Has manejado información confidencial (sueldos, precios, clientes)?", "ABIERTA", "ACTITUD", 2),
                ("¿Cómo organizas el archivo, físico y digital?", "ABIERTA", "TECNICA", 2)}})

        lista.Add(New PuestoSembrado With {
            .Puesto = "Monitoreo Admin", .Escolaridad = "PREPARATORIA",
            .ExperienciaMeses = 6, .Riesgo = "OFICINA",
            .Documentos = {"TITULO"},
            .Habilidades = {"GPS", "BITACORA_NOVEDADES", "CAMARAS", "COMUNICACION_OPER", "TURNO_NOCTURNO"},
            .Preguntas = New List(Of (texto As String, tipo As String, categoria As String, renglones As Integer)) From {
                ("¿Has trabajado con GPS o plataformas de rastreo? ¿Cuál?", "ABIERTA", "TECNICA", 2),
                ("¿Puedes cubrir turno nocturno, fin de semana y guardias?", "SI_NO", "GENERAL", 1),
                ("Una unidad se sale de ruta o se detiene sin motivo. ¿Qué haces y en qué orden?", "ABIERTA", "SEGURIDAD", 3),
                ("El operador te pide que no reportes una parada. ¿Qué haces?", "ABIERTA", "ACTITUD", 2),
                ("¿Cómo llevas una bitácora de novedades?", "ABIERTA", "TECNICA", 2),
                ("¿Has monitoreado cámaras?", "ABIERTA", "EXPERIENCIA", 1),
                ("¿Qué haces si se cae el sistema o se pierde la señal de una unidad?", "ABIERTA", "SEGURIDAD", 2)}})

        ' List order sets only the insertion order; each position's own questions take their orden
        ' from their place within its Preguntas list.
        Return lista
    End Function
End Module
