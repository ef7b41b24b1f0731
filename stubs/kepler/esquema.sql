-- STAND-IN for the point-of-sale (Kepler) PostgreSQL database, schema k95, which belongs to
-- another program and cannot be had: only the tables and columns that modKepler and the two
-- bono_cajera_*.sql queries read. Loaded by stubs/kepler/iniciar.sh.
DROP SCHEMA IF EXISTS k95 CASCADE;
CREATE SCHEMA k95;
CREATE TABLE k95.pos95cajero (k_cajero varchar(10) PRIMARY KEY, k_nombre varchar(60));
CREATE TABLE k95.pos95caja (k_sucursal varchar(10), k_caja varchar(10), PRIMARY KEY (k_sucursal, k_caja));
-- Un corte por apertura de caja: devoluciones, diferencia (faltante < 0 / sobrante > 0), clientes, renglones, partidas y venta.
CREATE TABLE k95.pos95cortes (k_sucursal varchar(10), k_caja varchar(10), k_folio_apertura varchar(20), k_fecha date,
    k_dev numeric(12,2), k_total_diferencia numeric(12,2), k_clientes int, k_renglones int, k_partidas int, k_venta numeric(14,2));
-- Movimientos de caja: CIE (cierre, con la cajera), DEP (deposito), COB (cobro).
CREATE TABLE k95.pos95historico (k_sucursal varchar(10), k_caja varchar(10), k_folio_apertura varchar(20), k_tipomovimiento varchar(5),
    k_monto numeric(12,2), k_supervisor varchar(30), k_hora varchar(8), k_fecha date, k_cajero varchar(10));
-- Documentos (tabla generica de Kepler): solo las columnas que se leen.
CREATE TABLE k95.kdm1 (c1 varchar(10), c2 varchar(2), c3 varchar(2), c4 varchar(4), c5 varchar(4), c6 varchar(20), c9 date,
    c16 numeric(12,2), c36 varchar(2), c37 varchar(4), c38 varchar(4), c39 varchar(20), c43 varchar(2), c67 varchar(30), c69 varchar(8));
CREATE TABLE k95.kdconfig (c1 varchar(20), c2 varchar(30), c3 varchar(60));
DO $$ BEGIN
  FOR a IN 20..35 LOOP
    EXECUTE format('CREATE TABLE k95.pos95m2_%s (k_sucursal varchar(10), k_caja varchar(10), k_genero varchar(2), k_naturaleza varchar(2), k_grupo varchar(4), k_tipo varchar(4), k_folio varchar(20), k_tipomov varchar(5))', a);
  END LOOP;
END $$;
