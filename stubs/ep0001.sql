-- STAND-IN data of the electronic-scoring system EP0001: squads' bibs (NOMI) and targets (RISULTATI, '1' hit,
-- '0' miss) of today's competitions 15 (FO, field 1) and 16 (DT, field 2). The same script fills the Access
-- files (SQLite, for GloEPMode 0) and the local MySQL database EP0001 (for the other modes).
CREATE TABLE IF NOT EXISTS NOMI (GARA INT, GIORNO VARCHAR(2), N_CAMPO INT, BATTERIA INT, Disc VARCHAR(5), Serie VARCHAR(2),
  Pettorale1 INT, Pettorale2 INT, Pettorale3 INT, Pettorale4 INT, Pettorale5 INT, Pettorale6 INT);
CREATE TABLE IF NOT EXISTS RISULTATI (N_Campo INT, BATTERIA INT, Gara INT, Pettorale INT, SERIE VARCHAR(2), Specialita VARCHAR(5),
  Piattelli VARCHAR(60));
DELETE FROM NOMI;
DELETE FROM RISULTATI;
INSERT INTO NOMI VALUES (15, '1', 1, 1, 'FO', '1', 101, 102, 103, NULL, NULL, NULL), (16, '1', 2, 1, 'DT', '1', 201, 202, NULL, NULL, NULL, NULL);
INSERT INTO RISULTATI VALUES (1, 1, 15, 101, '1', 'FO', '111110111101'), (1, 1, 15, 102, '1', 'FO', '0011'),
  (2, 1, 16, 202, '1', 'DT', '1101');
