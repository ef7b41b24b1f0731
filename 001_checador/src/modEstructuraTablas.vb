' Declares the MySQL schema the application expects, as an ordered list of DefinicionTabla
' entries, and brings a live database up to it. Each entry carries a CREATE TABLE IF NOT EXISTS
' statement plus optional maps of column-adding ALTERs, index ALTERs and unique-index column
' lists, and an optional lambda for upgrade work that plain ALTERs cannot express.
' ObtenerDefinicionesTablas only builds that list. AsegurarTodasLasTablas walks it in order and
' hands each entry to the private AsegurarTabla, which runs create, columns, indices, unique
' indices and then the lambda; it then seeds holidays and a fiscal mapping and ignores any failure
' from those two. The public by-name AsegurarTabla ensures a single table, and
' empresa_configuracion's lambda uses it for the sync tables. The only state involved is the
' caller's open connection, which every command here uses directly.
Option Strict On
Option Explicit On

Imports MySql.Data.MySqlClient

''' <summary>
''' Holds no fields and no cached state: every member works only on the connection it receives, and
''' the definition list is rebuilt on each request, so separate callers cannot affect each other
''' through this module. Friend limits callers to the same assembly.
''' </summary>
Friend Module modEstructuraTablas

    ' Devuelve la lista de tablas que el esquema de la BD debe tener.
    ' Cada entrada puede traer columnas, índices y acciones post-ALTER extra
    ' (ej. ampliar un tipo de dato) en PostAlterAcciones.
    Public Function ObtenerDefinicionesTablas() As List(Of DefinicionTabla)
        ' A new list and new DefinicionTabla objects are created on every call, and nothing
        ' touches the database while it is filled: the PostAlterAcciones lambdas are only stored
        ' here and run later from AsegurarTabla. Entries are appended in the order they will be
        ' applied, because AsegurarTodasLasTablas walks the list front to back and some post-ALTER
        ' steps read tables or columns that earlier steps produce.
        Dim tablas As New List(Of DefinicionTabla)

        ' --- Log genérico de bitácora (auditoría) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "bitacora",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `bitacora` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`fecha` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`accion` VARCHAR(100) NOT NULL," &
                "`tabla` VARCHAR(100) NOT NULL," &
                "`registro_id` INT NULL," &
                "`descripcion` TEXT NULL," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Adelantos de sueldo ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "adelantos_empleados",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `adelantos_empleados` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_sucursal` INT NOT NULL," &
                "`fecha` DATE NOT NULL," &
                "`cantidad` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`observaciones` VARCHAR(255) NULL," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'ACTIVO'," &
                "`aplicado` TINYINT(1) NOT NULL DEFAULT 0," &
                "`fecha_nomina_inicio` DATE NULL," &
                "`fecha_nomina_fin` DATE NULL," &
                "`aplicado_at` DATETIME NULL," &
                "`postergado` TINYINT(1) NOT NULL DEFAULT 0," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "INDEX `idx_adelantos_empleado_fecha` (`id_empleado_real`, `fecha`)," &
                "INDEX `idx_adelantos_sucursal_fecha` (`id_sucursal`, `fecha`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"aplicado", "ALTER TABLE adelantos_empleados ADD COLUMN aplicado TINYINT(1) NOT NULL DEFAULT 0 AFTER estado"},
                {"fecha_nomina_inicio", "ALTER TABLE adelantos_empleados ADD COLUMN fecha_nomina_inicio DATE NULL AFTER aplicado"},
                {"fecha_nomina_fin", "ALTER TABLE adelantos_empleados ADD COLUMN fecha_nomina_fin DATE NULL AFTER fecha_nomina_inicio"},
                {"aplicado_at", "ALTER TABLE adelantos_empleados ADD COLUMN aplicado_at DATETIME NULL AFTER fecha_nomina_fin"},
                {"postergado", "ALTER TABLE adelantos_empleados ADD COLUMN postergado TINYINT(1) NOT NULL DEFAULT 0 AFTER aplicado_at"},
                {"observaciones", "ALTER TABLE adelantos_empleados ADD COLUMN observaciones VARCHAR(255) NULL AFTER cantidad"},
                {"created_at", "ALTER TABLE adelantos_empleados ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE adelantos_empleados ADD COLUMN updated_at DATETIME NULL"}
            },
            .Indices = New Dictionary(Of String, String) From {
                {"idx_adelantos_empleado_fecha", "ALTER TABLE adelantos_empleados ADD INDEX idx_adelantos_empleado_fecha (id_empleado_real, fecha)"},
                {"idx_adelantos_sucursal_fecha", "ALTER TABLE adelantos_empleados ADD INDEX idx_adelantos_sucursal_fecha (id_sucursal, fecha)"}
            }
        })
        ' Only observaciones is back-filled on a pre-existing table. idx_adelanto_mov appears
        ' solely in CreateSql and has no Indices entry, so it is built only when the table itself
        ' is created. id_adelanto carries no foreign key, so the link to adelantos_empleados.id is
        ' held only as a column value and is not enforced by the database.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "adelantos_empleados_movimientos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `adelantos_empleados_movimientos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_adelanto` INT NOT NULL," &
                "`fecha_movimiento` DATE NOT NULL," &
                "`tipo` VARCHAR(30) NOT NULL," &
                "`importe` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`referencia` VARCHAR(100) NULL," &
                "`observaciones` VARCHAR(255) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "INDEX `idx_adelanto_mov` (`id_adelanto`, `fecha_movimiento`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"observaciones", "ALTER TABLE adelantos_empleados_movimientos ADD COLUMN observaciones VARCHAR(255) NULL"}
            }
        })

        ' --- Vacaciones de empleados ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "vacaciones_empleados",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `vacaciones_empleados` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_sucursal` INT NOT NULL," &
                "`fecha_inicio` DATE NOT NULL," &
                "`fecha_fin` DATE NOT NULL," &
                "`dias` INT NOT NULL DEFAULT 0," &
                "`tipo` VARCHAR(20) NOT NULL DEFAULT 'GOZADAS'," &
                "`monto` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'ACTIVO'," &
                "`tomada` TINYINT(1) NOT NULL DEFAULT 0," &
                "`pagada` TINYINT(1) NOT NULL DEFAULT 0," &
                "`observaciones` VARCHAR(255) NULL," &
                "`motivo_cancelacion` VARCHAR(255) NULL," &
                "`tomada_at` DATETIME NULL," &
                "`pagada_at` DATETIME NULL," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "INDEX `idx_vacaciones_empleado_fecha` (`id_empleado_real`, `fecha_inicio`, `fecha_fin`)," &
                "INDEX `idx_vacaciones_sucursal_fecha` (`id_sucursal`, `fecha_inicio`, `fecha_fin`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"tomada", "ALTER TABLE vacaciones_empleados ADD COLUMN tomada TINYINT(1) NOT NULL DEFAULT 0 AFTER estado"},
                {"pagada", "ALTER TABLE vacaciones_empleados ADD COLUMN pagada TINYINT(1) NOT NULL DEFAULT 0 AFTER tomada"},
                {"observaciones", "ALTER TABLE vacaciones_empleados ADD COLUMN observaciones VARCHAR(255) NULL"},
                {"motivo_cancelacion", "ALTER TABLE vacaciones_empleados ADD COLUMN motivo_cancelacion VARCHAR(255) NULL AFTER observaciones"},
                {"tomada_at", "ALTER TABLE vacaciones_empleados ADD COLUMN tomada_at DATETIME NULL AFTER motivo_cancelacion"},
                {"pagada_at", "ALTER TABLE vacaciones_empleados ADD COLUMN pagada_at DATETIME NULL AFTER tomada_at"},
                {"usuario_id", "ALTER TABLE vacaciones_empleados ADD COLUMN usuario_id INT NULL"},
                {"usuario", "ALTER TABLE vacaciones_empleados ADD COLUMN usuario VARCHAR(100) NULL"},
                {"created_at", "ALTER TABLE vacaciones_empleados ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE vacaciones_empleados ADD COLUMN updated_at DATETIME NULL"}
            }
        })

        ' --- Movimientos de préstamos de empleados ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "prestamos_empleados_movimientos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `prestamos_empleados_movimientos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_prestamo` INT NOT NULL," &
                "`fecha_movimiento` DATE NOT NULL," &
                "`tipo` VARCHAR(30) NOT NULL," &
                "`importe` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`saldo_despues` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`referencia` VARCHAR(100) NULL," &
                "`observaciones` VARCHAR(255) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "INDEX `idx_prestamo_mov` (`id_prestamo`, `fecha_movimiento`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"observaciones", "ALTER TABLE prestamos_empleados_movimientos ADD COLUMN observaciones VARCHAR(255) NULL"},
                {"created_at", "ALTER TABLE prestamos_empleados_movimientos ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"}
            },
            .Indices = New Dictionary(Of String, String) From {
                {"idx_prestamo_mov", "ALTER TABLE prestamos_empleados_movimientos ADD INDEX idx_prestamo_mov (id_prestamo, fecha_movimiento)"}
            }
        })

        ' --- Préstamos diferidos a nómina ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "prenomina_prestamos_diferidos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `prenomina_prestamos_diferidos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_periodo` INT NOT NULL," &
                "`fecha_inicio` DATE NOT NULL," &
                "`fecha_fin` DATE NOT NULL," &
                "`motivo` VARCHAR(255) NOT NULL," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_prestamo_diferido_periodo` (`id_empleado_real`, `id_periodo`, `fecha_inicio`, `fecha_fin`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"usuario_id", "ALTER TABLE prenomina_prestamos_diferidos ADD COLUMN usuario_id INT NULL"},
                {"usuario", "ALTER TABLE prenomina_prestamos_diferidos ADD COLUMN usuario VARCHAR(100) NULL"},
                {"activo", "ALTER TABLE prenomina_prestamos_diferidos ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1"},
                {"created_at", "ALTER TABLE prenomina_prestamos_diferidos ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"}
            }
        })

        ' --- Capturas de Pre-nómina ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "prenomina_capturas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `prenomina_capturas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_concepto_nomina` INT NOT NULL," &
                "`fecha_inicio` DATE NOT NULL," &
                "`fecha_fin` DATE NOT NULL," &
                "`valor` DECIMAL(12,2) NULL," &
                "`factor` DECIMAL(12,4) NULL," &
                "`aprobado_regla` TINYINT(1) NOT NULL DEFAULT 0," &
                "`autorizo_nota` VARCHAR(255) NULL," &
                "`autorizo_usuario` VARCHAR(100) NULL," &
                "`cancelado` TINYINT(1) NOT NULL DEFAULT 0," &
                "`cancelado_nota` VARCHAR(255) NULL," &
                "`cancelado_usuario` VARCHAR(100) NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_prenomina_captura` (`id_empleado_real`, `id_concepto_nomina`, `fecha_inicio`, `fecha_fin`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"autorizo_nota", "ALTER TABLE prenomina_capturas ADD COLUMN autorizo_nota VARCHAR(255) NULL AFTER aprobado_regla"},
                {"autorizo_usuario", "ALTER TABLE prenomina_capturas ADD COLUMN autorizo_usuario VARCHAR(100) NULL AFTER autorizo_nota"},
                {"cancelado", "ALTER TABLE prenomina_capturas ADD COLUMN cancelado TINYINT(1) NOT NULL DEFAULT 0"},
                {"cancelado_nota", "ALTER TABLE prenomina_capturas ADD COLUMN cancelado_nota VARCHAR(255) NULL"},
                {"cancelado_usuario", "ALTER TABLE prenomina_capturas ADD COLUMN cancelado_usuario VARCHAR(100) NULL"},
                {"activo", "ALTER TABLE prenomina_capturas ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1"},
                {"created_at", "ALTER TABLE prenomina_capturas ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE prenomina_capturas ADD COLUMN updated_at DATETIME NULL"}
            },
            .PostAlterAcciones = Sub(cn)
                                    ' Ampliar factor a 4 decimales si la columna aún tiene menos
                                    Using consulta As New MySqlCommand(
                                        "SELECT IFNULL(NUMERIC_SCALE, 0) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'prenomina_capturas' AND COLUMN_NAME = 'factor'", cn)
                                        ' ExecuteScalar yields Nothing when information_schema
                                        ' returns no row, which happens when prenomina_capturas
                                        ' has no factor column at all. Otherwise IFNULL turns a
                                        ' NULL scale into 0, so a number comes back. DATABASE()
                                        ' pins the lookup to the connection's current schema, so a
                                        ' table of the same name in another schema is never
                                        ' consulted.
                                        Dim escala As Object = consulta.ExecuteScalar()
                                        ' There are three ways out: no row (the column is absent),
                                        ' DBNull, or a scale of 4 or more. Worked cases: a table
                                        ' whose factor is DECIMAL(12,2) reports 2, falls through
                                        ' and gets widened; a table built from the current
                                        ' CreateSql reports 4 and returns here, so the ALTER is
                                        ' not repeated on later starts. A scale of 6 also returns,
                                        ' so this step only ever raises the scale and never lowers
                                        ' it.
                                        If escala Is Nothing OrElse IsDBNull(escala) OrElse Convert.ToInt32(escala) >= 4 Then
                                            ' Returning inside the Using still disposes the query
                                            ' command before the lambda exits, and the widening
                                            ' command below is never created in this case.
                                            Return
                                        End If
                                    End Using
                                    ' DECIMAL(12,4) keeps twelve total digits but moves two of
                                    ' them behind the point, which leaves 8 integer digits instead
                                    ' of the 10 of DECIMAL(12,2). A stored 1.50 becomes 1.5000
                                    ' after the change. NULL stays allowed, matching the column
                                    ' definition in CreateSql.
                                    Using ampliar As New MySqlCommand(
                                        "ALTER TABLE prenomina_capturas MODIFY COLUMN factor DECIMAL(12,4) NULL", cn)
                                        ' Reached only when the scale read above was 0 to 3. The
                                        ' statement runs on the caller's connection outside any
                                        ' transaction, and MySQL commits DDL implicitly, so the
                                        ' change cannot be rolled back by the caller.
                                        ampliar.ExecuteNonQuery()
                                    End Using
                                End Sub
        })

        ' --- Justificaciones de asistencia para pre-nómina ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "prenomina_justificaciones",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `prenomina_justificaciones` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`fecha` DATE NOT NULL," &
                "`tipo` VARCHAR(40) NOT NULL," &
                "`observaciones` VARCHAR(255) NULL," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_prenomina_justificacion` (`id_empleado_real`, `fecha`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"observaciones", "ALTER TABLE prenomina_justificaciones ADD COLUMN observaciones VARCHAR(255) NULL"},
                {"usuario_id", "ALTER TABLE prenomina_justificaciones ADD COLUMN usuario_id INT NULL"},
                {"activo", "ALTER TABLE prenomina_justificaciones ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1"},
                {"created_at", "ALTER TABLE prenomina_justificaciones ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE prenomina_justificaciones ADD COLUMN updated_at DATETIME NULL"}
            }
        })

        ' --- Pre-nómina guardada ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "prenominas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `prenominas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_periodo` INT NOT NULL," &
                "`id_sucursal` INT NOT NULL DEFAULT 0," &
                "`fecha_inicio` DATE NOT NULL," &
                "`fecha_fin` DATE NOT NULL," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'ABIERTA'," &
                "`empleados` INT NOT NULL DEFAULT 0," &
                "`total_sueldo_base` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`total_bonos` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`total_deducciones` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`total_neto` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`cerrado_usuario_id` INT NULL," &
                "`cerrado_usuario` VARCHAR(100) NULL," &
                "`cerrado_at` DATETIME NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_prenomina_periodo` (`id_periodo`, `id_sucursal`, `fecha_inicio`, `fecha_fin`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"usuario_id", "ALTER TABLE prenominas ADD COLUMN usuario_id INT NULL"},
                {"cerrado_usuario_id", "ALTER TABLE prenominas ADD COLUMN cerrado_usuario_id INT NULL"},
                {"cerrado_at", "ALTER TABLE prenominas ADD COLUMN cerrado_at DATETIME NULL"},
                {"created_at", "ALTER TABLE prenominas ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE prenominas ADD COLUMN updated_at DATETIME NULL"}
            }
        })

        ' --- Detalle por empleado para auditar nómina guardada ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "prenomina_detalle",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `prenomina_detalle` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_prenomina` INT NOT NULL," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_sucursal` INT NOT NULL DEFAULT 0," &
                "`empleado` VARCHAR(200) NOT NULL," &
                "`numero` VARCHAR(50) NULL," &
                "`sucursal` VARCHAR(100) NULL," &
                "`tipo_pago` VARCHAR(50) NULL," &
                "`sueldo_base` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`dias_trabajados` INT NOT NULL DEFAULT 0," &
                "`faltas` INT NOT NULL DEFAULT 0," &
                "`justificadas` INT NOT NULL DEFAULT 0," &
                "`retardos` INT NOT NULL DEFAULT 0," &
                "`bonos` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`viajes` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`descuento_faltas` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`deducciones` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`prestamos` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`adelantos` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`neto` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_prenomina_detalle_empleado` (`id_prenomina`, `id_empleado_real`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"id_sucursal", "ALTER TABLE prenomina_detalle ADD COLUMN id_sucursal INT NOT NULL DEFAULT 0"},
                {"tipo_pago", "ALTER TABLE prenomina_detalle ADD COLUMN tipo_pago VARCHAR(50) NULL"},
                {"viajes", "ALTER TABLE prenomina_detalle ADD COLUMN viajes DECIMAL(12,2) NOT NULL DEFAULT 0 AFTER bonos"}
            }
        })

        ' --- Desglose de conceptos congelados en prenóminas guardadas ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "prenomina_detalle_conceptos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `prenomina_detalle_conceptos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_prenomina` INT NOT NULL," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_concepto_nomina` INT NOT NULL DEFAULT 0," &
                "`concepto` VARCHAR(200) NOT NULL," &
                "`tipo` VARCHAR(50) NULL," &
                "`origen` VARCHAR(100) NULL," &
                "`regla` VARCHAR(200) NULL," &
                "`tipo_calculo` VARCHAR(100) NULL," &
                "`factor_base` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`captura_valor` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`captura_factor` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`aprobado` VARCHAR(10) NULL," &
                "`editable_prenomina` VARCHAR(10) NULL," &
                "`importe` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`observacion` TEXT NULL," &
                "`horas_extra` DECIMAL(8,2) NULL," &
                "`dias_horas_extra` INT NULL," &
                "`tipo_horas_sat` VARCHAR(3) NULL," &
                "PRIMARY KEY (`id`)," &
                "INDEX `idx_prenomina_conceptos` (`id_prenomina`, `id_empleado_real`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"regla", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN regla VARCHAR(200) NULL"},
                {"tipo_calculo", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN tipo_calculo VARCHAR(100) NULL"},
                {"factor_base", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN factor_base DECIMAL(12,2) NOT NULL DEFAULT 0"},
                {"captura_valor", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN captura_valor DECIMAL(12,2) NOT NULL DEFAULT 0"},
                {"captura_factor", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN captura_factor DECIMAL(12,2) NOT NULL DEFAULT 0"},
                {"aprobado", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN aprobado VARCHAR(10) NULL"},
                {"editable_prenomina", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN editable_prenomina VARCHAR(10) NULL"},
                {"observacion", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN observacion TEXT NULL"},
                {"horas_extra", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN horas_extra DECIMAL(8,2) NULL"},
                {"dias_horas_extra", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN dias_horas_extra INT NULL"},
                {"tipo_horas_sat", "ALTER TABLE prenomina_detalle_conceptos ADD COLUMN tipo_horas_sat VARCHAR(3) NULL"}
            }
        })

        ' --- Permisos/incapacidades de asistencia ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "permisos_empleados",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `permisos_empleados` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_sucursal` INT NOT NULL," &
                "`tipo` VARCHAR(30) NOT NULL," &
                "`id_tipo_incidencia` INT NULL," &
                "`id_minuta` INT NULL," &
                "`con_goce_sueldo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`fecha_inicio` DATE NOT NULL," &
                "`fecha_fin` DATE NOT NULL," &
                "`dias` INT NOT NULL DEFAULT 0," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'ACTIVO'," &
                "`observaciones` VARCHAR(255) NULL," &
                "`motivo_cancelacion` VARCHAR(255) NULL," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "INDEX `idx_permisos_empleado_fecha` (`id_empleado_real`, `fecha_inicio`, `fecha_fin`)," &
                "INDEX `idx_permisos_sucursal_fecha` (`id_sucursal`, `fecha_inicio`, `fecha_fin`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"id_tipo_incidencia", "ALTER TABLE permisos_empleados ADD COLUMN id_tipo_incidencia INT NULL"},
                {"id_minuta", "ALTER TABLE permisos_empleados ADD COLUMN id_minuta INT NULL"},
                {"observaciones", "ALTER TABLE permisos_empleados ADD COLUMN observaciones VARCHAR(255) NULL"},
                {"motivo_cancelacion", "ALTER TABLE permisos_empleados ADD COLUMN motivo_cancelacion VARCHAR(255) NULL"},
                {"usuario_id", "ALTER TABLE permisos_empleados ADD COLUMN usuario_id INT NULL"},
                {"usuario", "ALTER TABLE permisos_empleados ADD COLUMN usuario VARCHAR(100) NULL"},
                {"created_at", "ALTER TABLE permisos_empleados ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE permisos_empleados ADD COLUMN updated_at DATETIME NULL"}
            }
        })

        ' --- Conceptos de nómina ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "conceptos_nomina",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `conceptos_nomina` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(100) NOT NULL," &
                "`tipo` VARCHAR(20) NOT NULL DEFAULT 'BONO'," &
                "`tipo_valor` VARCHAR(30) DEFAULT 'MONTO'," &
                "`tipo_aplicacion` VARCHAR(30) DEFAULT 'CAPTURA_NOMINA'," &
                "`tipo_calculo` VARCHAR(30) DEFAULT 'MONTO_FIJO'," &
                "`valor` DECIMAL(10,2) DEFAULT 0," &
                "`factor` DECIMAL(12,2) DEFAULT 0," &
                "`regla_codigo` VARCHAR(100) DEFAULT ''," &
                "`id_regla_nomina` INT DEFAULT NULL," &
                "`id_periodo` INT DEFAULT NULL," &
                "`periodicidad` VARCHAR(30) DEFAULT ''," &
                "`editable_prenomina` TINYINT(1) DEFAULT 1," &
                "`removible` TINYINT(1) DEFAULT 1," &
                "`requiere_aprobacion` TINYINT(1) DEFAULT 0," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"factor", "ALTER TABLE conceptos_nomina ADD COLUMN factor DECIMAL(12,2) NOT NULL DEFAULT 0"},
                {"id_periodo", "ALTER TABLE conceptos_nomina ADD COLUMN id_periodo INT NULL"},
                {"removible", "ALTER TABLE conceptos_nomina ADD COLUMN removible TINYINT(1) NOT NULL DEFAULT 1"}
            },
            .PostAlterAcciones = Sub(cn)
                                    ' Al agregar editable_prenomina, marcar editables los conceptos de captura
                                    If Not modEsquemaBD.ExisteColumna(cn, "conceptos_nomina", "editable_prenomina") Then
                                        ' The existence test must come first, and
                                        ' editable_prenomina must stay out of Columnas.
                                        ' AsegurarTabla adds every Columnas entry before it calls
                                        ' this lambda, so listing the column there would make it
                                        ' already exist at this point, and the back-fill below
                                        ' would never run. A fresh table gets the column from
                                        ' CreateSql (DEFAULT 1) and skips this block. Only an
                                        ' older table that lacks the column reaches this call,
                                        ' where the column is added with DEFAULT 0 after
                                        ' requiere_aprobacion.
                                        modEsquemaBD.AsegurarColumnaSiFalta(cn, "conceptos_nomina", "editable_prenomina",
                                            "ALTER TABLE conceptos_nomina ADD COLUMN editable_prenomina TINYINT(1) NOT NULL DEFAULT 0 AFTER requiere_aprobacion")
                                        ' The column was just added with 0 in every row, so this
                                        ' statement flips only payroll-capture concepts to 1. For
                                        ' example, a row with tipo_aplicacion 'CAPTURA_NOMINA'
                                        ' gets 1, and any other value, including NULL, keeps 0.
                                        ' Because it runs only inside the guard, later manual
                                        ' edits of editable_prenomina are not overwritten on the
                                        ' next start.
                                        Using cmd As New MySqlCommand(
                                            "UPDATE conceptos_nomina SET editable_prenomina = 1 WHERE tipo_aplicacion = 'CAPTURA_NOMINA'", cn)
                                            ' Executes only on the call that adds the column,
                                            ' because on any later call ExisteColumna finds the
                                            ' column and the whole block is skipped.
                                            cmd.ExecuteNonQuery()
                                        End Using
                                    End If
                                End Sub
        })

        ' --- Condiciones de reglas de nómina ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "reglas_nomina_condiciones",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `reglas_nomina_condiciones` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_regla` INT NOT NULL," &
                "`campo` VARCHAR(100) NOT NULL," &
                "`operador` VARCHAR(20) NOT NULL," &
                "`valor` VARCHAR(200) DEFAULT ''," &
                "`orden` INT DEFAULT 1," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"activo", "ALTER TABLE reglas_nomina_condiciones ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1"}
            }
        })

        ' --- Acciones de reglas de nómina ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "reglas_nomina_acciones",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `reglas_nomina_acciones` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_regla` INT NOT NULL," &
                "`accion` VARCHAR(100) NOT NULL," &
                "`valor` VARCHAR(200) DEFAULT ''," &
                "`orden` INT DEFAULT 1," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"activo", "ALTER TABLE reglas_nomina_acciones ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1"}
            }
        })

        ' --- Checadas móviles desde app Android ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "checadas_moviles",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `checadas_moviles` (" &
                "`id` BIGINT NOT NULL AUTO_INCREMENT," &
                "`id_cliente` CHAR(32) NOT NULL," &
                "`usuario_supervisor_id` INT NOT NULL," &
                "`id_sucursal` INT NULL," &
                "`id_prealta_movil` BIGINT NULL," &
                "`id_empleado_real` INT NULL," &
                "`fecha_hora_utc` DATETIME NOT NULL," &
                "`latitud` DECIMAL(10,7) NULL," &
                "`longitud` DECIMAL(10,7) NULL," &
                "`precision_metros` DECIMAL(10,2) NULL," &
                "`zona_horaria` VARCHAR(50) NULL," &
                "`foto_evidencia` LONGBLOB NULL," &
                "`estado_validacion` VARCHAR(40) NOT NULL DEFAULT 'PENDIENTE_REVISION'," &
                "`puntaje_biometrico` DECIMAL(8,6) NULL," &
                "`resultado_biometrico` VARCHAR(255) NULL," &
                "`modelo_biometrico` VARCHAR(80) NULL," &
                "`fecha_recepcion` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`id_checada` BIGINT NULL," &
                "`validado_at` DATETIME NULL," &
                "`validado_usuario` VARCHAR(100) NULL," &
                "`observacion_revision` VARCHAR(255) NULL," &
                "`genero_detectado` TINYINT NULL," &
                "`edad_estimada` TINYINT UNSIGNED NULL," &
                "`actualizado_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_checadas_movil_cliente` (`id_cliente`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"id_sucursal", "ALTER TABLE checadas_moviles ADD COLUMN id_sucursal INT NULL AFTER usuario_supervisor_id"},
                {"id_prealta_movil", "ALTER TABLE checadas_moviles ADD COLUMN id_prealta_movil BIGINT NULL AFTER id_sucursal"},
                {"modelo_biometrico", "ALTER TABLE checadas_moviles ADD COLUMN modelo_biometrico VARCHAR(80) NULL"},
                {"fecha_recepcion", "ALTER TABLE checadas_moviles ADD COLUMN fecha_recepcion DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"puntaje_biometrico", "ALTER TABLE checadas_moviles ADD COLUMN puntaje_biometrico DECIMAL(8,6) NULL"},
                {"resultado_biometrico", "ALTER TABLE checadas_moviles ADD COLUMN resultado_biometrico VARCHAR(255) NULL"},
                {"validado_at", "ALTER TABLE checadas_moviles ADD COLUMN validado_at DATETIME NULL"},
                {"validado_usuario", "ALTER TABLE checadas_moviles ADD COLUMN validado_usuario VARCHAR(100) NULL"},
                {"observacion_revision", "ALTER TABLE checadas_moviles ADD COLUMN observacion_revision VARCHAR(255) NULL"},
                {"id_checada", "ALTER TABLE checadas_moviles ADD COLUMN id_checada BIGINT NULL"},
                {"genero_detectado", "ALTER TABLE checadas_moviles ADD COLUMN genero_detectado TINYINT NULL"},
                {"edad_estimada", "ALTER TABLE checadas_moviles ADD COLUMN edad_estimada TINYINT UNSIGNED NULL"},
                {"actualizado_at", "ALTER TABLE checadas_moviles ADD COLUMN actualizado_at DATETIME NULL"}
            },
            .PostAlterAcciones = Sub(cn)
                                    ' id_empleado_real admite NULL (checadas aún sin empleado ligado)
                                    Using cmd As New MySqlCommand(
                                        "ALTER TABLE checadas_moviles MODIFY COLUMN id_empleado_real INT NULL", cn)
                                        ' Issued on every call with no guard, after the Columnas
                                        ' loop has already run. A table built from the current
                                        ' CreateSql already declares the column NULL. An older
                                        ' table whose id_empleado_real was NOT NULL is relaxed, so
                                        ' rows with no linked employee can be stored. An error
                                        ' here is not caught inside the lambda; it leaves
                                        ' AsegurarTabla and stops the rest of the schema pass.
                                        cmd.ExecuteNonQuery()
                                    End Using
                                End Sub
        })

        ' --- Prealtas móviles (foto sincronizada desde tablet) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empleados_moviles_prealtas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleados_moviles_prealtas` (" &
                "`id` BIGINT NOT NULL AUTO_INCREMENT," &
                "`id_cliente` CHAR(32) NOT NULL," &
                "`usuario_supervisor_id` INT NOT NULL," &
                "`nombre` VARCHAR(100) NOT NULL," &
                "`apellido` VARCHAR(100) NULL," &
                "`numero_empleado` VARCHAR(50) NOT NULL," &
                "`id_sucursal` INT NOT NULL," &
                "`latitud` DECIMAL(10,7) NULL," &
                "`longitud` DECIMAL(10,7) NULL," &
                "`precision_metros` DECIMAL(10,2) NULL," &
                "`foto` LONGBLOB NOT NULL," &
                "`observaciones` VARCHAR(500) NULL," &
                "`estado` VARCHAR(30) NOT NULL DEFAULT 'PENDIENTE_ALTA'," &
                "`id_empleado_real` INT NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`revisado_at` DATETIME NULL," &
                "`revisado_usuario` VARCHAR(100) NULL," &
                "`observacion_revision` VARCHAR(255) NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_prealtas_cliente` (`id_cliente`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"id_cliente", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN id_cliente CHAR(32) NULL"},
                {"usuario_supervisor_id", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN usuario_supervisor_id INT NULL"},
                {"latitud", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN latitud DECIMAL(10,7) NULL"},
                {"longitud", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN longitud DECIMAL(10,7) NULL"},
                {"precision_metros", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN precision_metros DECIMAL(10,2) NULL"},
                {"observaciones", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN observaciones VARCHAR(500) NULL"},
                {"id_empleado_real", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN id_empleado_real INT NULL"},
                {"created_at", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"revisado_at", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN revisado_at DATETIME NULL"},
                {"revisado_usuario", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN revisado_usuario VARCHAR(100) NULL"},
                {"observacion_revision", "ALTER TABLE empleados_moviles_prealtas ADD COLUMN observacion_revision VARCHAR(255) NULL"}
            }
        })

        ' --- Bitácora explícita de revisión móvil ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "movil_revision_bitacora",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `movil_revision_bitacora` (" &
                "`id` BIGINT NOT NULL AUTO_INCREMENT," &
                "`entidad_tipo` VARCHAR(30) NOT NULL," &
                "`entidad_id` VARCHAR(64) NOT NULL," &
                "`accion` VARCHAR(60) NOT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`detalle` VARCHAR(500) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_movil_bitacora_entidad` (`entidad_tipo`, `entidad_id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Cola de pendientes biométricos (empleados activos sin muestras suficientes)
        tablas.Add(New DefinicionTabla With {
            .Nombre = "biometria_pendientes",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `biometria_pendientes` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`origen` VARCHAR(50) NOT NULL DEFAULT 'MOVIL'," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uk_empleado` (`id_empleado_real`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"created_at", "ALTER TABLE biometria_pendientes ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE biometria_pendientes ADD COLUMN updated_at DATETIME NULL"}
            },
            .IndicesUnicos = New Dictionary(Of String, String())() From {
                {"uq_biometria_pendiente_empleado", New String() {"id_empleado_real"}}
            }
        })

        ' --- Supervisoría pareada a usuario/sucursal del portal web ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "movil_supervisores",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `movil_supervisores` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`usuario_id` INT NOT NULL," &
                "`id_empleado_real` INT NULL," &
                "`id_sucursal` INT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .IndicesUnicos = New Dictionary(Of String, String())() From {
                {"uq_movil_supervisor_usuario", New String() {"usuario_id"}}
            },
            .PostAlterAcciones = Sub(cn)
                                    ' Al agregar id_sucursal, tomarla de la sucursal del empleado ligado
                                    If Not modEsquemaBD.ExisteColumna(cn, "movil_supervisores", "id_sucursal") Then
                                        ' Uses the same guard-then-add pattern as
                                        ' conceptos_nomina. This entry has no Columnas at all, so
                                        ' id_sucursal is still absent when the lambda checks on a
                                        ' table that predates it, and the back-fill below runs
                                        ' exactly on the pass that creates the column. New tables
                                        ' get id_sucursal from CreateSql and skip the whole block.
                                        modEsquemaBD.AsegurarColumnaSiFalta(cn, "movil_supervisores", "id_sucursal",
                                            "ALTER TABLE movil_supervisores ADD COLUMN id_sucursal INT NULL AFTER id_empleado_real")
                                        ' Copies the branch of the linked employee into each
                                        ' supervisor row that still lacks one. A row whose
                                        ' id_empleado_real is NULL, or points to an id that is not
                                        ' in empleadosreal, drops out of the INNER JOIN and keeps
                                        ' id_sucursal NULL. Example: a supervisor row with
                                        ' id_empleado_real 12, where employee 12 has id_sucursal
                                        ' 3, ends with id_sucursal 3.
                                        Using cmd As New MySqlCommand(
                                            "UPDATE movil_supervisores ms INNER JOIN empleadosreal e ON e.id=ms.id_empleado_real SET ms.id_sucursal=e.id_sucursal WHERE ms.id_sucursal IS NULL", cn)
                                            ' Only reached on the pass that adds the column. The
                                            ' IS NULL filter restricts the update to rows that
                                            ' have no branch, so any branch already set is not
                                            ' overwritten.
                                            cmd.ExecuteNonQuery()
                                        End Using
                                    End If
                                End Sub
        })

        ' --- Sincronización periódica (solo en máquinas con VPS configurado) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "sync_vps_estado",
            .CreateSql = "CREATE TABLE IF NOT EXISTS sync_vps_estado (" &
                "clave VARCHAR(60) NOT NULL PRIMARY KEY," &
                "valor DATETIME NOT NULL," &
                "updated_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' sync_vps_bitacora has no Columnas or indices, so an existing table is left exactly as it
        ' is. It is ensured a second time from empresa_configuracion's post-ALTER step, and that
        ' second pass re-runs CREATE TABLE IF NOT EXISTS, which changes nothing once the table
        ' exists. A new row starts with estado 'EN_PROCESO' and a NULL fecha_fin unless the insert
        ' supplies other values.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "sync_vps_bitacora",
            .CreateSql = "CREATE TABLE IF NOT EXISTS sync_vps_bitacora (" &
                "id INT NOT NULL AUTO_INCREMENT PRIMARY KEY," &
                "operacion VARCHAR(60) NOT NULL," &
                "fecha_inicio DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "fecha_fin DATETIME NULL," &
                "registros INT NOT NULL DEFAULT 0," &
                "estado VARCHAR(20) NOT NULL DEFAULT 'EN_PROCESO'," &
                "detalle TEXT NULL" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Sincronización liviana escritorio→nube (usuarios, altas, checadas, etc.) ---
        ' Marca de agua: rastrea hasta qué ID se subió cada tabla para
        ' que el empujón envíe solo lo nuevo hacia el servidor VPS.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "sync_push_watermark",
            .CreateSql = "CREATE TABLE IF NOT EXISTS sync_push_watermark (" &
                "tabla VARCHAR(60) NOT NULL PRIMARY KEY," &
                "ultimo_id BIGINT NOT NULL DEFAULT 0," &
                "total_enviados BIGINT NOT NULL DEFAULT 0," &
                "ultima_sync DATETIME NULL" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Datos de la empresa para impresiones, reportes, portal ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empresa_configuracion",
            .CreateSql = "CREATE TABLE IF NOT EXISTS empresa_configuracion (" &
                "id TINYINT NOT NULL PRIMARY KEY," &
                "nombre VARCHAR(150) NOT NULL," &
                "direccion VARCHAR(300) NULL," &
                "telefono VARCHAR(30) NULL," &
                "rfc VARCHAR(20) NULL," &
                "logo LONGBLOB NULL," &
                "version_sistema VARCHAR(20) NOT NULL DEFAULT '2.00'," &
                "version_licencia VARCHAR(30) NOT NULL DEFAULT 'ESCRITORIO'," &
                "estado_licencia VARCHAR(20) NOT NULL DEFAULT 'EVALUACION'," &
                "serie_licencia VARCHAR(100) NULL," &
                "licencia_equipo VARCHAR(100) NULL," &
                "licencia_firma TEXT NULL," &
                "limite_empleados INT NOT NULL DEFAULT 0," &
                "permite_movil TINYINT(1) NOT NULL DEFAULT 0," &
                "updated_at DATETIME NULL," &
                "updated_by VARCHAR(100) NULL," &
                "fecha_inicio_licencia DATE NULL," &
                "limite_usuarios INT NOT NULL DEFAULT 0," &
                "respaldo_nube_habilitado TINYINT(1) NOT NULL DEFAULT 0," &
                "respaldo_nube_endpoint VARCHAR(255) NULL," &
                "respaldo_nube_region VARCHAR(50) NULL," &
                "respaldo_nube_bucket VARCHAR(255) NULL," &
                "respaldo_nube_carpeta VARCHAR(255) NULL," &
                "respaldo_nube_access_key VARCHAR(255) NULL," &
                "respaldo_nube_secret_key TEXT NULL," &
                "respaldo_nube_api_url VARCHAR(255) NULL," &
                "respaldo_nube_clave TEXT NULL," &
                "respaldo_nube_ultimo_respaldo DATETIME NULL," &
                "permite_fiscal TINYINT(1) NOT NULL DEFAULT 0," &
                "permite_rh TINYINT(1) NOT NULL DEFAULT 0," &
                "modulo_movil_activo TINYINT(1) NOT NULL DEFAULT 1," &
                "modulo_fiscal_activo TINYINT(1) NOT NULL DEFAULT 1," &
                "modulo_rh_activo TINYINT(1) NOT NULL DEFAULT 1," &
                "licencia_formato TINYINT(2) NOT NULL DEFAULT 1" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"permite_fiscal", "ALTER TABLE empresa_configuracion ADD COLUMN permite_fiscal TINYINT(1) NOT NULL DEFAULT 0"},
                {"permite_rh", "ALTER TABLE empresa_configuracion ADD COLUMN permite_rh TINYINT(1) NOT NULL DEFAULT 0"},
                {"modulo_movil_activo", "ALTER TABLE empresa_configuracion ADD COLUMN modulo_movil_activo TINYINT(1) NOT NULL DEFAULT 1"},
                {"modulo_fiscal_activo", "ALTER TABLE empresa_configuracion ADD COLUMN modulo_fiscal_activo TINYINT(1) NOT NULL DEFAULT 1"},
                {"modulo_rh_activo", "ALTER TABLE empresa_configuracion ADD COLUMN modulo_rh_activo TINYINT(1) NOT NULL DEFAULT 1"},
                {"licencia_formato", "ALTER TABLE empresa_configuracion ADD COLUMN licencia_formato TINYINT(2) NOT NULL DEFAULT 1"},
                {"dias_elegibilidad_prestamo", "ALTER TABLE empresa_configuracion ADD COLUMN dias_elegibilidad_prestamo INT NOT NULL DEFAULT 0"},
                {"respaldo_nube_habilitado", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_habilitado TINYINT(1) NOT NULL DEFAULT 0"},
                {"respaldo_nube_endpoint", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_endpoint VARCHAR(255) NULL"},
                {"respaldo_nube_region", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_region VARCHAR(50) NULL"},
                {"respaldo_nube_bucket", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_bucket VARCHAR(255) NULL"},
                {"respaldo_nube_carpeta", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_carpeta VARCHAR(255) NULL"},
                {"respaldo_nube_access_key", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_access_key VARCHAR(255) NULL"},
                {"respaldo_nube_secret_key", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_secret_key TEXT NULL"},
                {"respaldo_nube_api_url", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_api_url VARCHAR(255) NULL"},
                {"respaldo_nube_clave", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_clave TEXT NULL"},
                {"respaldo_nube_ultimo_respaldo", "ALTER TABLE empresa_configuracion ADD COLUMN respaldo_nube_ultimo_respaldo DATETIME NULL"},
                {"estado_licencia", "ALTER TABLE empresa_configuracion ADD COLUMN estado_licencia VARCHAR(20) NOT NULL DEFAULT 'EVALUACION'"},
                {"version_sistema", "ALTER TABLE empresa_configuracion ADD COLUMN version_sistema VARCHAR(20) NOT NULL DEFAULT '2.00'"},
                {"licencia_equipo", "ALTER TABLE empresa_configuracion ADD COLUMN licencia_equipo VARCHAR(100) NULL"},
                {"licencia_firma", "ALTER TABLE empresa_configuracion ADD COLUMN licencia_firma TEXT NULL"},
                {"fecha_inicio_licencia", "ALTER TABLE empresa_configuracion ADD COLUMN fecha_inicio_licencia DATE NULL"},
                {"limite_usuarios", "ALTER TABLE empresa_configuracion ADD COLUMN limite_usuarios INT NOT NULL DEFAULT 0"},
                {"tema_primario", "ALTER TABLE empresa_configuracion ADD COLUMN tema_primario VARCHAR(7) NULL"},
                {"tema_secundario", "ALTER TABLE empresa_configuracion ADD COLUMN tema_secundario VARCHAR(7) NULL"},
                {"tema_acento", "ALTER TABLE empresa_configuracion ADD COLUMN tema_acento VARCHAR(7) NULL"},
                {"tema_fondo_claro", "ALTER TABLE empresa_configuracion ADD COLUMN tema_fondo_claro VARCHAR(7) NULL"},
                {"tema_texto_principal", "ALTER TABLE empresa_configuracion ADD COLUMN tema_texto_principal VARCHAR(7) NULL"},
                {"tema_borde", "ALTER TABLE empresa_configuracion ADD COLUMN tema_borde VARCHAR(7) NULL"},
                {"tema_fila_alterna", "ALTER TABLE empresa_configuracion ADD COLUMN tema_fila_alterna VARCHAR(7) NULL"},
                {"tema_peligro", "ALTER TABLE empresa_configuracion ADD COLUMN tema_peligro VARCHAR(7) NULL"},
                {"tema_alerta", "ALTER TABLE empresa_configuracion ADD COLUMN tema_alerta VARCHAR(7) NULL"},
                {"tema_fondo_mdi", "ALTER TABLE empresa_configuracion ADD COLUMN tema_fondo_mdi VARCHAR(7) NULL"},
                {"vps_url", "ALTER TABLE empresa_configuracion ADD COLUMN vps_url VARCHAR(255) NULL"},
                {"vps_sync_key", "ALTER TABLE empresa_configuracion ADD COLUMN vps_sync_key VARCHAR(100) NULL"},
                {"fecha_vencimiento_licencia", "ALTER TABLE empresa_configuracion ADD COLUMN fecha_vencimiento_licencia DATE NULL"},
                {"duracion_dias_licencia", "ALTER TABLE empresa_configuracion ADD COLUMN duracion_dias_licencia INT NOT NULL DEFAULT 0"},
                {"updated_at", "ALTER TABLE empresa_configuracion ADD COLUMN updated_at DATETIME NULL"},
                {"updated_by", "ALTER TABLE empresa_configuracion ADD COLUMN updated_by VARCHAR(100) NULL"},
                {"version_estructura_bd", "ALTER TABLE empresa_configuracion ADD COLUMN version_estructura_bd VARCHAR(10) NULL"}
            },
            .PostAlterAcciones = Sub(cn)
                                    ' Asegurar que las tablas de sincronización existan
                                    AsegurarTabla(cn, "sync_vps_estado")
                                    ' Each named call goes through the public AsegurarTabla
                                    ' overload, which rebuilds the whole definition list and looks
                                    ' up the name. If either sync table were removed or renamed in
                                    ' the list, InvalidOperationException would be thrown here.
                                    ' AsegurarTodasLasTablas does not catch it, so the pass would
                                    ' stop before every table listed after empresa_configuracion.
                                    ' Calling the overload from inside a lambda does not re-enter
                                    ' this lambda, because building the list only stores lambdas
                                    ' and never runs them.
                                    AsegurarTabla(cn, "sync_vps_bitacora")
                                    ' Crear el registro único de la empresa si aún no existe.
                                    Using cmd As New MySqlCommand(
                                        "INSERT INTO empresa_configuracion(id,nombre,version_licencia,limite_empleados,permite_movil) " &
                                        "SELECT 1,'Empresa sin configurar','ESCRITORIO',0,0 " &
                                        "WHERE NOT EXISTS (SELECT 1 FROM empresa_configuracion WHERE id=1)",
                                        cn)
                                        ' INSERT ... SELECT with WHERE NOT EXISTS adds the single
                                        ' row id=1 only when that row is missing, so repeated
                                        ' starts leave an existing company row untouched. nombre
                                        ' has to be given because it is NOT NULL with no default.
                                        ' version_licencia, limite_empleados and permite_movil are
                                        ' set explicitly, and every other column takes its
                                        ' declared default, for example estado_licencia
                                        ' 'EVALUACION'. It runs after the Columnas loop, so every
                                        ' added column already exists and receives its default
                                        ' too.
                                        cmd.ExecuteNonQuery()
                                    End Using
                                    ' Ampliar licencia_formato a TINYINT(2), conservando los datos existentes.
                                    Using ampliar As New MySqlCommand(
                                        "ALTER TABLE empresa_configuracion MODIFY COLUMN licencia_formato TINYINT(2) NOT NULL DEFAULT 1", cn)
                                        ' Runs on every call, unguarded. The Columnas loop ran
                                        ' first, so licencia_formato exists here on both new and
                                        ' older tables and the MODIFY always has a column to act
                                        ' on. NOT NULL DEFAULT 1 is restated so that the
                                        ' definition after the MODIFY matches the one in
                                        ' CreateSql.
                                        ampliar.ExecuteNonQuery()
                                    End Using
                                End Sub
        })

        ' --- Catálogo de temas visuales ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "temas_visuales",
            .CreateSql = "CREATE TABLE IF NOT EXISTS temas_visuales (" &
                "id INT AUTO_INCREMENT PRIMARY KEY," &
                "nombre VARCHAR(80) NOT NULL," &
                "primario VARCHAR(7) NOT NULL DEFAULT '#172A4A'," &
                "secundario VARCHAR(7) NOT NULL DEFAULT '#2C7BE5'," &
                "acento VARCHAR(7) NOT NULL DEFAULT '#00B98C'," &
                "fondo_claro VARCHAR(7) NOT NULL DEFAULT '#EEF4FB'," &
                "texto_principal VARCHAR(7) NOT NULL DEFAULT '#1F2937'," &
                "borde VARCHAR(7) NOT NULL DEFAULT '#CBD5E1'," &
                "fila_alterna VARCHAR(7) NOT NULL DEFAULT '#F1F5FE'," &
                "peligro VARCHAR(7) NOT NULL DEFAULT '#B91C1C'," &
                "alerta VARCHAR(7) NOT NULL DEFAULT '#D97706'," &
                "fondo_mdi VARCHAR(7) NOT NULL DEFAULT '#DCE6F1'" &
                ") DEFAULT CHARSET=utf8mb4"
        })

        ' --- Formularios (con categoria y tipo_acceso para menu y web) ---
        ' tipo_acceso: 'ESCRITORIO' = solo app escritorio, 'WEB' = solo portal web, 'AMBOS' = ambos
        tablas.Add(New DefinicionTabla With {
            .Nombre = "formularios",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `formularios` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre_formulario` VARCHAR(100) NOT NULL," &
                "`descripcion` VARCHAR(200) DEFAULT ''," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "`categoria` VARCHAR(50) DEFAULT ''," &
                "`tipo_acceso` VARCHAR(20) NOT NULL DEFAULT 'ESCRITORIO'," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uk_nombre` (`nombre_formulario`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"categoria", "ALTER TABLE formularios ADD COLUMN categoria VARCHAR(50) DEFAULT ''"},
                {"tipo_acceso", "ALTER TABLE `formularios` ADD COLUMN `tipo_acceso` VARCHAR(20) NOT NULL DEFAULT 'ESCRITORIO'"}
            },
            .PostAlterAcciones = Sub(cn)
                                    ' Desactivar formularios obsoletos del portal web y activar los de reportes/checadores
                                    Dim desactivar() As String = {
                                        "UPDATE formularios SET activo=0 WHERE nombre_formulario='rolesMoviles'",
                                        "UPDATE formularios SET activo=0 WHERE nombre_formulario='reportesWeb'",
                                        "UPDATE formularios SET activo=1, categoria='Reportes', descripcion='Asistencia por empleado' WHERE nombre_formulario='reportesAsistencia'",
                                        "UPDATE formularios SET activo=1, categoria='Reportes', descripcion='Asistencia por sucursal' WHERE nombre_formulario='reportesSucursal'",
                                        "UPDATE formularios SET activo=1, categoria='Reportes', descripcion='Checadas detalladas' WHERE nombre_formulario='reportesChecadas'",
                                        "UPDATE formularios SET activo=1, categoria='Checadores', descripcion='Portal de checadores' WHERE nombre_formulario='checadoresWeb'"
                                    }
                                    ' All six statements run on every schema pass, not just once.
                                    ' Two set activo=0 by form name, and four set activo=1
                                    ' together with categoria and descripcion. A name with no
                                    ' matching row updates nothing and raises no error. As a
                                    ' result, re-enabling rolesMoviles or reportesWeb, or editing
                                    ' the category or description of the other four forms, is
                                    ' undone on the next start.
                                    For Each sql As String In desactivar
                                        ' Each statement gets its own command on the caller's
                                        ' connection, with no transaction around them. If one
                                        ' statement fails, the earlier ones stay applied and the
                                        ' exception leaves the lambda, which ends the loop.
                                        Using cmd As New MySqlCommand(sql, cn)
                                            ' The affected-row count is discarded, so zero matched
                                            ' rows is treated the same as a successful update.
                                            cmd.ExecuteNonQuery()
                                        End Using
                                    Next
                                End Sub
        })

        ' --- Frames de paginas (header/sidebar) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "frames",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `frames` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(100) NOT NULL," &
                "`descripcion` VARCHAR(200) DEFAULT ''," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Periodos de pago (semanal, quincenal, etc.) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "periodos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `periodos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`descripcion` VARCHAR(50) NOT NULL," &
                "`dias` INT NOT NULL DEFAULT 1," &
                "`estatus` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Días festivos ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "dias_festivos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `dias_festivos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`fecha` DATE NOT NULL," &
                "`descripcion` VARCHAR(100) DEFAULT ''," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uk_fecha` (`fecha`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Tipos de empleado checada ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "tipos_empleado_checada",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `tipos_empleado_checada` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`clave` VARCHAR(20) NOT NULL," &
                "`descripcion` VARCHAR(100) DEFAULT ''," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Tipos de contrato ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "tipos_contrato_empleado",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `tipos_contrato_empleado` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`descripcion` VARCHAR(100) NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Variables de sistema (motor de condiciones) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "variables_nomina",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `variables_nomina` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(100) NOT NULL," &
                "`descripcion` VARCHAR(200) DEFAULT ''," &
                "`tipo_dato` VARCHAR(20) DEFAULT 'NUMERO'," &
                "`origen` VARCHAR(30) DEFAULT 'SISTEMA'," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uk_nombre` (`nombre`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"activo", "ALTER TABLE variables_nomina ADD COLUMN activo TINYINT(1) DEFAULT 1"}
            }
        })

        ' --- Reglas de nómina (motor de condiciones) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "reglas_nomina",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `reglas_nomina` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(100) NOT NULL," &
                "`descripcion` VARCHAR(200) DEFAULT ''," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Catálogo de comunidades ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "comunidad",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `comunidad` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`descripcion` VARCHAR(100) NOT NULL DEFAULT ''," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Usuarios ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "usuarios",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `usuarios` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(100) NOT NULL DEFAULT ''," &
                "`paterno` VARCHAR(100) DEFAULT ''," &
                "`materno` VARCHAR(100) DEFAULT ''," &
                "`usuario` VARCHAR(50) NOT NULL," &
                "`password_hash` VARCHAR(64) NOT NULL DEFAULT ''," &
                "`pass2` VARCHAR(100) DEFAULT ''," &
                "`sucursal_id` INT DEFAULT 0," &
                "`acceso_todas_sucursales` TINYINT(1) DEFAULT 1," &
                "`status` TINYINT(1) DEFAULT 1," &
                "`actualizado_en` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uk_usuario` (`usuario`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"actualizado_en", "ALTER TABLE `usuarios` ADD COLUMN `actualizado_en` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP"}
            }
        })

        ' --- Multi-sucursal por usuario ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "usuario_sucursales",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `usuario_sucursales` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`usuario_id` INT NOT NULL," &
                "`sucursal_id` INT NOT NULL," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Permisos por formulario y usuario ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "permisos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `permisos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`formulario_id` INT NOT NULL," &
                "`usuario_id` INT NOT NULL," &
                "`puede_abrir` TINYINT(1) DEFAULT 0," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_permiso_usuario_form` (`usuario_id`,`formulario_id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Log de inicio de sesión por usuario/IP/dispositivo ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "log_login",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `log_login` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`usuario_nombre` VARCHAR(100) DEFAULT ''," &
                "`ip_origen` VARCHAR(50) DEFAULT ''," &
                "`dispositivo` VARCHAR(200) DEFAULT ''," &
                "`exito` TINYINT(1) DEFAULT 0," &
                "`motivo_fallo` VARCHAR(200) DEFAULT ''," &
                "`version_app` VARCHAR(20) DEFAULT ''," &
                "`version_bd` VARCHAR(10) DEFAULT ''," &
                "`esquema_bd` INT NULL," &
                "`esquema_requerido` INT NULL," &
                "`fecha` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"version_app", "ALTER TABLE log_login ADD COLUMN version_app VARCHAR(20) DEFAULT ''"},
                {"version_bd", "ALTER TABLE log_login ADD COLUMN version_bd VARCHAR(10) DEFAULT ''"},
                {"esquema_bd", "ALTER TABLE log_login ADD COLUMN esquema_bd INT NULL"},
                {"esquema_requerido", "ALTER TABLE log_login ADD COLUMN esquema_requerido INT NULL"}
            }
        })

        ' --- Bitácora de descargas biométricas ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "bitacora_descargas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `bitacora_descargas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_reloj` INT DEFAULT NULL," &
                "`fecha_inicio` DATETIME DEFAULT NULL," &
                "`fecha_fin` DATETIME DEFAULT NULL," &
                "`registros_leidos` INT DEFAULT 0," &
                "`registros_nuevos` INT DEFAULT 0," &
                "`resultado` VARCHAR(10) DEFAULT 'OK'," &
                "`mensaje` VARCHAR(500) DEFAULT ''," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Puestos de empleado ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "puestos_empleado",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `puestos_empleado` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`descripcion` VARCHAR(100) NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Empleados reales (maestro de empleados del sistema) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empleadosreal",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleadosreal` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(100) NOT NULL DEFAULT ''," &
                "`apellido` VARCHAR(100) DEFAULT ''," &
                "`numero_empleado` VARCHAR(20) DEFAULT ''," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "`checa` TINYINT(1) DEFAULT 1," &
                "`checa_movil` TINYINT(1) DEFAULT 0," &
                "`id_tipo_empleado_checada` INT DEFAULT NULL," &
                "`foto` LONGBLOB," &
                "`sueldo` DECIMAL(12,2) DEFAULT 0," &
                "`tipo_pago` VARCHAR(20) DEFAULT 'SEMANAL'," &
                "`id_periodo` INT DEFAULT NULL," &
                "`id_sucursal` INT DEFAULT NULL," &
                "`id_puesto` INT DEFAULT NULL," &
                "`puesto` VARCHAR(100) DEFAULT ''," &
                "`hora_entrada` TIME DEFAULT '07:30:00'," &
                "`hora_salida` TIME DEFAULT '17:00:00'," &
                "`tolerancia_min` INT DEFAULT 10," &
                "`dia_descanso` TINYINT DEFAULT 0," &
                "`fecha_alta` DATETIME DEFAULT CURRENT_TIMESTAMP," &
                "`fecha_baja` DATETIME DEFAULT NULL," &
                "`checa_en_varios_checadores` TINYINT(1) DEFAULT 0," &
                "`CURP` VARCHAR(20) DEFAULT ''," &
                "`RFC` VARCHAR(15) DEFAULT ''," &
                "`NSS` VARCHAR(15) DEFAULT ''," &
                "`id_jefe` INT DEFAULT NULL," &
                "`calcula_horas_extras` TINYINT(1) NOT NULL DEFAULT 0," &
                "`calcula_turnos_incompletos` TINYINT(1) NOT NULL DEFAULT 0," &
                "`solo_dias_trabajados` TINYINT(1) NOT NULL DEFAULT 0," &
                "`dias_trabajados_periodo` INT NOT NULL DEFAULT 6," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"banco", "ALTER TABLE `empleadosreal` ADD COLUMN `banco` VARCHAR(50) DEFAULT NULL"},
                {"cuenta_bancaria", "ALTER TABLE `empleadosreal` ADD COLUMN `cuenta_bancaria` VARCHAR(30) DEFAULT NULL"},
                {"tipo_contrato", "ALTER TABLE `empleadosreal` ADD COLUMN `tipo_contrato` VARCHAR(50) DEFAULT NULL"},
                {"telefono", "ALTER TABLE `empleadosreal` ADD COLUMN `telefono` VARCHAR(20) DEFAULT NULL"},
                {"telefono_emergencia", "ALTER TABLE `empleadosreal` ADD COLUMN `telefono_emergencia` VARCHAR(20) DEFAULT NULL"},
                {"direccion", "ALTER TABLE `empleadosreal` ADD COLUMN `direccion` VARCHAR(255) DEFAULT NULL"},
                {"email", "ALTER TABLE `empleadosreal` ADD COLUMN `email` VARCHAR(100) DEFAULT NULL"},
                {"fecha_ingreso", "ALTER TABLE empleadosreal ADD COLUMN fecha_ingreso DATE NULL"},
                {"fecha_salida_laboral", "ALTER TABLE empleadosreal ADD COLUMN fecha_salida_laboral DATE NULL"},
                {"fecha_reingreso", "ALTER TABLE empleadosreal ADD COLUMN fecha_reingreso DATE NULL"},
                {"fecha_nacimiento", "ALTER TABLE empleadosreal ADD COLUMN fecha_nacimiento DATE NULL"},
                {"nss", "ALTER TABLE empleadosreal ADD COLUMN nss VARCHAR(20) NULL"},
                {"beneficiario_seguro", "ALTER TABLE empleadosreal ADD COLUMN beneficiario_seguro VARCHAR(200) NULL"},
                {"datos_familiares", "ALTER TABLE empleadosreal ADD COLUMN datos_familiares TEXT NULL"},
                {"solo_dias_trabajados", "ALTER TABLE empleadosreal ADD COLUMN solo_dias_trabajados TINYINT(1) NOT NULL DEFAULT 0"},
                {"dias_trabajados_periodo", "ALTER TABLE empleadosreal ADD COLUMN dias_trabajados_periodo INT NOT NULL DEFAULT 6"},
                {"genero", "ALTER TABLE empleadosreal ADD COLUMN genero CHAR(1) NULL"}
            }
        })

        ' --- Sucursales ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "sucursales",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `sucursales` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(150) NOT NULL," &
                "`domicilio` VARCHAR(300) DEFAULT ''," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "`hora_entrada` TIME DEFAULT '07:30:00'," &
                "`hora_salida` TIME DEFAULT '17:00:00'," &
                "`tiempo_retardo` INT DEFAULT 10," &
                "`retardo2` INT DEFAULT 30," &
                "`apertura_tolerancia_min` INT DEFAULT 15," &
                "`entrada_valida_min` INT NOT NULL DEFAULT 30," &
                "`abre_domingo` TINYINT(1) DEFAULT 0," &
                "`modo_redondeo_nomina` VARCHAR(20) DEFAULT 'TRUNCAR'," &
                "`decimales_nomina` INT DEFAULT 2," &
                "`dia_inicio_semana` TINYINT DEFAULT 1," &
                "`orden_importancia` INT DEFAULT NULL," &
                "`modo_dias_nomina` VARCHAR(20) NOT NULL DEFAULT 'DIAS_TRABAJADOS'," &
                "`dias_minimos_asistidos_pct` INT NOT NULL DEFAULT 75," &
                "`valida_salida` TINYINT(1) NOT NULL DEFAULT 0," &
                "`salida_tolerancia_min` INT NOT NULL DEFAULT 10," &
                "`valida_comida` TINYINT(1) NOT NULL DEFAULT 0," &
                "`comida_minutos` INT NOT NULL DEFAULT 30," &
                "`comida_tolerancia_min` INT NOT NULL DEFAULT 5," &
                "`dia_descanso` INT NOT NULL DEFAULT 0," &
                "`dias_trabajados_periodo` INT NOT NULL DEFAULT 6," &
                "`festivo_pago_doble` TINYINT(1) NOT NULL DEFAULT 0," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"modo_dias_nomina", "ALTER TABLE sucursales ADD COLUMN modo_dias_nomina VARCHAR(20) NOT NULL DEFAULT 'DIAS_TRABAJADOS'"},
                {"dias_minimos_asistidos_pct", "ALTER TABLE sucursales ADD COLUMN dias_minimos_asistidos_pct INT NOT NULL DEFAULT 75"},
                {"dia_inicio_semana", "ALTER TABLE sucursales ADD COLUMN dia_inicio_semana TINYINT DEFAULT 1"},
                {"id_periodo_default", "ALTER TABLE sucursales ADD COLUMN id_periodo_default INT NOT NULL DEFAULT 2"},
                {"orden_importancia", "ALTER TABLE sucursales ADD COLUMN orden_importancia INT DEFAULT NULL"},
                {"entrada_valida_min", "ALTER TABLE sucursales ADD COLUMN entrada_valida_min INT NOT NULL DEFAULT 30"},
                {"valida_salida", "ALTER TABLE sucursales ADD COLUMN valida_salida TINYINT(1) NOT NULL DEFAULT 0"},
                {"salida_tolerancia_min", "ALTER TABLE sucursales ADD COLUMN salida_tolerancia_min INT NOT NULL DEFAULT 10"},
                {"valida_comida", "ALTER TABLE sucursales ADD COLUMN valida_comida TINYINT(1) NOT NULL DEFAULT 0"},
                {"comida_minutos", "ALTER TABLE sucursales ADD COLUMN comida_minutos INT NOT NULL DEFAULT 30"},
                {"comida_tolerancia_min", "ALTER TABLE sucursales ADD COLUMN comida_tolerancia_min INT NOT NULL DEFAULT 5"},
                {"dia_descanso", "ALTER TABLE sucursales ADD COLUMN dia_descanso INT NOT NULL DEFAULT 0"},
                {"dias_trabajados_periodo", "ALTER TABLE sucursales ADD COLUMN dias_trabajados_periodo INT NOT NULL DEFAULT 6"},
                {"festivo_pago_doble", "ALTER TABLE sucursales ADD COLUMN festivo_pago_doble TINYINT(1) NOT NULL DEFAULT 0"}
            }
        })

        ' --- Catalogos fiscales SAT para el timbrado de nomina CFDI 4.0 ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_catalogos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_catalogos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`catalogo` VARCHAR(40) NOT NULL," &
                "`codigo` VARCHAR(10) NOT NULL," &
                "`descripcion` VARCHAR(255) NOT NULL," &
                "`origen` VARCHAR(10) NOT NULL DEFAULT 'SEMILLA'," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`actualizado_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_nomina_fiscal_catalogo_codigo` (`catalogo`, `codigo`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"origen", "ALTER TABLE nomina_fiscal_catalogos ADD COLUMN origen VARCHAR(10) NOT NULL DEFAULT 'SEMILLA'"}
            }
        })
        ' --- Datos fiscales de la nomina por emisor (varios RFC registrados ante el IMSS) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_config",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_config` (" &
                "`id` INT NOT NULL AUTO_INCREMENT PRIMARY KEY," &
                "`es_default` TINYINT(1) NOT NULL DEFAULT 0," &
                "`rfc_emisor` VARCHAR(13) NULL," &
                "`nombre_emisor` VARCHAR(255) NULL," &
                "`regimen_fiscal_emisor` VARCHAR(3) NULL," &
                "`codigo_postal_expedicion` VARCHAR(5) NULL," &
                "`registro_patronal` VARCHAR(20) NULL," &
                "`serie` VARCHAR(10) NULL," &
                "`forma_pago` VARCHAR(3) NOT NULL DEFAULT '03'," &
                "`facturama_usuario` VARCHAR(150) NULL," &
                "`facturama_password` VARCHAR(500) NULL," &
                "`facturama_sandbox` TINYINT(1) NOT NULL DEFAULT 1," &
                "`csd_cargado_fecha` DATETIME NULL," &
                "`curp_emisor` VARCHAR(18) NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 0," &
                "`updated_at` DATETIME NULL," &
                "`updated_by` VARCHAR(100) NULL," &
                "UNIQUE KEY `uq_nomina_fiscal_config_rfc` (`rfc_emisor`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"csd_cargado_fecha", "ALTER TABLE nomina_fiscal_config ADD COLUMN csd_cargado_fecha DATETIME NULL"},
                {"curp_emisor", "ALTER TABLE nomina_fiscal_config ADD COLUMN curp_emisor VARCHAR(18) NULL"},
                {"es_default", "ALTER TABLE nomina_fiscal_config ADD COLUMN es_default TINYINT(1) NOT NULL DEFAULT 0"}
            }
        })
        ' id_sucursal is the primary key, so each branch maps to at most one emisor row in
        ' nomina_fiscal_config, while several branches may share one id_config. The
        ' idx_emisor_sucursal_config key serves lookups by config. With no Columnas or extra
        ' indices, an existing table is only checked for existence.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_emisor_sucursal",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_emisor_sucursal` (" &
                "`id_sucursal` INT NOT NULL PRIMARY KEY," &
                "`id_config` INT NOT NULL," &
                "`updated_at` DATETIME NULL," &
                "KEY `idx_emisor_sucursal_config` (`id_config`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Datos fiscales de la nomina de cada empleado ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_empleados",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_empleados` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`regimen_fiscal_receptor` VARCHAR(3) NOT NULL DEFAULT '605'," &
                "`regime_type` VARCHAR(3) NOT NULL DEFAULT '02'," &
                "`tipo_jornada` VARCHAR(3) NOT NULL DEFAULT '01'," &
                "`riesgo_puesto` VARCHAR(3) NOT NULL DEFAULT '1'," &
                "`entidad_federativa` VARCHAR(4) NULL," &
                "`codigo_postal` VARCHAR(5) NULL," &
                "`contrato_tipo_sat` VARCHAR(3) NOT NULL DEFAULT '01'," &
                "`unionizado` TINYINT(1) NOT NULL DEFAULT 0," &
                "`cfdi_use` VARCHAR(6) NOT NULL DEFAULT 'CN01'," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_nomina_fiscal_empleado` (`id_empleado_real`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Mapeo de conceptos internos del sistema contra los codigos del SAT ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_conceptos_mapeo",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_conceptos_mapeo` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_concepto_nomina` INT NULL," &
                "`origen_especial` VARCHAR(50) NULL," &
                "`concepto_especial` VARCHAR(100) NULL," &
                "`nombre_referencia` VARCHAR(150) NOT NULL," &
                "`tratamiento` VARCHAR(30) NOT NULL DEFAULT 'NO_TIMBRAR'," &
                "`catalogo_sat` VARCHAR(20) NULL," &
                "`codigo_sat` VARCHAR(10) NULL," &
                "`descripcion_sat` VARCHAR(150) NULL," &
                "`otorgado_forma_general` TINYINT(1) NOT NULL DEFAULT 1," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_mapeo_concepto` (`id_concepto_nomina`)," &
                "UNIQUE KEY `uq_mapeo_especial` (`origen_especial`, `concepto_especial`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"otorgado_forma_general", "ALTER TABLE nomina_fiscal_conceptos_mapeo ADD COLUMN otorgado_forma_general TINYINT(1) NOT NULL DEFAULT 1"}
            }
        })
        ' --- Tablas de ISR vigentes ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_isr_tablas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_isr_tablas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`periodicidad` VARCHAR(20) NOT NULL," &
                "`vigente_desde` DATE NOT NULL," &
                "`limite_inferior` DECIMAL(14,2) NOT NULL," &
                "`limite_superior` DECIMAL(14,2) NOT NULL," &
                "`cuota_fija` DECIMAL(14,2) NOT NULL," &
                "`porcentaje_excedente` DECIMAL(6,3) NOT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)," &
                "KEY `idx_isr_periodicidad_vigencia` (`periodicidad`, `vigente_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Catalogo de reglas de exencion fiscal ISR ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_exenciones",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_exenciones` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`clave_sat` VARCHAR(3) NOT NULL," &
                "`descripcion` VARCHAR(255) NOT NULL," &
                "`tipo_regla` VARCHAR(24) NOT NULL," &
                "`porcentaje_exento` DECIMAL(6,3) NULL," &
                "`veces_uma_diaria` DECIMAL(10,4) NULL," &
                "`periodo_tope` VARCHAR(16) NULL," &
                "`requiere_forma_general` TINYINT(1) NOT NULL DEFAULT 0," &
                "`fundamento` VARCHAR(255) NOT NULL," &
                "`nota` TEXT NULL," &
                "`vigente_desde` DATE NOT NULL," &
                "`vigente_hasta` DATE NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_exencion_clave_vigencia` (`clave_sat`, `vigente_desde`)," &
                "KEY `idx_exencion_clave_vigencia` (`clave_sat`, `vigente_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Consumo de la exencion fiscal por empleado/ejercicio y clave SAT ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_exencion_consumo",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_exencion_consumo` (" &
                "`id` BIGINT NOT NULL AUTO_INCREMENT," &
                "`id_timbre` BIGINT NOT NULL," &
                "`id_empleado_real` INT NOT NULL," &
                "`ejercicio` SMALLINT NOT NULL," &
                "`clave_sat` VARCHAR(3) NOT NULL," &
                "`monto_exento` DECIMAL(14,2) NOT NULL," &
                "`fecha_pago` DATE NOT NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_consumo_timbre_clave` (`id_timbre`, `clave_sat`)," &
                "KEY `idx_consumo_empleado_ejercicio` (`id_empleado_real`, `ejercicio`, `clave_sat`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Tasas IMSS (cuotas obrero-patronales) vigentes ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_imss_tasas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_imss_tasas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`concepto` VARCHAR(60) NOT NULL," &
                "`descripcion` VARCHAR(150) NOT NULL," &
                "`base_calculo` VARCHAR(30) NOT NULL," &
                "`porcentaje` DECIMAL(6,3) NOT NULL," &
                "`articulo_fundamento` VARCHAR(150) NOT NULL," &
                "`vigente_desde` DATE NOT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_imss_concepto_vigencia` (`concepto`, `vigente_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Configuracion del subsidio al empleo, manejada como parametro ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_subsidio_config",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_subsidio_config` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`vigente_desde` DATE NOT NULL," &
                "`vigente_hasta` DATE NULL," &
                "`porcentaje_uma_mensual` DECIMAL(6,3) NOT NULL," &
                "`limite_ingreso_mensual` DECIMAL(14,2) NOT NULL," &
                "`nota` VARCHAR(255) NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)," &
                "KEY `idx_subsidio_vigencia` (`vigente_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- UMA vigente, manejada como parametro del sistema ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_uma_valores",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_uma_valores` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`vigente_desde` DATE NOT NULL," &
                "`valor_diario` DECIMAL(10,2) NOT NULL," &
                "`valor_mensual` DECIMAL(10,2) NOT NULL," &
                "`valor_anual` DECIMAL(12,2) NOT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_uma_vigencia` (`vigente_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Salario minimo (SMG) vigente, para el limite ISR de indemnizaciones. ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_salario_minimo",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_salario_minimo` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`vigente_desde` DATE NOT NULL," &
                "`valor_diario` DECIMAL(10,2) NOT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_smg_vigencia` (`vigente_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Timbre CFDI 4.0 de nomina emitido ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_timbres",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_timbres` (" &
                "`id` BIGINT NOT NULL AUTO_INCREMENT," &
                "`id_prenomina` INT NOT NULL," &
                "`id_empleado_real` INT NOT NULL," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'PENDIENTE'," &
                "`facturama_id` VARCHAR(50) NULL," &
                "`uuid` VARCHAR(50) NULL," &
                "`serie` VARCHAR(10) NULL," &
                "`folio` VARCHAR(20) NULL," &
                "`fecha_timbrado` DATETIME NULL," &
                "`total_percepciones` DECIMAL(12,2) NULL," &
                "`total_deducciones` DECIMAL(12,2) NULL," &
                "`xml` LONGTEXT NULL," &
                "`pdf` LONGBLOB NULL," &
                "`request_json` LONGTEXT NULL," &
                "`error_detalle` TEXT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "KEY `idx_timbres_prenomina_empleado` (`id_prenomina`, `id_empleado_real`)," &
                "KEY `idx_timbres_folio` (`folio`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"pdf", "ALTER TABLE nomina_fiscal_timbres ADD COLUMN pdf LONGBLOB NULL"}
            }
        })
        ' --- Historico de aumentos del Salario Base de Cotizacion ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_sbc_historico",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_sbc_historico` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`sbc` DECIMAL(10,2) NOT NULL," &
                "`vigente_desde` DATE NOT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "KEY `idx_sbc_empleado_vigencia` (`id_empleado_real`, `vigente_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Jefes: vinculación de empleado-jefe a sucursal ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "jefes",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `jefes` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado` INT NOT NULL," &
                "`id_sucursal` INT NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "`fecha_alta` DATETIME DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"fecha_alta", "ALTER TABLE jefes ADD COLUMN fecha_alta DATETIME DEFAULT CURRENT_TIMESTAMP"}}
        })

        ' --- Empleados reales conceptos nomina (conceptos asignados a un empleado) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empleadosreal_conceptos_nomina",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleadosreal_conceptos_nomina` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_concepto_nomina` INT NOT NULL," &
                "`valor_override` DECIMAL(12,2) DEFAULT NULL," &
                "`fecha_inicio` DATE DEFAULT NULL," &
                "`fecha_fin` DATE DEFAULT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Relojes checadores ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "relojes",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `relojes` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(100) NOT NULL DEFAULT ''," &
                "`ip` VARCHAR(50) NOT NULL DEFAULT ''," &
                "`puerto` INT DEFAULT 4370," &
                "`serial` VARCHAR(50) DEFAULT ''," &
                "`id_sucursal` INT DEFAULT NULL," &
                "`machine_number` INT DEFAULT 1," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "`ultima_descarga` DATETIME DEFAULT NULL," &
                "`ultima_sync` DATETIME DEFAULT NULL," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"usa_adms", "ALTER TABLE relojes ADD COLUMN usa_adms TINYINT(1) NOT NULL DEFAULT 0"},
                {"tipo_checador", "ALTER TABLE relojes ADD COLUMN tipo_checador VARCHAR(20) NOT NULL DEFAULT 'RED'"}
            }
        })

        ' --- Empleados del checador (sync desde relojes) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empleadosch",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleadosch` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`numero_checada` INT NOT NULL DEFAULT 0," &
                "`nombre` VARCHAR(150) DEFAULT ''," &
                "`id_sucursal` INT DEFAULT NULL," &
                "`id_reloj_origen` INT DEFAULT NULL," &
                "`id_empleado_real` INT DEFAULT NULL," &
                "`existe_en_varios_checadores` TINYINT(1) DEFAULT 0," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "`fecha_sync` DATETIME DEFAULT NULL," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Relacion empleados con relojes ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empleados_relojes",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleados_relojes` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado` INT DEFAULT NULL," &
                "`id_reloj` INT DEFAULT NULL," &
                "`existe_en_reloj` TINYINT(1) DEFAULT 0," &
                "`activo_en_reloj` TINYINT(1) DEFAULT 0," &
                "`id_empleado_checador` VARCHAR(20) DEFAULT ''," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Checadas (registros de asistencia al reloj) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "checadas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `checadas` (" &
                "`id` BIGINT NOT NULL AUTO_INCREMENT," &
                "`numero_checada` INT DEFAULT 0," &
                "`id_empleado` INT DEFAULT NULL," &
                "`fecha_hora` DATETIME NOT NULL," &
                "`tipo_marca` INT DEFAULT 0," &
                "`id_reloj` INT DEFAULT NULL," &
                "`id_sucursal_reloj` INT DEFAULT NULL," &
                "`es_excepcion` TINYINT(1) DEFAULT 0," &
                "`fecha_descarga` DATETIME DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"origen_registro", "ALTER TABLE checadas ADD COLUMN origen_registro VARCHAR(10) NOT NULL DEFAULT 'RELOJ'"},
                {"id_cliente_movil", "ALTER TABLE checadas ADD COLUMN id_cliente_movil CHAR(32) NULL"},
                {"foto_evidencia_movil", "ALTER TABLE checadas ADD COLUMN foto_evidencia_movil LONGBLOB NULL"}
            },
            .Indices = New Dictionary(Of String, String) From {
                {"uq_checadas_id_cliente_movil", "ALTER TABLE checadas ADD UNIQUE INDEX uq_checadas_id_cliente_movil (id_cliente_movil)"}
            }
        })

        ' --- Apertura diaria de sucursales (un empleado abre por día) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "sucursales_aperturas_diarias",
            .CreateSql = "CREATE TABLE IF NOT EXISTS sucursales_aperturas_diarias " &
               "(id INT NOT NULL AUTO_INCREMENT PRIMARY KEY, " &
               "id_sucursal INT NOT NULL, " &
               "fecha DATE NOT NULL, " &
               "hora_apertura TIME NULL, " &
               "id_empleado_real INT NULL, " &
               "updated_at DATETIME NULL)",
            .Columnas = New Dictionary(Of String, String) From {
                {"updated_at", "ALTER TABLE sucursales_aperturas_diarias ADD COLUMN updated_at DATETIME NULL"}
            }
        })

        ' --- Encargados de apertura por sucursal (pool de candidatos) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "sucursales_encargados_apertura",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `sucursales_encargados_apertura` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_sucursal` INT NOT NULL," &
                "`id_empleado_real` INT NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Prestamos de empleados ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "prestamos_empleados",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `prestamos_empleados` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_periodo` INT DEFAULT NULL," &
                "`fecha_prestamo` DATE NOT NULL," &
                "`monto_total` DECIMAL(12,2) DEFAULT 0," &
                "`monto_descuento` DECIMAL(12,2) DEFAULT 0," &
                "`saldo_pendiente` DECIMAL(12,2) DEFAULT 0," &
                "`periodicidad` VARCHAR(20) DEFAULT ''," &
                "`estado` VARCHAR(20) DEFAULT 'ACTIVO'," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"observaciones", "ALTER TABLE prestamos_empleados ADD COLUMN observaciones VARCHAR(255) NULL"}
            }
        })

        ' --- Movil supervisor empleados ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "movil_supervisor_empleados",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `movil_supervisor_empleados` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`usuario_supervisor_id` INT NOT NULL," &
                "`id_empleado_real` INT NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .IndicesUnicos = New Dictionary(Of String, String())() From {
                {"uq_supervisor_empleado", New String() {"usuario_supervisor_id", "id_empleado_real"}}
            }
        })

        ' --- Fotos de prealta móvil ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empleados_moviles_prealtas_fotos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleados_moviles_prealtas_fotos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_prealta` INT NOT NULL," &
                "`orden` INT DEFAULT 1," &
                "`foto` LONGBLOB," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Embedding biométrico facial de empleados ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empleados_biometria",
            .CreateSql = "CREATE TABLE IF NOT EXISTS empleados_biometria (" &
                "id INT NOT NULL AUTO_INCREMENT PRIMARY KEY," &
                "id_empleado_real INT NOT NULL," &
                "embedding LONGTEXT NOT NULL," &
                "modelo VARCHAR(80) NOT NULL," &
                "activo TINYINT(1) NOT NULL DEFAULT 1," &
                "created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "updated_at DATETIME NULL," &
                "UNIQUE KEY uq_empleados_biometria_empleado(id_empleado_real)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"created_at", "ALTER TABLE empleados_biometria ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE empleados_biometria ADD COLUMN updated_at DATETIME NULL"}
            },
            .IndicesUnicos = New Dictionary(Of String, String())() From {
                {"uq_empleados_biometria_empleado", New String() {"id_empleado_real"}}
            }
        })

        ' --- Muestras biométricas faciales por empleado (varias capturas por alta) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empleados_biometria_muestras",
            .CreateSql = "CREATE TABLE IF NOT EXISTS empleados_biometria_muestras (" &
                "id BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY," &
                "id_empleado_real INT NOT NULL," &
                "id_prealta BIGINT NOT NULL," &
                "orden INT NOT NULL," &
                "embedding LONGTEXT NOT NULL," &
                "modelo VARCHAR(80) NOT NULL," &
                "origen VARCHAR(50) NOT NULL," &
                "activo TINYINT(1) NOT NULL DEFAULT 1," &
                "created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "updated_at DATETIME NULL," &
                "UNIQUE KEY uq_biometria_muestra_prealta(id_empleado_real,id_prealta,orden)," &
                "KEY ix_biometria_muestra_empleado(id_empleado_real,activo)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"activo", "ALTER TABLE empleados_biometria_muestras ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1"},
                {"created_at", "ALTER TABLE empleados_biometria_muestras ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE empleados_biometria_muestras ADD COLUMN updated_at DATETIME NULL"}
            },
            .IndicesUnicos = New Dictionary(Of String, String())() From {
                {"uq_biometria_muestra_prealta", New String() {"id_empleado_real", "id_prealta", "orden"}}
            }
        })

        ' --- Tabla empleados (legacy) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "empleados",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleados` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`Nombre` VARCHAR(150) DEFAULT ''," &
                "`Direccion` VARCHAR(300) DEFAULT ''," &
                "`telefono` VARCHAR(30) DEFAULT ''," &
                "`celular` VARCHAR(30) DEFAULT ''," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Entradas y salidas ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "entradassalidas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `entradassalidas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`cliente_id` INT DEFAULT NULL," &
                "`nombre` VARCHAR(150) DEFAULT ''," &
                "`concepto_id` INT DEFAULT NULL," &
                "`cantidad` DECIMAL(10,2) DEFAULT 0," &
                "`fecha` DATETIME DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Dispositivos descubiertos por el gateway ADMS ---
        ' Cada reloj biométrico moderno (terminal ADMS) se identifica por su
        ' serial (SN). id_reloj queda NULL hasta que el dispositivo se
        ' vincule con un registro de `relojes`.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "adms_dispositivos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `adms_dispositivos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`sn` VARCHAR(50) NOT NULL," &
                "`id_reloj` INT NULL," &
                "`ip_origen` VARCHAR(45) NULL," &
                "`ultima_conexion` DATETIME NULL," &
                "`ultima_checada` DATETIME NULL," &
                "`ultimo_heartbeat` DATETIME NULL," &
                "`total_registros` INT NOT NULL DEFAULT 0," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_adms_sn` (`sn`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Checadas crudas recibidas por el gateway ADMS ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "checadas_adms",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `checadas_adms` (" &
                "`id` BIGINT NOT NULL AUTO_INCREMENT," &
                "`sn` VARCHAR(50) NOT NULL," &
                "`pin` VARCHAR(20) NOT NULL," &
                "`fecha_hora` DATETIME NOT NULL," &
                "`tipo_marca` TINYINT NOT NULL DEFAULT 0," &
                "`tipo_verificacion` TINYINT NOT NULL DEFAULT 0," &
                "`recibido_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_adms_reg` (`sn`,`pin`,`fecha_hora`)," &
                "KEY `ix_adms_recibido` (`recibido_at`)," &
                "KEY `ix_adms_sn_fh` (`sn`,`fecha_hora`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Bandeja cruda de checadas móviles bajadas del VPS (app celular) ---
        ' UNIQUE id_nube = no importar dos veces.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "checadas_celular_crudo",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `checadas_celular_crudo` (" &
                "`id` BIGINT NOT NULL AUTO_INCREMENT," &
                "`id_nube` BIGINT NOT NULL," &
                "`sn` VARCHAR(50) NOT NULL," &
                "`pin` VARCHAR(20) NULL," &
                "`fecha_hora` DATETIME NOT NULL," &
                "`recibido_at` DATETIME NULL," &
                "`bajado_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_cel_crudo_nube` (`id_nube`)," &
                "KEY `ix_cel_crudo_sn_fh` (`sn`,`fecha_hora`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .IndicesUnicos = New Dictionary(Of String, String())() From {
                {"uq_cel_crudo_nube", New String() {"id_nube"}}
            }
        })

        ' --- Incidencias de RH: catalogo de tipos fuente de permisos_empleados ---
        ' Permisos / vacaciones / incapacidades / faltas: cada tipo decide si se
        ' le pagan los dias, si cuenta como dia laborado y si descuenta
        ' septimo dia.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_incidencia_tipos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_incidencia_tipos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`clave` VARCHAR(20) NOT NULL," &
                "`nombre` VARCHAR(120) NOT NULL," &
                "`afecta_asistencia` TINYINT(1) NOT NULL DEFAULT 1," &
                "`con_goce_sueldo` TINYINT(1) NOT NULL DEFAULT 0," &
                "`cuenta_como_dia_laborado` TINYINT(1) NOT NULL DEFAULT 0," &
                "`descuenta_septimo_dia` TINYINT(1) NOT NULL DEFAULT 0," &
                "`requiere_autorizacion` TINYINT(1) NOT NULL DEFAULT 1," &
                "`requiere_documento` TINYINT(1) NOT NULL DEFAULT 0," &
                "`afecta_imss` TINYINT(1) NOT NULL DEFAULT 0," &
                "`id_concepto_nomina` INT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_incidencia_tipo_clave` (`clave`)," &
                "KEY `ix_rh_incidencia_tipo_activo` (`activo`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"id_concepto_nomina", "ALTER TABLE rh_incidencia_tipos ADD COLUMN id_concepto_nomina INT NULL"},
                {"updated_at", "ALTER TABLE rh_incidencia_tipos ADD COLUMN updated_at DATETIME NULL"}
            }
        })

        ' --- Expediente: catalogo de tipos de documento (obligatorios, con vigencia) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_documento_tipos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_documento_tipos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`clave` VARCHAR(30) NOT NULL," &
                "`nombre` VARCHAR(120) NOT NULL," &
                "`obligatorio` TINYINT(1) NOT NULL DEFAULT 0," &
                "`vence` TINYINT(1) NOT NULL DEFAULT 0," &
                "`dias_alerta` INT NOT NULL DEFAULT 30," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_doc_tipo_clave` (`clave`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Expediente: documento escaneado de un empleado (hash, vigencia, estado) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_empleado_documentos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_empleado_documentos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_documento_tipo` INT NOT NULL," &
                "`archivo_ruta` VARCHAR(255) NULL," &
                "`hash_sha256` CHAR(64) NULL," &
                "`archivo_blob` LONGBLOB NULL," &
                "`archivo_nombre` VARCHAR(255) NULL," &
                "`archivo_bytes` INT NULL," &
                "`fecha_emision` DATE NULL," &
                "`fecha_vencimiento` DATE NULL," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'PENDIENTE'," &
                "`observaciones` VARCHAR(255) NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`baja_motivo` VARCHAR(255) NULL," &
                "`baja_usuario` VARCHAR(100) NULL," &
                "`baja_at` DATETIME NULL," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_empdoc_empleado` (`id_empleado_real`, `id_documento_tipo`)," &
                "KEY `ix_rh_empdoc_vencimiento` (`fecha_vencimiento`, `estado`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"archivo_blob", "ALTER TABLE rh_empleado_documentos ADD COLUMN archivo_blob LONGBLOB NULL"},
                {"archivo_nombre", "ALTER TABLE rh_empleado_documentos ADD COLUMN archivo_nombre VARCHAR(255) NULL"},
                {"archivo_bytes", "ALTER TABLE rh_empleado_documentos ADD COLUMN archivo_bytes INT NULL"},
                {"activo", "ALTER TABLE rh_empleado_documentos ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1"},
                {"baja_motivo", "ALTER TABLE rh_empleado_documentos ADD COLUMN baja_motivo VARCHAR(255) NULL"},
                {"baja_usuario", "ALTER TABLE rh_empleado_documentos ADD COLUMN baja_usuario VARCHAR(100) NULL"},
                {"baja_at", "ALTER TABLE rh_empleado_documentos ADD COLUMN baja_at DATETIME NULL"}
            }
        })
        ' --- Expediente: que documentos exige un puesto en el alta del empleado ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_puesto_documento_requisito",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_puesto_documento_requisito` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_puesto` INT NOT NULL," &
                "`id_documento_tipo` INT NOT NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_puesto_doc` (`id_puesto`, `id_documento_tipo`)," &
                "KEY `ix_rh_puesto_doc_tipo` (`id_documento_tipo`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Organización: perfil/ficha de puesto (1:1 con el puesto) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_puesto_perfil",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_puesto_perfil` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_puesto` INT NOT NULL," &
                "`mision` VARCHAR(500) NULL," &
                "`funciones` TEXT NULL," &
                "`escolaridad_min` VARCHAR(20) NOT NULL DEFAULT ''," &
                "`experiencia_meses` INT NOT NULL DEFAULT 0," &
                "`edad_minima` INT NOT NULL DEFAULT 18," &
                "`edad_maxima` INT NULL," &
                "`riesgo` VARCHAR(20) NOT NULL DEFAULT 'OFICINA'," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_perfil_puesto` (`id_puesto`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Perfiles: catálogo maestro de skills/competencias ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_skills",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_skills` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`clave` VARCHAR(30) NOT NULL," &
                "`nombre` VARCHAR(120) NOT NULL," &
                "`tipo` VARCHAR(20) NOT NULL DEFAULT 'HABILIDAD'," &
                "`id_documento_tipo` INT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_skill_clave` (`clave`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Perfiles: skill requerido por puesto + nivel + indispensable ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_puesto_skill",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_puesto_skill` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_puesto` INT NOT NULL," &
                "`id_skill` INT NOT NULL," &
                "`nivel_requerido` TINYINT NOT NULL DEFAULT 3," &
                "`indispensable` TINYINT(1) NOT NULL DEFAULT 1," &
                "`orden` INT NOT NULL DEFAULT 0," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_puesto_skill` (`id_puesto`, `id_skill`)," &
                "KEY `ix_rh_puesto_skill_skill` (`id_skill`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Reclutamiento: catálogo reusable de preguntas ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_preguntas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_preguntas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`texto` VARCHAR(500) NOT NULL," &
                "`tipo` VARCHAR(20) NOT NULL DEFAULT 'ABIERTA'," &
                "`categoria` VARCHAR(30) NOT NULL DEFAULT 'GENERAL'," &
                "`general` TINYINT(1) NOT NULL DEFAULT 0," &
                "`renglones` TINYINT NOT NULL DEFAULT 2," &
                "`orden` INT NOT NULL DEFAULT 0," &
                "`id_skill` INT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_preguntas_general` (`general`, `activo`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Reclutamiento: pregunta seleccionada por puesto ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_puesto_pregunta",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_puesto_pregunta` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_puesto` INT NOT NULL," &
                "`id_pregunta` INT NOT NULL," &
                "`orden` INT NOT NULL DEFAULT 0," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_puesto_pregunta` (`id_puesto`, `id_pregunta`)," &
                "KEY `ix_rh_puesto_pregunta_p` (`id_pregunta`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Reclutamiento: vacante por puesto y sucursal (con fechas, motivo, solicita) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_vacantes",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_vacantes` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_puesto` INT NOT NULL," &
                "`id_sucursal` INT NULL," &
                "`plazas` INT NOT NULL DEFAULT 1," &
                "`fecha_apertura` DATE NOT NULL," &
                "`fecha_cierre` DATE NULL," &
                "`motivo` VARCHAR(200) NULL," &
                "`solicita` VARCHAR(120) NULL," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'ABIERTA'," &
                "`observaciones` TEXT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_vacantes_estado` (`estado`, `fecha_apertura`)," &
                "KEY `ix_rh_vacantes_puesto` (`id_puesto`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Reclutamiento: catálogo de entrevistadores con cargo ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_entrevistadores",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_entrevistadores` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(120) NOT NULL," &
                "`cargo` VARCHAR(120) NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_entrevistador_nombre` (`nombre`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .IndicesUnicos = New Dictionary(Of String, String())() From {
                {"uq_rh_entrevistador_nombre", New String() {"nombre"}}
            }
        })

        ' --- Reclutamiento: candidato entrevistado (con archivo y hash) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_entrevistas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_entrevistas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_vacante` INT NULL," &
                "`id_puesto` INT NOT NULL," &
                "`id_sucursal` INT NULL," &
                "`candidato` VARCHAR(150) NOT NULL," &
                "`telefono` VARCHAR(20) NULL," &
                "`residencia` VARCHAR(150) NULL," &
                "`escolaridad` VARCHAR(60) NULL," &
                "`expectativa_salarial` DECIMAL(12,2) NULL," &
                "`fecha` DATE NOT NULL," &
                "`entrevistador` VARCHAR(120) NULL," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'PROGRAMADA'," &
                "`recomendacion` VARCHAR(20) NULL," &
                "`observaciones` TEXT NULL," &
                "`archivo_blob` LONGBLOB NULL," &
                "`archivo_nombre` VARCHAR(255) NULL," &
                "`archivo_bytes` INT NULL," &
                "`hash_sha256` CHAR(64) NULL," &
                "`id_empleado_real` INT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_entrevistas_puesto` (`id_puesto`, `fecha`)," &
                "KEY `ix_rh_entrevistas_vacante` (`id_vacante`)," &
                "KEY `ix_rh_entrevistas_fecha` (`fecha`, `activo`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .Columnas = New Dictionary(Of String, String) From {
                {"id_vacante", "ALTER TABLE rh_entrevistas ADD COLUMN id_vacante INT NULL AFTER id"}
            }
        })
        ' --- Minutas (actas formales; id referido por permisos_empleados.id_minuta) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_minutas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_minutas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`tipo` VARCHAR(30) NOT NULL DEFAULT 'REUNION'," &
                "`fecha` DATE NOT NULL," &
                "`hora` TIME NULL," &
                "`lugar` VARCHAR(150) NULL," &
                "`asunto` VARCHAR(200) NOT NULL," &
                "`asistentes` TEXT NULL," &
                "`antecedentes` TEXT NULL," &
                "`desarrollo` TEXT NULL," &
                "`acuerdos` TEXT NULL," &
                "`compromiso_fecha` DATE NULL," &
                "`firmada` TINYINT(1) NOT NULL DEFAULT 0," &
                "`archivo_blob` LONGBLOB NULL," &
                "`archivo_nombre` VARCHAR(255) NULL," &
                "`archivo_bytes` INT NULL," &
                "`hash_sha256` CHAR(64) NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`baja_motivo` VARCHAR(255) NULL," &
                "`baja_usuario` VARCHAR(100) NULL," &
                "`baja_at` DATETIME NULL," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_minutas_empleado` (`id_empleado_real`, `fecha`)," &
                "KEY `ix_rh_minutas_compromiso` (`compromiso_fecha`, `activo`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Dominio turnos: catálogo de turnos (tolerancia, minutos falta) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_turnos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_turnos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`clave` VARCHAR(20) NOT NULL," &
                "`nombre` VARCHAR(120) NOT NULL," &
                "`tolerancia_retardo_min` INT NOT NULL DEFAULT 10," &
                "`minutos_falta` INT NOT NULL DEFAULT 30," &
                "`descuenta_comida` TINYINT(1) NOT NULL DEFAULT 0," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_turno_clave` (`clave`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio turnos: horario por día de la semana ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_turno_detalle",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_turno_detalle` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_turno` INT NOT NULL," &
                "`dia_semana` TINYINT NOT NULL," &
                "`es_descanso` TINYINT(1) NOT NULL DEFAULT 0," &
                "`hora_entrada` TIME NULL," &
                "`hora_salida` TIME NULL," &
                "`cruza_medianoche` TINYINT(1) NOT NULL DEFAULT 0," &
                "`minutos_comida` INT NOT NULL DEFAULT 0," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_turno_dia` (`id_turno`, `dia_semana`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio turnos: turno vigente por empleado (con historial vía vigente=1/NULL) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_empleado_turnos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_empleado_turnos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_turno` INT NOT NULL," &
                "`vigencia_desde` DATE NOT NULL," &
                "`vigencia_hasta` DATE NULL," &
                "`vigente` TINYINT GENERATED ALWAYS AS (IF(`vigencia_hasta` IS NULL, 1, NULL)) STORED," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_emp_turno_abierto` (`id_empleado_real`, `vigente`)," &
                "KEY `ix_rh_emp_turno_vig` (`id_empleado_real`, `vigencia_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio asistencia: jornada calculada por empleado y fecha ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_jornadas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_jornadas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`fecha` DATE NOT NULL," &
                "`id_turno` INT NULL," &
                "`entrada_real` DATETIME NULL," &
                "`salida_real` DATETIME NULL," &
                "`minutos_trabajados` INT NOT NULL DEFAULT 0," &
                "`minutos_retardo` INT NOT NULL DEFAULT 0," &
                "`minutos_extra` INT NOT NULL DEFAULT 0," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'PENDIENTE'," &
                "`id_permiso_empleado` INT NULL," &
                "`observaciones` VARCHAR(255) NULL," &
                "`cerrada` TINYINT(1) NOT NULL DEFAULT 0," &
                "`recalculada_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_jornada` (`id_empleado_real`, `fecha`)," &
                "KEY `ix_rh_jornada_fecha` (`fecha`, `estado`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio flujos de autorización genérica (vacaciones/permisos/justificaciones) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_autorizaciones",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_autorizaciones` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`entidad` VARCHAR(40) NOT NULL," &
                "`entidad_id` INT NOT NULL," &
                "`nivel` INT NOT NULL DEFAULT 1," &
                "`id_aprobador_empleado` INT NULL," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'PENDIENTE'," &
                "`comentario` VARCHAR(255) NULL," &
                "`resuelto_at` DATETIME NULL," &
                "`usuario_id` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_aut_nivel` (`entidad`, `entidad_id`, `nivel`)," &
                "KEY `ix_rh_aut_pendiente` (`id_aprobador_empleado`, `estado`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio vacaciones: esquema de prestación (aguinaldo/prima/días extra) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_prestacion_esquemas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_prestacion_esquemas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`clave` VARCHAR(30) NOT NULL," &
                "`nombre` VARCHAR(120) NOT NULL," &
                "`dias_aguinaldo` INT NOT NULL DEFAULT 15," &
                "`prima_vacacional_pct` DECIMAL(5,2) NOT NULL DEFAULT 25.00," &
                "`dias_vacaciones_extra` INT NOT NULL DEFAULT 0," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_prest_clave` (`clave`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio vacaciones: tabla LFT escalonada por esquema ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_vacacion_tabla",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_vacacion_tabla` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_prestacion_esquema` INT NOT NULL," &
                "`anio_servicio` INT NOT NULL," &
                "`anio_servicio_hasta` INT NULL," &
                "`dias` INT NOT NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_vactabla` (`id_prestacion_esquema`, `anio_servicio`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio vacaciones: asignación de esquema de prestación por vigencia ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_empleado_prestaciones",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_empleado_prestaciones` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_prestacion_esquema` INT NOT NULL," &
                "`vigencia_desde` DATE NOT NULL," &
                "`vigencia_hasta` DATE NULL," &
                "`vigente` TINYINT GENERATED ALWAYS AS (IF(`vigencia_hasta` IS NULL, 1, NULL)) STORED," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_emp_prest_abierto` (`id_empleado_real`, `vigente`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio vacaciones: saldo por año de servicio ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_vacacion_periodos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_vacacion_periodos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`anio_servicio` INT NOT NULL," &
                "`fecha_inicio` DATE NOT NULL," &
                "`fecha_fin` DATE NOT NULL," &
                "`fecha_prescripcion` DATE NOT NULL," &
                "`dias_derecho` DECIMAL(6,2) NOT NULL DEFAULT 0," &
                "`dias_gozados` DECIMAL(6,2) NOT NULL DEFAULT 0," &
                "`dias_pagados` DECIMAL(6,2) NOT NULL DEFAULT 0," &
                "`dias_saldo` DECIMAL(6,2) GENERATED ALWAYS AS (`dias_derecho` - `dias_gozados` - `dias_pagados`) STORED," &
                "`prima_pagada` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`cerrado` TINYINT(1) NOT NULL DEFAULT 0," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_vacperiodo` (`id_empleado_real`, `anio_servicio`)," &
                "KEY `ix_rh_vacperiodo_prescribe` (`fecha_prescripcion`, `cerrado`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio vacaciones: bitácora de movimientos ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_vacacion_movimientos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_vacacion_movimientos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_vacacion_periodo` INT NOT NULL," &
                "`id_vacacion_empleado` INT NULL," &
                "`tipo` VARCHAR(20) NOT NULL," &
                "`dias` DECIMAL(6,2) NOT NULL," &
                "`fecha` DATE NOT NULL," &
                "`observaciones` VARCHAR(255) NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_vacmov_periodo` (`id_vacacion_periodo`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' --- Dominio historia laboral: adscripción vigente + historial auditable de traslados ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_adscripciones",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_adscripciones` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_sucursal` INT NULL," &
                "`id_puesto` INT NULL," &
                "`id_jefe` INT NULL," &
                "`tipo_contrato` VARCHAR(50) NULL," &
                "`vigencia_desde` DATE NOT NULL," &
                "`vigencia_hasta` DATE NULL," &
                "`vigente` TINYINT GENERATED ALWAYS AS (IF(`vigencia_hasta` IS NULL, 1, NULL)) STORED," &
                "`motivo` VARCHAR(160) NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_adsc_abierta` (`id_empleado_real`, `vigente`)," &
                "KEY `ix_rh_adsc_vig` (`id_empleado_real`, `vigencia_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Dominio historia laboral: salario vigente + historial de alteraciones ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_salarios",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_salarios` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`salario_diario` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`salario_diario_integrado` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`factor_integracion` DECIMAL(9,6) NOT NULL DEFAULT 0," &
                "`sbc_variable` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`vigencia_desde` DATE NOT NULL," &
                "`vigencia_hasta` DATE NULL," &
                "`vigente` TINYINT GENERATED ALWAYS AS (IF(`vigencia_hasta` IS NULL, 1, NULL)) STORED," &
                "`motivo` VARCHAR(30) NOT NULL DEFAULT 'ALTA'," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_salario_abierto` (`id_empleado_real`, `vigente`)," &
                "KEY `ix_rh_salario_vig` (`id_empleado_real`, `vigencia_desde`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Dominio historia laboral: bitácora IMSS (alta/baja/modificación) ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_imss_movimientos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_imss_movimientos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`tipo` VARCHAR(30) NOT NULL," &
                "`fecha_movimiento` DATE NOT NULL," &
                "`sbc` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`tipo_salario` VARCHAR(20) NOT NULL DEFAULT 'FIJO'," &
                "`jornada_semana` VARCHAR(20) NOT NULL DEFAULT 'COMPLETA'," &
                "`motivo_baja` VARCHAR(2) NULL," &
                "`estado` VARCHAR(20) NOT NULL DEFAULT 'PENDIENTE'," &
                "`lote_idse` VARCHAR(60) NULL," &
                "`acuse_ruta` VARCHAR(255) NULL," &
                "`enviado_at` DATETIME NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_imss_pend` (`estado`, `fecha_movimiento`)," &
                "KEY `ix_rh_imss_empleado` (`id_empleado_real`, `fecha_movimiento`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Dominio créditos/descuentos: préstamos/INFONAVIT/FONACOT/pensión ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_creditos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_creditos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`tipo` VARCHAR(30) NOT NULL," &
                "`numero_credito` VARCHAR(30) NULL," &
                "`tipo_descuento` VARCHAR(20) NOT NULL DEFAULT 'CUOTA_FIJA'," &
                "`valor_descuento` DECIMAL(12,4) NOT NULL DEFAULT 0," &
                "`saldo_inicial` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`saldo_actual` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`fecha_inicio` DATE NOT NULL," &
                "`fecha_fin` DATE NULL," &
                "`id_concepto_nomina` INT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "`observaciones` VARCHAR(255) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`updated_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_credito_empleado` (`id_empleado_real`, `activo`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' The unique pair (id_credito, id_prenomina) allows one movement per credit per saved
        ' prenomina, so recording the same payroll again cannot add a second row for that credit.
        ' id_prenomina is nullable, and MySQL unique keys accept repeated NULLs, so movements with
        ' no prenomina, such as several manual payments on credit 7, are not limited by this key.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_credito_movimientos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_credito_movimientos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_credito` INT NOT NULL," &
                "`id_prenomina` INT NULL," &
                "`fecha` DATE NOT NULL," &
                "`importe` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`saldo_despues` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`observaciones` VARCHAR(255) NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_credmov_prenomina` (`id_credito`, `id_prenomina`)," &
                "KEY `ix_rh_credmov_credito` (`id_credito`, `fecha`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' --- Dominio finiquitos de baja: conceptos de la baja + catálogo de prendas de uniforme ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_bajas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_bajas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`tipo` VARCHAR(30) NOT NULL DEFAULT 'RENUNCIA'," &
                "`motivo` VARCHAR(255) NULL," &
                "`fecha_carta` DATE NULL," &
                "`fecha_baja` DATE NOT NULL," &
                "`fecha_ingreso` DATE NULL," &
                "`anios_servicio` DECIMAL(6,3) NOT NULL DEFAULT 0," &
                "`salario_diario` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`salario_diario_integrado` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`salario_minimo` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`dias_salario_pendiente` DECIMAL(6,2) NOT NULL DEFAULT 0," &
                "`total_percepciones` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`total_deducciones` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`neto` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`estado` VARCHAR(15) NOT NULL DEFAULT 'BORRADOR'," &
                "`motivo_imss` VARCHAR(2) NULL," &
                "`observaciones` VARCHAR(500) NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "`confirmada_at` DATETIME NULL," &
                "`pagada_at` DATETIME NULL," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_bajas_empleado` (`id_empleado_real`, `estado`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' Holds the lines of a termination settlement. ix_rh_bajaconc_baja on (id_baja, orden)
        ' lets one baja's lines be read in orden sequence. Nothing makes orden unique, so two
        ' lines with the same orden in one baja are accepted. tipo defaults to 'PERCEPCION' when
        ' an insert omits it.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_baja_conceptos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_baja_conceptos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_baja` INT NOT NULL," &
                "`orden` INT NOT NULL DEFAULT 0," &
                "`clave` VARCHAR(30) NOT NULL," &
                "`concepto` VARCHAR(120) NOT NULL," &
                "`tipo` VARCHAR(12) NOT NULL DEFAULT 'PERCEPCION'," &
                "`dias` DECIMAL(8,2) NOT NULL DEFAULT 0," &
                "`importe` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`detalle` VARCHAR(255) NULL," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_bajaconc_baja` (`id_baja`, `orden`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' Catalog of uniform garments. uq_rh_uniforme_prenda rejects a second garment with the
        ' same nombre. tallas is a free-text VARCHAR(120) rather than a child table, and costo
        ' defaults to 0.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_uniforme_prendas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_uniforme_prendas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(80) NOT NULL," &
                "`tallas` VARCHAR(120) NULL," &
                "`costo` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_uniforme_prenda` (`nombre`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' Each delivery stores its own costo_unitario, separate from rh_uniforme_prendas.costo,
        ' and its own cantidad (default 1). A line's value can therefore be taken as cantidad ×
        ' costo_unitario, for example 3 × 150.00 = 450.00, and a later change to the catalog price
        ' does not touch it. fecha_devolucion is nullable and estado defaults to 'ENTREGADO'. The
        ' two keys support lookups by employee and state, and by garment.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "rh_uniforme_entregas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_uniforme_entregas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado_real` INT NOT NULL," &
                "`id_prenda` INT NOT NULL," &
                "`talla` VARCHAR(20) NULL," &
                "`cantidad` INT NOT NULL DEFAULT 1," &
                "`costo_unitario` DECIMAL(12,2) NOT NULL DEFAULT 0," &
                "`fecha_entrega` DATE NOT NULL," &
                "`fecha_devolucion` DATE NULL," &
                "`estado` VARCHAR(12) NOT NULL DEFAULT 'ENTREGADO'," &
                "`observaciones` VARCHAR(255) NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "KEY `ix_rh_unif_empleado` (`id_empleado_real`, `estado`)," &
                "KEY `ix_rh_unif_prenda` (`id_prenda`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' Order is meaningful. The sync tables precede empresa_configuracion, and
        ' movil_supervisores' upgrade step reads empleadosreal, which comes after it. Moving
        ' entries can change what exists at the moment a post-ALTER action runs.
        ' --- Kepler (punto de venta): conexion de solo lectura y vinculos del bono de cajeras ---
        tablas.Add(New DefinicionTabla With {
            .Nombre = "kepler_conexion",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `kepler_conexion` (" &
                "`id` TINYINT NOT NULL," &
                "`servidor` VARCHAR(150) NOT NULL DEFAULT ''," &
                "`puerto` VARCHAR(10) NOT NULL DEFAULT '5432'," &
                "`base_datos` VARCHAR(100) NOT NULL DEFAULT ''," &
                "`usuario` VARCHAR(100) NOT NULL DEFAULT ''," &
                "`clave` TEXT NULL," &
                "`usuario_mod` VARCHAR(100) NULL," &
                "`updated_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' k_cajero is unique, so each external cashier code maps to exactly one row.
        ' id_empleado_real is nullable, which lets a cashier be recorded before being linked to an
        ' employee. There are no Columnas or indices beyond those in CreateSql.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "kepler_cajeros",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `kepler_cajeros` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`k_cajero` VARCHAR(30) NOT NULL," &
                "`nombre_kepler` VARCHAR(150) NULL," &
                "`id_empleado_real` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_kepler_cajero` (`k_cajero`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })
        ' Maps each distinct resultado string (unique) to a payroll concept. id_concepto_nomina
        ' may be NULL, which leaves that result unmapped, and no foreign key ties it to
        ' conceptos_nomina.
        tablas.Add(New DefinicionTabla With {
            .Nombre = "kepler_bono_conceptos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `kepler_bono_conceptos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`resultado` VARCHAR(40) NOT NULL," &
                "`id_concepto_nomina` INT NULL," &
                "`usuario` VARCHAR(100) NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_kepler_bono_resultado` (`resultado`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"
        })

        ' The caller receives the list in insertion order, and AsegurarTodasLasTablas applies it
        ' in exactly that order. A new list is built on each call, so changes a caller makes to it
        ' do not reach later calls or the by-name lookup.
        Return tablas
    End Function

    ' Asegura una tabla individual a partir de su nombre (lo busca en ObtenerDefinicionesTablas).
    Public Sub AsegurarTabla(ByVal cn As MySqlConnection, ByVal nombreTabla As String)
        ' Every lookup rebuilds the whole definition list and then takes the first entry whose
        ' Nombre matches, ignoring case; for example, 'SYNC_VPS_ESTADO' finds 'sync_vps_estado'. A
        ' Nothing nombreTabla matches no entry, because String.Equals with a null argument returns
        ' False, so it ends in the exception below.
        Dim def As DefinicionTabla = ObtenerDefinicionesTablas().FirstOrDefault(
            Function(d) d.Nombre.Equals(nombreTabla, StringComparison.OrdinalIgnoreCase))
        ' An unknown name is treated as an error rather than skipped, so a mistyped table name in
        ' a caller, such as the empresa_configuracion post step, surfaces at once instead of
        ' leaving the table missing.
        If def Is Nothing Then
            ' The message carries the requested name so the failing lookup can be identified.
            ' Nothing in this module catches this exception.
            Throw New InvalidOperationException("No hay DefinicionTabla registrada para '" & nombreTabla & "' en modEstructuraTablas.")
        End If
        ' Delegates to the private overload, so a table ensured by name goes through the same
        ' create, columns, indices, unique indices and post-ALTER sequence as in the full pass,
        ' including its own PostAlterAcciones.
        AsegurarTabla(cn, def)
    End Sub

    ''' <summary>
    ''' Applies one definition in a fixed order: create, add columns, add indices, add unique
    ''' indices, then run the post-ALTER lambda. Several lambdas depend on that order.
    ''' empresa_configuracion's INSERT and MODIFY rely on every Columnas entry already being
    ''' present. The guarded back-fills for conceptos_nomina and movil_supervisores work only
    ''' because their columns are left out of Columnas and are therefore still absent when the
    ''' lambda checks for them.
    ''' </summary>
    Private Sub AsegurarTabla(ByVal cn As MySqlConnection, ByVal def As DefinicionTabla)
        ' Crear tabla
        Using cmd As New MySqlCommand(def.CreateSql, cn)
            ' CREATE TABLE IF NOT EXISTS leaves an existing table exactly as it is, even when its
            ' columns differ from CreateSql. That is why each column added over time also needs a
            ' Columnas entry; without one, older databases never get the column. Some definitions,
            ' such as sucursales_aperturas_diarias and temas_visuales, omit ENGINE and so take the
            ' server default.
            cmd.ExecuteNonQuery()
        End Using

        ' Agregar columnas faltantes
        For Each col In def.Columnas
            ' Passes the table name, the key (the column the ALTER adds) and the full ALTER text.
            ' Many listed columns are already in CreateSql. Others appear only here, such as
            ' empresa_configuracion's tema_ columns and dias_elegibilidad_prestamo,
            ' sucursales.id_periodo_default, relojes.usa_adms and checadas.origen_registro, so
            ' this loop is their only source even on a fresh database. Several ALTERs use AFTER,
            ' for example fecha_nomina_fin AFTER fecha_nomina_inicio, and each one needs the
            ' referenced column to exist when it executes.
            AsegurarColumnaSiFalta(cn, def.Nombre, col.Key, col.Value)
        Next

        ' Agregar índices
        For Each idx In def.Indices
            ' Each entry maps an index name to a complete ALTER ... ADD INDEX. checadas uses this
            ' for uq_checadas_id_cliente_movil, a unique index that exists only through this
            ' entry. MySQL unique indexes accept repeated NULLs, so clock rows with no
            ' id_cliente_movil do not collide with each other.
            AsegurarIndiceSiFalta(cn, def.Nombre, idx.Key, idx.Value)
        Next
        ' IndicesUnicos differ from Indices because the value is a column array, not SQL text.
        ' Several entries reuse the name of a UNIQUE KEY already in CreateSql:
        ' uq_empleados_biometria_empleado, uq_biometria_muestra_prealta,
        ' uq_rh_entrevistador_nombre and uq_cel_crudo_nube. A newly created table already carries
        ' those keys, so these entries matter only for tables whose CREATE lacked them.
        For Each idxU In def.IndicesUnicos
            ' Table name, index name and column array are passed through unchanged. MySQL refuses
            ' to build a unique index over columns that already hold duplicate values, so existing
            ' duplicates in such a table block this index.
            AsegurarIndiceUnicoSiFalta(cn, def.Nombre, idxU.Key, idxU.Value)
        Next

        ' Acciones post-ALTER
        If def.PostAlterAcciones IsNot Nothing Then def.PostAlterAcciones.Invoke(cn)
    End Sub

    ' Crea todas las tablas definidas y agrega columnas faltantes
    Public Sub AsegurarTodasLasTablas(ByVal cn As MySqlConnection)
        ' Definitions are applied one at a time, in list order, on the single connection passed
        ' in. Nothing here catches an error from a table step, so a failing CREATE, ALTER or
        ' post-ALTER action ends the pass, and the tables after it in the list are not processed
        ' on this call.
        For Each tabla In ObtenerDefinicionesTablas()
            ' Calls the private overload with the definition object directly, so there is no
            ' per-table name lookup or list rebuild here, unlike the public by-name overload.
            AsegurarTabla(cn, tabla)
        Next

        ' Festivos oficiales del año en curso.
        Try
            ' Seeds the statutory holidays for the year of Date.Today. It runs after the loop, so
            ' dias_festivos already exists. Any exception is swallowed without a message, which
            ' leaves the holiday catalog as it was while startup continues.
            modDiasFestivos.AsegurarFestivosDeLey(cn, Date.Today)
        Catch ex As Exception
            ' No bloquear el arranque; el catálogo se reintentará en la siguiente verificación.
        End Try

        ' Mapeo fiscal del festivo trabajado; solo si la tabla del motor
        ' fiscal ya existe en la BD.
        Try
            ' Asks information_schema how many tables named nomina_fiscal_conceptos_mapeo exist in
            ' the connection's current schema; within one schema the answer is 0 or 1.
            Using existeTablaFiscal As New MySqlCommand(
                "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='nomina_fiscal_conceptos_mapeo'", cn)
                ' COUNT(*) always returns a non-null number, so Convert.ToInt32 never sees DBNull
                ' here. A result of 1 leads to the mapping call, and 0 skips it silently.
                If Convert.ToInt32(existeTablaFiscal.ExecuteScalar()) > 0 Then
                    ' Runs only after the full table loop has completed, so every definition in
                    ' the list has already been applied by the time the mapping is ensured.
                    modCatalogosNominaFiscal.AsegurarMapeoFestivoTrabajado(cn)
                End If
            End Using
        Catch ex As Exception
            ' No bloquear el arranque; se asegurará en el arranque siguiente.
        End Try
    End Sub


End Module
