INSERT INTO CIRCUITO VALUES (10, 1, '2', 'Centro'), (11, 1, '1', 'Norte'), (20, 2, '1', 'Sur');
INSERT INTO CIRCUITODIAS VALUES (1, '1', 'Lunes'), (2, '2', 'Martes'), (3, '3', 'Miercoles');
INSERT INTO CIRCUITOVISITAS VALUES (10, 1, 1), (10, 3, 1), (11, 2, 1), (20, 2, 2);
