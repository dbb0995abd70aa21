-- Filas de ejemplo para el sustituto de SQL Server (stubs/sqlserver.py): la empresa 1.
INSERT INTO SUCURSAL (CODSUCURSAL, CODEMPRESA, DESSUCURSAL) VALUES (1, 1, 'Casa Central'), (2, 1, 'Sucursal Norte');
INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, DESCOMPROBANTE) VALUES (1, 1, 'Factura'), (2, 1, 'Boleta');
INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, NOMBRE, APELLIDO) VALUES (1, 1, 'C-001', 'Juan', 'Perez'), (2, 1, 'C-002', 'Ana', 'Gomez');
