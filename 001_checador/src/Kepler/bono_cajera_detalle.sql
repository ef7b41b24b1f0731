-- Bono de cajeras: un renglón por corte de caja (apertura) de las fechas @ini..@fin, con la cajera
-- que lo cerró (movimiento CIE). descontar es el faltante que pasa de la tolerancia TOL_FALT.
WITH p AS (SELECT trim(c2) AS cve, trim(c3) AS val FROM k95.kdconfig WHERE c1 = 'BONOCAJA'),
     par AS (SELECT coalesce((SELECT val FROM p WHERE cve = 'TOL_FALT' limit 1), '10')::numeric AS tol_falt)
SELECT trim(h.k_cajero) AS cajera, o.k_fecha::date AS fecha, trim(o.k_sucursal) AS sucursal, trim(o.k_caja) AS caja,
       trim(o.k_folio_apertura) AS apertura, coalesce(o.k_dev, 0) AS devoluciones, coalesce(o.k_total_diferencia, 0) AS falsob,
       coalesce(o.k_clientes, 0) AS clientes, coalesce(o.k_renglones, 0) AS renglones, coalesce(o.k_partidas, 0) AS partidas,
       coalesce(o.k_venta, 0) AS venta,
       CASE WHEN -coalesce(o.k_total_diferencia, 0) > par.tol_falt THEN -o.k_total_diferencia ELSE 0 END AS descontar
FROM k95.pos95cortes o
JOIN k95.pos95historico h ON h.k_sucursal = o.k_sucursal AND h.k_caja = o.k_caja
     AND h.k_folio_apertura = o.k_folio_apertura AND h.k_tipomovimiento = 'CIE'
CROSS JOIN par
WHERE o.k_fecha >= @ini AND o.k_fecha < @fin + 1 AND (@suc = '' OR o.k_sucursal = @suc)
  AND (@cajera = '' OR trim(h.k_cajero) = @cajera)
ORDER BY 1, 2, 4
