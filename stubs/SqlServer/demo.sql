-- Sustituto de SQL Server: una compañía de demostración para el comando de arranque del README.
-- Usuario: demo / demo123, compañía 01, sucursal 01. Las fechas son relativas a hoy (funciones de fecha de SQLite).

INSERT INTO GE_Cia VALUES ('01', 'Dalrenix Demo, S.A.')
INSERT INTO GE_Cia VALUES ('02', 'Comercial del Norte, S.A.')
INSERT INTO GE_Suc VALUES ('01', 'Sucursal Centro', 'MXN', '01')
INSERT INTO GE_Suc VALUES ('02', 'Sucursal Norte', 'MXN', '01')
INSERT INTO GE_Usr VALUES ('demo', 'Usuario Demo', 'demo123', 3)
INSERT INTO GE_UsrXCia VALUES ('demo', '01', '*')
INSERT INTO GE_UsrXCia VALUES ('demo', '02', '*')
INSERT INTO GE_Mon VALUES ('MXN', '$', 0.01)
INSERT INTO GE_Mon VALUES ('USD', 'US$', 0.01)
INSERT INTO GE_Sis VALUES ('MXN', 'BCCT')
INSERT INTO GE_TsaCmb VALUES ('BCCT', 'USD', '2020-01-01', 17.5)
INSERT INTO GE_Um VALUES ('UND', 'Unidad')
INSERT INTO GE_Um VALUES ('CAJ', 'Caja')
INSERT INTO GE_Clt VALUES ('C001', 1, 'Abarrotes La Esquina', 'María', 'López', 'L01', 3, 10)
INSERT INTO GE_Clt VALUES ('C002', 2, 'Tienda El Sol', 'Juan', 'Pérez', 'L01', 3, 20)
INSERT INTO GE_Pvd VALUES ('V001', 'Distribuidora Central')
INSERT INTO GE_Pvd VALUES ('V002', 'Importadora del Golfo')
INSERT INTO GE_Alm VALUES ('01', 'A1', 'Almacén general Centro', 1)
INSERT INTO GE_Alm VALUES ('01', 'A2', 'Bodega Centro', 0)
INSERT INTO GE_Alm VALUES ('02', 'A1', 'Almacén general Norte', 1)
INSERT INTO GE_Dom VALUES ('$VFT', '$THN', 'Miniatura')
INSERT INTO GE_Dom VALUES ('$VFT', '$FRT', 'Frente')
INSERT INTO GE_Dom VALUES ('$IDM', 'ES', 'Español')
INSERT INTO GE_Dom VALUES ('$IDM', 'EN', 'Inglés')
INSERT INTO GE_Dom VALUES ('$FBR', 'F01', 'Cafetalera del Sur')
INSERT INTO GE_Dom VALUES ('ORG', 'NAC', 'Nacional')
INSERT INTO GE_Dom VALUES ('ORG', 'IMP', 'Importado')
INSERT INTO GE_Dom VALUES ('LIN', 'ABA', 'Abarrotes')
INSERT INTO GE_Dom VALUES ('LIN', 'BEB', 'Bebidas')
INSERT INTO GE_Dom VALUES ('PRS', 'BOL', 'Bolsa')
INSERT INTO GE_Dom VALUES ('PRS', 'BOT', 'Botella')
INSERT INTO GE_OpDoc VALUES ('VTA', 'Ventas', 20)
INSERT INTO GE_OpDoc VALUES ('CMP', 'Compras', 30)
INSERT INTO GE_ItmOpDoc VALUES ('VTA', 20, 2, 'FAC')
INSERT INTO GE_ItmOpDoc VALUES ('VTA', 20, 2, 'TKT')
INSERT INTO GE_ItmOpDoc VALUES ('CMP', 30, 3, 'FCP')
INSERT INTO GE_DefCcmp VALUES ('$PMD', 'Costo promedio')
INSERT INTO GE_DefCcmp VALUES ('$UCM', 'Último costo')
INSERT INTO GE_Qry VALUES ('Q01', 'Productos activos', 'Lista de productos activos', 'GE', 0x53454C454354205072642C204473635072642046524F4D2047455F507264205748455245205374507264203D2033)

-- Productos
INSERT INTO GE_Prd VALUES ('P001', 'Café molido 500 g', 'CAFE500', 3, '*', 'UND', '2020-01-01', 1, '2024-01-01', 'demo')
INSERT INTO GE_Prd VALUES ('P002', 'Azúcar refinada 1 kg', 'AZUCAR1K', 3, '*', 'UND', '2020-01-01', 1, '2024-01-01', 'demo')
INSERT INTO GE_Prd VALUES ('P003', 'Aceite vegetal 1 L', 'ACEITE1L', 3, '01', 'UND', '2020-01-01', 1, '2024-01-01', 'demo')
INSERT INTO GE_Prd VALUES ('P004', 'Arroz grano largo 1 kg', 'ARROZ1K', 3, '*', 'UND', '2020-01-01', 1, '2024-01-01', 'demo')
INSERT INTO GE_Prd VALUES ('P005', 'Frijol negro 1 kg', 'FRIJOL1K', 2, '*', 'UND', '2020-01-01', 1, '2024-01-01', 'demo')
INSERT INTO GE_PrdxUm VALUES ('P001', 'UND', 1, 1, 1)
INSERT INTO GE_PrdxUm VALUES ('P001', 'CAJ', 0, 0, 1)
INSERT INTO GE_PrdxUm VALUES ('P002', 'UND', 1, 1, 1)
INSERT INTO GE_PrdxUm VALUES ('P003', 'UND', 1, 1, 1)
INSERT INTO GE_PrdxUm VALUES ('P004', 'UND', 1, 1, 1)
INSERT INTO GE_PrdxUm VALUES ('P005', 'UND', 1, 1, 1)
INSERT INTO GE_PrdXAlt VALUES ('P001', 'UND', 'P004', 'UND')
INSERT INTO GE_PrdXEqu VALUES ('7501000000011', 5, '', 'P001', 'UND')
INSERT INTO GE_PrdXEqu VALUES ('CAF-01', 4, 'F01', 'P001', 'UND')
INSERT INTO GE_PrdXEqu VALUES ('7501000000028', 5, '', 'P002', 'UND')
INSERT INTO GE_PrdxUbi VALUES ('01', 'A1', 'P001', 'Pasillo 1')
INSERT INTO GE_Agp VALUES ('CLS', 70, 'Clasificación comercial')
INSERT INTO GE_Hoj VALUES ('CLS', 'P001', 'ABA-CAF', 'Abarrotes', 'Café', 'Molido', NULL, NULL, NULL)
INSERT INTO GE_Hoj VALUES ('CLS', 'P002', 'ABA-AZU', 'Abarrotes', 'Endulzantes', 'Azúcar', NULL, NULL, NULL)
INSERT INTO GE_DefCat VALUES (70, 'ORG', 'Origen', 'ORG')
INSERT INTO GE_DefCat VALUES (70, 'LIN', 'Línea', 'LIN')
INSERT INTO GE_Cat VALUES (70, 'P001', 'ORG', 'IMP')
INSERT INTO GE_Cat VALUES (70, 'P001', 'LIN', 'BEB')
INSERT INTO GE_Cat VALUES (70, 'P002', 'ORG', 'NAC')
INSERT INTO GE_Cat VALUES (70, 'P002', 'LIN', 'ABA')
INSERT INTO GE_Cat VALUES (70, 'P003', 'LIN', 'ABA')
INSERT INTO GE_Cat VALUES (70, 'P004', 'LIN', 'ABA')
INSERT INTO GE_DefCdu VALUES (70, 'PESO', 'Peso neto')
INSERT INTO GE_DefCdu VALUES (70, 'MARCA', 'Marca')
INSERT INTO GE_Cdu VALUES (70, 'PESO', 'P001', '500 g')
INSERT INTO GE_Cdu VALUES (70, 'MARCA', 'P001', 'Dalrenix')
INSERT INTO GE_DefCmu VALUES (70, 'PRES', 'Presentación', 'PRS')
INSERT INTO GE_Cmu VALUES ('PRES', 'P001', 'BOL')
INSERT INTO GE_Cmu VALUES ('PRES', 'P003', 'BOT')
INSERT INTO GE_DefDscEtd VALUES ('CRT', 'Descripción corta')
INSERT INTO GE_DefDscEtd VALUES ('LRG', 'Descripción larga')
INSERT INTO GE_DscEtd VALUES ('CRT', 'P001', 'ES', 'Café molido tostado medio')
INSERT INTO GE_DscEtd VALUES ('CRT', 'P001', 'EN', 'Medium roast ground coffee')

-- Precios: lista 01 vigente desde hace un año; el café tiene 10% de descuento
INSERT INTO GE_Lprc VALUES ('01', 'Precio público', 'MXN', 3, 1)
INSERT INTO GE_Lprc VALUES ('02', 'Mayoreo', 'MXN', 3, 1)
INSERT INTO GE_VigPrc VALUES ('01', '01', date('now', 'start of year', '-1 year'), '2099-12-31')
INSERT INTO GE_VigPrc VALUES ('02', '01', date('now', 'start of year', '-1 year'), '2099-12-31')
INSERT INTO GE_Prc VALUES ('01', '01', 'P001', 'UND', '', date('now', 'start of year', '-1 year'), 89.50, 10)
INSERT INTO GE_Prc VALUES ('01', '01', 'P001', 'CAJ', '', date('now', 'start of year', '-1 year'), 1020.00, 0)
INSERT INTO GE_Prc VALUES ('01', '01', 'P002', 'UND', '', date('now', 'start of year', '-1 year'), 32.00, 0)
INSERT INTO GE_Prc VALUES ('01', '01', 'P003', 'UND', '', date('now', 'start of year', '-1 year'), 45.90, 0)
INSERT INTO GE_Prc VALUES ('01', '01', 'P004', 'UND', '', date('now', 'start of year', '-1 year'), 28.75, 0)
INSERT INTO GE_Prc VALUES ('01', '01', 'P005', 'UND', '', date('now', 'start of year', '-1 year'), 36.40, 0)
INSERT INTO GE_Prc VALUES ('02', '01', 'P001', 'UND', '', date('now', 'start of year', '-1 year'), 80.00, 0)
INSERT INTO GE_Prc VALUES ('02', '01', 'P002', 'UND', '', date('now', 'start of year', '-1 year'), 29.00, 0)

-- Fotos (blancas) de miniatura
INSERT INTO GE_Fot VALUES (70, 'P001', '$THN', 0x89504E470D0A1A0A0000000D49484452000000010000000108060000001F15C4890000000D4944415478DA63F8FFFF3F0005FE02FEA7A9A0A20000000049454E44AE426082, '2024-01-01', 'demo')
INSERT INTO GE_Fot VALUES (70, 'P002', '$THN', 0x89504E470D0A1A0A0000000D49484452000000010000000108060000001F15C4890000000D4944415478DA63F8FFFF3F0005FE02FEA7A9A0A20000000049454E44AE426082, '2024-01-01', 'demo')

-- Periodos contables: del mes de hace 13 meses al mes siguiente
INSERT INTO GE_PerCtb
SELECT date('now', 'start of month', (-n) || ' months'), date('now', 'start of month', (-n) || ' months'),
       datetime(date('now', 'start of month', (-n) || ' months', '+1 month', '-1 day'), '+86399 seconds')
  FROM (SELECT -1 n UNION ALL SELECT 0 UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4 UNION ALL SELECT 5
        UNION ALL SELECT 6 UNION ALL SELECT 7 UNION ALL SELECT 8 UNION ALL SELECT 9 UNION ALL SELECT 10 UNION ALL SELECT 11 UNION ALL SELECT 12 UNION ALL SELECT 13) Mes

-- Ventas de los últimos 4 meses (días 1, 8 y 15 de cada mes y los últimos 3 días) y compras el día 2 de cada mes
INSERT INTO GE_HstClt
SELECT Suc.Cia, Suc.Suc, Prd.Prd, 2, 'FAC', Dia.F, 'MXN', 'UND', (Prd.n + Dia.d) % 7 + 1, ((Prd.n + Dia.d) % 7 + 1) * Prd.Prc, 0, 0, 'C001'
  FROM (SELECT 'P001' Prd, 1 n, 89.5 Prc UNION ALL SELECT 'P002', 2, 32 UNION ALL SELECT 'P003', 3, 45.9 UNION ALL SELECT 'P004', 4, 28.75) Prd,
       (SELECT '01' Cia, '01' Suc UNION ALL SELECT '02', '02') Suc,
       (SELECT date('now', 'start of month', '-' || m.m || ' months', '+' || d.d || ' days') F, m.m * 3 + d.d d
          FROM (SELECT 0 m UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3) m,
               (SELECT 0 d UNION ALL SELECT 7 UNION ALL SELECT 14) d
         UNION ALL SELECT date('now', '-1 days'), 1 UNION ALL SELECT date('now', '-2 days'), 2 UNION ALL SELECT date('now', '-3 days'), 3) Dia
 WHERE Dia.F <= date('now')
INSERT INTO GE_HstPvd
SELECT Suc.Cia, Suc.Suc, Prd.Prd, 3, 'FCP', date('now', 'start of month', '-' || m.m || ' months', '+1 days'), 'MXN', 'UND', 20 + Prd.n, (20 + Prd.n) * Prd.Cst, 0, 0, 0, 'V001'
  FROM (SELECT 'P001' Prd, 1 n, 60 Cst UNION ALL SELECT 'P002', 2, 20 UNION ALL SELECT 'P003', 3, 30 UNION ALL SELECT 'P004', 4, 18) Prd,
       (SELECT '01' Cia, '01' Suc UNION ALL SELECT '02', '02') Suc,
       (SELECT 0 m UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3) m

-- Existencias y parámetros de inventario
INSERT INTO GE_IvnAlm VALUES ('01', 'A1', 'P001', 'UND', 40, 0, 5, 0, 2, 10, 0, 1, date('now', 'start of month'), date('now', '-1 days'))
INSERT INTO GE_IvnAlm VALUES ('01', 'A2', 'P001', 'UND', 24, 0, 0, 0, 0, 0, 0, 0, date('now', 'start of month'), NULL)
INSERT INTO GE_IvnAlm VALUES ('01', 'A1', 'P002', 'UND', 55, 0, 0, 0, 0, 0, 0, 0, date('now', 'start of month'), date('now', '-1 days'))
INSERT INTO GE_IvnAlm VALUES ('01', 'A1', 'P003', 'UND', 18, 0, 0, 0, 0, 0, 0, 0, date('now', 'start of month'), date('now', '-2 days'))
INSERT INTO GE_IvnAlm VALUES ('02', 'A1', 'P001', 'UND', 12, 0, 0, 0, 1, 0, 0, 0, date('now', 'start of month'), date('now', '-1 days'))
INSERT INTO GE_IvnAlm VALUES ('02', 'A1', 'P004', 'UND', 30, 0, 0, 0, 0, 0, 0, 0, date('now', 'start of month'), date('now', '-3 days'))
INSERT INTO GE_PrdxSuc VALUES ('01', 'P001', 10, 100, 20)
INSERT INTO GE_PrdxSuc VALUES ('02', 'P001', 5, 50, 10)

-- Costos promedio al inicio de cada uno de los últimos meses
INSERT INTO GE_Ccmp
SELECT Suc.Cia, Suc.Suc, Prd.Prd, '$PMD', date('now', 'start of month', '-' || m.m || ' months'), 1, Prd.Cst, Prd.Cst, Prd.Cst / 17.5, 20, 100 + m.m, 1, 'MXN', 'USD', 'MXN', 1, 17.5, 'UND'
  FROM (SELECT 'P001' Prd, 60 Cst UNION ALL SELECT 'P002', 20 UNION ALL SELECT 'P003', 30 UNION ALL SELECT 'P004', 18) Prd,
       (SELECT '01' Cia, '01' Suc UNION ALL SELECT '02', '02') Suc,
       (SELECT 0 m UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3) m
INSERT INTO GE_EncPFA VALUES (100, 'V001')
INSERT INTO GE_EncPFA VALUES (101, 'V001')
INSERT INTO GE_EncPFA VALUES (102, 'V002')
INSERT INTO GE_EncPFA VALUES (103, 'V002')

-- Cuentas por cobrar y por pagar
INSERT INTO GE_MovCC VALUES ('01', 'CLI', 'C001', 'MXN', 15200, date('now', '-10 days'))
INSERT INTO GE_MovCC VALUES ('01', 'CLI', 'C002', 'MXN', 8300, date('now', '+20 days'))
INSERT INTO GE_MovCP VALUES ('01', 'PRV', 'V001', 'MXN', 22000, date('now', '-5 days'))
INSERT INTO GE_MovCP VALUES ('01', 'PRV', 'V002', 'USD', 1200, date('now', '+15 days'))

-- Mesas del restaurante de la sucursal 01 y una cuenta abierta en la mesa 1
INSERT INTO GE_VD_Asrv VALUES ('01', 'T', 'Terraza', 33023, 0)
INSERT INTO GE_VD_Msa VALUES ('01', 1, 'T', 'Mesa 1', 0)
INSERT INTO GE_VD_Msa VALUES ('01', 2, 'T', 'Mesa 2', 0)
INSERT INTO GE_EncCPD VALUES (5001, 'Cuenta mesa 1')
INSERT INTO GE_DetPP VALUES (5001, 1, 'P001', 2)
INSERT INTO GE_DetPP VALUES (5001, 2, 'P002', 1)
INSERT INTO GE_ZItfT VALUES ('GE_EncCPD', 'Msa', 5001, '1')
