Imports MySql.Data.MySqlClient

''' <summary>
''' This module describes each table as a DefinicionTabla: its CREATE, extra columns, indexes and
''' follow-up actions. It applies them at startup.
''' </summary>
Friend Module modEstructuraTablas

    ''' <summary>
    ''' A new list is built on every call, and list order is the order in which
    ''' AsegurarTodasLasTablas applies the definitions. Each Nombre must match the table in its
    ''' CreateSql, because columns and indexes are applied to Nombre. A repeated key inside a
    ''' Columnas, Indices or IndicesUnicos initializer throws ArgumentException when this function
    ''' runs, which breaks every caller.
    ''' </summary>
    Public Function ObtenerDefinicionesTablas() As List(Of DefinicionTabla)
        ' Starts an empty list that collects every DefinicionTabla in the order the Add calls
        ' below run, and that order is the order of application. Nothing is cached between calls,
        ' so each call allocates every CreateSql string, dictionary and lambda again.
        ' AsegurarTabla by name also calls this function, and empresa_configuracion's action calls
        ' that twice, so one full pass builds the list three times. A caller may change the
        ' returned list or its dictionaries without affecting any other caller, because no
        ' instance is shared between calls.
        Dim defs As New List(Of DefinicionTabla)
        ' bitacora is added first and sets only Nombre and CreateSql, so its whole step is the
        ' single CREATE and an existing bitacora table is never altered here. accion and tabla are
        ' NOT NULL with no default, so an insert must name both; in strict SQL mode leaving one
        ' out is an error. usuario_id and usuario are both nullable, so an entry can be written
        ' with no user at all. registro_id and fecha carry no index, so finding the entries for
        ' one record, or for a date range, scans the whole table.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' Columnas entries chain through AFTER: aplicado, fecha_nomina_inicio, fecha_nomina_fin,
        ' aplicado_at, postergado. They must stay in that order. Both indexes lead with an id and
        ' then fecha, so they help filters on the id alone or on the id plus a date range, but not
        ' on the date alone.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' Movements are read per advance by date through idx_adelanto_mov.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' No unique key covers the date range, so overlapping vacations for the same employee are
        ' not rejected by the schema. tomada and pagada are chained by AFTER and must keep that
        ' order.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' The index leads with id_prestamo and then fecha_movimiento, matching reads of one loan's
        ' movements by date.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' uq_prestamo_diferido_periodo allows one deferral per employee, period and date range,
        ' and inactive rows still hold the key. Reactivating a deferral means updating the
        ' existing row, because a second insert collides.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' uq_prenomina_captura allows one capture per employee, concept and date range, and rows
        ' with activo 0 or cancelado 1 still hold that key. A new capture for the same four values
        ' has to update the existing row, because a second insert collides. factor keeps at least
        ' 4 decimals through the action below.
        defs.Add(New DefinicionTabla With {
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
                ' Asegura que prenomina_capturas.factor tenga al menos 4 decimales.
                Using cmdCheck As New MySqlCommand(
                    "SELECT IFNULL(NUMERIC_SCALE, 0) FROM information_schema.COLUMNS " &
                    "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'prenomina_capturas' " &
                    "AND COLUMN_NAME = 'factor'", cn)
                    ' ExecuteScalar returns the first column of the first row. The WHERE clause
                    ' limits the search to the schema that DATABASE() names on this connection, so
                    ' a prenomina_capturas table with the same name in another schema on the same
                    ' server is never inspected. The exact .NET type of the returned number
                    ' depends on the connector, so the test below uses Convert.ToInt32 rather than
                    ' a direct cast. The query reads only metadata, so it is cheap enough to run
                    ' on every startup.
                    Dim scaleObj As Object = cmdCheck.ExecuteScalar()
                    ' If the column does not exist the query returns no row, ExecuteScalar gives
                    ' Nothing, and nothing is changed. A non-numeric column has a NULL scale,
                    ' which IFNULL turns into 0, so it falls through and is converted to
                    ' DECIMAL(12,4).
                    If scaleObj Is Nothing OrElse IsDBNull(scaleObj) OrElse Convert.ToInt32(scaleObj) >= 4 Then
                        ' Return leaves the lambda, not AsegurarTabla, and the enclosing Using
                        ' still disposes cmdCheck on the way out. Example: a table created from
                        ' the CREATE above already reads scale 4 and returns here without any
                        ' ALTER. An older table whose factor is DECIMAL(12,2) reads 2, fails the
                        ' >= 4 test and falls through to the MODIFY. A scale of 6 would also
                        ' return here, so a wider scale is never reduced back to 4.
                        Return
                    End If
                End Using
                ' Precision stays at 12, so raising the scale moves two digits from the integer
                ' part to the fraction. DECIMAL(12,2) holds up to 9,999,999,999.99, but
                ' DECIMAL(12,4) only up to 99,999,999.9999. Existing values are padded, for
                ' example 1.50 becomes 1.5000. After this runs once the scale reads 4, and the
                ' check above returns early from then on.
                Using cmdAlter As New MySqlCommand(
                    "ALTER TABLE prenomina_capturas " &
                    "MODIFY COLUMN factor DECIMAL(12,4) NULL", cn)
                    ' MODIFY COLUMN replaces the whole column definition, so NULL is restated to
                    ' keep factor nullable as in the CREATE, and any attribute not written here is
                    ' dropped. Changing a column's type makes InnoDB rebuild the table, so on a
                    ' large prenomina_capturas this holds up startup for as long as that rebuild
                    ' takes. If a stored value needs more than 8 integer digits, strict mode
                    ' rejects the change, and the exception leaves this action and AsegurarTabla.
                    cmdAlter.ExecuteNonQuery()
                End Using
            End Sub
        })
        ' uq_prenomina_justificacion allows one justification per employee per day, including rows
        ' with activo 0.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' id_sucursal is NOT NULL DEFAULT 0, so the unique key always applies. Two pre-payrolls
        ' with the same period, dates and branch 0 collide just like any other branch.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' uq_prenomina_detalle_empleado allows one line per employee per pre-payroll.
        ' DECIMAL(12,2) amounts go up to 9,999,999,999.99.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' There is no unique key, so an employee may have several concept lines in one
        ' pre-payroll. factor_base and captura_factor keep 2 decimals, so a 4-decimal factor from
        ' prenomina_capturas is rounded when stored here, for example 1.2345 becomes 1.23.
        ' aprobado and editable_prenomina are text here, not the TINYINT used in conceptos_nomina.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' con_goce_sueldo defaults to 1. dias is stored apart from fecha_inicio and fecha_fin, and
        ' the schema does not tie them together.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' valor is DECIMAL(10,2) and factor DECIMAL(12,2), so their ranges differ.
        defs.Add(New DefinicionTabla With {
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
                ' editable_prenomina is added here instead of through Columnas. As a result, the
                ' UPDATE below runs only on the startup where the column was missing. On later
                ' startups the column exists, and later edits to the flag are left alone.
                If Not ExisteColumna(cn, "conceptos_nomina", "editable_prenomina") Then
                    ' Tables upgraded here get DEFAULT 0, while tables built by the CREATE above
                    ' get DEFAULT 1. A row inserted later without a value therefore differs
                    ' between new and upgraded databases. The AFTER clause needs
                    ' requiere_aprobacion to be present, and that column is not listed in
                    ' Columnas.
                    AsegurarColumnaSiFalta(cn, "conceptos_nomina", "editable_prenomina",
                        "ALTER TABLE conceptos_nomina ADD COLUMN editable_prenomina TINYINT(1) NOT NULL DEFAULT 0 AFTER requiere_aprobacion")
                    ' This backfill applies to the rows that existed before the column was added.
                    ' Only those with tipo_aplicacion 'CAPTURA_NOMINA' become editable; all others
                    ' keep the 0 set by the ALTER.
                    Using cmdU As New MySqlCommand("UPDATE conceptos_nomina SET editable_prenomina = 1 WHERE tipo_aplicacion = 'CAPTURA_NOMINA'", cn)
                        ' This UPDATE runs on the same connection right after the ALTER. Because
                        ' DDL commits on its own, a failure here leaves the column added with
                        ' every row at 0. Since the If only fires while the column is missing, the
                        ' next startup does not repeat this UPDATE. A row whose tipo_aplicacion is
                        ' NULL also stays at 0, because NULL = 'CAPTURA_NOMINA' is not true in
                        ' SQL. The comparison follows the table collation, so with the default
                        ' utf8mb4 collations 'captura_nomina' in lower case also matches.
                        cmdU.ExecuteNonQuery()
                    End Using
                End If
            End Sub
        })
        ' orden defaults to 1, so conditions added without an explicit order tie with each other.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' orden defaults to 1, so actions added without an explicit order tie with each other.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' uq_checadas_movil_cliente lets each client-generated id be stored once, so resending the
        ' same id collides. fecha_hora_utc is a plain DATETIME with no time zone of its own;
        ' zona_horaria sits beside it. DECIMAL(10,7) coordinates keep 7 decimals and go up to
        ' 999.9999999. puntaje_biometrico goes up to 99.999999, and edad_estimada is 0 to 255.
        defs.Add(New DefinicionTabla With {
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
                ' This runs unconditionally on every call. The CREATE already declares
                ' id_empleado_real nullable, and this statement brings tables built with a NOT
                ' NULL column into line.
                Using cmd As New MySqlCommand("ALTER TABLE checadas_moviles MODIFY COLUMN id_empleado_real INT NULL", cn)
                    ' MODIFY needs id_empleado_real to exist already. It is not among Columnas, so
                    ' this relies on the CREATE or the existing table having it; otherwise MySQL
                    ' raises an unknown-column error that stops AsegurarTabla for
                    ' checadas_moviles. The statement gives no DEFAULT, which matches the CREATE,
                    ' whose column also has none. Any other attribute on an existing column is
                    ' replaced by this definition. Because this runs after Columnas and the index
                    ' steps, every other column of the table is already in place.
                    cmd.ExecuteNonQuery()
                End Using
            End Sub
        })
        ' The CREATE makes id_cliente NOT NULL with a unique key. The Columnas entry adds it as
        ' NULL on older tables, and several NULLs do not collide in a unique key.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' entidad_id is text, so ids of any kind fit. The index leads with entidad_tipo.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uk_empleado in the CREATE allows one pending entry per employee.
        defs.Add(New DefinicionTabla With {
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
            .IndicesUnicos = New Dictionary(Of String, String()) From {
                {"uq_biometria_pendiente_empleado", New String() {"id_empleado_real"}}
            },
            .Columnas = New Dictionary(Of String, String) From {
                {"created_at", "ALTER TABLE biometria_pendientes ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE biometria_pendientes ADD COLUMN updated_at DATETIME NULL"}
            }})
        ' The unique index on usuario_id comes only from IndicesUnicos, not from the CREATE, so
        ' both new and old tables get it in that step.
        defs.Add(New DefinicionTabla With {
            .Nombre = "movil_supervisores",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `movil_supervisores` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`usuario_id` INT NOT NULL," &
                "`id_empleado_real` INT NULL," &
                "`id_sucursal` INT NULL," &
                "`activo` TINYINT(1) NOT NULL DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .IndicesUnicos = New Dictionary(Of String, String()) From {
                {"uq_movil_supervisor_usuario", New String() {"usuario_id"}}
            },
            .PostAlterAcciones = Sub(cn)
                ' This follows the same pattern as conceptos_nomina: the column is added and
                ' backfilled only on the startup where it was missing, so later edits to
                ' id_sucursal are not overwritten.
                If Not ExisteColumna(cn, "movil_supervisores", "id_sucursal") Then
                    ' On a new database the CREATE above already includes id_sucursal, so
                    ' ExisteColumna finds it and the whole branch is skipped, backfill included.
                    ' Only a table that lacks the column reaches this call. The AFTER
                    ' id_empleado_real clause needs that column present, and it is not listed
                    ' anywhere for this table except the CREATE, so the branch depends on the
                    ' existing table already having it. The table name and the column name are
                    ' passed separately from the ALTER text, so all three must agree.
                    AsegurarColumnaSiFalta(cn, "movil_supervisores", "id_sucursal",
                        "ALTER TABLE movil_supervisores ADD COLUMN id_sucursal INT NULL AFTER id_empleado_real")
                    ' This copies each supervisor's branch from the linked employee. The INNER
                    ' JOIN skips rows whose id_empleado_real is NULL or points to a missing
                    ' employee, so those rows keep id_sucursal NULL. empleadosreal comes later in
                    ' the definition list, so this statement needs that table to exist already.
                    Using cmdF As New MySqlCommand("UPDATE movil_supervisores ms " &
                        "INNER JOIN empleadosreal e ON e.id=ms.id_empleado_real " &
                        "SET ms.id_sucursal=e.id_sucursal " &
                        "WHERE ms.id_sucursal IS NULL", cn)
                        ' e.id is the primary key of empleadosreal, so each supervisor row joins
                        ' to at most one employee. Example: a supervisor row with id_empleado_real
                        ' 12, joined to empleadosreal row 12 whose id_sucursal is 3, ends with
                        ' id_sucursal 3. A supervisor whose employee has a NULL id_sucursal
                        ' receives NULL. Right after the ALTER every row is NULL, so the WHERE
                        ' covers them all here. The multi-table UPDATE ... JOIN ... SET form is
                        ' MySQL syntax and affects only movil_supervisores, because SET names only
                        ' ms columns.
                        cmdF.ExecuteNonQuery()
                    End Using
                End If
            End Sub
        })
        ' clave is the primary key, so there is one row per key. updated_at is refreshed by MySQL
        ' on every update of the row.
        defs.Add(New DefinicionTabla With {
            .Nombre = "sync_vps_estado",
            .CreateSql = "CREATE TABLE IF NOT EXISTS sync_vps_estado (" &
                "clave VARCHAR(60) NOT NULL PRIMARY KEY," &
                "valor DATETIME NOT NULL," &
                "updated_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' estado starts as 'EN_PROCESO', and fecha_fin stays NULL until the operation is closed.
        defs.Add(New DefinicionTabla With {
            .Nombre = "sync_vps_bitacora",
            .CreateSql = "CREATE TABLE IF NOT EXISTS sync_vps_bitacora (" &
                "id INT NOT NULL AUTO_INCREMENT PRIMARY KEY," &
                "operacion VARCHAR(60) NOT NULL," &
                "fecha_inicio DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "fecha_fin DATETIME NULL," &
                "registros INT NOT NULL DEFAULT 0," &
                "estado VARCHAR(20) NOT NULL DEFAULT 'EN_PROCESO'," &
                "detalle TEXT NULL" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' tabla is the primary key, so there is one watermark row per table. ultimo_id starts at
        ' 0.
        defs.Add(New DefinicionTabla With {
            .Nombre = "sync_push_watermark",
            .CreateSql = "CREATE TABLE IF NOT EXISTS sync_push_watermark (" &
                "tabla VARCHAR(60) NOT NULL PRIMARY KEY," &
                "ultimo_id BIGINT NOT NULL DEFAULT 0," &
                "total_enviados BIGINT NOT NULL DEFAULT 0," &
                "ultima_sync DATETIME NULL" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' id is TINYINT without AUTO_INCREMENT, and the row is addressed as id 1, which is seeded
        ' below. Many columns, such as tema_*, vps_*, the licence dates and version_estructura_bd,
        ' exist only in Columnas. A new database still gets them because Columnas runs right after
        ' the CREATE. The (2) in TINYINT(2) is only display width, so the range stays -128 to 127.
        defs.Add(New DefinicionTabla With {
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
                ' These calls make sure the two sync tables exist even when AsegurarTabla is
                ' called for empresa_configuracion alone; in a full pass both are already created
                ' earlier in the list. Each call rebuilds the whole definition list. Neither of
                ' those definitions has PostAlterAcciones, so the calls do not recurse.
                Call AsegurarTabla(cn, "sync_vps_estado")
                ' Both calls go through the public overload, so a name with no definition would
                ' throw InvalidOperationException and skip the seed INSERT and the MODIFY below.
                ' Each of the two sync definitions has only a CREATE, so each call sends a single
                ' CREATE TABLE IF NOT EXISTS after rebuilding the definition list. The two calls
                ' do not depend on each other, and either order gives the same result. Any
                ' exception from them propagates out of this action and out of AsegurarTabla for
                ' empresa_configuracion.
                Call AsegurarTabla(cn, "sync_vps_bitacora")
                ' The single configuration row, id 1, is inserted only when it is absent, so
                ' repeated startups insert nothing and never touch an existing row 1. Columns not
                ' listed take their table defaults, for example version_sistema '2.00',
                ' estado_licencia 'EVALUACION' and limite_usuarios 0.
                Using cmdF As New MySqlCommand("INSERT INTO empresa_configuracion(id,nombre,version_licencia,limite_empleados,permite_movil) " &
                    "SELECT 1,'Empresa sin configurar','ESCRITORIO',0,0 WHERE NOT EXISTS (SELECT 1 FROM empresa_configuracion WHERE id=1)", cn)
                    ' The SELECT yields one row while NOT EXISTS holds and none afterwards, so the
                    ' seed takes a single round trip and repeats harmlessly. id has to be given as
                    ' 1 because the column has no AUTO_INCREMENT. nombre is NOT NULL with no
                    ' default, so it must be supplied. The other three named columns are set
                    ' explicitly here, while the rest take their defaults. If row 1 appeared
                    ' between the subquery and the insert, the primary key would reject the insert
                    ' with a duplicate-key error that propagates out of AsegurarTabla.
                    cmdF.ExecuteNonQuery()
                End Using
                ' This runs on every startup, not only when the column differs. It restates the
                ' type, NOT NULL and default that the CREATE and Columnas already give. It relies
                ' on Columnas having added licencia_formato, which holds because PostAlterAcciones
                ' runs last.
                Using cmdLic As New MySqlCommand("ALTER TABLE empresa_configuracion MODIFY COLUMN licencia_formato TINYINT(2) NOT NULL DEFAULT 1", cn)
                    ' This runs after the seed INSERT, so row 1 already holds licencia_formato 1
                    ' from the default by the time it executes. Because MODIFY replaces the
                    ' complete column definition, any change to this text, such as dropping NOT
                    ' NULL or changing DEFAULT 1, would be applied to every database at its next
                    ' startup. No stored NULL can block it, since the column is NOT NULL both in
                    ' the CREATE and in the Columnas ALTER. The statement is sent even when the
                    ' definition already matches.
                    cmdLic.ExecuteNonQuery()
                End Using
            End Sub
        })
        ' With no ENGINE clause the server default engine applies. VARCHAR(7) fits '#' plus six
        ' hex digits, as in the defaults.
        defs.Add(New DefinicionTabla With {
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
                ") DEFAULT CHARSET=utf8mb4"})
        ' uk_nombre makes nombre_formulario unique, and the UPDATEs below key on it.
        defs.Add(New DefinicionTabla With {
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
                ' These UPDATEs run on every startup. Manual changes to activo, categoria or
                ' descripcion of these six forms are reset each time. A name with no matching row
                ' changes nothing and raises no error, and no rows are inserted here.
                Dim sqlViejas() As String = {
                    "UPDATE formularios SET activo=0 WHERE nombre_formulario='rolesMoviles'",
                    "UPDATE formularios SET activo=0 WHERE nombre_formulario='reportesWeb'",
                    "UPDATE formularios SET activo=1, categoria='Reportes', descripcion='Asistencia por empleado' WHERE nombre_formulario='reportesAsistencia'",
                    "UPDATE formularios SET activo=1, categoria='Reportes', descripcion='Asistencia por sucursal' WHERE nombre_formulario='reportesSucursal'",
                    "UPDATE formularios SET activo=1, categoria='Reportes', descripcion='Checadas detalladas' WHERE nombre_formulario='reportesChecadas'",
                    "UPDATE formularios SET activo=1, categoria='Checadores', descripcion='Portal de checadores' WHERE nombre_formulario='checadoresWeb'"
                }
                ' Each statement gets its own command. A failure stops the remaining statements
                ' and propagates out of AsegurarTabla.
                For Each sql In sqlViejas
                    ' The six statements run in array order. The first two deactivate forms and
                    ' the last four activate and describe them. None depends on another, so the
                    ' order only decides which statements have already run when a failure stops
                    ' the loop. Each UPDATE matches on nombre_formulario, which uk_nombre keeps
                    ' unique, so each statement changes at most one row. The SQL text is fixed in
                    ' the array and carries no parameters.
                    Using cmd As New MySqlCommand(sql, cn)
                        ' The affected-row count that ExecuteNonQuery returns is discarded, so a
                        ' form with no row cannot be told apart from one that was updated. Because
                        ' every statement uses literal values, running them again on a row that
                        ' already matches leaves its data unchanged. Each command is disposed at
                        ' the end of its own iteration, before the next statement is built.
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Sub
        })
        ' frames sets only Nombre and CreateSql, so AsegurarTabla sends a single statement for it
        ' and never alters an existing frames table. nombre has no unique key, so two frames may
        ' share a name. descripcion has a DEFAULT of '' but no NOT NULL, so an insert that omits
        ' it stores '', while an explicit NULL is still accepted. Lookups by nombre scan the
        ' table, since only id is indexed.
        defs.Add(New DefinicionTabla With {
            .Nombre = "frames",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `frames` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(100) NOT NULL," &
                "`descripcion` VARCHAR(200) DEFAULT ''," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' dias is NOT NULL with default 1, so a period inserted without it counts as one day.
        ' estatus defaults to 1 but is nullable, so an explicit NULL is stored and fails both
        ' estatus = 1 and estatus = 0 tests. descripcion is not unique. Other tables hold period
        ' ids in id_periodo columns, and sucursales in id_periodo_default with default 2. No
        ' FOREIGN KEY appears in any of these definitions, so nothing stops a reference to an id
        ' that has no row here.
        defs.Add(New DefinicionTabla With {
            .Nombre = "periodos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `periodos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`descripcion` VARCHAR(50) NOT NULL," &
                "`dias` INT NOT NULL DEFAULT 1," &
                "`estatus` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uk_fecha allows one holiday per date, so inserting another for a stored date collides.
        defs.Add(New DefinicionTabla With {
            .Nombre = "dias_festivos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `dias_festivos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`fecha` DATE NOT NULL," &
                "`descripcion` VARCHAR(100) DEFAULT ''," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uk_fecha` (`fecha`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' clave is NOT NULL but has no unique key, so two types can share a clave, and a lookup by
        ' clave scans the table. empleadosreal.id_tipo_empleado_checada is a plain nullable INT.
        ' No FOREIGN KEY appears in any definition here, so deleting a row from this table leaves
        ' employees holding an id with no match. activo defaults to 1 but is nullable, so an
        ' explicit NULL fails an activo = 1 filter.
        defs.Add(New DefinicionTabla With {
            .Nombre = "tipos_empleado_checada",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `tipos_empleado_checada` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`clave` VARCHAR(20) NOT NULL," &
                "`descripcion` VARCHAR(100) DEFAULT ''," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' descripcion is NOT NULL with no default, so every insert must supply it, and it carries
        ' no unique key, so repeated descriptions are allowed. The tipo_contrato columns in
        ' empleadosreal and rh_adscripciones are VARCHAR(50) text rather than an id, so nothing in
        ' the schema ties their values to rows here or keeps them in step when a row is renamed or
        ' set inactive.
        defs.Add(New DefinicionTabla With {
            .Nombre = "tipos_contrato_empleado",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `tipos_contrato_empleado` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`descripcion` VARCHAR(100) NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uk_nombre makes variable names unique.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' Rows here are the parent of reglas_nomina_condiciones and reglas_nomina_acciones through
        ' their id_regla columns, and conceptos_nomina points here through id_regla_nomina. This
        ' table is created later in the list than those three. That order works because none of
        ' them declares a foreign key. nombre is NOT NULL with no default and is not unique.
        ' activo is nullable with default 1.
        defs.Add(New DefinicionTabla With {
            .Nombre = "reglas_nomina",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `reglas_nomina` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`nombre` VARCHAR(100) NOT NULL," &
                "`descripcion` VARCHAR(200) DEFAULT ''," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' The only data column is NOT NULL with an empty-string default, so an INSERT that names
        ' no column still succeeds and stores ''. No unique key exists on descripcion, so repeated
        ' descriptions are accepted, and a search by descripcion scans the table. This definition
        ' has no Columnas, indexes or action, so an existing comunidad table is left exactly as it
        ' is.
        defs.Add(New DefinicionTabla With {
            .Nombre = "comunidad",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `comunidad` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`descripcion` VARCHAR(100) NOT NULL DEFAULT ''," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uk_usuario makes login names unique. MySQL refreshes actualizado_en on every update of
        ' the row.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' There is no unique key, so the same user/branch pair can be stored more than once.
        defs.Add(New DefinicionTabla With {
            .Nombre = "usuario_sucursales",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `usuario_sucursales` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`usuario_id` INT NOT NULL," &
                "`sucursal_id` INT NOT NULL," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_permiso_usuario_form allows one permission row per user and form.
        defs.Add(New DefinicionTabla With {
            .Nombre = "permisos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `permisos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`formulario_id` INT NOT NULL," &
                "`usuario_id` INT NOT NULL," &
                "`puede_abrir` TINYINT(1) DEFAULT 0," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_permiso_usuario_form` (`usuario_id`,`formulario_id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' esquema_bd and esquema_requerido are nullable, so rows written before these columns
        ' existed stay NULL.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' Every column other than id is nullable and has a default, so an INSERT naming only some
        ' columns succeeds and the rest take their defaults. resultado defaults to 'OK' and holds
        ' at most 10 characters. A longer value is an error in strict mode and is cut to 10
        ' otherwise. mensaje holds up to 500. registros_leidos and registros_nuevos are INT, so
        ' counts top out at 2,147,483,647. Nothing indexes id_reloj or fecha_inicio, so filtering
        ' by clock or by date scans the table.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' Several tables hold position ids: id_puesto in empleadosreal, rh_vacantes,
        ' rh_entrevistas, rh_adscripciones and the rh_puesto_* tables, with no foreign key
        ' declared. empleadosreal also keeps a separate puesto text column, so an employee's
        ' position text and position id are stored independently. descripcion is NOT NULL with no
        ' default and not unique. activo defaults to 1 but is nullable.
        defs.Add(New DefinicionTabla With {
            .Nombre = "puestos_empleado",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `puestos_empleado` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`descripcion` VARCHAR(100) NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' MySQL column names are case-insensitive, so `NSS` in the CREATE and nss in Columnas name
        ' the same column. Columns such as banco, genero and the fecha_* dates reach new tables
        ' only through Columnas.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' id_periodo_default exists only in Columnas. New tables get it right after the CREATE,
        ' with default 2.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' uq_nomina_fiscal_catalogo_codigo makes each codigo unique inside its catalogo, so the
        ' same codigo may appear under different catalogs, while repeating a catalogo and codigo
        ' pair collides. codigo holds at most 10 characters. The Columnas ALTER uses the same NOT
        ' NULL DEFAULT 'SEMILLA' as the CREATE, so adding the column fills every existing row with
        ' 'SEMILLA'. actualizado_at defaults to the insert time but has no ON UPDATE, so it
        ' changes only when written explicitly.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' uq_nomina_fiscal_config_rfc ignores rows whose rfc_emisor is NULL. Nothing in the schema
        ' limits es_default = 1 to a single row.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' id_sucursal is the primary key, so a branch maps to at most one emitter configuration.
        ' Reassigning a branch means updating its row.
        defs.Add(New DefinicionTabla With {
            .Nombre = "nomina_fiscal_emisor_sucursal",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `nomina_fiscal_emisor_sucursal` (" &
                "`id_sucursal` INT NOT NULL PRIMARY KEY," &
                "`id_config` INT NOT NULL," &
                "`updated_at` DATETIME NULL," &
                "KEY `idx_emisor_sucursal_config` (`id_config`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_nomina_fiscal_empleado allows one fiscal profile per employee.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' Both unique keys are on nullable columns. Each payroll concept can be mapped once, and
        ' each origen_especial/concepto_especial pair once. Rows with NULL in those columns do not
        ' collide with each other.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' Brackets are grouped by periodicidad and vigente_desde. The index is not unique, so a
        ' table is many rows sharing those two values.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' One exemption rule is allowed per SAT key and start date. vigente_hasta NULL leaves the
        ' rule open-ended.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_consumo_timbre_clave allows one exempt amount per stamp and SAT key, so recording the
        ' same stamp twice collides. The second index serves yearly totals per employee and key.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_imss_concepto_vigencia allows one rate per concept and start date.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' Rows are found by vigente_desde; no key prevents overlapping ranges.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_uma_vigencia allows one UMA row per start date.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' There is no unique key on id_prenomina and id_empleado_real, so several stamping
        ' attempts for the same employee and pre-payroll can coexist. folio is indexed but not
        ' unique.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' The index is not unique, so one employee may have several SBC rows with the same start
        ' date.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' Each row pairs an employee id with a branch id. There is no unique key, so the same
        ' employee can be listed twice for one branch. The id_jefe columns in empleadosreal and
        ' rh_adscripciones are plain nullable INT, and the schema does not fix whether they hold a
        ' jefes.id or an employee id. activo is nullable with default 1. Neither id_empleado nor
        ' id_sucursal is indexed, so a search on either one scans the table.
        defs.Add(New DefinicionTabla With {
            .Nombre = "jefes",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `jefes` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado` INT NOT NULL," &
                "`id_sucursal` INT NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' There is no unique key, so an employee may hold the same concept several times with
        ' overlapping dates.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' puerto and machine_number take their defaults when an insert omits them. ip is NOT NULL
        ' with an empty-string default and holds 50 characters, enough for an IPv6 address in
        ' text. usa_adms and tipo_checador appear only in Columnas, so a new database receives
        ' them right after the CREATE. tipo_checador defaults to 'RED', so clocks stored before
        ' the column existed read 'RED'. Neither ip nor serial is unique, so two rows may describe
        ' the same device.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' numero_checada is NOT NULL, defaults to 0 and has no unique key or index. The same
        ' number may therefore appear in several rows, for example once per id_reloj_origen, and
        ' looking it up scans the table. id_empleado_real is nullable, so a clock employee can
        ' exist with no matching empleadosreal row. activo is nullable with default 1. fecha_sync
        ' stays NULL until something writes it.
        defs.Add(New DefinicionTabla With {
            .Nombre = "empleadosch",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleadosch` (`id` INT NOT NULL AUTO_INCREMENT," &
                "`numero_checada` INT NOT NULL DEFAULT 0," &
                "`nombre` VARCHAR(150) DEFAULT ''," &
                "`id_sucursal` INT DEFAULT NULL," &
                "`id_reloj_origen` INT DEFAULT NULL," &
                "`id_empleado_real` INT DEFAULT NULL," &
                "`existe_en_varios_checadores` TINYINT(1) DEFAULT 0," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "`fecha_sync` DATETIME DEFAULT NULL," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' Both link columns are nullable and not unique as a pair. A row may therefore name no
        ' employee or no clock, and the same pair may be stored more than once.
        ' id_empleado_checador is text of up to 20 characters with default '', while
        ' empleadosch.numero_checada is INT, so matching the two needs a conversion.
        ' existe_en_reloj and activo_en_reloj both default to 0 and are nullable.
        defs.Add(New DefinicionTabla With {
            .Nombre = "empleados_relojes",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleados_relojes` (`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_empleado` INT DEFAULT NULL," &
                "`id_reloj` INT DEFAULT NULL," &
                "`existe_en_reloj` TINYINT(1) DEFAULT 0," &
                "`activo_en_reloj` TINYINT(1) DEFAULT 0," &
                "`id_empleado_checador` VARCHAR(20) DEFAULT ''," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' The unique index on id_cliente_movil is added through Indices, so it also reaches
        ' existing tables. Multiple NULLs do not collide, so clock punches without that column
        ' coexist, while each mobile client id can be stored only once. Existing duplicate ids
        ' make that ALTER fail.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' There is no ENGINE or charset clause, so server defaults apply, and nothing makes branch
        ' and date unique.
        defs.Add(New DefinicionTabla With {
            .Nombre = "sucursales_aperturas_diarias",
            .CreateSql = "CREATE TABLE IF NOT EXISTS sucursales_aperturas_diarias (" &
                "id INT NOT NULL AUTO_INCREMENT PRIMARY KEY, " &
                "id_sucursal INT NOT NULL, " &
                "fecha DATE NOT NULL, " &
                "hora_apertura TIME NULL, " &
                "id_empleado_real INT NULL, " &
                "updated_at DATETIME NULL)",
            .Columnas = New Dictionary(Of String, String) From {
                {"updated_at", "ALTER TABLE sucursales_aperturas_diarias ADD COLUMN updated_at DATETIME NULL"}
            }})
        ' Both ids are NOT NULL, but the pair carries no unique key, so an employee can be listed
        ' twice as opener for the same branch. activo is nullable with default 1, so a row
        ' explicitly set to NULL fails an activo = 1 filter as well as an activo = 0 filter. There
        ' is no index besides the primary key, so finding a branch's openers scans the table.
        defs.Add(New DefinicionTabla With {
            .Nombre = "sucursales_encargados_apertura",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `sucursales_encargados_apertura` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_sucursal` INT NOT NULL," &
                "`id_empleado_real` INT NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' monto_total, monto_descuento and saldo_pendiente are independent nullable columns
        ' defaulting to 0. Nothing in the schema keeps the balance within the total or in step
        ' with saldo_despues in prestamos_empleados_movimientos, so any agreement between them
        ' rests on whatever writes the rows. fecha_prestamo is NOT NULL with no default, so an
        ' insert must give it. estado defaults to 'ACTIVO', and observaciones appears only in
        ' Columnas.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' The supervisor/employee pair is unique only through IndicesUnicos. Duplicate pairs
        ' already stored make adding the index fail.
        defs.Add(New DefinicionTabla With {
            .Nombre = "movil_supervisor_empleados",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `movil_supervisor_empleados` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`usuario_supervisor_id` INT NOT NULL," &
                "`id_empleado_real` INT NOT NULL," &
                "`activo` TINYINT(1) DEFAULT 1," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4",
            .IndicesUnicos = New Dictionary(Of String, String()) From {
                {"uq_supervisor_empleado", New String() {"usuario_supervisor_id", "id_empleado_real"}}
            }})
        ' orden defaults to 1, and id_prealta with orden is not unique, so two photos of the same
        ' pre-registration may share a position. id_prealta has no index, so reading one
        ' pre-registration's photos scans the table. foto is a nullable LONGBLOB, up to 4 GB per
        ' value. In practice its size is limited by the server's max_allowed_packet, which caps
        ' the size of a single statement sent to MySQL.
        defs.Add(New DefinicionTabla With {
            .Nombre = "empleados_moviles_prealtas_fotos",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleados_moviles_prealtas_fotos` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_prealta` INT NOT NULL," &
                "`orden` INT DEFAULT 1," &
                "`foto` LONGBLOB," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_empleados_biometria_empleado allows one embedding row per employee whether or not it
        ' is active. A new enrolment has to replace that row, because inserting a second one
        ' collides.
        defs.Add(New DefinicionTabla With {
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
            .IndicesUnicos = New Dictionary(Of String, String()) From {
                {"uq_empleados_biometria_empleado", New String() {"id_empleado_real"}}
            },
            .Columnas = New Dictionary(Of String, String) From {
                {"created_at", "ALTER TABLE empleados_biometria ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE empleados_biometria ADD COLUMN updated_at DATETIME NULL"}
            }})
        ' uq_biometria_muestra_prealta allows one sample per employee, pre-registration and
        ' position. ix_biometria_muestra_empleado serves lookups of an employee's active samples.
        defs.Add(New DefinicionTabla With {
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
            .IndicesUnicos = New Dictionary(Of String, String()) From {
                {"uq_biometria_muestra_prealta", New String() {"id_empleado_real", "id_prealta", "orden"}}
            },
            .Columnas = New Dictionary(Of String, String) From {
                {"activo", "ALTER TABLE empleados_biometria_muestras ADD COLUMN activo TINYINT(1) NOT NULL DEFAULT 1"},
                {"created_at", "ALTER TABLE empleados_biometria_muestras ADD COLUMN created_at DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP"},
                {"updated_at", "ALTER TABLE empleados_biometria_muestras ADD COLUMN updated_at DATETIME NULL"}
            }})
        ' Apart from id, every column is nullable, and every text column defaults to ''. An insert
        ' that names no column therefore succeeds and stores empty strings. There is no index
        ' beyond the primary key, so searching by Nombre scans the table. This table is separate
        ' from empleadosreal, and nothing in these definitions links rows of the two.
        defs.Add(New DefinicionTabla With {
            .Nombre = "empleados",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `empleados` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`Nombre` VARCHAR(150) DEFAULT ''," &
                "`Direccion` VARCHAR(300) DEFAULT ''," &
                "`telefono` VARCHAR(30) DEFAULT ''," &
                "`celular` VARCHAR(30) DEFAULT ''," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' cantidad is DECIMAL(10,2), so it holds values up to 99,999,999.99, and it defaults to 0.
        ' fecha defaults to the insert time and has no ON UPDATE, so editing a row keeps its
        ' original time. cliente_id and concepto_id are nullable and unindexed, and nombre is
        ' stored as text beside cliente_id, so the two can disagree. Filtering by client, concept
        ' or date scans the table.
        defs.Add(New DefinicionTabla With {
            .Nombre = "entradassalidas",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `entradassalidas` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`cliente_id` INT DEFAULT NULL," &
                "`nombre` VARCHAR(150) DEFAULT ''," &
                "`concepto_id` INT DEFAULT NULL," &
                "`cantidad` DECIMAL(10,2) DEFAULT 0," &
                "`fecha` DATETIME DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_adms_sn allows one row per device serial, so registering a known device again
        ' collides unless it is done as an update. ip_origen is VARCHAR(45), long enough for an
        ' IPv6 address in its longest text form. total_registros is NOT NULL and starts at 0. The
        ' three time columns stay NULL until written. checadas_adms and checadas_celular_crudo
        ' carry the same sn text, but no key links them to this table.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_adms_reg allows one punch per device, PIN and timestamp, so the same punch received
        ' twice collides. ix_adms_recibido orders reading by arrival.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' id_nube is unique both in the CREATE and in IndicesUnicos under the same name, so an id
        ' from the remote source can be stored once.
        defs.Add(New DefinicionTabla With {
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
            .IndicesUnicos = New Dictionary(Of String, String()) From {
                {"uq_cel_crudo_nube", New String() {"id_nube"}}
            }})
        ' uq_rh_incidencia_tipo_clave makes clave unique.
        defs.Add(New DefinicionTabla With {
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
            }})
        ' uq_rh_doc_tipo_clave makes clave unique.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' CHAR(64) fits a SHA-256 digest written as 64 hex characters. archivo_bytes is INT, which
        ' tops out at 2,147,483,647.
        defs.Add(New DefinicionTabla With {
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
            }})
        defs.Add(New DefinicionTabla With {
            .Nombre = "rh_puesto_documento_requisito",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_puesto_documento_requisito` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_puesto` INT NOT NULL," &
                "`id_documento_tipo` INT NOT NULL," &
                "`created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_puesto_doc` (`id_puesto`, `id_documento_tipo`)," &
                "KEY `ix_rh_puesto_doc_tipo` (`id_documento_tipo`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_perfil_puesto allows one profile per position.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_skill_clave makes clave unique.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_puesto_skill allows each skill once per position.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_puesto_pregunta allows each question once per position.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' The unique name follows the table collation. The default utf8mb4 collations ignore case,
        ' so names differing only in case collide.
        defs.Add(New DefinicionTabla With {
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
            .IndicesUnicos = New Dictionary(Of String, String()) From {
                {"uq_rh_entrevistador_nombre", New String() {"nombre"}}
            }})
        ' id_vacante is added right after id on older tables.
        defs.Add(New DefinicionTabla With {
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
            }})
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_turno_clave makes clave unique.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_turno_dia allows one row per shift and day of week.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' `vigente` is a stored generated column. It is 1 while vigencia_hasta is NULL and NULL
        ' once vigencia_hasta is set. A unique index treats NULLs as distinct, so
        ' uq_rh_emp_turno_abierto allows any number of closed assignments but only one open one
        ' per employee. Example: employee 7 may have two closed rows and one open row; inserting a
        ' second open row fails with a duplicate-key error. The open row must get its
        ' vigencia_hasta before the next one is inserted. MySQL also rejects any explicit value
        ' other than DEFAULT written into `vigente`.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_jornada allows one workday row per employee and date.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_aut_nivel allows one decision per entity, record and approval level.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' prima_vacacional_pct is DECIMAL(5,2), so values go up to 999.99.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_vactabla allows one row per scheme and starting service year.
        defs.Add(New DefinicionTabla With {
            .Nombre = "rh_vacacion_tabla",
            .CreateSql = "CREATE TABLE IF NOT EXISTS `rh_vacacion_tabla` (" &
                "`id` INT NOT NULL AUTO_INCREMENT," &
                "`id_prestacion_esquema` INT NOT NULL," &
                "`anio_servicio` INT NOT NULL," &
                "`anio_servicio_hasta` INT NULL," &
                "`dias` INT NOT NULL," &
                "PRIMARY KEY (`id`)," &
                "UNIQUE KEY `uq_rh_vactabla` (`id_prestacion_esquema`, `anio_servicio`)" &
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' This table has the same single-open-row rule as rh_empleado_turnos. The current scheme
        ' of an employee must be closed (vigencia_hasta set) before a new open scheme for that
        ' employee can be inserted.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' dias_saldo is computed and stored by MySQL as dias_derecho minus dias_gozados minus
        ' dias_pagados, for example 12 - 5 - 2 = 5. It cannot be written directly and follows any
        ' change to the three inputs. The schema does not stop it going below zero, for example 6
        ' - 5 - 2 = -1. uq_rh_vacperiodo allows one period per employee and service year.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' Each movement points to one rh_vacacion_periodos row through id_vacacion_periodo, the
        ' only indexed link. No definition here ties inserting a movement to that period's
        ' dias_gozados or dias_pagados, so the generated dias_saldo there changes only when those
        ' columns are updated. dias is DECIMAL(6,2), so it allows half days such as 0.50 and
        ' values up to 9999.99 of either sign. id_vacacion_empleado is nullable, so a movement
        ' need not point to any vacaciones_empleados row.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' One open assignment per employee, enforced through the generated `vigente` column. A
        ' change of branch, position, boss or contract means closing the open row first and then
        ' inserting the new one.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' One open salary row per employee, enforced the same way. Example: a raise sets
        ' vigencia_hasta on the current row, which turns its `vigente` to NULL, and only then
        ' inserts the new row with `vigente` 1.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' ix_rh_imss_pend leads with estado and then fecha_movimiento, so a query for one estado
        ' filtered or ordered by date can use it. ix_rh_imss_empleado serves the same purpose per
        ' employee. estado defaults to 'PENDIENTE', while enviado_at, lote_idse and acuse_ruta
        ' stay NULL until written. motivo_baja holds at most 2 characters and is nullable. There
        ' is no unique key, so the same movement may be stored twice.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' valor_descuento keeps 4 decimals, while the balances keep 2.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' uq_rh_credmov_prenomina allows one movement per credit per pre-payroll. Rows with NULL
        ' id_prenomina do not collide with each other.
        defs.Add(New DefinicionTabla With {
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
                ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"})
        ' The list is returned in insertion order, with no check for repeated Nombre values. A new
        ' table is added with another defs.Add placed before anything that reads it, because
        ' AsegurarTodasLasTablas walks the list from front to back. A definition whose action
        ' reads another table therefore has to follow that table. The exception is
        ' empresa_configuracion, which also creates the sync tables itself.
        Return defs
    End Function

    ''' <summary>
    ''' The lookup compares with OrdinalIgnoreCase, so 'Sucursales' finds sucursales. No trimming is
    ''' done, so ' sucursales' with a leading space matches nothing and throws below. A Nothing
    ''' argument also matches nothing, because String.Equals against Nothing returns False, and the
    ''' message then shows the name as empty. Only the one matching definition is applied. Tables
    ''' that it depends on are not created here, except for what its own action calls.
    ''' </summary>
    Public Sub AsegurarTabla(cn As MySqlConnection, nombreTabla As String)
        ' The full definition list is rebuilt on every call. The first Nombre that matches,
        ' ignoring case, wins, so a second definition with the same name would be unreachable
        ' here, though AsegurarTodasLasTablas still applies both.
        Dim def = ObtenerDefinicionesTablas().FirstOrDefault(Function(d) d.Nombre.Equals(nombreTabla, StringComparison.OrdinalIgnoreCase))
        ' FirstOrDefault gives Nothing only when no Nombre matches, because every element added to
        ' the list is a new, non-Nothing object. Example: AsegurarTabla(cn, "sync_vps_estado")
        ' finds its definition, while "sync_vps_estados" reaches the Throw. The exception is not
        ' caught in this module, so it ends empresa_configuracion's action when it comes from one
        ' of the two sync calls there.
        If def Is Nothing Then
            ' An unregistered name throws instead of doing nothing, so a mistyped table name
            ' surfaces at once.
            Throw New InvalidOperationException("No hay DefinicionTabla registrada para '" & nombreTabla & "' en modEstructuraTablas.")
        End If
        ' def is inferred as DefinicionTabla from FirstOrDefault, so overload resolution picks the
        ' private overload rather than this one. Passing a String here instead would call this
        ' public version again. The same connection is handed on, and every statement for this
        ' definition runs in this connection's session, in the order the private overload fixes.
        AsegurarTabla(cn, def)
    End Sub

    ''' <summary>
    ''' The steps run in this order: the CREATE, then the extra columns, then plain indexes, then
    ''' unique indexes, and PostAlterAcciones last, so those actions may rely on every column listed
    ''' in Columnas. CREATE TABLE IF NOT EXISTS does nothing on an existing table. A column added
    ''' only to CreateSql therefore never reaches an existing database; it has to be listed in
    ''' Columnas as well. There is no transaction, and MySQL commits each DDL statement on its own,
    ''' so a failure part way leaves the earlier steps applied.
    ''' </summary>
    Private Sub AsegurarTabla(cn As MySqlConnection, def As DefinicionTabla)
        ' cn must already be open, since MySqlCommand does not open it and ExecuteNonQuery on a
        ' closed connection throws InvalidOperationException. Every later step reuses the same cn,
        ' so no step opens or closes a connection. All of them run in one session, where
        ' DATABASE(), used by the factor check, names the current schema. Each command is disposed
        ' as soon as its statement completes.
        Using cmd As New MySqlCommand(def.CreateSql, cn)
            ' On an existing table, CREATE TABLE IF NOT EXISTS completes with a warning rather
            ' than an error, so execution continues to the column steps. A syntax error or a clash
            ' with an object of the same name throws MySqlException, and then no column, index or
            ' action step runs for this table. The return value, an affected-row count, is
            ' ignored.
            cmd.ExecuteNonQuery()
        End Using
        ' Each entry pairs a column name with the complete ALTER that adds it, and that ALTER has
        ' to name the same table as def.Nombre. Entries run in the order the dictionary yields
        ' them. An ALTER with AFTER x needs x to exist, so it must be listed after the entry that
        ' adds x. These loops need Columnas, Indices and IndicesUnicos to be non-Nothing even
        ' where a definition leaves them unset, because For Each over Nothing throws.
        For Each kv In def.Columnas
            ' The table name comes from def.Nombre, not from the ALTER text, and is passed
            ' together with the key and the full statement. Dictionaries built with From use the
            ' default case-sensitive comparer, so keys such as 'NSS' and 'nss' would count as
            ' distinct entries. Among the shown definitions, empleadosreal lists only 'nss'. Each
            ' call finishes before the next starts, which is what lets an AFTER clause refer to a
            ' column added by an earlier entry.
            AsegurarColumnaSiFalta(cn, def.Nombre, kv.Key, kv.Value)
        Next
        ' Indices values are full ALTER statements, like Columnas. IndicesUnicos, in the next
        ' loop, gives only a column list per index name.
        For Each kv In def.Indices
            ' Indexes run only after every column step, so an index may cover a column that only
            ' Columnas adds. Example: uq_checadas_id_cliente_movil in checadas covers
            ' id_cliente_movil, which Columnas adds in the previous loop. Running this loop first
            ' would make that ALTER fail with an unknown column on an older table.
            AsegurarIndiceSiFalta(cn, def.Nombre, kv.Key, kv.Value)
        Next
        ' MySQL refuses to add a unique index while the table already holds duplicate values in
        ' those columns, so old duplicate rows make this step throw.
        For Each kv In def.IndicesUnicos
            ' Each value is a String() of column names in index order. Example:
            ' {"usuario_supervisor_id", "id_empleado_real"} for movil_supervisor_empleados makes
            ' the pair unique, not each column on its own. Several definitions give the same index
            ' name both in CreateSql and here, as with uq_empleados_biometria_empleado,
            ' uq_cel_crudo_nube and uq_rh_entrevistador_nombre. On a new table an index of that
            ' name therefore already exists when this step runs.
            AsegurarIndiceUnicoSiFalta(cn, def.Nombre, kv.Key, kv.Value)
        Next
        ' Only six definitions set PostAlterAcciones: prenomina_capturas, conceptos_nomina,
        ' checadas_moviles, movil_supervisores, empresa_configuracion and formularios. The test
        ' lets every other definition end after its index steps. When an action does run, all of
        ' its table's columns, indexes and unique indexes from this definition are already
        ' applied.
        If def.PostAlterAcciones IsNot Nothing Then
            ' The action receives the same open connection and runs synchronously. Any exception
            ' thrown inside propagates unchanged through this method. An action may call back into
            ' AsegurarTabla, as empresa_configuracion's does for the two sync tables. Since the
            ' list is rebuilt on each call, each invocation runs a lambda instance created for
            ' that call.
            def.PostAlterAcciones(cn)
        End If
    End Sub

    ''' <summary>
    ''' Definitions are applied in list order. An exception from any definition stops the loop and
    ''' reaches the caller; only the two steps after the loop are guarded. Order matters where an
    ''' action reads another table, as movil_supervisores does with empleadosreal.
    ''' </summary>
    Public Sub AsegurarTodasLasTablas(cn As MySqlConnection)
        ' The loop gets a freshly built list and applies each entry through the private overload
        ' directly, so the name lookup and its InvalidOperationException play no part here. On an
        ' empty database the tables are created in list order, so sync_vps_estado and
        ' sync_vps_bitacora already exist when empresa_configuracion's action asks for them. The
        ' only nested AsegurarTabla calls during a full pass come from that action.
        For Each def In ObtenerDefinicionesTablas()
            ' When any step fails, the definitions after it are not applied in this call, and the
            ' holiday and mapping steps below do not run. Example: a duplicate id_cliente_movil
            ' already stored in checadas makes the unique-index ALTER throw. Every definition
            ' listed after checadas, such as sucursales_aperturas_diarias and all the rh_* tables,
            ' is then left unapplied until a later startup gets past checadas.
            AsegurarTabla(cn, def)
        Next
        ' Festivos de ley; un fallo aqui no detiene el arranque.
        Try
            ' Date.Today is the local machine date, not UTC. Any exception here is discarded
            ' without being recorded.
            AsegurarFestivosDeLey(cn, Date.Today)
        Catch ex As Exception
        End Try
        ' A failure in this check or in the mapping call is swallowed, and startup continues.
        Try
            ' TABLE_SCHEMA and TABLE_NAME together identify at most one table, so the count is 0
            ' or 1. If no schema is selected on the connection, DATABASE() is NULL, the comparison
            ' matches no row, the count is 0 and the mapping is skipped. The command is disposed
            ' when the Using ends, whether or not an exception is thrown inside it.
            Using cmdHasConceptos As New MySqlCommand(
                "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES " &
                "WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='nomina_fiscal_conceptos_mapeo'", cn)
                ' The mapping step is skipped when the table is absent. COUNT(*) comes back as a
                ' 64-bit value and is converted to Int32.
                If Convert.ToInt32(cmdHasConceptos.ExecuteScalar()) > 0 Then
                    ' This call is made only after every definition has been applied and after the
                    ' holiday step, on the same connection, so every table in the list exists by
                    ' then. An exception from it lands in the empty Catch, like one from the
                    ' check, and leaves no record. Startup then returns normally to the caller of
                    ' AsegurarTodasLasTablas.
                    modCatalogosNominaFiscal.AsegurarMapeoFestivoTrabajado(cn)
                End If
            End Using
        Catch ex As Exception
            ' No-fatal, sigue arranque.
        End Try
    End Sub
End Module ' modEstructuraTablas
