-- Central database Dratetor: the tables that Estado caja reads and writes. The four vista_*
-- objects are views whose sources live outside this program; here each is a table with the
-- columns the program reads.
CREATE TABLE parking (
    idparking int PRIMARY KEY,
    nombre varchar(100) NOT NULL,
    activo int NOT NULL,
    connectionstring2 varchar(200) NULL,
    equipos varchar(50) NULL,
    imasdtres_id int NULL,
    ip varchar(50) NULL,
    bbdd_user varchar(50) NULL,
    bbdd_pass varchar(50) NULL,
    equinsa_codins varchar(20) NULL
);

CREATE TABLE estado_admin (
    idparking int NOT NULL,
    ultima_actualizacion datetime NOT NULL,
    total int, rotacion int, reserva int, abonado_reserva int,
    facturado float, efectivo float, tarjeta float, otros float, caja float, atm float,
    abonos int, media float, total_cobrar float, cobrado float, pendiente float,
    pendiente_caja float, pendiente_trans float, pendiente_banco float,
    frotacion float, frotacion_apps float, PlazasTotales int, estado varchar(20), tickets int
);

CREATE TABLE estado_admin_mes (
    idparking int NOT NULL,
    mes int NOT NULL,
    anio int NOT NULL,
    ultima_actualizacion datetime NOT NULL,
    facturado float, abonados float, frotacion float, rotacion_apps float, reservas float,
    PRIMARY KEY (idparking, mes, anio)
);

CREATE TABLE estado_admin_historico (
    idparking int NOT NULL,
    fecha date NOT NULL,
    total int, rotacion int, reserva int, abonado_reserva int,
    facturado float, frotacion float, frotacion_apps float, PlazasTotales int,
    ultima_actualizacion datetime NOT NULL, tickets int,
    PRIMARY KEY (idparking, fecha)
);

CREATE TABLE vista_estado_caja (
    Parking varchar(100), idparking int, [Número total de coches] int, [Total facturado] float,
    Ultima_actualizacion datetime
);

CREATE TABLE vista_estado_abonados (
    PARKING varchar(100), idparking int, ABONOS int, MEDIA float, [TOTAL A COBRAR] float,
    COBRADO float, PENDIENTE float, [PENDIENTE CAJA] float, [PENDIENTE TRANSFERENCIA] float,
    [PENDIENTE CARGO EN CUENTA] float
);

CREATE TABLE vista_total (
    idparking int, concepto varchar(50), importe float, fecha datetime, pendiente float
);

CREATE TABLE vista_reservas_final (
    empresa varchar(50), nombre varchar(100), fecha_correo datetime, salida datetime,
    Importe float, idparking int, anulada int
);
