INSERT INTO VENDEDOR VALUES (1, 'V01', 'Juan Perez', 1), (2, 'V02', '   Maria Lopez', 1), (3, 'V03', 'Ana Ruiz', 2);
INSERT INTO TIPOVENDEDOR VALUES (1, 'T1  ', 'Mostrador  '), (2, 'T2', 'Ruta');
INSERT INTO HISTORICOVENDEDOR VALUES (1, 1, 2, 'A', '2024-01-01', NULL, 1), (2, 1, 1, 'B', '2023-01-01', '2023-12-31', 1), (3, 2, 1, 'A', '2024-03-01', '2024-03-31', 1),
  (4, 2, 1, 'A', '2024-06-01', NULL, 1), (5, 2, 2, 'B', '2024-05-01', '2024-05-31', 2);
