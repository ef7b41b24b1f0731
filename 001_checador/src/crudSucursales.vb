''' <summary>Catalogo de sucursales: horario, tolerancias, descanso y reglas de nomina de cada una.</summary>
Public Class crudSucursales
    Inherits FormCatalogo

    Public Sub New()
        ' Tabla picks the table edited and OrdenLista the list order. Each Campo call maps one
        ' column with its label, kind, starting value and, for LISTA or COMBO, its choices.
        Text = "CRUD de sucursales" : Tabla = "sucursales" : OrdenLista = "nombre"
        Campo("nombre", "Nombre")
        Campo("domicilio", "Domicilio")
        Campo("hora_entrada", "Hora de entrada", "HORA", "07:30:00")
        Campo("hora_salida", "Hora de salida", "HORA", "17:00:00")
        Campo("tiempo_retardo", "Minutos para retardo", "ENTERO", 10)
        ' These minute fields are plain integers; the form adds no range limit, so negative values
        ' are not stopped here.
        Campo("entrada_valida_min", "Entrada valida desde (min antes)", "ENTERO", 30)
        Campo("apertura_tolerancia_min", "Tolerancia de apertura (min)", "ENTERO", 15)
        Campo("abre_domingo", "Abre en domingo", "SINO", 0)
        Campo("dia_descanso", "Dia de descanso (0=domingo ... 6=sabado)", "ENTERO", 0)
        Campo("dia_inicio_semana", "Dia de inicio de semana", "ENTERO", 1)
        Campo("dias_trabajados_periodo", "Dias trabajados por periodo", "ENTERO", 6)
        ' For LISTA fields the array holds the offered values, and the fourth argument, here
        ' DIAS_TRABAJADOS, is the starting one.
        Campo("modo_dias_nomina", "Dias que paga la nomina", "LISTA", "DIAS_TRABAJADOS", {"DIAS_TRABAJADOS", "DIAS_PERIODO"})
        Campo("dias_minimos_asistidos_pct", "% minimo de asistencia", "ENTERO", 75)
        ' A COMBO query returns the stored id first and the shown text second. Only periods with
        ' estatus 1 or NULL are offered.
        Campo("id_periodo_default", "Periodo de pago", "COMBO", Nothing, Nothing, "SELECT id, descripcion FROM periodos WHERE IFNULL(estatus,1)=1 ORDER BY descripcion")
        Campo("modo_redondeo_nomina", "Redondeo de la nomina", "LISTA", "TRUNCAR", {"TRUNCAR", "REDONDEAR"})
        ' Works together with modo_redondeo_nomina: with 2 decimals, TRUNCAR or REDONDEAR selects
        ' how nomina amounts are cut to two places.
        Campo("decimales_nomina", "Decimales de la nomina", "ENTERO", 2)
        Campo("valida_salida", "Valida la salida", "SINO", 0)
        Campo("salida_tolerancia_min", "Tolerancia de salida (min)", "ENTERO", 10)
        Campo("valida_comida", "Valida la comida", "SINO", 0)
        Campo("comida_minutos", "Minutos de comida", "ENTERO", 30)
        Campo("comida_tolerancia_min", "Tolerancia de comida (min)", "ENTERO", 5)
        Campo("festivo_pago_doble", "Festivo trabajado paga doble", "SINO", 0)
        Campo("orden_importancia", "Orden", "ENTERO", 0)
        Campo("activo", "Activa", "SINO", 1)
    End Sub
End Class
