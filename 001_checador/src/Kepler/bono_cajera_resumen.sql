-- Bono de cajeras: un renglón por cajera con sus cortes de @ini..@fin. Los parámetros salen de
-- k95.kdconfig (c1 = 'BONOCAJA'); el valor después de cada "limit 1)," es el de omisión.
--   bono_devoluciones: BONO_DEV si las devoluciones no pasan de MAX_DEV.
--   bono_falsob:       BONO_FALSOB si ningún corte quedó corto por más de TOL_FALT.
--   bono_partidas:     BONO_PARTIDAS si el promedio de partidas por cliente llega a MIN_PARTIDAS.
--   total:             la suma de los tres, o 0 con menos de MIN_DIAS días trabajados.
WITH p AS (SELECT trim(c2) AS cve, trim(c3) AS val FROM k95.kdconfig WHERE c1 = 'BONOCAJA'),
     par AS (SELECT coalesce((SELECT val FROM p WHERE cve = 'TOL_FALT' limit 1), '10')::numeric AS tol_falt,
                    coalesce((SELECT val FROM p WHERE cve = 'MIN_DIAS' limit 1), '5')::numeric AS min_dias,
                    coalesce((SELECT val FROM p WHERE cve = 'BONO_FALSOB' limit 1), '100')::numeric AS bono_falsob,
                    coalesce((SELECT val FROM p WHERE cve = 'MAX_DEV' limit 1), '500')::numeric AS max_dev,
                    coalesce((SELECT val FROM p WHERE cve = 'BONO_DEV' limit 1), '100')::numeric AS bono_dev,
                    coalesce((SELECT val FROM p WHERE cve = 'MIN_PARTIDAS' limit 1), '3')::numeric AS min_partidas,
                    coalesce((SELECT val FROM p WHERE cve = 'BONO_PARTIDAS' limit 1), '100')::numeric AS bono_partidas),
     cortes AS (
        SELECT trim(h.k_cajero) AS cajera, o.k_fecha::date AS fecha, coalesce(o.k_dev, 0) AS devoluciones,
               coalesce(o.k_total_diferencia, 0) AS falsob, coalesce(o.k_clientes, 0) AS clientes,
               coalesce(o.k_partidas, 0) AS partidas, coalesce(o.k_venta, 0) AS venta,
               CASE WHEN -coalesce(o.k_total_diferencia, 0) > par.tol_falt THEN -o.k_total_diferencia ELSE 0 END AS descontar
        FROM k95.pos95cortes o
        JOIN k95.pos95historico h ON h.k_sucursal = o.k_sucursal AND h.k_caja = o.k_caja
             AND h.k_folio_apertura = o.k_folio_apertura AND h.k_tipomovimiento = 'CIE'
        CROSS JOIN par
        WHERE o.k_fecha >= @ini AND o.k_fecha < @fin + 1 AND (@suc = '' OR o.k_sucursal = @suc)
          AND (@cajera = '' OR trim(h.k_cajero) = @cajera)),
     suma AS (
        SELECT c.cajera, count(DISTINCT c.fecha) AS dias, sum(c.devoluciones) AS devoluciones, sum(c.falsob) AS falsob,
               sum(c.clientes) AS clientes, round(sum(c.partidas)::numeric / nullif(sum(c.clientes), 0), 2) AS promedio_partidas,
               sum(c.venta) AS venta, sum(c.descontar) AS descontar
        FROM cortes c GROUP BY c.cajera),
     bono AS (
        SELECT s.*, CASE WHEN s.devoluciones <= par.max_dev THEN par.bono_dev ELSE 0 END AS bono_devoluciones,
               CASE WHEN s.descontar = 0 THEN par.bono_falsob ELSE 0 END AS bono_falsob,
               CASE WHEN coalesce(s.promedio_partidas, 0) >= par.min_partidas THEN par.bono_partidas ELSE 0 END AS bono_partidas,
               s.dias < par.min_dias AS coja
        FROM suma s CROSS JOIN par)
SELECT b.cajera, trim(coalesce(k.k_nombre, '')) AS nombre, b.dias, b.devoluciones, b.falsob, b.clientes,
       coalesce(b.promedio_partidas, 0) AS promedio_partidas, b.venta,
       b.bono_devoluciones, b.bono_falsob, b.bono_partidas,
       CASE WHEN b.coja THEN 0 ELSE b.bono_devoluciones + b.bono_falsob + b.bono_partidas END AS total,
       b.descontar,
       coalesce(nullif(concat_ws(' - ', CASE WHEN b.coja THEN 'Solo ' || b.dias || ' dias' END,
                                        CASE WHEN b.bono_devoluciones = 0 THEN 'Devoluciones' END,
                                        CASE WHEN b.bono_falsob = 0 THEN 'Faltante' END,
                                        CASE WHEN b.bono_partidas = 0 THEN 'Partidas' END), ''), 'Completo') AS porque
FROM bono b LEFT JOIN k95.pos95cajero k ON trim(k.k_cajero) = b.cajera
ORDER BY 1
