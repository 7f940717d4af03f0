-- Sample MariaDB databases, dated from the day they are loaded: the booking databases velmeren
-- and parkapp, and the equipment database 3access of the MySQL parkings.
DROP DATABASE IF EXISTS velmeren;
DROP DATABASE IF EXISTS parkapp;
DROP DATABASE IF EXISTS 3access;
CREATE DATABASE velmeren CHARACTER SET utf8mb4;
CREATE DATABASE parkapp CHARACTER SET utf8mb4;
CREATE DATABASE 3access CHARACTER SET utf8mb4;
CREATE OR REPLACE USER 'estado_caja'@'%' IDENTIFIED BY 'estado_caja_pw';
CREATE OR REPLACE USER 'access_user'@'%' IDENTIFIED BY 'access_pass';
GRANT SELECT ON velmeren.* TO 'estado_caja'@'%';
GRANT SELECT ON parkapp.* TO 'estado_caja'@'%';
GRANT SELECT ON 3access.* TO 'access_user'@'%';

USE velmeren;
CREATE TABLE parkings (id INT PRIMARY KEY, name VARCHAR(100));
CREATE TABLE access_operations (id INT PRIMARY KEY, start_datetime DATETIME, end_datetime DATETIME, price DECIMAL(10,2), id_booking INT);
CREATE TABLE access (id INT PRIMARY KEY, id_access_operation INT, id_parking INT, id_access_direction INT);
CREATE TABLE access_credentials (id INT PRIMARY KEY, id_access INT, number VARCHAR(20), type VARCHAR(20));
CREATE TABLE access_extra_fields (id INT PRIMARY KEY, id_access INT, field_name VARCHAR(50), value VARCHAR(50));
INSERT INTO parkings VALUES (101, 'Centro Norte'), (102, 'Centro Sur'), (103, 'Saga Plaza'), (104, 'Saga Puerto'), (105, 'Accesos Mercado'), (106, 'Accesos Estacion');
-- App exits paid through an app: today at 105 (two, one of 500 or more, one of a booking, one
-- an entry) and at 101, and yesterday at 105.
INSERT INTO access_operations VALUES
 (1, CURDATE() + INTERVAL 9 HOUR, CURDATE() + INTERVAL 11 HOUR, 4.50, NULL),
 (2, CURDATE() + INTERVAL 10 HOUR, CURDATE() + INTERVAL 12 HOUR, 3.00, NULL),
 (3, CURDATE() + INTERVAL 10 HOUR, CURDATE() + INTERVAL 12 HOUR, 600.00, NULL),
 (4, CURDATE() + INTERVAL 10 HOUR, CURDATE() + INTERVAL 12 HOUR, 5.00, 9),
 (5, CURDATE() - INTERVAL 1 DAY + INTERVAL 9 HOUR, CURDATE() - INTERVAL 1 DAY + INTERVAL 11 HOUR, 2.00, NULL),
 (6, CURDATE() + INTERVAL 9 HOUR, CURDATE() + INTERVAL 11 HOUR, 7.00, NULL),
 (7, CURDATE() + INTERVAL 9 HOUR, CURDATE() + INTERVAL 11 HOUR, 6.00, NULL);
INSERT INTO access VALUES (1, 1, 105, 2), (2, 2, 105, 2), (3, 3, 105, 2), (4, 4, 105, 2), (5, 5, 105, 2), (6, 6, 105, 1), (7, 7, 101, 2);
INSERT INTO access_credentials SELECT id, id, CONCAT('PLATE', id), 'plate' FROM access;
INSERT INTO access_extra_fields SELECT id, id, 'externally_validated_by', IF(id = 2, 'easypark', IF(id = 7, 'elparking', 'local_app')) FROM access;

USE parkapp;
CREATE TABLE complete_bookings (id INT PRIMARY KEY, id_parking INT, id_operator INT, operator VARCHAR(50), start_datetime DATETIME, end_datetime DATETIME, final_price DECIMAL(10,2), id_booking_state INT);
INSERT INTO complete_bookings VALUES
 (1, 101, 1, 'Elparking', CURDATE() + INTERVAL 9 HOUR, CURDATE() + INTERVAL 12 HOUR, 100.00, 2),
 (2, 103, 2, 'Parclick', CURDATE() + INTERVAL 9 HOUR, CURDATE() + INTERVAL 12 HOUR, 50.00, 2),
 (3, 103, 3, 'TelPark', CURDATE() + INTERVAL 9 HOUR, CURDATE() + INTERVAL 12 HOUR, 20.00, 2),
 (4, 105, NULL, NULL, CURDATE() + INTERVAL 9 HOUR, CURDATE() + INTERVAL 12 HOUR, 40.00, 2),
 (5, 103, 2, 'Parclick', CURDATE() + INTERVAL 9 HOUR, CURDATE() + INTERVAL 12 HOUR, 100.00, 3);

USE 3access;
CREATE TABLE terminal (te_id INT PRIMARY KEY, te_type INT);
CREATE TABLE zone (zo_id INT PRIMARY KEY, zo_capacity INT);
CREATE TABLE payment (pa_id INT PRIMARY KEY, pa_datetime DATETIME, pa_amount DECIMAL(10,2), pa_method INT, pa_te_id INT);
CREATE TABLE payment_product (ppr_id INT PRIMARY KEY, ppr_pa_id INT, ppr_pr_desc VARCHAR(200));
CREATE TABLE presentCredential (pc_id INT PRIMARY KEY, pc_cr_id INT);
CREATE TABLE client (cl_id INT PRIMARY KEY, cl_deleted INT, cl_active INT, cl_expirationDate DATETIME);
CREATE TABLE account (acc_id INT PRIMARY KEY, acc_cl_id INT, acc_deleted INT, acc_active INT, acc_type INT, acc_fa_id INT, acc_paymentDueDate DATETIME, acc_paymentMethod INT);
CREATE TABLE fare (fa_id INT PRIMARY KEY, fa_type INT);
CREATE TABLE farePeriod (fap_id INT PRIMARY KEY, fap_fa_id INT, fap_cost DECIMAL(10,2));
CREATE TABLE account_bays_unspecified (abu_id INT PRIMARY KEY, abu_acc_id INT, abu_number INT);
CREATE TABLE occupationSignalLog (osl_id INT PRIMARY KEY, osl_datetime DATETIME, osl_occupationSignalFull INT);
INSERT INTO terminal VALUES (1, 2), (2, 1);
INSERT INTO zone VALUES (1, 80), (2, 40);
-- Stays and subscription renewals (Spanish, English, French) today, yesterday and ten days ago;
-- yesterday's stay has two product rows.
INSERT INTO payment VALUES
 (1, CURDATE() + INTERVAL 10 MINUTE, 15.00, 1, 1),
 (2, CURDATE() + INTERVAL 20 MINUTE, 8.00, 2, 2),
 (3, CURDATE() + INTERVAL 30 MINUTE, 50.00, 8, 2),
 (4, CURDATE() + INTERVAL 40 MINUTE, 30.00, 3, 1),
 (5, CURDATE() - INTERVAL 1 DAY + INTERVAL 12 HOUR, 12.00, 1, 1),
 (6, CURDATE() - INTERVAL 1 DAY + INTERVAL 13 HOUR, 40.00, 2, 2),
 (7, CURDATE() - INTERVAL 10 DAY + INTERVAL 12 HOUR, 9.00, 1, 1);
INSERT INTO payment_product VALUES
 (1, 1, 'Estancia 2 horas'), (2, 2, 'Estancia'), (3, 3, 'Actualización suscripción mensual'),
 (4, 4, 'Monthly subscription update'), (5, 5, 'Estancia'), (6, 6, 'Mise à jour abonnement'), (7, 7, 'Estancia'), (8, 5, 'Lavado');
INSERT INTO presentCredential VALUES (1, NULL), (2, NULL), (3, NULL), (4, 7);
-- Subscribers: one paid ahead, one due by bank charge (two bays), one due at the till, and a
-- deleted client.
INSERT INTO client VALUES (1, 0, 1, NULL), (2, 0, 1, CURDATE() + INTERVAL 30 DAY), (3, 1, 1, NULL);
INSERT INTO fare VALUES (1, 2), (2, 2), (3, 1);
INSERT INTO farePeriod VALUES (1, 1, 50.00), (2, 2, 70.00), (3, 3, 20.00);
INSERT INTO account VALUES
 (1, 1, 0, 1, 4, 1, CURDATE() + INTERVAL 5 DAY, 1),
 (2, 2, 0, 1, 4, 2, CURDATE() - INTERVAL 3 DAY, 8),
 (3, 2, 0, 1, 4, 1, CURDATE() - INTERVAL 3 DAY, 1),
 (4, 3, 0, 1, 4, 1, CURDATE() - INTERVAL 3 DAY, 1);
INSERT INTO account_bays_unspecified VALUES (1, 2, 2);
INSERT INTO occupationSignalLog VALUES (1, CURDATE() - INTERVAL 1 DAY, 1), (2, CURDATE() + INTERVAL 5 MINUTE, 0);
