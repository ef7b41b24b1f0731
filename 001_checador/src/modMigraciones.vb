' Keeps an ordered catalog of one-time structure and data changes for the application's MySQL
' database, and tracks each one in the sistema_migraciones table. ReconciliarMigraciones gives
' every catalog entry one row. The row is marked applied when the entry's key table or column
' already exists, and pending otherwise. ObtenerMigracionesPendientes,
' ObtenerMigracionesPendientesRelevantes and EsquemaActual all reconcile before they read.
' AplicarMigracion runs one entry's conditional action and then its SQL list, records the outcome,
' and raises empresa_configuracion.esquema_bd, which the code here only moves upward.
' IntentarRespaldoAutomatico is separate from the catalog: it runs mysqldump with the saved
' connection settings and returns a file path plus a message for the user.
Imports System.IO
Imports MySql.Data.MySqlClient

''' <summary>
''' The database routines take a MySqlConnection that is already open and run every command on it
''' without opening or closing it. No step is wrapped in a transaction. If something fails part way,
''' the statements that already ran stay in effect, and a later run depends on the per-step
''' existence checks and on AplicarMigracion tolerating duplicate-object errors.
''' </summary>
Module modMigraciones
    ''' <summary>
    ''' Catálogo permanente de cambios estructurales versionados del sistema.
    ''' Cada migración de aquí es un cambio de estructura que hay que aplicar
    ''' una sola vez, con historial de cuándo y con qué resultado.
    ''' </summary>
    Public Function ObtenerMigracionesVersionadas() As List(Of DefinicionMigracion)
        ' The list is rebuilt on every call, so each caller gets new DefinicionMigracion objects
        ' and new lambdas. The order of the Add calls is the catalog order:
        ' ObtenerMigracionesPendientes keeps it, and ObtenerMigracionesPendientesRelevantes
        ' re-sorts it. An Id has to stay unique and must not change once shipped, because
        ' sistema_migraciones keys its rows by id_migracion (VARCHAR(80)). A renamed Id would show
        ' up as a new pending entry.
        Dim lista As New List(Of DefinicionMigracion)

        ' An entry that declares both TablaClave and ColumnaClave can be recognised by
        ' ReconciliarMigraciones. Here, if empresa_configuracion already has version_estructura_bd
        ' when the entry is first registered, the row is stored as applied retroactively and the
        ' ALTER never runs. If the column is missing, the entry stays pending until
        ' AplicarMigracion runs the ALTER.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.21_version_estructura_bd",
            .NumeroEsquema = 1,
            .VersionApp = "2.21",
            .Descripcion = "Columna empresa_configuracion.version_estructura_bd, usada por 'Verificar estado de BD' para saber con qué versión se actualizó la estructura por última vez.",
            .TablaClave = "empresa_configuracion",
            .ColumnaClave = "version_estructura_bd",
            .Sqls = New String() {"ALTER TABLE `empresa_configuracion` ADD COLUMN `version_estructura_bd` VARCHAR(10) NULL"}
        })

        ' Detection checks only banco, the first of the seven columns. A database that already has
        ' banco is recorded as applied without running any statement. A database without it runs
        ' all seven ALTERs. Any column that already exists raises MySQL error 1060, which
        ' AplicarMigracion swallows, so the remaining ALTERs still run.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.23_empleadosreal_datos_personales",
            .NumeroEsquema = 2,
            .VersionApp = "2.23",
            .Descripcion = "Columnas banco, cuenta_bancaria, tipo_contrato, telefono, telefono_emergencia, direccion y email en empleadosreal (el formulario de Empleados ya las usaba).",
            .TablaClave = "empleadosreal",
            .ColumnaClave = "banco",
            .Sqls = New String() {
                "ALTER TABLE `empleadosreal` ADD COLUMN `banco` VARCHAR(50) DEFAULT NULL",
                "ALTER TABLE `empleadosreal` ADD COLUMN `cuenta_bancaria` VARCHAR(30) DEFAULT NULL",
                "ALTER TABLE `empleadosreal` ADD COLUMN `tipo_contrato` VARCHAR(50) DEFAULT NULL",
                "ALTER TABLE `empleadosreal` ADD COLUMN `telefono` VARCHAR(20) DEFAULT NULL",
                "ALTER TABLE `empleadosreal` ADD COLUMN `telefono_emergencia` VARCHAR(20) DEFAULT NULL",
                "ALTER TABLE `empleadosreal` ADD COLUMN `direccion` VARCHAR(255) DEFAULT NULL",
                "ALTER TABLE `empleadosreal` ADD COLUMN `email` VARCHAR(100) DEFAULT NULL"
            }
        })

        ' The three statements must run in this order, because the unique index needs
        ' id_cliente_movil to exist first. id_cliente_movil is nullable, so every existing row
        ' gets NULL, and a MySQL unique index accepts many NULLs. Through its NOT NULL DEFAULT,
        ' origen_registro fills every existing row with 'RELOJ'.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.24_checadas_origen_movil",
            .NumeroEsquema = 3,
            .VersionApp = "2.24",
            .Descripcion = "checadas.origen_registro e id_cliente_movil + índice único, para identificar checadas capturadas desde la app móvil.",
            .TablaClave = "checadas",
            .ColumnaClave = "origen_registro",
            .Sqls = New String() {
                "ALTER TABLE checadas ADD COLUMN origen_registro VARCHAR(10) NOT NULL DEFAULT 'RELOJ'",
                "ALTER TABLE checadas ADD COLUMN id_cliente_movil CHAR(32) NULL",
                "ALTER TABLE checadas ADD UNIQUE INDEX uq_checadas_id_cliente_movil (id_cliente_movil)"
            }
        })

        ' Adds a single nullable INT, so every branch that already exists starts with
        ' orden_importancia NULL until someone sets a ranking.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.34_sucursales_orden_importancia",
            .NumeroEsquema = 4,
            .VersionApp = "2.34",
            .Descripcion = "sucursales.orden_importancia (1 = mayor importancia), usada por Prenómina para elegir la sucursal por defecto de usuarios sin sucursal principal asignada.",
            .TablaClave = "sucursales",
            .ColumnaClave = "orden_importancia",
            .Sqls = New String() {
                "ALTER TABLE sucursales ADD COLUMN orden_importancia INT DEFAULT NULL"
            }
        })

        ' The ALTER must come first because the UPDATE reads the new nombre column. NOT NULL
        ' DEFAULT '' gives every existing row an empty nombre. The WHERE copies descripcion only
        ' into rows whose nombre is still empty and only where descripcion has a value, so a
        ' re-run never overwrites a name that was already captured. AFTER id only sets where the
        ' column sits physically.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.35_conceptos_nomina_nombre",
            .NumeroEsquema = 5,
            .VersionApp = "2.35",
            .Descripcion = "conceptos_nomina.nombre (renombrada desde 'descripcion' en instalaciones viejas). El CRUD de Bonos y Deducciones usa 'nombre'; sin esta columna falla con 'Unknown column nombre' en INSERT/UPDATE/SELECT. No destructivo: agrega 'nombre' y copia los valores de 'descripcion', que se conserva.",
            .TablaClave = "conceptos_nomina",
            .ColumnaClave = "nombre",
            .Sqls = New String() {
                "ALTER TABLE conceptos_nomina ADD COLUMN nombre VARCHAR(100) NOT NULL DEFAULT '' AFTER id",
                "UPDATE conceptos_nomina SET nombre = descripcion WHERE (nombre = '' OR nombre IS NULL) AND descripcion IS NOT NULL"
            }
        })

        ' v2.38: "descripcion" NOT NULL sin default en instalaciones viejas.
        ' La 2.35 SOLO agregó "nombre" y copió los valores, pero no tocó
        ' "descripcion": en esas instalaciones la columna sigue NOT NULL sin
        ' default, y el INSERT de Bonos y Deducciones ya no la llena,
        ' así que dar de alta concepto nuevo fallaba con
        ' "Field descripcion doesn't have a default value". Se vuelve NULL
        ' (sin quitarla, sigue funcionando como respaldo de la descripción
        ' vieja) SOLO si existe — en instalaciones nuevas, que nunca tuvieron
        ' esa columna, no hace nada.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.38_conceptos_nomina_descripcion_nullable",
            .NumeroEsquema = 6,
            .VersionApp = "2.38",
            .Descripcion = "En instalaciones viejas, conceptos_nomina.descripcion quedó NOT NULL sin default (la 2.35 solo agregó 'nombre' y copió los valores, pero no tocó 'descripcion'). El INSERT de Bonos y Deducciones ya no llena esa columna, así que dar de alta un concepto nuevo fallaba con 'Field descripcion doesn't have a default value'. Se vuelve NULL (sin quitarla, sigue de respaldo) solo si existe; en instalaciones nuevas, que nunca tuvieron esa columna, no hace nada.",
            .AccionCondicional = Sub(cn)
                                     ' This entry has no TablaClave, so ReconciliarMigraciones
                                     ' registers it as pending on every database, and
                                     ' AplicarMigracion has to run it once. When descripcion is
                                     ' absent the action does nothing, and the entry is still
                                     ' marked applied afterwards.
                                     If ExisteColumnaMig(cn, "conceptos_nomina", "descripcion") Then
                                         Using cmd As New MySqlCommand("ALTER TABLE conceptos_nomina MODIFY COLUMN descripcion VARCHAR(100) NULL", cn)
                                             ' The MODIFY can rebuild the table. The 120-second
                                             ' timeout gives it more time than the 30-second
                                             ' MySqlCommand default used by the existence check
                                             ' before it.
                                             cmd.CommandTimeout = 120
                                             cmd.ExecuteNonQuery()
                                         End Using
                                     End If
                                     Return
                                 End Sub
        })

        ' v2.40: el número de esquema se guarda en empresa_configuracion.esquema_bd
        ' y, al agregar la columna, se llena con el valor calculado desde las
        ' migraciones ya aplicadas.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.40_esquema_bd_almacenado",
            .NumeroEsquema = 7,
            .VersionApp = "2.40",
            .Descripcion = "empresa_configuracion.esquema_bd (INT): el número de esquema real de esta BD, guardado en su propio lugar en vez de calculado al vuelo. Se compara contra ModVersionApp.EsquemaRequerido (dos valores independientes en lugares distintos). Al agregar la columna se hace backfill con el valor calculado desde las migraciones ya aplicadas.",
            .TablaClave = "empresa_configuracion",
            .ColumnaClave = "esquema_bd",
            .AccionCondicional = Sub(cn)
                                     ' esquema is computed only after the column is known to
                                     ' exist. A database that just gained esquema_bd and one that
                                     ' already had it go through the same backfill.
                                     Dim esquema As Integer
                                     If Not ExisteColumnaMig(cn, "empresa_configuracion", "esquema_bd") Then
                                         ' NOT NULL DEFAULT 0 gives the existing configuration row
                                         ' a 0, and the conditional UPDATE below (esquema_bd < @v)
                                         ' then raises it from there.
                                         Using cmd As New MySqlCommand("ALTER TABLE empresa_configuracion ADD COLUMN esquema_bd INT NOT NULL DEFAULT 0", cn)
                                             cmd.ExecuteNonQuery()
                                         End Using
                                     End If
                                     ' This runs while this entry's own sistema_migraciones row
                                     ' still has fecha_aplicada NULL, because AplicarMigracion
                                     ' marks the row only after the action returns. Example: if
                                     ' entries numbered 1 to 6 are applied, the value here is 6,
                                     ' and AplicarMigracion then raises the stored value to 7
                                     ' through ActualizarEsquemaGuardado.
                                     esquema = CalcularEsquemaDesdeMigraciones(cn)
                                     ' Only the row with id = 1 is written, and only upward. If
                                     ' empresa_configuracion has no row 1, nothing is updated and
                                     ' the action still counts as successful.
                                     Using cmd As New MySqlCommand("UPDATE empresa_configuracion SET esquema_bd = @v WHERE id = 1 AND esquema_bd < @v", cn)
                                         cmd.Parameters.AddWithValue("@v", esquema)
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     Return
                                 End Sub
        })

        ' With no TablaClave, this entry is registered as pending even on databases that already
        ' have both columns. The action checks each column first, so applying it there changes
        ' nothing and only records the entry as applied.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.42_empresa_configuracion_updated_at_by",
            .NumeroEsquema = 8,
            .VersionApp = "2.42",
            .Descripcion = "empresa_configuracion.updated_at/updated_by: se agregaron al CREATE TABLE IF NOT EXISTS pero, a diferencia del resto de columnas de esta tabla, nunca tuvieron su AsegurarColumnaEmpresa — en instalaciones ya existentes, guardar Configuración de Empresa (o aplicar una licencia, que termina en el mismo guardado) fallaba con 'Unknown column updated_at'.",
            .AccionCondicional = Sub(cn)
                                     ' The two checks are independent. A table that has updated_at
                                     ' but lacks updated_by receives only updated_by.
                                     If Not ExisteColumnaMig(cn, "empresa_configuracion", "updated_at") Then
                                         Using cmd As New MySqlCommand("ALTER TABLE empresa_configuracion ADD COLUMN updated_at DATETIME NULL", cn)
                                             cmd.ExecuteNonQuery()
                                         End Using
                                     End If
                                     If Not ExisteColumnaMig(cn, "empresa_configuracion", "updated_by") Then
                                         Using cmd As New MySqlCommand("ALTER TABLE empresa_configuracion ADD COLUMN updated_by VARCHAR(100) NULL", cn)
                                             cmd.ExecuteNonQuery()
                                         End Using
                                     End If
                                     Return
                                 End Sub
        })

        ' Detection needs both empleadosch and fecha_sync. If the empleadosch table itself is
        ' missing, the ALTER raises a table-not-found error that AplicarMigracion does not
        ' tolerate. The message then goes to error_detalle and the entry stays pending.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.43_empleadosch_fecha_sync",
            .NumeroEsquema = 9,
            .VersionApp = "2.43",
            .Descripcion = "empleadosch.fecha_sync: 'Sincronizar Empleados por Checador' → Bajar → Actualizar sistema inserta/actualiza esta columna, pero nunca existió ni en el catálogo oficial ni en ninguna autocorrección — fallaba con 'Unknown column fecha_sync' en todas las instalaciones, nuevas y viejas.",
            .TablaClave = "empleadosch",
            .ColumnaClave = "fecha_sync",
            .Sqls = New String() {
                "ALTER TABLE empleadosch ADD COLUMN fecha_sync DATETIME DEFAULT NULL"
            }
        })

        ' v2.44: prestamos_empleados_movimientos carece de columna "observaciones".
        ' Pagar un abono de préstamo (desde Préstamos o desde el cierre de
        ' Prenómina) fallaba con "Unknown column observaciones". Su tabla hermana,
        ' adelantos_empleados_movimientos, sí tenía esta columna desde antes.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.44_prestamos_empleados_movimientos_observaciones",
            .NumeroEsquema = 10,
            .VersionApp = "2.44",
            .Descripcion = "prestamos_empleados_movimientos.observaciones: pagar un abono de préstamo (desde Préstamos o desde el cierre de Prenómina) fallaba con 'Unknown column observaciones'. Su tabla hermana, adelantos_empleados_movimientos, sí tenía esta columna desde antes — arreglo asimétrico nunca aplicado a prestamos_empleados_movimientos.",
            .TablaClave = "prestamos_empleados_movimientos",
            .ColumnaClave = "observaciones",
            .Sqls = New String() {
                "ALTER TABLE prestamos_empleados_movimientos ADD COLUMN observaciones VARCHAR(255) NULL AFTER referencia"
            }
        })

        ' v2.45: permisos_empleados carece de columnas.
        ' El catálogo oficial creaba esta tabla incompleta. Faltaban: observaciones,
        ' motivo_cancelacion, usuario_id, usuario, created_at, updated_at. La pantalla
        ' de "Permisos de empleados" se autocorrige esas columnas, pero SOLO al
        ' abrirse. Prenómina lee esta tabla sin pasar por ese self-heal y fallaba con
        ' "Unknown column observaciones".
        lista.Add(New DefinicionMigracion With {
            .Id = "2.45_permisos_empleados_columnas_completas",
            .NumeroEsquema = 11,
            .VersionApp = "2.45",
            .Descripcion = "permisos_empleados: el catálogo oficial creaba esta tabla incompleta — faltaban observaciones, motivo_cancelacion, usuario_id, usuario, created_at, updated_at, columnas que 'Permisos de empleados' autocorrige pero SOLO al abrirse. Prenómina lee esta tabla sin pasar por ese self-heal: fallaba con 'Unknown column observaciones' incluso en empresa nueva, antes de abrir Permisos.",
            .AccionCondicional = Sub(cn)
                                     ' Each pair maps a column name to its full column definition,
                                     ' and the ALTER text is built by concatenating these fixed
                                     ' literals. created_at gets NOT NULL DEFAULT
                                     ' CURRENT_TIMESTAMP, so the rows that already exist take the
                                     ' moment of the ALTER, not their real creation time.
                                     For Each par In New Dictionary(Of String, String) From {
                                         {"observaciones", "VARCHAR(255) NULL"},
                                         {"motivo_cancelacion", "VARCHAR(255) NULL"},
                                         {"usuario_id", "INT NULL"},
                                         {"usuario", "VARCHAR(100) NULL"},
                                         {"created_at", "DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                                         {"updated_at", "DATETIME NULL"}}
                                         ' Each column is checked on its own. If a screen's own
                                         ' repair already added observaciones and usuario, for
                                         ' example, only the other four columns are added here.
                                         If Not ExisteColumnaMig(cn, "permisos_empleados", par.Key) Then
                                             Using cmd As New MySqlCommand("ALTER TABLE permisos_empleados ADD COLUMN " & par.Key & " " & par.Value, cn)
                                                 cmd.ExecuteNonQuery()
                                             End Using
                                         End If
                                     Next
                                     Return
                                 End Sub
        })

        ' v2.48: Catálogos base de Bonos y Deducciones.
        ' En instalaciones nuevas, la pantalla "Bonos y Deducciones" inicia
        ' vacía (ver modAdminSistema.InsertarConceptosYReglasNominaBase).
        ' Solo se inserta si la tabla está vacía — respeta lo que cada empresa
        ' ya tuviera capturado.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.48_conceptos_nomina_base",
            .NumeroEsquema = 12,
            .VersionApp = "2.48",
            .Descripcion = "Precarga variables_nomina, reglas_nomina y conceptos_nomina base (Puntualidad, Desempeño, Prestamo, Eficacia, Asistencia, Faltantes, Devoluciones, Partidas, Faltante caja, Uso celular, Mercancia, INFONAVIT + sus reglas) para que Bonos y Deducciones no arranque vacío. Solo inserta si conceptos_nomina está vacía. No forma parte de EsquemaRequerido: es conveniencia, no dependencia dura del código.",
            .AccionCondicional = Sub(cn)
                                     ' Any existing row, even a single concept, skips the whole
                                     ' seeding. The table's existence is not checked first: on a
                                     ' database without conceptos_nomina the COUNT throws,
                                     ' AplicarMigracion stores that message, and the entry stays
                                     ' pending.
                                     Using cmdConteo As New MySqlCommand("SELECT COUNT(*) FROM conceptos_nomina", cn)
                                         If Convert.ToInt32(cmdConteo.ExecuteScalar()) > 0 Then Return
                                     End Using
                                     ' The inserts themselves are done in modAdminSistema, on this
                                     ' same connection.
                                     modAdminSistema.InsertarConceptosYReglasNominaBase(cn)
                                 End Sub
        })

        ' v2.48: variables_nomina carece de columna "activo".
        lista.Add(New DefinicionMigracion With {
            .Id = "2.48_variables_nomina_activo",
            .NumeroEsquema = 13,
            .VersionApp = "2.48",
            .Descripcion = "variables_nomina.activo: 'Reglas de nómina' → combo de campo de condición (crudReglasNomina.CargarVariables) y el propio CRUD de Variables de nómina (crudVariablesNomina.vb) siempre asumieron esta columna, pero el catálogo oficial nunca la incluyó — fallaba con 'Unknown column activo' en cuanto la tabla tenía algún uso real.",
            .TablaClave = "variables_nomina",
            .ColumnaClave = "activo",
            .Sqls = New String() {
                "ALTER TABLE variables_nomina ADD COLUMN activo TINYINT(1) DEFAULT 1"
            }
        })

        ' Detection checks only activo. A table that already has activo is treated as fully
        ' migrated, even if usuario_id, usuario or created_at are absent. Otherwise all four
        ' ALTERs run, and any column that already exists is skipped through the 1060 tolerance.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.49_prenomina_prestamos_diferidos_columnas",
            .NumeroEsquema = 14,
            .VersionApp = "2.49",
            .Descripcion = "prenomina_prestamos_diferidos: tablas creadas por versiones viejas del sistema no tenían usuario_id, usuario, activo, created_at. PrestamoDiferido (preNomina.vb, se llama en CADA cálculo de Prenómina) filtra por 'activo' — fallaba con 'Unknown column activo' al simplemente abrir Prenómina, en cualquier sucursal/periodo con al menos un empleado.",
            .TablaClave = "prenomina_prestamos_diferidos",
            .ColumnaClave = "activo",
            .Sqls = New String() {
                "ALTER TABLE prenomina_prestamos_diferidos ADD COLUMN usuario_id INT NULL",
                "ALTER TABLE prenomina_prestamos_diferidos ADD COLUMN usuario VARCHAR(100) NULL",
                "ALTER TABLE prenomina_prestamos_diferidos ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1",
                "ALTER TABLE prenomina_prestamos_diferidos ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"
            }
        })

        ' v2.52: dos cosas. (1) prestamos_empleados.observaciones. (2) La vista
        ' vw_prestamos_empleados_estado, que la aplicación nunca creaba: solo existía
        ' en un script suelto que nadie ejecuta automáticamente.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.52_prestamos_empleados_observaciones_y_vista",
            .NumeroEsquema = 15,
            .VersionApp = "2.52",
            .Descripcion = "prestamos_empleados.observaciones y la vista vw_prestamos_empleados_estado. La vista nunca la creaba la aplicación — solo existía en un script suelto (sql_prestamos_empleados.sql) que nadie ejecuta automáticamente. 'Préstamos' tronaba al abrir con 'Table vw_prestamos_empleados_estado doesn't exist' en cualquier instalación donde nadie corrió ese script a mano.",
            .TablaClave = "prestamos_empleados",
            .ColumnaClave = "observaciones",
            .AccionCondicional = Sub(cn)
                                     ' The column has to exist before the view is created, because
                                     ' the view selects p.observaciones and MySQL checks
                                     ' referenced columns when it creates a view.
                                     If Not ExisteColumnaMig(cn, "prestamos_empleados", "observaciones") Then
                                         Using cmdObs As New MySqlCommand("ALTER TABLE prestamos_empleados ADD COLUMN observaciones VARCHAR(255) NULL", cn)
                                             cmdObs.ExecuteNonQuery()
                                         End Using
                                     End If
                                     ' The INNER JOIN on empleadosreal leaves out loans whose
                                     ' id_empleado_real matches no employee. The LEFT JOINs keep
                                     ' loans whose branch or period is missing; these show a NULL
                                     ' sucursal and, through IFNULL, an empty periodo. IFNULL
                                     ' around nombre and apellido matters because CONCAT returns
                                     ' NULL if any part is NULL. A NULL apellido therefore gives
                                     ' the name followed by a space instead of a NULL empleado.
                                     Dim ddlVista As String = "CREATE OR REPLACE VIEW vw_prestamos_empleados_estado AS " &
                                         "SELECT p.id, p.id_empleado_real, CONCAT(IFNULL(e.nombre, ''), ' ', IFNULL(e.apellido, '')) AS empleado, " &
                                         "e.numero_empleado, s.nombre AS sucursal, p.fecha_prestamo, p.monto_total, p.monto_descuento, " &
                                         "p.saldo_pendiente, p.periodicidad, p.id_periodo, IFNULL(pe.descripcion, '') AS periodo, " &
                                         "p.estado, p.observaciones " &
                                         "FROM prestamos_empleados p " &
                                         "INNER JOIN empleadosreal e ON e.id = p.id_empleado_real " &
                                         "LEFT JOIN sucursales s ON s.id = e.id_sucursal " &
                                         "LEFT JOIN periodos pe ON pe.id = p.id_periodo"
                                     ' CREATE OR REPLACE rewrites the view definition on every
                                     ' run, so applying the entry again succeeds, and it also
                                     ' replaces any version of the view edited by hand.
                                     Using cmdVista As New MySqlCommand(ddlVista, cn)
                                         cmdVista.ExecuteNonQuery()
                                     End Using
                                     Return
                                 End Sub
        })

        ' prenomina_detalle y prenomina_detalle_conceptos carecen de un grupo de
        ' columnas (id_sucursal/tipo_pago en la tabla padre; regla, tipo_calculo,
        ' factor_base, captura_valor, captura_factor, aprobado, editable_prenomina,
        ' observacion en la hija). Todas estas columnas son independientes entre sí.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.53_prenomina_detalle_columnas",
            .NumeroEsquema = 16,
            .VersionApp = "2.53",
            .Descripcion = "prenomina_detalle (id_sucursal, tipo_pago) y prenomina_detalle_conceptos (regla, tipo_calculo, factor_base, captura_valor, captura_factor, aprobado, editable_prenomina, observacion): 'Guardar avance' en Prenómina fallaba con 'Unknown column' — mismo patrón que prenomina_prestamos_diferidos (2.50), tablas viejas sin autocorrección de columna.",
            .TablaClave = "prenomina_detalle",
            .ColumnaClave = "id_sucursal",
            .Sqls = New String() {
                "ALTER TABLE prenomina_detalle ADD COLUMN id_sucursal INT NOT NULL DEFAULT 0",
                "ALTER TABLE prenomina_detalle ADD COLUMN tipo_pago VARCHAR(50) NULL",
                "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN regla VARCHAR(200) NULL",
                "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN tipo_calculo VARCHAR(100) NULL",
                "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN factor_base DECIMAL(12,2) NOT NULL DEFAULT 0",
                "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN captura_valor DECIMAL(12,2) NOT NULL DEFAULT 0",
                "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN captura_factor DECIMAL(12,2) NOT NULL DEFAULT 0",
                "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN aprobado VARCHAR(10) NULL",
                "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN editable_prenomina VARCHAR(10) NULL",
                "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN observacion TEXT NULL"
            }
        })

        ' Auditoría preventiva: checadas_moviles carece de varias columnas respecto
        ' al catálogo oficial; se agrega todo el grupo de una vez.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.55_checadas_moviles_fecha_recepcion",
            .NumeroEsquema = 17,
            .VersionApp = "2.55",
            .Descripcion = "checadas_moviles: id_sucursal, id_prealta_movil, modelo_biometrico, fecha_recepcion, validado_at, validado_usuario, observacion_revision faltaban del catálogo oficial. El self-heal de revisionChecadasMoviles.vb ya cubría casi todas, pero NO fecha_recepcion, y VpsSyncService.PullChecadas (el que realmente inserta al sincronizar) no pasaba por ese self-heal — auditoría preventiva tras el caso de prenomina_prestamos_diferidos.",
            .TablaClave = "checadas_moviles",
            .ColumnaClave = "fecha_recepcion",
            .Sqls = New String() {
                "ALTER TABLE checadas_moviles ADD COLUMN id_sucursal INT NULL",
                "ALTER TABLE checadas_moviles ADD COLUMN id_prealta_movil BIGINT NULL",
                "ALTER TABLE checadas_moviles ADD COLUMN modelo_biometrico VARCHAR(80) NULL",
                "ALTER TABLE checadas_moviles ADD COLUMN fecha_recepcion DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP",
                "ALTER TABLE checadas_moviles ADD COLUMN validado_at DATETIME NULL",
                "ALTER TABLE checadas_moviles ADD COLUMN validado_usuario VARCHAR(100) NULL",
                "ALTER TABLE checadas_moviles ADD COLUMN observacion_revision VARCHAR(255) NULL"
            }
        })

        ' Detection checks only id_cliente. When id_cliente is missing all ten ALTERs run, and
        ' columns that are already there are skipped through the 1060 tolerance. When id_cliente
        ' is present the entry is recorded as applied without checking the other nine.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.55_empleados_moviles_prealtas_columnas",
            .NumeroEsquema = 18,
            .VersionApp = "2.55",
            .Descripcion = "empleados_moviles_prealtas: el catálogo oficial nunca tuvo id_cliente/usuario_supervisor_id/latitud/longitud/precision_metros/observaciones/created_at/revisado_at/revisado_usuario/observacion_revision. El push de altas móviles (VpsSyncService.PushAltasMoviles) tronaba con 'Unknown column id_cliente' en instalaciones donde nadie había abierto revisionChecadasMoviles.vb primero.",
            .TablaClave = "empleados_moviles_prealtas",
            .ColumnaClave = "id_cliente",
            .Sqls = New String() {
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN id_cliente CHAR(32) NULL",
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN usuario_supervisor_id INT NULL",
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN latitud DECIMAL(10,7) NULL",
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN longitud DECIMAL(10,7) NULL",
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN precision_metros DECIMAL(10,2) NULL",
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN observaciones VARCHAR(500) NULL",
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP",
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN revisado_at DATETIME NULL",
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN revisado_usuario VARCHAR(100) NULL",
                "ALTER TABLE empleados_moviles_prealtas ADD COLUMN observacion_revision VARCHAR(255) NULL"
            }
        })

        ' The statements touch two tables, but detection checks only
        ' biometria_pendientes.created_at. If empleados_biometria_muestras does not exist, its
        ' ALTERs raise a table-not-found error. That error is not tolerated, so the entry stays
        ' pending with the message stored.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.55_biometria_columnas",
            .NumeroEsquema = 19,
            .VersionApp = "2.55",
            .Descripcion = "biometria_pendientes (created_at, updated_at) y empleados_biometria_muestras (activo, created_at, updated_at): el push de empleado desde escritorio (ChecadorApi Program.cs) insertaba en biometria_pendientes sin pasar por el self-heal de BiometriaService — tronaba con 'Unknown column created_at' en instalaciones nuevas del VPS.",
            .TablaClave = "biometria_pendientes",
            .ColumnaClave = "created_at",
            .Sqls = New String() {
                "ALTER TABLE biometria_pendientes ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP",
                "ALTER TABLE biometria_pendientes ADD COLUMN updated_at DATETIME NULL",
                "ALTER TABLE empleados_biometria_muestras ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1",
                "ALTER TABLE empleados_biometria_muestras ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP",
                "ALTER TABLE empleados_biometria_muestras ADD COLUMN updated_at DATETIME NULL"
            }
        })

        ' Detection checks adelantos_empleados.updated_at, the third statement. The observaciones
        ' ALTER uses AFTER cantidad, so it needs a cantidad column in that table to succeed.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.55_adelantos_columnas",
            .NumeroEsquema = 20,
            .VersionApp = "2.55",
            .Descripcion = "adelantos_empleados (observaciones, created_at, updated_at) y adelantos_empleados_movimientos (observaciones): ya estaban en el catálogo oficial (Actualizar estructura BD las cubría) pero el self-heal de adelantosEmpleados.vb (que corre cada vez que se abre esa pantalla o Prenómina) nunca las agregaba solo — auditoría preventiva.",
            .TablaClave = "adelantos_empleados",
            .ColumnaClave = "updated_at",
            .Sqls = New String() {
                "ALTER TABLE adelantos_empleados ADD COLUMN observaciones VARCHAR(255) NULL AFTER cantidad",
                "ALTER TABLE adelantos_empleados ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP",
                "ALTER TABLE adelantos_empleados ADD COLUMN updated_at DATETIME NULL",
                "ALTER TABLE adelantos_empleados_movimientos ADD COLUMN observaciones VARCHAR(255) NULL"
            }
        })

        ' With no TablaClave, this entry starts pending on every database, so its three statements
        ' run once everywhere. The UPDATE turns NULL tabla values into '' first, so the MODIFY to
        ' NOT NULL meets no NULL rows. Widening to VARCHAR(100) keeps existing values, because
        ' they already fit the narrower width.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.57_bitacora_ancho_columnas",
            .NumeroEsquema = 21,
            .VersionApp = "2.57",
            .Descripcion = "bitacora: ensancha accion/tabla a VARCHAR(100) NOT NULL. Existían 5 self-heals independientes de esta tabla (una por pantalla) antes de consolidarse en modEstructuraTablas.vb; 2 de ellas creaban la tabla con VARCHAR(80) y 'tabla' nullable, según cuál pantalla se abriera primero en cada instalación.",
            .Sqls = New String() {
                "UPDATE bitacora SET tabla = '' WHERE tabla IS NULL",
                "ALTER TABLE bitacora MODIFY COLUMN accion VARCHAR(100) NOT NULL",
                "ALTER TABLE bitacora MODIFY COLUMN tabla VARCHAR(100) NOT NULL"
            }
        })

        ' This entry shares NumeroEsquema 21 with the one above.
        ' ObtenerMigracionesPendientesRelevantes breaks the tie by Id, and applying either one
        ' raises esquema_bd to 21.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.57_adelantos_empleados_indices",
            .NumeroEsquema = 21,
            .VersionApp = "2.57",
            .Descripcion = "adelantos_empleados: agrega idx_adelantos_empleado_fecha e idx_adelantos_sucursal_fecha en instalaciones donde la tabla se creó desde Prenómina (esa copia del self-heal, antes de consolidarse en modEstructuraTablas.vb, nunca los tenía — y no existía ningún mecanismo de autocorrección de índices, solo de columnas).",
            .AccionCondicional = Sub(cn)
                                     ' Each call passes the table, the index name and the complete
                                     ' ALTER text. Whether the ALTER runs is decided inside
                                     ' modEsquemaBD.AsegurarIndiceSiFalta.
                                     modEsquemaBD.AsegurarIndiceSiFalta(cn, "adelantos_empleados", "idx_adelantos_empleado_fecha", "ALTER TABLE adelantos_empleados ADD INDEX idx_adelantos_empleado_fecha (id_empleado_real, fecha)")
                                     modEsquemaBD.AsegurarIndiceSiFalta(cn, "adelantos_empleados", "idx_adelantos_sucursal_fecha", "ALTER TABLE adelantos_empleados ADD INDEX idx_adelantos_sucursal_fecha (id_sucursal, fecha)")
                                     Return
                                 End Sub
        })

        ' v2.82: catálogos del SAT (complemento de Nómina de Facturama).
        ' Sirve para validar códigos localmente antes de llamar a la API de
        ' Facturama. Solo inserta si la tabla está vacía.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.82_nomina_fiscal_catalogos_base",
            .NumeroEsquema = 22,
            .VersionApp = "2.82",
            .Descripcion = "Precarga nomina_fiscal_catalogos (creada en modEstructuraTablas.vb) con los catálogos reales del SAT que usa el complemento de Nómina de Facturama para timbrar: DEDUCTIONS, PERCEPTIONS, CONTRACTTYPES, REGIMENTYPES, TYPESOFJOURNEY, POSITIONRISKS, PAYMENTFREQUENCIES, EXTRAHOURS, ORIGINSOURCES, OTHERPAYMENTS, FISCALREGIMENS, PAYMENTMETHODS, PAYMENTFORMS, CFDIUSES, STATES y BANKS (~480 filas). Descargados en vivo el 2026-07-22 desde la cuenta sandbox de Facturama (GET /catalogs/{nombre}, autenticado), no copiados de documentación. Preparación para el módulo de timbrado fiscal de nómina (aún no implementado): sirve para poblar combos y validar códigos localmente antes de llamar a la API de Facturama. No forma parte de EsquemaRequerido: nada consume esta tabla todavía, es infraestructura adelantada.",
            .AccionCondicional = Sub(cn)
                                     ' If the table is absent, the action returns quietly and
                                     ' AplicarMigracion still records the entry as applied, so
                                     ' this entry does not try the seeding again later. The table
                                     ' has to exist before this entry is applied for the data to
                                     ' be loaded.
                                     If Not ExisteTablaMig(cn, "nomina_fiscal_catalogos") Then Return
                                     ' Any row already in the table skips the whole seeding, so
                                     ' only an empty table is filled.
                                     Using cmdConteo As New MySqlCommand("SELECT COUNT(*) FROM nomina_fiscal_catalogos", cn)
                                         If Convert.ToInt32(cmdConteo.ExecuteScalar()) > 0 Then Return
                                     End Using
                                     ' The catalog rows come from modCatalogosNominaFiscal and are
                                     ' written on this same connection.
                                     modCatalogosNominaFiscal.InsertarCatalogosNominaFiscalBase(cn)
                                 End Sub
        })

        ' v2.83: Módulo Fiscal + mapeo inicial.
        ' El mapeo se precarga solo con los conceptos de nombre único y sin
        ' ambigüedad fiscal posible; el resto se deja SIN mapear a propósito.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.83_nomina_fiscal_modulo_base",
            .NumeroEsquema = 23,
            .VersionApp = "2.83",
            .Descripcion = "Módulo Fiscal (timbrado CFDI de Nómina vía Facturama), a petición explícita del usuario: aislado por diseño, sin tocar conceptos_nomina/empleadosreal/preNomina.vb. (1) empresa_configuracion.permite_fiscal (interruptor de instalación, mismo patrón que permite_movil — apagado por default). (2) Tablas nuevas creadas por modEstructuraTablas.vb (nomina_fiscal_config, nomina_fiscal_empleados, nomina_fiscal_conceptos_mapeo, nomina_fiscal_isr_tablas, nomina_fiscal_subsidio_config, nomina_fiscal_uma_valores, nomina_fiscal_timbres), ligadas por FK lógica (id_empleado_real/id_concepto_nomina/id_prenomina) sin modificar esas tablas. (3) Precarga nomina_fiscal_conceptos_mapeo con los ÚNICOS mapeos concepto→código SAT sin ambigüedad (Puntualidad→PERCEPTIONS 010, Horas extras→PERCEPTIONS 019, Adelantos→DEDUCTIONS 012, Descuento por faltas/Turno incompleto→AJUSTA_PERCEPCION_BASE) — el resto de conceptos (Prestamo, INFONAVIT, Faltante caja, Uso celular, Mercancia, Devoluciones, Partidas, Faltantes, Desempeño, Eficacia) se deja sin mapear a propósito por ambigüedad fiscal real, pendiente de que el usuario/su contador los configure desde el Módulo Fiscal. No forma parte de EsquemaRequerido.",
            .AccionCondicional = Sub(cn)
                                     ' Only the table's existence gates the call. There is no
                                     ' row-count check like the one in the two seeds above, so
                                     ' what a repeated run does is decided entirely by
                                     ' InsertarMapeoConceptosFiscalesBase.
                                     If ExisteTablaMig(cn, "nomina_fiscal_conceptos_mapeo") Then modCatalogosNominaFiscal.InsertarMapeoConceptosFiscalesBase(cn)
                                     Return
                                 End Sub
        })

        ' v2.84: ISR + UMA + subsidio vigentes 2026 para el Módulo Fiscal.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.84_nomina_fiscal_tablas_isr_2026",
            .NumeroEsquema = 24,
            .VersionApp = "2.84",
            .Descripcion = "Tablas ISR (Art. 96 LISR), UMA y Subsidio para el Empleo vigentes 2026 para el Módulo Fiscal, a petición explícita del usuario ('aplica de acuerdo a lo vigente... no podemos equivocarnos en esto') — verificadas contra fuente PRIMARIA, no blogs de terceros: Anexo 8 de la RMF 2026 (DOF 28-dic-2025, leído directamente del PDF oficial del SAT) para ISR (tablas Diaria/7 días/10 días/15 días/Mensual — el Anexo 8 NO publica tabla 'Catorcenal', se deriva de la tabla Diaria por el mecanismo oficial Art. 174 RLISR); 'Decreto que modifica el diverso que otorga el subsidio para el empleo' (DOF 31-dic-2025, leído del PDF oficial) para nomina_fiscal_subsidio_config — hallazgo importante: desde 2024 el subsidio YA NO es una tabla de rangos (se corrigió el diseño de la tabla antes de sembrar nada, ver modEstructuraTablas.vb), es una fórmula fija (15.02% del valor mensual de la UMA vigente, 15.59% solo en enero 2026 por transición) con límite de ingreso $11,492.66; UMA 2025/2026 (nomina_fiscal_uma_valores) de INEGI. Sigue pendiente IMSS (cuotas obrero-patronales): no se sembró con el mismo criterio de rigor — las cifras encontradas eran de fuentes secundarias sin verificar contra la Ley del Seguro Social/IMSS directamente, y el usuario fue explícito en que no se puede equivocar en esto.",
            .AccionCondicional = Sub(cn)
                                     ' Same gate as the other fiscal seeds: without
                                     ' nomina_fiscal_isr_tablas the action returns, and the entry
                                     ' is still marked applied with nothing inserted.
                                     If Not ExisteTablaMig(cn, "nomina_fiscal_isr_tablas") Then Return
                                     modCatalogosNominaFiscal.InsertarTablasFiscalesOficiales2026(cn)
                                     Return
                                 End Sub
        })

        ' v2.85: IMSS (cuotas obreras) para el Módulo Fiscal. El SBC se deja
        ' pendiente a propósito.
        lista.Add(New DefinicionMigracion With {
            .Id = "2.85_nomina_fiscal_imss_tasas_2026",
            .NumeroEsquema = 25,
            .VersionApp = "2.85",
            .Descripcion = "Cuotas OBRERAS del IMSS para el Módulo Fiscal, mismo estándar de rigor que ISR/subsidio: verificadas letra por letra contra el texto vigente de la Ley del Seguro Social (última reforma DOF 15-01-2026, leída completa del PDF oficial de la Cámara de Diputados). Sembrado nomina_fiscal_imss_tasas con los 5 conceptos que sí tienen cuota obrera: Enfermedades y Maternidad (0.25% prestaciones en dinero, Art. 107-II; + 0.40% sobre excedente de 3 UMA, Art. 106-II ajustado por el Transitorio Décimo Noveno del decreto original que modificó gradualmente esa tasa 1998-2007), Gastos Médicos de Pensionados (0.375%, Art. 25 — aplica a TODOS los trabajadores activos, no solo pensionados), Invalidez y Vida (0.625%, Art. 147), Cesantía en Edad Avanzada y Vejez (1.125% fijo, Art. 168-II-b). Riesgos de Trabajo, Retiro y Guarderías son 100% patronales, no se retienen de la nómina y no se sembraron a propósito. Pendiente explícito y real: estas tasas se aplican sobre el Salario Base de Cotización (SBC) registrado ante el IMSS (Art. 27-32 LSS, requiere factor de integración salarial), que NO es lo mismo que empleadosreal.sueldo — falta decidir con el usuario/su contador de dónde sale el SBC de cada empleado antes de poder calcular una retención real.",
            .AccionCondicional = Sub(cn)
                                     ' Without nomina_fiscal_imss_tasas the action does nothing,
                                     ' and AplicarMigracion still records the entry as applied.
                                     If Not ExisteTablaMig(cn, "nomina_fiscal_imss_tasas") Then Return
                                     modCatalogosNominaFiscal.InsertarTasasImssOficiales2026(cn)
                                     Return
                                 End Sub
        })

        ' This entry declares TablaClave and ColumnaClave, so on a database where the structure
        ' step already added origen, it is recorded as applied retroactively and the action never
        ' runs there.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.20_nomina_fiscal_catalogos_origen",
            .NumeroEsquema = 26,
            .VersionApp = "3.20",
            .TablaClave = "nomina_fiscal_catalogos",
            .ColumnaClave = "origen",
            .Descripcion = "Columna nomina_fiscal_catalogos.origen (SEMILLA/SAT), que permite que el catálogo sea PERSISTENTE y ACTUALIZABLE a la vez — los dos requisitos se peleaban y ganaba el equivocado. Antes InsertarCatalogosNominaFiscalBase hacía un DELETE FROM completo e incondicional, y su propio doc-comment invitaba a volver a correrlo 'porque es idempotente': lo era respecto de sí mismo, pero revertía en silencio cualquier catálogo que el usuario hubiera actualizado desde el portal del SAT, dejándolo en la foto compilada de julio 2026. Ahora la semilla borra y reescribe SOLO sus propias filas (WHERE origen='SEMILLA') y usa INSERT IGNORE, así que una fila origen='SAT' nunca se pisa sin importar el orden en que ocurran la descarga y el sembrado. Las filas que ya existían quedan marcadas como SEMILLA por el DEFAULT del ALTER, que es exactamente lo que son (vinieron del binario). El ALTER se aplica aquí de forma idempotente además del self-heal de modEstructuraTablas.vb, para no depender del orden estructura→migraciones. Sin cambio de EsquemaRequerido: misma convención que 2.82-2.86 (el Módulo Fiscal se autocorrige por self-heal y el core no consume esta columna).",
            .AccionCondicional = Sub(cn)
                                     ' The two guards make the action do nothing when the table is
                                     ' missing or already has origen. That is how it can run after
                                     ' the structure step or before it without error.
                                     If Not ExisteTablaMig(cn, "nomina_fiscal_catalogos") Then Return
                                     If ExisteColumnaMig(cn, "nomina_fiscal_catalogos", "origen") Then Return
                                     ' NOT NULL DEFAULT 'SEMILLA' marks every row already in the
                                     ' table as SEMILLA at the moment the column is added.
                                     Using cmd As New MySqlCommand("ALTER TABLE nomina_fiscal_catalogos ADD COLUMN origen VARCHAR(10) NOT NULL DEFAULT 'SEMILLA'", cn)
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     Return
                                 End Sub
        })

        ' v3.21: capa de ley gravado/exento (LISR art. 93) por clave de percepción
        ' del SAT. Los topes se guardan en veces de UMA diaria y no en pesos.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.21_nomina_fiscal_exenciones_art93",
            .NumeroEsquema = 27,
            .VersionApp = "3.21",
            .Descripcion = "Capa de ley gravado/exento: nueva tabla nomina_fiscal_exenciones sembrada con el corte del LISR art. 93 por clave de percepción del SAT, transcrito del texto vigente leído del PDF oficial de la Cámara de Diputados (Última Reforma DOF 01-04-2024), mismo estándar de fuente primaria que ISR/UMA/subsidio/IMSS. Resuelve el hueco de fondo del Módulo Fiscal: el catálogo del SAT da la CLAVE pero no el TRATAMIENTO (c_TipoPercepcion dice que 002 es Gratificación Anual, no dice que está exenta hasta 30 días de UMA), igual que c_ClaveProdServ no dice qué tasa de IVA le toca a un artículo en TELTAREL. La llave es la clave SAT y no el nombre del concepto interno, así la regla es ley e idéntica para todos los clientes y lo único que se captura por instalación sigue siendo el mapeo concepto→clave. Hallazgo crítico documentado en cada fila: el art. 93 dice literalmente 'salario mínimo general del área geográfica', pero desde la desindexación (DOF 27-ene-2016) se aplica en UMA — el texto literal no es implementable tal cual, mismo tipo de trampa que el Art. 106-II de la LSS. Los topes se guardan en veces de UMA diaria y no en pesos, así que el cambio anual de la UMA (INEGI, cada 1 de febrero) actualiza todas las exenciones solo agregando una fila a nomina_fiscal_uma_valores, sin tocar esta tabla ni recompilar. Se sembraron las 41 claves de PERCEPTIONS clasificadas en 5 tipos de regla: calculables (aguinaldo 30 UMA anual, prima vacacional 15 UMA anual, PTU 15 UMA anual, prima dominical 1 UMA por domingo, horas extra 50% con tope de 5 UMA semanales, cuota de seguridad social exenta total), gravadas al 100% por no estar listadas (sueldos, comisiones, premios por puntualidad y asistencia, asimilados), y REQUIERE_REVISION para todo lo que depende de un hecho que el sistema no puede verificar (previsión social y su límite de 7 UMA anuales, fondo y caja de ahorro con sus requisitos de deducibilidad, finiquitos, jubilaciones, viáticos). Es deliberado que vales y ayudas NO salgan exentos por default: son justo los casos donde clasificar por el nombre del concepto produce un CFDI mal timbrado. Además nomina_fiscal_conceptos_mapeo.otorgado_forma_general (self-heal, DEFAULT 1), que es el otro lado de la moneda: la fracción XIV condiciona la exención de aguinaldo y prima vacacional a que se otorguen 'en forma general', pero eso es un hecho de cómo paga cada empresa y no algo que el sistema pueda inferir, así que la tabla de exenciones solo declara que la ley lo exige y la instalación captura si se cumple.",
            .AccionCondicional = Sub(cn)
                                     ' The seeding runs only when nomina_fiscal_exenciones exists.
                                     ' Otherwise the entry is marked applied with no rows
                                     ' inserted.
                                     If Not ExisteTablaMig(cn, "nomina_fiscal_exenciones") Then Return
                                     modCatalogosNominaFiscal.InsertarExencionesArt93(cn)
                                     Return
                                 End Sub
        })

        ' v3.27: el catálogo de emisores deja de ser de fila única — llevar la
        ' nómina de varios clientes, cada uno con su RFC, credenciales y CSD, desde
        ' una misma instalación. Hoy nomina_fiscal_config.id es un TINYINT con valor
        ' fijo 1: hace falta alterar la columna a INT AUTO_INCREMENT, y el self-heal
        ' de columnas no sabe hacer eso. Se marca es_default a la fila existente para
        ' que no cambie nada para una instalación de un solo emisor.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.27_nomina_fiscal_config_multi_emisor",
            .NumeroEsquema = 28,
            .VersionApp = "3.27",
            .Descripcion = "nomina_fiscal_config deja de ser de FILA ÚNICA para admitir varios emisores (llevar la nómina de varios clientes, cada uno con su RFC, credenciales y CSD, desde una misma instalación). La columna id pasa de TINYINT con valor fijo 1 a INT AUTO_INCREMENT, se agrega es_default y una llave única por rfc_emisor. La fila que ya existía se marca como predeterminada, así que una instalación con un solo emisor se comporta EXACTAMENTE igual que antes. El ALTER de id no lo puede hacer el self-heal de modEstructuraTablas (solo agrega columnas, no cambia las existentes), por eso va aquí, y es idempotente: revisa information_schema antes de tocar nada.",
            .AccionCondicional = Sub(cn)
                                     ' If the table does not exist, none of the four steps run.
                                     ' Each later step checks information_schema before acting, so
                                     ' the action can be run again after a partial failure.
                                     If Not ExisteTablaMig(cn, "nomina_fiscal_config") Then Return
                                     ' 1) es_default
                                     If Not ExisteColumnaMig(cn, "nomina_fiscal_config", "es_default") Then
                                         ' DEFAULT 0 leaves every existing emisor as not the
                                         ' default; step 4 below picks the one that becomes
                                         ' default.
                                         Using cmd As New MySqlCommand("ALTER TABLE nomina_fiscal_config ADD COLUMN es_default TINYINT(1) NOT NULL DEFAULT 0", cn)
                                             cmd.ExecuteNonQuery()
                                         End Using
                                     End If
                                     ' 2) id: TINYINT sin auto_increment -> INT auto_increment (solo si aun esta en forma vieja)
                                     Dim idAutoInc As Boolean = False
                                     ' information_schema shows auto_increment in the EXTRA
                                     ' column, and LIKE allows other attributes to share that
                                     ' text. A count of 0 means id is still in its old form.
                                     Using cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='nomina_fiscal_config' AND COLUMN_NAME='id' AND EXTRA LIKE '%auto_increment%'", cn)
                                         idAutoInc = Convert.ToInt32(cmd.ExecuteScalar()) > 0
                                     End Using
                                     If Not idAutoInc Then
                                         ' Besides adding AUTO_INCREMENT, the MODIFY widens
                                         ' TINYINT to INT. Existing id values are kept, and MySQL
                                         ' numbers new rows above the current maximum id.
                                         Using cmd As New MySqlCommand("ALTER TABLE nomina_fiscal_config MODIFY COLUMN `id` INT NOT NULL AUTO_INCREMENT", cn)
                                             cmd.ExecuteNonQuery()
                                         End Using
                                     End If
                                     ' 3) llave unica por rfc (idempotente; si falla el error se traga)
                                     Dim tieneUq As Boolean = False
                                     ' STATISTICS has one row per column of each index, so any row
                                     ' with this index name means the key is already there.
                                     Using cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.STATISTICS WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='nomina_fiscal_config' AND INDEX_NAME='uq_nomina_fiscal_config_rfc'", cn)
                                         tieneUq = Convert.ToInt32(cmd.ExecuteScalar()) > 0
                                     End Using
                                     If Not tieneUq Then
                                         ' Any failure of this ALTER is swallowed, for example
                                         ' when two rows share an rfc_emisor. The action goes on,
                                         ' and the entry ends up recorded as applied without the
                                         ' unique key.
                                         Try
                                             Using cmd As New MySqlCommand("ALTER TABLE nomina_fiscal_config ADD UNIQUE KEY `uq_nomina_fiscal_config_rfc` (`rfc_emisor`)", cn)
                                                 cmd.ExecuteNonQuery()
                                             End Using
                                         Catch
                                         End Try
                                     End If
                                     ' 4) la fila que ya existia queda marcada como predeterminada
                                     Using cmd As New MySqlCommand("UPDATE nomina_fiscal_config SET es_default=1 WHERE id = (SELECT x.id FROM (SELECT MIN(id) AS id FROM nomina_fiscal_config) x) AND NOT EXISTS (SELECT 1 FROM (SELECT 1 FROM nomina_fiscal_config WHERE es_default=1 LIMIT 1) y)", cn)
                                         ' Both subqueries are wrapped in derived tables (x and y)
                                         ' because MySQL rejects an UPDATE whose subquery reads
                                         ' the updated table directly. If no row has es_default =
                                         ' 1, the row with the lowest id becomes default. If some
                                         ' row already has it, nothing changes. On an empty table
                                         ' MIN(id) is NULL and no row matches.
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     Return
                                 End Sub
        })

        ' v3.37: llave única en permisos(usuario_id, formulario_id), que nunca se
        ' creó. Sin ella, los INSERT IGNORE que reponen permisos NO eran
        ' idempotentes: cada corrida agregaba otra fila del mismo par. La migración
        ' deduplica ANTES de crear el índice, conservando la fila de MENOR id de cada
        ' par (el ALTER fallaría con duplicados presentes), y es idempotente: revisa
        ' information_schema y no hace nada si el índice ya existe.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.37_permisos_llave_unica",
            .NumeroEsquema = 29,
            .VersionApp = "3.37",
            .Descripcion = "Llave única en permisos(usuario_id, formulario_id), que faltaba desde siempre. Sin ella, los INSERT IGNORE que reponen permisos (modAdminSistema.InsertarDatosMinimos y ActualizarCatalogos, frmUsuarios al clonar los del superadmin, y las rutinas AsegurarPermisoFormularioXxx de PPrincipal) NO eran idempotentes: cada corrida agregaba otra fila del mismo par. Se detectó auditando los usuarios de los clientes en el VPS -- un usuario aparecía con 16 formularios exclusivos cuando solo existen 8, y en una base los permisos se habían duplicado a 164 filas contra 123 reales. No rompía funcionalmente (sesion.cargarPerfiles colapsa todo en un Dictionary), pero hacía mentir a cualquier conteo, engordaba la tabla en cada arranque y volvía imposible razonar sobre quién ve qué. La migración deduplica ANTES de crear el índice, conservando la fila de menor id de cada par (el ALTER fallaría con duplicados presentes), y es idempotente: revisa information_schema y no hace nada si el índice ya existe.",
            .AccionCondicional = Sub(cn)
                                     ' Without a permisos table there is nothing to deduplicate or
                                     ' index, and the entry is recorded as applied.
                                     If Not ExisteTablaMig(cn, "permisos") Then Return
                                     ' Returning as soon as the index exists means the DELETE
                                     ' below runs at most once through this action, on a database
                                     ' that does not have the key yet.
                                     Using cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.STATISTICS WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='permisos' AND INDEX_NAME='uq_permiso_usuario_form'", cn)
                                         If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Return
                                     End Using
                                     ' The self-join deletes every row that has a twin with a
                                     ' lower id. Example: ids 4, 9 and 15 share one (usuario_id,
                                     ' formulario_id); 9 matches 4 and 15 matches 4 and 9, so 9
                                     ' and 15 are deleted and 4 stays. Rows with a NULL in either
                                     ' column never satisfy = and are kept.
                                     Using cmd As New MySqlCommand("DELETE p1 FROM permisos p1 INNER JOIN permisos p2 ON p1.usuario_id = p2.usuario_id AND p1.formulario_id = p2.formulario_id AND p1.id > p2.id", cn)
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     ' This depends on the DELETE having run first. If duplicates
                                     ' were still present, the ALTER would fail, the exception
                                     ' would reach AplicarMigracion, and the entry would stay
                                     ' pending.
                                     Using cmd As New MySqlCommand("ALTER TABLE permisos ADD UNIQUE KEY uq_permiso_usuario_form (usuario_id, formulario_id)", cn)
                                         cmd.ExecuteNonQuery()
                                     End Using
                                 End Sub
        })

        ' v3.88: interruptor de USO de cada módulo de pago (Móvil, Fiscal, RH),
        ' separado del interruptor de DERECHO (permite_movil / permite_fiscal /
        ' permite_rh), que vive dentro del contenido FIRMADO de la licencia.
        ' Estas tres columnas NO se firman y NACEN EN 1: una instalación que ya
        ' existía tiene que comportarse EXACTAMENTE igual que antes.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.88_interruptor_modulos",
            .NumeroEsquema = 30,
            .VersionApp = "3.88",
            .TablaClave = "empresa_configuracion",
            .ColumnaClave = "modulo_movil_activo",
            .Descripcion = "empresa_configuracion.modulo_movil_activo / modulo_fiscal_activo / modulo_rh_activo: el interruptor de USO de cada módulo, separado del de DERECHO. permite_movil/permite_fiscal/permite_rh viven dentro del contenido firmado de la licencia, así que no se pueden tocar desde ninguna pantalla — escribirlas rompe la firma RSA y el cliente se queda fuera de su propio sistema la próxima vez que abre, sin ningún error que lo explique (la trampa que ya costó el formato versionado en v2.94 y v3.83). Estas tres columnas NO se firman: la licencia es el techo y el interruptor es el uso, y la compuerta real pasa a ser 'lo incluye la licencia Y está encendido' (modModulosSistema.Disponible). NACEN EN 1, y eso es lo importante de esta migración: una instalación que ya existía tiene que comportarse EXACTAMENTE igual después de actualizar — lo que se gana es poder apagar, no un default distinto. Por la misma razón modModulosSistema.Encendido devuelve True cuando la columna todavía no existe: tratar la ausencia como 'apagado' apagaría los tres módulos de golpe en toda instalación vieja. El ALTER se aplica aquí además del self-heal de modEstructuraTablas.vb, para no depender del orden estructura→migraciones. Sin cambio de EsquemaRequerido: el core no consume estas columnas más que a través de una función que ya sabe vivir sin ellas.",
            .AccionCondicional = Sub(cn)
                                     ' If empresa_configuracion is missing, no column is added and
                                     ' the entry is still marked applied.
                                     If Not ExisteTablaMig(cn, "empresa_configuracion") Then Return
                                     ' Each column is checked and added on its own, so a table
                                     ' where the structure step already created some of them
                                     ' receives only the rest.
                                     For Each col In {"modulo_movil_activo", "modulo_fiscal_activo", "modulo_rh_activo"}
                                         If ExisteColumnaMig(cn, "empresa_configuracion", col) Then Continue For
                                         ' NOT NULL DEFAULT 1 sets every existing configuration
                                         ' row to 1, so all three modules stay switched on after
                                         ' the update. The names come from the fixed array above,
                                         ' so the interpolated ALTER text can only take those
                                         ' three forms.
                                         Using cmd As New MySqlCommand($"ALTER TABLE empresa_configuracion ADD COLUMN {col} TINYINT(1) NOT NULL DEFAULT 1", cn)
                                             cmd.ExecuteNonQuery()
                                         End Using
                                     Next
                                     Return
                                 End Sub
        })

        ' v3.90: el expediente digital deja de guardar SOLO la ruta del archivo y
        ' lo guarda EN LA BASE, y ni los documentos ni las minutas se pueden BORRAR.
        ' Nueva tabla rh_minutas (reuniones, entrevistas, conciliaciones y actas
        ' administrativas). Sin cambio de EsquemaRequerido.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.90_expediente_en_bd_y_minutas",
            .NumeroEsquema = 31,
            .VersionApp = "3.90",
            .TablaClave = "rh_empleado_documentos",
            .ColumnaClave = "archivo_blob",
            .Descripcion = "El expediente digital deja de guardar SOLO la ruta del archivo y lo guarda EN LA BASE (rh_empleado_documentos.archivo_blob/archivo_nombre/archivo_bytes), y ni los documentos ni las minutas se pueden BORRAR: se dan de baja con motivo (activo/baja_motivo/baja_usuario/baja_at). Revierte a conciencia la decisión de v3.85 —que guardaba solo la ruta para no inflar el respaldo— porque el usuario planteó el escenario que la rompe: 'imagina que lo está usando una empleada y terminamos mal con ella, borra la carpeta de los documentos'. Una carpeta compartida la puede borrar justamente la persona de la que uno se protege, y el respaldo del sistema NO la cubre (es un mysqldump; los archivos no estaban en la base). En la base, el respaldo a la nube se los lleva y no hay carpeta que borrar. El límite de 10 MB por archivo lo aplica la pantalla y no la columna: la preocupación original por el tamaño del respaldo sigue siendo válida, y un escaneo mal configurado de 80 MB por hoja es común. archivo_ruta SE CONSERVA para lo ya registrado y la pantalla ofrece jalarlo del disco a la base cuando la ruta todavía sirve, así el expediente queda completo sin recapturar nada. Nueva tabla rh_minutas (reuniones, entrevistas, conciliaciones y actas administrativas), que era un hueco real: ninguna de las 18 tablas de RH tenía dónde poner lo que se acordó con alguien, y eso es justo el papel que hace falta cuando una relación laboral termina mal. Los acuerdos se guardan como DATOS y no como un PDF escaneado —un escaneo no se consulta, no avisa cuando un compromiso vence y no se reimprime—; la minuta se imprime con espacios de firma y el papel firmado se escanea a la MISMA fila, así queda el contenido consultable Y la prueba firmada. Sin cambio de EsquemaRequerido: las columnas y la tabla son self-heal, y el core no las consume.",
            .AccionCondicional = Sub(cn)
                                     ' With no rh_empleado_documentos table, neither the columns
                                     ' nor rh_minutas are created by this entry, and it is still
                                     ' recorded as applied.
                                     If Not ExisteTablaMig(cn, "rh_empleado_documentos") Then Return
                                     ' Each key is a column name and each value its complete
                                     ' definition. archivo_blob is a nullable LONGBLOB, so
                                     ' documents registered earlier keep only their file path.
                                     ' activo DEFAULT 1 keeps every existing document active.
                                     For Each par In New Dictionary(Of String, String) From {
                                         {"archivo_blob", "LONGBLOB NULL"},
                                         {"archivo_nombre", "VARCHAR(255) NULL"},
                                         {"archivo_bytes", "INT NULL"},
                                         {"activo", "TINYINT(1) NOT NULL DEFAULT 1"},
                                         {"baja_motivo", "VARCHAR(255) NULL"},
                                         {"baja_usuario", "VARCHAR(100) NULL"},
                                         {"baja_at", "DATETIME NULL"}}
                                         ' Each column is checked separately, so when the
                                         ' self-repair already added part of the group, only the
                                         ' missing columns are added.
                                         If Not ExisteColumnaMig(cn, "rh_empleado_documentos", par.Key) Then
                                             Using cmd As New MySqlCommand($"ALTER TABLE rh_empleado_documentos ADD COLUMN {par.Key} {par.Value}", cn)
                                                 cmd.ExecuteNonQuery()
                                             End Using
                                         End If
                                     Next
                                     ' The rh_minutas table is created through
                                     ' modEstructuraTablas.AsegurarTabla, which identifies it only
                                     ' by name. That call happens after the document columns,
                                     ' inside the same action.
                                     modEstructuraTablas.AsegurarTabla(cn, "rh_minutas")
                                     Return
                                 End Sub
        })

        ' v3.91: la incidencia queda ligada al ACTA que la respalda
        ' (permisos_empleados.id_minuta). Queda NULL para todo lo capturado antes
        ' y para los tipos que no exigen documento.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.91_permiso_ligado_a_su_acta",
            .NumeroEsquema = 32,
            .VersionApp = "3.91",
            .TablaClave = "permisos_empleados",
            .ColumnaClave = "id_minuta",
            .Descripcion = "permisos_empleados.id_minuta: la incidencia queda ligada al ACTA que la respalda, a petición explícita del usuario ('debería quedar ligados, una suspensión no se puede hacer sin un reporte o algo'). Antes la única liga entre una suspensión y su acta administrativa era que coincidieran la fecha y el asunto —o sea ninguna—, y a los tres meses nadie podía contestar con qué documento se sancionó a alguien. Además la bandera rh_incidencia_tipos.requiere_documento existía desde v3.83 pero SOLO DECLARABA el tratamiento: nadie la hacía valer. Desde v3.91 BLOQUEA la captura en 'Permisos de empleados' cuando no se señala el acta, y se bloquea en vez de avisar porque avisar sin bloquear equivale a no hacer nada, y una sanción sin respaldo documental es justo la que no se puede sostener después. La columna queda NULL para todo lo capturado antes y para los tipos que no exigen documento: no se inventa un respaldo que no existió. Sin cambio de EsquemaRequerido: la columna es self-heal y el motor de prenómina no la lee — sigue resolviendo por `tipo` y con_goce_sueldo, así que ninguna nómina cambia por esto.",
            .AccionCondicional = Sub(cn)
                                     ' Both guards make the action do nothing when the table is
                                     ' missing or already has id_minuta. The
                                     ' TablaClave/ColumnaClave pair lets ReconciliarMigraciones
                                     ' skip the entry outright in the second case.
                                     If Not ExisteTablaMig(cn, "permisos_empleados") Then Return
                                     If ExisteColumnaMig(cn, "permisos_empleados", "id_minuta") Then Return
                                     ' The column is nullable with no default, so every incident
                                     ' captured before this stays NULL.
                                     Using cmd As New MySqlCommand("ALTER TABLE permisos_empleados ADD COLUMN id_minuta INT NULL", cn)
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     Return
                                 End Sub
        })

        ' v3.154: resincroniza la copia de texto `empleadosreal.puesto` con el
        ' nombre real del catalogo (`puestos_empleado.descripcion`) para las fichas
        ' que si tienen `id_puesto`. No toca las fichas sin `id_puesto`: ahi la copia
        ' de texto es el unico dato que hay. No hay cambio de estructura, por eso
        ' NumeroEsquema se queda en 32.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.154_puesto_texto_espejo",
            .NumeroEsquema = 32,
            .VersionApp = "3.154",
            .Descripcion = "empleadosreal.puesto: resincroniza la COPIA de texto con el nombre real del catalogo (puestos_empleado.descripcion) para las fichas que si tienen id_puesto. La columna existe desde antes que id_puesto y quedo como copia denormalizada; el CRUD de empleados escribia las dos a la vez, pero RENOMBRAR un puesto solo tocaba el catalogo, asi que las copias se quedaban con el nombre viejo y nadie se enteraba. Detectado en la BD de un cliente: al puesto 6 lo renombraron de 'Chofer' a 'Operadores de Tracto' y cuatro fichas (tres activas) siguieron diciendo 'Chofer'. No era cosmetico: el listado de Empleados y la BUSQUEDA de ese listado leian la copia (buscar 'Operadores de Tracto' no encontraba a esos tres, buscar 'Chofer' encontraba a gente cuyo puesto ya no se llamaba asi), y sobre todo el formato para firma (Sistema/modFormatoImpreso.vb) imprimia el puesto viejo en el ACTA ADMINISTRATIVA y en la constancia de vacaciones del art. 81 — documentos que el trabajador firma. Desde v3.154 los tres lectores salen del catalogo y crudPuestosEmpleado arrastra el rename, asi que esto es una sola pasada de reparacion para lo ya guardado. NO toca las fichas sin id_puesto: ahi la copia es el unico dato que hay y borrarla seria perder informacion. Sin cambio de estructura, por eso NumeroEsquema se queda en 32 y EsquemaRequerido no sube.",
            .AccionCondicional = Sub(cn)
                                     ' The UPDATE below reads both tables and both columns. If any
                                     ' of them is missing, the action returns and the entry is
                                     ' still marked applied with no rows changed.
                                     If Not ExisteTablaMig(cn, "empleadosreal") OrElse Not ExisteTablaMig(cn, "puestos_empleado") Then Return
                                     If Not ExisteColumnaMig(cn, "empleadosreal", "puesto") OrElse Not ExisteColumnaMig(cn, "empleadosreal", "id_puesto") Then Return
                                     ' The multi-table UPDATE only touches employees whose
                                     ' id_puesto matches a catalog row. Rows with a NULL
                                     ' id_puesto, or an id that is not in puestos_empleado, are
                                     ' left as they are. IFNULL makes a NULL copy count as
                                     ' different, so it gets filled. Rows that already match are
                                     ' skipped, so a second run changes nothing.
                                     Using cmd As New MySqlCommand("UPDATE empleadosreal e JOIN puestos_empleado p ON p.id = e.id_puesto SET e.puesto = p.descripcion WHERE IFNULL(e.puesto,'') <> p.descripcion", cn)
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     Return
                                 End Sub
        })

        ' v3.155: el "Perfil del puesto" ABSORBE a "Requisitos de documentos por
        ' puesto" (rhRequisitosPuesto) y hereda sus permisos, junto con las otras
        ' dos pantallas nuevas del modulo. No se le da a nadie que no lo tuviera.
        ' No hay cambio de estructura, por eso NumeroEsquema se queda en 32.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.155_perfil_puesto_hereda_permiso",
            .NumeroEsquema = 32,
            .VersionApp = "3.155",
            .Descripcion = "Reclutamiento: 'Perfil del puesto' (rhPerfilPuesto) ABSORBE a 'Requisitos de documentos por puesto' (rhRequisitosPuesto, v3.99) y esta migracion le pasa los permisos concedidos, uno por uno. Sin esto, el dia de la actualizacion el area de RH abriria el sistema y la pantalla que usaba ayer simplemente no estaria en su menu: ActualizarCatalogos desactiva los formularios que ya no se registran y les retira los permisos, que es el comportamiento correcto para una pantalla retirada pero el equivocado para una que solo cambio de nombre. Se copia el permiso a las TRES pantallas nuevas del modulo (perfil, banco de preguntas y entrevistas) porque las tres son el mismo trabajo que antes se hacia en aquella: decir que pide un puesto. No se le da a nadie que no lo tuviera. Sin cambio de estructura (las seis tablas rh_* nuevas son self-heal del catalogo de modEstructuraTablas.vb): NumeroEsquema se queda en 32 y EsquemaRequerido no sube.",
            .AccionCondicional = Sub(cn)
                                     ' Both tables are needed for the permission copy. Without
                                     ' either one the action returns, and the entry still counts
                                     ' as applied.
                                     If Not ExisteTablaMig(cn, "formularios") OrElse Not ExisteTablaMig(cn, "permisos") Then Return
                                     ' One INSERT per destination screen, each taking the same set
                                     ' of source permissions.
                                     For Each destino In New String() {"rhPerfilPuesto", "rhBancoPreguntas", "rhEntrevista"}
                                         ' For every user who can open the old screen, this grants
                                         ' open permission on the destination; IFNULL treats a
                                         ' NULL puede_abrir as no permission. If the destination
                                         ' is not registered in formularios, the join returns no
                                         ' rows and nothing is inserted for it. INSERT IGNORE
                                         ' skips pairs the user already has through the unique key
                                         ' uq_permiso_usuario_form, which entry 3.37 (schema 29)
                                         ' creates and which sorts earlier.
                                         Using cmd As New MySqlCommand("INSERT IGNORE INTO permisos (usuario_id, formulario_id, puede_abrir) " &
                                                                       "SELECT p.usuario_id, fd.id, 1 FROM permisos p " &
                                                                       "JOIN formularios fo ON fo.id = p.formulario_id " &
                                                                       "                   AND fo.nombre_formulario = 'rhRequisitosPuesto' " &
                                                                       "JOIN formularios fd ON fd.nombre_formulario = @destino " &
                                                                       "WHERE IFNULL(p.puede_abrir,0) = 1", cn)
                                             ' The destination screen name is passed as a
                                             ' parameter, while the source screen name is fixed in
                                             ' the SQL text.
                                             cmd.Parameters.AddWithValue("@destino", destino)
                                             cmd.ExecuteNonQuery()
                                         End Using
                                     Next
                                     Return
                                 End Sub
        })

        ' v3.157: el candidato se registra CONTRA UNA VACANTE (rh_vacantes) y no
        ' contra un puesto suelto.
        ' Esta migracion crea UNA vacante por cada combinacion de puesto + centro de
        ' trabajo que ya tenga candidatos, con la fecha de la entrevista mas vieja
        ' como apertura, y liga esas entrevistas a ella. Nace ABIERTA a proposito:
        ' si ya se cubrio, quien la cierra es RH desde la pantalla.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.157_entrevistas_heredan_vacante",
            .NumeroEsquema = 32,
            .VersionApp = "3.157",
            .Descripcion = "Reclutamiento: desde v3.157 el candidato se registra CONTRA UNA VACANTE (rh_vacantes) y no contra un puesto suelto. Las entrevistas capturadas con v3.155/3.156 no tienen vacante, y dejarlas asi haria que el proceso se viera roto desde el primer dia: la pantalla las mostraria como '(sin vacante)' y el tablero de vacantes nacería vacío aunque la empresa SI estuviera reclutando. Esta migracion crea UNA vacante por cada combinacion de puesto + centro de trabajo que ya tenga candidatos, con la fecha de la entrevista mas vieja como apertura, y liga esas entrevistas a ella. No inventa nada que no haya pasado: si hubo un candidato para Cajera en Matriz, esa plaza existio. Nace ABIERTA a proposito -- si ya se cubrio, quien la cierra es RH desde la pantalla, y cerrarla de oficio aqui escondería una vacante que a lo mejor sigue viva. Sin cambio de estructura declarado: rh_vacantes, rh_entrevistadores y rh_entrevistas.id_vacante son self-heal del catalogo de modEstructuraTablas.vb, asi que NumeroEsquema se queda en 32 y EsquemaRequerido no sube.",
            .AccionCondicional = Sub(cn)
                                     ' The vacancy and interview tables must both exist, and the
                                     ' interviews need id_vacante. Otherwise the action returns
                                     ' and nothing is created.
                                     If Not ExisteTablaMig(cn, "rh_entrevistas") OrElse Not ExisteTablaMig(cn, "rh_vacantes") Then Return
                                     If Not ExisteColumnaMig(cn, "rh_entrevistas", "id_vacante") Then Return
                                     ' Groups active interviews (a NULL activo counts as active)
                                     ' that have no vacancy yet, by puesto and by a normalised
                                     ' branch. NULLIF(IFNULL(x,0),0) turns both NULL and 0 into
                                     ' NULL, so those interviews share one vacancy. Example:
                                     ' puesto 3 with two interviews at branch 2 and one with a
                                     ' NULL branch gives two vacancies, each opened on its group's
                                     ' earliest fecha, with plazas 1 and estado ABIERTA.
                                     Using cmd As New MySqlCommand("INSERT INTO rh_vacantes (id_puesto, id_sucursal, plazas, fecha_apertura, motivo, estado, usuario) " &
                                                                   "SELECT e.id_puesto, NULLIF(IFNULL(e.id_sucursal,0),0), 1, " &
                                                                   "       MIN(e.fecha), " &
                                                                   "       'Abierta al actualizar: ya tenia candidatos registrados', 'ABIERTA', 'sistema' " &
                                                                   "FROM rh_entrevistas e " &
                                                                   "WHERE e.id_vacante IS NULL AND IFNULL(e.activo,1) = 1 " &
                                                                   "GROUP BY e.id_puesto, NULLIF(IFNULL(e.id_sucursal,0),0)", cn)
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     ' Interviews are matched by puesto, by branch compared
                                     ' through IFNULL(...,0) on both sides, and by the fixed
                                     ' motivo text. Only vacancies created by the INSERT above can
                                     ' be linked this way. This UPDATE has no activo filter, so an
                                     ' inactive interview that matches one of those vacancies is
                                     ' linked as well.
                                     Using cmd As New MySqlCommand("UPDATE rh_entrevistas e " &
                                                                   "JOIN rh_vacantes v ON v.id_puesto = e.id_puesto " &
                                                                   "                  AND IFNULL(v.id_sucursal,0) = IFNULL(e.id_sucursal,0) " &
                                                                   "                  AND v.motivo = 'Abierta al actualizar: ya tenia candidatos registrados' " &
                                                                   "SET e.id_vacante = v.id " &
                                                                   "WHERE e.id_vacante IS NULL", cn)
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     Return
                                 End Sub
        })

        ' v3.588: salario minimo general para el Módulo Fiscal. Siembra los
        ' valores 2025 y 2026 con INSERT IGNORE.
        lista.Add(New DefinicionMigracion With {
            .Id = "3.588_nomina_fiscal_salario_minimo",
            .NumeroEsquema = 33,
            .VersionApp = "3.588",
            .Descripcion = "Salario mínimo general en el Módulo Fiscal: sin retención de ISR (art. 96 LISR) ni IMSS obrero (art. 36 LSS) a quien percibe solo el mínimo. Siembra 2025 y 2026.",
            .AccionCondicional = Sub(cn)
                                     ' The seed needs nomina_fiscal_salario_minimo to exist
                                     ' already. If it does not, the action returns and the entry
                                     ' is marked applied with no values.
                                     If Not ExisteTablaMig(cn, "nomina_fiscal_salario_minimo") Then Return
                                     ' Two fixed rows, each a start date and a daily value. INSERT
                                     ' IGNORE skips any row that collides with a unique key on the
                                     ' table, so values already stored are not overwritten.
                                     Using cmd As New MySqlCommand("INSERT IGNORE INTO nomina_fiscal_salario_minimo (vigente_desde, valor_diario) VALUES ('2025-01-01', 278.80), ('2026-01-01', 315.04)", cn)
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     Return
                                 End Sub
        })

        ' Catalog order is the order of the Add calls above; NumeroEsquema does not always grow
        ' along that order by more than one, and several entries share a number.
        Return lista
    End Function

    ' Historial de corridas
    Private Sub AsegurarTablaMigraciones(cn As MySqlConnection)
        ' One row per catalog Id. fecha_aplicada NULL means pending and a timestamp means applied.
        ' detectada_retroactiva = 1 marks rows recognised from existing structure rather than run.
        ' error_detalle keeps the message of the last failed attempt. The Id primary key limits
        ' every catalog Id to 80 characters.
        Dim sql As String = "CREATE TABLE IF NOT EXISTS `sistema_migraciones` (" &
            "`id_migracion` VARCHAR(80) NOT NULL," &
            "`version_app` VARCHAR(10) DEFAULT ''," &
            "`descripcion` TEXT NULL," &
            "`fecha_aplicada` DATETIME NULL," &
            "`detectada_retroactiva` TINYINT(1) DEFAULT 0," &
            "`error_detalle` TEXT NULL," &
            "PRIMARY KEY (`id_migracion`)" &
            ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        Using cmd As New MySqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using

        ' ALTER para bases ya creadas con la definicion anterior (descripcion VARCHAR(255)),
        ' que truncaba descripciones largas. Idempotente via information_schema.
        Dim tipoActual As Integer = 0
        ' Counts descripcion columns whose type is anything other than text. Example: a table
        ' created with VARCHAR(255) gives 1, so the MODIFY runs. After that the count is 0, so the
        ' ALTER runs only once.
        Using cmdChk As New MySqlCommand("SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'sistema_migraciones' AND COLUMN_NAME = 'descripcion' AND DATA_TYPE <> 'text'", cn)
            tipoActual = Convert.ToInt32(cmdChk.ExecuteScalar())
        End Using
        If tipoActual > 0 Then
            Using cmdAlter As New MySqlCommand("ALTER TABLE `sistema_migraciones` MODIFY `descripcion` TEXT NULL", cn)
                cmdAlter.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Looks only in DATABASE(), the connection's current schema, so a table with the same name in
    ''' another schema does not count. The name is passed as a parameter.
    ''' </summary>
    Private Function ExisteTablaMig(cn As MySqlConnection, tabla As String) As Boolean
        Using cmd As New MySqlCommand(
            "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Uses the same current-schema scope as ExisteTablaMig. It returns True only when the table
    ''' exists and has the column.
    ''' </summary>
    Private Function ExisteColumnaMig(cn As MySqlConnection, tabla As String, columna As String) As Boolean
        Using cmd As New MySqlCommand(
            "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND COLUMN_NAME = @c", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Para cada migración del catálogo que aún no está en sistema_migraciones:
    ''' 1) intenta detectar si ya se aplicó (su TablaClave/ColumnaClave existen);
    ''' 2) si se detecta, la registra como aplicada y retroactiva, sin ejecutar
    ''' su SQL — la estructura ya está;
    ''' 3) si no se detecta, la registra como pendiente (fecha_aplicada = NULL).
    ''' Las migraciones que ya tienen fila no se tocan.
    ''' </summary>
    Public Sub ReconciliarMigraciones(cn As MySqlConnection)
        ' This runs first so the SELECT below works on a brand-new database, and so descripcion is
        ' already TEXT before long descriptions are inserted.
        AsegurarTablaMigraciones(cn)

        ' The comparison ignores letter case, so a stored Id that differs from the catalog only in
        ' case still counts as registered and is not inserted again.
        Dim yaRegistradas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New MySqlCommand("SELECT id_migracion FROM sistema_migraciones", cn)
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    yaRegistradas.Add(dr.GetString(0))
                End While
            End Using
        End Using

        ' Rows are only ever inserted here, never updated. Once an entry has a row, its state
        ' changes only through AplicarMigracion, even if its structure later appears by other
        ' means.
        For Each mig In ObtenerMigracionesVersionadas()
            If yaRegistradas.Contains(mig.Id) Then Continue For

            ' An entry without TablaClave is never detected and always starts pending. With
            ' TablaClave but no ColumnaClave, the table's existence is enough. Example: if
            ' empresa_configuracion already has version_estructura_bd, entry 2.21 is inserted with
            ' fecha_aplicada NOW() and detectada_retroactiva 1.
            Dim detectada As Boolean = False
            If mig.TablaClave <> "" Then
                If mig.ColumnaClave <> "" Then
                    detectada = ExisteTablaMig(cn, mig.TablaClave) AndAlso ExisteColumnaMig(cn, mig.TablaClave, mig.ColumnaClave)
                Else
                    detectada = ExisteTablaMig(cn, mig.TablaClave)
                End If
            End If

            ' fecha_aplicada is written into the SQL text as NOW() or NULL, and the other four
            ' values go in as parameters. After the loop, esquema_bd is raised to the highest
            ' applied number, so retroactive detections raise the stored number without
            ' AplicarMigracion.
            Using cmd As New MySqlCommand(
                "INSERT INTO sistema_migraciones(id_migracion, version_app, descripcion, fecha_aplicada, detectada_retroactiva) " &
                "VALUES(@id, @v, @d, " & If(detectada, "NOW()", "NULL") & ", @det)", cn)
                cmd.Parameters.AddWithValue("@id", mig.Id)
                cmd.Parameters.AddWithValue("@v", mig.VersionApp)
                cmd.Parameters.AddWithValue("@d", mig.Descripcion)
                cmd.Parameters.AddWithValue("@det", If(detectada, 1, 0))
                cmd.ExecuteNonQuery()
            End Using
        Next

        ' Se vuelve a alinear empresa_configuracion.esquema_bd con las
        ' migraciones aplicadas.
        ActualizarEsquemaGuardado(cn, CalcularEsquemaDesdeMigraciones(cn))
    End Sub

    ''' <summary>
    ''' Migraciones del catálogo que siguen sin aplicarse en esta BD, en el
    ''' orden del catálogo.
    ''' </summary>
    Public Function ObtenerMigracionesPendientes(cn As MySqlConnection) As List(Of DefinicionMigracion)
        ' Reconciling first gives newly shipped entries their rows before the pending query, so
        ' they appear in the result.
        ReconciliarMigraciones(cn)
        Dim pendientes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Pending means only fecha_aplicada IS NULL. An entry whose last attempt failed still has
        ' its message in error_detalle and is returned again.
        Using cmd As New MySqlCommand("SELECT id_migracion FROM sistema_migraciones WHERE fecha_aplicada IS NULL", cn)
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    pendientes.Add(dr.GetString(0))
                End While
            End Using
        End Using
        ' Filters the current catalog rather than returning table rows. Ids stored in the table
        ' that are no longer in the catalog are dropped, and the result keeps catalog order.
        Return ObtenerMigracionesVersionadas().Where(Function(m) pendientes.Contains(m.Id)).ToList()
    End Function

    ''' <summary>
    ''' El MAXIMO NumeroEsquema entre las migraciones del catálogo que ya
    ''' quedaron marcadas con fecha_aplicada; 0 si no hay ninguna.
    ''' </summary>
    Private Function CalcularEsquemaDesdeMigraciones(cn As MySqlConnection) As Integer
        ' Reads the applied Ids. Entries still pending, or with only an error recorded, are not
        ' counted.
        Dim aplicadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New MySqlCommand("SELECT id_migracion FROM sistema_migraciones WHERE fecha_aplicada IS NOT NULL", cn)
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    aplicadas.Add(dr.GetString(0))
                End While
            End Using
        End Using
        ' Only entries that are both applied and in the current catalog are counted. Example:
        ' applied entries numbered 3, 21 and 9 give 21.
        Dim numeros = ObtenerMigracionesVersionadas() _
            .Where(Function(m) aplicadas.Contains(m.Id)) _
            .Select(Function(m) m.NumeroEsquema) _
            .ToList()
        ' Enumerable.Max throws on an empty sequence, so the case with no applied entries returns
        ' 0 explicitly.
        If numeros.Count = 0 Then Return 0
        Return numeros.Max()
    End Function

    ''' <summary>
    ''' Guarda el número de esquema en empresa_configuracion.esquema_bd, solo si
    ''' es mayor que el guardado. Un fallo aquí no es crítico y se ignora.
    ''' </summary>
    Private Sub ActualizarEsquemaGuardado(cn As MySqlConnection, numeroEsquema As Integer)
        ' Any exception is swallowed, such as a missing table. The calling reconcile or
        ' application still succeeds.
        Try
            ' Before entry 2.40 adds esquema_bd, calls here do nothing.
            If Not ExisteColumnaMig(cn, "empresa_configuracion", "esquema_bd") Then Return
            ' Only row id = 1 is written, and only upward. Example: with 20 stored, a call with 12
            ' leaves 20, and a call with 25 stores 25.
            Using cmd As New MySqlCommand("UPDATE empresa_configuracion SET esquema_bd = @v WHERE id = 1 AND esquema_bd < @v", cn)
                cmd.Parameters.AddWithValue("@v", numeroEsquema)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' El número de esquema real de esta BD: el guardado en
    ''' empresa_configuracion.esquema_bd si existe, o el calculado desde las
    ''' migraciones aplicadas.
    ''' </summary>
    Public Function EsquemaActual(cn As MySqlConnection) As Integer
        ' Reconciling first means even this read can insert catalog rows and raise esquema_bd.
        ReconciliarMigraciones(cn)
        ' Reads the stored value only when the column exists, that is, after entry 2.40 has been
        ' applied or detected.
        If ExisteColumnaMig(cn, "empresa_configuracion", "esquema_bd") Then
            Using cmd As New MySqlCommand("SELECT esquema_bd FROM empresa_configuracion WHERE id = 1", cn)
                Dim v = cmd.ExecuteScalar()
                ' ExecuteScalar returns Nothing when there is no row with id = 1, and DBNull when
                ' the value is NULL. In both cases the code falls back to the value calculated
                ' from the migrations.
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                    Return Convert.ToInt32(v)
                End If
            End Using
        End If
        ' This also covers databases that do not have esquema_bd yet, where the highest applied
        ' NumeroEsquema stands in as the schema number.
        Return CalcularEsquemaDesdeMigraciones(cn)
    End Function

    ''' <summary>
    ''' Migraciones pendientes ordenadas por número de esquema y luego por Id.
    ''' </summary>
    Public Function ObtenerMigracionesPendientesRelevantes(cn As MySqlConnection) As List(Of DefinicionMigracion)
        ' Entries are sorted by number, and Ids only break ties. Example: at 21,
        ' 2.57_adelantos_empleados_indices comes before 2.57_bitacora_ancho_columnas. Ids are
        ' compared as text, so at 32 3.91_permiso_ligado_a_su_acta comes after
        ' 3.157_entrevistas_heredan_vacante.
        Return ObtenerMigracionesPendientes(cn).OrderBy(Function(m) m.NumeroEsquema).ThenBy(Function(m) m.Id).ToList()
    End Function

    ''' <summary>
    ''' Aplica UNA migración del catálogo: primero su AccionCondicional (si
    ''' la define), luego cada SQL. Los errores de columna/tabla/índice ya
    ''' existente se toleran. Registra el resultado en sistema_migraciones,
    ''' fijando fecha_aplicada o guardando error_detalle.
    ''' Devuelve "" si todo salió bien, o el mensaje de error si falló.
    ''' </summary>
    Public Function AplicarMigracion(cn As MySqlConnection, mig As DefinicionMigracion) As String
        ' Everything runs inside one Try. An exception from the action, or from any statement that
        ' is not tolerated, skips the remaining steps and goes to Catch, and the statements that
        ' already ran stay in effect.
        Try
            ' The conditional action always runs before the SQL list, so it sees the database
            ' before any of this entry's statements are applied.
            If mig.AccionCondicional IsNot Nothing Then mig.AccionCondicional.Invoke(cn)
            For Each sql As String In mig.Sqls
                Using cmd As New MySqlCommand(sql, cn)
                    ' Each statement gets 120 seconds, enough for ALTERs on large tables.
                    cmd.CommandTimeout = 120
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As MySqlException When ex.Number = 1060 OrElse ex.Number = 1061 OrElse ex.Number = 1050
                        ' columna/tabla/índice duplicado o ya existente — el estado ya es el deseado
                    End Try
                End Using
            Next

            ' Marks the entry applied, clears detectada_retroactiva and any earlier error. This is
            ' only an UPDATE, so it needs the row created by ReconciliarMigraciones. Entries
            ' obtained through ObtenerMigracionesPendientes already have one.
            Using cmd As New MySqlCommand(
                "UPDATE sistema_migraciones SET fecha_aplicada = NOW(), detectada_retroactiva = 0, error_detalle = NULL WHERE id_migracion = @id", cn)
                cmd.Parameters.AddWithValue("@id", mig.Id)
                cmd.ExecuteNonQuery()
            End Using

            ' Se anota el número de esquema de la migración recién aplicada.
            ActualizarEsquemaGuardado(cn, mig.NumeroEsquema)

            ' Before this return, esquema_bd has been raised to this entry's own NumeroEsquema,
            ' not to a recalculated maximum. Applying entries in the order given by
            ' ObtenerMigracionesPendientesRelevantes keeps the stored number at the highest entry
            ' reached so far.
            Return ""
        Catch ex As Exception
            ' The error is written in its own Try, so a failure while recording does not replace
            ' the original exception. fecha_aplicada is left untouched, so the entry stays
            ' pending.
            Try
                Using cmd As New MySqlCommand(
                    "UPDATE sistema_migraciones SET error_detalle = @e WHERE id_migracion = @id", cn)
                    cmd.Parameters.AddWithValue("@e", ex.Message)
                    cmd.Parameters.AddWithValue("@id", mig.Id)
                    cmd.ExecuteNonQuery()
                End Using
            Catch
            End Try
            ' The caller gets the original message. An empty string is returned only on success.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Intenta ejecutar mysqldump.exe para respaldar la BD actual antes de
    ''' actualizar. Las credenciales se pasan en un archivo temporal de
    ''' configuración que se borra al terminar, y el dump va directo a un
    ''' archivo .sql (--result-file).
    ''' Devuelve la ruta del .sql generado, o "" si no se pudo respaldar.
    ''' </summary>
    Public Function IntentarRespaldoAutomatico(ByRef mensaje As String) As String
        ' Stays empty until the option-file path is chosen, so Finally deletes only a file this
        ' call created.
        Dim rutaConfig As String = ""
        Try
            ' Reloads the connection settings, so server, port, user, password and database name
            ' come from the saved configuration rather than earlier values in memory.
            variables.CargarConfiguracionConexion()

            ' Returns "" when mysqldump is not found. In that case no temporary folder or file is
            ' created.
            Dim mysqldump As String = LocalizarMysqldump()
            If mysqldump = "" Then
                mensaje = "No se encontró mysqldump.exe en este equipo. No se pudo intentar el respaldo automático."
                Return ""
            End If

            ' A fixed subfolder of the user's temp directory. CreateDirectory does nothing if it
            ' already exists.
            Dim carpetaTemp As String = Path.Combine(Path.GetTempPath(), "checador_respaldos")
            Directory.CreateDirectory(carpetaTemp)
            ' The file name holds the database name and a timestamp down to the second, in the
            ' form respaldo_<bd>_<yyyyMMdd>_<HHmmss>.sql.
            Dim rutaRespaldo As String = Path.Combine(carpetaTemp, $"respaldo_{variables.bd}_{DateTime.Now:yyyyMMdd_HHmmss}.sql")
            ' A GUID name gives every run its own option file, even when runs happen at the same
            ' moment.
            rutaConfig = Path.Combine(carpetaTemp, $"cnf_{Guid.NewGuid():N}.tmp")

            ' mysqldump reads connection settings from the [client] section. The host is first
            ' trimmed, and IP addresses are rewritten in their canonical form.
            File.WriteAllText(rutaConfig,
                "[client]" & Environment.NewLine &
                "host=" & NormalizarHostParaMysqldump(variables.server) & Environment.NewLine &
                "port=" & variables.puerto & Environment.NewLine &
                "user=" & variables.user & Environment.NewLine &
                "password=" & variables.pass & Environment.NewLine)

            Dim psi As New ProcessStartInfo()
            psi.FileName = mysqldump
            ' --defaults-extra-file must be the first option on the mysqldump command line, so
            ' keep it first when adding arguments. Passing the credentials through that file keeps
            ' the password out of the process arguments. --force keeps dumping after an object
            ' fails, and --result-file has mysqldump write the file itself instead of going
            ' through a redirected stdout. Any double quotes in the database name are stripped so
            ' they cannot close the quoted argument early. --hex-blob writes binary columns (logo,
            ' photos, documents) as hex, so the restore, which reads the dump as text, gets them
            ' back byte for byte.
            psi.Arguments = $"--defaults-extra-file=""{rutaConfig}"" --routines --triggers --hex-blob --force --result-file=""{rutaRespaldo}"" ""{Convert.ToString(variables.bd).Replace("""", "")}"""
            ' UseShellExecute must be False to redirect a stream. Only stderr is redirected,
            ' because the dump itself goes to --result-file.
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardError = True

            ' Both are filled only after the process exits within the timeout, and are used
            ' afterwards to build the message.
            Dim salidaError As String = ""
            Dim exitCode As Integer
            Using proceso As Process = Process.Start(psi)
                ' Reading stderr asynchronously before waiting keeps a full error pipe from
                ' blocking mysqldump while this thread waits for it to exit.
                Dim tareaError = proceso.StandardError.ReadToEndAsync()
                ' 180000 ms is three minutes. On timeout the process is killed and "" is returned,
                ' and any partial .sql stays in the temp folder.
                If Not proceso.WaitForExit(180000) Then
                    Try : proceso.Kill() : Catch : End Try
                    mensaje = "mysqldump no terminó en el tiempo esperado. No se pudo confirmar el respaldo."
                    Return ""
                End If
                ' The async read finishes once the process has exited and closed its stderr, so
                ' .Result returns all of its error output.
                salidaError = tareaError.Result.Trim()
                exitCode = proceso.ExitCode
            End Using

            ' A missing file counts as failure whatever the exit code was, and any stderr text is
            ' added as detail.
            If Not File.Exists(rutaRespaldo) Then
                mensaje = "mysqldump no generó ningún archivo de respaldo." & If(salidaError <> "", " Detalle: " & salidaError, "")
                Return ""
            End If

            ' The size is read once and used both for the validity check and for the KB figure in
            ' the message.
            Dim infoArchivo As New FileInfo(rutaRespaldo)
            ' Anything under 500 bytes is treated as a failed dump. PistaDeError adds a
            ' plain-language cause when it recognises the stderr text.
            If infoArchivo.Length < 500 Then
                mensaje = "El archivo de respaldo generado es demasiado pequeño para ser válido." & If(salidaError <> "", " Detalle: " & salidaError, "")
                mensaje &= PistaDeError(salidaError)
                Return ""
            End If

            ' A nonzero exit code with a file of reasonable size is still returned as a backup,
            ' with the warning and stderr text in the message.
            If exitCode <> 0 Then
                ' Con --force, mysqldump sigue aunque no pueda respaldar algún
                ' objeto: el archivo se generó, pero con advertencias.
                mensaje = "Respaldo generado CON ADVERTENCIAS en: " & rutaRespaldo & " (" & (infoArchivo.Length \ 1024) & " KB). " &
                          "mysqldump no pudo respaldar al menos un objeto: " & salidaError & " — las tablas y sus datos sí se respaldaron completos."
            Else
                ' KB uses integer division. Example: 1,536,000 bytes shows as 1500 KB.
                mensaje = "Respaldo generado en: " & rutaRespaldo & " (" & (infoArchivo.Length \ 1024) & " KB)"
            End If
            ' Every exit path of this function sets mensaje. Only this one returns a non-empty
            ' path.
            Return rutaRespaldo
        Catch ex As Exception
            ' The exception message is passed on as it is, and the function returns "", the same
            ' signal as the other failures.
            mensaje = "Error al intentar el respaldo automático: " & ex.Message
            Return ""
        Finally
            ' Finally also runs after the early Returns, so the option file holding the
            ' credentials is deleted on every path that created it. A failed delete is ignored.
            If rutaConfig <> "" Then
                Try : File.Delete(rutaConfig) : Catch : End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Dada la salida de error de mysqldump, devuelve una pista en palabras
    ''' llanas sobre la causa más común, o "" si no la reconoce.
    ''' </summary>
    Private Function PistaDeError(errorOutput As String) As String
        ' Blank or null stderr gives "", so the message is left unchanged.
        If String.IsNullOrWhiteSpace(errorOutput) Then Return ""
        ' Lower-casing makes the matching ignore case. The checks run in order, so only the first
        ' recognised phrase produces a hint.
        Dim e = errorOutput.ToLowerInvariant()
        ' Every hint begins with two line breaks, so it shows as a separate paragraph after the
        ' main message.
        If e.Contains("unknown mysql server host") Then
            Return Environment.NewLine & Environment.NewLine & "El servidor capturado en la conexión no se puede resolver. Revisa la dirección en la configuración de conexión (Sistema → Configuración de base de datos)."
        ElseIf e.Contains("access denied") Then
            Return Environment.NewLine & Environment.NewLine & "El usuario o la contraseña de la conexión no son válidos para este servidor."
        ElseIf e.Contains("can't connect") OrElse e.Contains("cant connect") Then
            Return Environment.NewLine & Environment.NewLine & "El servidor de base de datos no aceptó la conexión. Revisa que esté encendido y que el puerto sea el correcto."
        End If
        ' Unrecognised error text adds nothing to the message.
        Return ""
    End Function

    ''' <summary>
    ''' Normaliza el host que se escribe en el archivo de configuración de
    ''' mysqldump: quita espacios y, si es una dirección IP, la deja en su
    ''' forma canónica.
    ''' </summary>
    Friend Function NormalizarHostParaMysqldump(host As String) As String
        ' Null, empty or whitespace-only input is returned unchanged, not trimmed.
        If String.IsNullOrWhiteSpace(host) Then Return host
        Dim h = host.Trim()
        Dim ip As System.Net.IPAddress = Nothing
        ' Text that parses as an IP address is rewritten in canonical form. Example:
        ' 0:0:0:0:0:0:0:1 becomes ::1. Host names are only trimmed.
        If System.Net.IPAddress.TryParse(h, ip) Then
            Return ip.ToString()
        End If
        Return h
    End Function

    ''' <summary>
    ''' Encuentra el ejecutable mysqldump: primero en el PATH (con "where") y
    ''' luego en las rutas de instalación más comunes. Devuelve "" si no existe.
    ''' </summary>
    Private Function LocalizarMysqldump() As String
        ' Any failure in the PATH lookup is swallowed, and the search moves on to the fixed
        ' install paths.
        Try
            ' where is the Windows command that prints each match of a name on PATH, one per line.
            Dim psiWhere As New ProcessStartInfo("where", "mysqldump") With {
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .CreateNoWindow = True
            }
            Using proceso As Process = Process.Start(psiWhere)
                Dim salida As String = proceso.StandardOutput.ReadToEnd()
                ' The output is read to the end before waiting, so the five-second wait cannot
                ' block on a full output pipe.
                proceso.WaitForExit(5000)
                ' Takes the first non-empty line, that is, the first match on PATH.
                Dim primera As String = salida.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
                ' The line is trimmed and accepted only if that file actually exists.
                If primera IsNot Nothing AndAlso File.Exists(primera.Trim()) Then
                    Return primera.Trim()
                End If
            End Using
        Catch
        End Try
        ' Fixed install folders, checked in the order listed, newest MySQL Server first. The last
        ' path is a bundled local server folder.
        Dim rutas As String() = {
            "C:\Program Files\MySQL\MySQL Server 8.4\bin\mysqldump.exe",
            "C:\Program Files\MySQL\MySQL Server 8.0\bin\mysqldump.exe",
            "C:\Program Files\MySQL\MySQL Server 5.7\bin\mysqldump.exe",
            "C:\xampp\mysql\bin\mysqldump.exe"
        }
        For Each r In rutas
            If File.Exists(r) Then Return r
        Next
        ' "" means mysqldump was found neither on PATH nor in any fixed folder, and the caller
        ' reports that no backup could be attempted.
        Return ""
    End Function

End Module
