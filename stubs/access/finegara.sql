-- STAND-IN data: the variant of GestGare.mdb whose competitions are closed and reopened by events; today's
-- competitions 15 and 16 are closed ("1") at 18:00.
CREATE TABLE PROGRAMMA_FINEGARA (Anno TEXT COLLATE NOCASE, Gara INT, Stato TEXT, OraEvento DATETIME, Descrizione TEXT);
INSERT INTO PROGRAMMA_FINEGARA VALUES (strftime('%Y','now'), 15, '1', date('now') || ' 18:00:00', 'Gara terminata'),
  (strftime('%Y','now'), 16, '1', date('now') || ' 18:00:00', 'Gara terminata');
