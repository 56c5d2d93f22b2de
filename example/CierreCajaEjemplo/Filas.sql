-- Filas de ejemplo (T-SQL, como las toma SQL Server), en el orden de las columnas de src/Esquema.sql:
-- la empresa 1 y su caja 1 ('001'), el 16/12/2026: dos ventas contado en efectivo (1000 y 500), un egreso en efectivo
-- (300) y un deposito de 1200 en efectivo, con lo que el dia cierra en cero; el cierre de ese dia con su saldo por forma
-- de cobro, y las cotizaciones de dos monedas en dos fechas. scripts/ejemplo.sh las pone antes de cada llamada.
INSERT INTO CAJA VALUES (1, '001', 1);
INSERT INTO COBRADOR VALUES (1);
INSERT INTO MONEDA VALUES (1, 1, 'GS', 'GUARANIES'), (2, 1, 'US', 'DOLARES');
INSERT INTO COTIZACION VALUES (1, '20261215', 1, 1), (1, '20261216', 1, 1), (2, '20261215', 7300, 7400), (2, '20261216', 7350, 7450);
INSERT INTO CLIENTES VALUES (1, 'PEREZ', 'JUAN');
INSERT INTO VENTAS VALUES (1, 1, 'F001', 1000, 0, 0, 0, 1), (2, 1, 'F002', 500, 0, 0, 0, 1);
INSERT INTO TIPOEGRESO VALUES (1, 'GAS', 'GASTOS', '0');
INSERT INTO TIPOFORMACOBRO VALUES (1, 'EFE', 'EFECTIVO'), (2, 'CHE', 'CHEQUE');
INSERT INTO CAJAINGRESOS VALUES (1, 1, 1, 0, 1, NULL, 1, '20261216', '20261216', 'VENTA F001', 1000, 1),
    (2, 1, 1, 0, 1, NULL, 1, '20261216', '20261216', 'VENTA F002', 500, 1);
INSERT INTO CAJAFACTURASCOBRADAS VALUES (1, 1), (2, 2);
INSERT INTO CAJAEGRESOS VALUES (1, 1, 1, 1, 1, 1, '20261216', '20261216', '20261216', 'COMPRA DE INSUMOS', 300, 1);
INSERT INTO BANCO VALUES (1, 'BANCO UNO');
INSERT INTO CUENTABANCARIA VALUES ('100', 1, 1, 1);
INSERT INTO TIPOCREDITO VALUES (1);
INSERT INTO CREDITOS VALUES ('100', 1, 1, 1, 55, '20261216', '20261216', '20261216', 1200, 0, 1);
INSERT INTO CAJACIERRE VALUES (1, 1, 1, '20261216', 7, '20261216', NULL, NULL, NULL, NULL);
INSERT INTO CAJASALDO VALUES (1, 1, 1, 1, 1, 1200), (1, 2, 1, 1, 1, 0);
