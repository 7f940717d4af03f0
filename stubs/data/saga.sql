-- Sample equipment database saga of the SQL Server parkings (PostgreSQL behind the SQL Server
-- stand-in, schema dbo), dated from the day it is loaded.
CREATE SCHEMA dbo;
SET search_path = dbo;
CREATE TABLE zon (cod int, pla int, des varchar(50));
CREATE TABLE plazon (cod int, pla int, plaocu int);
CREATE TABLE grupro (cod int, des varchar(50), codtipsop int);
CREATE TABLE cob (cod int, codins int, fechor timestamp, codforpag int, tipapa int, mos varchar(50), tipdoc char(1));
CREATE TABLE detcob (codins int, codcob int, codgrupro int, imptot numeric(10,2), codtipcon int);
CREATE TABLE cli (cod int);
CREATE TABLE proencir (idepro int, codgrupro int, estpre int, indestpag int, codcli int);
CREATE TABLE renpro (idepro int, imppencob numeric(10,2), codcobpen int, codforpag int, initra timestamp, fintra timestamp);
CREATE TABLE entsal (codgrupro int, imp numeric(10,2), fechor timestamp);
CREATE TABLE inc (codtipinc int, fechor timestamp);

INSERT INTO zon VALUES (1, 100, 'ROTACION'), (2, 50, 'ABONADOS');
INSERT INTO plazon VALUES (1, 100, 60);
INSERT INTO inc VALUES (7, CURRENT_DATE - 1 + time '08:00'), (159, CURRENT_DATE + time '00:30');
INSERT INTO grupro VALUES (1, 'ROTACION', 0), (2, 'ABONO MENSUAL', 0), (3, 'Reserva web', 0),
 (4, 'LAVADO', 0), (5, 'EasyPark app', 16), (6, 'ElParking (bonos)', 16), (7, 'Telpark pagos', 0);

-- Charges: today (cash at the manual till, card at the ATM, a subscription, a platform
-- payment), yesterday (one of them a car wash) and ten days ago.
INSERT INTO cob VALUES
 (1, 1, CURRENT_DATE + time '00:10', 0, 4, 'Caja', 'S'),
 (2, 1, CURRENT_DATE + time '00:20', 1, 7, 'Cajero', 'S'),
 (3, 1, CURRENT_DATE + time '00:30', 2, 7, 'Cajero', 'F'),
 (4, 1, CURRENT_DATE + time '00:40', 5, 4, 'Telpark', 'S'),
 (5, 1, CURRENT_DATE - 1 + time '12:00', 0, 4, 'Caja', 'S'),
 (6, 1, CURRENT_DATE - 1 + time '13:00', 1, 7, 'Cajero', 'S'),
 (7, 1, CURRENT_DATE - 10 + time '12:00', 2, 7, 'Cajero', 'S');
INSERT INTO detcob VALUES
 (1, 1, 1, 12.50, 1), (1, 2, 1, 8.00, 1), (1, 3, 2, 45.00, 9), (1, 4, 7, 20.00, 1),
 (1, 5, 1, 7.00, 1), (1, 6, 4, 5.00, 1), (1, 7, 1, 30.00, 1);

-- Cars present (estpre 3, not paid on exit): three of rotation, one subscriber, one booking.
INSERT INTO cli VALUES (1), (2);
INSERT INTO proencir VALUES
 (1, 1, 3, 0, NULL), (2, 1, 3, 0, NULL), (3, 5, 3, 0, NULL), (4, 2, 3, 0, 1), (5, 3, 3, 0, NULL),
 (6, 1, 1, 0, NULL), (7, 1, 3, 1, NULL), (8, 2, 1, 0, 2), (9, 2, 1, 0, 2);

-- Subscription periods covering today and the 15th of every month of the last ten days, and
-- one that ended before.
INSERT INTO renpro
SELECT idepro, imppencob, codcobpen, codforpag,
       date_trunc('month', CURRENT_DATE - 10) - interval '1 month', date_trunc('month', CURRENT_DATE) + interval '2 months'
FROM (VALUES (4, 60.00, 1, 0), (8, 40.00, NULL, 4), (9, 30.00, NULL, 3), (9, 0.50, NULL, 0), (9, 15.00, NULL, 1))
     AS r (idepro, imppencob, codcobpen, codforpag);
INSERT INTO renpro VALUES (8, 25.00, NULL, 1, date_trunc('month', CURRENT_DATE - 10) - interval '90 days', date_trunc('month', CURRENT_DATE - 10) - interval '30 days');

-- App entries (codtipsop 16): two today, one of 500 or more, one of a bonos group, one
-- yesterday, and one of a group that is not an app.
INSERT INTO entsal VALUES
 (5, 6.00, CURRENT_DATE + time '00:10'), (5, 4.50, CURRENT_DATE + time '00:20'), (5, 600.00, CURRENT_DATE + time '00:30'),
 (6, 9.00, CURRENT_DATE + time '00:40'), (5, 3.00, CURRENT_DATE - 1 + time '12:00'), (1, 5.00, CURRENT_DATE + time '00:50');
