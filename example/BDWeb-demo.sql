-- Demo tickets of branch 001, dated 2026-12-01 (ticket numbers in the README).
INSERT INTO WebCta VALUES ('000101', '001', '20261201 12:00:00', 107.50, 0, 107.50, 17.20, 124.70, 0, 1, 107.50, 0, '', '01', '', '1');
INSERT INTO WebCdx VALUES ('000101', '1001', 'CAFE AMERICANO', 2, 35.00, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '1001', 35.00, 0);
INSERT INTO WebCdx VALUES ('000101', '1002', 'PAN DULCE', 3, 12.50, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '1002', 12.50, 0);
INSERT INTO WebCta VALUES ('000102', '001', '20261201 12:00:00', 215.00, 0, 215.00, 34.40, 249.40, 0, 1, 215.00, 0, '', '01', '', '1');
INSERT INTO WebCdx VALUES ('000102', '2001', 'HAMBURGUESA', 1, 120.00, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '2001', 120.00, 0);
INSERT INTO WebCdx VALUES ('000102', '2002', 'REFRESCO', 2, 25.00, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '2002', 25.00, 0);
INSERT INTO WebCdx VALUES ('000102', '2003', 'PAPAS A LA FRANCESA', 1, 45.00, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '2003', 45.00, 0);
INSERT INTO WebCta VALUES ('000103', '001', '20261201 12:00:00', 131.00, 0, 131.00, 20.96, 151.96, 0, 1, 131.00, 0, '', '01', '', '1');
INSERT INTO WebCdx VALUES ('000103', '3001', 'ENSALADA', 1, 95.00, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '3001', 95.00, 0);
INSERT INTO WebCdx VALUES ('000103', '3002', 'AGUA NATURAL', 2, 18.00, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '3002', 18.00, 0);
INSERT INTO WebCta VALUES ('000104', '001', '20261201 12:00:00', 130.00, 0, 130.00, 20.80, 150.80, 0, 1, 130.00, 0, '', '01', '', '1');
INSERT INTO WebCdx VALUES ('000104', '1001', 'CAFE AMERICANO', 1, 35.00, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '1001', 35.00, 0);
INSERT INTO WebCdx VALUES ('000104', '3001', 'ENSALADA', 1, 95.00, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '3001', 95.00, 0);
INSERT INTO WebCta VALUES ('000105', '001', '20261201 12:00:00', 252.50, 0, 252.50, 40.40, 292.90, 0, 1, 252.50, 0, '', '01', '', '1');
INSERT INTO WebCdx VALUES ('000105', '2001', 'HAMBURGUESA', 2, 120.00, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '2001', 120.00, 0);
INSERT INTO WebCdx VALUES ('000105', '1002', 'PAN DULCE', 1, 12.50, 'PZA', 'T', '1', '90101501', 'H87', '3', 'Restaurantes', 'Pieza', 16, '1002', 12.50, 0);
