-- Sample rows for the central database Dratetor (PostgreSQL behind the SQL Server stand-in),
-- dated from the day they are loaded. imasdtres_id is each parking's id in velmeren;
-- Centro Sur has none.
SET search_path = dbo;
INSERT INTO parking VALUES
 (1, 'Centro Norte', 1, NULL, NULL, 101, NULL, NULL, NULL, NULL),
 (2, 'Centro Sur', 1, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
 (3, 'Saga Plaza', 1, 'saga', 'Equinsa', 103, '127.0.0.1', 'saga_user', 'saga_pass', '1'),
 (4, 'Saga Puerto', 1, 'saga', 'Equinsa', 104, '127.0.0.1', 'saga_user', 'clave_mala', '1'),
 (5, 'Accesos Mercado', 1, '3access', 'ImasDtres', 105, '127.0.0.1', 'access_user', 'access_pass', NULL),
 (6, 'Accesos Estacion', 1, '3access', 'ImasDtres', 106, '127.0.0.9', 'access_user', 'access_pass', NULL),
 (7, 'Antiguo Cerrado', 0, NULL, NULL, 107, NULL, NULL, NULL, NULL),
 (8, 'Gestiones Norte S.L', 1, NULL, NULL, 108, NULL, NULL, NULL, NULL);

INSERT INTO vista_estado_caja VALUES
 ('Centro Norte', 1, 12, 340.5, CURRENT_DATE + time '12:00'),
 ('Centro Norte', 1, 10, 300, CURRENT_DATE - 1 + time '12:00'),
 ('Centro Norte', 1, 8, 120.25, CURRENT_DATE - 10 + time '12:00'),
 ('Centro Sur', 2, 5, 50, CURRENT_DATE + time '12:00'),
 ('Centro Sur', 2, 4, 40, CURRENT_DATE - 3 + time '12:00');

INSERT INTO vista_estado_abonados VALUES
 ('Centro Norte', 1, 20, 45.5, 910, 700, 210, 100, 60, 50),
 ('Centro Sur', 2, 3, 30, 90, 90, 0, 0, 0, 0);

INSERT INTO vista_total VALUES
 (1, 'Ticket', 100, CURRENT_DATE + time '12:00', 0),
 (1, 'APARCAMIENTO', 50, CURRENT_DATE + time '12:00', 0),
 (1, 'ABONADO', 200, CURRENT_DATE + time '12:00', 0),
 (1, 'Ticket', 999, CURRENT_DATE + time '12:00', 1),
 (1, 'OTRO', 30, CURRENT_DATE + time '12:00', 0),
 (1, 'Ticket', 70, CURRENT_DATE - 10 + time '12:00', 0),
 (2, 'Ticket', 25, CURRENT_DATE + time '12:00', 0);

INSERT INTO vista_reservas_final VALUES
 ('TelPark', 'Centro Norte', CURRENT_DATE + time '12:00', CURRENT_DATE + 40 + time '12:00', 200, 1, NULL),
 ('TelPark', 'Centro Norte', CURRENT_DATE + time '12:00', CURRENT_DATE + time '12:00', 100, 1, 1),
 ('Parclick', 'Centro Norte', CURRENT_DATE + time '12:00', CURRENT_DATE + time '12:00', 80, 1, NULL),
 ('TelPark', 'Centro Sur', CURRENT_DATE + time '12:00', CURRENT_DATE + time '12:00', 60, 2, NULL);

-- Yesterday's figures of Accesos Estacion, stored by a run when it could still be reached.
INSERT INTO estado_admin_historico (idparking, fecha, total, rotacion, reserva, abonado_reserva, facturado, frotacion, frotacion_apps, PlazasTotales, ultima_actualizacion, tickets)
VALUES (6, CURRENT_DATE - 1, 0, 0, 0, 0, 40, 40, 0, 90, CURRENT_DATE - 1 + time '23:55', 3);
