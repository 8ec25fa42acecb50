INSERT INTO CIRCUITO VALUES (10, 1, '2  ', 'Centro   '), (11, 1, '1', 'Norte'), (12, 1, '3', 'Este'), (20, 2, '0', 'Sur');
INSERT INTO CIRCUITODIAS VALUES (1, '1  ', 'Lunes   '), (2, '2', 'Martes');
INSERT INTO CIRCUITOVISITAS VALUES (10, 1, 1), (10, 9, 1), (20, 2, 2);
