-- Sample data for a try of Kepler › Bono de cajeros on the stand-in (week 2026-03-07 .. 2026-03-13,
-- branch S1): Ana works five complete days; Luis is short 60.00 on one shift.
INSERT INTO k95.pos95cajero VALUES ('C1', 'ANA PEREZ'), ('C2', 'LUIS ROJAS');
INSERT INTO k95.pos95caja VALUES ('S1', 'CAJA1'), ('S1', 'CAJA2');
INSERT INTO k95.pos95cortes SELECT 'S1', 'CAJA1', 'A' || d, DATE '2026-03-07' + d, 50, 0, 100, 420, 400, 25000 FROM generate_series(0, 4) d;
INSERT INTO k95.pos95cortes SELECT 'S1', 'CAJA2', 'B' || d, DATE '2026-03-07' + d, 20, CASE WHEN d = 2 THEN -60 ELSE 0 END, 80, 200, 200, 15000 FROM generate_series(0, 4) d;
INSERT INTO k95.pos95historico SELECT 'S1', 'CAJA1', 'A' || d, 'CIE', 0, 'SUP', '21:00', DATE '2026-03-07' + d, 'C1' FROM generate_series(0, 4) d;
INSERT INTO k95.pos95historico SELECT 'S1', 'CAJA2', 'B' || d, 'CIE', 0, 'SUP', '21:00', DATE '2026-03-07' + d, 'C2' FROM generate_series(0, 4) d;
INSERT INTO k95.kdconfig VALUES ('BONOCAJA', 'BONO_DEV', '150');
